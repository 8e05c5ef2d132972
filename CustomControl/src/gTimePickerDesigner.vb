' Design-time behavior that lets the designed control be moved and resized horizontally, but not
' vertically, on the form.
Imports System.Windows.Forms.Design

Namespace CustomControl
Friend Class gTimePickerDesigner
    Inherits ControlDesigner

    Public Overrides ReadOnly Property SelectionRules() As SelectionRules
        Get
            ' Leaving out TopSizeable and BottomSizeable hides the vertical grab handles, so only
            ' width can be dragged.
            Return SelectionRules.Moveable Or SelectionRules.LeftSizeable Or
            SelectionRules.RightSizeable Or SelectionRules.Visible
        End Get
    End Property
End Class
End Namespace

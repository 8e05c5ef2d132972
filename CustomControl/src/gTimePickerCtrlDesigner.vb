' Design-time behavior that lets the control be selected and moved on a design surface, but gives
' it no resize handles.
Imports System.Windows.Forms.Design

Namespace CustomControl
Friend Class gTimePickerCtrlDesigner
    Inherits ControlDesigner

    Public Sub New()
    End Sub

    Public Overrides ReadOnly Property SelectionRules As System.Windows.Forms.Design.SelectionRules
        Get
            ' With no Sizeable flags set, the designer shows no grab handles for resizing the
            ' control.
            Return System.Windows.Forms.Design.SelectionRules.Visible Or System.Windows.Forms.Design.SelectionRules.Moveable
        End Get
    End Property

End Class
End Namespace

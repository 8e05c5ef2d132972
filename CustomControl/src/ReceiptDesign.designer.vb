Namespace CustomControl

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class ReceiptDesign
    Inherits System.Windows.Forms.ScrollableControl

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If (m_objLightGreyBrush IsNot Nothing) Then
            m_objLightGreyBrush.Dispose()
            m_objLightGreyBrush = Nothing
        End If
        If (m_objRedPen IsNot Nothing) Then
            m_objRedPen.Dispose()
            m_objRedPen = Nothing
        End If
        If (m_objBluePen IsNot Nothing) Then
            m_objBluePen.Dispose()
            m_objBluePen = Nothing
        End If
        If (m_objBlackPen IsNot Nothing) Then
            m_objBlackPen.Dispose()
            m_objBlackPen = Nothing
        End If
        If (m_objBlackBrush IsNot Nothing) Then
            m_objBlackBrush.Dispose()
            m_objBlackBrush = Nothing
        End If
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Control Designer
    Private components As System.ComponentModel.IContainer

    ' NOTE: The following procedure is required by the Component Designer
    ' It can be modified using the Component Designer.
    ' Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        SuspendLayout()
        ' 
        ' ReceiptDesign
        ' 
        ResumeLayout(False)

    End Sub
End Class
End Namespace

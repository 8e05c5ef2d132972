Namespace CustomControl

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class UpSellView
    Inherits Control

    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)

        m_eRunningStatus = eThreadState.eAbort

        If m_bmpOffscreen IsNot Nothing Then
            m_bmpOffscreen.Dispose()
            m_bmpOffscreen = Nothing
        End If

        If m_objCurrentImage IsNot Nothing Then
            m_objCurrentImage.Dispose()
            m_objCurrentImage = Nothing
        End If

        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try

    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
    End Sub

End Class
End Namespace

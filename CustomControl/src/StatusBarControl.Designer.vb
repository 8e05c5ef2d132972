Imports System.ComponentModel
Imports System.Windows.Forms
Namespace CustomControl
    <Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
    Partial Class StatusBarControl
        Inherits Control

        'Required by the Control Designer
        Private components As IContainer

        'NOTE: The following procedure is required by the Component Designer
        'It can be modified using the Control Designer.
        'Do not modify it using the code editor.
        <System.Diagnostics.DebuggerStepThrough()> _
        Private Sub InitializeComponent()
            components = New System.ComponentModel.Container()
        End Sub

        'Control overrides dispose to clean up component list.
        <System.Diagnostics.DebuggerNonUserCode()> _
        Protected Overrides Sub Dispose(disposing As Boolean)

            If m_Timer IsNot Nothing Then
                m_Timer.Enabled = False
                m_Timer.Dispose()
                m_Timer = Nothing
            End If

            If m_bmpOffscreen IsNot Nothing Then
                m_bmpOffscreen.Dispose()
                m_bmpOffscreen = Nothing
            End If

            If disposing AndAlso (components IsNot Nothing) Then
                components.Dispose()
            End If
            MyBase.Dispose(disposing)
        End Sub

    End Class
End Namespace

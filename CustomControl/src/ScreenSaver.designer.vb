Imports System

Namespace CustomControl
Partial Class ScreenSaver
    Inherits System.Windows.Forms.Control

    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        m_bRunning = False
        If m_objTextBrush IsNot Nothing Then m_objTextBrush.Dispose() : m_objTextBrush = Nothing
        If m_objCurrentImage IsNot Nothing Then m_objCurrentImage.Dispose() : m_objCurrentImage = Nothing
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try

    End Sub

    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
    End Sub

End Class
End Namespace

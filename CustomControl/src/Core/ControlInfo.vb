' Holds a fake control's name, position and size as plain auto-properties, with Category and
' Description attributes for a property grid. X2 and Y2 are stored on their own; nothing here
' derives them from X plus W or Y plus H, so callers must set them.
Imports System.ComponentModel

Namespace CustomControl.Core
Public Class ControlInfo

    <Category("Layout"), Description("The left location of the fake control.")>
    Public Property X As Integer = 0

    <Category("Layout"), Description("The top location of the fake control.")>
    Public Property Y As Integer = 0

    <Category("Layout"), Description("The height of the fake control.")>
    Public Property H As Integer = 0

    <Category("Layout"), Description("The width of the fake control.")>
    Public Property W As Integer = 0

    <Category("Layout"), Description("The name of the fake control.")>
    Public Property Name As String = ""

    <Category("Layout"), Description("The left + width of the fake control.")>
    Public Property X2 As Integer = 0

    <Category("Layout"), Description("The top + height of the fake control.")>
    Public Property Y2 As Integer = 0

    <Category("Layout"), Description("The constructor of the control info class.")>
    Public Sub New()
    End Sub

End Class
End Namespace

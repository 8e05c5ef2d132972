Imports System.Reflection

Namespace Tests
    ''' <summary>
    ''' Input and waiting shared by the test classes: mouse input through a control's own protected
    ''' On... methods, as the window would send it, and a message pump for timers.
    ''' </summary>
    Friend Module TestInput

        Friend Function Same(a As Color, b As Color) As Boolean
            Return a.ToArgb() = b.ToArgb()
        End Function

        Private Sub MouseInput(c As Control, sMethod As String, x As Integer, y As Integer)
            Dim e As New MouseEventArgs(MouseButtons.Left, 1, x, y, 0)
            GetType(Control).GetMethod(sMethod, BindingFlags.NonPublic Or BindingFlags.Instance, Nothing, {e.GetType()}, Nothing).Invoke(c, {e})
        End Sub

        Friend Sub Down(c As Control, x As Integer, y As Integer)
            MouseInput(c, "OnMouseDown", x, y)
        End Sub

        Friend Sub Up(c As Control, x As Integer, y As Integer)
            MouseInput(c, "OnMouseUp", x, y)
        End Sub

        Friend Sub Move(c As Control, x As Integer, y As Integer)
            MouseInput(c, "OnMouseMove", x, y)
        End Sub

        Friend Sub Tap(c As Control, x As Integer, y As Integer)
            Down(c, x, y)
            Up(c, x, y)
        End Sub

        ''' <summary>Pumps messages until cond holds or ms have passed.</summary>
        Friend Function WaitFor(cond As Func(Of Boolean), ms As Integer) As Boolean
            Dim sw = Diagnostics.Stopwatch.StartNew()
            Do While sw.ElapsedMilliseconds < ms
                Application.DoEvents()
                If cond() Then Return True
                Threading.Thread.Sleep(10)
            Loop
            Return cond()
        End Function

        Friend Sub Pump(ms As Integer)
            WaitFor(Function() False, ms)
        End Sub
    End Module
End Namespace

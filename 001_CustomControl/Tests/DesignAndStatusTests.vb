Imports System.Linq
Imports System.Reflection
Imports CustomControl
Imports Xunit

Namespace Tests
    ''' <summary>
    ''' The date/time pop-ups (frmPopupDateTime, frmPopupTime), the two status bars (StatusBar with
    ''' StatusBarItem, StatusBarControl with StatusBarControlItem), the screen saver and the two layout
    ''' designers (ReceiptDesign, VoucherDesign), each driven through its own input as a host uses it.
    ''' </summary>
    Public Class DesignAndStatusTests

        '---------------------------------------------------------------- helpers

        Private Const Flags As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance

        ''' <summary>Calls a protected On... input method of the control (MouseDown, DragDrop, KeyUp ...).</summary>
        Private Shared Sub Input(c As Control, name As String, e As EventArgs)
            GetType(Control).GetMethod(name, Flags, Nothing, {e.GetType()}, Nothing).Invoke(c, {e})
        End Sub

        Private Shared Sub Mouse(c As Control, name As String, x As Integer, y As Integer, Optional clicks As Integer = 1)
            Input(c, name, New MouseEventArgs(MouseButtons.Left, clicks, x, y, 0))
        End Sub

        ''' <summary>A left click as Windows sends it: button down and up messages through the control's WndProc.</summary>
        Private Shared Sub ClickMessage(c As Control, x As Integer, y As Integer)
            Dim wnd = GetType(Control).GetMethod("WndProc", Flags)
            Dim lParam As New IntPtr((y << 16) Or x)
            wnd.Invoke(c, {Message.Create(c.Handle, &H201, New IntPtr(1), lParam)})
            wnd.Invoke(c, {Message.Create(c.Handle, &H202, IntPtr.Zero, lParam)})
        End Sub

        Private Shared Function Field(Of T)(o As Object, name As String) As T
            Dim t0 As Type = o.GetType()
            Do While t0 IsNot Nothing
                Dim fi = t0.GetField(name, Flags)
                If fi IsNot Nothing Then Return CType(fi.GetValue(o), T)
                t0 = t0.BaseType
            Loop
            Throw New MissingFieldException(name)
        End Function

        Private Shared Sub SetField(o As Object, name As String, value As Object)
            o.GetType().GetField(name, Flags).SetValue(o, value)
        End Sub

        ''' <summary>Pumps messages until cond holds or ms have passed.</summary>
        Private Shared Function WaitFor(cond As Func(Of Boolean), ms As Integer) As Boolean
            Dim sw = Diagnostics.Stopwatch.StartNew()
            Do While sw.ElapsedMilliseconds < ms
                Application.DoEvents()
                If cond() Then Return True
                Threading.Thread.Sleep(10)
            Loop
            Return cond()
        End Function

        Private Shared Function Snap(c As Control) As Bitmap
            Dim bmp As New Bitmap(c.Width, c.Height)
            c.DrawToBitmap(bmp, New Rectangle(0, 0, c.Width, c.Height))
            Return bmp
        End Function

        ''' <summary>Number of pixels in r that are close to colour c.</summary>
        Private Shared Function Count(bmp As Bitmap, r As Rectangle, c As Color, Optional tol As Integer = 40) As Integer
            Dim n As Integer = 0
            For x As Integer = Math.Max(0, r.Left) To Math.Min(bmp.Width, r.Right) - 1
                For y As Integer = Math.Max(0, r.Top) To Math.Min(bmp.Height, r.Bottom) - 1
                    Dim p = bmp.GetPixel(x, y)
                    If Math.Abs(CInt(p.R) - c.R) <= tol AndAlso Math.Abs(CInt(p.G) - c.G) <= tol AndAlso Math.Abs(CInt(p.B) - c.B) <= tol Then n += 1
                Next
            Next
            Return n
        End Function

        Private Shared Function Dark(bmp As Bitmap, r As Rectangle) As Integer
            Return Count(bmp, r, Color.Black, 90)
        End Function

        '---------------------------------------------------------------- frmPopupDateTime / frmPopupTime

        ''' <summary>Presses the up (or down) arrow of a spinner through its mouse input.</summary>
        Private Shared Sub Spin(u As UpDownEx, bUp As Boolean, Optional times As Integer = 1)
            For i As Integer = 1 To times
                Dim y As Integer = If(bUp, 5, u.Height - 5)
                Mouse(u, "OnMouseDown", u.Width \ 2, y)
                Mouse(u, "OnMouseUp", u.Width \ 2, y)
            Next
        End Sub

        Private Shared Function Ctl(Of T As Control)(f As Form, name As String) As T
            Return CType(f.Controls(name), T)
        End Function

        Private Shared Function NewDateTime(tb As TextBox, dt As Date, eFormat As frmPopupDateTime.eDisplayFormat,
                                            Optional parent As Control = Nothing, Optional bDOB As Boolean = False, Optional iTop As Integer = 100) As frmPopupDateTime
            Return New frmPopupDateTime(iTop, 0, tb, 0, Color.SteelBlue, Color.White, parent, True, dt, eFormat, bDOB, Color.LightGreen)
        End Function

        Private Shared ReadOnly Seed As New Date(2024, 3, 15, 9, 5, 0)

        <Fact>
        Public Sub DateTimePopupReturnsTheSpunDateAndTimeOnOK()
            Using tb As New TextBox(), f = NewDateTime(tb, Seed, frmPopupDateTime.eDisplayFormat.eDateTme)
                f.Show()
                Spin(Ctl(Of UpDownEx)(f, "txtDay"), False)        ' 15 -> 14
                Spin(Ctl(Of UpDownEx)(f, "txtMonth"), True, 2)    ' 3 -> 5
                Spin(Ctl(Of UpDownEx)(f, "txtYear"), True)        ' 2024 -> 2025
                Spin(Ctl(Of UpDownEx)(f, "txtHour"), True)        ' 9 -> 10
                Spin(Ctl(Of UpDownEx)(f, "txtMinute"), False)     ' 5 -> 4
                Dim ok = Ctl(Of fsButton)(f, "btnOK")
                ClickMessage(ok, ok.Width \ 2, ok.Height \ 2)
                Assert.Equal(DialogResult.OK, f.DialogResult)
                Assert.Equal(New Date(2025, 5, 14, 10, 4, 0), f.DateTimeValue)
                Assert.Equal(CStr(New Date(2025, 5, 14, 10, 4, 0)), tb.Text)
            End Using
        End Sub

        <Fact>
        Public Sub DateTimePopupCancelKeepsTheValuePassedIn()
            Using tb As New TextBox() With {.Text = "before"}, f = NewDateTime(tb, Seed, frmPopupDateTime.eDisplayFormat.eDateTme)
                f.Show()
                Spin(Ctl(Of UpDownEx)(f, "txtDay"), True)
                Dim cancel = Ctl(Of fsButton)(f, "btnExit")
                ClickMessage(cancel, 10, 10)
                Assert.Equal(DialogResult.Cancel, f.DialogResult)
                Assert.Equal(Seed, f.DateTimeValue)
                Assert.Equal("before", tb.Text)
            End Using
        End Sub

        <Fact>
        Public Sub DateTimePopupShownModallyClosesWithOK()
            Using tb As New TextBox(), f = NewDateTime(tb, Seed, frmPopupDateTime.eDisplayFormat.eDateTme), t As New Timer() With {.Interval = 300}
                Dim ok = Ctl(Of fsButton)(f, "btnOK")
                AddHandler t.Tick, Sub()
                                       t.Stop()
                                       Spin(Ctl(Of UpDownEx)(f, "txtMinute"), True)
                                       ClickMessage(ok, 10, 10)
                                   End Sub
                t.Start()
                Assert.Equal(DialogResult.OK, f.ShowDialog())
                Assert.Equal(Seed.AddMinutes(1), f.DateTimeValue)
            End Using
        End Sub

        <Theory>
        <InlineData(frmPopupDateTime.eDisplayFormat.eDateOnly)>
        <InlineData(frmPopupDateTime.eDisplayFormat.eTimeOnly)>
        Public Sub DateTimePopupShowsOnlyTheSpinnersOfItsFormat(eFormat As frmPopupDateTime.eDisplayFormat)
            Using tb As New TextBox(), f = NewDateTime(tb, Seed, eFormat)
                f.Show()
                Dim bDate = eFormat = frmPopupDateTime.eDisplayFormat.eDateOnly
                For Each name In {"txtDay", "txtMonth", "txtYear"}
                    Assert.Equal(bDate, f.Controls(name).Visible)
                Next
                For Each name In {"txtHour", "txtMinute"}
                    Assert.Equal(Not bDate, f.Controls(name).Visible)
                Next
                ' A person can only spin what is shown.
                Spin(Ctl(Of UpDownEx)(f, If(bDate, "txtDay", "txtHour")), True)
                Dim ok = Ctl(Of fsButton)(f, "btnOK")
                ClickMessage(ok, 10, 10)
                ' Date only drops the time; time only keeps the date that was passed in.
                Dim expected = If(bDate, New Date(2024, 3, 16), New Date(2024, 3, 15, 10, 5, 0))
                Assert.Equal(expected, f.DateTimeValue)
            End Using
        End Sub

        <Fact>
        Public Sub DateTimePopupKeepsThePreviousValueForAnImpossibleDate()
            Using tb As New TextBox(), f = NewDateTime(tb, New Date(2024, 1, 31), frmPopupDateTime.eDisplayFormat.eDateOnly)
                f.Show()
                Spin(Ctl(Of UpDownEx)(f, "txtMonth"), True)   ' 31 February
                Dim ok = Ctl(Of fsButton)(f, "btnOK")
                ClickMessage(ok, 10, 10)
                Assert.Equal(DialogResult.OK, f.DialogResult)
                Assert.Equal(New Date(2024, 1, 31), f.DateTimeValue)
            End Using
        End Sub

        <Fact>
        Public Sub DateOfBirthPopupStartsAnUnsetYearThirtyYearsBack()
            Using tb As New TextBox(), f = NewDateTime(tb, New Date(1900, 1, 1), frmPopupDateTime.eDisplayFormat.eDateOnly, bDOB:=True)
                Assert.Equal(Date.Now.Year - 30, Ctl(Of UpDownEx)(f, "txtYear").Value)
            End Using
        End Sub

        <Fact>
        Public Sub DateTimePopupOpensAtTheTopAskedForOrCentredOnItsParent()
            Using tb As New TextBox(), f = NewDateTime(tb, Seed, frmPopupDateTime.eDisplayFormat.eDateTme, iTop:=120)
                f.Show()
                Assert.Equal(120, f.Top)
                Assert.Equal(Screen.PrimaryScreen.Bounds.Width \ 2 - f.Width \ 2, f.Left)
            End Using
            Using p As New Form() With {.StartPosition = FormStartPosition.Manual, .Bounds = New Rectangle(50, 40, 700, 500)},
                  tb As New TextBox(), f = NewDateTime(tb, Seed, frmPopupDateTime.eDisplayFormat.eDateTme, p)
                p.Show()
                f.Show()
                Assert.Equal(p.Top + p.Height \ 2 - f.Height \ 2, f.Top, 1.0)
                Assert.Equal(p.Left + p.Width \ 2 - f.Width \ 2, f.Left, 1.0)
            End Using
        End Sub

        <Fact>
        Public Sub DateTimePopupPaintsItsBackgroundInTheColourGiven()
            Using tb As New TextBox(), f = NewDateTime(tb, Seed, frmPopupDateTime.eDisplayFormat.eDateTme)
                f.Show()
                Using bmp = Snap(f)
                    ' Left of the buttons at the bottom there is only background.
                    Assert.True(Count(bmp, New Rectangle(20, f.ClientSize.Height - 30, 100, 20), Color.SteelBlue, 60) > 1000)
                End Using
            End Using
        End Sub

        Private Shared Function NewTime(tb As TextBox, Optional iTop As Integer = 100) As frmPopupTime
            Return New frmPopupTime(iTop, 0, tb, Color.SteelBlue, Color.White, Nothing, True, Seed, Color.LightGreen)
        End Function

        <Fact>
        Public Sub TimePopupReturnsTheSpunTimeOnOK()
            Using tb As New TextBox(), f = NewTime(tb)
                f.Show()
                Spin(Ctl(Of UpDownEx)(f, "txtHour"), True, 3)     ' 9 -> 12
                Spin(Ctl(Of UpDownEx)(f, "txtMinute"), False, 6)  ' 5 -> 59
                Dim ok = Ctl(Of fsButton)(f, "btnOK")
                ClickMessage(ok, 10, 10)
                Assert.Equal(DialogResult.OK, f.DialogResult)
                Assert.Equal(New Date(2024, 3, 15, 12, 59, 0), f.DateTimeValue)
                Assert.Equal("12:59", tb.Text)
            End Using
        End Sub

        <Fact>
        Public Sub TimePopupCancelKeepsTheValuePassedIn()
            Using tb As New TextBox() With {.Text = "09:05"}, f = NewTime(tb)
                f.Show()
                Spin(Ctl(Of UpDownEx)(f, "txtHour"), True)
                Dim cancel = Ctl(Of fsButton)(f, "btnExit")
                ClickMessage(cancel, 10, 10)
                Assert.Equal(DialogResult.Cancel, f.DialogResult)
                Assert.Equal(Seed, f.DateTimeValue)
                Assert.Equal("09:05", tb.Text)
            End Using
        End Sub

        <Fact>
        Public Sub TimePopupGoesAboveTheTopAskedForWhenItWouldLeaveTheScreen()
            Dim iBottom = Screen.PrimaryScreen.Bounds.Height
            Using tb As New TextBox(), f = NewTime(tb, iBottom - 50)
                f.Show()
                Assert.Equal(iBottom - 50 - f.Height, f.Top)
            End Using
            Using tb As New TextBox(), f = NewTime(tb, 60)
                f.Show()
                Assert.Equal(60, f.Top)
            End Using
        End Sub


        '---------------------------------------------------------------- StatusBar / StatusBarControl

        ''' <summary>
        ''' One of the two near-identical status bars with the events it raised. The panes are added
        ''' through the bar's own AddItem with its own item class; the rest is called late-bound.
        ''' </summary>
        Private Class Bar
            Implements IDisposable
            Public Ctl As Control
            Public Host As New Form() With {.ClientSize = New Size(600, 60)}
            Public Clicks As New List(Of Object)
            Public LongClicks As New List(Of Object)

            Public Sub New(kind As String)
                If kind = "StatusBar" Then
                    Dim sb As New CustomControl.StatusBar() With {.BeepDisabled = True}
                    AddHandler sb.PaneClick, Sub(o, e) Clicks.Add(e.Item)
                    AddHandler sb.LongPaneClick, Sub(o, e) LongClicks.Add(e.Item)
                    Ctl = sb
                Else
                    Dim sb As New StatusBarControl() With {.BeepDisabled = True}
                    AddHandler sb.PaneClick, Sub(o, e) Clicks.Add(e.Item)
                    AddHandler sb.LongPaneClick, Sub(o, e) LongClicks.Add(e.Item)
                    Ctl = sb
                End If
                Ctl.Bounds = New Rectangle(0, 0, 600, 30)
                Ctl.ForeColor = Color.Black
                Host.Controls.Add(Ctl)
                Host.Show()
            End Sub

            ''' <summary>Adds a pane; the pane type is the eStatusTypes value, shared by both enums.</summary>
            Public Function Add(eType As Integer, iPos As Integer, iWidth As Integer, szText As String, Optional bmp As Bitmap = Nothing, Optional szFlash As String = "") As Object
                Dim objItem As Object
                If TypeOf Ctl Is CustomControl.StatusBar Then
                    objItem = New StatusBarItem(iPos, iWidth, szText, bmp, "", StringAlignment.Near, True, 0, szFlash, StringAlignment.Near, 12)
                    CType(Ctl, CustomControl.StatusBar).AddItem(CType(eType, CustomControl.StatusBar.eStatusTypes), CType(objItem, StatusBarItem))
                Else
                    objItem = New StatusBarControlItem(iPos, iWidth, szText, bmp, "", StringAlignment.Near, True, 0, szFlash, StringAlignment.Near, 12)
                    CType(Ctl, StatusBarControl).AddItem(CType(eType, StatusBarControl.eStatusTypes), CType(objItem, StatusBarControlItem))
                End If
                Return objItem
            End Function

            ''' <summary>The bar for late-bound calls of the members both bars share.</summary>
            Public ReadOnly Property Late As Object
                Get
                    Return Ctl
                End Get
            End Property

            Public Sub Dispose() Implements IDisposable.Dispose
                Host.Dispose()
            End Sub
        End Class

        Private Const eSignedOn As Integer = 0, eLocation As Integer = 1, ePriceLevel As Integer = 2, eTime As Integer = 11

        <Theory>
        <InlineData("StatusBar")>
        <InlineData("StatusBarControl")>
        Public Sub StatusBarShowsEachPaneTextAfterThePreviousPane(kind As String)
            Using b As New Bar(kind)
                b.Add(eSignedOn, 0, 200, "")
                b.Add(eLocation, 0, 200, "")
                Assert.Equal(200, b.Late.Position(eLocation))
                b.Late.PaneText(eLocation) = "WWWWWW"
                Assert.Equal("WWWWWW", b.Late.PaneText(eLocation))
                Assert.True(b.Late(eLocation))
                Assert.False(b.Late(ePriceLevel))
                Using bmp = Snap(b.Ctl)
                    Assert.Equal(0, Dark(bmp, New Rectangle(10, 8, 180, 14)))
                    Assert.True(Dark(bmp, New Rectangle(210, 8, 180, 14)) > 30, "text in the second pane")
                End Using
            End Using
        End Sub

        <Theory>
        <InlineData("StatusBar")>
        <InlineData("StatusBarControl")>
        Public Sub StatusBarRaisesPaneClickForAPressAndReleaseOnOnePane(kind As String)
            Using b As New Bar(kind)
                b.Add(eSignedOn, 0, 200, "one")
                Dim second = b.Add(eLocation, 0, 200, "two")
                Mouse(b.Ctl, "OnMouseDown", 300, 15)
                Mouse(b.Ctl, "OnMouseUp", 300, 15)
                Assert.Same(second, Assert.Single(b.Clicks))
                ' Pressed on one pane and released on another: no click.
                Mouse(b.Ctl, "OnMouseDown", 100, 15)
                Mouse(b.Ctl, "OnMouseUp", 300, 15)
                Assert.Single(b.Clicks)
                ' Dragged off the pane before release: no click either.
                Mouse(b.Ctl, "OnMouseDown", 100, 15)
                Input(b.Ctl, "OnMouseMove", New MouseEventArgs(MouseButtons.Left, 0, 450, 15, 0))
                Mouse(b.Ctl, "OnMouseUp", 100, 15)
                Assert.Single(b.Clicks)
            End Using
        End Sub

        <Theory>
        <InlineData("StatusBar")>
        <InlineData("StatusBarControl")>
        Public Sub StatusBarRaisesLongPaneClickForAHeldPane(kind As String)
            Using b As New Bar(kind)
                Dim first = b.Add(eSignedOn, 0, 200, "one")
                Mouse(b.Ctl, "OnMouseDown", 100, 15)
                ' The hold is 4 seconds; let it be due now and wait for the bar's own timer.
                SetField(b.Ctl, "m_StartDownTime", Date.Now)
                Assert.True(WaitFor(Function() b.LongClicks.Count > 0, 2500), "long press")
                Assert.Same(first, Assert.Single(b.LongClicks))
                ' A release before the hold is over cancels it.
                Mouse(b.Ctl, "OnMouseUp", 100, 15)
                Mouse(b.Ctl, "OnMouseDown", 100, 15)
                Mouse(b.Ctl, "OnMouseUp", 100, 15)
                WaitFor(Function() False, 1300)
                Assert.Single(b.LongClicks)
            End Using
        End Sub

        <Theory>
        <InlineData("StatusBar", False)>
        <InlineData("StatusBar", True)>
        <InlineData("StatusBarControl", False)>
        <InlineData("StatusBarControl", True)>
        Public Sub StatusBarClockPaneShowsTheDateAndTime(kind As String, bShort As Boolean)
            Using b As New Bar(kind)
                b.Late.ShortDate = bShort
                b.Add(eTime, 0, 300, "")
                Assert.True(WaitFor(Function() CStr(b.Late.PaneText(eTime)) <> "", 2500), "clock set by the timer")
                Dim n = Date.Now
                Dim szDate = If(bShort, n.ToString("dd\/MM\/yy"), n.ToShortDateString())
                Assert.StartsWith(szDate & " ", CStr(b.Late.PaneText(eTime)))
            End Using
        End Sub

        <Theory>
        <InlineData("StatusBar")>
        <InlineData("StatusBarControl")>
        Public Sub StatusBarPaneAlternatesWithItsAltText(kind As String)
            Using b As New Bar(kind)
                b.Add(eSignedOn, 0, 200, "main")
                b.Late.AltPaneText(eSignedOn) = "other"
                Dim seen As New HashSet(Of String)
                WaitFor(Function()
                            seen.Add(CStr(b.Late.PaneText(eSignedOn)))
                            Return seen.Count = 2
                        End Function, 3500)
                Assert.Equal({"main", "other"}, seen.OrderBy(Function(x) x).ToArray())
            End Using
        End Sub

        <Theory>
        <InlineData("StatusBar")>
        <InlineData("StatusBarControl")>
        Public Sub StatusBarBlinksTheTextThatAsksForAttention(kind As String)
            Using b As New Bar(kind)
                b.Add(eSignedOn, 0, 200, "OFFLINE", szFlash:="offline")
                Dim bShown, bBlank As Boolean
                WaitFor(Function()
                            Using bmp = Snap(b.Ctl)
                                If Dark(bmp, New Rectangle(4, 6, 150, 18)) > 20 Then bShown = True Else bBlank = True
                            End Using
                            Return bShown AndAlso bBlank
                        End Function, 3500)
                Assert.True(bShown, "text shown")
                Assert.True(bBlank, "text blanked")
            End Using
        End Sub

        <Theory>
        <InlineData("StatusBar")>
        <InlineData("StatusBarControl")>
        Public Sub StatusBarDrawsThePaneImageWithCyanTransparent(kind As String)
            Using b As New Bar(kind), icon As New Bitmap(16, 16)
                Using g = Graphics.FromImage(icon)
                    g.Clear(Color.FromArgb(0, 255, 255))
                    g.FillRectangle(Brushes.Red, 4, 4, 8, 8)
                End Using
                b.Add(eSignedOn, 0, 200, "")
                b.Late.PaneBitMap(eSignedOn) = icon
                Using bmp = Snap(b.Ctl)
                    Dim r As New Rectangle(0, 0, 200, 30)
                    Assert.True(Count(bmp, r, Color.Red, 30) > 20, "image drawn")
                    Assert.Equal(0, Count(bmp, r, Color.FromArgb(0, 255, 255), 30))
                End Using
            End Using
        End Sub

        <Theory>
        <InlineData("StatusBar")>
        <InlineData("StatusBarControl")>
        Public Sub StatusBarPaneTextCanBeSetFromAnotherThread(kind As String)
            Using b As New Bar(kind)
                b.Add(eSignedOn, 0, 200, "")
                Dim t As New Threading.Thread(Sub() b.Late.SafeSetPaneText(eSignedOn, "from worker"))
                t.Start()
                Assert.True(WaitFor(Function() Not t.IsAlive, 3000))
                Assert.Equal("from worker", b.Late.PaneText(eSignedOn))
            End Using
        End Sub

        <Theory>
        <InlineData("StatusBar")>
        <InlineData("StatusBarControl")>
        Public Sub StatusBarPaintsPanesInTheBackColourOrTheTheme(kind As String)
            Using b As New Bar(kind)
                b.Add(eSignedOn, 0, 200, "")
                b.Late.BackPaneColor1 = Color.FromArgb(200, 40, 40)
                Dim plain As Integer
                Using bmp = Snap(b.Ctl)
                    plain = Count(bmp, New Rectangle(0, 0, 200, 30), Color.FromArgb(200, 40, 40), 40)
                    Assert.True(plain > 3000, "pane filled with the colour")
                End Using
                b.Late.StatusTheme = fsButton.Themes.SoftTouch
                Using bmp = Snap(b.Ctl)
                    Assert.NotEqual(plain, Count(bmp, New Rectangle(0, 0, 200, 30), Color.FromArgb(200, 40, 40), 40))
                End Using
            End Using
        End Sub

        <Theory>
        <InlineData("StatusBar")>
        <InlineData("StatusBarControl")>
        Public Sub StatusBarKeepsTheFirstPaneOfATypeAndItsEdgesHitNoPane(kind As String)
            Using b As New Bar(kind)
                b.Add(eSignedOn, 0, 200, "first")
                b.Add(eSignedOn, 0, 50, "second")
                Assert.Equal("first", b.Late.PaneText(eSignedOn))
                Assert.Equal(200, b.Late.ItemWidth(eSignedOn))
                ' The edge columns of a pane belong to no pane.
                Mouse(b.Ctl, "OnMouseDown", 0, 15)
                Mouse(b.Ctl, "OnMouseUp", 0, 15)
                Mouse(b.Ctl, "OnMouseDown", 200, 15)
                Mouse(b.Ctl, "OnMouseUp", 200, 15)
                Assert.Empty(b.Clicks)
            End Using
        End Sub

    End Class
End Namespace

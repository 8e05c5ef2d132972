Imports System.IO
Imports CustomControl
Imports Xunit

Namespace Tests
    ''' <summary>UpSellView: slideshow, upsell list, temporary picture, unplayable video.</summary>
    Public Class UpSellViewTests
        Implements IDisposable

        ''' <summary>
        ''' Each test instance gets its own temporary folder, named with a new GUID in 32-digit
        ''' form, so runs never share picture files; Dispose removes the folder and everything
        ''' written into it.
        ''' </summary>
        Private ReadOnly m_szFolder As String = Path.Combine(Path.GetTempPath(), "upsell" & Guid.NewGuid().ToString("N"))
        ''' <summary>
        ''' At 300 by 300 the view's centre pixel, sampled by CentreColour, is (150, 150).
        ''' </summary>
        Private ReadOnly m_objView As New UpSellView With {.Size = New Size(300, 300)}

        Public Sub New()
            ' The PluNotes subfolder must exist before the upsell test writes pictures into it;
            ' creating it also creates m_szFolder.
            Directory.CreateDirectory(Path.Combine(m_szFolder, "PluNotes"))
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            m_objView.Dispose()
            ' The recursive delete also removes every picture the test created, including the
            ' PluNotes subfolder.
            Directory.Delete(m_szFolder, True)
        End Sub

        ''' <summary>
        ''' Writes a 40 by 30 PNG filled with one colour and returns its full path; szName may
        ''' include a subfolder, which must already exist.
        ''' </summary>
        Private Function MakePicture(szName As String, clr As Color) As String
            Dim szFile As String = Path.Combine(m_szFolder, szName)
            Using bmp As New Bitmap(40, 30)
                Using g As Graphics = Graphics.FromImage(bmp)
                    g.Clear(clr)
                End Using
                bmp.Save(szFile, Imaging.ImageFormat.Png)
            End Using
            Return szFile
        End Function

        Private Function Picture(szName As String, clr As Color, Optional iTerminal As Integer = 0) As cFileItem
            Dim objItem As New cFileItem(MakePicture(szName, clr), 1, cFileItem.eFileType.eImage, cFileItem.enumShowType.eAlways)
            ' The default terminal of 0 adds no terminal restriction, so the picture may show on
            ' any terminal.
            If iTerminal > 0 Then objItem.AddTerminalRestrict(iTerminal)
            Return objItem
        End Function

        Private Function Snapshot() As Bitmap
            ' The view is rendered with DrawToBitmap, so tests check drawn pixels rather than
            ' internal state; the caller must dispose the bitmap.
            Dim bmp As New Bitmap(m_objView.Width, m_objView.Height)
            m_objView.DrawToBitmap(bmp, New Rectangle(0, 0, bmp.Width, bmp.Height))
            Return bmp
        End Function

        Private Shared Function Near(c As Color, clrWanted As Color) As Boolean
            ' Alpha is ignored and each channel must be within 39 of the wanted value; for example
            ' (30, 230, 20) is near Lime (0, 255, 0), but (0, 200, 0) is not, since 255 - 200 =
            ' 55.
            Return Math.Abs(CInt(c.R) - clrWanted.R) < 40 AndAlso Math.Abs(CInt(c.G) - clrWanted.G) < 40 AndAlso Math.Abs(CInt(c.B) - clrWanted.B) < 40
        End Function

        Private Function CentreColour() As Color
            Using bmp As Bitmap = Snapshot()
                Return bmp.GetPixel(bmp.Width \ 2, bmp.Height \ 2)
            End Using
        End Function

        ''' <summary>Watches the centre of the view until clrWanted shows (at most 6 s); returns every colour seen.</summary>
        Private Function WatchUntil(clrWanted As Color) As List(Of Color)
            ' Every sample is kept, not just the last, so a caller can assert that an unwanted
            ' colour never appeared along the way.
            Dim arrSeen As New List(Of Color)
            Dim objWatch As Stopwatch = Stopwatch.StartNew()
            Do While objWatch.ElapsedMilliseconds < 6000
                ' Pumping messages on this test thread lets queued work such as timer ticks run
                ' between samples.
                Application.DoEvents()
                arrSeen.Add(CentreColour())
                ' The loop stops on the first match; after a timeout the last sample does not
                ' match, and callers assert on that last entry.
                If Near(arrSeen(arrSeen.Count - 1), clrWanted) Then Exit Do
                Threading.Thread.Sleep(50)
            Loop
            Return arrSeen
        End Function

        ''' <summary>First row (top down) of column iX whose pixel is near clr, or -1.</summary>
        Private Shared Function FirstRow(bmp As Bitmap, iX As Integer, clr As Color) As Integer
            ' Scanning from row 0 gives the topmost match, which lets the upsell test compare
            ' which picture is drawn higher.
            For iY As Integer = 0 To bmp.Height - 1
                If Near(bmp.GetPixel(iX, iY), clr) Then Return iY
            Next
            Return -1
        End Function

        <Fact>
        Public Sub PlayListKeepsTheFilesWhoseTerminalWeekdayTimeAndDateRulesMatch()
            Dim dtNow As New DateTime(2026, 12, 18, 10, 0, 0) ' a Friday
            ' None of these files are created, so the play list is judged on the items' rules and
            ' types alone.
            Dim objAll As New cFileItem("all.png", 0, cFileItem.eFileType.eImage, cFileItem.enumShowType.eAlways)
            Dim objTill2 As New cFileItem("till2.png", 0, cFileItem.eFileType.eImage, cFileItem.enumShowType.eAlways)
            objTill2.AddTerminalRestrict(2)
            Dim objMonday As New cFileItem("monday.png", 0, cFileItem.eFileType.eImage, cFileItem.enumShowType.eAlways)
            objMonday.AddTimeRestrict(True, False, False, False, False, False, False, True, "0000", "2300")
            Dim objAfternoon As New cFileItem("afternoon.png", 0, cFileItem.eFileType.eImage, cFileItem.enumShowType.eAlways)
            objAfternoon.AddTimeRestrict(True, True, True, True, True, True, True, True, "1300", "1700")
            Dim objNovember As New cFileItem("november.png", 0, cFileItem.eFileType.eImage, cFileItem.enumShowType.eAlways)
            objNovember.AddDateRestrict(New DateTime(2026, 11, 1), New DateTime(2026, 11, 30), True)
            Dim objVideo As New cFileItem("clip.avi", 0, cFileItem.eFileType.eVideo, cFileItem.enumShowType.eAlways)
            Dim objUnknown As New cFileItem("notes.txt", 0, cFileItem.eFileType.eNONE, cFileItem.enumShowType.eAlways)
            For Each objItem As cFileItem In {objAll, objTill2, objMonday, objAfternoon, objNovember, objVideo, objUnknown}
                m_objView.AddFile(objItem)
            Next

            Dim arrNames As New List(Of String)
            ' For terminal 1 this test expects the terminal-2 item, the Monday, afternoon and
            ' November items and the eNONE item to be left out.
            For Each objItem As cFileItem In m_objView.ReturnPlayList(dtNow, 1)
                arrNames.Add(objItem.FileName)
            Next

            ' The array comparison checks order as well: the kept image first, then the kept
            ' video, as they were added.
            Assert.Equal({"all.png", "clip.avi"}, arrNames.ToArray())
            ' Asking for terminal 2 brings back the item restricted to that terminal.
            Assert.Contains(objTill2, m_objView.ReturnPlayList(dtNow, 2).ToArray())
        End Sub

        <Fact>
        Public Sub SlideshowShowsThePictureWhoseRulesMatchAndSkipsTheOthers()
            Dim objShown As cFileItem = Picture("green.png", Color.Lime, 1)
            ' The time and date windows are built from the current clock: two hours and one day
            ' either side of now.
            objShown.AddTimeRestrict(True, True, True, True, True, True, True, True, DateTime.Now.AddHours(-2).ToString("HHmm"), DateTime.Now.AddHours(2).ToString("HHmm"))
            objShown.AddDateRestrict(DateTime.Today.AddDays(-1), DateTime.Today.AddDays(1), True)
            ' Terminal 1 rules out the red picture, which is restricted to terminal 2.
            m_objView.TerminalNo = 1
            m_objView.AddFile(Picture("red.png", Color.Red, 2))
            m_objView.AddFile(objShown)

            Dim arrSeen As List(Of Color) = WatchUntil(Color.Lime)

            Assert.True(Near(arrSeen(arrSeen.Count - 1), Color.Lime), "the matching picture was never shown")
            ' Red must be absent from every sample, not just the last, so it was never shown even
            ' briefly.
            Assert.DoesNotContain(arrSeen, Function(c) Near(c, Color.Red))
        End Sub

        <Fact>
        Public Sub VideoThatCannotBePlayedIsSkipped()
            Dim szVideo As String = Path.Combine(m_szFolder, "clip.avi")
            ' Four bytes that are not a real video, so the video entry can't be played.
            File.WriteAllBytes(szVideo, New Byte() {0, 1, 2, 3})
            m_objView.AddFile(New cFileItem(szVideo, 1, cFileItem.eFileType.eVideo, cFileItem.enumShowType.eAlways))
            m_objView.AddFile(Picture("green.png", Color.Lime))

            Dim arrSeen As List(Of Color) = WatchUntil(Color.Lime)

            Assert.True(Near(arrSeen(arrSeen.Count - 1), Color.Lime), "the slideshow did not go on after the video")
        End Sub

        <Fact>
        Public Sub TemporaryPictureCoversTheSlideshowUntilItIsReset()
            m_objView.AddFile(Picture("green.png", Color.Lime))
            ' The slideshow has to reach the green picture before the temporary picture is put
            ' over it.
            Assert.True(Near(WatchUntil(Color.Lime).Last(), Color.Lime))

            m_objView.DisplayImage(New Bitmap(MakePicture("blue.png", Color.Blue)))
            ' The check is made at once, with no message pumping, so it relies on the view drawing
            ' the temporary picture straight away.
            Assert.True(Near(CentreColour(), Color.Blue))

            m_objView.ResetDisplayImage()
            ' Right after the reset the blue picture must already be gone; the slideshow then has
            ' up to 6 s to show green again.
            Assert.False(Near(CentreColour(), Color.Blue))
            Assert.True(Near(WatchUntil(Color.Lime).Last(), Color.Lime), "the slideshow did not come back")
        End Sub

        <Fact>
        Public Sub UpsellListShowsTheDearestItemsFirstThenTheLeastShown()
            ' The view reads Folder & "PluNotes\" & file: made both as a folder and, for Mono without
            ' MONO_IOMAP, as the plain name with a backslash in it.
            For Each objPlu As KeyValuePair(Of String, Color) In {New KeyValuePair(Of String, Color)("red.png", Color.Red),
                                                                  New KeyValuePair(Of String, Color)("green.png", Color.Lime),
                                                                  New KeyValuePair(Of String, Color)("blue.png", Color.Blue)}
                MakePicture(Path.Combine("PluNotes", objPlu.Key), objPlu.Value)
                MakePicture("PluNotes\" & objPlu.Key, objPlu.Value)
            Next
            ' The same three items are added before each display, since ClearUpSellRecs empties
            ' the list between them; prices run 3, 2, 1.
            Dim AddPlus As Action = Sub()
                                        m_objView.AddUpSellPlu(m_szFolder & Path.DirectorySeparatorChar, 1, "red.png", "Red", 3.0, "dearest")
                                        m_objView.AddUpSellPlu(m_szFolder & Path.DirectorySeparatorChar, 2, "green.png", "Green", 2.0, "")
                                        m_objView.AddUpSellPlu(m_szFolder & Path.DirectorySeparatorChar, 3, "blue.png", "Blue", 1.0, "cheapest")
                                    End Sub

            AddPlus()
            m_objView.DisplayItems(1, "Also try", True, 12, 12, 2, 0)
            Using bmp As Bitmap = Snapshot()
                ' Red must be found above green: for example, green at row 90 allows red in rows 0
                ' to 89; if green is missing the upper bound is -2 and the check fails.
                Assert.InRange(FirstRow(bmp, 20, Color.Red), 0, FirstRow(bmp, 20, Color.Lime) - 1)
                ' Only two items are expected on this first display, so the cheapest, blue, is not
                ' drawn.
                Assert.Equal(-1, FirstRow(bmp, 20, Color.Blue))
            End Using

            ' Red and green have now been shown once each: sorted by counter, blue comes first.
            m_objView.ClearUpSellRecs()
            AddPlus()
            m_objView.DisplayItems(1, "Also try", False, 12, 12, 2, 0)
            Using bmp As Bitmap = Snapshot()
                Dim iBlue As Integer = FirstRow(bmp, 20, Color.Blue)
                Assert.NotEqual(-1, iBlue)
                ' Red passes if it is not drawn or sits below blue; green below follows the same
                ' rule.
                Assert.True(FirstRow(bmp, 20, Color.Red) = -1 OrElse FirstRow(bmp, 20, Color.Red) > iBlue)
                Assert.True(FirstRow(bmp, 20, Color.Lime) = -1 OrElse FirstRow(bmp, 20, Color.Lime) > iBlue)
            End Using
        End Sub
    End Class
End Namespace

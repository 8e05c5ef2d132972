Imports System.ComponentModel
Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports CustomControl
Imports Xunit

Namespace Tests
    ''' <summary>
    ''' The helper classes a host program uses beside the controls: text placeholders, the show rules
    ''' of a slideshow file, the image cache, fonts, sounds, the list view sorter, the table plan
    ''' records, the corner radii converter and the framework check.
    ''' </summary>
    Public Class HelperTests
        Implements IDisposable

        ''' <summary>
        ''' Each test instance gets its own folder under the temp path, made unique by a GUID in "N"
        ''' form (32 hex digits, no dashes). xUnit builds a new instance for every test, so no test
        ''' sees another test's images or wav files.
        ''' </summary>
        Private ReadOnly m_szFolder As String = Path.Combine(Path.GetTempPath(), "helpers" & Guid.NewGuid().ToString("N"))

        Public Sub New()
            ' The folder has to exist before any test runs, because MakeImage and the sound tests
            ' write straight into it.
            Directory.CreateDirectory(m_szFolder)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Deletes recursively, so every file a test wrote goes with the folder once that
            ' test's instance is disposed.
            Directory.Delete(m_szFolder, True)
        End Sub

        ''' <summary>
        ''' Reads a field by reflection, public or not, static or instance. Passing a Type reads a
        ''' static field with a Nothing target; passing an object reads that object's instance
        ''' field.
        ''' </summary>
        Private Shared Function Field(objOwner As Object, szName As String) As Object
            Dim t As Type = If(TypeOf objOwner Is Type, CType(objOwner, Type), objOwner.GetType())
            Dim objTarget As Object = If(TypeOf objOwner Is Type, Nothing, objOwner)
            Return t.GetField(szName, BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.Static).GetValue(objTarget)
        End Function

        ''' <summary>
        ''' Writes an 8x8 picture filled with clr but with a red pixel at (0,0). Tests can then
        ''' check the fill at (4,4) and also a colour that must survive any key-colour handling.
        ''' </summary>
        Private Function MakeImage(szName As String, clr As Color, fmt As Imaging.ImageFormat) As String
            Dim szFile As String = Path.Combine(m_szFolder, szName)
            ' The Graphics is disposed before SetPixel and Save, so the Clear is finished before
            ' the corner pixel is set and the file is written.
            Using bmp As New Bitmap(8, 8)
                Using g As Graphics = Graphics.FromImage(bmp)
                    g.Clear(clr)
                End Using
                bmp.SetPixel(0, 0, Color.Red)
                bmp.Save(szFile, fmt)
            End Using
            Return szFile
        End Function

        ''' <summary>
        ''' Polls cond every 20 ms until iMs have passed, then checks once more. A condition that
        ''' turns true right at the deadline still counts, and False comes back only if that last
        ''' check fails too.
        ''' </summary>
        Private Shared Function WaitUntil(cond As Func(Of Boolean), iMs As Integer) As Boolean
            Dim objWatch As Stopwatch = Stopwatch.StartNew()
            Do While objWatch.ElapsedMilliseconds < iMs
                If cond() Then Return True
                Threading.Thread.Sleep(20)
            Loop
            Return cond()
        End Function

        '---------------------------------------------------------------- cStringVarReplacer

        <Fact>
        Public Sub ReceiptFooterTokensAreFilledFromTheBillValues()
            ' The arguments map, in order, to the amount (50.0), CLERKID 7, CLERKDESC "Ann",
            ' ROOMNO "12", GUESTNAME "Smith" and FEEDBACKCODE "XYZ". {P10} becomes ten percent of
            ' the amount: 50.0 gives 5.0.
            Dim szText As String = cStringVarReplacer.ReplaceString(cStringVarReplacer.eStringReplaceType.eReceiptFooter,
                "Tip {P10} by {CLERKID} {CLERKDESC}, room {ROOMNO} {GUESTNAME} code {FEEDBACKCODE}",
                50.0, 7, "Ann", "12", "Smith", "XYZ")

            ' The expected tip is formatted with ToString("0.00") under the current culture, so
            ' the test passes whatever decimal separator the machine uses.
            Assert.Equal("Tip " & (5.0).ToString("0.00") & " by 7 Ann, room 12 Smith code XYZ", szText)
        End Sub

        <Fact>
        Public Sub KeyboardTextTurnsAnAgeIntoTheBirthDateOfThatAge()
            ' In keyboard mode {DOB18} becomes today's date moved back 18 years, as a short date.
            ' {CLERKID} belongs to the footer set and stays as typed.
            Dim szText As String = cStringVarReplacer.ReplaceString(cStringVarReplacer.eStringReplaceType.eKeyboardText, "Born before {DOB18} {CLERKID}")

            Assert.Equal("Born before " & Date.Now.AddYears(-18).ToShortDateString() & " {CLERKID}", szText)
        End Sub

        <Fact>
        Public Sub CallerPairsFillTheTokensThatStartWithTheirName()
            ' One pair named "name" fills both {NAME} and {Name1}, so the match ignores case and
            ' only needs the token to begin with the pair's name. {A} and {other} do not begin
            ' with "name" and are left alone.
            Dim arrItems As New ArrayList From {New cStringVarReplacer.cReplaceItem("name", "Bob")}

            Assert.Equal("Hi Bob and Bob, {A} {other}", cStringVarReplacer.ReplaceString("Hi {NAME} and {Name1}, {A} {other}", arrItems))
        End Sub

        <Theory>
        <InlineData(Nothing, "")>
        <InlineData("no tokens", "no tokens")>
        <InlineData("open { only", "open { only")>
        <InlineData("{UNKNOWN} stays", "{UNKNOWN} stays")>
        <InlineData("clerk [{CLERKID}]", "clerk []")>
        <InlineData("{a{P10}", "{a" & "5.00")>
        <InlineData("{P10} and {P10}", "5.00 and 5.00")>
        Public Sub FooterRules(szIn As String, szOut As String)
            Dim szExpected As String = szOut.Replace("5.00", (5.0).ToString("0.00"))
            Assert.Equal(szExpected, cStringVarReplacer.ReplaceString(cStringVarReplacer.eStringReplaceType.eReceiptFooter, szIn, 50.0, 0, "", "", "", ""))
        End Sub

        '---------------------------------------------------------------- cFileItem

        <Theory>
        <InlineData("2200", "0200", "2026-12-19 01:00", True)>
        <InlineData("2200", "0200", "2026-12-19 03:00", False)>
        <InlineData("2200", "0200", "2026-12-18 21:59", False)>
        <InlineData("0900", "1700", "2026-12-18 17:00", True)>
        <InlineData("0900", "1700", "2026-12-17 12:00", False)>
        <InlineData("9:5", "1700", "2026-12-18 09:05", True)>
        <InlineData("1200", "1200", "2026-12-18 12:00", False)>
        Public Sub FridayWindowShowsTheFileOnlyInsideIt(szStart As String, szEnd As String, szWhen As String, bShown As Boolean)
            Dim objItem As New cFileItem("a.png", 0, cFileItem.eFileType.eImage, cFileItem.enumShowType.eAlways)
            objItem.AddTimeRestrict(False, False, False, False, True, False, False, True, szStart, szEnd)

            Assert.Equal(bShown, objItem.TimeOK(DateTime.Parse(szWhen, CultureInfo.InvariantCulture)))
        End Sub

        <Fact>
        Public Sub DisabledTimeRestrictionDoesNotLimitTheFile()
            Dim objItem As New cFileItem("a.png", 0, cFileItem.eFileType.eImage, cFileItem.enumShowType.eAlways)
            ' The eighth flag is False, so this record does not limit the file even at 20:00,
            ' outside 0900-1700.
            objItem.AddTimeRestrict(True, False, False, False, False, False, False, False, "0900", "1700")

            Assert.True(objItem.TimeOK(New DateTime(2026, 12, 18, 20, 0, 0)))
        End Sub

        <Theory>
        <InlineData("2026-11-01", "2026-11-30", "2026-11-30 23:00", True)>
        <InlineData("2026-11-01", "2026-11-30", "2026-12-01 00:00", False)>
        <InlineData("2026-11-01", "1900-01-01", "2027-05-01 00:00", True)>
        <InlineData("2026-11-01", "1900-01-01", "2026-10-31 00:00", False)>
        <InlineData("1900-01-01", "2026-11-30", "2020-01-01 00:00", True)>
        <InlineData("1900-01-01", "2026-11-30", "2026-12-01 00:00", False)>
        Public Sub DateSpanShowsTheFileOnItsDaysBothEndsIncluded(szFrom As String, szTo As String, szWhen As String, bShown As Boolean)
            Dim objItem As New cFileItem("a.png", 0, cFileItem.eFileType.eImage, cFileItem.enumShowType.eAlways)
            ' A limit of 1900-01-01 leaves that end open. The To date covers its whole day, so
            ' 23:00 on the 30th passes and midnight on the 1st fails.
            objItem.AddDateRestrict(DateTime.Parse(szFrom, CultureInfo.InvariantCulture), DateTime.Parse(szTo, CultureInfo.InvariantCulture), True)

            Assert.Equal(bShown, objItem.DatesOK(DateTime.Parse(szWhen, CultureInfo.InvariantCulture)))
        End Sub

        <Fact>
        Public Sub AnyOneRestrictionOfAKindIsEnoughAndClearLiftsThemAll()
            ' 2026-12-14 is a Monday, so the Friday-only time record added next must reject it.
            Dim dtMonday As New DateTime(2026, 12, 14, 10, 0, 0)
            Dim objItem As New cFileItem("a.png", 0, cFileItem.eFileType.eImage, cFileItem.enumShowType.eAlways)
            objItem.AddTimeRestrict(False, False, False, False, True, False, False, True, "0000", "2359")
            ' One enabled record and one disabled record for the same January days. DatesOK passes
            ' in December because one record accepting the date is enough, and the disabled record
            ' accepts every date.
            objItem.AddDateRestrict(New DateTime(2026, 1, 1), New DateTime(2026, 1, 2), True)
            objItem.AddDateRestrict(New DateTime(2026, 1, 1), New DateTime(2026, 1, 2), False)
            ' Only terminal 3 is allowed, so terminal 1 fails.
            objItem.AddTerminalRestrict(3)

            Assert.False(objItem.TimeOK(dtMonday))
            Assert.True(objItem.DatesOK(dtMonday), "a disabled date record accepts every date")
            Assert.False(objItem.TerminalOK(1))
            ' A second time record, enabled and covering 10:00 on this Monday through its first
            ' flag, lets TimeOK pass even though the Friday record still rejects the date.
            objItem.AddTimeRestrict(True, False, False, False, False, False, False, True, "0900", "1100")
            Assert.True(objItem.TimeOK(dtMonday))

            ' Clear drops every kind of restriction. After it, only the re-added January date
            ' record applies, so December fails and the terminal check passes again.
            objItem.Clear()
            objItem.AddDateRestrict(New DateTime(2026, 1, 1), New DateTime(2026, 1, 2), True)
            Assert.False(objItem.DatesOK(dtMonday))
            Assert.True(objItem.TerminalOK(1))
        End Sub

        <Theory>
        <InlineData("C:\Ads\Summer.JPG", cFileItem.eFileType.eImage)>
        <InlineData("clip.mp4", cFileItem.eFileType.eVideo)>
        <InlineData("notes.txt", cFileItem.eFileType.eNONE)>
        <InlineData("noextension", cFileItem.eFileType.eNONE)>
        Public Sub FileTypeComesFromTheExtension(szFile As String, eType As cFileItem.eFileType)
            ' The type comes from the extension alone. A full path and an upper-case "JPG" still
            ' give eImage, while an unknown extension or none at all gives eNONE.
            Assert.Equal(eType, cFileItem.GetFileType(szFile))
        End Sub

        '---------------------------------------------------------------- cImageCache

        <Fact>
        Public Sub ImageFromFileLoadsAPictureAndClearsTheCyanKeyOfABitmap()
            Dim szBmp As String = MakeImage("key.bmp", Color.Cyan, Imaging.ImageFormat.Bmp)

            ' libgdiplus loads a .bmp as 32bppRgb and paints its cleared key white, not clear:
            ' what holds on both is that the cyan is gone and the other colours stay.
            Using bmp As Bitmap = CType(cImageCache.ImageFromFile(szBmp, True), Bitmap)
                Assert.NotEqual(Color.Cyan.ToArgb(), bmp.GetPixel(4, 4).ToArgb())
                Assert.Equal(Color.Red.ToArgb(), bmp.GetPixel(0, 0).ToArgb())
            End Using
            Using bmp As Bitmap = CType(cImageCache.ImageFromFile(szBmp, False), Bitmap)
                Assert.Equal(Color.Cyan.ToArgb(), bmp.GetPixel(4, 4).ToArgb())
            End Using
            Using bmp As Bitmap = CType(cImageCache.ImageFromFile(MakeImage("key.png", Color.Cyan, Imaging.ImageFormat.Png), True), Bitmap)
                Assert.Equal(Color.Cyan.ToArgb(), bmp.GetPixel(4, 4).ToArgb())
            End Using
            ' A missing file gives Nothing instead of an exception.
            Assert.Null(cImageCache.ImageFromFile(Path.Combine(m_szFolder, "missing.png"), True))
        End Sub

        <Fact>
        Public Sub FindImageLoadsAPathOnceUntilTheCacheIsCleared()
            Dim szFile As String = MakeImage("cached.png", Color.Lime, Imaging.ImageFormat.Png)

            ' FindImage keys its cache on the path. The second call hands back the same Image
            ' object, not a new load.
            Dim objFirst As Image = cImageCache.FindImage(szFile, False)
            Assert.Same(objFirst, cImageCache.FindImage(szFile, False))

            ' After ClearCache the same path loads a new object whose pixels still match the file.
            ' The cache is cleared again at the end so this cached image does not carry into later
            ' tests through the shared cache.
            cImageCache.ClearCache()
            Dim objAgain As Image = cImageCache.FindImage(szFile, False)
            Assert.NotSame(objFirst, objAgain)
            Assert.Equal(Color.Lime.ToArgb(), CType(objAgain, Bitmap).GetPixel(4, 4).ToArgb())
            cImageCache.ClearCache()
        End Sub

        <Fact>
        Public Sub LoadResourceMakesTheCornerColourTransparent()
            ' Magenta around a blue 4x4 square covering pixels 2 to 5. The test checks that the
            ' lower-left pixel ends with alpha 0 while the blue centre keeps its colour.
            Dim bmp As New Bitmap(8, 8)
            Using g As Graphics = Graphics.FromImage(bmp)
                g.Clear(Color.Magenta)
                g.FillRectangle(Brushes.Blue, 2, 2, 4, 4)
            End Using

            Using objLoaded As Bitmap = cImageCache.LoadResource(bmp)
                Assert.Equal(0, CInt(objLoaded.GetPixel(0, 7).A))
                Assert.Equal(Color.Blue.ToArgb(), objLoaded.GetPixel(4, 4).ToArgb())
            End Using
        End Sub

        '---------------------------------------------------------------- cFonts

        <Theory>
        <InlineData(12.0F, FontStyle.Bold, 12.0F)>
        <InlineData(0.0F, FontStyle.Italic, 1.0F)>
        Public Sub GetFontGivesTheAskedSizeAndStyle(sngSize As Single, eStyle As FontStyle, sngGot As Single)
            ' Size 0 comes back as 1 (the second case), while a normal size and the style pass
            ' through unchanged.
            Using objFont As Font = cFonts.GetFont(cFonts.DefaultFontName(), sngSize, eStyle)
                Assert.Equal(sngGot, objFont.Size)
                Assert.Equal(eStyle, objFont.Style)
            End Using
        End Sub

        <Fact>
        Public Sub DefaultFontTakesTheSystemFontAtTheGivenSize()
            ' A size of 0 falls back to DefaultFontSize instead of giving a zero-sized font.
            Using objFont As Font = cFonts.GetDefaultFont(14)
                Assert.Equal(cFonts.DefaultFontName(), objFont.Name)
                Assert.Equal(14.0F, objFont.Size)
            End Using
            Using objFont As Font = cFonts.GetDefaultFont(0)
                Assert.Equal(cFonts.DefaultFontSize(), objFont.Size)
            End Using
        End Sub

        <Fact>
        Public Sub SetAllDefaultFontGivesEveryControlOfTheFormTheDefaultFont()
            ' The label and button start with different families and sizes. SetAllDefaultFont must
            ' replace both the name and the size on every child of the form.
            Using frm As New Form()
                Dim objLabel As New Label With {.Font = New Font(FontFamily.GenericMonospace, 20)}
                Dim objButton As New Button With {.Font = New Font(FontFamily.GenericSerif, 30)}
                frm.Controls.AddRange({objLabel, objButton})

                cFonts.SetAllDefaultFont(frm)

                For Each ctrl As Control In {objLabel, objButton}
                    Assert.Equal(cFonts.DefaultFontName(), ctrl.Font.Name)
                    Assert.Equal(cFonts.DefaultFontSize(), ctrl.Font.Size)
                Next
            End Using
        End Sub

        '---------------------------------------------------------------- Sounds, cPlaySound

        <Theory>
        <InlineData("DoClick", "m_objSoundBytes")>
        <InlineData("DoKPRecieved", "m_objKPSoundBytes")>
        Public Sub SoundPlaysItsWavClipFromTheResources(szSound As String, szBytes As String)
            ' The flag forces the WAV path, and the byte field is reset to Nothing by reflection.
            ' The call by name therefore has to fill the field itself, and the bytes read back
            ' afterwards must be more than 44 long and begin with "RIFF".
            Sounds.m_bUseWAVForClick = True
            GetType(Sounds).GetField(szBytes, BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, Nothing)

            GetType(Sounds).GetMethod(szSound).Invoke(Nothing, Nothing)

            Dim arrBytes As Byte() = CType(Field(GetType(Sounds), szBytes), Byte())
            Assert.True(arrBytes.Length > 44)
            Assert.Equal("RIFF", Text.Encoding.ASCII.GetString(arrBytes, 0, 4))
        End Sub

        <Fact>
        Public Sub ErrorBeepPausesBetweenBeepsOnly()
            Dim objWatch As Stopwatch = Stopwatch.StartNew()
            ' Three beeps with 200 ms between neighbours make two pauses, about 400 ms. The check
            ' allows 10 ms of timer slack.
            Sounds.DoErrorBeep(3)
            Assert.True(objWatch.ElapsedMilliseconds >= 390, "two pauses of 200 ms expected")

            objWatch.Restart()
            ' One beep, then zero beeps: neither has a neighbour to pause before, so both together
            ' stay under 190 ms.
            Sounds.DoErrorBeep(1)
            Sounds.DoErrorBeep(0)
            Assert.True(objWatch.ElapsedMilliseconds < 190, "no pause after a single beep")
        End Sub

        <Fact>
        Public Sub PlaySoundRepeatsUntilStopped()
            Dim szFile As String = Path.Combine(m_szFolder, "s.wav")
            ' A tiny file is enough, since the test only checks how long the play thread lives,
            ' not what is heard.
            File.WriteAllBytes(szFile, New Byte() {82, 73, 70, 70, 0, 0, 0, 0})
            Dim objSound As New cPlaySound()

            ' A repeat count of 0 means play until stopped. The thread is read right after the
            ' start because cPlaySound keeps it in m_objThread, and it must still be alive after
            ' 600 ms.
            objSound.StartSound(szFile, True, 0)
            Dim objThread As Threading.Thread = CType(Field(objSound, "m_objThread"), Threading.Thread)
            Threading.Thread.Sleep(600)
            Assert.True(objThread.IsAlive)

            ' StopSound must end the thread. The test allows up to 2 seconds for that.
            objSound.StopSound()
            Assert.True(WaitUntil(Function() Not objThread.IsAlive, 2000))
        End Sub

        <Fact>
        Public Sub PlaySoundStopsAfterItsRepeatCountEachTimeItIsStarted()
            Dim szFile As String = Path.Combine(m_szFolder, "s.wav")
            File.WriteAllBytes(szFile, New Byte() {82, 73, 70, 70, 0, 0, 0, 0})
            Dim objSound As New cPlaySound()

            ' The same object is started twice, for 3 repeats and then for 1, so a restart after a
            ' finished run must work. Each run must end on its own and last at least 200 ms times
            ' (repeats + 1), less 10 ms of slack: 790 ms for 3 repeats, 390 ms for 1.
            For Each iTimes As Integer In {3, 1}
                Dim objWatch As Stopwatch = Stopwatch.StartNew()
                objSound.StartSound(szFile, True, iTimes)
                Dim objThread As Threading.Thread = CType(Field(objSound, "m_objThread"), Threading.Thread)
                Assert.True(WaitUntil(Function() Not objThread.IsAlive, 3000), "still repeating after " & iTimes & " repeats")
                Assert.True(objWatch.ElapsedMilliseconds >= 200 * (iTimes + 1) - 10)
            Next
            objSound.StopSound()
        End Sub

        <Fact>
        Public Sub PlaySoundOfAMissingFileStartsNothing()
            Dim objSound As New cPlaySound()
            ' A file that does not exist starts no thread, so m_objThread stays Nothing.
            objSound.StartSound(Path.Combine(m_szFolder, "missing.wav"), True, 0)
            Assert.Null(Field(objSound, "m_objThread"))
        End Sub

        '---------------------------------------------------------------- ListViewItemComparer

        <Theory>
        <InlineData("Numeric", ListViewItemComparer.TheSortOrder.Ascending, "10|9|100", "9|10|100")>
        <InlineData("Numeric", ListViewItemComparer.TheSortOrder.Descending, "10|9|100", "100|10|9")>
        <InlineData(Nothing, ListViewItemComparer.TheSortOrder.Ascending, "10|9|100", "10|100|9")>
        <InlineData("DateTime", ListViewItemComparer.TheSortOrder.Ascending, "2026-03-01|2025-12-31|2026-01-15", "2025-12-31|2026-01-15|2026-03-01")>
        Public Sub ListViewSortsRowsByTheColumnAsItsType(szType As String, eOrder As ListViewItemComparer.TheSortOrder, szRows As String, szSorted As String)
            ' Sorting uses column 1. The cases show the column types: "Numeric" orders 9, 10, 100
            ' (descending reverses that), no type compares the values as text ("10" < "100" <
            ' "9"), and "DateTime" orders the values by their parsed dates.
            Using lv As New ListView With {.View = View.Details}
                lv.Columns.Add("Name")
                lv.Columns.Add("Value")
                For Each szValue As String In szRows.Split("|"c)
                    lv.Items.Add(New ListViewItem({"row " & szValue, szValue}))
                Next

                lv.CreateControl()
                lv.ListViewItemSorter = New ListViewItemComparer With {.Column = 1, .ColumnDataType = szType, .SOrder = eOrder}
                lv.Sort()

                ' Reads column 1 in the list's order after the sort, joined with "|" to match the
                ' expected string.
                Assert.Equal(szSorted, String.Join("|", lv.Items.Cast(Of ListViewItem)().Select(Function(i) i.SubItems(1).Text)))
            End Using
        End Sub

        <Fact>
        Public Sub ComparerPutsAMissingRowFirstAndComparesNothingWhenSortingIsOff()
            Dim objComparer As New ListViewItemComparer With {.Column = 0}
            Dim objItem As New ListViewItem("b")

            ' A Nothing item comes before any real item: (Nothing, item) gives -1 and (item,
            ' Nothing) gives 1.
            Assert.Equal(-1, objComparer.Compare(Nothing, objItem))
            Assert.Equal(1, objComparer.Compare(objItem, Nothing))

            ' With sorting switched off, every pair compares as 0, whatever the text.
            objComparer.SortEnabled = False
            Assert.Equal(0, objComparer.Compare(New ListViewItem("a"), objItem))
        End Sub

        '---------------------------------------------------------------- table plan records (cCustomControl.vb)

        Private Shared Function AddBill(objTable As TablePlanDetRec, szFile As String, iOnEcr As Integer, lItems As Long, dtPrinted As Date, dtStored As Date) As cTablePlanStatusInfo
            ' Wraps AddInfo with fixed values for everything except the file name, the ECR, the
            ' item count and the two times. dtStored fills both of the parameters that follow
            ' dtPrinted.
            Return objTable.AddInfo(True, szFile, 12.5, dtPrinted, dtStored, dtStored, iOnEcr, 1, 2, 5, 1, lItems, "", "", False, False, 0, 0, "", "", "", "", "", "")
        End Function

        <Theory>
        <InlineData(0, 0, 1, TablePlanDetRec.TableStatus.eSeated)>
        <InlineData(0, 3, 1, TablePlanDetRec.TableStatus.eSeatedWithItems)>
        <InlineData(1, 3, 1, TablePlanDetRec.TableStatus.eInUseByAnotherClerk)>
        <InlineData(1, 3, 2026, TablePlanDetRec.TableStatus.eBillPrinted)>
        Public Sub BillStatusFollowsTheEcrTheItemsAndThePrintTime(iOnEcr As Integer, lItems As Long, iPrintedYear As Integer, eStatus As TablePlanDetRec.TableStatus)
            ' The cases run as follows. No ECR and no items gives eSeated. Items give
            ' eSeatedWithItems. Being on ECR 1 gives eInUseByAnotherClerk. A 2026 print date beats
            ' all of these and gives eBillPrinted, while year 1 counts as not printed.
            Dim objTable As New TablePlanDetRec()

            Dim objBill As cTablePlanStatusInfo = AddBill(objTable, "bill1", iOnEcr, lItems, New Date(iPrintedYear, 1, 1), Now)

            Assert.Equal(eStatus, objBill.m_eBillStatus)
            Assert.True(objTable.IsSeated)
            ' IsOpen holds only for a bill that is on an ECR and not yet printed.
            Assert.Equal(iOnEcr > 0 AndAlso iPrintedYear < 2000, objTable.IsOpen)
        End Sub

        <Fact>
        Public Sub BillsAreKeptByFileNameAndClearStatusEmptiesTheTable()
            Dim objTable As New TablePlanDetRec With {.m_TableStatus = TablePlanDetRec.TableStatus.eSeated, .m_lCovers = 4, .CustomerName = "Smith"}
            Dim objBill As cTablePlanStatusInfo = AddBill(objTable, "Bill1", 0, 0, Nothing, Now)

            ' "BILL1" finds the "Bill1" record, so file names are matched without case. The second
            ' call updates that record, and 2 items turn it to eSeatedWithItems instead of adding
            ' a second bill.
            Assert.Same(objBill, AddBill(objTable, "BILL1", 0, 2, Nothing, Now))
            Assert.Equal(1, objTable.StatusInfo.Count)
            Assert.Same(objBill, objTable.GetInfo("bill1"))
            Assert.Equal(TablePlanDetRec.TableStatus.eSeatedWithItems, objBill.m_eBillStatus)
            ' An empty file name adds nothing and returns Nothing.
            Assert.Null(AddBill(objTable, "", 0, 0, Nothing, Now))

            ' ClearStatus removes the bills, sets the table to eAvailable and empties the customer
            ' name. A second call on the cleared table returns False.
            Assert.True(objTable.ClearStatus())
            Assert.Equal(0, objTable.StatusInfo.Count)
            Assert.Equal(TablePlanDetRec.TableStatus.eAvailable, objTable.m_TableStatus)
            Assert.Equal("", objTable.CustomerName)
            Assert.False(objTable.ClearStatus())
        End Sub

        <Theory>
        <InlineData(0, 40, 30, 0, True)>
        <InlineData(0, 10, 30, 0, False)>
        <InlineData(3, 40, 30, 0, True)>
        <InlineData(1, 40, 30, 0, False)>
        <InlineData(0, 40, 0, 0, False)>
        Public Sub CheckTimesMarksSeatedBillsInactiveAfterTheMainTimeout(lItems As Long, iMinutesAgo As Integer, iMainTimeout As Integer, iBillTimeout As Integer, bInactive As Boolean)
            Dim objTable As New TablePlanDetRec()
            ' Only the lItems = 1 case puts the bill on an ECR, which shows that such a bill is
            ' never marked inactive. The cases run as follows: 40 minutes past a 30-minute main
            ' timeout is inactive, 10 minutes is not, a main timeout of 0 never fires, and 3 items
            ' off any ECR still time out.
            Dim iOnEcr As Integer = If(lItems = 1, 1, 0)
            Dim objBill As cTablePlanStatusInfo = AddBill(objTable, "bill1", iOnEcr, lItems, Nothing, Now.AddMinutes(-iMinutesAgo))

            objTable.CheckTimes(iBillTimeout, iMainTimeout)

            Assert.Equal(bInactive, objTable.Inactive)
            Assert.Equal(bInactive, objBill.m_bInactive)
        End Sub

        <Theory>
        <InlineData(40, 30, True)>
        <InlineData(10, 30, False)>
        Public Sub CheckTimesTimesAPrintedBillFromItsPrintTime(iMinutesAgo As Integer, iBillTimeout As Integer, bInactive As Boolean)
            Dim objTable As New TablePlanDetRec()
            ' Stored now but printed iMinutesAgo earlier. With the main timeout off, only the bill
            ' timeout applies, and it is measured from the print time: 40 minutes against 30 is
            ' inactive, 10 is not.
            AddBill(objTable, "bill1", 0, 2, Now.AddMinutes(-iMinutesAgo), Now)

            objTable.CheckTimes(iBillTimeout, 0)

            Assert.Equal(bInactive, objTable.Inactive)
        End Sub

        <Fact>
        Public Sub CheckTimesKeepsTheTableInactiveWhileAnyBillIsTimedOut()
            Dim objTable As New TablePlanDetRec()
            ' bill1 is 40 minutes old and bill2 is fresh. One bill past the 30-minute main timeout
            ' is enough to mark the whole table inactive.
            AddBill(objTable, "bill1", 0, 0, Nothing, Now.AddMinutes(-40))
            AddBill(objTable, "bill2", 0, 0, Nothing, Now)

            objTable.CheckTimes(0, 30)

            Assert.True(objTable.Inactive)
        End Sub

        <Theory>
        <InlineData(TablePlanDetRec.TableStatus.eSeated, TablePlanDetRec.TableStatus.eAvailable)>
        <InlineData(TablePlanDetRec.TableStatus.eOnHold, TablePlanDetRec.TableStatus.eOnHold)>
        Public Sub CheckTimesFreesATableWithNoBillsUnlessItIsOnHold(eBefore As TablePlanDetRec.TableStatus, eAfter As TablePlanDetRec.TableStatus)
            ' A table with no bills goes back to eAvailable unless it is eOnHold, which CheckTimes
            ' leaves alone.
            Dim objTable As New TablePlanDetRec With {.m_TableStatus = eBefore}
            objTable.CheckTimes(0, 0)
            Assert.Equal(eAfter, objTable.m_TableStatus)
        End Sub

        <Theory>
        <InlineData("0A1F", 10, True)>
        <InlineData("0A1F", 31, True)>
        <InlineData("0A1F", 1, False)>
        <InlineData("0A1", 1, False)>
        Public Sub BillUsesTheSeatsOfItsHexSeatKeys(szSeatKeys As String, iSeat As Integer, bUses As Boolean)
            ' The keys are read as two hex digits per seat: "0A1F" holds seats 10 and 31, but not
            ' 1. In "0A1" the odd trailing "1" does not count as seat 1. Every case here has keys,
            ' and in each LinkedToSeats is True.
            Dim objBill As New cTablePlanStatusInfo With {.m_szSeatKeys = szSeatKeys}
            Assert.Equal(bUses, objBill.UsesSeat(iSeat))
            Assert.True(objBill.LinkedToSeats())
        End Sub

        <Fact>
        Public Sub PrintedTimeIsShownAsHoursAndMinutesOnlyOnceABillIsPrinted()
            Dim objBill As New cTablePlanStatusInfo()
            ' A bill that was never printed shows an empty string. Once printed, it shows
            ' two-digit hours and minutes.
            Assert.Equal("", objBill.FormattedBillPrintedTime)
            objBill.m_dtTimeBillPrinted = New DateTime(2026, 12, 15, 9, 5, 0)
            Assert.Equal("09:05", objBill.FormattedBillPrintedTime)
        End Sub

        <Fact>
        Public Sub LevelLoadsItsBackImageFromTheFolder()
            MakeImage("floor.png", Color.Lime, Imaging.ImageFormat.Png)
            Dim objLevel As New cTablePlanHeadRec With {.BackImage = "floor.png"}

            ' InitImage joins the folder and BackImage directly, so the folder passed needs its
            ' trailing separator. It returns True once the picture loads into Image.
            Assert.True(objLevel.InitImage(m_szFolder & Path.DirectorySeparatorChar))
            Assert.Equal(Color.Lime.ToArgb(), CType(objLevel.Image, Bitmap).GetPixel(4, 4).ToArgb())

            objLevel.BackImage = "missing.png"
            ' A missing file returns False and leaves Image as Nothing, replacing the picture
            ' loaded before.
            Assert.False(objLevel.InitImage(m_szFolder & Path.DirectorySeparatorChar))
            Assert.Null(objLevel.Image)
            objLevel.BackImage = ""
            ' An empty BackImage needs no file, so it reports success even with a folder that has
            ' no trailing separator.
            Assert.True(objLevel.InitImage(m_szFolder))
        End Sub

        '---------------------------------------------------------------- Corners

        <Theory>
        <InlineData("1,2,3,4", 1, 2, 3, 4, -1)>
        <InlineData("5,5,5,5", 5, 5, 5, 5, 5)>
        Public Sub CornersReadAndWriteTheirTextForm(szText As String, iLL As Short, iLR As Short, iUL As Short, iUR As Short, iAll As Short)
            ' The text form lists the corners in the order LowerLeft, LowerRight, UpperLeft,
            ' UpperRight. All reads as their shared value, or -1 when they differ. ConvertToString
            ' must give back the exact text that was parsed.
            Dim objConverter As TypeConverter = TypeDescriptor.GetConverter(GetType(CornersProperty))

            Dim objCorners As CornersProperty = CType(objConverter.ConvertFromString(szText), CornersProperty)

            Assert.Equal({iLL, iLR, iUL, iUR, iAll}, {objCorners.LowerLeft, objCorners.LowerRight, objCorners.UpperLeft, objCorners.UpperRight, objCorners.All})
            Assert.Equal(szText, objConverter.ConvertToString(objCorners))
        End Sub

        <Theory>
        <InlineData("1,2")>
        <InlineData("a,b,c,d")>
        Public Sub CornersRefuseTextThatIsNotFourNumbers(szText As String)
            ' Two parts, or four parts that are not numbers, both end in NotSupportedException
            ' instead of a partly filled object.
            Assert.Throws(Of NotSupportedException)(Function() TypeDescriptor.GetConverter(GetType(CornersProperty)).ConvertFromString(szText))
        End Sub

        <Fact>
        Public Sub AllSetsEveryCornerAndShowsMinusOneWhileTheyDiffer()
            ' Setting All writes 6 to each corner. Changing one corner makes All read -1 and
            ' leaves the others at 6. Setting that corner back makes All read 6 again, so All is
            ' worked out from the corners each time it is read.
            Dim objCorners As New CornersProperty With {.All = 6}
            Assert.Equal({6S, 6S, 6S, 6S}, {objCorners.LowerLeft, objCorners.LowerRight, objCorners.UpperLeft, objCorners.UpperRight})

            objCorners.UpperLeft = 2
            Assert.Equal(-1S, objCorners.All)
            Assert.Equal(6S, objCorners.LowerRight)

            objCorners.UpperLeft = 6
            Assert.Equal(6S, objCorners.All)
        End Sub

        '---------------------------------------------------------------- cDetectCFVersion

        <Fact>
        Public Sub FrameworkCheckPassesWhereTheRegistryHasNoFrameworkKey()
            ' The first assertion fixes the precondition, a registry with no .NETFramework key
            ' under LocalMachine. The framework check must pass under it.
            Assert.Null(Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\Microsoft\.NETFramework"))
            Assert.True(cDetectCFVersion.IsCorrectFrameWork())
        End Sub
    End Class
End Namespace

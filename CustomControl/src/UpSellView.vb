Imports System.IO
Imports System.Drawing.Drawing2D
Imports System.Threading
Imports System.Threading.Thread


Namespace CustomControl


''' <summary>
''' Control that rotates image and video files, shows upsell items, or shows a temporary image. A
''' worker thread picks what to show and waits out its display time, while OnPaint draws it through
''' an off-screen buffer.
''' </summary>
Public Class UpSellView

    ''' <summary>
    ''' Off-screen buffer that OnPaint draws into before copying it to the screen. It is created on
    ''' demand at ClientSize and dropped by the Resize handler when the size changes.
    ''' </summary>
    Private m_bmpOffscreen As Bitmap = Nothing
    ''' <summary>
    ''' Image shown in screen-image mode. DoDraw loads it on the worker thread and disposes it
    ''' before each new item, or when a temporary image takes over.
    ''' </summary>
    Private m_objCurrentImage As Image = Nothing
    ''' <summary>
    ''' Image handed in through DisplayImage. This control owns it and disposes it when a different
    ''' image replaces it, or in ResetDisplayImage and ClearFiles.
    ''' </summary>
    Private m_objTempImage As Image = Nothing
    ''' <summary>
    ''' Lets the temp-image branch of DoDraw invalidate once per shown image instead of on every
    ''' pass of the worker loop.
    ''' </summary>
    Private m_bTempImageVisible As Boolean = False
    ''' <summary>
    ''' Lock shared by OnPaint on the UI thread and by the worker and record methods that change the
    ''' lists or dispose images, so a paint never draws an image while it is being freed.
    ''' </summary>
    Private m_objPaintLock As New Object
    Private m_objMediaPlayer As New cMediaPlayer(Me)
    ''' <summary>
    ''' Upsell records keyed by PLU number; a second add with the same number is ignored.
    ''' </summary>
    Private m_objUpSellPlus As New Hashtable
    ''' <summary>
    ''' Shown counts keyed by PLU number. They survive ClearUpSellRecs and are reset only by
    ''' ClearCounters, so counts build up across calls.
    ''' </summary>
    Private m_objUpSellPluCounters As New Hashtable
    ''' <summary>
    ''' Sorted, truncated list that DoPaint draws in upsell mode. It holds the same record objects
    ''' as the hashtable, not copies.
    ''' </summary>
    Private m_SortedValues As ArrayList
    Private m_szTitle As String
    Private m_iTitleFontSize As Integer = 12
    Private m_iItemFontSize As Integer = 12
    Private m_lMaxItems As Long = 4
    Private m_eDisplayMode As eDisplayMode = eDisplayMode.eScreenImages
    Private m_ePreviousModeFromTemp As eDisplayMode
    ''' <summary>
    ''' Seconds to keep upsell records up. With 0 they stay until the mode changes, and each pass
    ''' waits PictureDelay seconds.
    ''' </summary>
    Private m_iUpSellImageDelaySeconds As Integer = 0
    ''' <summary>
    ''' Set by public methods to cut short the worker's current wait. DoDraw resets it to False at
    ''' the start of each pass.
    ''' </summary>
    Private m_bAbortPicWait As Boolean
    Private m_iTerminalNo As Integer
    Private m_arrFiles As New ArrayList()
    Private m_iCurrentImageIndex As Integer
    Private m_bClerkOn As Boolean
    ''' <summary>
    ''' Worker state. DoWork sets eRunning and sets eNOTRunning when it exits; ShutDown sets eAbort
    ''' to end the loop and polls for eNOTRunning.
    ''' </summary>
    Private m_eRunningStatus As eThreadState = eThreadState.eNOTRunning

    Private m_objTimer As Thread
    ''' <summary>
    ''' Milliseconds the worker sleeps after a pass that showed nothing.
    ''' </summary>
    Private m_lThreadDelay As Integer = 1000

    Public Property ClerkOn() As Boolean
        Get
            Return m_bClerkOn
        End Get
        Set(Value As Boolean)
            m_bClerkOn = Value
        End Set
    End Property

    Public Property TerminalNo() As Integer
        Get
            Return m_iTerminalNo
        End Get
        Set(Value As Integer)
            m_iTerminalNo = Value
        End Set
    End Property

    ''' <summary>
    ''' Stops the worker: the abort status ends DoWork's loop and the wait loops, and AbortWait
    ''' releases a video wait. When bAppExit is False it polls every 500 ms until DoWork reports it
    ''' has stopped, giving up after 21 polls (about 10.5 s). On app exit it does not wait.
    ''' </summary>
    Public Sub ShutDown(bAppExit As Boolean)

        m_eRunningStatus = eThreadState.eAbort

        If m_objMediaPlayer IsNot Nothing Then
            m_objMediaPlayer.AbortWait()
        End If

        If m_objTimer IsNot Nothing Then

            Try
                ' A higher priority lets the lowest-priority worker get scheduled to notice the
                ' abort. Failures, such as the thread having already ended, are ignored.
                m_objTimer.Priority = ThreadPriority.Highest
            Catch ex As Exception
            End Try


            Dim iCount As Integer

            iCount = 0

            If bAppExit = False Then

                While m_eRunningStatus <> eThreadState.eNOTRunning
                    Sleep(500)
                    iCount = iCount + 1
                    If iCount > 20 Then
                        Exit While
                    End If
                End While

            End If

            m_objTimer = Nothing
        End If

        ' Set in every case, so the status reads stopped even if the poll timed out or was
        ' skipped.
        m_eRunningStatus = eThreadState.eNOTRunning

    End Sub

    Private m_iPictureDelay As Integer = 10
    Public Property PictureDelay() As Integer
        Get
            Return m_iPictureDelay
        End Get
        Set(Value As Integer)
            m_iPictureDelay = Value
        End Set
    End Property

    Public Property Title() As String
        Get
            Return m_szTitle
        End Get
        Set(Value As String)
            m_szTitle = Value
        End Set
    End Property

    Public Property TitleFontSize() As Integer
        Get
            Return m_iTitleFontSize
        End Get
        Set(Value As Integer)
            m_iTitleFontSize = Value
        End Set
    End Property

    Public Property ItemFontSize() As Integer
        Get
            Return m_iItemFontSize
        End Get
        Set(Value As Integer)
            m_iItemFontSize = Value
        End Set
    End Property

    Public Sub setSize()
        m_objMediaPlayer.SetSize()
        SafeInvalidate()
    End Sub

    ''' <summary>
    ''' Disposes each record's image and empties the hashtable and the sorted list under the paint
    ''' lock, so OnPaint never draws a disposed image. The sorted list holds the same objects, so
    ''' Clear runs twice on them; the second call finds the image already set to Nothing and does
    ''' nothing.
    ''' </summary>
    Public Sub ClearUpSellRecs()

        SyncLock m_objPaintLock

        If m_objUpSellPlus IsNot Nothing Then

            Dim enumDictionary As IDictionaryEnumerator
            Dim oEntry As DictionaryEntry
            Dim objUpSellPluRec As cUpSellPluRec

            enumDictionary = m_objUpSellPlus.GetEnumerator

            While enumDictionary.MoveNext

                oEntry = enumDictionary.Current
                objUpSellPluRec = oEntry.Value
                If objUpSellPluRec IsNot Nothing Then
                    objUpSellPluRec.Clear()
                End If

            End While

            m_objUpSellPlus.Clear()

        End If


        If m_SortedValues IsNot Nothing Then

            Dim objUpSellPluRec As cUpSellPluRec

            For Each objUpSellPluRec In m_SortedValues
                If objUpSellPluRec IsNot Nothing Then
                    objUpSellPluRec.Clear()
                End If
            Next

            m_SortedValues.Clear()

        End If

        End SyncLock

    End Sub

    Public Property MaxItems() As Long
        Get
            Return m_lMaxItems
        End Get
        Set(Value As Long)
            m_lMaxItems = Value
        End Set
    End Property

    ''' <summary>
    ''' One upsell item. It also serves as the IComparer for sorting; there only the instance's
    ''' SortType matters, not its data.
    ''' </summary>
    Private Class cUpSellPluRec
        Implements IComparer

        Public m_objImage As Image = Nothing
        Public m_szPluDesc As String = String.Empty
        Public m_lPluNo As Long
        Public m_dPluPrice As Double
        Public m_szPluNotes As String
        Public m_lCounter As Long

        Public Sub Clear()
            If m_objImage IsNot Nothing Then
                m_objImage.Dispose()
                m_objImage = Nothing
            End If
        End Sub

        Public Enum eSortType
            eCounter = 0
            ePrice = 1
        End Enum

        Public m_eSortType As eSortType

        Public Property SortType() As eSortType
            Get
                Return m_eSortType
            End Get
            Set(Value As eSortType)
                m_eSortType = Value
            End Set
        End Property

        ''' <summary>
        ''' eCounter sorts by shown count ascending, so the least-shown items come first. ePrice,
        ''' and any other value, sorts by price descending because the arguments are swapped; for
        ''' example, prices 5.00 and 2.50 put 5.00 first. Both arguments must be records, or an
        ''' ArgumentException is thrown.
        ''' </summary>
        Public Function Compare(x As Object, y As Object) As Integer Implements IComparer.Compare

            If Not (TypeOf x Is cUpSellPluRec And TypeOf y Is cUpSellPluRec) Then
                Throw New ArgumentException("Objects to compare must be of type 'FileInfo'")
            End If

            Dim objRec1, objRec2 As cUpSellPluRec
            Dim iReturnValue As Integer

            objRec1 = CType(x, cUpSellPluRec)
            objRec2 = CType(y, cUpSellPluRec)

            'can make differeing sort orders by swapping objRec1 and objRec2)

            Select Case m_eSortType

                Case eSortType.eCounter

                    iReturnValue = objRec1.m_lCounter.CompareTo(objRec2.m_lCounter)

                Case eSortType.ePrice

                    iReturnValue = objRec2.m_dPluPrice.CompareTo(objRec1.m_dPluPrice)

                Case Else

                    iReturnValue = objRec2.m_dPluPrice.CompareTo(objRec1.m_dPluPrice)

            End Select

            Return iReturnValue

        End Function

    End Class

    ''' <summary>
    ''' Per-PLU running total of how often an item was chosen for display, used to seed the counter
    ''' of a new record.
    ''' </summary>
    Private Class cUpSellPluCounters

        Public m_lPluNo As Long
        Public m_lShownTimes As Long

    End Class

    ''' <summary>
    ''' After this every PLU counts as never shown, so the counter sort treats all items alike.
    ''' </summary>
    Public Sub ClearCounters()

        m_objUpSellPluCounters.Clear()

    End Sub

    ''' <summary>
    ''' Disposes both images and empties the playlist. The temp image is no longer flagged as
    ''' visible. The index is left as it is; DoDraw copes with an index past the end.
    ''' </summary>
    Public Sub ClearFiles()

        If m_objCurrentImage IsNot Nothing Then
            m_objCurrentImage.Dispose()
            m_objCurrentImage = Nothing
        End If

        If m_objTempImage IsNot Nothing Then
            m_objTempImage.Dispose()
            m_objTempImage = Nothing
        End If

        m_bTempImageVisible = False

        m_arrFiles.Clear()

    End Sub

    Public Sub AddFile(objFileItem As cFileItem)
        m_arrFiles.Add(objFileItem)
    End Sub

    ''' <summary>
    ''' Returns the images and videos that fit this terminal, the time of day and the date range.
    ''' ShowType is not checked here; DoDraw applies it when an item comes up.
    ''' </summary>
    Public Function ReturnPlayList(dtNow As DateTime, iTerminalNo As Integer) As ArrayList
        Dim arrPlayList As New ArrayList

        If m_arrFiles.Count > 0 Then

            Dim objFileItem As cFileItem

            For Each objFileItem In m_arrFiles

                If objFileItem IsNot Nothing Then

                    If objFileItem.TerminalOK(iTerminalNo) Then
                        If objFileItem.TimeOK(dtNow) Then
                            If objFileItem.DatesOK(dtNow) Then
                                Select Case objFileItem.FileType
                                    Case cFileItem.eFileType.eImage
                                        arrPlayList.Add(objFileItem)
                                    Case cFileItem.eFileType.eVideo
                                        arrPlayList.Add(objFileItem)
                                End Select
                            End If
                        End If
                    End If

                End If

            Next

        End If

        Return arrPlayList

    End Function

    Private Enum eDisplayMode

        eUpsellRecs = 0
        eScreenImages = 1
        eTempShowImage = 2

    End Enum

    Private Enum eThreadState

        eNOTRunning = 0
        eRunning = 1
        eAbort = 2

    End Enum

    ''' <summary>
    ''' Worker loop started by the constructor. DoDraw blocks for the display time of what it shows,
    ''' so the 1 s sleep happens only when nothing was shown. This keeps an empty or filtered-out
    ''' playlist from spinning. The status is checked again before sleeping, so a shutdown is not
    ''' held up for a further second.
    ''' </summary>
    Private Sub DoWork()

        m_eRunningStatus = eThreadState.eRunning

        While m_eRunningStatus = eThreadState.eRunning
            If DoDraw() = False Then
                If m_eRunningStatus = eThreadState.eRunning Then
                    Sleep(m_lThreadDelay)
                End If
            End If
        End While

        m_eRunningStatus = eThreadState.eNOTRunning

    End Sub

    ''' <summary>
    ''' Adds one record unless its PLU is already present. The image path is the folder, then
    ''' "PluNotes\", then the file name, so szImageFolder must end with a path separator. The
    ''' counter is seeded from the shown-count table, so the counter sort favours items shown fewer
    ''' times before.
    ''' </summary>
    Public Sub AddUpSellPlu(szImageFolder As String, lPluNo As Long, szImageFile As String, szPluDesc As String, dPluPrice As Double, szPluNotes As String)

        SyncLock m_objPaintLock

        If Not m_objUpSellPlus.ContainsKey(lPluNo) Then

            Dim objUpSellPluRec As New cUpSellPluRec
            objUpSellPluRec.m_lPluNo = lPluNo
            objUpSellPluRec.m_szPluDesc = szPluDesc
            objUpSellPluRec.m_szPluNotes = szPluNotes
            objUpSellPluRec.m_dPluPrice = dPluPrice

            If szImageFile.Length > 0 Then
                objUpSellPluRec.m_objImage = cImageCache.ImageFromFile(szImageFolder & "PluNotes\" & szImageFile, True)
            End If

            If m_objUpSellPluCounters.ContainsKey(lPluNo) Then
                Dim objUpSellPluCounters As cUpSellPluCounters
                objUpSellPluCounters = m_objUpSellPluCounters.Item(lPluNo)
                objUpSellPluRec.m_lCounter = objUpSellPluCounters.m_lShownTimes
            Else
                objUpSellPluRec.m_lCounter = 0
            End If

            m_objUpSellPlus.Add(lPluNo, objUpSellPluRec)

        End If

        End SyncLock

    End Sub

    ''' <summary>
    ''' Returns a new list holding the same value objects as the table, so sorting or trimming it
    ''' leaves the table intact.
    ''' </summary>
    Public Function GetValues(ByVal table As Hashtable) As ArrayList
        Return New ArrayList(table.Values)
    End Function

    ''' <summary>
    ''' Returns True once the current time has reached dtNextTime. It also returns True when
    ''' dtNextTime lies more than iSeconds + 1 seconds ahead, as after the clock is set back.
    ''' Example: iSeconds 10 with dtNextTime 30 s ahead gives True; 5 s ahead gives False.
    ''' </summary>
    Private Function TimerNowDue(ByRef dtNextTime As DateTime, iSeconds As Integer) As Boolean

        Dim dtNow As DateTime
        Dim tsSpan As TimeSpan

        dtNow = DateTime.Now
        tsSpan = dtNextTime - dtNow


        If DateTime.Compare(dtNow, dtNextTime) >= 0 Then
            'dtime now is on or after next time
            TimerNowDue = True
        Else
            If tsSpan.TotalSeconds < 0 Then
                TimerNowDue = True
                'need to reset in case of clock being changed
            ElseIf tsSpan.TotalSeconds > (iSeconds + 1) Then
                TimerNowDue = True
                'need to reset in case of clock being changed
            Else
                TimerNowDue = False
            End If

        End If

    End Function


    ''' <summary>
    ''' Steps to the next file and wraps to 0 past the end. Example: with 3 files, index 2 becomes
    ''' 3, which is past 2, so it becomes 0. With no files the index is reset to 0.
    ''' </summary>
    Private Sub AdvanceIndex()

        If m_arrFiles.Count > 0 Then
            Try
                m_iCurrentImageIndex = m_iCurrentImageIndex + 1
                If m_iCurrentImageIndex > m_arrFiles.Count - 1 Then
                    m_iCurrentImageIndex = 0
                End If
            Catch ex As Exception

            End Try
        Else
            m_iCurrentImageIndex = 0
        End If

    End Sub


    ''' <summary>
    ''' Runs one display step for the current mode on the worker thread. It returns True if
    ''' something was shown, which tells DoWork to skip its idle sleep. In screen-image and upsell
    ''' modes it blocks for the display time. Public methods change the mode and set m_bAbortPicWait
    ''' to end that wait early.
    ''' </summary>
    Public Function DoDraw() As Boolean

        Dim bPainted As Boolean = False
        Dim objFileItem As cFileItem = Nothing
        Dim dtNow As DateTime = DateTime.Now

        m_bAbortPicWait = False

        Select Case m_eDisplayMode

            Case eDisplayMode.eTempShowImage

                ' Frees the screen image while a temporary image is up. m_bTempImageVisible limits
                ' the repaint to the first pass.
                If m_objTempImage IsNot Nothing Then

                    SyncLock m_objPaintLock
                        If m_objCurrentImage IsNot Nothing Then
                            m_objCurrentImage.Dispose()
                            m_objCurrentImage = Nothing
                        End If
                    End SyncLock

                    bPainted = True

                    If m_bTempImageVisible = False Then
                        SafeInvalidate()
                        m_bTempImageVisible = True
                    End If

                End If


            Case eDisplayMode.eScreenImages

                If m_arrFiles.Count > 0 Then

                    ' An index left past the end, as after ClearFiles, throws here and is taken as
                    ' no item. AdvanceIndex then wraps it.
                    Try
                        objFileItem = CType(m_arrFiles.Item(m_iCurrentImageIndex), cFileItem)
                    Catch ex As Exception
                        objFileItem = Nothing
                    End Try


                    If objFileItem IsNot Nothing Then

                        Dim bOK As Boolean = False

                        ' eLoggedOn shows only while a clerk is logged on and eLoggedOff only
                        ' while none is; other values always show.
                        Select Case objFileItem.ShowType
                            Case cFileItem.enumShowType.eAlways
                                bOK = True
                            Case cFileItem.enumShowType.eLoggedOn
                                bOK = ClerkOn
                            Case cFileItem.enumShowType.eLoggedOff
                                bOK = Not ClerkOn
                            Case Else
                                bOK = True
                        End Select

                        If bOK Then
                            If objFileItem.TerminalOK(TerminalNo) Then
                                If objFileItem.TimeOK(dtNow) Then
                                    If objFileItem.DatesOK(dtNow) Then
                                        ' The old image is disposed under the paint lock, so
                                        ' OnPaint cannot draw it while it is freed.
                                        SyncLock m_objPaintLock
                                            If m_objCurrentImage IsNot Nothing Then
                                                m_objCurrentImage.Dispose()
                                                m_objCurrentImage = Nothing
                                            End If
                                        End SyncLock
                                        Select Case objFileItem.FileType
                                            Case cFileItem.eFileType.eImage
                                                m_objCurrentImage = cImageCache.ImageFromFile(objFileItem.FileName, True)
                                                If m_objCurrentImage IsNot Nothing Then
                                                    WaitForImageDelay(objFileItem.Delay)
                                                    bPainted = True
                                                End If
                                            Case cFileItem.eFileType.eVideo
                                                ' If Play fails, the player is closed and the pass
                                                ' reports nothing shown, so the worker idles. On
                                                ' success WaitForFinish is given the item's Delay.
                                                If m_objMediaPlayer.Play(objFileItem.FileName, False, False) Then
                                                    m_objMediaPlayer.WaitForFinish(objFileItem.Delay)
                                                    bPainted = True
                                                Else
                                                    m_objMediaPlayer.Close()
                                                End If
                                        End Select
                                    End If
                                End If
                            End If
                        End If

                    End If

                    ' The index moves on even when the item was skipped, so a filtered-out item
                    ' does not stall the rotation.
                    AdvanceIndex()

                End If

            Case eDisplayMode.eUpsellRecs


                If m_SortedValues IsNot Nothing Then
                    If m_SortedValues.Count > 0 Then

                        ' Shows the records for m_iUpSellImageDelaySeconds, or PictureDelay when
                        ' that is 0. If the wait ran its full length and a time was set, the
                        ' records are cleared and the view falls back to screen images. If a new
                        ' DisplayItems call cut the wait short, the records stay for the next
                        ' pass.
                        WaitForUpsellDelay(m_iUpSellImageDelaySeconds)

                        bPainted = True

                        If m_bAbortPicWait = False And m_iUpSellImageDelaySeconds > 0 Then
                            ClearUpSellRecs()
                            m_eDisplayMode = eDisplayMode.eScreenImages
                        End If

                    End If
                End If

        End Select

        DoDraw = bPainted

    End Function

    ''' <summary>
    ''' Repaints, then waits iDelay seconds, or PictureDelay when iDelay is below 1. For example,
    ''' iDelay 0 with PictureDelay 10 waits 10 s. The wait runs in steps of about a second and ends
    ''' early on shutdown, on m_bAbortPicWait, or when the display mode differs from the mode on
    ''' entry.
    ''' </summary>
    Private Sub WaitForImageDelay(iDelay As Integer)

        Dim dtEndWait As DateTime
        Dim eStartingDisplayMode As eDisplayMode = m_eDisplayMode

        If m_objCurrentImage IsNot Nothing Then
            If m_eRunningStatus = eThreadState.eRunning Then

                SafeInvalidate()

                If iDelay < 1 Then
                    dtEndWait = DateTime.Now.AddSeconds(m_iPictureDelay)
                Else
                    dtEndWait = DateTime.Now.AddSeconds(iDelay)
                End If

                Do While DateTime.Compare(DateTime.Now, dtEndWait) < 0
                    If m_eRunningStatus <> eThreadState.eRunning Then Exit Do
                    WaitSeconds(1000)
                    If m_bAbortPicWait Then Exit Do
                    If eStartingDisplayMode <> m_eDisplayMode Then Exit Do
                Loop

            End If

        End If


    End Sub


    ''' <summary>
    ''' Uses the same timing rules as WaitForImageDelay but needs no current image, since the upsell
    ''' rows are drawn from the sorted list.
    ''' </summary>
    Private Sub WaitForUpsellDelay(iDelay As Integer)

        ' works slightly different from image delay as if the records in the list change then it is best not to wait the normal amount 
        ' as it can make the picture display slowly
        Dim dtEndWait As DateTime
        Dim eStartingDisplayMode As eDisplayMode = m_eDisplayMode

        If m_eRunningStatus = eThreadState.eRunning Then

            SafeInvalidate()

            If iDelay < 1 Then
                dtEndWait = DateTime.Now.AddSeconds(m_iPictureDelay)
            Else
                dtEndWait = DateTime.Now.AddSeconds(iDelay)
            End If

            Do While DateTime.Compare(DateTime.Now, dtEndWait) < 0
                If m_eRunningStatus <> eThreadState.eRunning Then Exit Do
                WaitSeconds(1000)
                If m_bAbortPicWait Then Exit Do
                If eStartingDisplayMode <> m_eDisplayMode Then Exit Do
            Loop

        End If


    End Sub

    ''' <summary>
    ''' Waits about one second as five 200 ms sleeps. m_bAbortPicWait is checked before each, so an
    ''' abort is noticed within about 200 ms.
    ''' </summary>
    Private Sub WaitSeconds(iMS As Integer)

        Dim i As Integer

        For i = 1 To 5
            If m_bAbortPicWait Then Exit For
            Sleep(200)
        Next

    End Sub

    Private Delegate Sub DelegateInvalidate() ' declare a delegate procedure
    ''' <summary>
    ''' Callable from any thread. Off the UI thread it calls itself again through Invoke, which
    ''' blocks until the UI thread runs it. Exceptions from Invoke, such as when the window handle
    ''' does not exist, are swallowed.
    ''' </summary>
    Public Sub SafeInvalidate()

        If Me.InvokeRequired Then

            Dim d As New DelegateInvalidate(AddressOf SafeInvalidate)
            Try
                Invoke(d)
            Catch ex As Exception

            End Try

        Else

            Invalidate()
        End If

    End Sub

    ''' <summary>
    ''' Shows objImage in place of the current view and takes ownership of it. The mode is saved
    ''' only when not already showing a temp image, so repeated calls keep the mode to return to.
    ''' The previous temp image is disposed unless it is the same object. The abort flags release
    ''' the worker's image or video wait.
    ''' </summary>
    Public Sub DisplayImage(objImage As Image)

        m_bTempImageVisible = False

        If m_eDisplayMode <> eDisplayMode.eTempShowImage Then
            m_ePreviousModeFromTemp = m_eDisplayMode
        End If

        SyncLock m_objPaintLock
            If m_objTempImage IsNot Nothing AndAlso m_objTempImage IsNot objImage Then
                m_objTempImage.Dispose()
            End If
            m_objTempImage = objImage
        End SyncLock
        m_eDisplayMode = eDisplayMode.eTempShowImage
        m_bAbortPicWait = True

        If m_objMediaPlayer IsNot Nothing Then
            m_objMediaPlayer.AbortWait()
        End If

        SafeInvalidate()

    End Sub

    ''' <summary>
    ''' Disposes the temp image and restores the mode saved by DisplayImage. It also aborts the
    ''' worker's current wait so the restored view comes up promptly.
    ''' </summary>
    Public Sub ResetDisplayImage()

        If m_objTempImage IsNot Nothing Then
            m_objTempImage.Dispose()
            m_objTempImage = Nothing
        End If

        If m_ePreviousModeFromTemp <> eDisplayMode.eTempShowImage Then
            m_eDisplayMode = m_ePreviousModeFromTemp
            m_bAbortPicWait = True
        End If

        SafeInvalidate()

    End Sub


    ''' <summary>
    ''' Builds the upsell list from the added records. The title is kept only when exactly one rule
    ''' fired. With bSubTotal items sort by price, highest first; otherwise by shown count, least
    ''' shown first. The list is cut to MaxItems, and each kept item's shown count goes up by one.
    ''' With items, the view switches to upsell mode for iSecondsToShow; with none it returns to
    ''' screen images, or does nothing if already there.
    ''' </summary>
    Public Sub DisplayItems(lRulesTriggerd As Long, szDesc As String, bSubTotal As Boolean, iTitleSize As Integer, iItemsSize As Integer, iMaxToShow As Integer, iSecondsToShow As Integer)

        Dim bItemsTriggered = False
        Dim iMaxToDisplay As Integer
        Dim iItemsToRemove As Integer

        If lRulesTriggerd = 1 Then
            m_szTitle = szDesc
        Else
            m_szTitle = String.Empty
        End If

        m_iTitleFontSize = iTitleSize
        m_iItemFontSize = iItemsSize
        m_lMaxItems = iMaxToShow

        SyncLock m_objPaintLock

        If m_objUpSellPlus IsNot Nothing Then

            If m_objUpSellPlus.Count > 0 Then

                Dim objUpSellPluRec As New cUpSellPluRec

                If bSubTotal Then
                    objUpSellPluRec.SortType = cUpSellPluRec.eSortType.ePrice
                Else
                    objUpSellPluRec.SortType = cUpSellPluRec.eSortType.eCounter
                End If

                m_SortedValues = GetValues(m_objUpSellPlus)
                m_SortedValues.Sort(objUpSellPluRec)

                If m_SortedValues.Count > 0 Then
                    ' Example: 6 records with MaxItems 4 gives iMaxToDisplay 4, and 2 records are
                    ' removed from index 4. MaxItems 0 removes them all, so no item counts as
                    ' triggered.
                    If m_SortedValues.Count > m_lMaxItems Then
                        iMaxToDisplay = CInt(m_lMaxItems)
                    Else
                        iMaxToDisplay = m_SortedValues.Count
                    End If
                End If

                iItemsToRemove = m_SortedValues.Count - iMaxToDisplay

                If iItemsToRemove > 0 Then
                    m_SortedValues.RemoveRange(iMaxToDisplay, iItemsToRemove)
                End If

                'then increment the counters in the signal register table
                Dim objUpSellPluRec1 As cUpSellPluRec
                Dim objUpSellPluCounters As cUpSellPluCounters

                For Each objUpSellPluRec1 In m_SortedValues
                    If m_objUpSellPluCounters.ContainsKey(objUpSellPluRec1.m_lPluNo) Then
                        objUpSellPluCounters = m_objUpSellPluCounters.Item(objUpSellPluRec1.m_lPluNo)
                    Else
                        objUpSellPluCounters = New cUpSellPluCounters
                        m_objUpSellPluCounters.Add(objUpSellPluRec1.m_lPluNo, objUpSellPluCounters)
                    End If
                    bItemsTriggered = True
                    objUpSellPluCounters.m_lShownTimes = objUpSellPluCounters.m_lShownTimes + 1
                Next

            End If

        End If

        End SyncLock

        ' With nothing to show, the abort flags make the worker leave its upsell wait without
        ' clearing records, and the next pass rotates screen images.
        If bItemsTriggered = False Then
            If m_eDisplayMode <> eDisplayMode.eScreenImages Then
                m_eDisplayMode = eDisplayMode.eScreenImages
                m_bAbortPicWait = True
                If m_objMediaPlayer IsNot Nothing Then
                    m_objMediaPlayer.AbortWait()
                End If
            Else
                Exit Sub
            End If
        Else

            If m_eDisplayMode <> eDisplayMode.eUpsellRecs Then
                m_eDisplayMode = eDisplayMode.eUpsellRecs
            End If

            ' Set even when already in upsell mode, so a running wait ends and the new list and
            ' time take effect on the next pass.
            m_bAbortPicWait = True

            If m_objMediaPlayer IsNot Nothing Then
                m_objMediaPlayer.AbortWait()
            End If

            m_iUpSellImageDelaySeconds = iSecondsToShow

        End If

    End Sub

    ''' <summary>
    ''' Once the off-screen buffer exists, the background fill is skipped. DoPaint clears the whole
    ''' buffer itself, so the screen is not blanked before the buffer is copied over it.
    ''' </summary>
    Protected Overrides Sub OnPaintBackground(pevent As PaintEventArgs)
        If m_bmpOffscreen Is Nothing Then
            MyBase.OnPaintBackground(pevent)
        End If
    End Sub

    'Paint event handler...
    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)

        ' Painting holds the same lock as the worker and record methods, so images and the sorted
        ' list cannot be disposed or changed mid-draw. Any failure, such as a zero-sized client
        ' area making the Bitmap constructor throw, is swallowed and nothing is drawn.
        SyncLock m_objPaintLock

            Try

                Dim g As Graphics

                If m_bmpOffscreen Is Nothing Then

                    Try
                        m_bmpOffscreen = New Bitmap(ClientSize.Width, ClientSize.Height)
                    Catch ex As Exception

                    End Try

                End If


                Try

                    g = Graphics.FromImage(m_bmpOffscreen)

                Catch ex As Exception
                    g = Nothing

                End Try

                If Not g Is Nothing Then
                    DoPaint(g)
                    DrawImage(e.Graphics, m_bmpOffscreen)
                    g.Dispose()
                    g = Nothing
                End If

            Catch ex As Exception


            End Try

        End SyncLock

    End Sub

    ''' <summary>
    ''' Clears the buffer to BackColor and draws the current mode: the upsell rows, the current
    ''' screen image or the temp image.
    ''' </summary>
    Private Sub DoPaint(g As Graphics)


        g.Clear(BackColor)

        Select Case m_eDisplayMode

            Case eDisplayMode.eUpsellRecs

                Dim objRec As cUpSellPluRec
                Dim iCurrentY As Integer = 0
                Dim iItemHeight As Integer
                Dim iTotalGap As Integer

                Dim objRect As New Rectangle
                Dim arrPLus As New ArrayList
                Dim objBrush As New SolidBrush(Color.White)
                Dim sizTitle As New SizeF

                If m_SortedValues IsNot Nothing Then
                    ' A shallow copy, so the row loop walks its own list while the records are
                    ' shared.
                    arrPLus = CType(m_SortedValues.Clone, ArrayList)
                Else
                    arrPLus = Nothing
                End If

                If arrPLus IsNot Nothing Then
                    If arrPLus.Count > 0 Then

                        Dim iTitleHeight As Integer

                        ' The font size is clamped to at least 1 and written back to the field.
                        If m_iTitleFontSize < 1 Then m_iTitleFontSize = 1

                        Dim TitleStringFormat As New StringFormat
                        Dim TitleFont As Font = cFonts.GetFont(Me.Font.Name, m_iTitleFontSize, FontStyle.Bold)
                        Dim TitleFontBrush As New SolidBrush(Color.Black)


                        TitleStringFormat.Alignment = StringAlignment.Center
                        TitleStringFormat.LineAlignment = StringAlignment.Center

                        ' The title band is as tall as one measured line in the title font.
                        sizTitle = g.MeasureString("X", TitleFont)
                        iTitleHeight = CInt(sizTitle.Height)

                        FillRoundedRectangle(objBrush, 6, New System.Drawing.Rectangle(0, 0, Me.ClientRectangle.Width, iTitleHeight), g)
                        g.DrawString(m_szTitle, TitleFont, TitleFontBrush, New RectangleF(0, 0, Me.ClientRectangle.Width, iTitleHeight), TitleStringFormat)

                        TitleFont.Dispose()
                        TitleStringFormat.Dispose()
                        TitleFontBrush.Dispose()

                        TitleFontBrush = Nothing

                        iCurrentY = iTitleHeight + 2

                        iTotalGap = 3 * (arrPLus.Count - 1)

                        ' Rows share the space below the title and a 2 px gap, with 3 px between
                        ' rows. Example: client height 400, title 20 and 4 rows give gaps of 9 and
                        ' (400 − 9 − 20 − 2) / 4 = 92.25. That gives rows of 92 px starting at y
                        ' 22, 117, 212 and 307.
                        iItemHeight = CInt((Me.ClientRectangle.Height - iTotalGap - iTitleHeight - 2) / (arrPLus.Count))
                        For Each objRec In arrPLus

                            objRect.Height = iItemHeight
                            objRect.Width = Width
                            objRect.Y = iCurrentY
                            objRect.X = 0

                            DrawItem(g, objRect, objRec, objBrush)

                            iCurrentY = iCurrentY + iItemHeight + 3

                        Next
                    End If
                End If
                objBrush.Dispose()


            Case eDisplayMode.eScreenImages
                If m_objCurrentImage IsNot Nothing Then
                    DrawImage(m_objCurrentImage, ClientRectangle, g, True)
                End If
            Case eDisplayMode.eTempShowImage
                If m_objTempImage IsNot Nothing Then
                    DrawImage(m_objTempImage, ClientRectangle, g, True)
                End If
        End Select

    End Sub

    ''' <summary>
    ''' Draws one row: a rounded box in the given brush, an optional picture on the left, the
    ''' description and price on a first line, and the notes below.
    ''' </summary>
    Private Sub DrawItem(g As Graphics, objRect As Rectangle, objUpSellPluRec As cUpSellPluRec, b As Brush)

        FillRoundedRectangle(b, 6, objRect, g)

        Dim iX As Integer = 5
        Dim objDestinationRect As RectangleF

        If objUpSellPluRec.m_objImage IsNot Nothing Then

            Dim iImageWidth As Integer
            Dim iImageHeight As Integer

            iImageWidth = objUpSellPluRec.m_objImage.Width
            iImageHeight = objUpSellPluRec.m_objImage.Height

            Dim iAvailablePicWidth As Integer = 200
            Dim iAvailablePicHeight As Integer = objRect.Height - 10

            Dim iNewWidth As Integer
            Dim iNewHeight As Integer
            ' The picture is fitted into a box 200 px wide and 10 px shorter than the row, using
            ' the smaller scale to keep its aspect. Example: a 400×100 image in a 92 px row has a
            ' 200×82 box and scales of 0.5 and 0.82. The 0.5 scale gives 200×50, placed 21 px
            ' below the row top, and the text starts at x 208.
            Dim dScallyX As Double = iAvailablePicWidth / iImageWidth
            Dim dScallyY As Double = iAvailablePicHeight / iImageHeight


            If dScallyX < dScallyY Then

                iNewWidth = CInt(iImageWidth * dScallyX)
                iNewHeight = CInt(iImageHeight * dScallyX)

            Else

                iNewWidth = CInt(iImageWidth * dScallyY)
                iNewHeight = CInt(iImageHeight * dScallyY)

            End If

            Dim iTop As Integer

            iTop = CInt(objRect.Height / 2 - iNewHeight / 2)

            iTop = iTop + objRect.Y

            DrawImage(objUpSellPluRec.m_objImage, New Rectangle(objRect.X + iX, iTop, iNewWidth, iNewHeight), g, True)
            iX = objRect.X + iX + 3 + iNewWidth

        End If

        objDestinationRect = New RectangleF
        Dim objFont As Font = cFonts.GetFont(Me.Font.Name, 16, FontStyle.Bold)
        Dim objSmallFont As Font = cFonts.GetFont(Me.Font.Name, 12, FontStyle.Regular)
        Dim sf As New StringFormat
        Dim sizDescription As New SizeF
        Dim FontBrush As New SolidBrush(Color.Black)

        sf.Alignment = StringAlignment.Near
        sf.LineAlignment = StringAlignment.Center

        sizDescription = g.MeasureString("A", objFont)

        objDestinationRect.X = iX
        objDestinationRect.Y = objRect.Y
        objDestinationRect.Width = objRect.Width - iX
        ' The first line is one line of the 16 pt bold font plus 6 px.
        objDestinationRect.Height = sizDescription.Height + 6

        g.DrawString(objUpSellPluRec.m_szPluDesc, objFont, FontBrush, objDestinationRect, sf)

        ' The price goes right-aligned in the same rectangle as the description, with two
        ' decimals. It is left out when it is zero.
        sf.Alignment = StringAlignment.Far

        If objUpSellPluRec.m_dPluPrice <> 0 Then
            g.DrawString(Format(objUpSellPluRec.m_dPluPrice, "#0.00"), objFont, FontBrush, objDestinationRect, sf)
        End If

        objDestinationRect.X = iX

        objDestinationRect.Y = objDestinationRect.Y + sizDescription.Height + 6
        objDestinationRect.Width = objRect.Width - iX
        ' The notes take the rest of the row below the first line, vertically centred.
        objDestinationRect.Height = objRect.Y + objRect.Height - objDestinationRect.Y

        sf.Alignment = StringAlignment.Near

        g.DrawString(objUpSellPluRec.m_szPluNotes, objSmallFont, FontBrush, objDestinationRect, sf)
        FontBrush.Dispose()
        objFont.Dispose()
        objSmallFont.Dispose()
        sf.Dispose()

    End Sub

    ''' <summary>
    ''' Starts the worker thread at lowest priority as soon as the control is built. It is a
    ''' foreground thread and keeps the process alive until DoWork ends; ShutDown is what ends it.
    ''' </summary>
    Public Sub New()

        MyBase.New()

        InitializeComponent()

        m_objTimer = New Thread(New ThreadStart(AddressOf DoWork))
        m_objTimer.Name = "UpSellViewDoWork"
        m_objTimer.Priority = ThreadPriority.Lowest
        m_objTimer.Start()

    End Sub


    Private Sub UpSellView_MouseDown(sender As Object, e As MouseEventArgs) Handles Me.MouseDown
        Sleep(0)
    End Sub

    ''' <summary>
    ''' Drops the buffer when its size differs from the control's Size, so the next OnPaint creates
    ''' one at the current client size.
    ''' </summary>
    Private Sub UpSellView_Resize(sender As Object, e As EventArgs) Handles Me.Resize

        ' Make sure we dont try and draw onto a bitmap smaller than the control being resized
        If m_bmpOffscreen IsNot Nothing Then
            If m_bmpOffscreen.Size <> Me.Size Then
                Try
                    m_bmpOffscreen.Dispose()
                    m_bmpOffscreen = Nothing
                Catch ex As Exception
                End Try
            End If
        End If

    End Sub


End Class
End Namespace

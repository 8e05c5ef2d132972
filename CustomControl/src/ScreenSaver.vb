' A control that starts a lowest-priority background thread in its constructor. While drawing is
' enabled, that thread steps either a slideshow of image files or a line of text moving leftwards,
' and it runs each step on the UI thread through Invoke. OnPaint then draws the current image or
' the text at the current position. Mode, ScrollText and StartScreenSaver turn the enable flag on
' or off, and StopScreenSaver turns it off and drops the file list. Power save mode only calls the
' native screen-off routine. The same loop raises OnTimeOut once after the time given to
' SetAutoCloseTimeOut has passed, and the thread keeps looping until Running is set to False.
Imports System
Imports System.Threading
Imports System.IO

Namespace CustomControl
Partial Public Class ScreenSaver
    Inherits System.Windows.Forms.Control

    Public Enum enumMode
        eNone
        eScrollText
        ePictures
        ePowerSave
    End Enum

    ''' <summary>
    ''' A path that does not exist when the item is built becomes an empty name, so the constructor
    ''' never throws over a missing file.
    ''' </summary>
    Private Class cFileItem
        Private m_szFileName As String = String.Empty
        Public ReadOnly Property FileName() As String
            Get
                If m_szFileName Is Nothing Then m_szFileName = String.Empty
                Return m_szFileName
            End Get
        End Property
        Public Sub New(ByVal szFileName As String)
            m_szFileName = szFileName
            If File.Exists(m_szFileName) = False Then m_szFileName = String.Empty
        End Sub
    End Class

    ''' <summary>
    ''' These let SafeInvalidate and DoDraw call themselves again on the UI thread through Invoke.
    ''' </summary>
    Private Delegate Sub DelegateInvalidate()
    Private Delegate Sub DelegateDoDraw()

    Public Delegate Sub OnTimeOutEventHandler(sender As Object, e As EventArgs)
    Public Event OnTimeOut As OnTimeOutEventHandler

    Private m_szScrollText As String = String.Empty
    ''' <summary>
    ''' The worker thread that runs DoWork.
    ''' </summary>
    Private m_objTimer As System.Threading.Thread
    ''' <summary>
    ''' The text position in pixels. DoDraw2 moves it on the UI thread and DoOnPaintMessage reads it
    ''' when drawing.
    ''' </summary>
    Private m_iCurrentxPos As Integer
    Private m_iCurrentyPos As Integer
    Private m_objTextBrush As SolidBrush = Nothing
    Private m_objTextColor As Color
    Private m_arrFiles As ArrayList

    ''' <summary>
    ''' DoDraw2 adds one before it loads a file. After StartScreenSaver sets this to 0, a list of 3
    ''' files shows index 1 first, then 2, then 0.
    ''' </summary>
    Private m_iCurrentImageIndex As Integer
    Private m_bRunning As Boolean
    ''' <summary>
    ''' Gates all drawing from the loop. When it is False, DoWork only sleeps for 1 s between
    ''' auto-close checks.
    ''' </summary>
    Private m_bThreadEnabled As Boolean = False

    ''' <summary>
    ''' The loop sleeps this many milliseconds after each frame. Text moves 1 px per frame, which is
    ''' about 20 px per second plus the time each Invoke takes.
    ''' </summary>
    Private m_lThreadDelay As Integer = 50
    ''' <summary>
    ''' How many seconds each picture stays on screen.
    ''' </summary>
    Private m_iPictureDelay As Integer = 10
    ''' <summary>
    ''' A Width of 0 means the text must be measured again at the next paint. DoDraw2 does not move
    ''' the text until a paint has measured it.
    ''' </summary>
    Private m_objStringSize As SizeF
    Private m_dtNextFileTime As Date = DateTime.Now
    ''' <summary>
    ''' The DoDraw lock serialises DoDraw2. The paint lock stops ClearFiles, which can be called
    ''' from any thread, from disposing the image while OnPaint draws it.
    ''' </summary>
    Private m_objDoDrawLock As New Object
    Private m_objPaintLock As New Object

    Private m_objCurrentImage As Image = Nothing
    ''' <summary>
    ''' The default DateTime has year 1, so the check in DoWork stays off until SetAutoCloseTimeOut
    ''' is called. After the event fires, the value is reset to 1900, which fails the year &gt; 1900
    ''' test, so the event fires only once per setting.
    ''' </summary>
    Private m_dtAutoCloseTime As DateTime
    Private m_bHideMouseCursor As Boolean

    ''' <summary>
    ''' These are the Windows system-command values for switching the monitor off.
    ''' </summary>
    Private Const MONITOR_OFF As Integer = 2
    Private Const SC_MONITORPOWER As Integer = &HF170
    Private Const WM_SYSCOMMAND As Integer = &H112

    Public Sub New()
        ' Double buffering and painting only inside WM_PAINT cut flicker, since the text is
        ' redrawn every frame.
        Me.SetStyle(ControlStyles.UserPaint Or ControlStyles.SupportsTransparentBackColor Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer, True)

        InitializeComponent()
        ' This must be True before the thread starts, or DoWork would leave its loop at once.
        m_bRunning = True
        m_objTimer = New System.Threading.Thread(AddressOf DoWork)

        With m_objTimer
            .Name = "ScreenSaverDoWork"
            .Priority = ThreadPriority.Lowest
            .Start()
        End With
    End Sub

    Public Property PictureDelay() As Integer
        Get
            Return m_iPictureDelay
        End Get
        Set(ByVal value As Integer)
            If m_iPictureDelay <> value Then
                m_iPictureDelay = value
                ' Setting the due time to now makes TimerNowDue return True on the next pass, so
                ' the new delay applies right away.
                m_dtNextFileTime = DateTime.Now
            End If
        End Set
    End Property

    ''' <summary>
    ''' Fills the combo with four entries. Each entry's ItemData holds the enumMode value, so a
    ''' selected item maps straight back to Mode.
    ''' </summary>
    Public Shared Sub InitScreenSaverTypeCombo(objCombo As CustomControl.ComboBoxEx2)
        objCombo.Items.Clear()
        objCombo.AddCol(1, 400)
        Dim objItem As New CustomControl.ComboBoxExItem()

        'None
        objItem(1) = "None"
        objItem.ItemData = enumMode.eNone
        objCombo.Items.Add(objItem)

        'Text
        objItem = New CustomControl.ComboBoxExItem()
        objItem(1) = "Text"
        objItem.ItemData = enumMode.eScrollText
        objCombo.Items.Add(objItem)

        ' Pictures
        objItem = New CustomControl.ComboBoxExItem
        objItem(1) = "Pictures"
        objItem.ItemData = enumMode.ePictures
        objCombo.Items.Add(objItem)

        ' PowerSave
        objItem = New CustomControl.ComboBoxExItem
        objItem(1) = "Power Save"
        objItem.ItemData = enumMode.ePowerSave
        objCombo.Items.Add(objItem)


    End Sub


    Public Sub SetAutoCloseTimeOut(ByVal iSeconds As Integer)
        ' DoWork checks this after each sleep, so when drawing is off the event can arrive up to
        ' about 1 s late. Zero or negative seconds fire on the next pass.
        m_dtAutoCloseTime = DateTime.Now.AddSeconds(iSeconds)
    End Sub




    Public Property HideMouseCursor() As Boolean
        Get
            Return m_bHideMouseCursor
        End Get
        Set(ByVal value As Boolean)
            m_bHideMouseCursor = value

        End Set
    End Property


    ''' <summary>
    ''' The image is disposed under the paint lock and any exception is swallowed. The image index
    ''' is not reset here.
    ''' </summary>
    Public Sub ClearFiles()
        SyncLock m_objPaintLock
            Try
                If m_objCurrentImage IsNot Nothing Then
                    m_objCurrentImage.Dispose()
                    m_objCurrentImage = Nothing
                End If
                If m_arrFiles IsNot Nothing Then
                    m_arrFiles.Clear()
                End If
            Catch ex As Exception
            End Try
        End SyncLock
    End Sub
    Public ReadOnly Property FileCount() As Integer
        Get
            If m_arrFiles IsNot Nothing Then
                Return m_arrFiles.Count
            Else
                Return 0
            End If
        End Get
    End Property

    Public Sub AddFile(ByVal szFile As String)
        ' The list is created on the first call, so FileCount reports 0 until then. A missing file
        ' is still added, with an empty name.
        If m_arrFiles Is Nothing Then m_arrFiles = New ArrayList
        m_arrFiles.Add(New cFileItem(szFile))
    End Sub
    Private m_eMode As enumMode
    Public Property Mode() As enumMode
        Get
            Return m_eMode
        End Get
        Set(ByVal value As enumMode)
            m_eMode = value
            ' Setting the mode only sets the enable flag. Text and picture modes enable the loop,
            ' and None and power save disable it.
            Select Case m_eMode
                Case enumMode.eScrollText : m_bThreadEnabled = True
                Case enumMode.ePictures : m_bThreadEnabled = True
                Case Else : m_bThreadEnabled = False
            End Select
        End Set
    End Property
    Public Property ScrollText() As String
        Get
            If m_szScrollText Is Nothing Then Return String.Empty
            Return m_szScrollText
        End Get
        Set(ByVal value As String)
            m_szScrollText = value
            ' Clearing the width forces a new measurement, and the text restarts at the centre.
            ' For example, an 800 x 600 control starts the text at (400, 300).
            m_objStringSize.Width = 0
            m_iCurrentxPos = CInt(Me.Width / 2)
            m_iCurrentyPos = CInt(Me.Height / 2)
            ' This changes the enable flag whatever the current Mode is, so it also turns the
            ' picture loop on or off.
            If value <> String.Empty Then
                m_bThreadEnabled = True
            Else
                m_bThreadEnabled = False
            End If
        End Set
    End Property

    Public Property TextColour() As Color
        Get
            Return m_objTextColor
        End Get
        Set(ByVal value As Color)
            ' The brush is created only when the colour first changes from its default. Until
            ' then, text is neither drawn nor moved, because DoDraw2 moves it only when the brush
            ' exists.
            If value <> m_objTextColor Then
                m_objTextColor = value
                If m_objTextBrush Is Nothing Then
                    m_objTextBrush = New SolidBrush(m_objTextColor)
                Else
                    m_objTextBrush.Color = m_objTextColor
                End If
            End If
        End Set
    End Property

    Private Sub DoOnPaintMessage(ByVal e As PaintEventArgs)
        Select Case m_eMode
            Case enumMode.ePictures
                If m_objCurrentImage IsNot Nothing Then
                    DrawImage(m_objCurrentImage, Me.ClientRectangle, e.Graphics, True)
                End If
            Case enumMode.eScrollText
                If Me.ScrollText.Length > 0 Then
                    ' The text is measured once per text value. If measuring fails, the width is
                    ' left at 0, so the next paint tries again.
                    If m_objStringSize.Width = 0 Then
                        Try
                            m_objStringSize = e.Graphics.MeasureString(Me.ScrollText, Me.Font)
                        Catch ex As Exception
                            m_objStringSize.Width = 0
                        End Try
                    End If
                    If m_objStringSize.Width > 0 Then
                        If Me.m_objTextBrush IsNot Nothing Then
                            Try
                                e.Graphics.DrawString(Me.ScrollText, Me.Font, m_objTextBrush, m_iCurrentxPos, m_iCurrentyPos)
                            Catch ex As Exception

                            End Try
                        End If
                    End If
                End If
        End Select
    End Sub


    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        ' Holds the same lock as ClearFiles, so the current image cannot be disposed while it is
        ' being drawn.
        SyncLock m_objPaintLock
            Try
                DoOnPaintMessage(e)
            Catch ex As Exception

            End Try
        End SyncLock
    End Sub

    Public Property Running() As Boolean
        Get
            Return m_bRunning
        End Get
        Set(ByVal value As Boolean)
            m_bRunning = value
        End Set
    End Property

    Private Sub DoWork()

        ' Running is checked once per pass, so after it is set to False the thread ends when its
        ' current sleep finishes.
        While m_bRunning
            If m_bThreadEnabled = True Then
                DoDraw()
                System.Threading.Thread.Sleep(m_lThreadDelay)
            Else
                System.Threading.Thread.Sleep(1000)
            End If

            If m_dtAutoCloseTime.Year > 1900 Then
                If Date.Compare(DateTime.Now, m_dtAutoCloseTime) > 0 Then
                    m_dtAutoCloseTime = New DateTime(1900, 1, 1)
                    ' This is raised on the worker thread, so handlers must marshal to the UI
                    ' thread themselves.
                    RaiseEvent OnTimeOut(Me, New EventArgs)
                End If
            End If

        End While
    End Sub
    ''' <summary>
    ''' Returns True when the due time has been reached, or when the due time is more than iSeconds
    ''' + 1 s ahead, for example after the clock moved back. With iSeconds = 10, a due time 5 s
    ''' ahead gives False and one 15 s ahead gives True.
    ''' </summary>
    Private Function TimerNowDue(ByRef dtNextTime As DateTime, iSeconds As Integer) As Boolean
        Dim dtNow As DateTime = DateTime.Now
        Dim ts As System.TimeSpan = dtNextTime - dtNow
        If Date.Compare(dtNow, dtNextTime) < 0 Then
            If ts.TotalSeconds < 0 Then
                Return True
            ElseIf ts.TotalSeconds > iSeconds + 1 Then
                Return True
            Else
                Return False
            End If
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' When called from another thread, this calls itself again on the UI thread through Invoke,
    ''' which blocks until it finishes. Failures, such as a handle that is not created yet or
    ''' already disposed, are swallowed.
    ''' </summary>
    Public Sub SafeInvalidate()
        If Me.InvokeRequired Then
            Dim objDelegate As New DelegateInvalidate(AddressOf SafeInvalidate)
            Try
                Me.Invoke(objDelegate)
            Catch ex As Exception

            End Try
        Else
            Try
                Me.Invalidate()
            Catch ex As Exception

            End Try
        End If
    End Sub

    Private Sub DoDraw()
        If m_bThreadEnabled = False Then Exit Sub
        ' Invoke is synchronous, so the worker waits for the frame, including any picture load,
        ' before it sleeps.
        If Me.InvokeRequired = True Then
            ' The flags are checked again just before marshalling, so a stop made after the first
            ' check skips the Invoke.
            If m_bRunning = True AndAlso m_bThreadEnabled = True Then
                Dim objDelegate As New DelegateDoDraw(AddressOf DoDraw)
                Try
                    Me.Invoke(objDelegate)
                Catch ex As Exception
                End Try
            End If
        Else
            If m_bRunning = True Then
                SyncLock (m_objDoDrawLock)
                    Try
                        DoDraw2()
                    Catch ex As Exception
                    End Try
                End SyncLock
            End If
        End If
    End Sub

    Private Sub DoDraw2()
        Select Case m_eMode
            Case enumMode.ePictures
                If Me.m_arrFiles Is Nothing Then Exit Sub
                If TimerNowDue(m_dtNextFileTime, m_iPictureDelay) Then
                    ' The next change is scheduled before loading, so a failed load still waits
                    ' the full delay.
                    m_dtNextFileTime = DateTime.Now.AddSeconds(m_iPictureDelay)
                    If m_arrFiles IsNot Nothing Then
                        If m_arrFiles.Count > 0 Then
                            m_iCurrentImageIndex += 1
                            ' Wraps the index at the end of the list. With 3 files, index 3 goes
                            ' back to 0.
                            If m_iCurrentImageIndex > m_arrFiles.Count - 1 Then
                                m_iCurrentImageIndex = 0
                            End If
                            Dim objItem As cFileItem
                            Try
                                objItem = m_arrFiles.Item(m_iCurrentImageIndex)
                            Catch ex As Exception
                                objItem = Nothing
                            End Try
                            If objItem IsNot Nothing Then
                                If m_objCurrentImage IsNot Nothing Then
                                    m_objCurrentImage.Dispose()
                                    m_objCurrentImage = Nothing
                                End If
                                ' The old image has already been disposed, so if this load returns
                                ' Nothing, paint has nothing to draw and no repaint is requested.
                                m_objCurrentImage = cImageCache.ImageFromFile(objItem.FileName, False)
                                If m_objCurrentImage IsNot Nothing Then SafeInvalidate()
                            End If
                        End If
                    End If
                End If
            Case enumMode.eScrollText
                If Me.ScrollText.Length > 0 Then
                    If Me.m_objStringSize.Height > 0 AndAlso m_objStringSize.Width > 0 Then
                        ' When the text's right edge passes the left side, it moves down one line
                        ' and restarts at the right edge. For example, with a width of 200, x =
                        ' -201 gives -1, which is less than 0.
                        If m_iCurrentxPos + m_objStringSize.Width < 0 Then
                            m_iCurrentyPos += m_objStringSize.Height
                            m_iCurrentxPos = Me.Width
                        End If
                        ' When the text drops below the last full line, it wraps back to one line
                        ' height from the top. For example, with Height 600 and a line height of
                        ' 20, y = 581 is greater than 580, so y becomes 20.
                        If m_iCurrentyPos > Me.Height - m_objStringSize.Height Then
                            m_iCurrentyPos = m_objStringSize.Height
                        End If

                        If m_objTextBrush IsNot Nothing Then m_iCurrentxPos -= 1
                    End If
                    ' The control is invalidated even before the text has been measured, so that
                    ' the paint can do the measuring.
                    SafeInvalidate()
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Power save only switches the display off and starts no drawing. For the other modes the
    ''' loop is enabled, then the first frame is drawn at once.
    ''' </summary>
    Public Sub StartScreenSaver()
        Select Case m_eMode
            ' Picture mode restarts the index, and text mode forces the text to be measured again.
            Case enumMode.ePictures : m_iCurrentImageIndex = 0
            Case enumMode.eScrollText : m_objStringSize.Width = 0
            Case enumMode.ePowerSave : NativeMethods.TurnoffScreen()
        End Select
        If m_eMode <> enumMode.ePowerSave Then
            m_bThreadEnabled = True
            DoDraw()
        End If
    End Sub

    Public Sub StopScreenSaver()
        ' The thread keeps running and only sleeps. Because ClearFiles empties the list, files
        ' must be added again before the next picture run.
        m_bThreadEnabled = False
        ClearFiles()
    End Sub

End Class
End Namespace

Imports System.Text
Imports System.Threading

Namespace CustomControl
''' <summary>
''' Plays one video file at a time through the Windows media control interface (MCI), in a child
''' window of the owner control that fills its client area or WindowRect. Where MCI cannot be
''' reached the calls fail quietly and Play returns False.
''' </summary>
Public Class cMediaPlayer

    ''' <summary>MsgWaitForMultipleObjects wake mask: any input or posted message.</summary>
    Private Const QS_ALLINPUT As Integer = &H4FF
    Private Const MAX_PATH As Integer = 260

    ''' <summary>Gives each player its own MCI device alias.</summary>
    Private Shared m_iPlayerCount As Integer = 0

    Private m_objOwner As Control
    ''' <summary>
    ''' The owner's window handle, kept from its HandleCreated event so a worker thread can open a
    ''' video without touching the control.
    ''' </summary>
    Private m_hWndOwner As IntPtr = IntPtr.Zero
    Private m_szAlias As String
    Private m_bOpen As Boolean = False
    Private m_bVisible As Boolean = True
    Private m_bAbortWait As Boolean = False
    Private m_rWindow As Rectangle = Rectangle.Empty

    Public Sub New(ByVal objOwner As Control)
        m_objOwner = objOwner
        m_szAlias = "cMediaPlayer" & Interlocked.Increment(m_iPlayerCount).ToString()
        If m_objOwner IsNot Nothing Then
            AddHandler m_objOwner.HandleCreated, AddressOf Owner_HandleCreated
            AddHandler m_objOwner.HandleDestroyed, AddressOf Owner_HandleDestroyed
            If m_objOwner.IsHandleCreated Then
                m_hWndOwner = m_objOwner.Handle
            End If
        End If
    End Sub

    Private Sub Owner_HandleCreated(ByVal sender As Object, ByVal e As EventArgs)
        m_hWndOwner = m_objOwner.Handle
    End Sub

    Private Sub Owner_HandleDestroyed(ByVal sender As Object, ByVal e As EventArgs)
        Close()
        m_hWndOwner = IntPtr.Zero
    End Sub

    ''' <summary>
    ''' Sends one MCI command string. True when MCI answers 0 (success); any other code is traced
    ''' with its text. A missing winmm throws to the caller.
    ''' </summary>
    Private Function SendCommand(ByVal szCommand As String, Optional ByVal sbReturn As StringBuilder = Nothing) As Boolean
        Dim iLength As Integer = 0
        If sbReturn IsNot Nothing Then iLength = sbReturn.Capacity
        Dim iError As Integer = NativeMethods.mciSendString(szCommand, sbReturn, iLength, IntPtr.Zero)
        If iError <> 0 Then
            Dim sbError As New StringBuilder(256)
            NativeMethods.mciGetErrorString(iError, sbError, sbError.Capacity)
            Debug.WriteLine("cMediaPlayer: " & szCommand & ": " & sbError.ToString())
            Return False
        End If
        Return True
    End Function

    ''' <summary>MCI commands take the short (8.3) name, which has no spaces; the long name is kept if there is none.</summary>
    Private Function GetShortName(ByVal szFile As String) As String
        Dim sbShort As New StringBuilder(MAX_PATH)
        Dim lLength As Integer = NativeMethods.GetShortPathName(szFile, sbShort, MAX_PATH)
        If lLength > 0 AndAlso lLength < MAX_PATH Then
            Return sbShort.ToString()
        End If
        Return szFile
    End Function

    ''' <summary>
    ''' Opens szFile and starts it in the owner control. bRepeat plays it over and over, bMute turns
    ''' its sound off. Returns False if the file cannot be opened or played (or MCI is missing).
    ''' </summary>
    Public Function Play(ByVal szFile As String, ByVal bRepeat As Boolean, ByVal bMute As Boolean) As Boolean
        Dim bPlaying As Boolean = False

        m_bAbortWait = False
        Close()

        Try
            Dim szOpen As String = "open """ & GetShortName(szFile) & """ type mpegvideo alias " & m_szAlias
            If m_hWndOwner <> IntPtr.Zero Then
                szOpen = szOpen & " parent " & m_hWndOwner.ToInt64().ToString() & " style child"
            End If

            If SendCommand(szOpen) Then
                m_bOpen = True
                SetSize()
                If bMute Then
                    SendCommand("setaudio " & m_szAlias & " off")
                End If
                If bRepeat Then
                    bPlaying = SendCommand("play " & m_szAlias & " repeat")
                Else
                    bPlaying = SendCommand("play " & m_szAlias)
                End If
                If bPlaying And m_bVisible = False Then
                    SendCommand("window " & m_szAlias & " state hide")
                End If
            End If
        Catch ex As Exception
            bPlaying = False
        End Try

        Return bPlaying
    End Function

    ''' <summary>
    ''' Blocks until the video ends, iSeconds have passed (less than 1: no limit) or AbortWait is
    ''' called, then closes it. Messages that arrive meanwhile are pumped when the owner's thread waits.
    ''' </summary>
    Public Sub WaitForFinish(ByVal iSeconds As Integer)
        Dim dtEndWait As DateTime = DateTime.Now.AddSeconds(iSeconds)
        Dim sbMode As New StringBuilder(128)

        Try
            Do While m_bOpen And m_bAbortWait = False
                If iSeconds > 0 AndAlso DateTime.Compare(DateTime.Now, dtEndWait) >= 0 Then Exit Do

                sbMode.Length = 0
                If SendCommand("status " & m_szAlias & " mode", sbMode) = False Then Exit Do
                If sbMode.ToString() = "stopped" Then Exit Do

                ' Returns 0 at once when a message waits for this thread, else after 100 ms.
                If NativeMethods.MsgWaitForMultipleObjects(0, IntPtr.Zero, 0, 100, QS_ALLINPUT) = 0 Then
                    If m_objOwner IsNot Nothing AndAlso m_objOwner.InvokeRequired = False Then
                        Application.DoEvents()
                    End If
                End If
            Loop
        Catch ex As Exception
        End Try

        Close()
    End Sub

    ''' <summary>Lets a pending WaitForFinish return (from any thread).</summary>
    Public Sub AbortWait()
        m_bAbortWait = True
    End Sub

    ''' <summary>Stops and closes the open video, if any.</summary>
    Public Sub Close()
        If m_bOpen Then
            m_bOpen = False
            Try
                SendCommand("close " & m_szAlias)
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>Fits the video window to WindowRect, or to the owner's client area when that is empty.</summary>
    Public Sub SetSize()
        If m_bOpen AndAlso m_objOwner IsNot Nothing Then
            Dim r As Rectangle = m_rWindow
            If r.IsEmpty Then r = m_objOwner.ClientRectangle
            Try
                SendCommand("put " & m_szAlias & " window at " & r.X.ToString() & " " & r.Y.ToString() & " " & r.Width.ToString() & " " & r.Height.ToString())
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>Where in the owner's client area the video window sits; empty fills it all.</summary>
    Public Property WindowRect() As Rectangle
        Get
            Return m_rWindow
        End Get
        Set(ByVal Value As Rectangle)
            m_rWindow = Value
            SetSize()
        End Set
    End Property

    ''' <summary>Shows or hides the video window; kept for the next video too.</summary>
    Public Property Visible() As Boolean
        Get
            Return m_bVisible
        End Get
        Set(ByVal Value As Boolean)
            m_bVisible = Value
            If m_bOpen Then
                Try
                    If m_bVisible Then
                        SendCommand("window " & m_szAlias & " state show")
                    Else
                        SendCommand("window " & m_szAlias & " state hide")
                    End If
                Catch ex As Exception
                End Try
            End If
        End Set
    End Property

End Class
End Namespace

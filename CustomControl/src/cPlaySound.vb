' Reads a sound file fully into memory and plays it on a worker thread, optionally repeating.
' StartSound stops and joins any previous worker before reloading, so one instance runs one
' playback at a time. StopSound clears the shared running flag, which SoundProc checks before each
' play.
Imports System.Threading

Namespace CustomControl
Public Class cPlaySound
    Private m_bRepeat As Boolean
    Private m_iRepeatTimes As Integer
    Private m_objThread As Thread = Nothing
    Private m_bRunning As Boolean = False
    Private m_iCurrentCount As Integer = 0
    Private m_objSoundStream() As Byte

    Public Sub StartSound(ByVal szFile As String, ByVal bRepeat As Boolean, ByVal iRepeatTimes As Integer)
        'Read all bytes
        Dim objStream As System.IO.FileStream
        ' Join blocks the caller until the current play and its 200 ms pause finish, since the
        ' flag is only read at the top of the loop.
        If m_objThread IsNot Nothing Then
            Volatile.Write(m_bRunning, False)
            m_objThread.Join()
        End If
        m_bRepeat = bRepeat
        m_iRepeatTimes = iRepeatTimes
        m_iCurrentCount = 0
        ' Cleared first so that, if the file can't be opened, no buffer is left and no new thread
        ' is started.
        m_objSoundStream = Nothing
        Try
            objStream = New System.IO.FileStream(szFile, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)
        Catch ex As Exception
            objStream = Nothing
        End Try

        If objStream Is Nothing = False Then
            ReDim m_objSoundStream(CInt(objStream.Length - 1))
            objStream.Read(m_objSoundStream, 0, m_objSoundStream.Length)
            objStream.Close()
            objStream.Dispose()
            objStream = Nothing
        End If

        If m_objSoundStream Is Nothing = False Then
            'Start thread
            m_objThread = New Thread(AddressOf SoundProc)
            Volatile.Write(m_bRunning, True)
            m_objThread.Start()
        End If
    End Sub

    Private Sub PlayIt()
        Try
            ' Without SND_ASYNC the call blocks until the sound ends, which keeps repeats from
            ' cutting each other off.
            NativeMethods.PlaySound(m_objSoundStream, IntPtr.Zero, Fix(PlaySoundFlags.SND_MEMORY))
        Catch ex As Exception
        End Try
    End Sub

    Private Sub SoundProc()
        'Run and repeat if necessary
        ' StopSound is only seen between plays, so the sound already playing finishes first.
        Do While Volatile.Read(m_bRunning)
            'Play the sound
            PlayIt()

            'If repeat check stop and reseting the count give 0 
            If m_bRepeat = False Then
                Exit Do
            Else
                'sleep for 200 milliseconds
                Thread.Sleep(200)
                ' A positive iRepeatTimes gives that many extra plays. With 2, the count goes 0 to
                ' 1 after play one and 1 to 2 after play two, then equals 2 after play three, so
                ' the loop exits. Zero or less repeats until StopSound.
                If m_iRepeatTimes > 0 Then
                    'Greater and zero is set to repeat forver
                    If m_iRepeatTimes = m_iCurrentCount Then
                        Exit Do
                    ElseIf m_iCurrentCount >= Integer.MaxValue - 1 Then
                        Exit Do
                    Else
                        m_iCurrentCount += 1
                    End If
                End If
            End If
        Loop
        m_bRunning = False
    End Sub

    Public Sub StopSound()
        Volatile.Write(m_bRunning, False)
    End Sub

    <Flags()>
    Private Enum PlaySoundFlags As Integer
        SND_SYNC = &H0
        SND_ASYNC = &H1
        SND_NODEFAULT = &H2
        SND_MEMORY = &H4
        SND_LOOP = &H8
        SND_NOSTOP = &H10
        SND_NOWAIT = &H2000
        SND_ALIAS = &H10000
        SND_ALIAS_ID = &H110000
        SND_FILENAME = &H20000
        SND_RESOURCE = &H40004
    End Enum
End Class
End Namespace

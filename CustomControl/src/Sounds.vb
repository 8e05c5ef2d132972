' Plays short feedback sounds. An embedded click or completion WAV is read once into a shared byte
' array and handed to PlaySound from memory, asynchronously. Beeps go through BeepAPI, either
' inline or on a new thread. The arrays are loaded lazily by the first DoClick or DoKPRecieved
' call and then kept for the process lifetime. m_bUseWAVForClick picks between the WAV click and a
' fixed 1000 Hz beep.
Imports System.Threading
Imports System.Threading.Thread

Namespace CustomControl
Public Class Sounds
    Private Shared m_objSoundBytes() As Byte = Nothing
    Private Shared m_objKPSoundBytes() As Byte = Nothing
    ''' <summary>
    ''' Public and shared, so any caller can switch every later DoClick between the WAV and the 80
    ''' ms beep.
    ''' </summary>
    Public Shared m_bUseWAVForClick As Boolean = True

    Public Shared Sub GetSoundStream()
        Dim stream As System.IO.Stream
        stream = My.Resources.click
        ' ReDim takes an upper bound, hence Length - 1, which sizes the array to exactly the
        ' resource length.
        ReDim m_objSoundBytes(CInt(stream.Length - 1))
        ' Pinned for good: an SND_ASYNC play reads the bytes after PlaySound has returned.
        System.Runtime.InteropServices.GCHandle.Alloc(m_objSoundBytes, System.Runtime.InteropServices.GCHandleType.Pinned)
        stream.Read(m_objSoundBytes, 0, Fix(stream.Length))
        stream.Close()
        stream.Dispose()
        stream = Nothing
    End Sub

    Public Shared Sub DoErrorBeep(ByVal iTimes As Integer)
        Dim iCounter1 As Integer = 1
        ' Beeps iTimes times with 200 ms gaps and no pause after the last beep; e.g. iTimes = 3
        ' gives three beeps and two sleeps, while zero or less skips the loop entirely.
        Do Until iCounter1 > iTimes
            NativeMethods.BeepAPI(1000, 100)
            If iCounter1 = iTimes Then
                Exit Do
            Else
                Sleep(200)
            End If
            iCounter1 += 1
        Loop
    End Sub

    Private Shared Sub GetKPSoundStream()
        Dim stream As System.IO.Stream
        stream = My.Resources.done
        ReDim m_objKPSoundBytes(CInt(stream.Length - 1))
        ' Pinned for good: an SND_ASYNC play reads the bytes after PlaySound has returned.
        System.Runtime.InteropServices.GCHandle.Alloc(m_objKPSoundBytes, System.Runtime.InteropServices.GCHandleType.Pinned)
        stream.Read(m_objKPSoundBytes, 0, Fix(stream.Length))
        stream.Close()
        stream.Dispose()
        stream = Nothing
    End Sub

    Public Shared Sub DoKPRecieved()
        ' Loaded on first use; later calls reuse the same pinned array.
        If m_objKPSoundBytes Is Nothing Then
            GetKPSoundStream()
        End If
        If m_objKPSoundBytes Is Nothing = False Then
            Try
                NativeMethods.PlaySound(m_objKPSoundBytes, IntPtr.Zero, Fix(PlaySoundFlags.SND_MEMORY + PlaySoundFlags.SND_ASYNC))
            Catch ex As Exception
            End Try
        End If
    End Sub

    Public Shared Sub DoClickOnThread()
        Dim T As Thread
        T = New Thread(AddressOf DoClick)
        T.Name = "DoClickOnThread"
        ' IsBackground is not set, so this is a foreground thread; it ends as soon as the async
        ' PlaySound call inside DoClick returns.
        T.Start()
        T = Nothing
    End Sub

    Public Shared Sub DoClick()
        If m_bUseWAVForClick = True Then
            If m_objSoundBytes Is Nothing Then
                GetSoundStream()
            End If
            If m_objSoundBytes Is Nothing = False Then
                Try
                    NativeMethods.PlaySound(m_objSoundBytes, IntPtr.Zero, Fix(PlaySoundFlags.SND_MEMORY + PlaySoundFlags.SND_ASYNC))
                Catch ex As Exception
                End Try
            End If
        Else
            NativeMethods.BeepAPI(1000, 80)
        End If
    End Sub

    ''' <summary>
    ''' Holds frequency and duration in fields because a ThreadStart delegate takes no arguments;
    ''' DoBeep makes a new instance per call, so concurrent beeps don't overwrite each other's
    ''' values.
    ''' </summary>
    Public Class cBeep
        Private m_dwFreq As Integer
        Private m_dwDuration As Integer

        Private Sub DoBeepProc()
            NativeMethods.BeepAPI(m_dwFreq, m_dwDuration)
        End Sub

        Public Sub Beep(ByVal dwFreq As Integer, ByVal dwDuration As Integer, ByVal bOnThread As Boolean)
            Dim T As Thread
            m_dwFreq = dwFreq
            m_dwDuration = dwDuration
            If bOnThread = True Then
                T = New Thread(AddressOf DoBeepProc)
                T.IsBackground = True
                T.Name = "DoBeepProc"
                T.Start()
            Else
                DoBeepProc()
            End If
        End Sub
    End Class

    Public Shared Sub DoBeep(ByVal dwFreq As Integer, ByVal dwDuration As Integer, ByVal bOnThread As Boolean)
        Dim oBeep As New cBeep
        oBeep.Beep(dwFreq, dwDuration, bOnThread)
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

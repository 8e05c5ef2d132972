' Gathers Win32 and Windows CE platform invoke declarations, with thin managed wrappers for region
' handling, alpha blending, screen power, touch registration, beeps, resource loading and window
' messaging. Several wrappers call one native function inside a Try block. On any exception, such
' as a missing DLL or entry point, they return the type's default (False, 0 or IntPtr.Zero)
' instead of throwing. Region handles from CreateRoundRectRgn belong to the caller and are
' released through DeleteObject, which zeroes the caller's variable on success. WindowHandleInfo
' collects child window handles by handing a GCHandle to a managed list through EnumChildWindows
' to its callback.
Imports System
Imports System.Runtime.InteropServices
Imports System.Text

Namespace CustomControl
    Public NotInheritable Class NativeMethods

#Region "const"

        ''' <summary>
        ''' Raster operation code for BitBlt-style calls that copies the source rectangle directly
        ''' to the destination.
        ''' </summary>
        Public Const SRCCOPY As Integer = &HCC0020


#Region "SetWindowPos Flags"
        ''' <summary>
        ''' Flag bits for SetWindowPos, combined with Or. SWP_DRAWFRAME has the same value as
        ''' SWP_FRAMECHANGED, and SWP_NOREPOSITION the same as SWP_NOOWNERZORDER, so each pair names
        ''' one bit.
        ''' </summary>
        Private Const SWP_NOSIZE As Integer = &H1
        Private Const SWP_NOMOVE As Integer = &H2
        Private Const SWP_NOZORDER As Integer = &H4
        Private Const SWP_NOREDRAW As Integer = &H8
        Private Const SWP_NOACTIVATE As Integer = &H10
        Private Const SWP_FRAMECHANGED As Integer = &H20
        Private Const SWP_SHOWWINDOW As Integer = &H40
        Private Const SWP_HIDEWINDOW As Integer = &H80
        Private Const SWP_NOCOPYBITS As Integer = &H100
        Private Const SWP_NOOWNERZORDER As Integer = &H200
        Private Const SWP_NOSENDCHANGING As Integer = &H400
        Private Const SWP_DRAWFRAME As Integer = &H20
        Private Const SWP_NOREPOSITION As Integer = &H200
        Private Const SWP_DEFERERASE As Integer = &H2000
        Private Const SWP_ASYNCWINDOWPOS As Integer = &H4000
#End Region

        ' CE_PowerCapabilities.Flags
        Private Const PPN_UNATTENDEDMODE As Integer = 3
        Private Const POWER_NAME As Integer = &H1
        Private Const POWER_FORCE As Integer = &H1000
        Private Const SW_HIDE As Integer = 0
        Private Const SW_SHOW As Integer = 1
        Private Const SW_MINIMIZE As Integer = 6

        ''' <summary>
        ''' Flags for SetThreadExecutionState; ES_CONTINUOUS makes a setting persist until changed
        ''' instead of applying once.
        ''' </summary>
        Public Const ES_CONTINUOUS As Integer = &H80000000
        Public Const ES_SYSTEM_REQUIRED As Integer = &H1
        Public Const ES_DISPLAY_REQUIRED As Integer = &H2

        ''' <summary>
        ''' dwState values for SHFullScreen, chosen by SetStartButtonVisible.
        ''' </summary>
        Private Const SHFS_SHOWSTARTICON As Integer = &H10
        Private Const SHFS_HIDESTARTICON As Integer = &H20

        ' Monitor power broadcast: WM_SYSCOMMAND with SC_MONITORPOWER, lParam -1 = on, 2 = off.
        Private Const HWND_BROADCAST As Integer = &HFFFF
        Private Const WM_SYSCOMMAND As Integer = &H112
        Private Const SC_MONITORPOWER As Integer = &HF170
        Private Const MONITOR_ON As Integer = -1
        Private Const MONITOR_OFF As Integer = 2

#End Region

#Region "variables"


        ''' <summary>
        ''' Lists the child windows of the single parent window handle given at construction.
        ''' </summary>
        Public Class WindowHandleInfo
            Private _MainHandle As IntPtr

            Public Sub New(ByVal handle As IntPtr)
                _MainHandle = handle
            End Sub

            ''' <summary>
            ''' The list cannot be handed to native code directly, so a GCHandle to it is turned
            ''' into an IntPtr and passed as lParam. EnumChildWindows calls EnumWindow once per
            ''' child before it returns, and the handle is freed in Finally even if enumeration
            ''' throws. A parent with no children gives an empty list.
            ''' </summary>
            Public Function GetAllChildHandles() As List(Of IntPtr)
                Dim childHandles As New List(Of IntPtr)
                Dim gcChildhandlesList As GCHandle = GCHandle.Alloc(childHandles)
                Dim pointerChildHandlesList As IntPtr = GCHandle.ToIntPtr(gcChildhandlesList)

                Try
                    Dim childProc As New EnumWindowProc(AddressOf EnumWindow)
                    EnumChildWindows(_MainHandle, childProc, pointerChildHandlesList)
                Finally
                    gcChildhandlesList.Free()
                End Try

                Return childHandles
            End Function

            ''' <summary>
            ''' Recovers the list from lParam and appends each child handle. Returning True
            ''' continues the enumeration; returning False stops it when the GCHandle no longer
            ''' points at an object.
            ''' </summary>
            Private Function EnumWindow(ByVal hWnd As IntPtr, ByVal lParam As IntPtr) As Boolean
                Dim gcChildhandlesList As GCHandle = GCHandle.FromIntPtr(lParam)

                If gcChildhandlesList = Nothing OrElse gcChildhandlesList.Target Is Nothing Then
                    Return False
                End If

                Dim childHandles As List(Of IntPtr) = TryCast(gcChildhandlesList.Target, List(Of IntPtr))
                childHandles.Add(hWnd)

                Return True
            End Function

            <DllImport("user32.dll", SetLastError:=True)> _
            Private Shared Function EnumChildWindows(ByVal window As IntPtr, _
            ByVal callback As EnumWindowProc, ByVal lParam As IntPtr) As Boolean
            End Function

            Private Delegate Function EnumWindowProc(ByVal hwnd As IntPtr, ByVal lParam As IntPtr) As Boolean
        End Class

        ''' <summary>
        ''' Windows CE shell call that shows or hides shell elements for a window; dwState takes the
        ''' SHFS_ constants.
        ''' </summary>
        Private Declare Function SHFullScreen Lib "aygshell.dll" (ByVal hwndRequester As IntPtr, ByVal dwState As Integer) As Boolean


#End Region


#Region "methods"

        ''' <summary>
        ''' Raw GDI import; the public CreateRoundRectRgn wrapper adds exception handling around it.
        ''' </summary>
        <DllImport("Gdi32.dll", EntryPoint:="CreateRoundRectRgn")> _
        Friend Shared Function CreateRoundRectRgnFunc(ByVal nLeftRect As Integer, _
                                                    ByVal nTopRect As Integer, _
                                                    ByVal nRightRect As Integer, _
                                                    ByVal nBottomRect As Integer, _
                                                    ByVal nWidthEllipse As Integer, _
                                                    ByVal nHeightEllipse As Integer) As IntPtr
        End Function

        <DllImport("Gdi32.dll", EntryPoint:="DeleteObject")> _
        Friend Shared Function DeleteObjectMethod(ByVal hObject As IntPtr) As Boolean
        End Function


        ''' <summary>
        ''' Passes the matching SHFS_ flag to SHFullScreen only when it holds a non-zero window
        ''' handle, and returns False otherwise.
        ''' </summary>
        Private Shared Function SetStartButtonVisible(ByVal visible As Boolean) As Boolean
            Dim res As Boolean
            Dim hStartButton As IntPtr = Nothing
            If Not hStartButton.Equals(IntPtr.Zero) Then
                If visible Then
                    res = SHFullScreen(hStartButton, SHFS_SHOWSTARTICON)
                Else
                    res = SHFullScreen(hStartButton, SHFS_HIDESTARTICON)
                End If
            Else
                res = False
            End If
            Return res
        End Function

        Public Shared Sub ShowTaskbar()
        End Sub

        Public Shared Sub HideTaskbar()
        End Sub

        Public Shared Sub HideStartButton()
            SetStartButtonVisible(False)
        End Sub

        Public Shared Sub ShowStartButton()
            SetStartButtonVisible(True)
        End Sub

        ''' <summary>
        ''' Passing the handle ByRef lets a successful delete reset the caller's variable to
        ''' IntPtr.Zero, so a repeated call on that variable passes zero rather than a stale handle.
        ''' On failure or exception, the handle is left as it was and False is returned.
        ''' </summary>
        Public Shared Function DeleteObject(ByRef hObject As IntPtr) As Boolean
            Dim pass As Boolean = False
            Try
                pass = DeleteObjectMethod(hObject)
            Catch ex As Exception
                pass = False
            End Try
            If pass Then hObject = IntPtr.Zero
            Return pass
        End Function


        ''' <returns>Returns a region handle. If the function fails, it returns Nothing</returns>
        Public Shared Function CreateRoundRectRgn(ByVal nLeftRect As Integer, _
                                        ByVal nTopRect As Integer, _
                                        ByVal nRightRect As Integer, _
                                        ByVal nBottomRect As Integer, _
                                        ByVal nWidthEllipse As Integer, _
                                        ByVal nHeightEllipse As Integer) As IntPtr
            ' Stays IntPtr.Zero if the native call throws, which is the Nothing the doc comment
            ' refers to; GDI failure also returns zero. A non-zero region belongs to the caller
            ' and is released with DeleteObject.
            Dim Handle_Rgn As IntPtr
            Try
                Handle_Rgn = CreateRoundRectRgnFunc(nLeftRect, nTopRect, nRightRect, nBottomRect, nWidthEllipse, nHeightEllipse)
            Catch ex As Exception

            End Try
            Return Handle_Rgn
        End Function


        ''' <summary>
        ''' Wake up screen
        ''' </summary>
        ''' <remarks>Broadcasts monitor power on and marks the display as in use. Returns 0 when
        ''' the calls fail or throw (no user32 or kernel32).</remarks>
        Public Shared Function WakeUpScreen() As Integer
            Dim res As Integer
            Try
                ' SendMessage to HWND_BROADCAST waits until every top-level window has handled the
                ' message, so an unresponsive window can hold this call up.
                res = SendMessage(New IntPtr(HWND_BROADCAST), WM_SYSCOMMAND, SC_MONITORPOWER, New IntPtr(MONITOR_ON))
                ' Without ES_CONTINUOUS, this resets the display idle timer only once, so the
                ' screen is kept on just until the next timeout. Its return value is ignored.
                SetThreadExecutionState(ES_DISPLAY_REQUIRED)
            Catch ex As Exception

            End Try
            Return res
        End Function


        ''' <summary>
        ''' Turn off screen
        ''' </summary>
        ''' <remarks>Broadcasts monitor power off. Returns 0 when the call fails or throws (no
        ''' user32).</remarks>
        Public Shared Function TurnoffScreen() As Integer
            Dim res As Integer
            Try
                res = SendMessage(New IntPtr(HWND_BROADCAST), WM_SYSCOMMAND, SC_MONITORPOWER, New IntPtr(MONITOR_OFF))
            Catch ex As Exception

            End Try
            Return res
        End Function

        ''' <summary>
        ''' Returns an interval just under the shortest positive power-off timeout, in the same
        ''' units as those values. It starts at 30 and lowers it to each positive value among
        ''' BattPowerOff, ExtPowerOff and ScreenPowerOff. A missing value converts to 0 and is
        ''' skipped, and one that cannot be converted counts as 30. For example, 60, 0 and 20 give
        ''' min(30, 60, 20) = 20, then 20 * 9 \ 10 = 18. Without the key, the result is 30 * 9 \ 10
        ''' = 27, which is also the largest possible result.
        ''' </summary>
        Public Shared Function ShortestTimeoutInterval() As Integer
            Dim retVal As Integer = 30
            Dim key As Microsoft.Win32.RegistryKey
            Try
                ' OpenSubKey returns Nothing when the key does not exist, and the Catch covers
                ' access errors; both leave retVal at 30.
                key = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("\SYSTEM\CurrentControlSet\Control\Power")
            Catch ex As Exception
                key = Nothing
            End Try
            If key IsNot Nothing Then
                Dim battPowerOff, extPowerOff, screenPowerOff As Integer
                Try
                    battPowerOff = CInt(key.GetValue("BattPowerOff"))
                Catch ex As Exception
                    battPowerOff = 30
                End Try
                Try
                    extPowerOff = CInt(key.GetValue("ExtPowerOff"))
                Catch ex As Exception
                    extPowerOff = 30
                End Try
                Try
                    screenPowerOff = CInt(key.GetValue("ScreenPowerOff"))
                Catch ex As Exception
                    screenPowerOff = 30
                End Try
                If battPowerOff > 0 Then retVal = Math.Min(retVal, battPowerOff)
                If extPowerOff > 0 Then retVal = Math.Min(retVal, extPowerOff)
                If screenPowerOff > 0 Then retVal = Math.Min(retVal, screenPowerOff)
                key.Close()
            End If
            If retVal < 1 Then retVal = 30
            ' \ is integer division, so the result is about 90 percent rounded down: 1 gives 0 and
            ' 5 gives 4.
            Return retVal * 9 \ 10
        End Function

        Public Shared Sub StopFullScreen(ByVal form As Form)
            ShowStartButton()
            ShowTaskbar()

        End Sub

        Public Shared Sub ResetIdleTime()
        End Sub


        ''' <summary>
        ''' AC line status byte as reported by the power status APIs: battery, mains power, or
        ''' unknown at 255.
        ''' </summary>
        Public Enum ACLineStatus As Byte
            Battery = 0
            AC = 1
            Unknown = 255
        End Enum


        Public Enum AlphaFormat As Byte
            AC_SRC_ALPHA = &H1
        End Enum

        Public Enum BlendFlags As Byte
            Zero = &H0
        End Enum


        ''' <summary>
        ''' Laid out like the native BLENDFUNCTION, as four bytes in this order, and passed by value
        ''' to GdiAlphaBlend. BlendOp takes BlendOperation.AC_SRC_OVER, BlendFlags takes
        ''' BlendFlags.Zero, and SourceConstantAlpha from 0 to 255 scales the whole source.
        ''' AlphaFormat AC_SRC_ALPHA makes the per-pixel alpha of the source count.
        ''' </summary>
        Public Structure BlendFunction
            Public BlendOp As Byte
            Public BlendFlags As Byte
            Public SourceConstantAlpha As Byte
            Public AlphaFormat As Byte
        End Structure

        Public Enum BlendOperation As Byte
            AC_SRC_OVER = &H0
        End Enum

        ''' <summary>
        ''' Device power states from D0 (full power) to D4 (off), with -1 meaning unspecified.
        ''' </summary>
        Public Enum CedevicePowerStateState As Integer
            PwrDeviceUnspecified = -1
            D0
            D1
            D2
            D3
            D4
        End Enum

        ''' <summary>
        ''' Bit flags for SHFullScreen. SwRestore has the value 9, the same bits as ShowTaskbar Or
        ''' HideSipButton (1 + 8), so a flag test cannot tell them apart.
        ''' </summary>
        Public Enum FullScreenFlags As Integer
            SwHide = &H0
            ShowTaskbar = &H1
            ' exclusive with HideTaskbar
            HideTaskbar = &H2
            ' exclusive with ShowTaskbar
            ShowSipButton = &H4
            ' exclusive with HideSipButton
            HideSipButton = &H8
            ' exclusive with ShowSipButton
            SwRestore = &H9
            ShowStartIcon = &H10
            ' exclusive with HideStartIcon
            HideStartIcon = &H20
            ' exclusive with ShowStartIcon
        End Enum

        Public Structure POINTAPI
            Public X As Integer
            Public Y As Integer
        End Structure
        Public Enum PowerRequirement As Integer
            POWER_NAME = &H1
            ' PowerCapabilities.PowerState holds name (null-terminated wchar_t string)
            POWER_FORCE = &H1000
            ' turn the device on (or off)
            POWER_DUMPDW = &H2000
            ' the system is going from S0 to S1+, or S(1-4) to S0
        End Enum

        Public Enum PowerState As Integer
            POWER_STATE_ON = &H10000
            ' system on (full functionality)
            POWER_STATE_OFF = &H20000
            ' display off
            POWER_STATE_CRITICAL = &H40000
            ' off due to battery exhaustion
            POWER_STATE_BOOT = &H80000
            ' waking from off for system boot
            POWER_STATE_IDLE = &H100000
            ' still on; lower power state of some devices
            POWER_STATE_SUSPEND = &H200000
            ' system off
            POWER_STATE_UNATTENDED = &H400000
            ' SetSystemPowerState or IsSystemSuspendAllowed was invoked with POWER_FORCE flag
            POWER_STATE_RESET = &H800000
            ' waking from off due to SetSystemPowerState or bat chg
            POWER_STATE_USERIDLE = &H1000000
            ' still on; user presence detection may want to dim
            POWER_STATE_PASSWORD = &H10000000 ' requires password on resume from suspend
        End Enum

        ''' <summary>
        ''' Field order left, top, right, bottom matches the native RECT; Visual Basic structures
        ''' default to sequential layout, so it marshals field by field.
        ''' </summary>
        Public Structure RECT
            Public left_Renamed As Integer
            Public top As Integer
            Public right_Renamed As Integer
            Public bottom As Integer
        End Structure


        ''' <summary>
        ''' Eight 16-bit fields in sequential order match the native SYSTEMTIME that GetLocalTime
        ''' fills through its ByRef argument.
        ''' </summary>
        <StructLayout(LayoutKind.Sequential)> _
        Public Structure SYSTEMTIME
            <MarshalAs(UnmanagedType.U2)> Public Year As Short
            ' >= 1601 (from what I can tell)
            <MarshalAs(UnmanagedType.U2)> Public Month As Short
            ' {1 = January, 2 = February, ..., 12 = December}
            <MarshalAs(UnmanagedType.U2)> Public DayOfWeek As Short
            ' ignore
            <MarshalAs(UnmanagedType.U2)> Public Day As Short
            ' {1, ..., 31}
            <MarshalAs(UnmanagedType.U2)> Public Hour As Short
            ' {0, ..., 23}
            <MarshalAs(UnmanagedType.U2)> Public Minute As Short
            ' {0, ..., 59}
            <MarshalAs(UnmanagedType.U2)> Public Second As Short
            ' {0, ..., 59} ignore
            <MarshalAs(UnmanagedType.U2)> Public Milliseconds As Short
            ' ignore
        End Structure



        Public Enum SourceConstantAlpha As Byte
            Transparent = &H0
            Opaque = &HFF
        End Enum

        Public Enum SystemParametersInfoActions As UInteger
            '*  Query System Metric Values

            SPI_GETPLATFORMTYPE = 257
            ' "PocketPC", "Smartphone", ...
        End Enum


        Public Structure TOOLINFO
            Public lSize As Integer
            Public lFlags As Integer
            Public hwnd As Integer
            Public lId As Integer
            Public lpRect As RECT
            Public hInstance As Integer
            Public lpStr As String
            Public lParam As Integer
        End Structure

        ''' <summary>
        ''' Used with SendMessageTVHITTEST: pt holds the point to test, and the tree view writes
        ''' flags and the hit item back into the structure.
        ''' </summary>
        Public Structure TVHITTESTINFO
            Public pt As POINTAPI
            Public flags As Integer
            Public ReadOnly hItem As IntPtr
        End Structure

        ''' <summary>
        ''' mask tells the tree view which of the other fields are valid for the message sent
        ''' through SendMessageTVITEM.
        ''' </summary>
        Public Structure TVITEM
            Public mask As Integer
            Public hItem As IntPtr
            Public state As Integer
            Public stateMask As Integer
            Public pszText As Integer
            Public cchTextMax As Integer
            Public iImage As Integer
            Public iSelectedImage As Integer
            Public cChildren As Integer
            Public lParam As Integer
        End Structure


        <DllImport("comctl32.dll", EntryPoint:="InitCommonControls", CharSet:=CharSet.Auto)> _
        Friend Shared Sub InitCommonControls()
        End Sub

        <DllImport("kernel32.dll", EntryPoint:="Beep", CharSet:=CharSet.Auto)> _
        Friend Shared Function Beep_WIN32(ByVal dwFreq As Integer, ByVal dwDuration As Integer) As Integer
        End Function

        ''' <summary>
        ''' Private, and reached only through HandleTouchEvents, which catches the exception raised
        ''' when user32 has no such entry point.
        ''' </summary>
        <DllImport("user32.dll", EntryPoint:="RegisterTouchWindow", CharSet:=CharSet.Auto)> _
        Private Shared Function RegisterTouchWindow(ByVal handle As IntPtr, ByVal flags As UInteger) As Boolean
        End Function

        <DllImport("User32", EntryPoint:="ShowWindow")> _
        Friend Shared Function ShowWindow(ByVal hWnd As IntPtr, ByVal nCmdShow As Integer) As Boolean
        End Function


        <DllImport("kernel32.dll", EntryPoint:="SetThreadExecutionState")> _
        Private Shared Function SetThreadExecutionState(ByVal esFlags As Integer) As Integer
        End Function

        <DllImport("user32.dll", EntryPoint:="CreateWindowExA", CharSet:=CharSet.Ansi)> _
        Friend Shared Function CreateWindowEx(ByVal dwExStyle As Integer, ByVal lpClassName As String, ByVal lpWindowName As String, ByVal dwStyle As Integer, ByVal X As Integer, ByVal Y As Integer, ByVal nWidth As Integer, ByVal nHeight As Integer, ByVal hWndParent As Integer, ByVal hMenu As Integer, ByVal hInstance As Integer, ByRef lpParam As Integer) As IntPtr
        End Function

        ''' <summary>
        ''' SendMessageA is declared several times with different lParam types so each call marshals
        ''' its argument correctly. ByRef structures go as pointers to their data, strings as ANSI
        ''' text, and Integer or IntPtr values by value.
        ''' </summary>
        <DllImport("user32.dll", EntryPoint:="SendMessageA", CharSet:=CharSet.Auto)> _
        Friend Shared Function SendMessageBT(ByVal hwnd As Integer, ByVal wMsg As Integer, ByVal wParam As Integer, ByRef lParam As TOOLINFO) As Integer
        End Function
        <DllImport("user32.dll", EntryPoint:="SendMessageA", CharSet:=CharSet.Auto)> _
        Friend Shared Function SendMessageTVITEM(ByVal hwnd As IntPtr, ByVal wMsg As Integer, ByVal wParam As Integer, ByRef lParam As TVITEM) As Integer
        End Function
        <DllImport("user32.dll", EntryPoint:="SendMessageA", CharSet:=CharSet.Auto)> _
        Friend Shared Function SendMessageTVHITTEST(ByVal hwnd As IntPtr, ByVal wMsg As Integer, ByVal wParam As Integer, ByRef lParam As TVHITTESTINFO) As Integer
        End Function

        <DllImport("user32.dll", EntryPoint:="SendMessageA", CharSet:=CharSet.Ansi)> _
        Friend Shared Function SendMessageStr(ByVal hwnd As Integer, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As String) As Integer
        End Function
        <DllImport("user32.dll", EntryPoint:="SendMessageA", CharSet:=CharSet.Auto)> _
        Friend Shared Function SendMessageLong(ByVal hwnd As IntPtr, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer
        End Function
        <DllImport("user32.dll", EntryPoint:="SendMessageA", CharSet:=CharSet.Auto)> _
        Friend Shared Function SendMessage(ByVal hwnd As IntPtr, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As IntPtr) As Integer
        End Function
        <DllImport("user32.dll", EntryPoint:="DestroyWindow")> _
        Friend Shared Function DestroyWindow(ByVal hwnd As IntPtr) As Integer
        End Function
        ''' <summary>
        ''' Declare Unicode binds to FindWindowW. Passing Nothing for either argument leaves that
        ''' part of the match open.
        ''' </summary>
        Friend Declare Unicode Function FindWindow Lib "user32.dll" (ByVal lpClassName As String, ByVal lpWindowName As String) As IntPtr


        <DllImport("user32.dll", EntryPoint:="ClientToScreen")> _
        Friend Shared Function ClientToScreen(ByVal hwnd As IntPtr, ByRef lpPoint As POINTAPI) As Boolean
        End Function
        Friend Declare Unicode Function SetForegroundWindow Lib "user32.dll" (ByVal handle As IntPtr) As Boolean

        <DllImport("kernel32.dll", EntryPoint:="GetLocalTime")> _
        Friend Shared Sub GetLocalTime(ByRef time As SYSTEMTIME)
        End Sub


        ''' <summary>
        ''' Sends an MCI command string and writes any reply into the StringBuilder, whose capacity
        ''' should match uReturnLength. A non-zero return is an error code that mciGetErrorString
        ''' turns into text.
        ''' </summary>
        <DllImport("winmm.dll", EntryPoint:="mciSendString", CharSet:=CharSet.Unicode)> _
        Friend Shared Function mciSendString(ByVal lpstrCommand As String, ByVal lpstrReturnString As StringBuilder, ByVal uReturnLength As Integer, ByVal hwndCallback As IntPtr) As Integer
        End Function
        <DllImport("winmm.dll", EntryPoint:="mciGetErrorString")> _
        Friend Shared Function mciGetErrorString(ByVal dwError As Integer, ByVal lpstrBuffer As StringBuilder, ByVal uLength As Integer) As Integer
        End Function


        'Sound
        <DllImport("kernel32.dll", EntryPoint:="GetShortPathNameW", CharSet:=CharSet.Unicode)> _
        Friend Shared Function GetShortPathName(ByVal lpszLongPath As String, ByVal lpszShortPath As StringBuilder, ByVal lBuffer As Integer) As Integer
        End Function
        Friend Declare Function MsgWaitForMultipleObjects Lib "User32" (ByVal nCount As Integer, ByVal pHandles As IntPtr, ByVal bWaitAll As Integer, ByVal dwMilliseconds As Integer, ByVal dwWakeMask As Integer) As Integer
        ''' <summary>
        ''' szSound is a byte array, so depending on the flags the caller can pass encoded file-name
        ''' text or in-memory sound data.
        ''' </summary>
        <DllImport("winmm.dll", EntryPoint:="PlaySound", CharSet:=CharSet.Unicode)> _
        Friend Shared Function PlaySound(ByVal szSound As Byte(), ByVal hmod As IntPtr, ByVal flags As Integer) As Boolean
        End Function

#End Region


#Region "Methods"

#Region "Desktop"

#End Region

        Public Shared Function GetPlatformType() As String
            Return New StringBuilder(50).ToString()
        End Function

        Public Shared Function IsSmartphone() As Boolean
            Return GetPlatformType() = "SmartPhone"
        End Function


        Public Shared Function IsPocketPC() As Boolean
            Return GetPlatformType() = "PocketPC"
        End Function

        ''' <summary>
        ''' Registers the window for WM_TOUCH messages with no flags. It returns False when
        ''' registration fails or when user32 has no RegisterTouchWindow entry point.
        ''' </summary>
        Public Shared Function HandleTouchEvents(ByVal handle As IntPtr) As Boolean
            Dim res As Boolean
            Try
                res = RegisterTouchWindow(handle, 0)
            Catch ex As Exception

            End Try
            Return res
        End Function


        ''' <summary>
        ''' Only works for resources compiled into the executable.  Loads 
        ''' a resource from the specified assembly based on the Resource
        ''' Path, Resource Name, and locale.  Only works if the passed-in
        ''' ResAssembly is either a .exe or a .dll written in .NET and can
        ''' be loaded as a.  Will return null if unable to load the Assembly
        ''' or find the resource if it exists in the specified assembly.
        ''' </summary>
        ''' <param name="ResPath">Path to the resource object (with . instead of \)</param>
        ''' <param name="ResName">Name of thee resourec</param>
        ''' <param name="ResAssembly">Assembly loaded to search</param>
        ''' <param name="Culture">Culture to best load the resource for</param>
        ''' <returns>A byte[] if the resource exists, null otherwise</returns>
        ''' <remarks></remarks>
        Public Shared Function LoadFromResourceAsByteArray(ByVal ResPath As String, _
                                                            ByVal ResName__1 As String, _
                                                            ByVal ResAssembly As System.Reflection.Assembly, _
                                                            ByVal Culture As System.Globalization.CultureInfo) As Byte()


            ' In Visual Basic, comparing a string with String.Empty using = is also True for
            ' Nothing, so a null name is already rejected before the Is Nothing test.
            If ResAssembly Is Nothing OrElse ResName__1 = String.Empty OrElse ResName__1 Is Nothing OrElse Culture Is Nothing Then
                Return Nothing
            End If

            Try
                ' ResourceManager looks up ResName__1 under the base name ResPath in ResAssembly,
                ' falling back from Culture to its parent cultures and then to the neutral
                ' resources. A value that is not a Byte array gives Nothing. A missing resource
                ' set raises an exception, which the Catch also turns into Nothing.
                Dim ret As Object = New Resources.ResourceManager(ResPath, ResAssembly).GetObject(ResName__1, Culture)
                If (Not ret Is Nothing) AndAlso (TypeOf ret Is Byte()) Then
                    Return DirectCast(ret, Byte())
                End If
            Catch
            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' Only works for resources compiled into the executable.  Loads 
        ''' a resource from the specified assembly based on the Resource
        ''' Path, Resource Name, and locale.  Only works if the passed-in
        ''' ResAssembly is either a .exe or a .dll written in .NET and can
        ''' be loaded as a.  Will return null if unable to load the Assembly
        ''' or find the resource if it exists in the specified assembly.
        ''' </summary>
        ''' <param name="FullResName">Full path to the resource object (with . instead of \)</param> 
        ''' <param name="ResAssembly">Assembly loaded to search</param>
        ''' <returns>A byte[] if the resource exists, null otherwise</returns>
        ''' <remarks></remarks>
        Public Shared Function LoadFromEmbeddedResourceAsByteArray(ByVal FullResName As String, _
                                                               ByVal ResAssembly As System.Reflection.Assembly) As Byte()
            ' As above, = String.Empty also rejects a Nothing name.
            If ResAssembly Is Nothing OrElse FullResName = String.Empty Then
                Return Nothing
            End If

            Try
                ' GetManifestResourceStream returns Nothing for an unknown name; CopyTo on it then
                ' throws, and the Catch returns Nothing. FullResName must be the full manifest
                ' name, typically the default namespace and folder path joined to the file name
                ' with dots.
                Using resStream As System.IO.Stream = ResAssembly.GetManifestResourceStream(FullResName)
                    Dim ms As New System.IO.MemoryStream()
                    resStream.CopyTo(ms)
                    Return ms.ToArray()
                End Using
            Catch
            End Try
            Return Nothing
        End Function

#Region "Graphics"

        ''' <summary>
        ''' Public pass-through to GdiAlphaBlend, where a non-zero return means success. When the
        ''' source and destination sizes differ, the source is stretched to fit.
        ''' </summary>
        Public Shared Function AlphaBlend(ByVal hdcDest As IntPtr, ByVal xDest As Integer, ByVal yDest As Integer, ByVal cxDest As Integer, ByVal cyDest As Integer, ByVal hdcSrc As IntPtr, ByVal xSrc As Integer, ByVal ySrc As Integer, ByVal cxSrc As Integer, ByVal cySrc As Integer, ByVal blendFunction As BlendFunction) As Integer
            Return AlphaBlend_WIN32(hdcDest, xDest, yDest, cxDest, cyDest, hdcSrc, xSrc, ySrc, cxSrc, cySrc, blendFunction)
        End Function

        <DllImport("gdi32.dll", EntryPoint:="GdiAlphaBlend")> _
        Private Shared Function AlphaBlend_WIN32(ByVal hdcDest As IntPtr, ByVal xDest As Integer, ByVal yDest As Integer, ByVal cxDest As Integer, ByVal cyDest As Integer, ByVal hdcSrc As IntPtr, ByVal xSrc As Integer, ByVal ySrc As Integer, ByVal cxSrc As Integer, ByVal cySrc As Integer, ByVal blendFunction As BlendFunction) As Integer
        End Function

#End Region


#End Region

#Region "Beep - Sound"

        ''' <summary>
        ''' On Windows CE, the Visual Basic Beep is used and dwFreq and dwDuration are ignored.
        ''' Elsewhere, kernel32 Beep plays dwFreq hertz for dwDuration milliseconds, and any
        ''' exception is swallowed.
        ''' </summary>
        Friend Shared Sub BeepAPI(ByVal dwFreq As Integer, ByVal dwDuration As Integer)

            If Environment.OSVersion.Platform = PlatformID.WinCE Then
                Beep()
            Else
                Try
                    Beep_WIN32(dwFreq, dwDuration)
                Catch ex As Exception

                End Try
            End If
        End Sub

#End Region


    End Class
End Namespace

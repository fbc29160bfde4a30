' Wraps Win32 and Windows CE platform calls for the rest of the program: hiding and restoring the
' shell taskbar and Start button, keeping the display and system awake, reading power timeouts,
' detecting the platform type, GDI regions and alpha blending, sound and beeps, and loading byte
' arrays from resources. Many public members are thin shared wrappers that catch every exception
' from the DllImport call and return a neutral value (False, zero, Nothing or an empty string), so
' a missing DLL or entry point degrades silently. The class keeps no mutable state; shell windows
' are looked up by class name on every call. Structures use sequential layout so their field order
' matches the native structs they are marshaled to.
Option Strict On
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Globalization
Imports System.Resources
Imports System.IO
Imports System.Text

'''<Summary>
''' Native methods
'''</Summary>
Public NotInheritable Class NativeMethods
    ' Display options
    Public Const SRCCOPY As Integer = &HCC0020

    ''' <summary>
    ''' Values for the SourceConstantAlpha byte of BlendFunction: 0 leaves the destination
    ''' unchanged, 255 applies the source at full strength.
    ''' </summary>
    Public Enum SourceConstantAlpha As Byte
        Transparent = &H0
        Opaque = &HFF
    End Enum

    Public Enum BlendOperation As Byte
        AC_SRC_OVER = &H0
    End Enum

    Public Enum BlendFlags As Byte
        Zero = &H0
    End Enum

    Public Enum AlphaFormat As Byte
        AC_SRC_ALPHA = &H1
    End Enum

    ''' <summary>
    ''' Four bytes in the order the native BLENDFUNCTION expects; it is passed by value to
    ''' GdiAlphaBlend, so reordering fields would change the meaning of every byte.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Public Structure BlendFunction
        Public BlendOp As Byte
        Public BlendFlags As Byte
        Public SourceConstantAlpha As Byte
        Public AlphaFormat As Byte
    End Structure

    ''' <summary>
    ''' Private constructor so the class is used only through its shared members.
    ''' </summary>
    Private Sub New()
    End Sub

    ' Full screen
    Public Enum FullScreenFlags
        SwHide = 0
        ShowTaskbar = 1
        HideTaskbar = 2
        ShowSipButton = 4
        HideSipButton = 8
        SwRestore = 9
        ShowStartIcon = &H10
        HideStartIcon = &H20
    End Enum

    Private Const SW_HIDE As Integer = 0
    Private Const SW_SHOW As Integer = 1
    Private Const SHFS_SHOWSTARTICON As Integer = &H10
    Private Const SHFS_HIDESTARTICON As Integer = &H20

    <DllImport("aygshell.dll", EntryPoint:="SHFullScreen", SetLastError:=True)> _
    Private Shared Function SHFullScreen(ByVal hwndRequester As IntPtr, ByVal dwState As Integer) As Boolean
    End Function

    ''' <summary>
    ''' Sends the show or hide Start-icon flag to the shell tray window; returns False when the tray
    ''' window is not found or the call throws, otherwise the result of SHFullScreen.
    ''' </summary>
    Private Shared Function SetStartButtonVisible(ByVal visible As Boolean) As Boolean
        Try
            Dim FindWindowHnd As IntPtr = FindWindow("Shell_TrayWnd", Nothing)
            If Not FindWindowHnd.Equals(IntPtr.Zero) Then
                If visible Then
                    ' The enum value widens to the Integer dwState parameter, which Option Strict
                    ' allows because Integer is the enum's underlying type.
                    Return SHFullScreen(FindWindowHnd, FullScreenFlags.ShowStartIcon)
                Else
                    Return SHFullScreen(FindWindowHnd, FullScreenFlags.HideStartIcon)
                End If
            End If
        Catch ex As Exception
        End Try
        Return False
    End Function

    Public Shared Sub ShowTaskbar()
        Try
            ' If FindWindow finds no tray window, a zero handle is passed and ShowWindow simply
            ' has no effect; no result is reported to the caller.
            ShowWindow(FindWindow("Shell_TrayWnd", Nothing), SW_SHOW)
        Catch ex As Exception
        End Try
    End Sub
    Public Shared Sub HideTaskbar()
        Try
            ShowWindow(FindWindow("Shell_TrayWnd", Nothing), SW_HIDE)
        Catch ex As Exception
        End Try
    End Sub
    Public Shared Sub HideStartButton()
        SetStartButtonVisible(False)
    End Sub
    Public Shared Sub ShowStartButton()
        SetStartButtonVisible(True)
    End Sub
    ''' <summary>
    ''' Takes the handle ByRef so that, on success only, the caller's variable is zeroed and cannot
    ''' be deleted twice; on failure it keeps the handle so the caller can still see it.
    ''' </summary>
    Public Shared Function DeleteObject(ByRef hObject As IntPtr) As Boolean
        Dim retVal As Boolean
        Try
            retVal = DeleteObjectMethod(hObject)
        Catch ex As Exception
            retVal = False
        End Try
        ' Clear the handle once the GDI object is deleted
        If retVal Then
            hObject = IntPtr.Zero
        End If
        Return retVal
    End Function
    <DllImport("Gdi32.dll", EntryPoint:="DeleteObject")> _
    Friend Shared Function DeleteObjectMethod(ByVal hObject As IntPtr) As Boolean
    End Function
    ''' <summary>
    ''' If the native call throws, retVal keeps its default IntPtr.Zero, so callers must check for
    ''' zero; a non-zero region is a GDI object that must later be released through DeleteObject.
    ''' </summary>
    Public Shared Function CreateRoundRectRgn(ByVal nLeftRect As Integer, ByVal nTopRect As Integer, ByVal nRightRect As Integer, ByVal nBottomRect As Integer, ByVal nWidthEllipse As Integer, ByVal nHeightEllipse As Integer) As IntPtr
        Dim retVal As IntPtr
        Try
            retVal = CreateRoundRectRgnFunc(nLeftRect, nTopRect, nRightRect, nBottomRect, nWidthEllipse, nHeightEllipse)
        Catch ex As Exception
        End Try
        Return retVal
    End Function
    <DllImport("Gdi32.dll", EntryPoint:="CreateRoundRectRgn")> _
   Friend Shared Function CreateRoundRectRgnFunc(ByVal nLeftRect As Integer, ByVal nTopRect As Integer, ByVal nRightRect As Integer, ByVal nBottomRect As Integer, ByVal nWidthEllipse As Integer, ByVal nHeightEllipse As Integer) As IntPtr
    End Function
    ' Enumerator for Windows CE devicePowerState(constants declared in pm.h) 
    ' Note: This enumerator is not yet totally support by pocket PC so it is mostly 
    ' useful for smartphone.
    Public Enum CedevicePowerStateState
        ''' <summary>
        ''' D0 is full power and D4 is off, with D1 to D3 as intermediate states; -1 means no state
        ''' was given.
        ''' </summary>
        PwrDeviceUnspecified = -1
        D0 = 0
        D1 = 1
        D2 = 2
        D3 = 3
        D4 = 4
    End Enum

    ' Power Msg
    Private Const PPN_UNATTENDEDMODE As Integer = 3

    ' AC line status
    Public Enum ACLineStatus As Byte
        ''' <summary>
        ''' Byte values as reported for AC line status: 0 on battery, 1 on external power, 255 when
        ''' unknown.
        ''' </summary>
        Battery = 0
        AC = 1
        Unknown = 255
    End Enum

    Public Enum PowerState As Integer
        ''' <summary>
        ''' Each member is a distinct bit, so several states can be combined with Or and tested with
        ''' And.
        ''' </summary>
        POWER_STATE_ON = &H10000
        POWER_STATE_OFF = &H20000
        POWER_STATE_CRITICAL = &H40000
        POWER_STATE_BOOT = &H80000
        POWER_STATE_IDLE = &H100000
        POWER_STATE_SUSPEND = &H200000
        POWER_STATE_UNATTENDED = &H400000
        POWER_STATE_RESET = &H800000
        POWER_STATE_USERIDLE = &H1000000
        POWER_STATE_PASSWORD = &H10000000
    End Enum

    ''' <summary>
    ''' SetThreadExecutionState returns the previous state, or 0 on failure; an exception also
    ''' yields 0, so 0 here cannot tell failure from an empty previous state.
    ''' </summary>
    Public Shared Function WakeUpScreen() As Integer
        Try
            Return SetThreadExecutionState(ES_DISPLAY_REQUIRED)
        Catch ex As Exception
            Return 0
        End Try
    End Function
    <DllImport("kernel32.dll")> _
Private Shared Function SetThreadExecutionState(ByVal esFlags As Integer) As Integer
    End Function
    ' turn off display
    Public Shared Function TurnoffScreen() As Integer
        Try
            ' Passing ES_CONTINUOUS without other flags clears requirements set earlier with
            ' ES_CONTINUOUS, letting the normal idle timeout act again rather than switching the
            ' display off directly.
            Return SetThreadExecutionState(ES_CONTINUOUS)
        Catch ex As Exception
            Return 0
        End Try
    End Function
    Public Enum PowerRequirement As Integer
        POWER_NAME = 1
        POWER_FORCE = 4096
        POWER_DUMPDW = 8192
    End Enum
    Private Const POWER_NAME As Integer = 1
    Private Const POWER_FORCE As Integer = 4096
    ''' <summary>
    ''' This is the bit pattern &amp;H80000000 written as a signed 32-bit Integer.
    ''' </summary>
    Public Const ES_CONTINUOUS As Integer = -2147483648
    Public Const ES_SYSTEM_REQUIRED As Integer = 1
    Public Const ES_DISPLAY_REQUIRED As Integer = 2
    ''' <summary>
    ''' Returns 90 percent of the smallest positive power-off timeout found in the registry, capped
    ''' by a starting value of 30, so the largest possible result is 27.
    ''' </summary>
    Public Shared Function ShortestTimeoutInterval() As Integer
        ' Retrieve the shortest time before the device turns off the backlight
        Dim hkey As Microsoft.Win32.RegistryKey
        ' Starting value and fallback when the key cannot be opened; a missing key gives 30 * 9 \
        ' 10 = 27.
        Dim ShortTimeout As Integer = 30
        ' The smallest power timeout is the one that should actually be used
        Try
            hkey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("\SYSTEM\CurrentControlSet\Control\Power")
        Catch
            hkey = Nothing
        End Try
        If Not (hkey Is Nothing) Then
            Dim BattPowerOff As Integer
            Dim ExtPowerOff As Integer
            Dim ScreenPowerOff As Integer
            Try
                ' A missing value makes GetValue return Nothing, which CType turns into 0 and the
                ' later checks skip; a value of an unconvertible type throws and falls back to 30.
                BattPowerOff = CType(hkey.GetValue("BattPowerOff"), Integer)
            Catch
                BattPowerOff = 30
            End Try
            Try
                ExtPowerOff = CType(hkey.GetValue("ExtPowerOff"), Integer)
            Catch
                ExtPowerOff = 30
            End Try
            Try
                ScreenPowerOff = CType(hkey.GetValue("ScreenPowerOff"), Integer)
            Catch
                ScreenPowerOff = 30
            End Try
            ' The key is closed before the comparison, once all three values have been copied into
            ' locals.
            hkey.Close()

            ' Get shortest timeout in minutes 
            If (BattPowerOff > 0) Then
                ShortTimeout = Math.Min(ShortTimeout, BattPowerOff)
            End If
            If (ExtPowerOff > 0) Then
                ShortTimeout = Math.Min(ShortTimeout, ExtPowerOff)
            End If
            If (ScreenPowerOff > 0) Then
                ShortTimeout = Math.Min(ShortTimeout, ScreenPowerOff)
            End If
        End If
        If (ShortTimeout < 1) Then
            ShortTimeout = 30
        End If

        ' Use 90 percent of the shortest timeout
        Return (ShortTimeout * 9) \ 10
    End Function

    ' Accessory Methods
    ' StartFullScreen
    Public Shared Sub StartFullScreen(ByVal form As Form)
        ' Removing the menu and the window boxes first means nothing on the form offers a way back
        ' to the shell once the taskbar is hidden.
        form.Menu = Nothing
        form.MinimizeBox = False
        form.MaximizeBox = False
        form.ControlBox = False
        ' Now switch to full screen
        HideStartButton()
        ' The Start button is hidden before the taskbar; StopFullScreen shows them again in the
        ' same order.
        HideTaskbar()
    End Sub

    ' StopFullScreen
    Public Shared Sub StopFullScreen(ByVal form As Form)
        ' Now switch to off full screen
        ShowStartButton()
        ' The form's Menu and box properties set by StartFullScreen are not restored here, so the
        ' caller must restore them if needed.
        ShowTaskbar()
    End Sub

    ' Time
    Public Shared Sub ResetIdleTime()
        Try
            ' Flags 1 Or 2 = 3 without ES_CONTINUOUS reset the system and display idle timers once
            ' instead of holding them permanently.
            SetThreadExecutionState(ES_SYSTEM_REQUIRED Or ES_DISPLAY_REQUIRED)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Matches the native RECT layout of four 32-bit edges; right and bottom are edges, not width
    ''' and height.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Public Structure RECT
        Public left As Integer
        Public top As Integer
        Public right As Integer
        Public bottom As Integer
    End Structure

    <StructLayout(LayoutKind.Sequential)> _
    Public Structure POINTAPI
        Public X As Integer
        Public Y As Integer
    End Structure

    Enum SystemParametersInfoActions As UInteger
        ''' <summary>
        ''' Action code that asks SystemParametersInfo to fill a string buffer with the platform
        ''' name.
        ''' </summary>
        SPI_GETPLATFORMTYPE = &H101
    End Enum

    <DllImport("user32.dll", CharSet:=CharSet.Unicode)> _
    Private Shared Function SystemParametersInfo(ByVal uiAction As SystemParametersInfoActions, ByVal uiParam As UInteger, ByVal pvParam As StringBuilder, ByVal fWinIni As UInteger) As Boolean
    End Function

    ''' <summary>
    ''' Get a string to know the platform type
    ''' </summary>
    ''' <returns>type of the platform</returns>
    Public Shared Function GetPlatformType() As String
        ' Capacity 50 is also passed as uiParam, telling the native side how many characters it
        ' may write; a failed call or an exception yields String.Empty.
        Dim sb As New StringBuilder(50)
        Try
            If SystemParametersInfo(SystemParametersInfoActions.SPI_GETPLATFORMTYPE, CUInt(sb.Capacity), sb, 0UI) Then
                Return sb.ToString()
            End If
        Catch ex As Exception
        End Try
        Return String.Empty
    End Function

    ''' <summary>
    ''' Determines if we are running on a Smartphone platform
    ''' </summary>
    ''' <returns>true if we are running on a smartphone</returns>
    Public Shared Function IsSmartphone() As Boolean
        ' Exact, case-sensitive comparison with the platform string; any other text, including the
        ' empty string from a failed lookup, gives False.
        Return GetPlatformType() = "SmartPhone"
    End Function

    ''' <summary>
    ''' Determines if we are running on a Pocket PC platform
    ''' </summary>
    ''' <returns>true if we are running on a pocket PC</returns>
    Public Shared Function IsPocketPC() As Boolean
        Return GetPlatformType() = "PocketPC"
    End Function


    ''' <summary>
    ''' 'These definitions exist on MSDN, we just didnt copy them
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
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

    ' Necessary for Treeview Supoprt (just for the hit test, selecting...)
    <StructLayout(LayoutKind.Sequential)> _
    Public Structure TVHITTESTINFO
        Public pt As POINTAPI
        Public flags As Integer
        ''' <summary>
        ''' Managed code only reads hItem; the native hit test fills it through the ByRef argument
        ''' of SendMessageTVHITTEST.
        ''' </summary>
        Public ReadOnly hItem As IntPtr
    End Structure

    <StructLayout(LayoutKind.Sequential)> _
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

    ''' <summary>
    ''' Binds to the ANSI entry point explicitly, so both string arguments are marshaled as ANSI.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="CreateWindowExA", CharSet:=CharSet.Ansi)> _
    Friend Shared Function CreateWindowEx(ByVal dwExStyle As Integer, ByVal lpClassName As String, ByVal lpWindowName As String, ByVal dwStyle As Integer, ByVal X As Integer, ByVal Y As Integer, ByVal nWidth As Integer, ByVal nHeight As Integer, ByVal hWndParent As Integer, ByVal hMenu As Integer, ByVal hInstance As Integer, ByRef lpParam As Integer) As IntPtr
    End Function

    ' TreeView Hittest (GetItemAtPoint)
    <DllImport("user32.dll", EntryPoint:="SendMessageA", CharSet:=CharSet.Auto)> _
   Friend Shared Function SendMessageBT(ByVal hwnd As Integer, ByVal wMsg As Integer, ByVal wParam As Integer, ByRef lParam As TOOLINFO) As Integer
    End Function

    ''' <summary>
    ''' Each SendMessage overload binds to the same SendMessageA entry point and differs only in the
    ''' lParam type, so the marshaler can pass a struct pointer, a string, a number or a raw pointer
    ''' as needed.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="SendMessageA", CharSet:=CharSet.Auto)> _
    Friend Shared Function SendMessageTVITEM(ByVal hwnd As IntPtr, ByVal wMsg As Integer, ByVal wParam As Integer, ByRef lParam As TVITEM) As Integer
    End Function

    ' TreeView Hittest (GetItemAtPoint)
    <DllImport("user32.dll", EntryPoint:="SendMessageA", CharSet:=CharSet.Auto)> _
   Friend Shared Function SendMessageTVHITTEST(ByVal hwnd As IntPtr, ByVal wMsg As Integer, ByVal wParam As Integer, ByRef lParam As TVHITTESTINFO) As Integer
    End Function

    ' TabControl setting/getting the tabs width
    <DllImport("user32.dll", EntryPoint:="SendMessageA", CharSet:=CharSet.Ansi)> _
    Friend Shared Function SendMessageStr(ByVal hwnd As Integer, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As String) As Integer
    End Function

    <DllImport("user32.dll", EntryPoint:="SendMessageA", CharSet:=CharSet.Auto)> _
   Friend Shared Function SendMessageLong(ByVal hwnd As IntPtr, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer
    End Function

    <DllImport("user32.dll", EntryPoint:="SendMessageA", CharSet:=CharSet.Auto)> _
    Friend Shared Function SendMessage(ByVal hwnd As IntPtr, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As IntPtr) As Integer
    End Function

    <DllImport("user32.dll")> _
    Friend Shared Function DestroyWindow(ByVal hwnd As IntPtr) As Integer
    End Function

    ''' <summary>
    ''' Passing Nothing as the window name matches any title, so the lookup depends on the class
    ''' name alone, as with Shell_TrayWnd above.
    ''' </summary>
    <DllImport("user32.dll", CharSet:=CharSet.Unicode, SetLastError:=True)> _
   Friend Shared Function FindWindow(ByVal lpClassName As String, ByVal lpWindowName As String) As IntPtr
    End Function

    <DllImport("User32")> _
    Friend Shared Function ShowWindow(ByVal hWnd As IntPtr, ByVal nCmdShow As Integer) As Boolean
    End Function

    ''' <summary>
    ''' Converts the point in place from client to screen coordinates through the ByRef argument.
    ''' </summary>
    <DllImport("user32.dll")> _
   Friend Shared Function ClientToScreen(ByVal hwnd As IntPtr, ByRef lpPoint As POINTAPI) As Boolean
    End Function

    ''' <summary>
    ''' Single-bit flags for SetWindowPos; they are combined with Or, for example SWP_NOSIZE Or
    ''' SWP_NOMOVE = 3 keeps both size and position.
    ''' </summary>
    Private Const SWP_NOSIZE As Integer = 1
    Private Const SWP_NOMOVE As Integer = 2
    Private Const SWP_NOZORDER As Integer = 4
    Private Const SWP_NOREDRAW As Integer = 8
    Private Const SWP_NOACTIVATE As Integer = 16

    Private Const SWP_FRAMECHANGED As Integer = 32
    Private Const SWP_SHOWWINDOW As Integer = 64
    Private Const SWP_HIDEWINDOW As Integer = 128
    Private Const SWP_NOCOPYBITS As Integer = 256

    Private Const SWP_NOOWNERZORDER As Integer = 512
    Private Const SWP_NOSENDCHANGING As Integer = 1024
    ' // Don't send WM_WINDOWPOSCHANGING

    Private Const SWP_DRAWFRAME As Integer = SWP_FRAMECHANGED
    Private Const SWP_NOREPOSITION As Integer = SWP_NOOWNERZORDER

    Private Const SWP_DEFERERASE As Integer = 8192
    Private Const SWP_ASYNCWINDOWPOS As Integer = 16384

    <StructLayout(LayoutKind.Sequential)> _
   Public Structure SYSTEMTIME
        <MarshalAs(UnmanagedType.U2)> _
       Public Year As Short
        <MarshalAs(UnmanagedType.U2)> _
       Public Month As Short
        <MarshalAs(UnmanagedType.U2)> _
       Public DayOfWeek As Short
        <MarshalAs(UnmanagedType.U2)> _
       Public Day As Short
        <MarshalAs(UnmanagedType.U2)> _
       Public Hour As Short
        <MarshalAs(UnmanagedType.U2)> _
       Public Minute As Short
        <MarshalAs(UnmanagedType.U2)> _
       Public Second As Short
        <MarshalAs(UnmanagedType.U2)> _
       Public Milliseconds As Short
    End Structure

    <DllImport("kernel32.dll")> _
   Friend Shared Sub GetLocalTime(ByRef time As SYSTEMTIME)
    End Sub
    ' MultimediA
    <DllImport("winmm.dll", CharSet:=CharSet.Unicode)> _
Friend Shared Function mciSendString(ByVal lpstrCommand As String, ByVal lpstrReturnString As StringBuilder, ByVal uReturnLength As Integer, ByVal hwndCallback As IntPtr) As Integer
    End Function
    ''' <summary>
    ''' ANSI variant; lBuffer is the capacity of the StringBuilder, and the returned length can be
    ''' compared with it to detect a buffer that was too small.
    ''' </summary>
    <DllImport("kernel32.dll", EntryPoint:="GetShortPathNameA", CharSet:=CharSet.Ansi)> _
    Friend Shared Function GetShortPathName(ByVal lpszLongPath As String, ByVal lpszShortPath As StringBuilder, ByVal lBuffer As Integer) As Integer
    End Function

    <DllImport("User32", SetLastError:=True)> _
    Friend Shared Function MsgWaitForMultipleObjects(ByVal nCount As Integer, ByVal pHandles As IntPtr, ByVal bWaitAll As Short, ByVal dwMilliseconds As Integer, ByVal dwWakeMask As Integer) As Integer
    End Function

    ''' <summary>
    ''' A Byte() argument lets a whole sound image, such as an array from the loaders below, be
    ''' handed to PlaySound, depending on the flags passed.
    ''' </summary>
    <DllImport("winmm.dll", CharSet:=CharSet.Unicode)> _
    Friend Shared Function PlaySound(ByVal szSound As Byte(), ByVal hmod As IntPtr, ByVal flags As Integer) As Boolean
    End Function
    ' Beep
    Friend Shared Sub BeepAPI(ByVal dwFreq As Integer, ByVal dwDuration As Integer)
        ' On Windows CE the Visual Basic Beep is used, ignoring frequency and duration; elsewhere
        ' the kernel32 Beep receives both, and any exception is swallowed.
        If Environment.OSVersion.Platform = PlatformID.WinCE Then
            Beep()
        Else
            Try
                Beep_WIN32(dwFreq, dwDuration)
            Catch ex As Exception
            End Try
        End If
    End Sub

    <DllImport("kernel32.dll", EntryPoint:="Beep", CharSet:=CharSet.Auto)> _
Friend Shared Function Beep_WIN32(ByVal dwFreq As Integer, ByVal dwDuration As Integer) As Integer
    End Function

    ' Initialize common controls
    <DllImport("comctl32.dll", CharSet:=CharSet.Auto)> _
Friend Shared Sub InitCommonControls()
    End Sub

    ' Get focus
    <DllImport("user32.dll", CallingConvention:=CallingConvention.StdCall, CharSet:=CharSet.Unicode, SetLastError:=True)> _
    Public Shared Function SetForegroundWindow(ByVal handle As IntPtr) As Boolean
    End Function

    ' Touchscreen API
    <DllImport("user32.dll", CharSet:=CharSet.Auto)> _
    Private Shared Function RegisterTouchWindow(ByVal handle As IntPtr, ByVal flags As UInteger) As Boolean
    End Function

    Public Shared Sub HandleTouchEvents(ByVal handle As IntPtr)
        Try
            ' Flags 0 registers the window for touch messages with default behavior; on systems
            ' whose user32 lacks this entry point the exception is swallowed.
            Call RegisterTouchWindow(handle, 0)
        Catch ex As Exception
        End Try
    End Sub
    ' ---------- Bytearray Resource Loader -----------
    ' -------- This method reads a resource of any Type (given in String ResPath) and returns it as byte-Array Output
    ' -------- given in the String ResName (which is part of the resource ResPath).
    ' -------- Therefore you must give the assembly, where the Resource is contained by and of course
    ' -------- The ResPath, which containes the Resource. The option Culture can be used to load the resource only under 
    ' -------- given conditions or can load different resources for different Cultures.
    ' -------- Return Nothing if cant load Resource as (Hex-) Imagestream to Reader
    Public Shared Function LoadFromResourceAsByteArray(ByVal ResPath As String, ByVal ResName As String, ByVal ResAssembly As System.Reflection.Assembly, ByVal Culture As CultureInfo) As Byte()
        ' A null or empty name, null assembly or null culture returns Nothing at once; a null
        ' ResPath is not checked here, but the ResourceManager constructor throws and the Catch
        ' returns Nothing.
        If ResAssembly Is Nothing OrElse ResName = String.Empty OrElse ResName Is Nothing OrElse Culture Is Nothing Then
            Return Nothing
        End If
        Try
            ' Load out /embedded File into a Bytearray (= Open File)
            Dim rm As New Resources.ResourceManager(ResPath, ResAssembly)
            ' The culture selects which satellite resources are searched first before falling back
            ' to the neutral ones; a missing resource set throws and ends in the Catch.
            Dim obj As System.Object = rm.GetObject(ResName, Culture)
            ' Only resources stored as byte arrays are returned; strings, images or any other type
            ' also give Nothing.
            If Not obj Is Nothing AndAlso TypeOf obj Is Byte() Then
                Return CType(obj, Byte())
            End If
        Catch
        End Try

        Return Nothing
    End Function
    ' ---------- Bytearray (Embedded WAVE) Loader -----------
    ' -------- This method reads an embedded resourcefile to a byte Array
    ' -------- given in the String FullResName and contained in the assembly given in as ResAssembly
    ' -------- You must use the FullResName of the resourcefile e.g. "Namespace.folder.Resourcename
    ' ---------- Return Nothing if cant load Resource as (Hex-) Imagestream to Reader
    Public Shared Function LoadFromEmbeddedResourceAsByteArray(ByVal FullResName As String, ByVal ResAssembly As Assembly) As Byte()
        ' Comparing Nothing with String.Empty is True in Visual Basic, so a null name also returns
        ' here.
        If ResAssembly Is Nothing OrElse FullResName = String.Empty Then
            Return Nothing
        End If
        Try
            ' Load file into a Bytearray (= Open File)
            ' The tricky-thing is to get the right name from the manifest, e.g.
            ' Name(namespace.folder1.folder2.file)
            Using rs As System.IO.Stream = ResAssembly.GetManifestResourceStream(FullResName)
                Dim ms As New System.IO.MemoryStream()
                rs.CopyTo(ms)
                Return ms.ToArray
            End Using
        Catch
        End Try
        Return Nothing
    End Function

    ' Transparency
    Public Shared Function AlphaBlend(ByVal hdcDest As IntPtr, ByVal xDest As Integer, ByVal yDest As Integer, ByVal cxDest As Integer, ByVal cyDest As Integer, ByVal hdcSrc As IntPtr, ByVal xSrc As Integer, ByVal ySrc As Integer, ByVal cxSrc As Integer, ByVal cySrc As Integer, ByVal blendFunction As BlendFunction) As Integer
        ' Unlike most wrappers here, exceptions from the native call are not caught and reach the
        ' caller. With SourceConstantAlpha 128 and AlphaFormat 0, each channel becomes about src *
        ' 128 / 255 + dst * 127 / 255, roughly half of each; AlphaFormat AC_SRC_ALPHA also applies
        ' the source's own per-pixel alpha.
        Return AlphaBlend_WIN32(hdcDest, xDest, yDest, cxDest, cyDest, hdcSrc, xSrc, ySrc, cxSrc, cySrc, blendFunction)
    End Function
    <DllImport("gdi32.dll", EntryPoint:="GdiAlphaBlend")> _
Private Shared Function AlphaBlend_WIN32(ByVal hdcDest As IntPtr, ByVal xDest As Integer, ByVal yDest As Integer, ByVal cxDest As Integer, ByVal cyDest As Integer, ByVal hdcSrc As IntPtr, ByVal xSrc As Integer, ByVal ySrc As Integer, ByVal cxSrc As Integer, ByVal cySrc As Integer, ByVal blendFunction As BlendFunction) As Integer
    End Function
End Class

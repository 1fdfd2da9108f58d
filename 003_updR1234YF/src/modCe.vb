' Wraps Windows CE coredll calls and .NET facilities into module-level helpers for keyboard repeat
' settings, OS and file version lookup, WM_COPYDATA messaging to other windows, full-screen
' layout, synthetic key presses, bitmaps, window-message registration and setting the system
' clock. ce_AppAttributi fills the shared App fields, and ce_GetBitmap and
' ce_AssemblyLastWriteTime build resource names and paths from App.strName and App.strPath, so it
' has to run before them. ce_FullScreenInit stores the original work area, the requested
' full-screen rectangle, and the handles and rectangles of the input panel, SIP button and taskbar
' in module fields. ce_FullScreen only reads those fields, so Init must be called first. Failures
' are mostly caught and reported through return values, Nothing, or text written to gstrDbgLog.
Imports Microsoft.Win32
Imports Microsoft.Win32.Registry
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports Microsoft.VisualBasic

Module modCe

    Public Enum EXITFLAG As Integer

        ' Turns the display on.
        POWER_STATE_ON = &H10000
        ' Turns the display off.
        POWER_STATE_OFF = &H20000
        ' Enters critical suspend, which is an off state in which most device drivers
        ' are shut down.
        POWER_STATE_CRITICAL = &H40000
        '  Use this flag to notify a cold boot.
        POWER_STATE_BOOT = &H80000
        '  Off state requested by power manager because the device is idle.
        POWER_STATE_IDLE = &H100000
        '  This is an off state requested by power manager to save battery power.
        ' The amount of state retained depends upon how each device is implemented.
        ' Resume should be instantaneous, if power has not been removed from the
        ' unattended device.
        ' power. Examples of states that should be saved are user state and present
        ' configuration. No state should be affected during resume.
        POWER_STATE_SUSPEND = &H200000
        ' Notifies device drivers to reset the device to on state.
        POWER_STATE_RESET = &H800000
    End Enum

    ''' <summary>
    ''' Option flags for the third argument of SetSystemPowerState, combined with an EXITFLAG state
    ''' in the second.
    ''' </summary>
    Enum EXITFLAG_OPTION As Integer
        POWER_NAME = 1
        POWER_FORCE = &H1000
        POWER_DUMPDW = &H2000
    End Enum
    ''' <summary>
    ''' Passed to NotifyWinUserSystem by ce_RegistryKeyboard after the Keybd registry values are
    ''' written, so the new repeat settings are announced to the system.
    ''' </summary>
    Private Const NWUS_KEYBD_REPEAT_CHANGED As UInt32 = &H2

    Private Declare Function NotifyWinUserSystem Lib "coredll.dll" Alias "NotifyWinUserSystem" (ByVal val As UInt32) As UInt32
    Private Declare Function RegisterWindowMessage Lib "coredll.dll" Alias "RegisterWindowMessage" (ByVal lpString As String) As UInt32


    ''' <summary>
    ''' LocalAlloc and LocalFree own the buffer that carries string data in WM_COPYDATA; each
    ''' allocation is freed right after SendMessage returns.
    ''' </summary>
    Private Declare Function LocalAlloc Lib "coredll.dll" Alias "LocalAlloc" (ByVal uFlags As Int32, ByVal uBytes As Int32) As IntPtr
    Private Declare Function LocalFree Lib "coredll.dll" Alias "LocalFree" (ByVal hMem As IntPtr) As IntPtr
    Private Declare Function FindWindow Lib "coredll.dll" Alias "FindWindow" (ByVal className As IntPtr, ByVal windowName As String) As IntPtr
    Private Declare Function SetForegroundWindow Lib "coredll.dll" Alias "SetForegroundWindow" (ByVal hWnd As IntPtr) As Boolean
    ''' <summary>
    ''' lParam is passed ByRef so the marshaller hands the receiver a pointer to the COPYDATASTRUCT.
    ''' </summary>
    Private Declare Function SendMessage Lib "coredll.dll" Alias "SendMessage" (ByVal hWnd As IntPtr, ByVal Msg As Int32, ByVal wParam As IntPtr, ByRef lParam As COPYDATASTRUCT) As Boolean
    Private Const WM_COPYDATA = 74
    ''' <summary>
    ''' Field order mirrors the native COPYDATASTRUCT: dwData is a caller-defined tag (1 here),
    ''' cbData is the byte count and lpData points to the unmanaged buffer.
    ''' </summary>
    Private Structure COPYDATASTRUCT
        Dim dwData As Int32
        Dim cbData As Int32
        Dim lpData As IntPtr
    End Structure

    Public Declare Function AddFontResource Lib "coredll.dll" Alias "AddFontResource" (ByVal lpName As String) As Integer
    Public Declare Function RemoveFontResource Lib "coredll.dll" Alias "RemoveFontResource" (ByVal lpName As String) As Integer

    Public Const HWND_BROADCAST As Long = &HFFFF&
    Public Const WM_FONTCHANGE As Long = &H1D

    ''' <summary>
    ''' Window title searched for by ce_SendCopyData; the class name is passed as Nothing so only
    ''' the title is matched.
    ''' </summary>
    Private Const NF_GRDN = "frmMain"

    '------------------
    '   macro windows
    '------------------

    Private hWndInputPanel As IntPtr

    ''' <summary>
    ''' This handle and the other two, hWndInputPanel and hWndTaskBar, are filled by
    ''' ce_FullScreenInit; zero means the window was not found, and ce_FullScreen then leaves that
    ''' window alone.
    ''' </summary>
    Private hWndSipButton As IntPtr

    Private hWndTaskBar As IntPtr

    Public Declare Function GetKeyState Lib "coredll" (ByVal vkey As Integer) As Short

    Private Declare Function FindWindowW Lib "coredll.dll" (ByVal lpClassName As String, _
                                                   ByVal lpWindowName As String) As IntPtr

    Private Declare Function MoveWindow Lib "coredll.dll" (ByVal hWnd As IntPtr, _
                                                   ByVal X As Integer, ByVal Y As Integer, _
                                                   ByVal nWidth As Integer, ByVal nHeight As Integer, _
                                                   ByVal bRepaint As Integer) As Integer

    Private Declare Function SetRect Lib "coredll.dll" (ByRef lprc As RECT, _
                                                ByVal xLeft As Integer, ByVal yTop As Integer, _
                                                ByVal xRight As Integer, ByVal yBottom As Integer) As Integer

    Declare Function GetWindowRect Lib "coredll.dll" (ByVal hWnd As IntPtr, _
                                                 ByRef lpRect As RECT) As Integer


    ''' <summary>
    ''' Actions for SystemParametersInfo: SPI_GETWORKAREA reads the work area into a RECT and
    ''' SPI_SETWORKAREA replaces it.
    ''' </summary>
    Const SPI_SETWORKAREA = 47
    Const SPI_GETWORKAREA = 48
    Const SPIF_UPDATEINIFILE = 1

    '-------------------------------
    '   macro structures/windows
    '-------------------------------

    Public Structure RECT

        ''' <summary>
        ''' Fields are in left, top, right, bottom order so the structure matches the native RECT
        ''' passed ByRef to GetWindowRect, SetRect and SystemParametersInfo; widths and heights are
        ''' computed as right - left and bottom - top.
        ''' </summary>
        Dim left As Integer

        Dim top As Integer

        Dim right As Integer

        Dim bottom As Integer

    End Structure


    Private Declare Function SystemParametersInfo Lib "coredll.dll" (ByVal uiAction As Integer, _
                                                             ByVal uiParam As Integer, ByRef pvParam As RECT, _
                                                             ByVal fWinIni As Integer) As Boolean

    ''' <summary>
    ''' Work area as it was when ce_FullScreenInit ran; ce_FullScreen(False) writes it back.
    ''' </summary>
    Private rtDesktop As RECT

    ''' <summary>
    ''' Full-screen rectangle 0,0 to resx,resy built by ce_FullScreenInit, only set if reading the
    ''' work area succeeded.
    ''' </summary>
    Private rtNewDesktop As RECT

    ''' <summary>
    ''' Screen rectangles of the input panel, SIP button and taskbar captured at init; their sizes
    ''' are reused when the windows are moved away and their positions when they are moved back.
    ''' </summary>
    Private rtInputPanel As RECT

    Private rtSipButton As RECT

    Private rtTaskBar As RECT

    '----------------------------------------------------
    'KEYBD_EVENT
    '-------------
    Public Const KEYEVENTF_KEYDOWN As Integer = &H0
    Public Const KEYEVENTF_KEYUP As Integer = &H2
    Public Const KEYEVENTF_CAPSLOCK As Integer = &H14
    ''' <summary>
    ''' Used by ce_SendKey to synthesize one key transition per call: dwFlags 0 for a press,
    ''' KEYEVENTF_KEYUP for a release.
    ''' </summary>
    Declare Sub keybd_event Lib "coredll.dll" (ByVal bVk As Byte, _
                                                   ByVal bScan As Byte, _
                                                   ByVal dwFlags As Int32, _
                                                   ByVal dwExtraInfo As Int32)


    '----------------------------------------------------
    'FILE VERSION INFO
    '-------------------
    Private Declare Function GetFileVersionInfoSize Lib "coredll.dll" Alias "GetFileVersionInfoSize" (ByVal lpFileName As String, ByRef handle As Int32) As Int32
    ''' <summary>
    ''' ce_GetFileVersion calls these in order: the size call fills the handle and byte count,
    ''' GetFileVersionInfo fills a buffer of that size, and VerQueryValue returns a pointer into
    ''' that buffer.
    ''' </summary>
    Private Declare Function GetFileVersionInfo Lib "coredll.dll" Alias "GetFileVersionInfo" (ByVal lpFileName As String, ByVal handle As Int32, ByVal size As Int32, ByVal wParam As IntPtr) As Boolean
    Private Declare Function VerQueryValue Lib "coredll.dll" Alias "VerQueryValue" (ByVal buffer As IntPtr, ByVal subblock As String, ByRef blockbuffer As IntPtr, ByRef len As UInt32) As Boolean

    'GetVersionEx
    '------------
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)> _
    Public Structure OSVERSIONINFO
        ''' <summary>
        ''' Must be set to Marshal.SizeOf of the structure before GetVersionEx is called;
        ''' ce_GetOSVersion does this.
        ''' </summary>
        Dim dwOSVersionInfoSize As Int32
        Dim dwMajorVersion As Int32
        Dim dwMinorVersion As Int32
        Dim dwBuildNumber As Int32
        Dim dwPlatformId As Int32
        ''' <summary>
        ''' Marshalled inline as a fixed 128-character Unicode buffer, so this field adds 256 bytes
        ''' to the structure size.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=128), VBFixedString(128)> Dim szCSDVersion As String
        Dim wServicePackMajor As Int16
        Dim wServicePackMinor As Int16
        Dim wSuiteMask As Int16
        Dim wProductType As Byte
        Dim wReserved As Byte
    End Structure

    Private Declare Unicode Function GetVersionEx Lib "coredll.dll" (ByRef osvi As OSVERSIONINFO) As Boolean

    'SetSystemPowerState
    Public Declare Function SetSystemPowerState Lib "coredll.dll" (ByVal StrState As String, ByVal StateFlag As EXITFLAG, ByVal Opt As EXITFLAG_OPTION) As Integer
    '-----------------------------------------------------------------------------------------------------------------------

    Public Declare Function SetCursorPos Lib "coredll.dll" (ByVal x As Integer, ByVal y As Integer) As Boolean


    ''' <summary>
    ''' Writes RepeatRate, DispDly and InitialDelay under HKCU ControlPanel\Keybd: come = True
    ''' stores 20, 20 and 500, False stores 2, 2 and 1000. If the Keybd subkey does not exist it is
    ''' created under ControlPanel and reopened writable. After the values are flushed,
    ''' NotifyWinUserSystem is called between DoEvents calls so the system picks up the change. An
    ''' exception only records Err.Number and Err.Description in gstrDbgLog.
    ''' </summary>
    Public Sub ce_RegistryKeyboard(ByVal come As Boolean)
        Dim key As Microsoft.Win32.RegistryKey
        key = CurrentUser.OpenSubKey("ControlPanel\Keybd", True)
        If (IsNothing(key)) Then
            key = CurrentUser.OpenSubKey("ControlPanel", True)
            key.CreateSubKey("Keybd").Close()
            key.Flush()
            key.Close()
            key = CurrentUser.OpenSubKey("ControlPanel\Keybd", True)
        End If
        'if RepeatRate = "0x00000000" the keys don't repeat
        Dim valore
        valore = key.GetValue("RepeatRate")
        Try
            If come = True Then

                ' The numeric strings are given with RegistryValueKind.DWord, so they are stored
                ' as DWORD values; each write is flushed straight away.
                key.SetValue("RepeatRate", "20", RegistryValueKind.DWord)
                key.Flush()
                key.SetValue("DispDly", "20", RegistryValueKind.DWord)
                key.Flush()
                key.SetValue("InitialDelay", "500", RegistryValueKind.DWord)
                key.Flush()
            Else
                key.SetValue("RepeatRate", "2", RegistryValueKind.DWord)
                key.Flush()
                key.SetValue("DispDly", "2", RegistryValueKind.DWord)
                key.Flush()
                key.SetValue("InitialDelay", "1000", RegistryValueKind.DWord)
                key.Flush()
            End If
            key.Close()
            Application.DoEvents()
            ' Called after the key is closed, so the flushed values are already in the registry
            ' when the system is notified.
            NotifyWinUserSystem(NWUS_KEYBD_REPEAT_CHANGED)
            Application.DoEvents()
        Catch ex As Exception
            gstrDbgLog = "EX! ce_Registry() Error " & Err.Number & vbCrLf & Err.Description
        Finally
            key.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Calls GetVersionEx and packs major, minor and build into a Version with the platform id in
    ''' the fourth (revision) slot; for example major 5, minor 0, build 1400 and platform 3 give
    ''' 5.0.1400.3. Returns Nothing when GetVersionEx fails. The values pass through Int16 locals,
    ''' so a build number above 32767 raises an overflow exception to the caller.
    ''' </summary>
    Public Function ce_GetOSVersion() As Version
        Dim mBoolRet As Boolean
        Dim mIntMajor As Int16
        Dim mIntMinor As Int16
        Dim mIntBuild As Int16
        Dim mIntPlatform As Int16

        Dim mVersion As Version = Nothing
        Dim mOSVI As OSVERSIONINFO = New OSVERSIONINFO
        ' GetVersionEx checks this size field, so it is filled before the call.
        mOSVI.dwOSVersionInfoSize = Marshal.SizeOf(mOSVI)

        mBoolRet = GetVersionEx(mOSVI)
        If mBoolRet = True Then
            mIntMinor = mOSVI.dwMinorVersion
            mIntMajor = mOSVI.dwMajorVersion
            mIntPlatform = mOSVI.dwPlatformId
            mIntBuild = mOSVI.dwBuildNumber
            mVersion = New Version(mIntMajor, mIntMinor, mIntBuild, mIntPlatform)
        End If

        Return mVersion
    End Function

    ''' <summary>
    ''' Reads the fixed version block of a file. The size call sizes an unmanaged buffer,
    ''' GetFileVersionInfo fills it, and VerQueryValue returns a pointer into it from which four
    ''' 16-bit words are read. The buffer is freed before returning, and the result is Nothing if
    ''' GetFileVersionInfo fails.
    ''' </summary>
    Public Function ce_GetFileVersion(ByVal strFilename As String) As Version
        Dim mBoolRet As Boolean
        Dim mIntwhandle As Int32
        Dim mIntwLen As Int32
        Dim mHBuffer As IntPtr
        Dim mUintsize As UInt32
        Dim mIntwBuild As Int16
        Dim mIntwRev As Int16
        Dim mIntwMaj As Int16
        Dim mIntwMin As Int16
        Dim mVersion As Version = Nothing
        Dim mStrFi As String

        mStrFi = strFilename
        mIntwLen = GetFileVersionInfoSize(mStrFi, mIntwhandle)
        mHBuffer = Marshal.AllocHGlobal(mIntwLen)
        mBoolRet = GetFileVersionInfo(mStrFi, mIntwhandle, mIntwLen, mHBuffer)
        If (mBoolRet = True) Then
            mUintsize = 0
            Dim mFixinfoBuff As IntPtr = IntPtr.Zero
            mBoolRet = VerQueryValue(mHBuffer, "\\", mFixinfoBuff, mUintsize)
            If (mBoolRet = True) Then
                ' Words at offsets 8 and 10 are read as minor then major, and 12 and 14 as
                ' revision then build; the Version constructor then takes them as major, minor,
                ' build, revision. If VerQueryValue fails all four stay 0 and the result is
                ' 0.0.0.0.
                mIntwMin = Marshal.ReadInt16(mFixinfoBuff, 8)
                mIntwMaj = Marshal.ReadInt16(mFixinfoBuff, 10)
                mIntwRev = Marshal.ReadInt16(mFixinfoBuff, 12)
                mIntwBuild = Marshal.ReadInt16(mFixinfoBuff, 14)
            End If
            mVersion = New Version(mIntwMaj, mIntwMin, mIntwBuild, mIntwRev)
        End If
        ' mFixinfoBuff points inside mHBuffer, so all reads through it happen before this free.
        Marshal.FreeHGlobal(mHBuffer)
        Return mVersion
    End Function

    ''' <summary>
    ''' Finds the window titled frmMain, brings it to the foreground and sends strdati to it with
    ''' WM_COPYDATA; if the window is missing it shows a message box and returns. The string is
    ''' copied as UTF-16 into a buffer one character longer than the text: for abc, cbData = (3 + 1)
    ''' * 2 = 8, six bytes of characters and a two-byte zero terminator. SendMessage waits for the
    ''' receiver, so the buffer can be freed as soon as it returns.
    ''' </summary>
    Public Sub ce_SendCopyData(ByVal strdati As String)
        Dim hwndw As IntPtr
        Dim cpd As COPYDATASTRUCT
        hwndw = FindWindow(Nothing, NF_GRDN)
        If (hwndw.ToInt32 = 0) Then
            MessageBox.Show("frmMain" + vbCrLf + "non disponibile")
            Exit Sub
        End If
        SetForegroundWindow(hwndw)

        cpd = New COPYDATASTRUCT()
        cpd.dwData = 1
        cpd.cbData = (strdati.Length + 1) * 2
        ' Flag &H40 asks LocalAlloc for zero-initialized memory; Marshal.Copy writes only
        ' strdati.Length characters, so the last two bytes stay zero and terminate the string.
        cpd.lpData = LocalAlloc(&H40, cpd.cbData)
        Marshal.Copy(strdati.ToCharArray(), 0, cpd.lpData, strdati.Length)
        SendMessage(hwndw, WM_COPYDATA, IntPtr.Zero, cpd)
        LocalFree(cpd.lpData)
    End Sub


    ''' <summary>
    ''' Same WM_COPYDATA transfer as ce_SendCopyData, aimed at the window titled SubClass Server
    ''' 1234YF; when no such window exists it returns silently and does not change the foreground
    ''' window.
    ''' </summary>
    Public Sub ce_SendEventData(ByVal strdati As String)
        Dim hwndw As IntPtr
        Dim cpd As COPYDATASTRUCT
        hwndw = FindWindow(Nothing, "SubClass Server 1234YF")

        Dim i As IntPtr = 0

        If (hwndw <> i) Then
            cpd = New COPYDATASTRUCT()
            cpd.dwData = 1
            cpd.cbData = (strdati.Length + 1) * 2
            cpd.lpData = LocalAlloc(&H40, cpd.cbData)
            Marshal.Copy(strdati.ToCharArray(), 0, cpd.lpData, strdati.Length)
            SendMessage(hwndw, WM_COPYDATA, IntPtr.Zero, cpd)
            LocalFree(cpd.lpData)
        End If

    End Sub
    Public Sub ce_AppAttributi(ByVal assy As System.Reflection.Assembly, ByVal frm As Form)
        Try
            App.OsVersionMax = Environment.OSVersion.Version.Major
            App.OsVersionMin = Environment.OSVersion.Version.Minor
            App.OsVersionRev = Environment.OSVersion.Version.Revision
            App.OsVersionBld = Environment.OSVersion.Version.Build
            ' Pieces are joined in major.minor.build.revision order; for example 5.0 build 1400
            ' revision 0 gives 5.0.1400.0.
            App.strOsVersion = App.OsVersionMax & "." & App.OsVersionMin & "." & App.OsVersionBld & "." & App.OsVersionRev

            App.FwVersionMax = Environment.Version.Major
            App.FwVersionMin = Environment.Version.Minor
            App.FwVersionRev = Environment.Version.Revision
            App.FwVersionBld = Environment.Version.Build
            App.strFwVersion = App.FwVersionMax & "." & App.FwVersionMin & "." & App.FwVersionBld & "." & App.FwVersionRev

            ' Stays <unkwn> when the platform or version pair matches no case, for example
            ' platform 2 with major 6 and minor 1.
            App.strPlatform = "<unkwn>"
            App.Platform = Environment.OSVersion.Platform
            Select Case App.Platform
                Case 0
                    ' Win32s
                    App.strPlatform = "Win 3.1"
                Case 1
                    ' Win32 su Windows 95/98/ME
                    Select Case Environment.OSVersion.Version.Minor
                        Case 0
                            App.strPlatform = "Win 95"
                        Case 10
                            App.strPlatform = "Win 98"
                        Case 90
                            App.strPlatform = "Win ME"
                    End Select

                Case 2
                    ' Win32 su Windows NT/2000/XP
                    Select Case Environment.OSVersion.Version.Major
                        Case 3
                            App.strPlatform = "NT 3.51"
                        Case 4
                            App.strPlatform = "NT 4.0"
                        Case 5
                            Select Case Environment.OSVersion.Version.Minor
                                Case 0
                                    App.strPlatform = "Win 2000"
                                Case 1
                                    App.strPlatform = "Win XP"
                                Case 2
                                    App.strPlatform = "Win 2003"
                            End Select
                        Case 6
                            Select Case Environment.OSVersion.Version.Minor
                                Case 0
                                    App.strPlatform = "Win Vista"
                            End Select
                    End Select
                Case 3
                    ' Win32 su Windows CE
                    App.strPlatform = "Win CE"
            End Select

            ' resx is fixed at 96, so the first case applies: App.intResX = 320 and App.intResY =
            ' 240.
            Dim resx As Int32 = 96
            Select Case resx
                Case 96
                    App.intResX = &H140
                    App.intResY = &HF0
                Case 192
                    App.intResX = 640
                    App.intResY = &H1E0
            End Select

            App.strName = System.Reflection.Assembly.GetExecutingAssembly.GetName.Name.ToString

            App.intVersionMax = System.Reflection.Assembly.GetExecutingAssembly.GetName.Version.Major
            App.intVersionMin = System.Reflection.Assembly.GetExecutingAssembly.GetName.Version.Minor
            App.intVersionBld = System.Reflection.Assembly.GetExecutingAssembly.GetName.Version.Build
            App.intVersionRev = System.Reflection.Assembly.GetExecutingAssembly.GetName.Version.Revision
            App.strVersion = App.intVersionMax & "." & App.intVersionMin & "." & App.intVersionBld & "." & App.intVersionRev

            Dim nomeass As String
            ' CodeBase is the path the executing assembly was loaded from; its directory, passed
            ' through ce_UnitPath and given a trailing backslash, becomes App.strPath, which
            ' ce_AssemblyLastWriteTime uses.
            nomeass = System.Reflection.Assembly.GetExecutingAssembly.GetName.CodeBase.ToString
            App.strPath = ce_UnitPath(System.IO.Path.GetDirectoryName(nomeass)) & "\"

            ' Attributes come from the assy parameter, while name, version and path above come
            ' from the executing assembly, so the two can differ when assy is another assembly.
            For Each attr As System.Attribute In Attribute.GetCustomAttributes(assy)
                If TypeOf attr Is System.Reflection.AssemblyTitleAttribute Then
                    Dim aTitle As System.Reflection.AssemblyTitleAttribute = CType(attr, System.Reflection.AssemblyTitleAttribute)
                    App.strTitle = aTitle.Title.ToString
                ElseIf TypeOf attr Is Runtime.InteropServices.GuidAttribute Then
                    Dim aGuid As Runtime.InteropServices.GuidAttribute = CType(attr, Runtime.InteropServices.GuidAttribute)
                    App.strGuid = aGuid.Value.ToString
                ElseIf TypeOf attr Is System.Reflection.AssemblyDescriptionAttribute Then
                    Dim aDescription As System.Reflection.AssemblyDescriptionAttribute = CType(attr, System.Reflection.AssemblyDescriptionAttribute)
                    App.strDesc = aDescription.Description.ToString
                ElseIf TypeOf attr Is System.Reflection.AssemblyProductAttribute Then
                    Dim aProduct As System.Reflection.AssemblyProductAttribute = CType(attr, System.Reflection.AssemblyProductAttribute)
                    App.strProduct = aProduct.Product.ToString
                ElseIf TypeOf attr Is System.Reflection.AssemblyCopyrightAttribute Then
                    Dim aCopyright As System.Reflection.AssemblyCopyrightAttribute = CType(attr, System.Reflection.AssemblyCopyrightAttribute)
                    App.strCopyright = aCopyright.Copyright.ToString
                ElseIf TypeOf attr Is System.Reflection.AssemblyTrademarkAttribute Then
                    Dim aTrademark As System.Reflection.AssemblyTrademarkAttribute = CType(attr, System.Reflection.AssemblyTrademarkAttribute)
                    App.strTrademark = aTrademark.Trademark.ToString
                ElseIf TypeOf attr Is System.Reflection.AssemblyCompanyAttribute Then
                    Dim aCompany As System.Reflection.AssemblyCompanyAttribute = CType(attr, System.Reflection.AssemblyCompanyAttribute)
                    App.strCompany = aCompany.Company.ToString
                End If
            Next
        Catch ex As Exception
            MessageBox.Show("Errore in ce_Attributi")
        End Try
    End Sub

    ''' <summary>
    ''' Captures the state ce_FullScreen needs: the current work area into rtDesktop, a
    ''' 0,0,resx,resy rectangle into rtNewDesktop, and the handles and rectangles of the windows of
    ''' class SipWndClass, MS_SIPBUTTON and HHTaskBar. Returns 0 (False converted to Int32) on
    ''' success and 1 if an exception is thrown.
    ''' </summary>
    Public Function ce_FullScreenInit(ByVal resx As Int32, ByVal resy As Int32) As Int32
        ce_FullScreenInit = False
        Try
            ' get screen settings
            '--------------------
            If SystemParametersInfo(SPI_GETWORKAREA, 0, rtDesktop, vbNullString) = True Then

                SetRect(rtNewDesktop, 0, 0, resx, resy)
            End If

            ' get windows buttons/controls 
            '--------------------------
            hWndInputPanel = FindWindowW("SipWndClass", Nothing)
            ' A missing window leaves its handle at zero and its rectangle untouched.
            If hWndInputPanel.ToInt64() <> 0 Then
                GetWindowRect(hWndInputPanel, rtInputPanel)
            End If

            hWndSipButton = FindWindowW("MS_SIPBUTTON", Nothing)
            If hWndSipButton.ToInt64() <> 0 Then
                GetWindowRect(hWndSipButton, rtSipButton)
            End If

            hWndTaskBar = FindWindowW("HHTaskBar", Nothing)
            If hWndTaskBar.ToInt64() <> 0 Then
                GetWindowRect(hWndTaskBar, rtTaskBar)
            End If

        Catch ex As Exception
            ce_FullScreenInit = 1
        End Try

    End Function

    ''' <summary>
    ''' With mode True, sets the work area to rtNewDesktop and moves the windows captured by
    ''' ce_FullScreenInit out of the way; with False, restores rtDesktop and puts them back. Windows
    ''' with a zero handle are skipped, and moves are made without repaint (last argument 0).
    ''' Returns 0, or 1 if an exception is thrown.
    ''' </summary>
    Public Function ce_FullScreen(ByVal mode As Boolean) As Int32
        ce_FullScreen = False
        Try
            If mode = True Then

                ' esclude la barra dei menu
                '-------------------------
                SystemParametersInfo(SPI_SETWORKAREA, 0, rtNewDesktop, 1)

                ' nasconde tutte le finestre
                '--------------------------

                'taskbar   
                If hWndTaskBar.ToInt64() <> 0 Then
                    ' The taskbar keeps its size but is placed at x = 5000, beyond the new area
                    ' for any resx below that, with its top at the bottom edge of the new area.
                    MoveWindow(hWndTaskBar, 5000, rtNewDesktop.bottom, rtTaskBar.right - rtTaskBar.left, rtTaskBar.bottom - rtTaskBar.top, 0)
                End If

                'keyboard   
                If hWndInputPanel.ToInt64() <> 0 Then
                    ' The input panel is pinned to the bottom of the new area at x = 0: with resy
                    ' 320 and a panel 80 high it is placed at y = 320 - 80 = 240.
                    MoveWindow(hWndInputPanel, 0, rtNewDesktop.bottom - (rtInputPanel.bottom - rtInputPanel.top), rtInputPanel.right - rtInputPanel.left, rtInputPanel.bottom - rtInputPanel.top, 0)
                End If

                'penbutton   
                If hWndSipButton.ToInt64() <> 0 Then
                    ' The SIP button is placed at y = rtNewDesktop.bottom, its top on the bottom
                    ' edge of the new area.
                    MoveWindow(hWndSipButton, 0, rtNewDesktop.bottom, rtSipButton.right - rtSipButton.left, rtSipButton.bottom - rtSipButton.top, 0)
                End If
            Else

                ' visualizza i menu
                '-------------------------

                SystemParametersInfo(SPI_SETWORKAREA, 0, rtDesktop, 1)

                ' visualizza tutte le finestre
                '----------------------------

                'taskbar   
                If hWndTaskBar.ToInt64() <> 0 Then
                    MoveWindow(hWndTaskBar, rtTaskBar.left, rtTaskBar.top, rtTaskBar.right - rtTaskBar.left, rtTaskBar.bottom - rtTaskBar.top, 0)
                End If

                'keyboard   
                If hWndInputPanel.ToInt64() <> 0 Then
                    ' Unlike the other two windows, the panel is not put back at its saved top but
                    ' stacked above the taskbar: with rtDesktop.bottom 294, a panel 80 high and a
                    ' taskbar 26 high, y = 294 - 80 - 26 = 188.
                    MoveWindow(hWndInputPanel, rtInputPanel.left, rtDesktop.bottom - (rtInputPanel.bottom - rtInputPanel.top) - (rtTaskBar.bottom - rtTaskBar.top), rtInputPanel.right - rtInputPanel.left, rtInputPanel.bottom - rtInputPanel.top, 0)
                End If

                'penbutton   
                If hWndSipButton.ToInt64() <> 0 Then
                    MoveWindow(hWndSipButton, rtSipButton.left, rtSipButton.top, rtSipButton.right - rtSipButton.left, rtSipButton.bottom - rtSipButton.top, 0)
                End If

            End If

        Catch ex As Exception
            ce_FullScreen = 1
        End Try

    End Function

    ''' <summary>
    ''' Synthesizes a press and release of key. With blnShift, the left Shift key (&amp;HA0) is
    ''' pressed first and released last, so the key is seen as shifted. Keys values above 255 are
    ''' narrowed to the Byte parameter, which raises an overflow exception for keys carrying
    ''' modifier bits.
    ''' </summary>
    Public Sub ce_SendKey(ByVal key As Windows.Forms.Keys, _
                             Optional ByVal blnShift As Boolean = False)
        If blnShift Then
            keybd_event(&HA0, KEYEVENTF_KEYDOWN, 0, 0)
            keybd_event(key, KEYEVENTF_KEYDOWN, 0, 0)
            keybd_event(key, 0, KEYEVENTF_KEYUP, 0)
            keybd_event(&HA0, 0, KEYEVENTF_KEYUP, 0)
        Else
            keybd_event(key, KEYEVENTF_KEYDOWN, 0, 0)
            keybd_event(key, 0, KEYEVENTF_KEYUP, 0)
        End If
    End Sub
    ''' <summary>
    ''' Loads an embedded resource named App.strName &amp; "." &amp; strnf; for example App.strName
    ''' MyApp and strnf logo.bmp give MyApp.logo.bmp. Returns Nothing if the resource is missing or
    ''' cannot be decoded.
    ''' </summary>
    Public Function ce_GetBitmap(ByVal strnf As String) As System.Drawing.Bitmap
        Try
            ce_GetBitmap = New System.Drawing.Bitmap(System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream(App.strName & "." & strnf))
        Catch ex As Exception
            ce_GetBitmap = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns the message id as a non-negative Int64 widened from UInt32; the same string gives
    ''' the same id in every process, and 0 is returned if the call throws.
    ''' </summary>
    Public Function ce_RegisterWindowMessage(ByVal strIdMsg As String) As Int64
        Dim lngId As Int64 = 0
        Dim msgEnabled As UInt32
        Try
            msgEnabled = modCe.RegisterWindowMessage(strIdMsg)
        Catch ex As Exception

        End Try
        lngId = msgEnabled
        Return lngId
    End Function
    ''' <summary>
    ''' Uses App.strPath and App.strName from ce_AppAttributi, so the result is for the .exe of that
    ''' name in that folder; Date.MaxValue signals an exception.
    ''' </summary>
    Public Function ce_AssemblyLastWriteTime() As Date
        Try
            ce_AssemblyLastWriteTime = System.IO.File.GetLastWriteTime(App.strPath & App.strName & ".exe")
        Catch ex As Exception
            ce_AssemblyLastWriteTime = Date.MaxValue
        End Try

    End Function


    ''' <summary>
    ''' Returns Nothing when the file cannot be opened or decoded.
    ''' </summary>
    Public Function ce_GetBitmapFromFile(ByVal strNf As String) As System.Drawing.Bitmap
        Dim bmp As System.Drawing.Bitmap = Nothing
        Try
            bmp = New System.Drawing.Bitmap(strNf)
        Catch ex As Exception

        End Try
        Return bmp
    End Function
    ''' <summary>
    ''' Sets the system date and time from the six arguments and returns 1, or 0 when they do not
    ''' form a valid date. With yy negative (the default), all six are first overwritten by
    ''' io_IoUtility calls and logged as RTC. Only yy is tested, so passing a year but leaving any
    ''' other part at -1 makes the Date constructor throw.
    ''' </summary>
    Public Function ce_SetTimedate(Optional ByVal yy As Integer = -1, Optional ByVal mo As Integer = -1, Optional ByVal dd As Integer = -1, Optional ByVal hh As Integer = -1, Optional ByVal mm As Integer = -1, Optional ByVal ss As Integer = -1) As Integer
        Dim intRet As Integer = 1
        Dim myDateTime As Date
        Dim ex As Exception

        If (yy < 0) Then
            io_IoUtility(6, 1, yy, mo, dd)
            io_IoUtility(7, 1, hh, mm, ss)

            gstrDbgLog = "RTC: " & CStr(yy).PadLeft(4, "0") & "/" & CStr(mo).PadLeft(2, "0") & "/" & CStr(dd).PadLeft(2, "0") & " " & CStr(hh).PadLeft(2, "0") & "." & CStr(mm).PadLeft(2, "0") & "." & CStr(ss).PadLeft(2, "0")
        End If

        Try
            ' When yy was passed in, no RTC line is written and this line is appended to whatever
            ' gstrDbgLog already holds.
            gstrDbgLog = gstrDbgLog & vbCrLf & "SET1: " & CStr(yy).PadLeft(4, "0") & "/" & CStr(mo).PadLeft(2, "0") & "/" & CStr(dd).PadLeft(2, "0") & " " & CStr(hh).PadLeft(2, "0") & "." & CStr(mm).PadLeft(2, "0") & "." & CStr(ss).PadLeft(2, "0")
            ' Today and TimeOfDay are the Visual Basic properties that set the system date and
            ' time of day; the date is set first.
            myDateTime = New Date(yy, mo, dd, hh, mm, ss)
            Today = myDateTime.Date
            TimeOfDay = myDateTime
        Catch ex
            ' On an invalid date the attempt is logged as SET2, 0 is returned, and the clock is
            ' set to a fixed date and time instead.
            intRet = 0
            gstrDbgLog = gstrDbgLog & vbCrLf & "SET2: " & CStr(yy).PadLeft(4, "0") & "/" & CStr(mo).PadLeft(2, "0") & "/" & CStr(dd).PadLeft(2, "0") & " " & CStr(hh).PadLeft(2, "0") & "." & CStr(mm).PadLeft(2, "0") & "." & CStr(ss).PadLeft(2, "0")
            yy = 2010
            mo = 4
            dd = 4
            hh = 12
            mm = 0
            ss = 0
            myDateTime = New Date(yy, mo, dd, hh, mm, ss)
            TimeOfDay = myDateTime
            Today = myDateTime.Date
        End Try

        Return intRet
    End Function

    Public Function ce_SetTimedateSpan(ByVal hhspan As Integer, ByVal mmspan As Integer) As Integer
        Dim intRet As Integer = 1

        Dim dd As Integer
        Dim mo As Integer
        Dim yy As Integer
        Dim ho As Integer
        Dim mi As Integer
        Dim se As Integer

        Dim myDateTimeOld As Date
        Dim myDateTimeNew As Date

        ' yy through se start at 0 and are filled by these io_IoUtility calls; the log line starts
        ' afresh from them.
        io_IoUtility(6, 1, yy, mo, dd)
        io_IoUtility(7, 1, ho, mi, se)

        gstrDbgLog = "RTC: " & CStr(yy).PadLeft(4, "0") & "/" & CStr(mo).PadLeft(2, "0") & "/" & CStr(dd).PadLeft(2, "0") & " " & CStr(ho).PadLeft(2, "0") & "." & CStr(mi).PadLeft(2, "0") & "." & CStr(se).PadLeft(2, "0")
        ' The system clock is set to the value read plus the hour and minute spans. If that value
        ' is not a valid date, the catch rebuilds the clock from Now. The function always returns 1.
        Try
            myDateTimeOld = Now
            myDateTimeNew = New Date(yy, mo, dd, ho, mi, se)
            ' If the current time is outside daylight saving but the read time is inside it, one
            ' hour less is added: a span of 2 hours and 30 minutes becomes 1 hour and 30 minutes.
            If (myDateTimeOld.IsDaylightSavingTime) = False And (myDateTimeNew.IsDaylightSavingTime = True) Then
                hhspan = hhspan - 1
            End If
            myDateTimeNew = myDateTimeNew.AddHours(hhspan).AddMinutes(mmspan)
            myDateTimeOld = myDateTimeNew
            gstrDbgLog = gstrDbgLog & vbCrLf & "TRY?: " & CStr(myDateTimeOld.Year).PadLeft(4, "0") & "/" & CStr(myDateTimeOld.Month).PadLeft(2, "0") & "/" & CStr(myDateTimeOld.Day).PadLeft(2, "0") & " " & CStr(myDateTimeOld.Hour).PadLeft(2, "0") & "." & CStr(myDateTimeOld.Minute).PadLeft(2, "0") & "." & CStr(myDateTimeOld.Second).PadLeft(2, "0")
            Today = myDateTimeOld.Date
            TimeOfDay = myDateTimeOld
        Catch ex As Exception
            ' Each field round-trips through CStr, PadLeft and CInt, which leaves the number
            ' unchanged, so the clock is set to the current time truncated to whole seconds.
            dd = CInt(CStr(Now.Day).PadLeft(2, "0"))
            mo = CInt(CStr(Now.Month).PadLeft(2, "0"))
            yy = CInt(CStr(Now.Year).PadLeft(4, "0"))
            ho = CInt(CStr(Now.Hour).PadLeft(2, "0"))
            mi = CInt(CStr(Now.Minute).PadLeft(2, "0"))
            se = CInt(CStr(Now.Second).PadLeft(2, "0"))

            myDateTimeNew = New Date(yy, mo, dd, ho, mi, se)
            myDateTimeOld = myDateTimeNew
            Today = myDateTimeOld.Date
            TimeOfDay = myDateTimeOld

        End Try

        Return intRet

    End Function
    Public Sub ce_KeyboardSpeedAndDelay(ByVal speed As Integer, ByVal delay As Integer)
    End Sub

End Module

Option Explicit On
Option Strict Off

Imports System
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.IO
Imports System.Security.Cryptography
Imports system.Math
Imports Microsoft
Imports Microsoft.Win32
Imports Microsoft.VisualBasic.Interaction


Module modApp

    Public Enum RETVAL
        Ok = 0
        [Errore]
        Operazione_terminata
        Operazione_non_possibile
        Dir_inesistente
        Non_esiste_Dir_Recovery
        Dir_non_adatta
    End Enum

    Public Const APP_NAME As String = "Server 1234YF"
    Public Const APP_VERSION As String = "v. 1.2 (Application)"

    Public Const PATH_INSTALL As String = "SDMemory\i\"
    Public Const PATH_UPGRADE As String = "SDMemory\u\"
    Public Const PATH_RECOVERY As String = "SDMemory\r\"

    Public Const PATH_APPLICATION As String = "NANDFlash\ac\"
    Public Const PATH_FLASH As String = "NANDFlash\"
    Public Const PATH_TEMP As String = "NANDFlash\ac\Temp\"

    Public Const NF_XML As String = "ResultDataFile.xml"
    Public Const NF_IXTEVIO_XML As String = "ResultIXTEVIO.xml"
    Public Const NF_REPORTS As String = "R1234YFreports.csv"
    Public Const NF_OSTIMESTAMP As String = "\Windows\osversion"
    Public Const NF_FILE_PACKAGE_VERS As String = "FullPackageVers.txt"
    Public Const NF_INI_VALUES_APPLICATION As String = "R1234YF_values.ini"
    Public Const NF_INI_VALUES_GZ As String = "R1234YF_gz.ini"
    Public Const NF_INI_VALUES_APP As String = "R1234YFapp.ini"
    Public Const NF_INI_VALUES_APPLICATION_FS As String = "R1234YF_values.fs"
    Public Const NF_INI_VALUES_GZ_FS As String = "R1234YF_gz.fs"
    Public Const NF_OS_SPLASH_UPDATE As String = "splash.bmp"
    Public Const PATH_WINDOWS As String = "\Windows\"
    Public Const NF_APPLICATION As String = "R1234YFapp.exe"


    Public di As System.IO.DirectoryInfo
    Public aryFi As System.IO.FileInfo()


    Declare Function EnableWindow Lib "coredll.dll" Alias "EnableWindow" (ByVal hwnd As IntPtr, ByVal bEnable As Boolean) As Boolean
    Declare Function ShowWindow Lib "coredll.dll" Alias "ShowWindow" ( _
        ByVal hwnd As IntPtr, ByVal bEnable As Integer) As Boolean


    Public gblnIde As Boolean


    Public Declare Function CreateFile Lib "coredll" (ByVal lpFileName As String, ByVal dwDesiredAccess As Integer, _
        ByVal dwShareMode As Integer, _
        ByVal lpSecurityAttributes As Integer, _
        ByVal dwCreationDisposition As Integer, _
        ByVal dwFLagsAndAttributes As Integer, _
        ByVal hTemplateFile As Integer) As Integer

    <DllImport("coredll.dll", EntryPoint:="DeviceIoControl")> _
    Private Function DeviceIoControl(ByVal hDevice As Integer, ByVal dwIoControlCode As Integer, _
       ByVal lpInBuffer As String, ByVal nInBufferSize As Integer, _
        ByVal lpOutBuffer() As Byte, ByVal nOutBufferSize As Integer, _
          ByRef lpBytesReturned As Integer, ByVal lpOverlapped As Integer) As Integer
    End Function

    Public Structure COPYDATASTRUCT
        Public dwData As Integer
        Public cbData As Integer
        Public lpData As IntPtr
    End Structure

    Private Const GENERIC_READ As Integer = &H80000000
    Private Const OPEN_EXISTING As Integer = 3
    Private Const IOCTL_NDIS_REBIND_ADAPTER As UInt32 = &H17002E

    <DllImport("coredll.dll", EntryPoint:="SendMessage")> _
    Public Function SendMessage(ByVal hWnd As IntPtr, _
        ByVal Msg As Integer, _
        ByVal wParam As IntPtr, _
        ByRef lParam As IntPtr) As Boolean
    End Function


    <DllImport("coredll", EntryPoint:="RegisterWindowMessage", SetLastError:=True)> _
    Public Function RegisterWindowMessage(ByVal lpMessage As String) As Integer
    End Function

    'Identificatori dei messaggi
    Public guiIdMsg_Ac_Eu_Value As UInt32
    Public guiIdMsg_Ac_Eu_Keyb As UInt32
    Public guiIdMsg_Ac_Eu_Logic As UInt32
    Public Const MSG_AC_EU_VALUE As String = "MSG_AC_EU_VALUE"
    Public Const MSG_AC_EU_KEYB As String = "MSG_AC_EU_KEYB"
    Public Const MSG_AC_EU_LOGIC As String = "MSG_AC_EU_LOGIC"

    Public Const HWND_BROADCAST As Long = &HFFFF
    Public Const WM_FONTCHANGE As Long = &H1D

    Public Const MSG_ASANET_STATUS_PROGRAM As Integer = 91
    Public Const MSG_ASANET_SELECT_ITEM_OK As Integer = 92
    Public Const MSG_ASANET_SERVICES As Integer = 93
    Public Const MSG_IXTEVIO_AUTOMATIC As Integer = 95
    Public Const MSG_IXTEVIO_RECOVERY As Integer = 96
    Public Const MSG_IXTEVIO_CHARGE As Integer = 97
    Public Const MSG_IXTEVIO_FLUSH As Integer = 98
    Public Const MSG_IXTEVIO_VACUUM As Integer = 99


    Public Const SW_MINIMIZED As Int32 = 6

    Public Const WM_SETTINGCHANGE As Long = &H1A

    Private Const WM_CLOSE As Integer = &H10
    Private Const INFINITE As Integer = -1
    Private Const SYNCHRONIZE As Integer = &H100000

    Public Declare Function FindWindow Lib "Coredll" Alias "FindWindow" ( _
                            ByVal className As IntPtr, _
                            ByVal windowName As String _
                        ) As IntPtr

    Private Declare Function WaitForSingleObject Lib "Coredll" ( _
                            ByVal hHandle As IntPtr, _
                            ByVal dwMilliseconds As IntPtr _
                        ) As IntPtr

    Public Declare Function CloseHandle Lib "Coredll" ( _
                            ByVal hObject As IntPtr _
                        ) As IntPtr

    Private Declare Function PostMessage Lib "Coredll" ( _
                            ByVal hwnd As IntPtr, _
                            ByVal wMsg As IntPtr, _
                            ByVal wParam As IntPtr, _
                            ByVal lParam As IntPtr _
                        ) As IntPtr

    Private Declare Function IsWindow Lib "Coredll" ( _
                            ByVal hwnd As IntPtr _
                        ) As IntPtr

    Private Declare Function OpenProcess Lib "Coredll" ( _
                            ByVal dwDesiredAccess As IntPtr, _
                            ByVal bInheritHandle As IntPtr, _
                            ByVal dwProcessId As IntPtr _
                        ) As IntPtr

    Private Declare Function GetWindowThreadProcessId Lib "Coredll" ( _
                            ByVal hwnd As IntPtr, _
                            ByVal lpdwProcessId As IntPtr _
                        ) As IntPtr

    Private Declare Function TerminateProcess Lib "Coredll" ( _
                            ByVal Process As IntPtr, _
                            ByVal ExitCode As IntPtr _
                        ) As IntPtr

    <DllImport("coredll.dll", EntryPoint:="BitBlt")> _
    Public Function BitBlt(ByVal hdcDest As IntPtr, ByVal nXDest As Integer, _
            ByVal nYDest As Integer, ByVal nWidth As Integer, _
            ByVal nHeight As Integer, ByVal hdcSrc As IntPtr, _
            ByVal nXSrc As Integer, ByVal nYSrc As Integer, _
            ByVal dwRop As Integer) As Boolean
    End Function


    Public Const SRCCOPY As UInt32 = &HCC0020

    <DllImport("coredll.dll", EntryPoint:="GetDC")> _
    Public Function GetDC(ByVal hWnd As IntPtr) As IntPtr
    End Function

    <DllImport("coredll.dll", EntryPoint:="ReleaseDC")> _
    Public Function ReleaseDC(ByVal hWnd As IntPtr, ByVal hDC As IntPtr) As Integer
    End Function

    Public Declare Sub keybd_event Lib "coredll.dll" ( _
ByVal bVk As Byte, _
ByVal bScan As Byte, _
ByVal dwFlags As Integer, _
ByVal dwExtraInfo As Integer)

    Declare Function GetAsyncKeyState Lib "coredll" (ByVal vkey As Integer) As Short
    Declare Function GetKeyState Lib "coredll" (ByVal vkey As Integer) As Short

    Public blnNewComunication As Boolean = False
    Public gstrOrderTest As String

    Public gstrRemoteAssistanceData As String = ""
    Public gstrRemoteDesktopData As String = ""

    Public gstrSN As String = ""
    Public gstrOS As String = ""
    Public gstrHW As String = ""
    Public gstrAPP As String = ""
    Public gstrAPPUDP As String = ""

    ''' <summary>
    ''' Tests whether the text looks numeric. Each comma is replaced by a dot, and because str is
    ''' ByRef the caller's own string is rewritten too. The text passes when every character is a
    ''' number or a punctuation mark. Example: "3,5" becomes "3.5" and passes, and "-5" passes
    ''' because '-' counts as punctuation. "+5" fails because '+' is a math symbol, not punctuation.
    ''' An empty string or a lone "." fails.
    ''' </summary>
    Public Function app_IsNumericString(ByRef str As String) As Boolean
        Dim b As Boolean
        Dim i As Integer


        b = True
        If str.Length = 0 Then Return (False)
        str = str.Replace(","c, "."c)
        If str = "." Then Return (False)
        For i = 0 To str.Length - 1
            If (Not Char.IsNumber(str, i) And Not Char.IsPunctuation(str, i)) Then
                b = False
                Exit For
            End If
        Next

        Return (b)
    End Function
    ''' <summary>
    ''' Sets the system clock from day, month, year, hour and minute strings; seconds are always 0.
    ''' Fields are checked in the order day, month, year, minute, hour, and each check runs only
    ''' while every earlier check has passed. A field that is not numeric leaves the flag as it was.
    ''' Its part then stays 0, the DateTime constructor throws and the result becomes False.
    ''' Example: "29","2","2023","10","30" passes every range check but fails in the constructor, so
    ''' the function returns False.
    ''' </summary>
    Public Function SetDateTime(ByVal strdd As String, ByVal strmo As String, ByVal stryy As String, ByVal strhh As String, ByVal strmm As String) As Boolean
        Dim blnRet As Boolean
        Dim oDateTime As System.DateTime
        Dim dd, mo, yy, hh, mm, ss As Integer
        Dim intTmp As Integer
        Dim datetmp1 As Object
        Dim strtmp As String


        ss = 0
        blnRet = False
        datetmp1 = strdd.TrimEnd(" "c)
        strtmp = CType(datetmp1, String)
        If (app_IsNumericString(strtmp)) Then
            intTmp = CType(strtmp, Integer)
            ' The day must be 1 to 31. Whether the day exists in the chosen month is tested only
            ' when the DateTime is built.
            blnRet = CType(IIf(intTmp > 0 And intTmp < 32, True, False), Boolean)
            If blnRet Then
                dd = intTmp
            End If
        End If

        If blnRet Then
            datetmp1 = strmo.TrimEnd(" "c)
            strtmp = CType(datetmp1, String)
            If (app_IsNumericString(strtmp)) Then
                intTmp = CType(strtmp, Integer)
                blnRet = CType(IIf(intTmp > 0 And intTmp < 13, True, False), Boolean)
                If blnRet Then
                    mo = intTmp
                End If
            End If
        End If

        If blnRet Then
            datetmp1 = stryy.TrimEnd(" "c)
            strtmp = CType(datetmp1, String)
            If (app_IsNumericString(strtmp)) Then
                intTmp = CType(strtmp, Integer)
                ' The year must be 2000 to 2049.
                blnRet = CType(IIf(intTmp > 1999 And intTmp < 2050, True, False), Boolean)
                If blnRet Then
                    yy = intTmp
                End If
            End If
        End If

        If blnRet Then
            datetmp1 = strmm.TrimEnd(" "c)
            strtmp = CType(datetmp1, String)
            If (app_IsNumericString(strtmp)) Then
                intTmp = CType(strtmp, Integer)
                blnRet = CType(IIf(intTmp >= 0 And intTmp < 60, True, False), Boolean)
                If blnRet Then
                    mm = intTmp
                End If
            End If
        End If

        If blnRet Then
            datetmp1 = strhh.TrimEnd(" "c)
            strtmp = CType(datetmp1, String)
            If (app_IsNumericString(strtmp)) Then
                intTmp = CType(strtmp, Integer)
                blnRet = CType(IIf(intTmp >= 0 And intTmp < 24, True, False), Boolean)
                If blnRet Then
                    hh = intTmp
                End If
            End If
        End If

        If blnRet Then
            Try
                oDateTime = New DateTime(yy, mo, dd, hh, mm, ss)
                ' Today is set before TimeOfDay, and both take their values from the same
                ' validated DateTime.
                Today = oDateTime.Date
                TimeOfDay = oDateTime
            Catch ex As Exception
                blnRet = False
            End Try
        End If


        Return (blnRet)

    End Function

    ''' <summary>
    ''' Writes the UTF-8 bytes of sign to nfdest, followed by every byte of nfsource. Any existing
    ''' nfdest is overwritten. The source is deleted only after both streams are closed, and only
    ''' when blnDeleteSource is set. Example: sign "AB" and a 10-byte source give a 12-byte
    ''' destination.
    ''' </summary>
    Public Function CreateFileSigned(ByVal nfsource As String, _
        ByVal nfdest As String, _
        ByVal sign As String, _
        Optional ByVal blnDeleteSource As Boolean = False) As Boolean

        Dim blnRet As Boolean
        Dim nSourceFile As System.IO.FileStream
        Dim nDestFile As System.IO.FileStream

        Dim data() As Byte
        nSourceFile = IO.File.Open(nfsource, IO.FileMode.Open, IO.FileAccess.Read)
        nDestFile = IO.File.Open(nfdest, FileMode.Create, FileAccess.Write)
        ' ReDim takes an upper bound, so the buffer holds Length + 1 bytes. Only Length bytes are
        ' read and written.
        ReDim data(CType(nSourceFile.Length(), Integer))
        Dim utf32 As New System.Text.UTF8Encoding(True)
        ' GetBytes returns the encoded sign alone; the byte-order mark from the True argument is
        ' not added by GetBytes.
        Dim byteArray As Byte() = utf32.GetBytes(sign)
        nDestFile.Write(byteArray, 0, byteArray.GetLength(0))
        nSourceFile.Read(data, 0, CType(nSourceFile.Length(), Integer))
        nDestFile.Write(data, 0, CType(nSourceFile.Length(), Integer))
        nSourceFile.Close()
        nDestFile.Close()
        If blnDeleteSource Then IO.File.Delete(nfsource)

        Return (blnRet)
    End Function

    ''' <summary>
    ''' Inverse of CreateFileSigned. Copies nfsource to nfdest minus its first sign.Length bytes,
    ''' and never checks that those bytes actually equal sign. Example: sign "AB" and a 12-byte
    ''' source give the last 10 bytes. The prefix is cut by character count, so this exactly undoes
    ''' CreateFileSigned when sign is ASCII, where each character is one UTF-8 byte.
    ''' </summary>
    Public Function CreateFileNotSigned(ByVal nfsource As String, _
        ByVal nfdest As String, _
        ByVal sign As String, _
        Optional ByVal blnDeleteSource As Boolean = False) As Boolean

        Dim blnRet As Boolean
        Dim nSourceFile As System.IO.FileStream
        Dim nDestFile As System.IO.FileStream

        Dim data() As Byte
        nSourceFile = IO.File.Open(nfsource, IO.FileMode.Open, IO.FileAccess.Read)
        nDestFile = IO.File.Open(nfdest, FileMode.Create, FileAccess.Write)
        ReDim data(CType(nSourceFile.Length(), Integer))
        nSourceFile.Read(data, 0, CType(nSourceFile.Length(), Integer))
        nDestFile.Write(data, sign.Length, CType((nSourceFile.Length() - sign.Length), Integer))
        nSourceFile.Close()
        nDestFile.Close()
        If blnDeleteSource Then IO.File.Delete(nfsource)

        Return (blnRet)
    End Function

    ''' <summary>
    ''' Deletes files only when the application folder exists; otherwise it returns
    ''' Operazione_non_possibile. Mode 0 first empties the application folder. Every mode then
    ''' deletes the files directly in the flash root. GetFiles does not recurse, so with a mode
    ''' other than 0 the files in the application subfolder and its Temp folder survive. Any
    ''' exception returns Errore, and files deleted before it stay deleted.
    ''' </summary>
    Public Function app_Reset(ByVal mode As Integer) As RETVAL
        Dim ris As RETVAL
        Dim blnRes As Boolean
        Dim nFile As FileInfo

        ris = RETVAL.Ok
        Try

            blnRes = Directory.Exists(PATH_APPLICATION)
            If blnRes Then

                If mode = 0 Then
                    di = New DirectoryInfo(PATH_APPLICATION)
                    ' The listing goes into the module-level di and aryFi, so anything else
                    ' reading them sees this call's result afterwards.
                    aryFi = di.GetFiles("*.*")
                    If aryFi.Length > 0 Then
                        For Each nFile In aryFi
                            ' Paths are built by joining the folder constant with the bare file
                            ' name, which relies on the constant ending in a backslash.
                            System.IO.File.Delete(PATH_APPLICATION & nFile.Name)
                        Next nFile
                    End If

                End If
                di = New DirectoryInfo(PATH_FLASH)
                aryFi = di.GetFiles("*.*")
                If aryFi.Length > 0 Then
                    For Each nFile In aryFi
                        System.IO.File.Delete(PATH_FLASH & nFile.Name)
                    Next nFile
                End If

            End If

            If Not (blnRes) Then ris = RETVAL.Operazione_non_possibile
        Catch ex As Exception
            ris = RETVAL.Errore
        End Try


        Return (ris)

    End Function

    ''' <summary>
    ''' Returns the whole file as one string, or "" when the file does not exist. With blnWithCrlf
    ''' each line, including the last, is followed by CRLF; without it the lines are joined
    ''' directly. Example: lines "a" and "b" give "a\r\nb\r\n" or "ab".
    ''' </summary>
    Public Function app_ReadTextFile(ByVal strF As String, Optional blnWithCrlf As Boolean = True) As String
        Dim strTmp As String
        Dim Reader As StreamReader

        strTmp = ""
        app_ReadTextFile = strTmp
        If Not (IO.File.Exists(strF)) Then Exit Function

        Reader = System.IO.File.OpenText(strF)

        Do While Reader.Peek() >= 0
            strTmp = strTmp & Reader.ReadLine() & IIf(blnWithCrlf, vbCrLf, "")
        Loop
        Reader.Close()
        app_ReadTextFile = strTmp

    End Function


    ''' <summary>
    ''' Asks the window with this title to close by posting WM_CLOSE. It then waits without a
    ''' timeout on the handle obtained with SYNCHRONIZE access and pumps pending messages. Finally
    ''' it looks the title up again and calls TerminateProcess only if a window with that name still
    ''' exists.
    ''' </summary>
    Public Sub KillProcessbyWindowName(ByVal WindowName As String)

        Dim Process As IntPtr
        Dim Handle As IntPtr
        Dim ErrorCode As IntPtr

        Dim hwnd As IntPtr = FindWindow(IntPtr.Zero, WindowName)

        ErrorCode = GetWindowThreadProcessId(hwnd, Nothing)
        Process = OpenProcess(SYNCHRONIZE, 0, Nothing)

        PostMessage(hwnd, WM_CLOSE, 0, 0)
        Handle = WaitForSingleObject(Process, INFINITE)
        Application.DoEvents()


        hwnd = FindWindow(IntPtr.Zero, WindowName)
        If IsWindow(hwnd) = 1 Then
            TerminateProcess(Process, 0)
        End If

    End Sub

    ''' <summary>
    ''' Builds a CSV result file in the application folder from a test file. It keeps the lines that
    ''' are longer than 13 characters and do not start with "Serial", which drops the header. Each
    ''' kept line with at least three comma fields produces one row: field 0, a 14-character field
    ''' decoded from a new zero-filled buffer, field 2, and the text of blnStatus, which stays
    ''' False. Example: "ABC1234567890X,x,R1" yields a row whose first column is ABC1234567890X and
    ''' whose third is R1.
    ''' </summary>
    Public Sub app_TestActivation(ByVal full_path_namefile_test As String _
, ByVal nf_test_result As String)

        Dim Readertst As StreamReader
        Dim Writertst As FileStream
        Dim strTmp As String = Nothing
        Dim aSerial As String() = Nothing

        If IO.File.Exists(full_path_namefile_test) Then

            Readertst = System.IO.File.OpenText(full_path_namefile_test)
            Dim i As Integer = 0
            Do
                strTmp = Readertst.ReadLine()
                If strTmp.Length > 13 And Not (strTmp.StartsWith("Serial")) Then
                    ReDim Preserve aSerial(i)
                    aSerial(i) = strTmp
                    i += 1
                End If
            Loop Until Readertst.EndOfStream
            Readertst.Close()
            Writertst = IO.File.OpenWrite(PATH_APPLICATION & nf_test_result)
            Dim buf1 As Byte() = System.Text.Encoding.ASCII.GetBytes("SerialNumber,PersonalCode,RAC,Status")
            Writertst.Write(buf1, 0, buf1.Length)
            Writertst.WriteByte(13)
            Writertst.WriteByte(10)
            Dim bufToByte() As Byte
            bufToByte = New [Byte](13) {}
            Dim blnStatus As Boolean = False
            Dim ar As String()
            ' When no line was kept, aSerial is still Nothing; an empty array lets the loop run
            ' zero times, so the file holds only the header.
            If aSerial Is Nothing Then aSerial = New String() {}
            For i = 0 To aSerial.Length - 1
                ar = aSerial(i).Split(","c)
                If ar.Length > 2 Then
                    Dim buf3 As Byte() = System.Text.Encoding.ASCII.GetBytes(ar(0))
                    Dim readcreatebyte2 As Byte() = New Byte(14) {}
                    Dim strreadcreatebyte2 As String = System.Text.Encoding.ASCII.GetString(readcreatebyte2, 0, 14)
                    Dim buf4 As Byte() = System.Text.Encoding.ASCII.GetBytes(ar(0) & "," & strreadcreatebyte2 & "," & ar(2) & "," & blnStatus.ToString)
                    Writertst.Write(buf4, 0, buf4.Length)
                    Writertst.WriteByte(13)
                    Writertst.WriteByte(10)
                    Application.DoEvents()
                End If
            Next

            Writertst.Close()

        End If


    End Sub

    ''' <summary>
    ''' Returns the value of key strK inside section [strS], comparing both without regard to case;
    ''' a missing file or key gives "". Any line containing both '[' and ']' ends the current
    ''' section, and a line equal to the wanted section header starts it. An empty strS matches keys
    ''' anywhere in the file. The first match wins.
    ''' </summary>
    Public Function app_ReadIni(ByVal strF As String, ByVal strS As String, ByVal strK As String) As String

        Dim strTmp As String = ""
        Dim Reader As StreamReader
        Dim i As Integer
        Dim strRead As String
        Dim strTmpRead As String
        Dim strRight As String
        Dim strSection1 As String
        Dim blnFound As Boolean
        Dim blnCheckSection1 As Boolean
        Dim lenkey As Integer

        app_ReadIni = strTmp
        If Not (IO.File.Exists(strF)) Then Exit Function

        blnFound = False
        blnCheckSection1 = False
        If strS = "" Then blnCheckSection1 = True
        strSection1 = "[" & strS.ToLower & "]"
        strK = strK.ToLower

        lenkey = Len(strK)
        Reader = System.IO.File.OpenText(strF)

        Do While Reader.Peek() >= 0
            strTmpRead = Reader.ReadLine()

            If Reader.Peek() = 0 Then Continue Do
            If (InStr(strTmpRead, "[")) > 0 And (InStr(strTmpRead, "]")) > 0 Then
                blnFound = False
            End If

            strRead = strTmpRead
            strTmpRead = strTmpRead.ToLower
            strTmpRead = strTmpRead.TrimEnd
            strTmpRead = strTmpRead.TrimStart

            If (strTmpRead = strSection1) Then
                blnFound = True
            End If

            If blnFound Or blnCheckSection1 Then
                Dim strKey As String = ""
                If strTmpRead.Length > 0 Then
                    ' The '=' search starts at index 1, so a key name has at least one character.
                    i = strTmpRead.IndexOf("="c, 1)
                    If i > -1 Then
                        strKey = strTmpRead.Substring(0, i)
                        strKey = strKey.Trim
                    End If

                End If
                If (strKey = strK) Then
                    strRead = strRead.TrimEnd
                    strRead = strRead.TrimStart
                    strRight = Microsoft.VisualBasic.Trim(Microsoft.VisualBasic.Right(strRead, Len(strRead) - lenkey - 1))
                    If (strRight.StartsWith("=")) Then
                        strRight = strRight.Remove(0, 1)
                    End If
                    strTmp = strRight.Trim
                    Exit Do
                End If
            End If
        Loop
        Reader.Close()

        app_ReadIni = strTmp

    End Function

    ''' <summary>
    ''' Applies the settings from the network configuration file to the TcpIp registry key of
    ''' adapter FEC1, then rebinds the adapter so they take effect. Nothing happens when the file or
    ''' the key is missing. AddressType must be exactly "DHCP", case included, to enable DHCP. Any
    ''' other value turns DHCP off, clears WINS and DNS, and writes the static gateway, subnet and
    ''' address, which may be "" when absent from the file.
    ''' </summary>
    Sub app_LoadNetworkSetting()

        Dim myFileNetworkSettings As String = "\Server\FEC1.cfg"
        Dim strAddressType As String
        Dim strIp As String
        Dim strSubNet As String
        Dim strGateway As String
        Dim reg As RegistryKey

        If IO.File.Exists(myFileNetworkSettings) Then

            strAddressType = app_ReadIni(myFileNetworkSettings, "TYPE", "AddressType")
            strIp = app_ReadIni(myFileNetworkSettings, "IPInformation", "Ip")
            strSubNet = app_ReadIni(myFileNetworkSettings, "IPInformation", "Subnet")
            strGateway = app_ReadIni(myFileNetworkSettings, "IPInformation", "Gateway")

            reg = Registry.LocalMachine.OpenSubKey("Comm\FEC1\Parms\TcpIp", True)

            If Not (IsNothing(reg)) Then

                If (strAddressType = "DHCP") Then
                    reg.SetValue("EnableDHCP", "1", RegistryValueKind.DWord)

                Else
                    reg.SetValue("EnableDHCP", "0", RegistryValueKind.DWord)
                    reg.SetValue("WINS", "")
                    reg.SetValue("DNS", "")
                    reg.SetValue("DefaultGateway", strGateway)
                    reg.SetValue("Subnetmask", strSubNet)
                    reg.SetValue("IpAddress", strIp)
                End If
                ' The key is flushed and closed before the rebind, so the driver reads the values
                ' just written.
                reg.Flush()
                reg.Close()
                app_Renew_Network()

            End If
        End If

    End Sub

    ''' <summary>
    ''' Port of a channel whose port the code does not fix: key strK of section [Ports] in
    ''' \Server\FEC1.cfg, else intDefault.
    ''' </summary>
    Public Function app_ReadPortSetting(ByVal strK As String, ByVal intDefault As Integer) As Integer
        Dim strV As String = app_ReadIni("\Server\FEC1.cfg", "Ports", strK)
        ' IsNumeric accepts text such as "8080". Empty or non-numeric text falls back to
        ' intDefault, and CInt rounds a decimal such as "80.6" to 81.
        If IsNumeric(strV) Then Return CInt(strV)
        Return intDefault
    End Function

    ''' <summary>
    ''' Opens the NDIS device "NDS0:" with read and write access (GENERIC_READ or GENERIC_WRITE) and
    ''' existing-only creation. It asks the device to rebind adapter FEC1 and ignores any exception
    ''' from the call. The handle is closed in every case.
    ''' </summary>
    Public Sub app_Renew_Network()

        Dim intBytesReturned As Integer = 0
        Dim hand As IntPtr
        Dim szAdapt As String = "FEC1"
        Dim outBuff() As Byte = Nothing

        Dim str As String = "NDS0:"
        hand = CreateFile(str, &H80000000 Or &H40000000, 0, 0, OPEN_EXISTING, 0, 0)
        Try
            ' The input size is the adapter name's bytes in UTF-16 with its NUL.
            DeviceIoControl(hand, IOCTL_NDIS_REBIND_ADAPTER, szAdapt, (szAdapt.Length + 1) * 2, outBuff, 0, intBytesReturned, IntPtr.Zero)
        Catch ex As Exception

        End Try

        CloseHandle(hand)

    End Sub

    ''' <summary>
    ''' Broadcasts the registered message held in guiIdMsg_Ac_Eu_Logic to all top-level windows,
    ''' with int_msg as wParam and zero as lParam; the result is discarded. That field starts at 0,
    ''' so it must be assigned a registered id before any event is sent.
    ''' </summary>
    Sub app_SendEventToApp(ByVal int_msg As Integer)

        Dim result As Boolean
        Dim buf As IntPtr
        Dim tmp As Integer
        Dim tmp1 As Integer


        buf = New IntPtr(HWND_BROADCAST)
        tmp = CType(guiIdMsg_Ac_Eu_Logic, Integer)
        tmp1 = CType(int_msg, Integer)
        result = SendMessage(buf, tmp, tmp1, IntPtr.Zero)

    End Sub

    ''' <summary>
    ''' Returns the system-wide message id registered for strIdMsg, widened to Long. The same string
    ''' yields the same id in every process. A failed or throwing registration leaves the result at
    ''' 0.
    ''' </summary>
    Function ce_RegisterWindowMessage(ByVal strIdMsg As String) As Long

        Dim ris As Long = vbEmpty
        Dim idMessage As UInt32

        Try
            idMessage = CType(RegisterWindowMessage(strIdMsg), UInt32)
        Catch ex As Exception

        End Try

        ris = idMessage
        Return (ris)

    End Function

    Public Sub app_WriteIni(ByVal strF As String, ByVal strS As String, ByVal strK As String, ByVal strV As String)

        If Not (IO.File.Exists(strF)) Then Exit Sub

        Dim blnFind As Boolean = False
        Dim Reader As StreamReader
        Dim i, lenkey As Integer
        Dim strSection1 As String
        Dim blnFound As Boolean
        Dim blnCheckSection1 As Boolean
        Dim strIni As String = ""
        Dim strKEY0 As String
        Dim strTmp As String
        Dim strRead As String
        Dim strCampi As String


        blnFound = False
        blnCheckSection1 = False
        If strS = "" Then blnCheckSection1 = True
        strSection1 = "[" & strS.ToLower & "]"
        strKEY0 = strK

        strK = strK.ToLower
        lenkey = Len(strK)
        Reader = System.IO.File.OpenText(strF)

        Do While Reader.Peek() >= 0

            strRead = Reader.ReadLine()
            If Reader.Peek() = 0 Then Continue Do

            If (InStr(strRead, "[")) > 0 And (InStr(strRead, "]")) > 0 Then
                blnFound = False
            End If
            strTmp = strRead
            strRead = strRead.ToLower
            strRead = strRead.TrimEnd
            strRead = strRead.TrimStart
            If (strRead = strSection1) Then
                blnFound = True
            End If

            If blnFound Or blnCheckSection1 Then

                Dim strKey As String = ""
                If strRead.Length > 0 Then
                    i = strRead.IndexOf("="c, 1)
                    If i > -1 Then
                        strKey = strRead.Substring(0, i)
                        strKey = strKey.Trim
                    End If
                End If
                If (strKey = strK) Then
                    strCampi = strKEY0 & " = " & strV
                    blnFind = True
                    strTmp = strCampi
                End If

            End If
            ' Every line read, changed or not, is appended, so the rewritten file keeps all other
            ' lines in order.
            strIni = IIf(strIni = "", strTmp, strIni & vbCrLf & strTmp)
        Loop
        Reader.Close()


        If blnFind Then
            IO.File.Delete(strF)
            Dim wr1 As StreamWriter = System.IO.File.CreateText(strF)
            wr1.Write(strIni & vbCrLf)
            wr1.Close()
        End If

    End Sub

    Public Function app_SearchXMLResult(ByVal strF As String, ByVal strSearch As String) As Integer

        Dim ris As Integer
        Dim Reader As StreamReader
        Dim index As Integer = vbEmpty

        ris = -1
        If Not (IO.File.Exists(strF)) Then Return (ris)

        Dim strRead As String
        Dim strResult As String()

        Reader = System.IO.File.OpenText(strF)

        Do While Reader.Peek() >= 0

            strRead = Reader.ReadLine()
            If (InStr(strRead, strSearch, CompareMethod.Text) > 0) Then
                index = 0
            End If
            If (index = 2) Then
                If InStr(strRead, "<VALUE RESULT=""", CompareMethod.Text) > 0 Then
                    strResult = strRead.Split(""""c)
                    If strResult.Length > 2 Then
                        If strResult(1) = "1" Then
                            ris = 1
                        Else
                            ris = 0
                        End If
                        Exit Do
                    End If

                End If
            End If
            index += 1
        Loop
        Reader.Close()

        Return (ris)

    End Function

    ''' <summary>
    ''' Encrypts a file of more than 5 bytes that does not already start with "CRYPT". The file is
    ''' rewritten as text: "CRYPT", the XOR string and a line break. The output goes to strNewNf
    ''' when given, otherwise it replaces strNf. A file that already starts with "CRYPT" is copied
    ''' to strNewNf instead. Files of 5 bytes or less are left alone. The result is the XOR string,
    ''' or "" when nothing was encrypted.
    ''' </summary>
    Public Function CryptFile(ByVal strNf As String, ByVal intKey As Integer, Optional ByVal strNewNf As String = vbNullString) As String

        Dim sr1 As StreamWriter
        Dim binaryReader1 As BinaryReader
        Dim fileread As FileStream
        Dim bytSystem() As Byte
        Dim strXor As String


        strXor = ""

        fileread = System.IO.File.Open(strNf, FileMode.Open, FileAccess.Read)
        binaryReader1 = New BinaryReader(fileread)
        bytSystem = binaryReader1.ReadBytes(CType(fileread.Length, Integer))

        binaryReader1.Close()
        fileread.Close()

        If bytSystem.Length > 5 Then

            Dim AsciiEnc As New System.Text.ASCIIEncoding()
            Dim t As String
            t = AsciiEnc.GetString(bytSystem, 0, 5)
            If Not (t = "CRYPT") Then

                If Not (strNewNf = vbNullString) Then
                    ' CreateText writes UTF-8, so any resulting character with a code of 128 or
                    ' more takes two bytes in the output file.
                    sr1 = System.IO.File.CreateText(strNewNf)
                Else
                    System.IO.File.Delete(strNf)
                    sr1 = System.IO.File.CreateText(strNf)
                End If

                strXor = XorCrypt(bytSystem, intKey)
                sr1.WriteLine("CRYPT" & strXor)
                sr1.Close()

            Else

                System.IO.File.Copy(strNf, strNewNf, True)

            End If

        End If

        Return (strXor)

    End Function

    ''' <summary>
    ''' XORs each byte with intKey and turns each result into a character, after dropping a trailing
    ''' CRLF. Example: byte 65 with key 1 gives 64, the character '@'. The array needs at least 2
    ''' bytes for the CRLF check, which CryptFile guarantees by requiring more than 5.
    ''' </summary>
    Private Function XorCrypt(ByVal aByte As Byte(), ByVal intKey As Integer) As String
        Dim intLen As Integer = aByte.Length
        Dim aryTmp() As [Object]
        Dim i As Integer
        Dim strXor As String = ""

        If aByte(intLen - 2) = 13 And _
            aByte(intLen - 1) = 10 Then
            intLen -= 2
        End If
        ReDim aryTmp(intLen)
        For i = 0 To intLen - 1

            aryTmp(i) = CType(aByte(i) Xor intKey, [Object])

        Next
        For i = 0 To intLen - 1

            strXor += Convert.ToChar(aryTmp(i))

        Next

        Return strXor

    End Function

    Public Sub app_GetInfoUnit(ByRef sn As String, ByRef hw As String, ByRef os As String, ByRef app As String, Optional ByVal blnNoHW As Boolean = False)

        Dim readToLine As Integer
        Dim myReadSn As String = "\Server\unitinfo.txt"
        If System.IO.File.Exists(myReadSn) = True Then
            Dim astr() As String = Nothing
            readToLine = app_ReadTextFileInLines("\Server\unitinfo.txt", astr)
            If readToLine > 2 Then
                sn = astr(0)
                os = astr(1)
                hw = astr(2)
                app = If(readToLine > 3, astr(3), "")
            Else
                sn = "NO_SN"
                os = "NO_OS"
                hw = "NO_HW"
                app = "NO_APP"
            End If

        End If
    End Sub

    ''' <summary>
    ''' Reads the file line by line into astr, growing the array by one element per line. Returns
    ''' the line count, or -1 when the file is missing. An empty file returns 0 and leaves astr as
    ''' the caller passed it.
    ''' </summary>
    Public Function app_ReadTextFileInLines(ByVal strF As String, ByRef astr As String()) As Integer


        Dim lngPtr As Integer = vbEmpty

        lngPtr = -1
        app_ReadTextFileInLines = lngPtr
        If Not (IO.File.Exists(strF)) Then Exit Function


        lngPtr = 0

        Dim Reader As StreamReader

        Reader = System.IO.File.OpenText(strF)
        Do While Reader.Peek() >= 0
            Dim tmp As String
            tmp = Reader.ReadLine
            ReDim Preserve astr(CType((lngPtr), Integer))
            astr(lngPtr) = tmp
            lngPtr += 1

        Loop
        Reader.Close()

        app_ReadTextFileInLines = lngPtr


    End Function
    ''' <summary>
    ''' Replaces the task details file with elements 3 to 8 of arraysplit, one per line, so the
    ''' array needs at least 9 elements. The folder is created only when the file was absent.
    ''' Example: splitting "a,b,c,d,e,f,g,h,i" on commas writes d to i.
    ''' </summary>
    Public Sub app_WriteTaskIXTEVIODetails(ByVal arraysplit As String())
        If System.IO.File.Exists("\Server\TaskIXTEVIODetails.txt") = True Then
            System.IO.File.Delete("\Server\TaskIXTEVIODetails.txt")
        Else
            If Not System.IO.Directory.Exists("\Server\") Then
                System.IO.Directory.CreateDirectory("\Server\")
            End If
        End If
        Dim wr1 As IO.TextWriter = System.IO.File.CreateText("\Server\TaskIXTEVIODetails.txt")
        wr1.WriteLine(arraysplit(3))
        wr1.WriteLine(arraysplit(4))
        wr1.WriteLine(arraysplit(5))
        wr1.WriteLine(arraysplit(6))
        wr1.WriteLine(arraysplit(7))
        wr1.WriteLine(arraysplit(8))
        wr1.Close()

    End Sub

    ''' <summary>
    ''' Message id for sending a COPYDATASTRUCT, whose fields must stay in the order dwData, cbData,
    ''' lpData to match the native layout.
    ''' </summary>
    Public Const WM_COPYDATA As Integer = &H4A

End Module

Option Explicit On

Imports System.IO
Imports Microsoft.Win32
Imports System.Windows.Forms
Imports System.Runtime.InteropServices


Imports asaNet = R1234YFapp.uAsanet

Partial Module modApp

#Region "Procedures"

    ''' <summary>
    ''' Picks NP_SDMEMORY when that folder exists, otherwise NP_USBDISK, and then looks in the root
    ''' for a sibling folder that has content. It returns the first root folder whose name starts
    ''' with the base name and that has at least one entry and differs from the base path, with a
    ''' trailing backslash added. If no folder qualifies, it returns the base path unchanged.
    ''' </summary>
    Public Function app_FindSDMemoryPath() As String
        Dim strFolder() As String
        Dim strFiles() As String
        Dim strPath As String = Nothing
        Dim intI As Integer

        If Directory.Exists(NP_SDMEMORY) = True Then
            strPath = NP_SDMEMORY
        Else
            strPath = NP_USBDISK
        End If

        ' Backslashes are stripped from the base path to turn it into a name prefix. A base of
        ' "\Disk\" gives the pattern "Disk*", so both "\Disk" and "\Disk2" in the root match.
        strFolder = Directory.GetDirectories("\", strPath.Replace("\", "") & "*")

        strFiles = Nothing
        ' The default result is the base path, so the function still returns something usable when
        ' no folder matches or the scan fails.
        app_FindSDMemoryPath = strPath

        If strFolder.Length > 0 Then
            For intI = 0 To strFolder.Length - 1
                Try
                    strFiles = Directory.GetFileSystemEntries(strFolder(intI))
                    ' Empty folders are skipped, so a match with no files or subfolders is never
                    ' chosen over the base path.
                    If (strFiles.Length > 0) Then
                        If (strFolder(intI) <> strPath) Then
                            app_FindSDMemoryPath = strFolder(intI) & "\"
                            Exit For
                        End If
                    End If
                Catch ex As Exception
                    ' The first folder that cannot be listed ends the whole scan with the base
                    ' path, even if a later folder would have qualified.
                    app_FindSDMemoryPath = strPath
                    Exit For
                End Try
            Next intI
        End If

    End Function

    ''' <summary>
    ''' Reads the product version file and splits its text on single spaces. Every token but the
    ''' last is joined back together as the product name, which is returned. The last token is split
    ''' on dots: the part before the first dot becomes major and the part after it becomes minor,
    ''' which is kept as text. For example, "Name Plus 3.07" returns "Name Plus" with major 3 and
    ''' minor "07".
    ''' </summary>
    Public Function app_GetProductVersion(ByRef major As Integer, ByRef minor As String) As String
        Dim sAns As String = ""
        Dim values() As String
        Dim i, j As Integer
        Dim tmp1 As String
        Dim tmp2() As String

        major = -1
        ' minor is a String, so the -1 sentinel is stored as the text "-1"; callers see "-1" when
        ' no minor part could be read.
        minor = -1

        If File.Exists(App.strPath & NF_PRODUCTVERSION) = True Then

            sAns = app_ReadTextFile(App.strPath & NF_PRODUCTVERSION, False)

            tmp1 = sAns
            values = tmp1.Split(CChar(" "))
            j = values.Length
            ' Text with no space leaves major and minor at their sentinels and returns the whole
            ' text trimmed; a missing file returns "".
            If j > 1 Then
                sAns = ""
                For i = 0 To j - 2
                    ' Each token gets a leading space, so the result starts with a blank that the
                    ' final Trim removes.
                    sAns &= " " & values(i)
                Next i
                sAns = sAns.TrimEnd()

                tmp1 = values(j - 1)
                tmp2 = tmp1.Split(CChar("."))
                ' At least one dot is needed: "3" leaves both sentinels, and "3.07.1" uses only
                ' "3" and "07". Each part is taken only if app_IsNumericString accepts it.
                If tmp2.Length > 1 Then
                    If app_IsNumericString(tmp2(0)) = True Then major = CType(tmp2(0), Integer)
                    If app_IsNumericString(tmp2(1)) = True Then minor = tmp2(1)
                End If
            End If
        End If
        app_GetProductVersion = sAns.Trim
    End Function

    ''' <summary>
    ''' Sets the enable flag both in the live IO data (as 1.0 or 0.0) and in the values INI file (as
    ''' "1.00" or "0.00"), so the setting survives a restart.
    ''' </summary>
    Public Sub SetTUVTestBottle(ByVal mode As Boolean)
        Dim flData As Single
        Dim strData As String
        ' valore del controllo
        flData = CSng(IIf(mode, 1.0, 0.0))
        strData = CStr(IIf(mode, "1.00", "0.00"))
        ' set data
        io_SetData(TYPEDATA.VALUE, IOSETUPVAL.bEnableVDATestBottle, flData, -1)
        ' write the new data also in the INI file
        io_IniWriteValueString(NF_INIVALUES, Nothing, IOSETUPVAL.bEnableVDATestBottle.ToString(), strData)
    End Sub

#Region " Taratura Lecture Pressione"

    ''' <summary>
    ''' Writes the P1_LP calibration pair into the gz INI file: mode False writes the bar pair and
    ''' True writes the psi pair. The file's checksum is then recomputed and stored in the app INI,
    ''' and the IO configuration is reloaded. The checksum has to be taken after the write, or the
    ''' stored value would not match the file that io_Readconfiguration then reads.
    ''' </summary>
    Public Sub app_SetTaraturaLP(ByVal mode As Boolean)
        Dim intD As Integer
        Dim strNFG As String
        Dim strValue As String

        strNFG = App.strPath & NF_INIGZ
        If mode = False Then   ' bar
            strValue = "-4.3125;0.00000263"
        Else                   ' psi
            strValue = "-1.29375;0.000000789642333984375"
        End If

        app_IniWriteValGeneral("P1_LP", strValue, strNFG)
        intD = app_FileChksum(App.strPath & NF_INIGZ)
        gauIni(IDINIVAL.chksumfsgz).Val = CStr(intD)
        app_IniWriteVal(IDINIVAL.chksumfsgz)

        io_Readconfiguration(0)

    End Sub

#End Region

    ' return number of days for production period
    Public Function app_GetTimeProduction() As Double
        ' Works out the start time from the EEPROM factory date and the end time as the current
        ' time shifted by an hour/minute value that is also stored in EEPROM. It returns 30 minus
        ' the elapsed days, never below 0. Starting 10 days ago with a zero shift gives 20;
        ' starting 45 days ago gives 0.
        Dim dblRet As Double = 0

        Dim startFactoryTime As SYSTEMTIME
        Dim factoryTimeSpan As SYSTEMTIME

        ' start data
        Dim strStartDate As String = Nothing
        Dim strStartTime As String = Nothing  ' 12:30

        ' If this read fails, the date strings stay Nothing, so the text to parse is just " ".
        ' Parsing then fails, and the catch below resets the factory time to now.
        If eepromGetFactoryTime(startFactoryTime) = False Then
            app_MsgBox(True, MSGBOXTYP.ALARM, "EEPROM : " & lng_Gets(IDS.Errore), 1500, False, "")
        Else
            ' extract start data
            Dim strDay As String = CStr(startFactoryTime.Day).PadLeft(2, CChar("0"))
            Dim strMonth As String = CStr(startFactoryTime.Month).PadLeft(2, CChar("0"))
            Dim strYear As String = CStr(startFactoryTime.Year).PadLeft(4, CChar("0"))
            Dim strHour As String = CStr(startFactoryTime.Hour).PadLeft(2, CChar("0"))
            Dim strMinute As String = CStr(startFactoryTime.Minute).PadLeft(2, CChar("0"))
            ' Zero padding makes the text match the exact "dd-MM-yyyy HH:mm" pattern parsed below.
            ' For example, day 5, month 3, year 2020 at 9:07 gives "05-03-2020 09:07".
            strStartDate = strDay & "-" & strMonth & "-" & strYear
            strStartTime = strHour & ":" & strMinute
        End If

        ' last data
        Dim currentDate As Date = New DateTime(Now.Year, Now.Month, Now.Day, Now.Hour, Now.Minute, Now.Second)

        ' convert start data
        Dim factoryDate As Date = Nothing
        Try
            factoryDate = DateTime.ParseExact(strStartDate & " " & strStartTime, "dd-MM-yyyy HH:mm", Globalization.CultureInfo.InvariantCulture)
        Catch ex As Exception
            ' Any start date that cannot be parsed is replaced with now and written back to
            ' EEPROM, so the next call finds a valid start and the period restarts. Seconds are
            ' not stored.
            factoryDate = currentDate
            Dim nowDt As Date = Now  ' save data base
            startFactoryTime.Day = CType(nowDt.Day, Short)
            startFactoryTime.Month = CType(nowDt.Month, Short)
            startFactoryTime.Year = CType(nowDt.Year, Short)
            startFactoryTime.Hour = CType(nowDt.Hour, Short)
            startFactoryTime.Minute = CType(nowDt.Minute, Short)
            If eepromSetFactoryTime(startFactoryTime) = False Then
                app_MsgBox(True, MSGBOXTYP.ALARM, "EEPROM : " & lng_Gets(IDS.Errore), 1500, False, "")
            End If
        End Try

        ' get end date
        Dim endDate As Date

        ' Slot 0 holds the hour shift and slot 1 the minute shift as text. If the EEPROM read
        ' fails both stay Nothing, which VB converts to 0, so no shift is applied.
        Dim eepromData(1) As String

        If eepromGetTimeSpan(factoryTimeSpan) = False Then
            app_MsgBox(True, MSGBOXTYP.ALARM, "EEPROM : " & lng_Gets(IDS.Errore), 1500, False, "")
        Else
            ' extract EEROM data
            Dim sHour As String = CStr(factoryTimeSpan.Hour).PadLeft(2, CChar("0"))
            Dim sMin As String = CStr(factoryTimeSpan.Minute).PadLeft(2, CChar("0"))
            eepromData(0) = sHour
            eepromData(1) = sMin
        End If


        ' Both branches subtract the stored value from the time: a stored hour of 2 moves the end
        ' time back 2 hours, and -3 moves it forward 3 hours. Minutes are handled the same way
        ' below.
        If CType(eepromData(0), Integer) <= 0 Then ' add hours
            endDate = currentDate.AddHours(Math.Abs(CType(eepromData(0), Integer)))
        Else
            endDate = currentDate.AddHours(-Math.Abs(CType(eepromData(0), Integer)))
        End If
        If CType(eepromData(1), Integer) <= 0 Then ' add minutes
            endDate = endDate.AddMinutes(Math.Abs(CType(eepromData(1), Integer)))
        Else
            endDate = endDate.AddMinutes(-Math.Abs(CType(eepromData(1), Integer)))
        End If

        ' calculate data difference
        Dim diff As TimeSpan = endDate.Subtract(factoryDate)

        ' The result is fractional. For example, an elapsed time of 12 days and 6 hours gives
        ' 17.75.
        Dim days As Double = 30.0 - diff.TotalDays
        ' return value
        If days < 0 Then days = 0
        dblRet = days
        Return dblRet

    End Function

    ''' <summary>
    ''' Only checks the format of an 11-character serial and stores nothing. Character 0 must not be
    ''' a space. Characters 1–2 must be numeric and at least 10. Characters 3–5 and 6–8 must each be
    ''' numeric and above 0. Characters 9–10 must not both be spaces. For example, "A12001002XY"
    ''' passes. Any other length returns False.
    ''' </summary>
    Public Function SetSerialNumber(ByVal strSN As String) As Boolean
        Dim blnRet As Boolean
        Dim blnAns As Boolean = False
        Dim strP = strSN
        If strP.Length = 11 Then
            blnRet = True
            Dim strVal As String = strP.Substring(0, 1)
            Dim int As Integer
            If strVal = " " Then blnRet = False
            If blnRet Then
                ' Each later check first resets the flag, so the first check that fails makes the
                ' result False and the remaining checks are skipped.
                blnRet = False
                strVal = strP.Substring(1, 2)
                If app_IsNumericString(strVal) = True Then
                    int = CType(strVal, Integer)
                    If int >= 10 Then blnRet = True
                End If
            End If
            If blnRet Then
                blnRet = False
                strVal = strP.Substring(3, 3)
                If app_IsNumericString(strVal) = True Then
                    int = CType(strVal, Integer)
                    If int > 0 Then blnRet = True
                End If
            End If
            If blnRet Then
                blnRet = False
                strVal = strP.Substring(6, 3)
                If app_IsNumericString(strVal) = True Then
                    int = CType(strVal, Integer)
                    If int > 0 Then blnRet = True
                End If
            End If
            If blnRet Then
                strVal = strP.Substring(9, 2)
                If strVal = "  " Then blnRet = False
            End If
        End If
        blnAns = blnRet
        Return blnAns
    End Function

    ''' <summary>
    ''' Checks a 13-character serial. Character 0 must not be a space, and characters 1–2 must not
    ''' both be spaces. Characters 3–4 must be numeric and at least 10. Characters 5–6 must be
    ''' numeric from 1 to 52. Characters 7–12 must be numeric and above 0. For example,
    ''' "AXY2415000123" passes, and the same text with "53" at position 5 fails.
    ''' </summary>
    Public Function SetNewSerialNumber(ByVal strSN As String) As Boolean
        Dim blnRet As Boolean
        Dim blnAns As Boolean = False
        Dim strP = strSN
        If strP.Length = 13 Then
            blnRet = True
            Dim strVal As String = strP.Substring(0, 1)
            Dim int As Integer
            If strVal = " " Then blnRet = False
            If blnRet Then
                strVal = strP.Substring(1, 2)
                If strVal = "  " Then blnRet = False
            End If
            If blnRet Then
                blnRet = False
                strVal = strP.Substring(3, 2)
                If app_IsNumericString(strVal) = True Then
                    int = CType(strVal, Integer)
                    If int >= 10 Then blnRet = True
                End If
            End If
            If blnRet Then
                blnRet = False
                strVal = strP.Substring(5, 2)
                If app_IsNumericString(strVal) = True Then
                    int = CType(strVal, Integer)
                    If int > 0 And int < 53 Then blnRet = True
                End If
            End If
            If blnRet Then
                blnRet = False
                strVal = strP.Substring(7, 6)
                If app_IsNumericString(strVal) = True Then
                    int = CType(strVal, Integer)
                    If int > 0 Then blnRet = True
                End If
            End If
        End If
        blnAns = blnRet
        Return blnAns
    End Function

    ''' <summary>
    ''' With blnWrite True, records strProc as the last active procedure with status "RUNNING"; with
    ''' False, clears both entries. Each entry is written through app_IniWriteVal. After that, if no
    ''' line of the INI file contains the "[PROCEDURE]" header, the section is appended with the
    ''' same two values.
    ''' </summary>
    Public Sub app_IniWrite_ProcStatus(ByVal strProc As String, ByVal blnWrite As Boolean)
        If blnWrite = True Then
            gauIni(IDINIVAL.lastactiveProc).Val = strProc
            gauIni(IDINIVAL.Procstatus).Val = "RUNNING"
            app_IniWriteVal(IDINIVAL.lastactiveProc)
            app_IniWriteVal(IDINIVAL.Procstatus)
        Else
            gauIni(IDINIVAL.lastactiveProc).Val = ""
            gauIni(IDINIVAL.Procstatus).Val = ""
            app_IniWriteVal(IDINIVAL.lastactiveProc)
            app_IniWriteVal(IDINIVAL.Procstatus)
        End If
        ' INI file writing
        Dim strAllines() As String = Nothing
        Dim blnFound As Boolean = False
        ' read lines contained in the INI file
        app_ReadTextFileInLines(gstrNfIni, strAllines)

        Dim intI As Integer
        ' InStr finds the header anywhere in a line, so a line that merely contains "[PROCEDURE]"
        ' also counts as the section being present.
        For intI = 0 To strAllines.Length - 1
            If (InStr(strAllines(intI), "[PROCEDURE]") > 0) Then
                blnFound = True
            End If
        Next

        ' Appending only when the header is missing keeps repeated calls from adding the section a
        ' second time.
        If blnFound = False Then
            Dim objSW As System.IO.StreamWriter
            objSW = System.IO.File.AppendText(gstrNfIni)
            objSW.Write("[PROCEDURE]" & vbCrLf)
            objSW.Write("Procname = " & IIf(blnWrite, strProc, "") & vbCrLf)
            objSW.Write("Procstatus = " & IIf(blnWrite, "RUNNING", "") & vbCrLf)
            objSW.Close()
        End If

    End Sub

#Region " Check & control specials cases at run time"
    ''' <summary>
    ''' Disables the LP button only for the MB unit configuration; every other configuration
    ''' re-enables it.
    ''' </summary>
    Public Sub app_ControlNameApp()
        Dim udtUnitConf As modApp.UNITCONFIGRATION = gUnitConfiguration

        Select Case udtUnitConf
            Case modApp.UNITCONFIGRATION.MB
                gblnDisableLPButton = True
            Case Else
                gblnDisableLPButton = False
        End Select
    End Sub

#End Region
#End Region

#Region "Cowo"
    ''' <summary>
    ''' Fills slots 0–4 of gstrCoWoConfig from the CoWo file, with slot 4 holding the last
    ''' connection status. If the file is missing, the array keeps its previous contents.
    ''' </summary>
    Public Sub app_LoadCoWoSettings()
        If File.Exists(NF_COWO) = True Then
            gstrCoWoConfig(4) = app_ReadIni(NF_COWO, "COWOInformation", "LAST_CONNECTION_STATUS")
            gstrCoWoConfig(0) = app_ReadIni(NF_COWO, "COWOInformation", "Ip")
            gstrCoWoConfig(1) = app_ReadIni(NF_COWO, "COWOInformation", "TCPPort")
            gstrCoWoConfig(2) = app_ReadIni(NF_COWO, "COWOInformation", "User")
            gstrCoWoConfig(3) = app_ReadIni(NF_COWO, "COWOInformation", "Password")
        End If
    End Sub

    ''' <summary>
    ''' Writes slots 0–3 only; the connection status in slot 4 is not saved here. Unlike the network
    ''' save, this does not first check that the file exists.
    ''' </summary>
    Public Sub app_SaveCoWoSettings(ByVal settings() As String)
        app_IniWriteGeneral2(NF_COWO, "COWOInformation", "Ip", settings(0))
        app_IniWriteGeneral2(NF_COWO, "COWOInformation", "TCPPort", settings(1))
        app_IniWriteGeneral2(NF_COWO, "COWOInformation", "User", settings(2))
        app_IniWriteGeneral2(NF_COWO, "COWOInformation", "Password", settings(3))
    End Sub
#End Region

#Region "Network"

    ''' <summary>
    ''' Slot 0 holds the address type and slots 1–3 hold the IP, subnet and gateway; these are the
    ''' same slots app_SaveNetworkSetting writes back.
    ''' </summary>
    Public Sub app_LoadNetworkSetting()
        If File.Exists(NF_NETWORK) = True Then
            gstrLanConfig(0) = app_ReadIni(NF_NETWORK, "TYPE", "AddressType")
            gstrLanConfig(1) = app_ReadIni(NF_NETWORK, "IPInformation", "Ip")
            gstrLanConfig(2) = app_ReadIni(NF_NETWORK, "IPInformation", "Subnet")
            gstrLanConfig(3) = app_ReadIni(NF_NETWORK, "IPInformation", "Gateway")
        End If
    End Sub

    ''' <summary>
    ''' Nothing is written when the network file does not exist.
    ''' </summary>
    Public Sub app_SaveNetworkSetting()
        If File.Exists(NF_NETWORK) = True Then
            app_WriteIni(NF_NETWORK, "TYPE", "AddressType", gstrLanConfig(0))
            app_WriteIni(NF_NETWORK, "IPInformation", "Ip", gstrLanConfig(1))
            app_WriteIni(NF_NETWORK, "IPInformation", "Subnet", gstrLanConfig(2))
            app_WriteIni(NF_NETWORK, "IPInformation", "Gateway", gstrLanConfig(3))
        End If
    End Sub

    ''' <summary>
    ''' Reloads gstrLanConfig from the network file before writing the adapter's TCP/IP registry
    ''' values. Because of this reload, edits must be saved with app_SaveNetworkSetting before this
    ''' is called, or they are overwritten.
    ''' </summary>
    Public Sub app_ChangeNetworkSetting()
        Dim regKey As RegistryKey
        Dim ip As String = Nothing

        app_LoadNetworkSetting()

        regKey = Registry.LocalMachine.OpenSubKey("Comm\FEC1\Parms\TcpIp", True)

        If regKey Is Nothing = False Then

            ' Only the exact text "DHCP" enables DHCP; any other value selects a static setup that
            ' clears WINS and DNS and writes the IP, subnet and gateway.
            If gstrLanConfig(0) = "DHCP" Then
                regKey.SetValue("EnableDHCP", "1", RegistryValueKind.DWord)
            Else
                regKey.SetValue("EnableDHCP", "0", RegistryValueKind.DWord)

                Dim arl() As Byte = {0, 0}
                regKey.SetValue("WINS", "")
                regKey.SetValue("DNS", "")

                regKey.SetValue("DefaultGateway", gstrLanConfig(3))
                regKey.SetValue("Subnetmask", gstrLanConfig(2))
                regKey.SetValue("IpAddress", gstrLanConfig(1))

            End If

            ' The key is flushed before it is closed so the values are stored before the adapter
            ' is renewed. If the key cannot be opened, nothing is changed and no renew is done.
            regKey.Flush()
            regKey.Close()

            app_Renew_Network()

        End If
    End Sub

    ''' <summary>
    ''' Opens the NDS0: device and sends it an IO control request that carries the adapter name as a
    ''' null-terminated UTF-16 string. For "FEC1" the input size is (4 + 1) * 2 = 10 bytes. Any
    ''' exception from the call is ignored, and the handle is closed afterwards.
    ''' </summary>
    Public Sub app_Renew_Network()
        Dim intV As Integer = 0

        Dim strCfgDev As String = "FEC1"
        Dim arl() As Byte = Nothing
        Dim lngDriver As IntPtr = CreateFile("NDS0:", GENERIC_READ Or GENERIC_WRITE, 0, 0, OPEN_EXISTING, &H0, 0)
        Try
            Call DeviceIoControl(lngDriver, &H17002E, strCfgDev, (strCfgDev.Length + 1) * 2, arl, 0, intV, IntPtr.Zero)
        Catch ex As Exception

        End Try
        Call CloseHandle(lngDriver)
    End Sub

#End Region

#Region " Calibration Sensors "
    ''' <summary>
    ''' Asks the window with the given title to close by posting WM_CLOSE, then waits up to 5000 ms
    ''' on the owning process. It then processes pending messages and looks for the window again.
    ''' Only if the window still exists is the process terminated, so a program that closes cleanly
    ''' is never forced.
    ''' </summary>
    Public Sub KillProcessbyWindowName(ByVal WindowName As String)
        Const INFINITE As Integer = -1

        Dim ProcID As IntPtr
        Dim Ret As IntPtr
        Dim hWnd As IntPtr
        Dim hProc As IntPtr

        hWnd = FindWindow(IntPtr.Zero, WindowName)

        Ret = GetWindowThreadProcessId(hWnd, ProcID)

        ' The process handle is opened before the close message is posted, so it can still be
        ' waited on while the process is shutting down.
        hProc = OpenProcess(SYNCHRONIZE, 0, ProcID)

        Dim lng As IntPtr = PostMessage(hWnd, WM_CLOSE, 0, 0)
        Dim ret2 As IntPtr = WaitForSingleObject(hProc, 5000)

        System.Windows.Forms.Application.DoEvents()

        hWnd = FindWindow(IntPtr.Zero, WindowName)

        If IsWindow(hWnd) = 1 Then
            Call TerminateProcess(hProc, 0)
        End If

        Call CloseHandle(hProc)

    End Sub

#End Region

#Region "Asanet"
    Public Sub app_removeSTOPFile()
        ' Slashes in the order id are replaced because they would be read as path separators. For
        ' example, order "12/34" maps to "\NANDFlash\ac\12_34.STOP".
        Dim strOrdine As String = asaNet.AsanetRunningService.ordine.Replace("/", "_")
        Dim strFile As String = "\NANDFlash\ac\" & strOrdine & ".STOP"
        If IO.File.Exists(strFile) Then IO.File.Delete(strFile)
    End Sub

    ''' <summary>
    ''' Deletes every .STOP file in the folder, whatever order it belongs to.
    ''' </summary>
    Public Sub app_removeAllSTOPFiles()
        Dim strarr() As String = IO.Directory.GetFiles("\NANDFlash\ac\", "*.STOP")
        If strarr.Length > 0 Then
            For intI As Integer = 0 To UBound(strarr)
                ' Each file is checked again just before it is deleted, in case it disappeared
                ' after the listing.
                If IO.File.Exists(strarr(intI)) Then
                    IO.File.Delete(strarr(intI))
                End If
            Next
        End If
    End Sub

#End Region


#Region " Control data files "
    ''' <summary>
    ''' Creates a default network configuration file, set to DHCP with placeholder static values and
    ''' written as ASCII with CR LF line endings, only when it does not already exist. The default
    ''' is then copied to NF_NETWORK only if that file is also missing, so an existing configuration
    ''' is never overwritten.
    ''' </summary>
    Public Sub app_controlServerCFG_file()
        If Not File.Exists("\Server\FEC1.cfg") Then

            Dim fs As FileStream = File.OpenWrite("\Server\FEC1.cfg")
            Dim strData As Byte()
            ' Type type
            strData = System.Text.Encoding.ASCII.GetBytes("[Type]")
            fs.Write(strData, 0, strData.Length)
            fs.WriteByte(13)
            fs.WriteByte(10)
            strData = System.Text.Encoding.ASCII.GetBytes("AddressType = DHCP")
            fs.Write(strData, 0, strData.Length)
            fs.WriteByte(13)
            fs.WriteByte(10)
            ' The second CR LF leaves a blank line between the [Type] and [IPInformation]
            ' sections.
            fs.WriteByte(13)
            fs.WriteByte(10)
            strData = System.Text.Encoding.ASCII.GetBytes("[IPInformation]")
            fs.Write(strData, 0, strData.Length)
            fs.WriteByte(13)
            fs.WriteByte(10)
            strData = System.Text.Encoding.ASCII.GetBytes("Ip = 192.168.1.111")
            fs.Write(strData, 0, strData.Length)
            fs.WriteByte(13)
            fs.WriteByte(10)
            strData = System.Text.Encoding.ASCII.GetBytes("Subnet = 255.255.255.0")
            fs.Write(strData, 0, strData.Length)
            fs.WriteByte(13)
            fs.WriteByte(10)
            strData = System.Text.Encoding.ASCII.GetBytes("Gateway = 192.168.1.1")
            fs.Write(strData, 0, strData.Length)
            fs.WriteByte(13)
            fs.WriteByte(10)
            ' close file
            fs.Close()
            System.Windows.Forms.Application.DoEvents()

            If (Not File.Exists(NF_NETWORK)) Then
                File.Copy("\Server\FEC1.cfg", NF_NETWORK, True)
            End If

        End If
    End Sub
#End Region

#Region "Remote Assistance"

    ''' <summary>
    ''' Has the IO layer read all ADC signals and then builds one "name=value=unit;" entry per
    ''' channel, from IODIG.EV01 up to 12. It sends a REMOTE_ASSISTANCE_START event with the return
    ''' code, these entries and the current procedure title, phase and message. The ADC text already
    ''' ends with ";" and another separator is added after it, so the event holds ";;" before the
    ''' title.
    ''' </summary>
    Public Sub app_RemoteAssistance()
        Dim intR As Integer = 0

        ' Read All signals
        Dim intIdADC As Integer = CInt(IOUTILITY.ADC_READ)

        ' retrive all data
        Dim strPath As String = ""
        Dim intIndex As Integer = -1
        Dim intI2 As Integer = -1
        Dim intI3 As Integer = -1
        intR = io_IoUtility(intIdADC, strPath, intIndex, intI2, intI3)

        Dim strAdc As String = ""
        For imtI = IODIG.EV01 To 12
            strAdc &= io_AdcNameGets(imtI) & "=" & io_AdcValGets(imtI, True) & "=" & io_AdcUdmGets(imtI) & ";"
        Next imtI
        ce_SendEventData("REMOTE_ASSISTANCE_START;" & intR.ToString() & ";" & strAdc & ";" & gstrTitleProcedure & ";" & gstrPhaseProcedure & ";" & gstrMsgProcedure)
    End Sub

    Public Sub app_RemoteDesktop()
        ce_SendEventData("REMOTE_DESKTOP_START;" & gstrTitleProcedure & ";" & gstrPhaseProcedure & ";" & gstrMsgProcedure)
    End Sub

    ''' <summary>
    ''' The message is sent only while gblnIXTEVIOTask is set, unless ForcedSend is passed as True.
    ''' </summary>
    Public Sub app_SendIXTEVIOMessageToServerApp(Optional ByVal ForcedSend As Boolean = False)
        If gblnIXTEVIOTask Or ForcedSend Then
            ce_SendEventData("TODXP_MESSAGE;" & gstrTitleProcedure & ";" & gstrPhaseProcedure & ";")
        End If
    End Sub

    ''' <summary>
    ''' Asks the IO utility to read the single channel idADC. The return code is not used, so
    ''' callers get no result from this routine.
    ''' </summary>
    Public Sub app_ReadADC(ByVal idADC As Integer)
        Dim intR As Integer = 0
        ' Read signal
        Dim intIdADC As Integer = 25
        ' retrive all data
        Dim strPath As String = "1"
        Dim intI2 As Integer = -1
        Dim intI3 As Integer = -1
        intR = io_IoUtility(intIdADC, strPath, idADC, intI2, intI3)
    End Sub

    Public Sub app_GetProcPhase_RemoteAssistance(ByVal intIdPhase As FSID)
        ' Stores the enum member name, not its number, because this text is what the remote
        ' assistance events send as the phase.
        gstrPhaseProcedure = intIdPhase.ToString()
    End Sub
    Public Sub app_GetMsg_RemoteAssistance(ByVal intTypeMSg As TYPE_MSG_RA)
        gstrMsgProcedure = intTypeMSg.ToString()
    End Sub

#End Region

#Region "Crypt file"

    ''' <summary>
    ''' Reads the whole file and decrypts it only if it is longer than 5 bytes and starts with the
    ''' ASCII marker "CRYPT". The file is then replaced by the decrypted text followed by a newline.
    ''' Because the rewritten file no longer starts with the marker, a second call leaves it
    ''' unchanged and returns "".
    ''' </summary>
    Public Function DecryptFile(ByVal strNf As String, ByVal intKey As Integer) As String
        Dim brFile As BinaryReader
        Dim aByte() As Byte
        Dim myFileStream As System.IO.FileStream
        Dim sw As StreamWriter
        Dim strFile As String = Nothing
        Dim strEncDecData As String = ""

        ' open input file and read all
        myFileStream = System.IO.File.Open(strNf, FileMode.Open, FileAccess.Read)
        brFile = New BinaryReader(myFileStream)
        aByte = brFile.ReadBytes(CInt(myFileStream.Length))
        brFile.Close()
        myFileStream.Close()

        ' first five characters are not encrypted
        If aByte.Length > 5 Then
            ' Files without the marker are not touched, and the function returns "" for them.
            If System.Text.Encoding.ASCII.GetString(aByte, 0, 5) = "CRYPT" Then
                ' delete input file
                IO.File.Delete(strNf)
                ' create output file
                sw = IO.File.CreateText(strNf)

                ' decrypt data file
                strEncDecData = XorDecrypt(aByte, intKey)

                ' write and close eFile
                sw.WriteLine(strEncDecData)
                sw.Close()
            End If
        End If

        Return strEncDecData
    End Function

    ''' <summary>
    ''' Skips the 5 marker bytes, drops a final CR LF if present, and XORs each remaining byte with
    ''' the key to get one character per byte. For example, with key 55 the byte 118 becomes 65,
    ''' which is "A". Input of 5 bytes or fewer never reaches this routine, because DecryptFile
    ''' requires more than 5.
    ''' </summary>
    Private Function XorDecrypt(ByVal aByte() As Byte, ByVal intKey As Integer) As String
        Dim lenBuffer As Integer = aByte.Length
        Dim strEncData As String = ""
        ' check last character not encrypted
        If (aByte(lenBuffer - 2) = 13 And aByte(lenBuffer - 1) = 10) Then lenBuffer -= 2

        Dim arlData(lenBuffer) As Object
        Dim i, ii As Integer
        ii = 0
        For i = 5 To lenBuffer - 1
            arlData(ii) = (aByte(i) Xor intKey)
            ii += 1
        Next

        ii = 0
        For i = 5 To lenBuffer - 1
            strEncData &= Convert.ToChar(arlData(ii))
            ii += 1
        Next
        Return strEncData

    End Function

    ''' <summary>
    ''' Runs DecryptFile with the same key on eight fixed INI, INI update and .fs paths, skipping
    ''' any that do not exist. Files that are already plain text are left as they are, so calling
    ''' this again changes nothing.
    ''' </summary>
    Public Sub app_DecryptINIUpdates()
        Const intKey As Integer = 55

        If IO.File.Exists("\NANDFlash\R1234YF_values.ini") = True Then
            DecryptFile("\NANDFlash\R1234YF_values.ini", intKey)
        End If
        If IO.File.Exists("\NANDFlash\R1234YF_gz.ini") = True Then
            DecryptFile("\NANDFlash\R1234YF_gz.ini", intKey)
        End If
        If IO.File.Exists("\NANDFlash\R1234YFapp.ini") = True Then
            DecryptFile("\NANDFlash\R1234YFapp.ini", intKey)
        End If

        If IO.File.Exists("\NANDFlash\R1234YF_values.iniupd") = True Then
            DecryptFile("\NANDFlash\R1234YF_values.iniupd", intKey)
        End If
        If IO.File.Exists("\NANDFlash\R1234YF_gz.iniupd") = True Then
            DecryptFile("\NANDFlash\R1234YF_gz.iniupd", intKey)
        End If
        If IO.File.Exists("\NANDFlash\R1234YFapp.iniupd") = True Then
            DecryptFile("\NANDFlash\R1234YFapp.iniupd", intKey)
        End If

        If IO.File.Exists("\NANDFlash\R1234YF_values.fs") = True Then
            DecryptFile("\NANDFlash\R1234YF_values.fs", intKey)
        End If
        If IO.File.Exists("\NANDFlash\R1234YF_gz.fs") = True Then
            DecryptFile("\NANDFlash\R1234YF_gz.fs", intKey)
        End If
    End Sub


#End Region

    ''' <summary>
    ''' Returns True only when the EEPROM version read succeeds and the version is at least 513.
    ''' </summary>
    Public Function app_CheckVersion_1234yf_io_dll() As Boolean
        Dim blnRet As Boolean = True
        Dim blAns As Boolean = False
        Dim us As UShort
        blAns = eepromGetVersion(us)
        If blAns = False Then
            blnRet = False
        ElseIf us < 513 Then
            blnRet = False
        End If
        Return (blnRet)
    End Function

#Region "printers Utility"

    ''' <summary>
    ''' Chooses the printer font file and code page from the current language, with code page 1252
    ''' as the default. While the keyboard is disabled, it clears the printer buffer and programs
    ''' the printer from that file, showing a wait message and then the result. It returns
    ''' prn_Program's code, where 0 means success, or -1 if the file is missing or an exception
    ''' occurs.
    ''' </summary>
    Public Function app_VerifyAndProgramPrinter() As Integer
        Dim intRetCode As Integer
        Try
            intRetCode = -1

            Dim strNameFile As String = "PLUS_CP1252.PSW"
            gblnKeyboardDisabled = True
            Select Case gidLngg
                Case LNGG.RU, LNGG.BG
                    strNameFile = "PLUS_CP1251.PSW"
                    ' gCodePage is changed even when the matching file is missing and the printer
                    ' is not programmed.
                    gCodePage = Codepage.C1251
                Case LNGG.TK
                    strNameFile = "PLUS_CP1254.PSW"
                    gCodePage = Codepage.C1254
                Case LNGG.CZ, LNGG.HU, LNGG.RO, LNGG.SL, LNGG.CR, LNGG.PL
                    strNameFile = "PLUS_CP1250.PSW"
                    gCodePage = Codepage.C1250
                Case LNGG.GR
                    strNameFile = "PLUS_CP1253.PSW"
                    gCodePage = Codepage.C1253
                Case Else
                    strNameFile = "PLUS_CP1252.PSW"
                    gCodePage = Codepage.C1252
            End Select
            If (File.Exists("\NANDFlash\ac\" & strNameFile)) Then
                Dim blnMsgToClose As Boolean = True
                app_MsgBox(blnMsgToClose, MSGBOXTYP.INFO, lng_Gets(IDS.Attendere_prego) & vbLf & lng_Gets(IDS.Language_Printer_Programming) & vbLf & "(" & lng_Gets(IDS.approx) & " 40 " & lng_Gets(IDS.sec) & ")", -1, False, "")
                ' DoEvents lets the wait message draw before the long blocking programming steps
                ' start.
                System.Windows.Forms.Application.DoEvents()
                ' delete buffer printers
                io_IoUtility(CInt(IOUTILITY.Print_Kill), "", -1, -1, -1)
                System.Windows.Forms.Application.DoEvents()
                intRetCode = prn_Program("\NANDFlash\ac\" & strNameFile)
                ' message view or not
                If gblnMsgBoxView = True Then app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")
                System.Windows.Forms.Application.DoEvents()
                If intRetCode <> 0 Then
                    app_MsgBox(True, MSGBOXTYP.ALARM, lng_Gets(IDS.Language_Printer_Program) & vbLf & lng_Gets(IDS.Errore) & " : " & CType(intRetCode, String), 3000, False, "")
                Else
                    app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.Language_Printer_Program) & vbLf & lng_Gets(IDS.successfully), 3000, False, "")
                End If

            Else
                app_MsgBox(True, MSGBOXTYP.ALARM, lng_Gets(IDS.Language_Printer_Program) & vbLf & lng_Gets(IDS.Printer_file_not_found_for_selected_language), 3000, False, "")
            End If

        Catch ex As Exception
            app_MsgBox(True, MSGBOXTYP.ALARM, lng_Gets(IDS.Language_Printer_Program) & vbLf & lng_Gets(IDS.non_eseguito), 3000, False, "")
            gblnKeyboardDisabled = False
            Return (-1)
        Finally
            ' The Finally block re-enables the keyboard on every path, including the early Return
            ' in the catch.
            gblnKeyboardDisabled = False
        End Try
        Return (intRetCode)
    End Function
#End Region


End Module

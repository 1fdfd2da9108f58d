' Runs the whole life of the program: one long start-up sequence, the main form's message loop,
' and the shutdown that follows it. Start-up goes step by step, posting each step to the splash
' form and the debug log. It first checks the settings files, then loads the I/O library and reads
' the serial number, configuration and firmware. It then reads the feature flags, tares and
' settings into globals, builds the controls and main form, and starts the external server
' process. RecoveryOldValues runs only when files wait in the flash root, and merges their values
' into the current settings files before the library reads them again.
' Application_EccezioniNonGestite catches unhandled exceptions for the whole domain.
Option Explicit On

Imports System.IO
Imports System.Threading
Imports System.Text
Imports StoreDataModule


Module modMain
    ''' <summary>
    ''' Slots of gauTare (GAU_TARE) that the start-up fills with the tares kept by the library.
    ''' </summary>
    Private Enum GBLTARAID
        REFRIGERANTE = GAU_TARE.TARE_B1_REFRIGERANTE
        TARA0 = GAU_TARE.TARE_B2_OLIOIN
        NONE = GAU_TARE.TARE_B4_TRACCIANTE
        TARA1INT = GAU_TARE.TARE_B3_OLIOOUT
        TARA1EXT = GAU_TARE.TARE_B5_OLIOIN2
    End Enum
    ''' <summary>
    ''' These are the passes of RecoveryOldValues, taken in declaration order: RECOVERY handles
    ''' *.ini files, then UPDATE handles *.iniupd files, so updated values are written after
    ''' recovered ones. The loop stops once the counter passes UPDATE, so last is never processed.
    ''' </summary>
    Private Enum INIUPDATE '  *** 27-08-2014
        RECOVERY
        UPDATE
        last
    End Enum
#Region "Messaggi"
    Public WithEvents fMain As frmMain
    Public WithEvents fSplash As frmSplash
    '
    Public Sub goSplash()

        gblnOkSplash = False
        fSplash = New frmSplash
        fSplash.Show()
        Do Until gblnOkSplash
            Application.DoEvents()
        Loop
    End Sub
    ''' <summary>
    ''' Handshake flag for goSplash: False while waiting, and set to True to release the wait loop.
    ''' </summary>
    Public gblnOkSplash As Boolean

#End Region
#Region "Main"

    ''' <summary>
    ''' Set to NOTPRESENT during start-up when no values file exists in the application folder or in
    ''' the flash root. WAIT_SETTING is never assigned in this module.
    ''' </summary>
    Public gExistINIValues As INIVALUES = INIVALUES.PRESENT
    '
    Public Enum INIVALUES
        PRESENT
        NOTPRESENT
        WAIT_SETTING
    End Enum

    Private Declare Function FreeLibrary Lib "coredll.dll" (ByVal hInstance As IntPtr) As Boolean

    Private Declare Function LoadLibrary Lib "coredll.dll" (ByVal lpFileName As String) As IntPtr

    Sub main()
        ' ***** 27/02/2015 *****
        Dim mDll As IntPtr
        Dim mVersion As Version = Nothing
        Dim intWFParam As Integer
        Dim objWFcb As WF_READVALUES

        Dim strToken As String
        Dim blnOkINISetup As Boolean
        Dim rtc As Integer
        Dim res As Integer
        Dim vDT As Single
        Dim strCardName As String = Nothing
        ' ***** verify version *****
        Dim intVersBuild As Integer = Nothing
        Dim vstrVers As String
        Dim readBuffer() As Byte
        Dim blnBootStrap As Boolean
        '**** 28/02/2011 ****
        Dim blnUpdatePresent As Boolean
        Dim blnPowerFw As Boolean
        ' ******************************
        Dim intNQA As Integer
        Dim strDataFileVers As String
        Dim intStep As Integer
        Dim strStep As String
        Dim intFwTot As Integer
        Dim intFwVal As Integer
        Dim blnProduzione As Boolean

        ' Runs before any settings file is read, so every later app_ReadIni call sees the result
        ' of this step.
        app_DecryptINIUpdates()
        vstrVers = ""
        ' VB logging is switched on only by the exact text "1.00". The same key is read again
        ' after RecoveryOldValues, because recovery can change the file.
        vstrVers = app_ReadIni("\NANDFlash\ac\R1234YF_values.ini", "", IOSETUPVAL.bSDMemoryLOGVB.ToString)
        If vstrVers = "1.00" Then
            gblnWriteLOGVB = True
        End If
        io_DebugString("INIZIO....................", False)
        '**** GESTIONE ECCEZIONI
        AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf Application_EccezioniNonGestite

        ' NORMAL is the default; the Select at the end restarts through the launcher only when the
        ' value has become UPDATE by then.
        gShutDown = SHUTDOWN.NORMAL
        blnUpdatePresent = False
        ' True when any file at all sits in the flash root. This one flag skips the digital pot
        ' calibration, triggers RecoveryOldValues and forces the checksum to be rewritten.
        blnUpdatePresent = app_ExistFiles("\NANDFlash\", "*.*")

        ce_AppAttributi(GetType(frmMain).Assembly, Nothing)
        Dim ora As Date
        ora = ce_AssemblyLastWriteTime()
        Dim sVersion As String
        sVersion = ""
        ' Returns a base string and fills a build number and a suffix. For example, base "Rel.
        ' 2.1", build 12 and suffix "7" give "Rel. 2.1 12.7".
        gstrRelApp = app_GetProductVersion(intVersBuild, sVersion)
        ' ***** Controllo versione *****
        If (intVersBuild > -1) And (sVersion <> "") Then
            gstrRelApp = gstrRelApp & " " & intVersBuild & "." & sVersion
        Else
            ' Fallback when the build is negative or the suffix is empty: the string becomes "Rel.
            ' " followed by App.strVersion.
            gstrRelApp = App.strVersion
            gstrRelApp = "Rel. " & gstrRelApp
        End If
        blnBootStrap = False
        blnPowerFw = True

        ' Reset here, so only the missing-file check below can lower it.
        gExistINIValues = INIVALUES.PRESENT

        '
        ' ***** 27/02/2015 *****
        If (Not System.IO.File.Exists(App.strPath & "R1234YFapp.ini") Or (Not System.IO.File.Exists(App.strPath & "R1234YF_gz.ini") Or Not System.IO.File.Exists(App.strPath & "R1234YF_values.ini"))) Then
            ' Any one of the three settings files missing marks this as a bootstrap start.
            blnBootStrap = True
            If Not System.IO.File.Exists(App.strPath & "R1234YF_gz.ini") Then
                ' Only a missing gz file clears blnPowerFw. Together with an empty flash root,
                ' this later forces the digital pot calibration.
                blnPowerFw = False
            End If

            ' NOTPRESENT only when the values file is missing in the application folder and also
            ' absent from the flash root, as both .ini and .iniupd. Recovery can restore it from
            ' either of those.
            If Not System.IO.File.Exists(App.strPath & "R1234YF_values.ini") And Not System.IO.File.Exists("\NANDFlash\R1234YF_values.ini") And Not System.IO.File.Exists("\NANDFlash\R1234YF_values.iniupd") Then
                gExistINIValues = INIVALUES.NOTPRESENT
            End If
        End If
        ' ***** 27/02/2015 *****
        If System.IO.File.Exists(App.strPath & "R1234YF_values.ini") Then    '**** 08/06/2016 *****
            ' Only the start of the unit configuration text is tested. Any value beginning with
            ' "200" switches the logo file path; other values keep the default path.
            vstrVers = app_ReadIni(App.strPath & "R1234YF_values.ini", "", IOSETUPVAL.fUnitConfiguration.ToString)
            If vstrVers.StartsWith("200") Then
                gstrNfBitmapLogo = "\NANDFlash\ac\Vallalin.gif"
            End If
        End If

        ' Stays False unless the library loads (the result is not 1). It gates every hardware
        ' step, the flag reading and the final Application.Run.
        gblnIoOk = False
        ' Blocks until the splash releases the wait. Every later step writes its progress to
        ' fSplash, so nothing below may run before this call.
        goSplash()
        '**** 08/01/2014 *****
        fSplash.lblVer.Text = gstrRelApp
        fSplash.lblVer.Refresh()
        '**** 08/01/2014 *****
        gstrDbgLog = "debug attached..."
        io_DebugString(gstrDbgLog, False)
        fSplash.lblMsg.Text = gstrDbgLog
        fSplash.lblMsg.Refresh()
        gblnIde = System.Diagnostics.Debugger.IsAttached
        gblnIde = False
        gstrDbgLog = "attributes..."
        io_DebugString(gstrDbgLog, False)
        fSplash.lblMsg.Text = gstrDbgLog
        fSplash.lblMsg.Refresh()
        ce_AppAttributi(GetType(frmMain).Assembly, Nothing)
        '
        gstrDbgLog = "I/O structure init..."
        io_DebugString(gstrDbgLog, False)
        fSplash.lblMsg.Text = gstrDbgLog
        fSplash.lblMsg.Refresh()
        ' Prepares the I/O structures before the library is loaded and the memory buffers are
        ' handed to it further down.
        io_Init()
        '
        gstrDbgLog = "registring message..."
        io_DebugString(gstrDbgLog, False)
        fSplash.lblMsg.Text = gstrDbgLog
        fSplash.lblMsg.Refresh()
        ' The three message ids are kept in globals for later messaging. They are registered
        ' before the main form exists, so any handler on the form finds them already set.
        guiIdMsg_Ac_Eu_Value = ce_RegisterWindowMessage("MSG_AC_EU_VALUE")
        guiIdMsg_Ac_Eu_Keyb = ce_RegisterWindowMessage("MSG_AC_EU_KEYB")
        guiIdMsg_Ac_Eu_Logic = ce_RegisterWindowMessage("MSG_AC_EU_LOGIC")
        '
        gstrDbgLog = "initializing setup values..."
        io_DebugString(gstrDbgLog, False)
        fSplash.lblMsg.Text = gstrDbgLog
        fSplash.lblMsg.Refresh()
        ' Must run before app_ReadIniValues and before the default ini is written, both of which
        ' rely on the setup tables.
        app_IniSetup()
        '
        '********************************************************************************************************************
        ' Wi-Fi Library init
        gstrDbgLog = "WiFi library init..."
        io_DebugString(gstrDbgLog, False)
        fSplash.lblMsg.Text = gstrDbgLog
        fSplash.lblMsg.Refresh()
        ' The Wi-Fi DLL counts as present only when its file version can be read. The whole Wi-Fi
        ' block depends on this check alone.
        mVersion = ce_GetFileVersion(App.strPath & "1234WFlib.dll")
        If Not IsNothing(mVersion) Then
            Dim sTEMP As String = Nothing
            gstrDbgLog = "WiFi Lib Rel. " & mVersion.Major.ToString & "." & mVersion.Minor.ToString & "." & mVersion.Build.ToString & "." & mVersion.Revision.ToString
            io_DebugString(gstrDbgLog, False)
            fSplash.lblMsg.Text = gstrDbgLog
            fSplash.lblMsg.Refresh()
            ' Set callback function and register to callbacks notification
            objWFcb = New WF_READVALUES(AddressOf WF_Callback)
            intWFParam = WF_SetCallBack(objWFcb)

            ' Two 256-character NUL-filled buffers that the native call writes into. The text is
            ' later cut at the first NUL.
            strCardName = New String(ChrW(0), 256)
            sTEMP = New String(ChrW(0), 256)
            ' The status decides what is kept. Below 0 leaves "(none)" for both values. 0 keeps
            ' only the card name. Above 0 also keeps the SSID and marks the unit connected.
            gintWFStatus = WF_GetCardConnectedSSID(strCardName, sTEMP)   '1 yes
            '
            gstrWFCardName = "(none)"
            gstrWFSSIDConnected = "(none)"
            gblnWFIsConnected = False
            If gintWFStatus >= 0 Then
                ' Takes the name up to the first NUL; for example, "WLAN1" followed by zeros gives
                ' "WLAN1".
                intWFParam = strCardName.IndexOf(ChrW(0))
                gstrWFCardName = strCardName.Substring(0, intWFParam)
                If gintWFStatus > 0 Then
                    intWFParam = sTEMP.IndexOf(ChrW(0))
                    gstrWFSSIDConnected = sTEMP.Substring(0, intWFParam)
                    gblnWFIsConnected = True
                End If
            End If
            ' The pause after this block is 1000 ms when the Wi-Fi DLL is present and 2000 ms when
            ' it is not.
            intWFParam = 1000
            gblnWIFIDllPresent = True
        Else
            gstrDbgLog = "WiFi Dll Not Present"
            io_DebugString(gstrDbgLog, False)
            fSplash.lblMsg.Text = gstrDbgLog
            fSplash.lblMsg.Refresh()
            intWFParam = 2000
            gblnWIFIDllPresent = False
        End If
        Thread.Sleep(intWFParam)


        '
        ' create cfg if not exists
        gstrNfIni = App.strPath & "R1234YFapp.ini"
        ' Writes a default application ini on first start, so app_ReadIniValues and the checksum
        ' code always have a file to read.
        If Not System.IO.File.Exists(gstrNfIni) Then
            app_IniRewriteDefaultVals(gstrNfIni)
            gstrDbgLog = "write default configuration"
            io_DebugString(gstrDbgLog, False)
            fSplash.lblMsg.Text = gstrDbgLog
            fSplash.lblMsg.Refresh()
            intNQA = 2000
            intNQA = 50
            Thread.Sleep(intNQA)
        End If
        gstrDbgLog = "library init..."
        io_DebugString(gstrDbgLog, False)
        fSplash.lblMsg.Text = gstrDbgLog
        fSplash.lblMsg.Refresh()
        ' Loads the I/O library and fills the major and minor version globals. A returned handle
        ' equal to 1 is treated as failure below.
        mDll = io_InitLibrary(0, gintVerMajor, gintVerMinor)
        intNQA = 2000
        intNQA = 50
        Thread.Sleep(intNQA)
        ' On failure gstrRelDll keeps whatever value it had before; only a message is shown and
        ' start-up continues.
        mVersion = ce_GetFileVersion(App.strPath & "1234YFlib.dll")
        If Not IsNothing(mVersion) Then
            gstrRelDll = "Rel. " & mVersion.Major.ToString & "." & mVersion.Minor.ToString & "." & mVersion.Build.ToString & "." & mVersion.Revision.ToString
        Else
            gstrDbgLog = "Lib version ERROR"
            io_DebugString(gstrDbgLog, False)
            fSplash.lblMsg.Text = gstrDbgLog
            fSplash.lblMsg.Refresh()
            intNQA = 1500
            intNQA = 50
            Thread.Sleep(intNQA)
        End If
        '
        If mDll <> &H1 Then
            gblnIoOk = True
            gstrDbgLog = "Digital Pot ..."
            io_DebugString(gstrDbgLog, False)
            fSplash.lblMsg.Text = gstrDbgLog
            fSplash.lblMsg.Refresh()
            ' Calibration runs only on a fresh start, meaning the gz file was missing, and only
            ' when no update files are waiting in the flash root.
            If (blnPowerFw = False) And (blnUpdatePresent = False) Then
                io_IoUtility(IOUTILITY.TARATURA_DIGITAL_POT, "", 2, 0, -1)
            End If
            gDigitalPot = GDPSTATUS.none
            ' rtc is preset to 0 and read back after the call. 0 maps to DATARARE, 1 maps to
            ' TARATO, and any other value leaves the status at none.
            rtc = 0
            io_IoUtility(IOUTILITY.DIGITAL_POT, "", 2, rtc, -1)
            If (rtc = 0) Then
                gDigitalPot = GDPSTATUS.DATARARE
            ElseIf (rtc = 1) Then
                gDigitalPot = GDPSTATUS.TARATO
            End If

            gstrDbgLog = "get serial number ..."
            io_DebugString(gstrDbgLog, False)
            fSplash.lblMsg.Text = gstrDbgLog
            fSplash.lblMsg.Refresh()
            gblnSNError = False
            ' The serial number is pre-filled with spaces, so an unread value still starts with a
            ' space and is caught by the check below.
            gstrSerialNumber = Space(13)
            ' ******** 29/11/2013  ********
            ReDim readBuffer(13)
            If (eepromGetSerialNumber(readBuffer) = True) Then
                gstrSerialNumber = System.Text.Encoding.ASCII.GetString(readBuffer, 0, 13)
                gstrSerialNumber = gstrSerialNumber.Replace(Chr(0), "")
            Else
                ' After the first failed read, up to four more reads are tried (res 0 to 3),
                ' stopping at the first success.
                For res = 0 To 3
                    If (eepromGetSerialNumber(readBuffer) = True) Then
                        gstrSerialNumber = System.Text.Encoding.ASCII.GetString(readBuffer, 0, 13)
                        gstrSerialNumber = gstrSerialNumber.Replace(Chr(0), "")
                        Exit For
                    End If
                Next
            End If
            ' An empty result (for example an all-zero buffer) or one starting with a space sets
            ' the error flag. Start-up then goes on with the text "SN ERROR".
            If (gstrSerialNumber = "") Or (gstrSerialNumber.StartsWith(" ")) Then
                gstrSerialNumber = "SN ERROR"
                gblnSNError = True
                gstrDbgLog = "Serial Number ERROR"
                io_DebugString(gstrDbgLog, False)
                fSplash.lblMsg.Text = gstrDbgLog
                fSplash.lblMsg.Refresh()
                intNQA = 1500
                intNQA = 50
                Thread.Sleep(intNQA)
            End If
            ' ******** 29/11/2013  ********
            gstrDbgLog = "Library read config ..."
            io_DebugString(gstrDbgLog, False)
            fSplash.lblMsg.Text = gstrDbgLog
            fSplash.lblMsg.Refresh()

            ' When update files are present, they are merged into the settings files first, and
            ' the configuration is read a second time so the library sees the merged values.
            res = io_Readconfiguration(0)
            If (blnUpdatePresent = True) Then
                RecoveryOldValues()
                io_Readconfiguration(0)
                vstrVers = app_ReadIni("\NANDFlash\ac\R1234YF_values.ini", "", IOSETUPVAL.bSDMemoryLOGVB.ToString)
                If vstrVers = "1.00" Then
                    gblnWriteLOGVB = True
                End If

            End If
            '
            gstrDbgLog = "library set I/O buffers..."
            io_DebugString(gstrDbgLog, False)
            fSplash.lblMsg.Text = gstrDbgLog
            fSplash.lblMsg.Refresh()

            ' adc
            For rtc = 0 To 12
                res = io_SetMemoryAdcVal(gauAdc(rtc), rtc)
                If res <> 0 Then io_DebugString(res, False)
            Next
            '
            ' impostazioni
            For rtc = 0 To 10
                res = io_SetMemoryDatVal(gauDat(rtc), rtc)
                If res <> 0 Then io_DebugString(res, False)
            Next
            '
            ' dati refrigerante
            For rtc = 0 To 5
                res = io_SetMemoryRefrigerantValues(gauRefrigerantDataValues(rtc), rtc)
                If res <> 0 Then io_DebugString(res, False)
            Next
            '
            gstrDbgLog = "check firmware " & io_getVersionPowerBoard() & " ..."
            io_DebugString(gstrDbgLog, False)
            fSplash.lblMsg.Text = gstrDbgLog
            fSplash.lblMsg.Refresh()
            intNQA = 500
            intNQA = 50
            Thread.Sleep(intNQA)

            intStep = 2
            strStep = ""
            strDataFileVers = ""
            blnProduzione = False
            ' intStep is preset to 2 and this call is made once before the programming loop.
            ' intFwTot and intFwVal come back from the library and drive the loop below.
            io_IoUtility(IOUTILITY.CHANGE_POWER_BOARD, "", intFwTot, intFwVal, intStep)
            '
            intNQA = 500
            intNQA = 50
            Thread.Sleep(intNQA)
            '
            Do
                ' Each pass asks the library for the next step. It returns the total and current
                ' counts, a step code, and the version digits in strStep. A step code of 0 ends
                ' the loop at once, meaning no programming is done.
                io_IoUtility(IOUTILITY.PROGRAM_POWER_BOARD_LOOP, strStep, intFwTot, intFwVal, intStep)
                gstrDbgLog = "+++ TOT:" & intFwTot & " val:" & intFwVal & " ret:" & intStep & " vers:" & strStep
                strDataFileVers = Mid(strStep, 1, 1) & "." & Mid(strStep, 2, 1) & "." & Mid(strStep, 3, 1) & "." & Mid(strStep, 4, 1)
                io_DebugString(gstrDbgLog, False)
                If intStep = 0 Then
                    '
                    app_ProgressBarSplash(False, PROGRESSTYP.SETUP, 0, 100)
                    fSplash.Refresh()
                    Exit Do
                Else
                    ' blnProduzione makes sure the progress bar setup and the "Programming"
                    ' message happen only on the first non-zero step.
                    If (blnProduzione = False) Then
                        app_ProgressBarSplash(True, PROGRESSTYP.SETUP, 0, intFwTot)
                        gstrDbgLog = "Programming new FW " & strDataFileVers & " ..."
                        io_DebugString(gstrDbgLog, False)
                        fSplash.lblMsg.Text = gstrDbgLog
                        fSplash.lblMsg.Refresh()
                        blnProduzione = True
                    End If
                    io_DebugString(gstrDbgLog, False)
                    app_ProgressBarSplash(True, PROGRESSTYP.VALUE, intFwVal, 100)
                    '
                    Thread.Sleep(300)
                    ' Programming counts as finished only when the current count reaches the total
                    ' and the step code is 1. The 2-second pause keeps the OK message visible.
                    If (intFwVal >= intFwTot) And (intStep = 1) Then
                        app_ProgressBarSplash(True, PROGRESSTYP.AUTOTERMINATE, 0, 100)
                        gstrDbgLog = "FW " & strDataFileVers & " programmed OK"
                        io_DebugString(gstrDbgLog, False)
                        fSplash.lblMsg.Text = gstrDbgLog
                        fSplash.lblMsg.Refresh()
                        Thread.Sleep(2000)
                        app_ProgressBarSplash(False, PROGRESSTYP.SETUP, 0, 100)
                        fSplash.Refresh()
                        Exit Do
                    End If
                    Application.DoEvents()
                    fSplash.Refresh()
                End If
            Loop

            gstrDbgLog = "init printer ..."
            io_DebugString(gstrDbgLog, False)
            fSplash.lblMsg.Text = gstrDbgLog
            fSplash.lblMsg.Refresh()
            Application.DoEvents()
            ' A printer failure is shown and logged, but it does not stop start-up.
            res = prn_Init()
            If res <> 0 Then
                gstrDbgLog = "init printer ERROR"
                io_DebugString(gstrDbgLog, False)
                fSplash.lblMsg.Text = gstrDbgLog
                fSplash.lblMsg.Refresh()
                Application.DoEvents()
                intNQA = 2500
                intNQA = 50
                Thread.Sleep(intNQA)
            End If
            '
            gstrDbgLog = "library setup thread ..."
            io_DebugString(gstrDbgLog, False)
            fSplash.lblMsg.Text = gstrDbgLog
            fSplash.lblMsg.Refresh()
            ' The last step of the hardware block. Its result is stored but not tested here.
            res = io_SetupMainThread(0)
        End If

        If File.Exists("\NandFlash\ac\logoIXTEVIO.bmp") Then
            gBmpIXTEVIOLogo = ce_GetBitmapFromFile(App.strPath & "logoIXTEVIO.bmp")
        End If


        gstrDbgLog = "load default values..."
        io_DebugString(gstrDbgLog, False)
        fSplash.lblMsg.Text = gstrDbgLog
        fSplash.lblMsg.Refresh()
        ' Fills gauIni. The keyboard, checksum and backlight steps below read their settings from
        ' it, so this call must stay before them.
        app_ReadIniValues()
        '
        gstrDbgLog = "set keyboard speed ..."
        io_DebugString(gstrDbgLog, False)
        fSplash.lblMsg.Text = gstrDbgLog
        fSplash.lblMsg.Refresh()
        ' Only the text "0" disables the fast keyboard setting; any other value enables it.
        If gauIni(INISETTINGS.NumEsc).Val <> "0" Then 'accettiamo solo KeyFast=1 eKeyFast=2 altrimnti disabilitiamo la modifica di KeyFast
            ce_RegistryKeyboard(True)
        Else
            ce_RegistryKeyboard(False)
        End If


        '
        intNQA = 500
        intNQA = 50
        Thread.Sleep(intNQA)
        ' A font failure is logged and shown, but start-up continues.
        If Not lng_SetFont(True) Then
            gstrDbgLog = "FONT error..."
            io_DebugString(gstrDbgLog, True)
            fSplash.lblMsg.Text = gstrDbgLog
            fSplash.lblMsg.Refresh()
            intNQA = 500
            intNQA = 50
            Thread.Sleep(intNQA)
        End If
        gstrDbgLog = "checksum control..."
        io_DebugString(gstrDbgLog, False)
        fSplash.lblMsg.Text = gstrDbgLog
        fSplash.lblMsg.Refresh()
        ' *********** 30/11/2010 ******************
        gblnChecksumError = False
        ' On first use (no stored checksum) or after an update, the checksum of the gz file is
        ' computed and stored. Otherwise it is compared as text, so a stored "51234" matches a
        ' computed 51234. A mismatch only sets gblnChecksumError and start-up continues.
        If (gauIni(INISETTINGS.CHECKSUM).Val = "") Or (blnUpdatePresent = True) Then
            gstrDbgLog = "checksum updating..."
            io_DebugString(gstrDbgLog, False)
            fSplash.lblMsg.Text = gstrDbgLog
            fSplash.lblMsg.Refresh()
            intNQA = 500
            Thread.Sleep(intNQA)
            res = app_FileChksum(App.strPath & "R1234YF_gz.ini")
            gauIni(INISETTINGS.CHECKSUM).Val = res
            app_IniWriteVal(INISETTINGS.CHECKSUM)
        Else
            res = app_FileChksum(App.strPath & "R1234YF_gz.ini")
            strToken = res
            If strToken <> gauIni(INISETTINGS.CHECKSUM).Val Then
                gstrDbgLog = "checksum ERROR"
                io_DebugString(gstrDbgLog, False)
                fSplash.lblMsg.Text = gstrDbgLog
                fSplash.lblMsg.Refresh()
                intNQA = 1500
                Thread.Sleep(intNQA)
                gblnChecksumError = True
            End If
        End If
        ' ***************************************

        ' *******************************
        If gblnIoOk Then
            '****
            gstrDbgLog = "get default data ..."
            io_DebugString(gstrDbgLog, False)
            fSplash.lblMsg.Text = gstrDbgLog
            fSplash.lblMsg.Refresh()
            Application.DoEvents()
            intNQA = 50
            Thread.Sleep(intNQA)
            ' *** LEGGERE IL FLAG MANUAL MODE  23/05/2012 ***
            io_GetData(TYPEDATA.SYSTEM, DATVAL.FLAGDYE, vDT, rtc)
            gblnDyeEnabled = IIf((vDT > 0.1), False, True)
            io_GetData(TYPEDATA.SYSTEM, DATVAL.FLAGOILINJECTION, vDT, rtc)
            gblnOilInEnable = IIf((vDT > 0.1), False, True)
            io_GetData(TYPEDATA.SYSTEM, DATVAL.FLAGOILOUT, vDT, rtc)
            gblnOilOutEnable = IIf((vDT > 0.1), False, True)
            io_GetData(TYPEDATA.SYSTEM, DATVAL.FLAGOILIN2, vDT, rtc)
            gblnOilIn2Enable = IIf((vDT > 0.1), False, True)
            io_GetData(TYPEDATA.SYSTEM, DATVAL.FLAGMANUAL_MODE, vDT, rtc)
            gblnManualOilDye = IIf((vDT > 0.1), True, False)
            ' *** Version IXTEVIO *** GetViewSeparator
            io_GetData(TYPEDATA.SYSTEM, DATVAL.FLAGSEPARATOR, vDT, rtc)
            gblnViewSeparator = IIf((vDT > 0.1), True, False)
            ' *** Version IXTEVIO *** GetViewSeparator
            ' *** version EU mono
            io_GetData(TYPEDATA.SYSTEM, DATVAL.FLAGREFRIGERANTTYPE, vDT, rtc)   'true = R134	false = R134A
            gblnRefrigerantType = IIf((vDT > 0.1), True, False)
            io_GetData(TYPEDATA.SYSTEM, DATVAL.FLAGSAEENABLE, vDT, rtc)
            gblnSAE = IIf((vDT > 0.1), True, False)
            '
            io_GetData(TYPEDATA.SYSTEM, DATVAL.DEBUG_MODE_PROC, vDT, rtc)
            gblnDebugModeProc = IIf((vDT > 0.1), True, False)
            '
            io_GetData(TYPEDATA.SYSTEM, DATVAL.FLAGTUVMODE, vDT, rtc)
            gblnTUVmode = IIf((vDT > 0.1), True, False)
            '
            io_GetData(TYPEDATA.SYSTEM, DATVAL.FLAGTUVPARAM, vDT, rtc)
            ' Stored as a number, not compared with a threshold; the Single is converted to
            ' Integer on assignment.
            gintTUVflag = vDT
            '
            io_GetData(TYPEDATA.SYSTEM, DATVAL.FLAGGAS_ANALYSER, vDT, rtc)
            gblnGasAnalyser = IIf((vDT > 0.1), True, False)
            io_GetData(TYPEDATA.SYSTEM, DATVAL.FLAGEXTERNALGASANALISYS, vDT, rtc)
            gblnGasAnalyserExternal = IIf((vDT > 0.1), True, False)
            '
            io_GetData(TYPEDATA.SYSTEM, DATVAL.FLAGOIL_TYPE, vDT, rtc)
            gblnOilType = IIf((vDT > 0.1), True, False)
            ' *** 30/11/2010 *** TEST CARICA ***
            io_GetData(TYPEDATA.SYSTEM, DATVAL.FLAGVDACHARGETEST, vDT, rtc)
            gblnVDAChargeTest = IIf((vDT > 0.1), True, False)
            ' *** Svuotamento tubi ***
            gblnStartupHoseClearing = False
            ' *** Eseguo il test della bottiglia TUV ***
            SetTUVTestBottle(False)
            io_GetData(TYPEDATA.SYSTEM, DATVAL.FLAGVINMODULEENABLE, vDT, rtc)
            gblnVinModuleEnable = IIf((vDT > 0.1), True, False)
            io_GetData(TYPEDATA.SYSTEM, DATVAL.SOFTWARE_MODULE_ENABLE, vDT, rtc)
            ' The warranty code flag is read only when the data store module is on; otherwise it
            ' is forced to False.
            DataStoreAccess.DataStoreEnabled = IIf((vDT > 0.1), True, False)
            If DataStoreAccess.DataStoreEnabled Then
                io_GetData(TYPEDATA.SYSTEM, DATVAL.WARRANTYCODE, vDT, rtc)
                DataStoreAccess.WarrantyCodeEnabled = IIf((vDT > 0.1), True, False)
            Else
                DataStoreAccess.WarrantyCodeEnabled = False
            End If
            io_GetData(TYPEDATA.SYSTEM, DATVAL.FLAGLANCONFIG, vDT, rtc)
            gblnLanConfigEnable = IIf((vDT > 0.1), True, False)
            ' *** Version EU *** SetNetworkEnable
            io_GetData(TYPEDATA.SYSTEM, DATVAL.FLAGUSAFEATURES, vDT, rtc)
            gblnAsanetwork = IIf((vDT > 0.1), True, False)
            io_GetData(TYPEDATA.SYSTEM, DATVAL.FLAGBTFUNCTIONENABLE, vDT, rtc)
            gblnBTFunctionEnable = IIf((vDT > 0.1), True, False)
            io_GetData(TYPEDATA.SYSTEM, DATVAL.FLAGBTMENÙENABLE, vDT, rtc)
            gblnBTmenu = IIf((vDT > 0.1), True, False)
            io_GetData(TYPEDATA.SYSTEM, DATVAL.FLAGWIFIMENÙENABLE, vDT, rtc)
            gblnWIFIMenu = IIf((vDT > 0.1), True, False)
            io_GetData(TYPEDATA.SYSTEM, DATVAL.FLAGCOREFUNCTION, vDT, rtc)
            gblnCOREMenu = IIf((vDT > 0.1), True, False)
            io_GetData(TYPEDATA.SYSTEM, DATVAL.CODE_REFERENCEID, vDT, rtc)
            ' The reference id and the tank dead space below are kept as raw values rather than
            ' flags.
            gcRefID = vDT
            ' *** Version EU *** SetNetworkEnable
            io_GetData(TYPEDATA.SYSTEM, DATVAL.FLAGCHARGEMAX15BAR, vDT, rtc)
            gblnChargeMax15Bar = IIf((vDT > 0.1), True, False)
            io_GetData(TYPEDATA.SYSTEM, DATVAL.FLAGTANKDEAD_SPACE, vDT, rtc)
            gTankDeadSpace = vDT
            io_GetData(TYPEDATA.SYSTEM, DATVAL.FLAGUNITCONFIGURATION, vDT, rtc)
            ' CInt rounds the value first, so 199.6 becomes 200 and selects PSA. Values without a
            ' case, such as 400 or 500, become OTHER.
            Select Case CInt(vDT)
                Case 100
                    gUnitConfiguration = UNITCONFIGRATION.MB
                Case 200
                    gUnitConfiguration = UNITCONFIGRATION.PSA
                Case 300
                    gUnitConfiguration = UNITCONFIGRATION.VW
                Case 600
                    gUnitConfiguration = UNITCONFIGRATION.CHRYSLER
                Case 700
                    gUnitConfiguration = UNITCONFIGRATION.OPEL_VAUXHALL
                Case 800
                    gUnitConfiguration = UNITCONFIGRATION.TESLA
                Case Else
                    gUnitConfiguration = UNITCONFIGRATION.OTHER
            End Select

            io_GetData(TYPEDATA.SYSTEM, DATVAL.FLAGCHARGEFINISHENABLE, vDT, rtc)
            gblnChargeFinishEnable = IIf((vDT > 0.1), True, False)
            io_GetData(TYPEDATA.SYSTEM, DATVAL.FLAGSAEREFRIGERANTINDENTIFIER, vDT, rtc)
            gblnSAERefrigerantIndentifier = IIf((vDT > 0.1), True, False)

            blnOkINISetup = False
            ' The returned Boolean only decides whether an error is logged. gblnUnitACActivated is
            ' passed in for the call to fill.
            blnOkINISetup = eepromIsProductRegistered(gblnUnitACActivated)
            If Not blnOkINISetup Then
                gstrDbgLog = "Error eepromIsProductRegistered"
                io_DebugString(gstrDbgLog, True)
                fSplash.lblMsg.Text = gstrDbgLog
                fSplash.lblMsg.Refresh()
                intNQA = 500
                Thread.Sleep(intNQA)

            End If
            '
            Dim blnAcError As Boolean = False
            ' When the serial number is reported obsolete together with an error, the unit is
            ' forced to activated, overriding the value read above.
            If eepromIsSerialNumberObsolete(blnAcError) Then
                If blnAcError Then
                    gblnUnitACActivated = True
                End If
            End If

            Dim myTactTimeSpan As SYSTEMTIME
            ' On failure, gOreSpan and gMinutiSpan keep their previous values.
            If Not eepromGetTimeSpan(myTactTimeSpan) Then
                gstrDbgLog = "Error eepromGetTimeSpan"
                io_DebugString(gstrDbgLog, True)
                fSplash.lblMsg.Text = gstrDbgLog
                fSplash.lblMsg.Refresh()
                intNQA = 500
                intNQA = 50
                Thread.Sleep(intNQA)

            Else
                gOreSpan = myTactTimeSpan.Hour
                gMinutiSpan = myTactTimeSpan.Minute

            End If
            '
            io_GetData(TYPEDATA.SYSTEM, DATVAL.PIN_COUNTER, vDT, rtc)
            ' Each tare slot is filled through the GBLTARAID mapping: PIN_COUNTER goes to slot B5,
            ' NOT_USED_TARAINT to B3, STSFEAL_TARA0 to B2, SHF_REF_TARA to B1 and DIGITAL_TARA_DT
            ' to B4.
            gauTare(GBLTARAID.TARA1EXT).sngTara = vDT
            io_GetData(TYPEDATA.SYSTEM, DATVAL.NOT_USED_TARAINT, vDT, rtc)
            gauTare(GBLTARAID.TARA1INT).sngTara = vDT
            io_GetData(TYPEDATA.SYSTEM, DATVAL.STSFEAL_TARA0, vDT, rtc)
            gauTare(GBLTARAID.TARA0).sngTara = vDT
            io_GetData(TYPEDATA.SYSTEM, DATVAL.SHF_REF_TARA, vDT, rtc)
            gauTare(GBLTARAID.REFRIGERANTE).sngTara = vDT
            io_GetData(TYPEDATA.SYSTEM, DATVAL.DIGITAL_TARA_DT, vDT, rtc)
            gauTare(GBLTARAID.NONE).sngTara = vDT

            '
            app_SetTaraturaLP(gblnSAE)
            '
            app_SetDataLibrary(gidMarket)
            '
            gstrDbgLog = "set backlight"
            io_DebugString(gstrDbgLog, True)
            fSplash.lblMsg.Text = gstrDbgLog
            fSplash.lblMsg.Refresh()
            intNQA = 50
            Thread.Sleep(intNQA)
            ' A non-numeric DAYNIGHT setting is replaced in memory by its default, and that
            ' default is then sent to the backlight. The file itself is not rewritten here.
            If app_IsNumericString(gauIni(INISETTINGS.DAYNIGHT).Val) Then
                intNQA = gauIni(INISETTINGS.DAYNIGHT).Val
            Else
                intNQA = gauIni(INISETTINGS.DAYNIGHT).ValDef
                gauIni(INISETTINGS.DAYNIGHT).Val = gauIni(INISETTINGS.DAYNIGHT).ValDef
            End If
            io_IoUtility(IOUTILITY.LCD_BACKLIGHT_SETUP, "", intNQA, -1, -1)
        End If
        gstrDbgLog = "load language..."
        io_DebugString(gstrDbgLog, False)
        fSplash.lblMsg.Text = gstrDbgLog
        fSplash.lblMsg.Refresh()
        ' Runs whether or not the library loaded, so the user interface always gets its language.
        lng_Init()
        '
        ' *** Version IXTEVIO *** All Combos
        gstrDbgLog = "db init..."
        ' The result of listing the databases becomes the online flag, and both selection flags
        ' start cleared.
        gblnDbOnLine = db_GetDBList()
        io_DebugString(gstrDbgLog, False)
        fSplash.lblMsg.Text = gstrDbgLog
        fSplash.lblMsg.Refresh()
        gblnDbAutoSelected = False
        gblnDbPersonalSelected = False
        '
        app_InitCliente()
        ' *** Version IXTEVIO *** All Combos
        '
        gPagp = PAG.init
        ' The page state is set before the controls and the main form are created.
        SetPag(PAG.init)
        '
        gstrDbgLog = "create ctls..."
        io_DebugString(gstrDbgLog, False)
        fSplash.lblMsg.Text = gstrDbgLog
        fSplash.lblMsg.Refresh()
        ' Controls are created before frmMain, which is built right after.
        app_CreateCtls()
        Application.DoEvents()
        '
        gstrDbgLog = "create windows..."
        io_DebugString(gstrDbgLog, False)
        fSplash.lblMsg.Text = gstrDbgLog
        fSplash.lblMsg.Refresh()
        fMain = New frmMain()
        ' The form's window exists from here on, as on the unit: a message box shown before the form runs
        ' (DataBaseAutoEnable) is then made on it.
        Dim hMain As IntPtr = fMain.Handle
        Application.DoEvents()
        '
        gstrDbgLog = "fullscreen..."
        io_DebugString(gstrDbgLog, False)
        fSplash.lblMsg.Text = gstrDbgLog
        fSplash.lblMsg.Refresh()

        ' Database repair: when a database file and a copy with "A" appended both exist, for
        ' example "clients.db" and "clients.dbA", the A copy replaces the main file and is then
        ' deleted. An A file on its own is left untouched.
        If Not IsNothing(gauDbIds) Then
            gstrDbgLog = "database unlock..."
            io_DebugString(gstrDbgLog, False)
            fSplash.lblMsg.Text = gstrDbgLog
            fSplash.lblMsg.Refresh()

            ' ***************** CANCELLAZIONE DATABASE LOCKED **********************
            For res = 0 To gauDbIds.Length - 1
                If File.Exists(App.strPath & gauDbIds(res).strNf & "A") AndAlso File.Exists(App.strPath & gauDbIds(res).strNf) Then
                    ' correzione database recovery
                    File.Delete(App.strPath & gauDbIds(res).strNf)
                    File.Copy(App.strPath & gauDbIds(res).strNf & "A", App.strPath & gauDbIds(res).strNf, True)
                    File.Delete(App.strPath & gauDbIds(res).strNf & "A")
                End If
            Next
            ' ***************** CANCELLAZIONE DATABASE LOCKED **********************

            DataBaseAutoEnable()
        End If

        '

        gstrDbgLog = "Registering to CoWo..."
        io_DebugString(gstrDbgLog, False)
        fSplash.lblMsg.Text = gstrDbgLog
        fSplash.lblMsg.Refresh()
        app_LoadCoWoSettings()

        ' If parsing fails, the port stays 0. Field 1 of gstrCoWoConfig is the port; fields 0, 2
        ' and 3 go to the constructor as they are.
        Dim serverport As Integer = 0
        Try
            serverport = CInt(gstrCoWoConfig(1))
        Catch ex As Exception
        End Try

        ' The server object is always built with the "https" scheme, and its task types are
        ' registered straight after.
        gCowo = New CoWoServer("https", gstrCoWoConfig(0), serverport, gstrCoWoConfig(2), gstrCoWoConfig(3))
        If (Not gCowo Is Nothing) Then
            gCowo.RegisterTaskTypes()
        End If

        ' ***** full screen *****
        ce_FullScreenInit(App.intResX, App.intResY)
        ' Pumps pending messages between preparing full screen and switching it on.
        Application.DoEvents()
        ce_FullScreen(True)   ' attivo il full screen
        '***** Version IXTEVIO *** InsertCreateFileInfoUnit *****
        app_WriteInfoUnitFile()
        '***** Version IXTEVIO *** InsertCreateFileInfoUnit *****

        ' ***** Server Management *****
        Dim hWindow2 As IntPtr
        Dim hWindow As IntPtr = IntPtr.Zero
        ' A running window titled "Server 1234YF" is killed, followed by a 2-second wait, before
        ' its executable is replaced below.
        hWindow2 = FindWindow(hWindow, "Server 1234YF")
        If Not hWindow2 = 0 Then
            KillProcessbyWindowName("Server 1234YF")
            gstrDbgLog = "closing Server 1234YF"
            io_DebugString(gstrDbgLog, False)
            fSplash.lblMsg.Text = gstrDbgLog
            fSplash.lblMsg.Refresh()
            Application.DoEvents()
            intNQA = 2000
            Thread.Sleep(intNQA)
            Application.DoEvents()
        End If
        ' Makes sure the server folder exists before the configuration file and the executable are
        ' copied into it.
        If Not Directory.Exists("\Server\") Then
            Directory.CreateDirectory("\Server\")
        End If
        If File.Exists("\NANDFlash\ac\FEC1.cfg") Then
            File.Copy("\NANDFlash\ac\FEC1.cfg", "\Server\FEC1.cfg", True)
        End If
        app_controlServerCFG_file()

        Dim sServerFileName As String = "\Server\SERVER_1234YF.exe"
        ' The server executable and its two DLLs are copied together. Any copy failure is only
        ' traced, and start-up continues.
        If File.Exists("\NANDFlash\ac\SERVER_1234YF.exe") Then
            Try
                File.Copy("\NANDFlash\ac\SERVER_1234YF.exe", sServerFileName, True)
                File.Copy("\NANDFlash\ac\Rebex.Common.dll", "\Server\Rebex.Common.dll", True)
                File.Copy("\NANDFlash\ac\Rebex.Networking.dll", "\Server\Rebex.Networking.dll", True)
            Catch ex As Exception
                Trace.WriteLine("Error copying server_1234yf.exe: " & ex.Message)
            End Try
        End If
        ' The server is started only when the source file exists in flash and the copy exists in
        ' the server folder.
        If File.Exists("\NANDFlash\ac\SERVER_1234YF.exe") And File.Exists(sServerFileName) Then
            Dim myStart As New ProcessStartInfo
            myStart.WorkingDirectory = "\Server\"
            myStart.FileName = sServerFileName
            myStart.UseShellExecute = True
            Process.Start(myStart)
        End If
        ' ***** Server Management *****
        '********************************************************************************************************************
        ' ***** avvio dei threads che gestiscono elettrovalvole e stampante *****

        rtc = io_InitThreadIO(0)
        ' The main form runs only when the library loaded and the I/O thread set-up returned a
        ' non-zero value. Otherwise a message stays up for 5 seconds and shutdown follows
        ' directly.
        If gblnIoOk And rtc Then
            gstrDbgLog = "start application"
            io_DebugString(gstrDbgLog, False)
            fSplash.lblMsg.Text = gstrDbgLog
            fSplash.lblMsg.Refresh()
            Application.DoEvents()
            ' Blocks until the main form closes. Everything below is shutdown.
            Application.Run(fMain)
        Else
            fSplash.Refresh()
            Application.DoEvents()
            gstrDbgLog = "Application doesn't run"
            io_DebugString(gstrDbgLog, False)
            fSplash.lblMsg.Text = gstrDbgLog
            fSplash.lblMsg.Refresh()
            Application.DoEvents()
            intNQA = 5000
            Thread.Sleep(intNQA)
        End If


        gstrDbgLog = "Unload language..."
        io_DebugString(gstrDbgLog, False)
        ' The language is unloaded and full screen is turned off whatever value gShutDown holds.
        lng_UnLoadLanguage()

        gstrDbgLog = "Fullscreen (off)"
        io_DebugString(gstrDbgLog, False)
        ce_FullScreen(False)
        intNQA = 1000
        Thread.Sleep(intNQA)
        '

        '******* Recupero  il valore della variabile di stato dello shut down *****
        Select Case gShutDown
            ' Only NORMAL and UPDATE are handled; any other value ends without a final message.
            Case SHUTDOWN.NORMAL
                gstrDbgLog = "End application"
                io_DebugString(gstrDbgLog, False)
            Case SHUTDOWN.UPDATE
                ' Shows a fresh splash, which waits again for its flag, then starts the launcher
                ' and allows it 5 seconds before main returns.
                goSplash()
                Application.DoEvents()
                '
                gstrDbgLog = "Restart for update"
                io_DebugString(gstrDbgLog, False)
                fSplash.lblMsg.Text = gstrDbgLog
                fSplash.lblMsg.Refresh()
                Process.Start("\Windows\launch.exe", "")
                Thread.Sleep(5000)
        End Select

        io_DebugString("FINE......................", False)
        io_DebugString("", False)

    End Sub
#End Region
#Region "Eccezioni"
    ''' <summary>
    ''' Handles every unhandled exception in the domain: it builds the message, logs it and shows
    ''' it. If anything inside that fails, it logs a fatal message, shows a second box, and the
    ''' Finally always calls Application.Exit.
    ''' </summary>
    Public Sub Application_EccezioniNonGestite(ByVal sender As Object, ByVal e As UnhandledExceptionEventArgs)

        Dim ciccio As DialogResult
        Try

            ' {0} is a carriage return, which puts blank lines between the header and the
            ' exception text.
            gstrDbgLog = String.Format("EX!An error has occurred:{0}{0}{1}{0}{0}{2}", vbCr, e.ExceptionObject.ToString(), e.ExceptionObject.ToString)

            io_DebugString(gstrDbgLog, True)

            ciccio = MessageBox.Show(gstrDbgLog, App.strName, MessageBoxButtons.OK, _
                            MessageBoxIcon.Asterisk, MessageBoxDefaultButton.Button1)

            If ciccio = System.Windows.Forms.DialogResult.Abort Then
                Application.Exit()
            End If
        Catch
            Try
                gstrDbgLog = "EX! FATAL ERROR"
                'Log the error
                io_DebugString(gstrDbgLog, False)


                'Notify the user that the program will be terminated.
                MessageBox.Show("The application will be terminated", "Fatal Error", MessageBoxButtons.OK, _
                MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)
            Finally
                'Terminate things
                Application.Exit()
            End Try
        End Try
    End Sub
    '*** 27-08-2014 ***
    Private Sub RecoveryOldValues()
        ' Merges values from files in the flash root into the settings files in the application
        ' folder, in two passes (*.ini first, then *.iniupd). Files are matched by name without
        ' extension. It then copies any other leftover file across and empties the flash root. The
        ' splash colour shows progress: yellow at start, yellow-green for a recovery pass with
        ' files, orange for an update pass.
        Dim vstrFilesUpdate() As String
        Dim ii, jj As Integer
        Dim vString, vstringFromIni As String
        Dim vstrCurrentFNF As String
        Dim vstrWildChar As String
        Dim vstrUpdateFNF() As String
        Dim vstrCurrentFile() As String
        Dim blnUpdate As Boolean
        ' ***** 04/12/2014 *****
        Dim vuValue As Integer
        Dim vuIniKey As GINIKEY
        Dim vuValueSetupIO As IOSETUPVAL
        Dim vuValueADC As ADCVAL
        Dim IniUpdate As INIUPDATE
        '
        ' ***** 04/12/2014 *****
        fSplash.BackColor = Color.Yellow
        fSplash.lblMsg.BackColor = Color.Yellow
        fSplash.Refresh()
        IniUpdate = INIUPDATE.RECOVERY
        Do
            vstrWildChar = ""  '
            Select Case IniUpdate
                Case INIUPDATE.RECOVERY
                    vstrWildChar = "*.ini"   '
                Case INIUPDATE.UPDATE
                    vstrWildChar = "*.iniupd"    '
            End Select
            ' A pass does any merging only when it finds at least one file of its pattern in the
            ' flash root and at least one .ini file in the application folder.
            vstrUpdateFNF = Directory.GetFiles("\NANDFlash\", vstrWildChar)   '
            vstrCurrentFile = Directory.GetFiles(App.strPath, "*.ini")
            If (vstrUpdateFNF.Length > 0) And (vstrCurrentFile.Length > 0) Then  '
                Select Case IniUpdate
                    Case INIUPDATE.RECOVERY
                        fSplash.BackColor = Color.YellowGreen
                        fSplash.lblMsg.BackColor = Color.YellowGreen
                        fSplash.Refresh()
                    Case INIUPDATE.UPDATE
                        fSplash.BackColor = Color.Orange
                        fSplash.lblMsg.BackColor = Color.Orange
                        fSplash.Refresh()
                End Select
                '
                For ii = 0 To vstrCurrentFile.Length - 1
                    For jj = 0 To vstrUpdateFNF.Length - 1
                        '
                        vstrCurrentFNF = Path.GetFileNameWithoutExtension(vstrUpdateFNF(jj))   '
                        vString = Path.GetFileNameWithoutExtension(vstrCurrentFile(ii))   '
                        blnUpdate = False
                        If vString.ToUpper = vstrCurrentFNF.ToUpper Then   '
                            blnUpdate = False

                            ' ***** verifucare quale tipo di file *****
                            ' **** 14 aprile 2015 ****
                            For vuValue = 0 To 38
                                vuIniKey = CType(vuValue, GINIKEY)
                                ' ***** 04/12/2014 *****
                                vstringFromIni = app_IniGetVal(vuIniKey, vstrUpdateFNF(jj))
                                If vstringFromIni <> "" Then
                                    gstrDbgLog = IIf(IniUpdate = INIUPDATE.RECOVERY, "preserve ", "update ") & vuIniKey.ToString & " " & vstringFromIni
                                    io_DebugString(gstrDbgLog, False)
                                    fSplash.lblMsg.Text = gstrDbgLog
                                    fSplash.lblMsg.Refresh()
                                    Thread.Sleep(150)
                                    blnUpdate = True
                                    ' Only the key is passed here. Unlike the two groups below,
                                    ' the target file is not given, so it is chosen inside
                                    ' app_IniWriteVal.
                                    app_IniWriteVal(vuIniKey)
                                End If
                            Next
                            ' ***** 14 aprile 2015 *****
                            If blnUpdate = False Then
                                For vuValue = 0 To 133
                                    vuValueSetupIO = CType(vuValue, IOSETUPVAL)
                                    ' ***** 04/12/2014 *****
                                    vstringFromIni = app_IniGetValGeneral(vuValueSetupIO.ToString, vstrUpdateFNF(jj))
                                    If vstringFromIni <> "" Then
                                        gstrDbgLog = IIf(IniUpdate = INIUPDATE.RECOVERY, "preserve ", "update ") & vuValueSetupIO.ToString & " " & vstringFromIni
                                        io_DebugString(gstrDbgLog, False)
                                        fSplash.lblMsg.Text = gstrDbgLog
                                        fSplash.lblMsg.Refresh()
                                        Thread.Sleep(150)
                                        blnUpdate = True
                                        app_IniWriteValGeneral(vuValueSetupIO.ToString, vstringFromIni, vstrCurrentFile(ii))
                                    End If
                                Next
                            End If
                            ' ***** 04/12/2014 *****
                            If blnUpdate = False Then
                                For vuValue = 0 To 12
                                    vuValueADC = CType(vuValue, ADCVAL)
                                    ' ***** 04/12/2014 *****
                                    vstringFromIni = app_IniGetValGeneral(vuValueADC.ToString, vstrUpdateFNF(jj))
                                    If vstringFromIni <> "" Then
                                        gstrDbgLog = IIf(IniUpdate = INIUPDATE.RECOVERY, "preserve ", "update ") & vuValueADC.ToString & " " & vstringFromIni
                                        io_DebugString(gstrDbgLog, False)
                                        fSplash.lblMsg.Text = gstrDbgLog
                                        fSplash.lblMsg.Refresh()
                                        Thread.Sleep(150)
                                        blnUpdate = True
                                        app_IniWriteValGeneral(vuValueADC.ToString, vstringFromIni, vstrCurrentFile(ii))
                                    End If
                                Next
                            End If
                        End If
                        ' Once a current file has taken values from one update file, the remaining
                        ' update files are skipped for it. Only the inner loop is left.
                        If blnUpdate Then
                            Exit For
                        End If
                    Next
                Next
            End If
            'Porting in Windows CE 6 Emulator
            If File.Exists("\NANDFlash\R1234YF_prod.ini") Then
                File.Copy("\NANDFlash\R1234YF_prod.ini", App.strPath & "R1234YF_prod.ini", True)
            End If
            ' Only files of this pass's pattern that have a counterpart in the application folder
            ' are deleted here. The others are left for the restore loop below.
            If vstrUpdateFNF.Length > 0 Then
                ' A pass deletes only its own files that have a matching .ini in the application
                ' folder. The others are left for the restore loop.
                For ii = 0 To vstrUpdateFNF.Length - 1
                    If File.Exists(App.strPath & Path.GetFileNameWithoutExtension(vstrUpdateFNF(ii)) & ".ini") Then
                        File.Delete(vstrUpdateFNF(ii))
                    End If
                Next
            End If
            ' Advancing the enum ends the loop after the UPDATE pass.
            IniUpdate += 1
        Loop While IniUpdate <= INIUPDATE.UPDATE

        'Porting in Windows CE 6 Emulator
        vstrFilesUpdate = Directory.GetFiles("\NANDFlash\", "*.*")
        For ii = 0 To vstrFilesUpdate.Length - 1
            vstringFromIni = Path.GetFileName(vstrFilesUpdate(ii))
            If Not File.Exists(App.strPath & vstringFromIni) Then
                gstrDbgLog = "restore file  " & vstringFromIni
                io_DebugString(gstrDbgLog, False)
                fSplash.lblMsg.Text = gstrDbgLog
                fSplash.lblMsg.Refresh()
                Thread.Sleep(500)
                File.Copy(vstrFilesUpdate(ii), App.strPath & vstringFromIni, True)
            End If
            File.Delete(vstrFilesUpdate(ii))
        Next
    End Sub
    '*** 27-08-2014 ***
#End Region
End Module

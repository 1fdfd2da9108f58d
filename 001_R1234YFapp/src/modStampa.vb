' Drives a receipt printer through the native 1234YFlib.dll and builds the service tickets printed
' on it. Callers queue lines with prn_AddLine, each a ModePrn flag set plus its text, then call
' prn_Print, which sets a code page from the current language, starts printing and polls the
' printer status while showing wait or error messages. Module-level flags let each accepted line
' also be appended to a dump file, or go only there with the native add and print calls skipped;
' prn_FilePrint later replays that file through prn_AddLine and prints it. prn_Init runs first: it
' clears the dump file and flags, opens the library and records whether the printer reports the
' mPLUS2 model. The ticket builders only queue lines, except prn_PrintSavedReport, which may also
' print.
Imports System
Imports System.IO
Imports StoreDataModule

Module modStampa

    ''' <summary>Return value of the eacPrn* calls when they succeed.</summary>
    Private Const ERR_SUCCESS As Int32 = 0

    Private Declare Function eacPrnInit Lib "1234YFlib.dll" () As Boolean
    Declare Function eacPrnClose Lib "1234YFlib.dll" () As Boolean

    ''' <summary>
    ''' Bit flags combined with Or into the FormatLine argument; for example PRN_24COL Or
    ''' PRN_DOUBLE_H gives &amp;H9. PRN_IMAGE_PATH lines carry a file path as their text, as the
    ''' header logo does.
    ''' </summary>
    Public Enum ModePrn
        PRN_NORMAL = &H0
        PRN_DOUBLE_H = &H1
        PRN_DOUBLE_W = &H2
        PRN_EXPANDED = &H4
        PRN_24COL = &H8
        PRN_40COL = &H10
        PRN_42COL = &H20
        PRN_IMAGE_PATH = &H40
        PRN_LF = &H80
        PRN_RESET = &H8000
    End Enum
    ' The line's text only goes to the printer: passed as a plain string, since Mono cannot copy a text
    ' with accented letters back into a VB ByVal String (the test pages and the tickets hold such texts).
    Declare Function eacPrnAddLine Lib "1234YFlib.dll" (ByVal FormatLine As UInt16, <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPStr)> ByVal strLine As String) As Int32
    Declare Function eacPrnPrint Lib "1234YFlib.dll" () As Int32
    Declare Function eacPrnStatus Lib "1234YFlib.dll" () As Int32
    Declare Function eacPrnPrinterId Lib "1234YFlib.dll" () As Int32
    Declare Function eacPrnProgram Lib "1234YFlib.dll" (ByVal strFileFW As String) As Int32


    ''' <summary>
    ''' Relative path of the dump file. dumpLine2File writes three lines per entry and prn_FilePrint
    ''' reads them back in threes, so both must keep the same layout.
    ''' </summary>
    Public Const PRN_DUMP_FILE_PATH_NAME As String = "NANDFlash\ac\prnsaved.txt"
    Dim fs As FileStream


    'Default to mPLUS2 printer
    Public gPrinter_mPLUS2 As Boolean = True
    Public gNfBitmapStampa As String

    ''' <summary>
    ''' Values that eacPrnPrinterId results are compared with; prn_Printer_ID returns
    ''' STSID_UNDETERMINED_MODEL when the call throws.
    ''' </summary>
    Public Const STSID_UNDETERMINED_MODEL As Byte = 0
    Public Const STSID_UNKNOWN_MODEL As Byte = 1
    Public Const STSID_MiniPLUS As Byte = 2
    Public Const STSID_mPLUS2 As Byte = 3

    Declare Function eacPrnSetCodepage Lib "1234YFlib.dll" (ByVal cp As UInt16) As Int32
    Declare Function eacPrnSelectPrinterCodePage Lib "1234YFlib.dll" (ByVal CodePage As Byte) As Int32
    ''' <summary>
    ''' Byte arguments for eacPrnSelectPrinterCodePage. prn_Print does not use them; it passes the
    ''' plain code page number to eacPrnSetCodepage.
    ''' </summary>
    Public Const PRINTER_CP_SELECT_1250 As Byte = 45
    Public Const PRINTER_CP_SELECT_1251 As Byte = 46
    Public Const PRINTER_CP_SELECT_1252 As Byte = 16
    Public Const PRINTER_CP_SELECT_1253 As Byte = 47
    Public Const PRINTER_CP_SELECT_1254 As Byte = 48
    Public Const PRINTER_CP_SELECT_1255 As Byte = 49
    Public Const PRINTER_CP_SELECT_1256 As Byte = 50
    Public Const PRINTER_CP_SELECT_936 As Byte = 100
    Public Const PRINTER_CP_SELECT_949 As Byte = 101
    Public Const PRINTER_CP_SELECT_932 As Byte = 103
    Public Const PRINTER_CP_SELECT_864 As Byte = 37
    Public Const PRINTER_CP_SELECT_865 As Byte = 5
    Public Const PRINTER_CP_SELECT_866 As Byte = 17



    ''' <summary>
    ''' Status bits returned by eacPrnStatus and tested one at a time with And in prn_Print; a value
    ''' of zero means idle.
    ''' </summary>
    Private Const PRN_STS_IDLE As Integer = 0
    Private Const PRN_STS_PRINTING As Integer = 1
    Private Const PRN_STS_NOPAPER As Integer = 2
    Private Const PRN_STS_ERROR_SENSOR As Integer = 4
    Private Const PRN_STS_ERROR_OVER_TEMPERATURE As Integer = 8
    Private Const PRN_STS_ERROR_OVER_SUPPLY As Integer = 16
    Private Const PRN_STS_ERROR As Integer = 32

    Public Const PRINTER_EMULATION_MODE_UNDETERMINED As Byte = 0
    Public Const PRINTER_EMULATION_MODE_MiniPLUS As Byte = 1
    Public Const PRINTER_EMULATION_MODE_POS As Byte = 2

    ''' <summary>
    ''' Twenty-four dots, printed in place of an empty customer or vehicle field.
    ''' </summary>
    Private Const LINEPUNT24 As String = "........................"

    ''' <summary>
    ''' bDump2File appends each accepted line to the dump file; bExclusiveDump2File also skips the
    ''' native add and print calls; bPrintFromFile is set during replay so replayed lines are not
    ''' appended to the file being read.
    ''' </summary>
    Private bDump2File As Boolean = False
    Private bExclusiveDump2File As Boolean = False
    Private bPrintFromFile As Boolean = False

    Public Sub prn_2FileEnabled(ByVal enable As Boolean)

        ' The file is deleted only when dumping goes from off to on, so enabling twice keeps the
        ' lines already saved. A failed delete is only logged.
        If (enable) And (Not bDump2File) Then
            Try
                File.Delete(PRN_DUMP_FILE_PATH_NAME)
            Catch ex As Exception
                gstrDbgLog = "EX! prn_2FileEnabled() Error " & Err.Number & ControlChars.CrLf & Err.Description
                io_DebugString(gstrDbgLog, False)

            End Try
        End If

        bDump2File = enable

    End Sub

    Public Sub prn_Exclusive2FileEnabled(ByVal enable As Boolean)
        ' Deletion is keyed on the exclusive flag, so switching from plain dumping to exclusive
        ' mode still starts a new file.
        If (enable) And (Not bExclusiveDump2File) Then
            Try
                File.Delete(PRN_DUMP_FILE_PATH_NAME)
            Catch ex As Exception
                gstrDbgLog = "EX! prn_Exclusive2FileEnabled() Error " & Err.Number & ControlChars.CrLf & Err.Description
                io_DebugString(gstrDbgLog, False)

            End Try
        End If

        ' Both flags take the same value, so disabling exclusive mode also turns plain dumping
        ' off.
        bDump2File = enable
        bExclusiveDump2File = enable

    End Sub

    Public Function prnFilePresent() As Boolean

        prnFilePresent = File.Exists(PRN_DUMP_FILE_PATH_NAME)

    End Function

    ''' <summary>
    ''' Appends one entry as three lines: the format number, the text, then a blank line when the
    ''' text has no Chr(10). A text containing Chr(10) supplies its own second part as the third
    ''' line; for example a PRN_24COL label and value joined by Chr(10) become "8", the label, then
    ''' the value. Nothing or an empty text writes two blank lines.
    ''' </summary>
    Public Sub dumpLine2File(ByVal formatLine As UInt16, ByVal strLine As String)

        Dim sWrt As StreamWriter = File.AppendText(PRN_DUMP_FILE_PATH_NAME)
        sWrt.WriteLine(formatLine.ToString())
        If (strLine Is Nothing) Or (strLine = String.Empty) Then
            sWrt.WriteLine("")
            sWrt.WriteLine("")
        Else
            sWrt.WriteLine(strLine)
            If (strLine.IndexOf(Chr(10)) < 0) Then        'Is there a second line ?
                sWrt.WriteLine("")
            End If
        End If
        ' The writer is opened and closed for every entry, so the file is complete on disk after
        ' each add.
        sWrt.Flush()
        sWrt.Close()

    End Sub

    Public Sub prn_FilePrint()


        Dim lineFormat As UInt16
        Dim lineStr As String
        Dim line2Str As String
        Dim finalStr As String

        If (Not File.Exists(PRN_DUMP_FILE_PATH_NAME)) Then
            Exit Sub
        End If

        ' Set before replay so prn_AddLine does not append lines back to the file while it is
        ' being read.
        bPrintFromFile = True

        Dim sRead As StreamReader = File.OpenText(PRN_DUMP_FILE_PATH_NAME)
        While sRead.Peek() >= 0
            Try
                lineStr = sRead.ReadLine()
                ' The first line of an entry is the format number, turned into UInt16 by implicit
                ' conversion; a non-numeric line throws and ends the replay.
                lineFormat = lineStr.ToString()
                lineStr = sRead.ReadLine()
                line2Str = sRead.ReadLine()
                ' An empty third line means a single-part text; otherwise both parts are joined
                ' with Chr(10) again, restoring what dumpLine2File split.
                If (line2Str = String.Empty) Then
                    finalStr = lineStr
                Else
                    finalStr = lineStr & Chr(10) & line2Str
                End If

                prn_AddLine(lineFormat, finalStr)

            Catch ex As Exception
                ' On any error the reader is closed, the error is logged and shown, and the loop
                ' is left; the lines queued before it are still printed below.
                sRead.Close()
                Dim errNumber As Int32 = Err.Number
                gstrDbgLog = "EX! prn_FilePrint() Error " & Err.Number & ControlChars.CrLf & Err.Description
                io_DebugString(gstrDbgLog, False)
                MessageBox.Show(gstrDbgLog)
                Exit While

            End Try

        End While
        sRead.Close()

        bPrintFromFile = False
        ' Runs after bPrintFromFile is cleared; in exclusive mode prn_Print only sets the code
        ' page and prints nothing.
        prn_Print()

    End Sub

    ''' <summary>
    ''' Returns ERR_SUCCESS, -1 when eacPrnInit returns False, or Err.Number on an exception. The
    ''' printer ID is read even after a failed init.
    ''' </summary>
    Function prn_Init() As Int32
        Dim iErr As Int32 = ERR_SUCCESS

        Try
            Dim res As Boolean

            ' The delete is the first step inside the Try, so if it throws, the flag resets,
            ' eacPrnInit and the model check are all skipped.
            File.Delete(PRN_DUMP_FILE_PATH_NAME)
            bPrintFromFile = False
            bExclusiveDump2File = False
            bDump2File = False

            res = eacPrnInit()

            If (Not res) Then
                iErr = -1
            End If

            ' Any ID other than STSID_mPLUS2, including the fallback returned when the ID call
            ' throws, clears gPrinter_mPLUS2.
            If (prn_Printer_ID() = STSID_mPLUS2) Then
                gPrinter_mPLUS2 = True
            Else
                gPrinter_mPLUS2 = False
            End If


        Catch ex As Exception

            iErr = Err.Number

            gstrDbgLog = "EX! prn_Init() Error " & Err.Number & ControlChars.CrLf & Err.Description
            io_DebugString(gstrDbgLog, False)
            MessageBox.Show(gstrDbgLog)

        End Try

        prn_Init = iErr

    End Function
    ''' <summary>
    ''' Same result convention as prn_Init: -1 when eacPrnClose returns False, Err.Number on an
    ''' exception.
    ''' </summary>
    Function prn_Close() As Int32

        Dim iErr As Int32 = ERR_SUCCESS


        Try
            Dim res As Boolean

            res = eacPrnClose()

            If (Not res) Then
                iErr = -1
            End If

        Catch ex As Exception

            iErr = Err.Number

            gstrDbgLog = "EX! prn_Close() Error " & Err.Number & ControlChars.CrLf & Err.Description
            io_DebugString(gstrDbgLog, False)
            MessageBox.Show(gstrDbgLog)

        End Try

        prn_Close = iErr

    End Function

    ''' <summary>
    ''' Returns the positive native result, or -1 when the native call returns zero or less or
    ''' throws. In exclusive mode the native call is skipped and result is set to 1, so the line
    ''' counts as accepted and is dumped.
    ''' </summary>
    Function prn_AddLine(ByVal FormatLine As UInt16, ByVal strLine As String) As Int32

        Dim result As Int32
        Dim dummy As Int32 = ERR_SUCCESS

        If (Not bExclusiveDump2File) Then
            Try
                result = eacPrnAddLine(FormatLine, strLine)
            Catch ex As Exception
                dummy = Err.Number
                result = -1
                gstrDbgLog = "EX! prn_AddLine() Error " & Err.Number & ControlChars.CrLf & Err.Description
                io_DebugString(gstrDbgLog, False)
                MessageBox.Show(gstrDbgLog)
            End Try
        Else
            result = 1                              'only dumping on file
        End If

        If (result <= 0) Then
            dummy = -1
        Else
            ' Only accepted lines are dumped, and never during replay from the file.
            If (bDump2File) And (Not bPrintFromFile) Then
                dumpLine2File(FormatLine, strLine)
            End If
            dummy = result
        End If

        prn_AddLine = dummy
    End Function

    ''' <summary>
    ''' Returns ERR_SUCCESS, also when a print is already running, or Err.Number on an exception.
    ''' The outcome of the print reaches the user only through the status messages, not through the
    ''' return value.
    ''' </summary>
    Function prn_Print() As Int32

        Dim prnStatus As Int32

        Dim iErr As Int32
        Dim iRetry As Int32 = 0
        Dim cp As Integer

        Dim prnStatusOld As Integer = -1
        ' Static guard kept across calls. Application.DoEvents in the polling loop lets UI events
        ' run, and a nested prn_Print during that time returns at once instead of starting a
        ' second print.
        Static printBusy As Object = False

        If printBusy = True Then
            Return ERR_SUCCESS
        Else
            'set codepage
            cp = 1252
            ' The code page follows the UI language; for example GR selects 1253 and PL selects
            ' 1250, while unlisted languages use 1252. It is set on every call, even in exclusive
            ' mode.
            Select Case modLingue.gidLngg
                Case modLingue.LNGG.GR
                    cp = 1253
                Case modLingue.LNGG.RU, modLingue.LNGG.BG
                    cp = 1251
                Case modLingue.LNGG.CR, modLingue.LNGG.RO, modLingue.LNGG.HU, modLingue.LNGG.CZ, modLingue.LNGG.PL, modLingue.LNGG.SL
                    cp = 1250
                Case modLingue.LNGG.TK
                    cp = 1254
                Case Else
                    cp = 1252
            End Select
            eacPrnSetCodepage(cp)

            iErr = ERR_SUCCESS
            Try
                If Not bExclusiveDump2File Then
                    printBusy = True

                    ' Its return value is ignored; completion is tracked only through prn_Status
                    ' below.
                    eacPrnPrint()


                    Do
                        prnStatus = prn_Status()
                        ' Branches are tested in order, so a status with both PRINTING and NOPAPER
                        ' set (3) counts as printing and polling goes on. A status with only
                        ' unknown bits matches no branch and also keeps polling.
                        If prnStatus = PRN_STS_IDLE Then
                            ' When gblnMsgBoxView is set, app_MsgBox is called with False before
                            ' each new message and again when the loop ends.
                            If gblnMsgBoxView Then app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")
                            Exit Do

                        ElseIf ((prnStatus And PRN_STS_PRINTING) <> 0) Then
                            ' The wait message is redrawn only when the status value changes, not
                            ' on every 50 ms pass.
                            If prnStatusOld <> prnStatus Then
                                If gblnMsgBoxView Then app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")
                                app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.Attendere), -1, False, "")
                            End If

                        ElseIf ((prnStatus And PRN_STS_NOPAPER) <> 0) Then
                            If gblnMsgBoxView Then app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")
                            app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.Controllare_carta), 2500, False, "")
                            Exit Do
                        ElseIf ((prnStatus And PRN_STS_ERROR_SENSOR) <> 0) Or ((prnStatus And PRN_STS_ERROR_OVER_TEMPERATURE) <> 0) Or ((prnStatus And PRN_STS_ERROR_OVER_SUPPLY) <> 0) Or ((prnStatus And PRN_STS_ERROR) <> 0) Then
                            If gblnMsgBoxView Then app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")
                            app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.Operazione_fallita), 2500, False, "")
                            Exit Do
                        End If

                        prnStatusOld = prnStatus


                        ' At 50 ms per pass and at most 2400 passes, the loop gives up after about
                        ' 120 seconds without a message of its own.
                        Application.DoEvents()
                        Threading.Thread.Sleep(50)
                        iRetry += 1
                    Loop Until iRetry >= 2400

                    If gblnMsgBoxView Then app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")
                    ' Cleared on both the normal and the exception path, so later prints are not
                    ' blocked.
                    printBusy = False
                End If

            Catch ex As Exception

                iErr = Err.Number
                printBusy = False

                gstrDbgLog = "EX! prn_Print() Error " & Err.Number & ControlChars.CrLf & Err.Description
                io_DebugString(gstrDbgLog, False)
                MessageBox.Show(gstrDbgLog)

            End Try
            prn_Print = iErr
        End If
    End Function

    ''' <summary>
    ''' Returns the raw eacPrnStatus bits. On an exception prnSts keeps its default 0, which
    ''' prn_Print reads as idle, ending its loop.
    ''' </summary>
    Function prn_Status() As Int32
        Dim retVal As Int32
        Dim prnSts As Int32
        Dim iErr As Int32 = ERR_SUCCESS


        Try
            prnSts = eacPrnStatus()

        Catch ex As Exception


            iErr = Err.Number

            gstrDbgLog = "EX! prn_Status() Error " & Err.Number & ControlChars.CrLf & Err.Description
            io_DebugString(gstrDbgLog, False)
            MessageBox.Show(gstrDbgLog)
        End Try
        retVal = prnSts


        'return value
        prn_Status = retVal
    End Function

    ''' <summary>
    ''' Returns the raw eacPrnPrinterId value, or STSID_UNDETERMINED_MODEL when the call throws;
    ''' that error is logged without a message box.
    ''' </summary>
    Function prn_Printer_ID() As Int32
        Dim iErr As Int32 = ERR_SUCCESS
        Dim retVal As Int32 = 0
        Dim tmpTimeStamp As Int32

        Try
            retVal = eacPrnPrinterId()
        Catch ex As Exception

            iErr = Err.Number

            gstrDbgLog = "EX! prn_Printer_ID() Error " & Err.Number & ControlChars.CrLf & Err.Description
            io_DebugString(gstrDbgLog, False)

            'Check os time
            If app_GetOSTime(tmpTimeStamp) Then
                If tmpTimeStamp > 20151010 Then        'OS time invalid
                End If
            End If


            retVal = STSID_UNDETERMINED_MODEL


        End Try


        prn_Printer_ID = retVal

    End Function
    ''' <summary>
    ''' Queues the ticket header: optional logo, configured title lines, date and time, the garage
    ''' block and, when blnOperator is set, an operator block chosen by unit configuration. Always
    ''' returns ERR_SUCCESS, since prn_AddLine results are not checked.
    ''' </summary>
    Function prn_Intestazione(Optional ByVal blnLogo As Boolean = True, Optional ByVal blnOperator As Boolean = False) As Int32
        Dim iErr As Int32 = ERR_SUCCESS
        Dim strData As String
        Dim strOra As String


        ' In the PDF procedure the garage lines come from ggarageData, with Nothing fields turned
        ' into empty strings; otherwise gastrGarage keeps its current contents.
        If (gblnCoWoProcedurePDF) Then
            gastrGarage(0) = ggarageData.company
            gastrGarage(1) = ggarageData.address
            gastrGarage(2) = ggarageData.city
            gastrGarage(3) = ggarageData.phone
            gastrGarage(4) = ggarageData.fax
            gastrGarage(5) = ggarageData.email
            If ggarageData.company Is Nothing Then gastrGarage(0) = ""
            If ggarageData.address Is Nothing Then gastrGarage(1) = ""
            If ggarageData.city Is Nothing Then gastrGarage(2) = ""
            If ggarageData.phone Is Nothing Then gastrGarage(3) = ""
            If ggarageData.fax Is Nothing Then gastrGarage(4) = ""
            If ggarageData.email Is Nothing Then gastrGarage(5) = ""
        End If


        If blnLogo Then
            ' The logo is queued as a file path with PRN_IMAGE_PATH, and only if that file exists.
            If File.Exists(gstrNfBitmapPrinterLogo) Then
                prn_AddLine(ModePrn.PRN_IMAGE_PATH, gstrNfBitmapPrinterLogo)
            End If
        End If

        ' gauIni(35) is printed only for the MB configuration and gauIni(32) for every
        ' configuration, each only when not empty.
        Select Case gUnitConfiguration
            Case UNITCONFIGRATION.MB
                If gauIni(35).Val <> "" Then
                    prn_AddLine(ModePrn.PRN_DOUBLE_H Or ModePrn.PRN_DOUBLE_W, gauIni(35).Val)
                    prn_AddLine(ModePrn.PRN_LF, "1")
                End If
        End Select

        If gauIni(32).Val <> "" Then
            prn_AddLine(ModePrn.PRN_24COL, gauIni(32).Val)
            prn_AddLine(ModePrn.PRN_LF, "1")
        End If

        ' Day/month/year with two-digit padding; the year keeps all its digits, since 00 only sets
        ' a minimum width. For day 5 and month 3 the date starts with "05/03/".
        strData = String.Format("{0:00}/{1:00}/{2:00}", Now.Day, Now.Month, Now.Year)
        strOra = String.Format("{0:00}:{1:00}", Now.Hour, Now.Minute)

        ' US English puts the month first, giving "03/05/" for the same day, and takes the time
        ' from ToShortTimeString, so its format follows the current culture.
        If gidMetrica = GMETRICA.EN And gidMarket = GMARKET.USA Then
            strData = String.Format("{0:00}/{1:00}/{2:00}", Now.Month, Now.Day, Now.Year)
            strOra = Now.ToShortTimeString()
        End If

        ' Each of these sends label and value as one text split by Chr(10), the two-part form that
        ' dumpLine2File stores on two lines.
        prn_AddLine(ModePrn.PRN_24COL, lng_Gets(IDS.Data).ToUpper() & Chr(10) & strData)
        prn_AddLine(ModePrn.PRN_NORMAL, lng_Gets(IDS.Ora) & Chr(10) & strOra)
        prn_AddLine(ModePrn.PRN_LF, "2")


        prn_AddLine(ModePrn.PRN_NORMAL, lng_Gets(IDS.Garage).ToUpper())
        prn_AddLine(ModePrn.PRN_LF, "1")


        ' All six garage entries are queued, even when empty.
        prn_AddLine(ModePrn.PRN_NORMAL, gastrGarage(0))
        prn_AddLine(ModePrn.PRN_NORMAL, gastrGarage(1))
        prn_AddLine(ModePrn.PRN_NORMAL, gastrGarage(2))
        prn_AddLine(ModePrn.PRN_NORMAL, gastrGarage(3))
        prn_AddLine(ModePrn.PRN_NORMAL, gastrGarage(4))
        prn_AddLine(ModePrn.PRN_NORMAL, gastrGarage(5))


        If blnOperator Then
            ' PSA and OPEL_VAUXHALL queue the same operator block from gstrOperatore; other
            ' configurations print an operator only in the PDF procedure and only when
            ' gvehicleData.operator_ is set.
            Select Case gUnitConfiguration
                Case UNITCONFIGRATION.PSA
                    prn_AddLine(ModePrn.PRN_LF, "2")
                    prn_AddLine(ModePrn.PRN_24COL, lng_Gets(IDS.Unit_Operator).ToUpper())
                    prn_AddLine(ModePrn.PRN_24COL, gstrOperatore)
                    prn_AddLine(ModePrn.PRN_LF, "1")
                Case UNITCONFIGRATION.OPEL_VAUXHALL

                    prn_AddLine(ModePrn.PRN_LF, "2")
                    prn_AddLine(ModePrn.PRN_24COL, lng_Gets(IDS.Unit_Operator).ToUpper())
                    prn_AddLine(ModePrn.PRN_24COL, gstrOperatore)
                    prn_AddLine(ModePrn.PRN_LF, "1")
                Case Else

                    If (gblnCoWoProcedurePDF) Then
                        If gvehicleData.operator_ IsNot Nothing Then
                            prn_AddLine(ModePrn.PRN_24COL, lng_Gets(IDS.Operator_).ToUpper())
                            prn_AddLine(ModePrn.PRN_24COL, gvehicleData.operator_)
                        End If
                    End If
            End Select


        End If

        prn_Intestazione = iErr

    End Function


    ''' <summary>
    ''' Queues the vehicle block from gastrCliente, printing each empty field as LINEPUNT24. Always
    ''' returns ERR_SUCCESS.
    ''' </summary>
    Function prn_DatiVeicolo() As Int32
        Dim iErr As Int32 = ERR_SUCCESS
        Dim strDati As String

        If (gblnCoWoProcedurePDF) Then

            ' Nothing fields are replaced in gvehicleData itself, so the global keeps the empty
            ' strings after this call.
            If gvehicleData.name Is Nothing Then gvehicleData.name = ""
            If gvehicleData.surname Is Nothing Then gvehicleData.surname = ""
            If gvehicleData.make Is Nothing Then gvehicleData.make = ""
            If gvehicleData.model Is Nothing Then gvehicleData.model = ""
            If gvehicleData.plate Is Nothing Then gvehicleData.plate = ""


            ' Name and surname are joined with a space, so this entry is at least " " and never
            ' falls back to the dots. gastrCliente(5), printed under the VIN label, is not set
            ' here and keeps its current value.
            gastrCliente(0) = gvehicleData.name + " " + gvehicleData.surname          'Customer Name
            gastrCliente(1) = gvehicleData.make              'Car Make
            gastrCliente(2) = gvehicleData.model             'Car Model
            gastrCliente(3) = gvehicleData.plate             'Car Number plate
            gastrCliente(4) = gvehicleData.km                'Mileage
        End If

        prn_AddLine(ModePrn.PRN_LF, "2")
        prn_AddLine(ModePrn.PRN_NORMAL, lng_Gets(IDS.Dati_veicolo).ToUpper())
        prn_AddLine(ModePrn.PRN_LF, "1")
        prn_AddLine(ModePrn.PRN_NORMAL, lng_Gets(IDS.Cliente).ToUpper())
        strDati = IIf(gastrCliente(0) <> "", gastrCliente(0), LINEPUNT24)
        prn_AddLine(ModePrn.PRN_NORMAL, strDati)
        prn_AddLine(ModePrn.PRN_NORMAL, lng_Gets(IDS.Marca).ToUpper())
        strDati = IIf(gastrCliente(1) <> "", gastrCliente(1), LINEPUNT24)
        prn_AddLine(ModePrn.PRN_NORMAL, strDati)
        prn_AddLine(ModePrn.PRN_NORMAL, lng_Gets(IDS.Modello).ToUpper())
        strDati = IIf(gastrCliente(2) <> "", gastrCliente(2), LINEPUNT24)
        prn_AddLine(ModePrn.PRN_NORMAL, strDati)
        prn_AddLine(ModePrn.PRN_NORMAL, lng_Gets(IDS.Targa).ToUpper())
        strDati = IIf(gastrCliente(3) <> "", gastrCliente(3), LINEPUNT24)
        prn_AddLine(ModePrn.PRN_NORMAL, strDati)
        ' For TESLA with the personal database selected, the km and VIN blocks are replaced by one
        ' dotted line.
        If gUnitConfiguration = UNITCONFIGRATION.TESLA And gblnDbPersonalSelected Then
            strDati = LINEPUNT24
            prn_AddLine(ModePrn.PRN_NORMAL, strDati)
        Else
            prn_AddLine(ModePrn.PRN_NORMAL, lng_Gets(IDS.Km).ToUpper())
            strDati = IIf(gastrCliente(4) <> "", gastrCliente(4), LINEPUNT24)
            prn_AddLine(ModePrn.PRN_NORMAL, strDati)

            prn_AddLine(ModePrn.PRN_NORMAL, lng_Gets(IDS.VIN).ToUpper())
            strDati = IIf(gastrCliente(5) <> "", gastrCliente(5), LINEPUNT24)
            prn_AddLine(ModePrn.PRN_NORMAL, strDati)
        End If

        prn_DatiVeicolo = iErr
    End Function


    ''' <summary>
    ''' Passes the firmware file path to the native library and returns its result unchanged. Unlike
    ''' the other wrappers it has no exception handling, so an exception from the call reaches the
    ''' caller.
    ''' </summary>
    Function prn_Program(ByVal strFileFW As String) As Int32
        Dim retVal As Int32

        retVal = eacPrnProgram(strFileFW)


        prn_Program = retVal
    End Function

    ''' <summary>
    ''' Queues the reference-only notice in 40-column mode after a PRN_LF line.
    ''' </summary>
    Sub prn_Disclaimer()
        prn_AddLine(ModePrn.PRN_LF, "2")
        prn_AddLine(ModePrn.PRN_40COL, lng_Gets(IDS.Values_shown) & " " & lng_Gets(IDS.for_reference_only))
        prn_AddLine(ModePrn.PRN_40COL, lng_Gets(IDS.not_legal_for_trade))

    End Sub
    ''' <summary>
    ''' Queues one "label: value unit" line per measurement in reportData, each value formatted by
    ''' app_ValVideo for its dimension. The high-voltage line appears only when HighVoltageSystem is
    ''' set, and the pressure unit is chosen by whether the value is zero or above.
    ''' </summary>
    Sub prn_PrintRecoverResults(ByVal reportData As ReportData)

        prn_AddLine(ModePrn.PRN_NORMAL, "")

        If reportData.HighVoltageSystem Then
            prn_AddLine(ModePrn.PRN_NORMAL, lng_Gets(IDS.SData_High_voltage_service_hose_flush))
        End If

        'ambient temp
        prn_AddLine(ModePrn.PRN_NORMAL, lng_Gets(IDS.Temp_ambiente) & ": " & app_ValVideo(DIMENSION.TEMPERATURA, reportData.AmbientTemperature, False, CType(-1, ADCVAL), 0, -1.0F) & " " & app_GetsUdm(DIMENSION.TEMPERATURA))

        'ambient humidity
        prn_AddLine(ModePrn.PRN_NORMAL, lng_Gets(IDS.Umidita) & ": " & app_ValVideo(DIMENSION.PERCENTUALE, reportData.AmbientHumidity, False, CType(-1, ADCVAL), 0, -1.0F) & " " & app_GetsUdm(DIMENSION.PERCENTUALE))

        'high pressure
        prn_AddLine(ModePrn.PRN_NORMAL, lng_Gets(IDS.Pressione_HP) & ": " & app_ValVideo(DIMENSION.PRESSIONE, reportData.HighSidePressure, False, CType(-1, ADCVAL), 0, -1.0F) & " " & app_GetPressureUdm(DIMENSION.PRESSIONE, (reportData.HighSidePressure >= 0)))

        'low pressure
        prn_AddLine(ModePrn.PRN_NORMAL, lng_Gets(IDS.Pressione_LP) & ": " & app_ValVideo(DIMENSION.PRESSIONE, reportData.LowSidePressure, False, CType(-1, ADCVAL), 0, -1.0F) & " " & app_GetPressureUdm(DIMENSION.PRESSIONE, (reportData.LowSidePressure >= 0)))

        'percentage of R1234YF
        prn_AddLine(ModePrn.PRN_NORMAL, lng_Gets(IDS.SData_R1234YF) & ": " & app_ValVideo(DIMENSION.PERCENTUALE, reportData.PercentageOfR1234yf, False, CType(-1, ADCVAL), 0, -1.0F) & " " & app_GetsUdm(DIMENSION.PERCENTUALE))

        'percentage of R134a
        prn_AddLine(ModePrn.PRN_NORMAL, lng_Gets(IDS.SData_R134a) & ": " & app_ValVideo(DIMENSION.PERCENTUALE, reportData.PercentageOfR134a, False, CType(-1, ADCVAL), 0, -1.0F) & " " & app_GetsUdm(DIMENSION.PERCENTUALE))

        'percentage of HCR152a
        prn_AddLine(ModePrn.PRN_NORMAL, lng_Gets(IDS.SData_R152A_HC) & ": " & app_ValVideo(DIMENSION.PERCENTUALE, reportData.PercentageOfHCR152a, False, CType(-1, ADCVAL), 0, -1.0F) & " " & app_GetsUdm(DIMENSION.PERCENTUALE))

        'percentage of R22
        prn_AddLine(ModePrn.PRN_NORMAL, lng_Gets(IDS.SData_R22) & ": " & app_ValVideo(DIMENSION.PERCENTUALE, reportData.PercentageOfR22, False, CType(-1, ADCVAL), 0, -1.0F) & " " & app_GetsUdm(DIMENSION.PERCENTUALE))

        'other gas
        prn_AddLine(ModePrn.PRN_NORMAL, lng_Gets(IDS.SData_Other) & ": " & app_ValVideo(DIMENSION.PERCENTUALE, reportData.PercentageOfOtherGas, False, CType(-1, ADCVAL), 0, -1.0F) & " " & app_GetsUdm(DIMENSION.PERCENTUALE))

        'air in refrigerant
        prn_AddLine(ModePrn.PRN_NORMAL, lng_Gets(IDS.SData_Air) & ": " & app_ValVideo(DIMENSION.PERCENTUALE, reportData.AirInRefrigerant, False, CType(-1, ADCVAL), 0, -1.0F) & " " & app_GetsUdm(DIMENSION.PERCENTUALE))

        'refrigerant recovered
        prn_AddLine(ModePrn.PRN_NORMAL, lng_Gets(IDS.Recuperati) & ": " & app_ValVideo(DIMENSION.PESOK, reportData.RefrigerantRecovered, False, CType(-1, ADCVAL), 0, -1.0F) & " " & app_GetsUdm(DIMENSION.PESOK))
    End Sub

    ''' <summary>
    ''' Builds a full stored-data ticket from reportData in fixed order: header with logo and no
    ''' operator, vehicle data on single lines, title, final results and disclaimer. With printNow
    ''' False nothing is printed, and the caller must call prn_Print itself.
    ''' </summary>
    Sub prn_PrintSavedReport(ByRef reportData As ReportData, Optional ByVal printNow As Boolean = True)

        prn_Intestazione(True, False)
        prn_PrintVehicleData_SAE(reportData, True)
        prn_AddLine(ModePrn.PRN_LF, "1")
        prn_AddLine(ModePrn.PRN_24COL Or ModePrn.PRN_DOUBLE_H, lng_Gets(IDS.SData_StoreData))
        prn_AddLine(ModePrn.PRN_LF, "1")
        prn_PrintFinalResults(reportData)
        prn_Disclaimer()

        If printNow Then
            prn_Print()
        End If

    End Sub

    ''' <summary>
    ''' Adds vacuum time, charged amount and, when enabled, the warranty code after the recovery
    ''' results.
    ''' </summary>
    Sub prn_PrintFinalResults(ByRef reportData As ReportData)

        prn_PrintRecoverResults(reportData)

        'vacuum [mins:secs]
        Dim totSecs As String = String.Format("{0}:{1:00}", reportData.VacuumTime.Minutes, reportData.VacuumTime.Seconds)
        ' totSecs shows Minutes unpadded and Seconds padded to two digits; Minutes 5 and Seconds 7
        ' give "5:07".
        prn_AddLine(ModePrn.PRN_NORMAL, lng_Gets(IDS.Tempo_di_vuoto) & ": " & totSecs)

        'refrigerant charged
        prn_AddLine(ModePrn.PRN_NORMAL, lng_Gets(IDS.Caricato) & ": " & app_ValVideo(DIMENSION.PESOK, reportData.RefrigerantCharged, False, CType(-1, ADCVAL), 0, -1.0F) & " " & app_GetsUdm(DIMENSION.PESOK))


        ' Label and warranty code go on two separate lines, and only when
        ' DataStoreAccess.WarrantyCodeEnabled is set.
        If DataStoreAccess.WarrantyCodeEnabled Then
            prn_AddLine(ModePrn.PRN_NORMAL, lng_Gets(IDS.WCode_WarrantyCode))
            prn_AddLine(ModePrn.PRN_NORMAL, (reportData.WarrantyCode))
        End If

    End Sub

    ''' <summary>
    ''' Vehicle block from reportData; singleLine puts each label and value on one "LABEL: value"
    ''' line, otherwise label and value are queued as separate lines.
    ''' </summary>
    Sub prn_PrintVehicleData_SAE(ByRef reportData As ReportData, Optional ByVal singleLine As Boolean = True)

        If singleLine Then
            prn_AddLine(ModePrn.PRN_LF, "2")
            prn_AddLine(ModePrn.PRN_NORMAL, lng_Gets(IDS.Dati_veicolo).ToUpper())
            prn_AddLine(ModePrn.PRN_LF, "1")
            'vin-wmi
            prn_AddLine(ModePrn.PRN_NORMAL, lng_Gets(IDS.VIN).ToUpper() & ": " & (reportData.Vin))
            'car make
            prn_AddLine(ModePrn.PRN_NORMAL, lng_Gets(IDS.Marca).ToUpper() & ": " & (reportData.VehicleMake))
            'car model
            prn_AddLine(ModePrn.PRN_NORMAL, lng_Gets(IDS.Modello).ToUpper() & ": " & (reportData.VehicleModel))
        Else
            prn_AddLine(ModePrn.PRN_LF, "2")
            prn_AddLine(ModePrn.PRN_NORMAL, lng_Gets(IDS.Dati_veicolo).ToUpper())
            prn_AddLine(ModePrn.PRN_LF, "1")
            'vin-wmi
            prn_AddLine(ModePrn.PRN_NORMAL, lng_Gets(IDS.VIN).ToUpper())
            prn_AddLine(ModePrn.PRN_NORMAL, (reportData.Vin))
            'car make
            prn_AddLine(ModePrn.PRN_NORMAL, lng_Gets(IDS.Marca).ToUpper())
            prn_AddLine(ModePrn.PRN_NORMAL, (reportData.VehicleMake))
            'car model
            prn_AddLine(ModePrn.PRN_NORMAL, lng_Gets(IDS.Modello).ToUpper())
            prn_AddLine(ModePrn.PRN_NORMAL, (reportData.VehicleModel))
        End If
    End Sub

    ''' <summary>
    ''' Same layout as the overload above, but reads gastrCliente: index 5 for the VIN, 1 for the
    ''' make and 2 for the model.
    ''' </summary>
    Sub prn_PrintVehicleData_SAE(Optional ByVal singleLine As Boolean = True)

        If singleLine Then
            prn_AddLine(ModePrn.PRN_LF, "2")
            prn_AddLine(ModePrn.PRN_NORMAL, lng_Gets(IDS.Dati_veicolo).ToUpper())
            prn_AddLine(ModePrn.PRN_LF, "1")
            'vin-wmi
            prn_AddLine(ModePrn.PRN_NORMAL, lng_Gets(IDS.VIN).ToUpper() & ": " & (gastrCliente(5)))
            'car make
            prn_AddLine(ModePrn.PRN_NORMAL, lng_Gets(IDS.Marca).ToUpper() & ": " & (gastrCliente(1)))
            'car model
            prn_AddLine(ModePrn.PRN_NORMAL, lng_Gets(IDS.Modello).ToUpper() & ": " & (gastrCliente(2)))
        Else
            prn_AddLine(ModePrn.PRN_LF, "2")
            prn_AddLine(ModePrn.PRN_NORMAL, lng_Gets(IDS.Dati_veicolo).ToUpper())
            prn_AddLine(ModePrn.PRN_LF, "1")
            'vin-wmi
            prn_AddLine(ModePrn.PRN_NORMAL, lng_Gets(IDS.VIN).ToUpper())
            prn_AddLine(ModePrn.PRN_NORMAL, (gastrCliente(5)))
            'car make
            prn_AddLine(ModePrn.PRN_NORMAL, lng_Gets(IDS.Marca).ToUpper())
            prn_AddLine(ModePrn.PRN_NORMAL, (gastrCliente(1)))
            'car model
            prn_AddLine(ModePrn.PRN_NORMAL, lng_Gets(IDS.Modello).ToUpper())
            prn_AddLine(ModePrn.PRN_NORMAL, (gastrCliente(2)))
        End If
    End Sub

End Module

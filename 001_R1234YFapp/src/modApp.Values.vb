' Loads the device's setup from ini values into module-wide globals: language, units, market,
' garage details, unit status, production-test resume state and screen colors. It also reads,
' inserts and deletes lines in a small semicolon-separated personal database file, and prepares
' the unit for shipping by zeroing counters, backing up the ini files and setting the unit status
' to EULA. app_ReadIniValues must run before the globals it fills are used, and it calls
' app_GetIniLayout last, so colors and logos are set at the same time. The ini helpers, io_SetData
' and the database enabling are called here but defined elsewhere. The remaining functions are
' small helpers for numeric checks, checksums, text splitting, help video launch and Cyrillic
' character conversion.
Option Strict Off
Option Explicit On

Imports System.Data
Imports Microsoft.VisualBasic
Imports System.Drawing

Imports System.IO

Partial Module modApp

    ' Identify that the user has requested to close the form.
    Private Const WM_CLOSE As Integer = &H10

#Region "vari ad inizio"
    ' on database or configuration

    '-----------------------

    '-----------------------

#End Region




    ''' <summary>
    ''' funzione controlla se la stringa contiene un valore rappresentabile come numero
    ''' </summary>
    ''' <param name="str">stringa da controllare</param>
    ''' <returns>true OK false errore</returns>
    Function app_IsNumericString(ByRef str As String) As Boolean
        ' Passes when every character is a digit or a punctuation mark. It does not check the
        ' number's shape, so "12,5" and "-3" pass, while "1a" and an empty string fail.
        Dim i As Integer
        Dim blnRet As Boolean = True


        ' An empty string is rejected before the loop, because the loop would otherwise leave
        ' blnRet True.
        If str.Length = 0 Then Return False

        ' str is ByRef, so the caller's variable also gets its comma turned into a dot. Callers
        ' that pass array elements, such as StringRGB2Color, see their elements changed in place.
        str = str.Replace(",", ".")

        If str = "." Then Return False

        For i = 0 To str.Length - 1
            ' Stops at the first character that is neither a digit nor punctuation. For "4x2", the
            ' check fails at index 1.
            If Not Char.IsNumber(str, i) AndAlso Not Char.IsPunctuation(str, i) Then
                blnRet = False
                Exit For
            End If
        Next


        Return blnRet
    End Function


    ''' <summary>
    ''' funzione legge da inifile parametri di setup e li mette nelle variabili
    ''' </summary>
    Public Sub app_ReadIniValues()
        ' Each setting starts from the IdDef default held in gauIni and is replaced only when the
        ' ini text matches a known enum value exactly.
        Dim n As Integer
        Dim sVal As String
        Dim LNG As LNGG
        Dim UM As GMETRICA
        Dim m As GMARKET
        Dim c As GUNITSTATUS

        '-----------------------------
        ' LINGUA
        '------------------
        gidLngg = gauIni(GINIKEY.LANGUAGE).IdDef
        sVal = app_IniGetVal(GINIKEY.LANGUAGE, "")
            ' The loop relies on the LNGG values from IT to VI being contiguous. An ini value that
            ' matches no name leaves the default set on the line above.
            For LNG = LNGG.IT To LNGG.VI
                If LNG.ToString = sVal Then
                    gidLngg = LNG
                    Exit For
                End If
            Next

        '------------------------
        ' METRICHE
        '------------------------------------

        gidMetrica = gauIni(GINIKEY.UDM).IdDef
        sVal = app_IniGetVal(GINIKEY.UDM, "")
            ' Matching is by enum name, so the ini value must be written exactly as the GMETRICA
            ' member name.
            For UM = GMETRICA.EU To GMETRICA.US
                If UM.ToString = sVal Then
                    gidMetrica = UM
                    Exit For
                End If
            Next

        '----------------------------
        ' GARAGE
        '---------------------------------
        For n = GINIKEY.NAME To GINIKEY.MAIL
            ' Reads the six garage keys from NAME to MAIL in enum order and stores them in
            ' gastrGarage slots 0 to 5. The loop therefore depends on those keys being consecutive
            ' in GINIKEY.
            sVal = app_IniGetVal(n, "")
            Select Case n
                Case GINIKEY.NAME : gastrGarage(0) = sVal
                Case GINIKEY.ADDRESS : gastrGarage(1) = sVal
                Case GINIKEY.CITY : gastrGarage(2) = sVal
                Case GINIKEY.TEL : gastrGarage(3) = sVal
                Case GINIKEY.FAX : gastrGarage(4) = sVal
                Case GINIKEY.MAIL : gastrGarage(5) = sVal
            End Select
        Next

        '----------------------------
        ' SUBSCRIPTION
        '------------------------------------------------------------------------------------------------------------------
        sVal = app_IniGetVal(GINIKEY.SUBSCRIPTION, "")

        ' app_GetCodeSubscription returns the serial number unchanged, so this compares the stored
        ' subscription value with gstrSerialNumber.
        gblnSubscriptionOk = CBool(IIf(gauIni(GINIKEY.SUBSCRIPTION).Val = app_GetCodeSubscription(gstrSerialNumber), True, False))
        ' Whatever the comparison above gives, gblnSubscriptionOk ends up True.
        gblnSubscriptionOk = True

        '--------------------------------------------------------------------------------------------------------------

        '----------------------
        ' STATUS E  EULA
        '----------------------------------------
        gUS = gauIni(GINIKEY.UNITSTATUS).IdDef
        sVal = app_IniGetVal(GINIKEY.UNITSTATUS, "")
            For c = GUNITSTATUS.INITFIRST To GUNITSTATUS.READY
                If CStr(c) = sVal Then
                    gUS = c
                    Exit For
                End If
            Next

            ' A unit still at INITFIRST that has a digital potentiometer status other than none
            ' moves straight to INIT, and the new status is saved to the ini at once.
            If gUS = GUNITSTATUS.INITFIRST AndAlso gDigitalPot <> GDPSTATUS.none Then
                gUS = GUNITSTATUS.INIT
                gauIni(GINIKEY.UNITSTATUS).Val = CStr(gUS)
                app_IniWriteVal(GINIKEY.UNITSTATUS)
            End If

        ' A EULA prompt is flagged only when the saved status is exactly EULA, which is the status
        ' app_SetShipMode leaves behind.
        gblnEulaRequired = False
            If gUS = GUNITSTATUS.EULA Then gblnEulaRequired = True


        '----------------
        ' PRODUCTION TEST'
        '---------------------------------------------------------

        gblnProductionTestOnBoot = False
        gintProductionTestStatus = TEST_STATUS.NOT_PERFOMED
        gblnProductionTestResumed = False
        gintProductionTest = -1

        ' When the NF_PROD_TEST file is missing, the PT key decides nothing. An INIT unit starts a
        ' fresh test run at test 0, and any other unit has PT cleared to -1.
        If System.IO.File.Exists(App.strPath & NF_PROD_TEST) = False Then
            If gUS = GUNITSTATUS.INIT Then
                app_ResetProdTests()

                gintProductionTest = 0

                gauIni(GINIKEY.PT).Val = CStr(0)
                app_IniWriteVal(GINIKEY.PT)

                gblnProductionTestOnBoot = True
            Else
                gauIni(GINIKEY.PT).Val = CStr(-1)
                app_IniWriteVal(GINIKEY.PT)
            End If
        Else

            sVal = app_IniGetVal(GINIKEY.PT, "")
            ' When the file exists, the saved PT value says which test to resume. A non-numeric or
            ' negative value leaves the defaults set above: no test on boot and test -1.
            If app_IsNumericString(gauIni(GINIKEY.PT).Val) = True Then
                n = CInt(gauIni(GINIKEY.PT).Val)

                If n >= 0 Then
                    gblnProductionTestOnBoot = True

                    ' If the saved test already passed, the resume point comes from
                    ' app_GetProdGetLastTest. Otherwise, for example with n = 3 not passed,
                    ' testing resumes at test 3.
                    If app_GetProdTestStatus(CType(n, PRODUCTION_TESTS)) = TEST_STATUS.PASSED Then
                        gintProductionTest = app_GetProdGetLastTest()

                        ' A negative result from app_GetProdGetLastTest turns the boot test off
                        ' and writes -1 to PT, so the next boot takes the same early exit.
                        If gintProductionTest < 0 Then
                            gblnProductionTestOnBoot = False
                            gintProductionTest = -1
                            gauIni(GINIKEY.PT).Val = CStr(-1)
                            app_IniWriteVal(GINIKEY.PT)
                        End If
                    Else
                        gintProductionTest = n
                    End If
                End If
            End If
        End If


        '---------------------------------
        ' BACKLIGHT 
        '----------------------------------------------------
        sVal = app_IniGetVal(GINIKEY.BACKLIGHT, "")

        '---------------------------------
        ' BT ADDRESS 
        '----------------------------------------------------
        sVal = app_IniGetVal(GINIKEY.BTADDRESS, "")


        '------------------------
        ' MARKET
        '------------------------------------
        gidMarket = gauIni(GINIKEY.MARKET).IdDef
        sVal = app_IniGetVal(GINIKEY.MARKET, "")
            ' Like language and units, market falls back to its IdDef default unless the ini text
            ' equals a GMARKET name between USA and EU.
            For m = GMARKET.USA To GMARKET.EU
                If m.ToString = sVal Then
                    gidMarket = m
                    Exit For
                End If
            Next


        '----------------------------------------------
        ' CHECKSUM
        '-------------------------------------------------
        sVal = app_IniGetVal(GINIKEY.CHECKSUM, "")

        '---------------------------------------
        ' BUZZER
        '-----------------------------------------
        sVal = app_IniGetVal(GINIKEY.BUZZER, "")

        '------------------------------------------------
        ' BRAND
        '-------------------------------------------
        sVal = app_IniGetVal(GINIKEY.BRAND, "")
        '---------------------------------------------------
        ' PROCESSORE NAME - STATUS
        '------------------------------------------
        sVal = app_IniGetVal(GINIKEY.PROCNAME, "")
        sVal = app_IniGetVal(GINIKEY.PROCSTATUS, "")


        '------------------------------------------------------
        ' LAYOUT Costanti
        '-----------------------------------------------

        app_GetIniLayout()


    End Sub

    ''' <summary>
    ''' funzione legge da inifile parametri relativi al layout 
    ''' </summary>
    Sub app_GetIniLayout()
        ' Picks the logo and printer-logo files from the SUBBRAND key, then sets each color from
        ' an "r,g,b" ini string with a fixed fallback. After that, the fixed block near the end
        ' sets the final colors.
        Dim blnOK As Boolean
        Dim strColor As String
        Dim col As Color
        '-------------------------------------------------
        ' SUBBRAND 
        '-------------------------------------------------
        strColor = app_IniGetVal(GINIKEY.SUBBRAND, "")
        ' Only the GSUBBRAND value named in the next branch selects the second logo set. An empty
        ' or unknown value uses the same files as the default branch.
        If strColor = "" Then
            gBmpLogo = ce_GetBitmapFromFile("\NANDFlash\ac\Vallalin.gif")
            gstrNfBitmapLogo = "\NANDFlash\ac\Vallalin.gif"
            gstrNfBitmapPrinterLogo = "\NANDFlash\ac\Vallalin.bmp"
        ElseIf strColor = GSUBBRAND.DALRODEX_VALROFEN.ToString Then
            gBmpLogo = ce_GetBitmapFromFile("\NANDFlash\ac\DalrodexValrofen.gif")
            gstrNfBitmapLogo = "\NANDFlash\ac\DalrodexValrofen.gif"
            gstrNfBitmapPrinterLogo = "\NANDFlash\ac\DalrodexValrofenPrinter.bmp"
        Else
            gBmpLogo = ce_GetBitmapFromFile("\NANDFlash\ac\Vallalin.gif")
            gstrNfBitmapLogo = "\NANDFlash\ac\Vallalin.gif"
            gstrNfBitmapPrinterLogo = "\NANDFlash\ac\Vallalin.bmp"
        End If
        ' BACKGROUND   
        '--------------------------------------
        strColor = app_IniGetVal(GINIKEY.BACKGROUND, "")

        ' Each color first gets a fixed fallback and keeps it when StringRGB2Color returns False,
        ' for example for "12,34" with only two parts.
        gColBackground = SystemColors.Control
        blnOK = StringRGB2Color(strColor, gauIni(GINIKEY.BACKGROUND).ValDef, col)
        If blnOK Then gColBackground = col

        'Forecolor
        strColor = app_IniGetVal(GINIKEY.FORECOLOR, "")

        gColForeColor = Color.Black
        blnOK = StringRGB2Color(strColor, gauIni(GINIKEY.BACKGROUND).ValDef, col)
        If blnOK Then gColForeColor = col
        '-------------------------------------------------
        ' 'VALUESBACKCOLOR 
        '-------------------------------------------------
        strColor = app_IniGetVal(GINIKEY.VALUESBACKCOLOR, "")

        gColBackValuesUdm = Color.Black
        blnOK = StringRGB2Color(strColor, gauIni(GINIKEY.VALUESBACKCOLOR).ValDef, col)
        If blnOK Then gColBackValuesUdm = col

        '-------------------------------------------------
        ' 'VALUESFORECOLOR 
        '-------------------------------------------------
        strColor = app_IniGetVal(GINIKEY.VALUESFORECOLOR, "")

        gColForeValuesUdm = Color.White
        blnOK = StringRGB2Color(strColor, gauIni(GINIKEY.VALUESFORECOLOR).ValDef, col)
        If blnOK Then gColForeValuesUdm = col

        ' '-------------------------------------------------
        ' ' 'MENUFORECOLOR
        ' '-------------------------------------------------
        strColor = app_IniGetVal(GINIKEY.MENUFORECOLOR, "")

        gColForeMenu = Color.Green
        blnOK = StringRGB2Color(strColor, gauIni(GINIKEY.MENUFORECOLOR).ValDef, col)
        If blnOK Then gColForeMenu = col


        '-------------------------------------------------
        ' 'BUTTONBACKCOLOR 
        '-------------------------------------------------
        strColor = app_IniGetVal(GINIKEY.BUTTONBACKCOLOR, "")

        gColBackButton = gcolApplication
        blnOK = StringRGB2Color(strColor, gauIni(GINIKEY.BUTTONBACKCOLOR).ValDef, col)
        If blnOK Then gColBackButton = col
        '----------------------------------------------------
        ' BUTTONSELECTEDCOLOR
        strColor = app_IniGetVal(GINIKEY.BUTTONSELECTEDCOLOR, "")

        gColBackButtonSelected = Color.White
        blnOK = StringRGB2Color(strColor, gauIni(GINIKEY.BUTTONSELECTEDCOLOR).ValDef, col)
        If blnOK Then gColBackButtonSelected = col

        '----------------------BAC
        gColBackground = Color.Black
        ' From here, the colors take fixed values that do not depend on the ini. Background is
        ' black and foreground white, the selected-button color depends on whether gstrRelApp
        ' starts with "BAC", and the value and menu colors copy the background and foreground.
        gColForeColor = Color.White
        If gstrRelApp.StartsWith("BAC") Then
            gColBackButtonSelected = Color.FromArgb(0, 122, 122)
        Else
            gColBackButtonSelected = Color.FromArgb(226, 0, 26) 'red
        End If

        gColBackValuesUdm = gColBackground
        gColForeValuesUdm = gColForeColor
        gColForeMenu = gColForeColor
        ' Gray, with all three components equal to MSG_IXTEVIO_RECOVERY (96).
        gColBackButton = Color.FromArgb(MSG_IXTEVIO_RECOVERY, MSG_IXTEVIO_RECOVERY, MSG_IXTEVIO_RECOVERY)


        '------------------------------------------------------
        'MANUFACTURER 
        app_IniGetVal(GINIKEY.MANUFACTURER, "")
        'ACNAME
        app_IniGetVal(GINIKEY.ACNAME, "")

        'INTERNETSITE
        app_IniGetVal(GINIKEY.INTERNETSITE, "")

        'REGISTERSITE
        app_IniGetVal(GINIKEY.REGISTERSITE, "")

    End Sub

    ''' <summary>
    ''' Parses exactly three comma-separated components into an opaque color. For "0,122,122", r is
    ''' 0 and g and b are 122, and the result is True.
    ''' </summary>
    Private Function StringRGB2Color(ByVal strcol As String, ByVal strcoldefault As String, ByRef col As System.Drawing.Color) As Boolean
        Dim Components As String()
        Dim a, r, g, b As Byte
        Dim strSeparators() As Char = {","c}
        Dim blnOk As Boolean = False

        ' Split fails only when strcol is Nothing. Only in that case is strcoldefault parsed
        ' instead; an empty or malformed string is not replaced by the default.
        Try
            Components = strcol.Split(strSeparators)
        Catch ex As Exception
            Components = strcoldefault.Split(strSeparators)
        End Try
        ' Any count other than three, such as a four-part "255,0,0,0", leaves col unchanged and
        ' returns False.
        If Components.Length = 3 Then
            ' And is used here rather than AndAlso, so all three checks run. Each check also
            ' changes commas to dots in the array element.
            If app_IsNumericString(Components(0)) And app_IsNumericString(Components(1)) And app_IsNumericString(Components(2)) Then
                r = Components(0)
                g = Components(1)
                b = Components(2)
                col = System.Drawing.Color.FromArgb(r, g, b)
                blnOk = True
            End If
        End If


        Return blnOk
    End Function

#Region "file system"


    ''' <summary>
    ''' funzione inserisce record in file personal db
    ''' </summary>
    ''' <param name="strRecord">stringa dati da inserire</param>
    ''' <returns> 1- se esiste filedb  0- se creato file db -1 errore</returns>
    Function app_DBpInsertRecord(ByVal strRecord As String) As Integer
        ' The file's first line is a header "index;serial", and each later line is "index;record".
        ' The header index is the last index assigned, so a header "4;SN" gives the new record
        ' index 5 and becomes "5;SN".
        Dim strfile As String
        Dim n As Integer
        Dim r As Integer
        Dim lngIdx As Integer
        Dim intNumElementi As Integer
        Dim fs As StreamReader
        Dim fsw As StreamWriter
        Dim str As String
        Dim strRows() As String = Nothing
        Dim strData() As String = Nothing

        app_DBpInsertRecord = -1


        ' All three database functions work on the same path, App.strPath plus NF_DBPERSONAL.
        strfile = App.strPath & NF_DBPERSONAL

        lngIdx = 0
        intNumElementi = -1

        '---------- il file non esiste =>lo creo e gli inserisco intestazione e record---------------
        If System.IO.File.Exists(strfile) = False Then
            ' A new file starts at index 0, with header "0;serial" followed by the first record
            ' "0;strRecord", and the function returns 0.
            str = CStr(lngIdx) & ";" & gstrSerialNumber
            intNumElementi = intNumElementi + 1
            ReDim Preserve strData(intNumElementi)
            strData(intNumElementi) = str
            str = CStr(lngIdx) & ";" & strRecord
            intNumElementi = intNumElementi + 1
            ReDim Preserve strData(intNumElementi)
            strData(intNumElementi) = str
            app_DBpInsertRecord = 0
        Else
            '--------------se esiste copio il file nella striga
            n = -1
            ' The whole file is loaded into strData, because it is rewritten from scratch at the
            ' end instead of being appended to.
            fs = File.OpenText(strfile)
            Try
                str = fs.ReadLine
            Catch ex As Exception
                MessageBox.Show("app_DBpInsertRecord() Error " & Err.Number & vbNewLine & Err.Description)
                Exit Function
            End Try

            ' An empty file gives Nothing from ReadLine. It is turned into "" so the split works,
            ' then the numeric check fails and -1 is returned.
            If str Is Nothing Then str = ""
            strRows = str.Split(";")
            If app_IsNumericString(strRows(0)) Then
                lngIdx = CInt(strRows(0))
                lngIdx = lngIdx + 1
            Else
                fs.Close()
                MessageBox.Show("app_DBpInsertRecord() Error idx")
                Exit Function
            End If
            '-------------inserisco nuova intestazione
            str = CStr(lngIdx) & ";" & gstrSerialNumber
            ' The old header line has already been read, so it is replaced by a new one carrying
            ' the incremented index. The remaining lines are then copied unchanged.
            intNumElementi = intNumElementi + 1
            ReDim Preserve strData(intNumElementi)
            strData(intNumElementi) = str

            Do While fs.Peek >= 0
                n = n + 1
                str = fs.ReadLine
                intNumElementi = intNumElementi + 1
                ReDim Preserve strData(intNumElementi)
                strData(intNumElementi) = str
            Loop
            fs.Close()
            '-------------inserisco nuovo record
            str = CStr(lngIdx) & ";" & strRecord
            ' The new record goes at the end, after all existing records, and gets the same index
            ' as the new header.
            intNumElementi = intNumElementi + 1
            ReDim Preserve strData(intNumElementi)
            strData(intNumElementi) = str

            app_DBpInsertRecord = 1

        End If


        ' Delete then create replaces the file with the header and records held in memory.
        File.Delete(strfile)
        fsw = File.CreateText(strfile)
        For r = 0 To strData.Length - 1
            fsw.WriteLine(strData(r))
        Next
        fsw.Close()

    End Function

    ''' <returns>il numero di elementi -1 errore file inesistente</returns>
    Function app_DBpGetRecords(ByRef astr() As String) As Integer
        ' Skips the header line and returns the records in astr from index 0. The return value is
        ' the index of the last record, which is the record count minus one; for example 3 records
        ' give 2.
        Dim strfile As String
        Dim lngIdx As Integer
        Dim intNumElementi As Integer
        Dim fs As StreamReader
        Dim str As String

        ' -1 is returned both when the file is missing and when it holds only the header. In both
        ' cases astr is left as the caller passed it.
        app_DBpGetRecords = -1

        strfile = App.strPath & NF_DBPERSONAL

        '---------- il file non esiste =>errore---------------
        If System.IO.File.Exists(strfile) = False Then
            Exit Function
        End If

        lngIdx = -1
        intNumElementi = -1

        fs = File.OpenText(strfile)

        Do While fs.Peek >= 0
            lngIdx = lngIdx + 1
            str = fs.ReadLine()
            If lngIdx > 0 Then
                intNumElementi = intNumElementi + 1
                ReDim Preserve astr(intNumElementi)
                astr(intNumElementi) = str
            End If
        Loop

        fs.Close()
        app_DBpGetRecords = intNumElementi
    End Function

    ''' <summary>
    ''' funzione cancella record idx in file personal db
    ''' </summary>
    ''' <param name="idx">indice recprd da cancellare</param>
    ''' <returns> 0-se record non esiste  1-se record  cancellato -1 errore</returns>
    Function app_DBpDeleteRecord(ByVal idx As Integer) As Integer
        ' Removes every record whose index field equals idx, keeping the header and all other
        ' records in their order. It returns 0 and leaves the file untouched when nothing matches.
        Dim strfile As String
        Dim n As Integer
        Dim r As Integer
        Dim lngIdx As Integer
        Dim idxdel As Integer
        Dim intNumElementi As Integer
        Dim fs As StreamReader
        Dim fsw As StreamWriter
        Dim str As String
        Dim strRows() As String = Nothing
        Dim strData() As String = Nothing
        Dim strRowIdx As String
        Dim blnTrovato As Boolean
        Dim blnEseguito As Boolean

        app_DBpDeleteRecord = -1

        strfile = App.strPath & NF_DBPERSONAL

        '---------- il file non esiste errore---------------
        If System.IO.File.Exists(strfile) = False Then
            Exit Function
        End If

        lngIdx = -1
        intNumElementi = -1
        blnTrovato = False
        blnEseguito = False

        fs = File.OpenText(strfile)
        Do While fs.Peek >= 0
            lngIdx = lngIdx + 1
            str = fs.ReadLine
            ' The header line at lngIdx 0 is always kept unchanged.
            If lngIdx > 0 Then
                strRows = str.Split(";")
                strRowIdx = strRows(0)
                ' A record line whose first field is not numeric goes into neither branch. When
                ' the file is rewritten, such lines are not carried over.
                If app_IsNumericString(strRowIdx) Then
                    idxdel = CInt(strRowIdx)
                    ' Every line with a matching index is dropped, so duplicate indices are all
                    ' removed in one call.
                    If idxdel = idx Then
                        blnTrovato = True
                    Else
                        intNumElementi = intNumElementi + 1
                        ReDim Preserve strData(intNumElementi)
                        strData(intNumElementi) = str
                    End If
                End If
            Else
                intNumElementi = intNumElementi + 1
                ReDim Preserve strData(intNumElementi)
                strData(intNumElementi) = str
            End If
        Loop
        fs.Close()
        app_DBpDeleteRecord = 0
        ' The file is rewritten only when a match was found, so a miss costs only a read.
        If blnTrovato Then
            File.Delete(strfile)
            fsw = File.CreateText(strfile)
            For r = 0 To strData.Length - 1
                fsw.WriteLine(strData(r))
            Next
            fsw.Close()
            app_DBpDeleteRecord = 1
        End If
    End Function


    ''' <summary>
    ''' funzione verifica se ci sono file con estenzione indicata nella directory indicata
    ''' </summary>
    ''' <param name="strPath">path direcotry es "\NANDFlash\dati"</param>
    ''' <param name="strExt">estensione file es "*.log"</param>
    ''' <returns>true sii false empski</returns>
    Function app_ExistFiles(ByVal strPath As String, ByVal strExt As String) As Boolean
        ' Directory.GetFiles takes a wildcard pattern such as "*.log" and throws if the directory
        ' does not exist.
        Dim astr() As String = Directory.GetFiles(strPath, strExt)

        app_ExistFiles = CBool(IIf(astr.Length > 0, True, False))
    End Function

    '	Calcola CHECKSUM di un file
    Function app_FileChksum(ByVal strPath As String) As Integer
        ' Returns -1 for a missing file; otherwise it returns the sum of the character codes of
        ' the file's text. For the text "AB", that is 65 + 66 = 131.
        Dim chks As Integer  'checksum
        Dim filLen As Integer  'Number of bytes in file
        Dim ctr As Integer  'Loop counter
        Dim li As Integer  'Loop indicator
        Dim BUFFER As String  'Buffer for character string
        Dim fstr As String
        app_FileChksum = -1
        fstr = strPath

        If System.IO.File.Exists(strPath) = False Then
            Exit Function
        End If

        ' The text comes from app_ReadTextFile, so what is summed is that function's output, not
        ' raw bytes.
        BUFFER = app_ReadTextFile(strPath, False)

        chks = 0
        ' Mid uses 1-based positions, hence ctr + 1 for the 0-based counter.
        For ctr = 0 To BUFFER.Length - 1
            chks = chks + Asc(Mid(BUFFER, ctr + 1, 1))
        Next

        app_FileChksum = chks

    End Function

#End Region

    ''' <summary>
    ''' funzione restituisce codice abbonamento 
    ''' </summary>
    ''' <param name="strSN">numero di serie</param>
    Function app_GetCodeSubscription(ByVal strSN As String) As String
        ' The code is the serial number itself, which is why the subscription check in
        ' app_ReadIniValues compares the stored value with gstrSerialNumber.
        Return strSN
    End Function

    '----------------------------------------------------
    Sub app_SetShipMode()


        '-------------------
        ' ini values
        '-------------------
        app_ResetContatoriIniValues(False)

        'ini application
        app_ResetContatoriIniApp()

        Dim prm As IOSETUPVAL
        Dim tut As DateTime
        Dim str As String
        Dim sngVal As Single

        ' Counters and garage details are cleared first. Next, the decay test pressure date is set
        ' to eleven days before now, in the form yymmdd followed by ".0".
        prm = IOSETUPVAL.fTUVDateDecayTestPressure
        tut = DateTime.Now.AddDays(-11)
        ' The four-digit year makes the formatted string yyyymmdd. Mid from position 3 for 6
        ' characters keeps yymmdd.
        str = Mid(String.Format("{0:00}{1:00}{2:00}", tut.Year, tut.Month, tut.Day), 3, 6) & ".0"


        sngVal = CSng(str)
        io_SetData(TYPEDATA.VALUE, prm, sngVal, -1)

        io_IniWriteValueString(NF_INIVALUES, Nothing, prm.ToString, str)

        prm = IOSETUPVAL.bDebugModeProc
        io_IniWriteValueString(NF_INIVALUES, Nothing, prm.ToString, "0.00")


        'DATABASE
        gintProductionTest = -1
        ' Production testing is switched off for the shipped unit, and gblnShipMode records that
        ' this routine has run.
        gintProductionTestStatus = TEST_STATUS.NOT_PROGRAMMED
        gblnProductionTestOnBoot = False
        gblnShipMode = True

        Dim strInifile As String
        Dim strInifileGz As String
        Dim strInifileFs As String
        Dim strInifileGzFs As String

        ' The values and compressed ini files are copied to their NF_*_FS paths, overwriting older
        ' copies, so the state right after shipping reset is kept.
        strInifile = App.strPath & NF_INIVALUES
        strInifileGz = App.strPath & NF_INIGZ

        strInifileFs = App.strPath & NF_INIVALUES_FS
        strInifileGzFs = App.strPath & NF_INIGZ_FS

        IO.File.Copy(strInifile, strInifileFs, True)
        IO.File.Copy(strInifileGz, strInifileGzFs, True)

        '-------------------------------------------------------------------------------------
        '
        ' attiva DB ecold
        '
        '-------------------------------------------------------------------------------------
        Dim strdb As String
        Dim blnOk As Integer
        Dim lDtStart As Long
        Dim lDtEnd As Long

        ' The database step runs only when app_CheckVersion_1234yf_io_dll returns True. The
        ' refrigerant flag then chooses which database file to look for.
        If app_CheckVersion_1234yf_io_dll() Then

            blnOk = 1
            strdb = ""

            If gblnRefrigerantType Then
                ' The double negative means strdb is set only when the file exists, so a missing
                ' file leaves strdb empty and the step is skipped.
                If Not System.IO.File.Exists(App.strPath & "dbecold1234yf.db") = False Then
                    strdb = App.strPath & "dbecold1234yf.db"
                End If
            Else
                If Not System.IO.File.Exists(App.strPath & "dbecold.db") = False Then
                    strdb = App.strPath & "dbecold.db"
                End If
            End If

            If strdb <> "" Then
                ' The database is auto-enabled only when the numeric unit status is at most 1.
                If CInt(gUS) <= 1 Then
                    DataBaseAutoEnable()
                End If
            End If

        End If

        ' The status is set to EULA last and saved, so on the next start app_ReadIniValues sets
        ' gblnEulaRequired.
        gUS = GUNITSTATUS.EULA
        gauIni(GINIKEY.UNITSTATUS).Val = CStr(gUS)
        app_IniWriteVal(GINIKEY.UNITSTATUS)

    End Sub

    Sub app_ResetContatoriIniValues(ByVal blnOnlyRefrigerant As Boolean)
        Dim str As String
        Dim sngVal As Single
        Dim kx As IOSETUPVAL

        ' Zeroes each IOSETUPVAL key from fRefrigerant_Recovered up to enum value 31, both in the
        ' I/O layer and in the values ini as "0.00".
        kx = IOSETUPVAL.fRefrigerant_Recovered

        ' This is a Do...Loop While, so the starting key is always zeroed once, even if it is
        ' already past the limit.
        Do
            sngVal = 0
            io_SetData(TYPEDATA.VALUE, kx, sngVal, -1)
            str = String.Format("{0:F2}", sngVal)
            io_IniWriteValueString(NF_INIVALUES, Nothing, kx.ToString, str)

            kx = kx + 1

        Loop While kx <= 31

        If Not blnOnlyRefrigerant Then
            ' Unless only refrigerant counters were asked for, a second run zeroes keys from
            ' fCompressorRunTime up to enum value 3, with the same first-pass rule.
            kx = IOSETUPVAL.fCompressorRunTime
            Do
                sngVal = 0
                io_SetData(TYPEDATA.VALUE, kx, sngVal, -1)
                str = String.Format("{0:F2}", sngVal)
                io_IniWriteValueString(NF_INIVALUES, Nothing, kx.ToString, str)
                kx = kx + 1
            Loop While kx <= 3
        End If

    End Sub

    Sub app_ResetContatoriIniApp()
        Dim Style As FontStyle
        Dim strFontStyle As String
        Dim strFontSize As String

        strFontStyle = "0"

        ' Only the six garage fields are cleared, and each is written to the ini straight away.
        ' These are the same keys app_ReadIniValues loads into gastrGarage.
        gauIni(GINIKEY.NAME).Val = ""
        app_IniWriteVal(GINIKEY.NAME)

        gauIni(GINIKEY.ADDRESS).Val = ""
        app_IniWriteVal(GINIKEY.ADDRESS)

        gauIni(GINIKEY.CITY).Val = ""
        app_IniWriteVal(GINIKEY.CITY)

        gauIni(GINIKEY.TEL).Val = ""
        app_IniWriteVal(GINIKEY.TEL)

        gauIni(GINIKEY.FAX).Val = ""
        app_IniWriteVal(GINIKEY.FAX)

        gauIni(GINIKEY.MAIL).Val = ""
        app_IniWriteVal(GINIKEY.MAIL)
    End Sub

    Function app_GetOSTime(ByRef lngDate As Long) As Boolean
        Dim str As String
        Dim strrows() As String
        Dim i As Integer
        Dim datrow() As String

        ' Returns False when the timestamp file is missing or has fewer than two rows. Otherwise
        ' lngDate is built from the "/"-separated fields of the second row.
        If System.IO.File.Exists(NF_OSTIMESTAMP) Then
            str = app_ReadTextFile(NF_OSTIMESTAMP, True)
            ' With Option Strict Off, vbCrLf is passed to Split as its first character. The split
            ' is therefore on carriage return, and each later row still starts with its line feed.
            strrows = str.Split(vbCrLf)

            i = strrows.Length
            If i >= 2 Then
                ' Mid from position 2 drops that leading line feed before the date fields are
                ' split.
                datrow = Mid(strrows(1), 2).Split("/")

                ' The fields are joined in reverse order, third then second then first, and Val
                ' turns the digits into a number.
                lngDate = CLng(Val(datrow(2) & datrow(1) & datrow(0)))
                app_GetOSTime = True
            Else
                app_GetOSTime = False
            End If
        Else
            app_GetOSTime = False
        End If

    End Function

    Function app_DividiStringaAMeta(ByVal strOrig As String) As String()
        Dim n As Short
        Dim h As Short
        Dim ScanSplitAt As Short
        Dim i As Short
        Dim strChar As String
        Dim strChar2 As String
        Dim strPart(1) As String


        ' Splits normalized text into two parts at the space nearest its middle. For "ab cd ef", n
        ' is 4 and the nearest space is at position 3, giving "ab" and "cd ef".
        n = 0

        i = 0
        ScanSplitAt = 0
        strOrig = strOrig.Replace(" )", ")")
        strOrig = strOrig.Replace(") ", ")")
        strOrig = strOrig.Replace("( ", "(")
        strOrig = strOrig.Replace(" (", "(")

        strOrig = strOrig.Replace("    ", " ")
        strOrig = strOrig.Replace("   ", " ")
        strOrig = strOrig.Replace("  ", " ")

        ' Length / 2 is a Double rounded on conversion to Short, so odd lengths land on a nearby
        ' whole position.
        n = strOrig.Length / 2

        ' At step i, position n + i is checked first and then n - i. When two spaces are the same
        ' distance away, the one on the right wins.
        For h = n To strOrig.Length
            strChar = Mid(strOrig, h, 1)
            If strChar = " " Then
                ScanSplitAt = h
                Exit For
            Else
                strChar2 = Mid(strOrig, n - i, 1)
                If strChar2 = " " Then
                    ScanSplitAt = n - i
                    Exit For
                End If
            End If
            i = i + 1
        Next
        ' The space itself is left out of both parts, and Mid treats the over-long length in the
        ' second call as "up to the end".
        strPart(0) = Mid(strOrig, 1, ScanSplitAt - 1)
        strPart(1) = Mid(strOrig, ScanSplitAt + 1, strOrig.Length)
        app_DividiStringaAMeta = strPart
    End Function

    Function app_TogliSpazi(ByVal strOrig As String) As String
        ' Removes spaces next to parentheses and shrinks runs of spaces in the same order as
        ' app_DividiStringaAMeta. For example, "a ( b )" becomes "a(b)".
        strOrig = strOrig.Replace(" )", ")")
        strOrig = strOrig.Replace(") ", ")")
        strOrig = strOrig.Replace("( ", "(")
        strOrig = strOrig.Replace(" (", "(")

        strOrig = strOrig.Replace("    ", " ")
        strOrig = strOrig.Replace("   ", " ")
        strOrig = strOrig.Replace("  ", " ")


        app_TogliSpazi = strOrig
    End Function

    ''' <summary>
    ''' Kept at module level so that repeated calls can tell whether the previously started player
    ''' process is still running.
    ''' </summary>
    Private ao As System.Diagnostics.Process '0109
    Sub app_lanciaVideoHelp()
        Dim n As Short
        Dim strpath As String
        Dim astr() As String
        Dim strf As String
        Dim h As Short
        Dim strNomeVideo As String
        Dim strEstenzione As String
        Dim lngErrore As Integer


        ' Nothing happens unless both the player executable and the multimedia folder on the SD
        ' memory path exist.
        If System.IO.File.Exists("\Windows\player.exe") = True Then

            strpath = app_FindSDMemoryPath() & "multimedia\"

            If System.IO.Directory.Exists(strpath) = True Then
                ' scansiona cartella globale
                astr = Directory.GetFiles(strpath, "*.wmv")
                ' The files are sorted so that when several videos match the page, the first by
                ' name is chosen.
                Array.Sort(astr)

                If astr.Length > 0 Then
                    For n = 0 To CShort(astr.Length - 1)
                        strNomeVideo = System.IO.Path.GetFileNameWithoutExtension(astr(n))

                        ' Video names are split on "_", and the second field must be the current
                        ' page gPag written with four digits. For example, page 12 matches a
                        ' second field of "0012".
                        Dim str() As String = strNomeVideo.Split("_")
                        ' Resizing to four slots makes str(1) and str(2) exist even when the name
                        ' has fewer underscores. Slots added this way hold Nothing and never
                        ' match.
                        ReDim Preserve str(CInt(3))
                        If str(1) = String.Format("{0:0000}", CInt(gPag)) Then
                            Try
                                ' A new player starts only if none has been started or the
                                ' previous one has exited, so at most one runs from here. Start
                                ' errors are ignored, and the loop still stops at the match.
                                If ao Is Nothing Then
                                    ao = System.Diagnostics.Process.Start("\Windows\player.exe", str(2) & " " & str(1) & " " & strpath)
                                Else
                                    If ao.HasExited Then
                                        ao = System.Diagnostics.Process.Start("\Windows\player.exe", str(2) & " " & str(1) & " " & strpath)
                                    End If
                                End If
                            Catch ex As Exception
                            End Try
                            Exit For
                        End If

                    Next
                End If
            End If
        End If
    End Sub


    Function app_StrConvDBCyrillic(ByVal s As String) As String
        ' Conversion runs only for the BG and RU languages; any other language returns s
        ' unchanged.
        If gidLngg = LNGG.BG Or gidLngg = LNGG.RU Then
            Dim arr As Char() = s.ToCharArray()
            ' The string is encoded with the system default code page. Each byte's position is
            ' used as the character index in arr, so the two line up only when each character
            ' encodes to one byte.
            Dim bytes As Byte() = System.Text.Encoding.[Default].GetBytes(s)
            Dim n As Integer
            For n = 0 To bytes.Length - 1
                ' Only bytes from 0x80 up are looked at. Those listed below are replaced with a
                ' fixed Cyrillic letter, and all others keep their original character.
                If bytes(n) >= &H80 Then
                    ' Cyrillic_general_ci 
                    Select Case bytes(n)
                        Case &H80
                            arr(n) = "Б"c
                            Exit Select
                        Case &H81
                            arr(n) = "Д"c
                            Exit Select
                        Case &H82
                            arr(n) = "Ж"c
                            Exit Select
                        Case &H83
                            arr(n) = "З"c
                            Exit Select
                        Case &H84
                            arr(n) = "И"c
                            Exit Select
                        Case &H85
                            arr(n) = "Й"c
                            Exit Select
                        Case &H86
                            arr(n) = "Л"c
                            Exit Select
                        Case &H87
                            arr(n) = "П"c
                            Exit Select
                        Case &H88
                            arr(n) = "У"c
                            Exit Select
                        Case &H89
                            arr(n) = "Ц"c
                            Exit Select
                        Case &H8A
                            arr(n) = "Ч"c
                            Exit Select
                        Case &H8B
                            arr(n) = "Ш"c
                            Exit Select
                        Case &H8C
                            arr(n) = "Щ"c
                            Exit Select
                        Case &H8D
                            arr(n) = "Ъ"c
                            Exit Select
                        Case &H8E
                            arr(n) = "Ы"c
                            Exit Select
                        Case &H8F
                            arr(n) = "Э"c
                            Exit Select
                        Case &H92
                            arr(n) = "Г"c
                            Exit Select
                        Case &HAC
                            arr(n) = "Ю"c
                            Exit Select
                        Case &HAD
                            arr(n) = "Я"c
                            Exit Select
                        Case &HD8
                            arr(n) = "Ф"c
                            Exit Select
                        Case Else
                            arr(n) = arr(n)
                            Exit Select
                    End Select
                End If
            Next
            ' A new string is built from the updated characters; the input string is not changed.
            s = New String(arr)
        End If
        Return s
    End Function

End Module

' Keeps the application's settings in a table of 39 entries, gauIni, and reads and writes them as
' "key = value" lines in INI text files. It also appends lines to a size-limited report file and
' tracks production test results in a separate key file. app_IniSetup must run first, because
' app_IniGetVal, app_IniWriteVal and app_IniRewriteDefaultVals rely on the section, key and
' default it gives each entry. Reads go through app_ReadIni, which scans the file line by line and
' returns the first match. Writes go through app_WriteIni, which rebuilds the whole file in memory
' and rewrites it only when the key already exists. An empty section name makes both search every
' section, which is how the production test file, written without section headers, is handled.
Imports System.Drawing.Color
Imports System
Imports System.IO
Imports R1234YFapp.modApp.GINISEZ
Imports R1234YFapp.modApp.GINIKEY
Imports R1234YFapp.modLingue

Partial Module modApp

#Region " --- CONSTANTS ==================================================================="

    'Production Test


#End Region
#Region " --- CONSTANTS ==================================================================="

    ''' <summary>
    ''' Compared with FileInfo.Length, so the limit is 3,000,000 bytes, not 3 x 1024 x 1024.
    ''' </summary>
    Public Const MAX_SIZE_REPORT_FILE As Long = 3000000 '3Mbytes

#End Region

#Region " --- VAR PUBBLICHE ==============================================================="

    ' Contiene tutte le proprietà generali dell'applicazione

    ' (INI file reading array)

#End Region

    ''' <summary>
    ''' Appends strS as one line to the report file under App.strPath, first trimming the file if it
    ''' has grown past MAX_SIZE_REPORT_FILE. Returns 0 on success, or the VB error number after
    ''' showing a message box. Only the append is inside the Try, so errors while trimming reach the
    ''' caller.
    ''' </summary>
    Private Function AppendLineInReport(ByVal strS As String) As Integer
        Dim RetErr As Integer
        Dim sW As StreamWriter
        Dim lngLenFile As Long
        Dim Fi As FileInfo
        Dim aAllText() As String
        Dim sw2 As StreamWriter

        If File.Exists(App.strPath & NF_REPORTS) Then

            'Reset if size is more than x
            Fi = New FileInfo(App.strPath & NF_REPORTS)
            lngLenFile = Fi.Length
            ' A file of exactly 3,000,000 bytes is not trimmed; trimming starts at 3,000,001.
            If lngLenFile > MAX_SIZE_REPORT_FILE Then

                aAllText = Nothing
                app_ReadTextFileInLines(App.strPath & NF_REPORTS, aAllText)
                ' A file with a single line is left as is. With more lines the file is recreated
                ' without its first line, so each oversize call drops only the oldest line. A file
                ' of 40,000 lines is rewritten with 39,999, then the new line is appended.
                If aAllText.Length > 1 Then
                    File.Delete(App.strPath & NF_REPORTS)
                    sw2 = File.CreateText(App.strPath & NF_REPORTS)
                    ' Starts at 1 to skip element 0, the oldest line.
                    For i1 As Integer = 1 To aAllText.Length - 1
                        sw2.WriteLine(aAllText(i1))
                    Next
                    sw2.Close()
                End If
            End If
        End If

        ' AppendText creates the file if it does not exist, so the first report line needs no
        ' setup.
        Try
            sW = File.AppendText(App.strPath & NF_REPORTS)
            sW.WriteLine(strS)
            sW.Close()
            RetErr = 0
        Catch ex As Exception
            ' Err.Number is set from the caught exception, so the caller gets a nonzero code on
            ' failure.
            RetErr = Err.Number
            MessageBox.Show("app_AppendLineInReport() Error " & Err.Number & vbCrLf & Err.Description)
        End Try

        Return RetErr

    End Function


    ' ========================================================
    ' legge un parametro dal file INI
    ' ========================================================
    Public Function app_ReadIni(ByVal strF As String, _
                                ByVal strS As String, _
                                ByVal strK As String) As String

        ' Returns the trimmed value of key strK in section strS of file strF, or "" if the file,
        ' section or key is missing. Matching of section and key ignores case, but the value keeps
        ' its original case. The first matching line wins.
        Dim fIn As StreamReader
        Dim strRead As String
        Dim ww As String
        Dim bSezOk As Boolean
        Dim bLeggi As Boolean
        Dim p1 As Integer
        Dim strFoundSez As String
        Dim strFoundKey As String
        Dim lenK As Integer
        Dim strOut As String

        strOut = ""

        ' se il file non esiste, esce
        If Not File.Exists(strF) Then
            Return strOut
        End If

        bSezOk = False

        ' se la sezione passata e' vuota, setta un default
        If strS = "" Then
            ' With an empty section name the key is matched on any line of the file, whatever
            ' section it falls in. Files without headers, such as the production test file, depend
            ' on this.
            bSezOk = True
        End If

        ' The section is wrapped in brackets and lowercased so it can be compared directly with a
        ' trimmed, lowercased header line such as "[application]".
        strS = "[" & strS.ToLower & "]"
        strK = strK.ToLower
        lenK = Len(strK)

        fIn = File.OpenText(strF)
        Do While fIn.Peek >= 0

            strRead = fIn.ReadLine

            ' Peek converts to True for any nonzero character code, including -1 at the end of the
            ' file, so the last line is still processed.
            If fIn.Peek Then

                ' controlla se la sez. gia' vuota e la resetta
                If ((InStr(strRead, "[") > 0) And (InStr(strRead, "]") > 0)) Then
                    ' Any line containing both "[" and "]" counts as a new header and stops
                    ' reading the wanted section, even a value line holding brackets.
                    bLeggi = False
                End If

                ww = strRead
                strRead = strRead.ToLower
                strRead = strRead.TrimEnd
                strRead = strRead.TrimStart

                ' se trova la sezione da cercare, setta 'sezione trovata'
                If strRead = strS Then
                    ' This is set after the reset above, so the wanted header line itself turns
                    ' reading back on.
                    bLeggi = True
                End If

                If bLeggi Or bSezOk Then

                    strFoundSez = ""
                    If strRead.Length > 0 Then
                        ' The search for "=" starts at index 1, so a line that begins with "="
                        ' yields no key. The key is the trimmed text before the first "=".
                        p1 = strRead.IndexOf("="c, 1)
                        If p1 > -1 Then
                            strFoundSez = strRead.Substring(0, p1)
                            strFoundSez = strFoundSez.Trim
                        End If
                    End If

                    If strFoundSez = strK Then

                        ww = ww.TrimEnd
                        ww = ww.TrimStart
                        ' Value extraction on the trimmed original line. For "Language = EN" (13
                        ' characters, lenK 8), Right keeps the last 4 characters, "= EN". The
                        ' leading "=" is removed and the rest trimmed to "EN". For "Language=EN",
                        ' Right keeps "EN" directly.
                        strOut = Trim(Right(ww, (Len(ww) - lenK - 1)))
                        If strOut.StartsWith("=") Then
                            strOut = strOut.Remove(0, 1)
                        End If
                        strOut = strOut.Trim
                        ' Stops at the first match, so a duplicate key later in the same scope is
                        ' never read.
                        Exit Do
                    End If
                End If
            End If
        Loop
        ' Reached on every path after opening, so the reader is closed whether or not the key was
        ' found.
        fIn.Close()

        Return strOut

    End Function

    ''' <summary>
    ''' Replaces the whole of strF with strIniContent, creating the file if it does not exist. Used
    ''' by app_IniRewriteDefaultVals to write the default layout.
    ''' </summary>
    Private Sub app_ReWriteIniDefault(ByVal strF As String, _
                                      ByVal strIniContent As String)

        '-- open writing stream
        Dim sw As StreamWriter = File.CreateText(strF)

        '-- file completely rewritten to ensure coherence with data
        sw.Write(strIniContent)
        sw.Close()

    End Sub

    ' ========================================================
    ' scrive un parametro del file .INI (esistente)
    ' ========================================================
    Private Sub app_WriteIni(ByVal strF As String, _
                             ByVal strS As String, _
                             ByVal strK As String, _
                             ByVal strV As String)

        ' se il file non esiste, esce
        If Not File.Exists(strF) Then
            Exit Sub
        End If

        ' Replaces the value of an existing key. It uses the same section and key matching as
        ' app_ReadIni, keeps every other line verbatim, and then rewrites the file. A missing file
        ' or a key not found leaves the file untouched; the key is never added.
        Dim blnWrite As Boolean = False

        Dim bSezOk As Boolean
        Dim bLeggi As Boolean
        Dim p1 As Integer
        Dim lenK As Integer

        Dim strRead As String
        Dim strOrig As String
        Dim strFoundSez As String
        Dim origStrK As String
        Dim strIniContent As String
        Dim strNew As String

        strIniContent = ""
        bSezOk = False

        '-- If passed section is empty, set default
        If strS = "" Then
            ' An empty section makes every matching key in the file, in any section, receive the
            ' new value.
            bSezOk = True
        End If

        strS = "[" & strS.ToLower & "]"
        origStrK = strK
        strK = strK.ToLower

        lenK = Len(strK)

        Dim fIn As StreamReader = File.OpenText(strF)
        Do While fIn.Peek >= 0

            strOrig = fIn.ReadLine

            If fIn.Peek Then

                '-- if it finds another section, resets 'start reading'
                If ((InStr(strOrig, "[") > 0) And (InStr(strOrig, "]") > 0)) Then
                    bLeggi = False
                End If

                strRead = strOrig
                strRead = strRead.ToLower
                strRead = strRead.TrimEnd
                strRead = strRead.TrimStart

                '-- if it finds the section to change, set 'start reading'
                If strRead = strS Then
                    bLeggi = True
                End If

                If bLeggi Or bSezOk Then

                    strFoundSez = ""
                    If strRead.Length > 0 Then
                        p1 = strRead.IndexOf("="c, 1)
                        If p1 > -1 Then
                            strFoundSez = strRead.Substring(0, p1)
                            strFoundSez = strFoundSez.Trim
                        End If
                    End If

                    ' There is no Exit Do here, unlike the read path, so every matching line
                    ' within the scope is replaced.
                    If strFoundSez = strK Then
                        'Build a coherent Ini content
                        strNew = origStrK & " = " & strV
                        blnWrite = True
                        ' The new line uses the key spelling the caller passed and a normalized "
                        ' = " separator. "language=it" updated with origStrK "Language" and "EN"
                        ' becomes "Language = EN".
                        strOrig = strNew
                    End If
                End If

                ' Lines are joined with CRLF. While the buffer is still empty, blank lines add
                ' nothing, so leading blank lines of the file are dropped when it is rewritten.
                strIniContent = IIf(strIniContent = "", strOrig, strIniContent & vbCrLf & strOrig)

            End If

        Loop

        fIn.Close()

        ' The file is only rewritten when a key was replaced, so a failed lookup never changes its
        ' contents or line endings.
        If blnWrite Then
            '-- file completely rewritten to ensure coherence with data
            File.Delete(strF)
            Dim fInWrt As StreamWriter = File.CreateText(strF)
            ' A trailing CRLF is added, so the rewritten file always ends with a line break.
            fInWrt.Write(strIniContent & vbCrLf)
            fInWrt.Close()
        End If

    End Sub

    ''' <summary>
    ''' Persists the current cached Val of entry quale to the main INI file gstrNfIni. The caller
    ''' must set gauIni(quale).Val first; the key line must already exist in the file.
    ''' </summary>
    Public Sub app_IniWriteVal(ByVal quale As Integer)

        app_WriteIni(gstrNfIni, _
                     gauIni(quale).Sez, _
                     gauIni(quale).Key, _
                     gauIni(quale).Val)

    End Sub

    ' ========================================================
    ' scrive nella sezione 'general' del file INI botgen o SV
    ' ========================================================
    Public Sub app_IniWriteValGeneral(ByVal strKey As String, _
                                      ByVal strVal As String, _
                                      ByVal strNf As String)

        ' An empty section means the key is replaced wherever it appears in strNf.
        app_WriteIni(strNf, _
                     "", _
                     strKey, _
                     strVal)

    End Sub

    ''' <summary>
    ''' Like app_IniWriteValGeneral, but limited to the named section of strNf.
    ''' </summary>
    Public Sub app_IniWriteGeneral2(ByVal strNf As String, _
                                    ByVal strSection As String, _
                                    ByVal strKey As String, _
                                    ByVal strVal As String)

        app_WriteIni(strNf, _
                     strSection, _
                     strKey, _
                     strVal)

    End Sub

    Public Function app_IniGetVal(ByVal quale As GINIKEY, _
                                  Optional ByVal strNfAlt As String = "") As String

        Dim strValue As String
        Dim blnAlternativeNf As Boolean
        Dim strNfUsed As String

        ' Any non-empty strNfAlt selects the alternate file instead of gstrNfIni.
        blnAlternativeNf = IIf(strNfAlt = "", False, True)

        strNfUsed = IIf(blnAlternativeNf, strNfAlt, gstrNfIni)

        ' The cached Val works as a cache. The file is read only when the cache is empty or an
        ' alternate file is given, and the alternate file's value also overwrites the cache. A key
        ' missing from the file leaves Val at "", so every later call reads the file again.
        If gauIni(quale).Val = "" Or blnAlternativeNf Then

            gauIni(quale).Val = app_ReadIni(strNfUsed, _
                                            gauIni(quale).Sez, _
                                            gauIni(quale).Key)

        End If

        ' Returns the cached entry, which may be "" if the key was found nowhere.
        Return gauIni(quale).Val

    End Function

    Public Function app_IniGetValGeneral(ByVal strKey As String, _
                                         ByVal strNf As String) As String

        Dim strValue As String

        ' Looks up strKey in any section of strNf, with no caching in gauIni.
        strValue = app_ReadIni(strNf, _
                               "", _
                                strKey)

        Return strValue

    End Function

    ' ========================================================
    ' ovwerw. configurazione del file INI cfg/goeburt
    ' ========================================================
    Public Sub app_IniRewriteDefaultVals(ByVal strF As String)
        Dim strIniContent As String
        Dim DefSez As String = ""
        Dim idx As Integer

        strIniContent = ""
        ' Walks all 39 entries, 0 to 38, in index order.
        For idx = 0 To 38

            ' A header is emitted each time Sez differs from the previous entry's. A section only
            ' gets one header if its entries have adjacent indexes, and entries whose Sez is still
            ' "" at the start get no header.
            If DefSez <> gauIni(idx).Sez Then

                DefSez = gauIni(idx).Sez
                ' Each header is preceded by a CRLF, so the content starts with a blank line and
                ' sections are separated by one.
                strIniContent = strIniContent & vbCrLf & "[" & gauIni(idx).Sez & "]" & vbCrLf

            End If

            ' Writes the default value in the same "Key = value" form that app_WriteIni produces.
            ' For the LANGUAGE entry this yields "Language = EN".
            strIniContent = strIniContent & gauIni(idx).Key & " = " & gauIni(idx).ValDef & vbCrLf

        Next

        ' The file is overwritten completely, discarding any values it held.
        app_ReWriteIniDefault(strF, strIniContent)
    End Sub

    ' ========================================================
    ' setup pagine INI Data
    ' ========================================================
    Public Sub app_IniSetup()

        ' Sizes gauIni to 39 entries, 0 to 38, which app_IniRewriteDefaultVals assumes. Every
        ' existing Val is lost, so this must run before any app_IniGetVal caching.
        ReDim gauIni(38)

        ' reset
        For idx As GINIKEY = GINIKEY.LANGUAGE To 38
            ' Clears each entry from GINIKEY.LANGUAGE up to 38, so an entry not filled below keeps
            ' empty strings and IdDef -1.
            gauIni(idx).Key = ""
            gauIni(idx).Sez = ""
            gauIni(idx).Val = ""
            gauIni(idx).ValDef = ""
            gauIni(idx).IdDef = -1
        Next

        Dim strSection As String

        strSection = GINISEZ.APPLICATION.ToString
        With gauIni(GINIKEY.LANGUAGE)
            .Sez = strSection
            ' Each key name is the enum name with only its first letter kept upper case:
            ' "LANGUAGE" becomes "L" + "anguage" = "Language". Renaming an enum member changes the
            ' key looked up in existing files.
            .Key = GINIKEY.LANGUAGE.ToString.Substring(0, 1) & _
                   GINIKEY.LANGUAGE.ToString.Remove(0, 1).ToLower
            ' IdDef is set only for some entries; the others keep -1 from the reset loop.
            .IdDef = 1
            .ValDef = LNGG.EN.ToString
        End With

        With gauIni(GINIKEY.UDM)
            .Sez = strSection
            .Key = GINIKEY.UDM.ToString.Substring(0, 1) & _
                   GINIKEY.UDM.ToString.Remove(0, 1).ToLower
            .IdDef = 0
            ' Enum defaults are stored by name, so this default is the text "EU", not a number.
            .ValDef = GMETRICA.EU.ToString
        End With

        With gauIni(GINIKEY.BRAND)
            .Sez = strSection
            .Key = GINIKEY.BRAND.ToString.Substring(0, 1) & _
                   GINIKEY.BRAND.ToString.Remove(0, 1).ToLower
            .ValDef = ""
        End With

        With gauIni(GINIKEY.SUBSCRIPTION)
            .Sez = strSection
            .Key = GINIKEY.SUBSCRIPTION.ToString.Substring(0, 1) & _
                   GINIKEY.SUBSCRIPTION.ToString.Remove(0, 1).ToLower
            .ValDef = ""
        End With

        With gauIni(GINIKEY.TS)
            .Sez = strSection
            .Key = GINIKEY.TS.ToString.Substring(0, 1) & _
                   GINIKEY.TS.ToString.Remove(0, 1).ToLower
            .ValDef = "0:0"
        End With

        With gauIni(GINIKEY.PT)
            .Sez = strSection
            .Key = GINIKEY.PT.ToString.Substring(0, 1) & _
                   GINIKEY.PT.ToString.Remove(0, 1).ToLower
            .ValDef = ""
        End With

        With gauIni(GINIKEY.BACKLIGHT)
            .Sez = strSection
            .Key = GINIKEY.BACKLIGHT.ToString.Substring(0, 1) & _
                   GINIKEY.BACKLIGHT.ToString.Remove(0, 1).ToLower
            .ValDef = "50"
        End With

        With gauIni(GINIKEY.BTADDRESS)
            .Sez = strSection
            .Key = GINIKEY.BTADDRESS.ToString.Substring(0, 1) & _
                   GINIKEY.BTADDRESS.ToString.Remove(0, 1).ToLower
            .ValDef = "0"
        End With


        strSection = GINISEZ.SERVICE.ToString
        With gauIni(GINIKEY.UNITSTATUS)
            .Sez = strSection
            .Key = GINIKEY.UNITSTATUS.ToString.Substring(0, 1) & _
                   GINIKEY.UNITSTATUS.ToString.Remove(0, 1).ToLower
            ' The integer 0 is converted to the string "0" on assignment.
            .ValDef = 0
        End With

        With gauIni(GINIKEY.FLUSHING)
            .Sez = strSection
            .Key = GINIKEY.FLUSHING.ToString.Substring(0, 1) & _
                   GINIKEY.FLUSHING.ToString.Remove(0, 1).ToLower
            .ValDef = "n"
        End With

        With gauIni(GINIKEY.MARKET)
            .Sez = strSection
            .Key = GINIKEY.MARKET.ToString.Substring(0, 1) & _
                   GINIKEY.MARKET.ToString.Remove(0, 1).ToLower
            .IdDef = 1
            .ValDef = GMARKET.EMEA.ToString
        End With

        With gauIni(GINIKEY.BUZZER)
            .Sez = strSection
            .Key = GINIKEY.BUZZER.ToString.Substring(0, 1) & _
                   GINIKEY.BUZZER.ToString.Remove(0, 1).ToLower
            .ValDef = "1"
        End With


        strSection = GINISEZ.GARAGE.ToString
        With gauIni(GINIKEY.NAME)
            .Sez = strSection
            .Key = GINIKEY.NAME.ToString.Substring(0, 1) & _
                   GINIKEY.NAME.ToString.Remove(0, 1).ToLower
            ' A single space is stored as the default for these text fields. The reader trims
            ' values, so a default line read back returns "".
            .ValDef = " "
        End With

        With gauIni(GINIKEY.ADDRESS)
            .Sez = strSection
            .Key = GINIKEY.ADDRESS.ToString.Substring(0, 1) & _
                   GINIKEY.ADDRESS.ToString.Remove(0, 1).ToLower
            .ValDef = " "
        End With
        With gauIni(GINIKEY.CITY)
            .Sez = strSection
            .Key = GINIKEY.CITY.ToString.Substring(0, 1) & _
                   GINIKEY.CITY.ToString.Remove(0, 1).ToLower
            .ValDef = " "
        End With

        With gauIni(GINIKEY.TEL)
            .Sez = strSection
            .Key = GINIKEY.TEL.ToString.Substring(0, 1) & _
                   GINIKEY.TEL.ToString.Remove(0, 1).ToLower
            .ValDef = " "
        End With

        With gauIni(GINIKEY.FAX)
            .Sez = strSection
            .Key = GINIKEY.FAX.ToString.Substring(0, 1) & _
                   GINIKEY.FAX.ToString.Remove(0, 1).ToLower
            .ValDef = " "
        End With

        With gauIni(GINIKEY.MAIL)
            .Sez = strSection
            .Key = GINIKEY.MAIL.ToString.Substring(0, 1) & _
                   GINIKEY.MAIL.ToString.Remove(0, 1).ToLower
            .ValDef = " "
        End With


        strSection = GINISEZ.TARATURE.ToString
        With gauIni(GINIKEY.TANK)
            .Sez = strSection
            .Key = GINIKEY.TANK.ToString.Substring(0, 1) & _
                   GINIKEY.TANK.ToString.Remove(0, 1).ToLower
            .ValDef = "-"
        End With

        With gauIni(GINIKEY.INOIL)
            .Sez = strSection
            .Key = GINIKEY.INOIL.ToString.Substring(0, 1) & _
                   GINIKEY.INOIL.ToString.Remove(0, 1).ToLower
            .ValDef = "-"
        End With

        With gauIni(GINIKEY.OUTOIL)
            .Sez = strSection
            .Key = GINIKEY.OUTOIL.ToString.Substring(0, 1) & _
                   GINIKEY.OUTOIL.ToString.Remove(0, 1).ToLower
            .ValDef = "-"
        End With

        With gauIni(GINIKEY.DYE)
            .Sez = strSection
            .Key = GINIKEY.DYE.ToString.Substring(0, 1) & _
                   GINIKEY.DYE.ToString.Remove(0, 1).ToLower
            .ValDef = "-"
        End With

        With gauIni(GINIKEY.INOIL2)
            .Sez = strSection
            .Key = GINIKEY.INOIL2.ToString.Substring(0, 1) & _
                   GINIKEY.INOIL2.ToString.Remove(0, 1).ToLower
            .ValDef = "-"
        End With

        With gauIni(GINIKEY.CHECKSUM)
            .Sez = strSection
            .Key = GINIKEY.CHECKSUM.ToString.Substring(0, 1) & _
                   GINIKEY.CHECKSUM.ToString.Remove(0, 1).ToLower
            .ValDef = ""
        End With


        ' -----------
        ' --- lay ---
        ' -----------
        strSection = GINISEZ.LAYOUT.ToString
        With gauIni(GINIKEY.LOGO)
            .Sez = strSection
            .Key = GINIKEY.LOGO.ToString.Substring(0, 1) & _
                   GINIKEY.LOGO.ToString.Remove(0, 1).ToLower
            .ValDef = "\NANDFlash\ac\Vallalin.gif"
        End With

        With gauIni(GINIKEY.FORECOLOR)
            .Sez = strSection
            .Key = GINIKEY.FORECOLOR.ToString.Substring(0, 1) & _
                   GINIKEY.FORECOLOR.ToString.Remove(0, 1).ToLower
            ' Colors are stored as "R,G,B" decimal text, taken from SystemColors.Control at the
            ' moment this runs.
            .ValDef = SystemColors.Control.R & "," & _
                      SystemColors.Control.G & "," & _
                      SystemColors.Control.B
        End With

        With gauIni(GINIKEY.BACKGROUND)
            .Sez = strSection
            .Key = GINIKEY.BACKGROUND.ToString.Substring(0, 1) & _
                   GINIKEY.BACKGROUND.ToString.Remove(0, 1).ToLower
            .ValDef = SystemColors.Control.R & "," & _
                      SystemColors.Control.G & "," & _
                      SystemColors.Control.B
        End With
        With gauIni(GINIKEY.VALUESBACKCOLOR)
            .Sez = strSection
            .Key = GINIKEY.VALUESBACKCOLOR.ToString.Substring(0, 1) & _
                   GINIKEY.VALUESBACKCOLOR.ToString.Remove(0, 1).ToLower
            ' White, Black and Green come from the imported System.Drawing.Color, so no Color.
            ' prefix is needed.
            .ValDef = Black.R & "," & _
                      Black.G & "," & _
                      Black.B
        End With
        With gauIni(GINIKEY.VALUESFORECOLOR)
            .Sez = strSection
            .Key = GINIKEY.VALUESFORECOLOR.ToString.Substring(0, 1) & _
                   GINIKEY.VALUESFORECOLOR.ToString.Remove(0, 1).ToLower
            .ValDef = White.R & "," & _
                      White.G & "," & _
                      White.B
        End With
        With gauIni(GINIKEY.MENUFORECOLOR)
            .Sez = strSection
            .Key = GINIKEY.MENUFORECOLOR.ToString.Substring(0, 1) & _
                   GINIKEY.MENUFORECOLOR.ToString.Remove(0, 1).ToLower
            .ValDef = Green.R & "," & _
                      Green.G & "," & _
                      Green.B
        End With

        With gauIni(GINIKEY.MANUFACTURER)
            .Sez = strSection
            .Key = GINIKEY.MANUFACTURER.ToString.Substring(0, 1) & _
                   GINIKEY.MANUFACTURER.ToString.Remove(0, 1).ToLower
            .ValDef = " "
        End With

        With gauIni(GINIKEY.BUTTONBACKCOLOR)
            .Sez = strSection
            .Key = GINIKEY.BUTTONBACKCOLOR.ToString.Substring(0, 1) & _
                   GINIKEY.BUTTONBACKCOLOR.ToString.Remove(0, 1).ToLower
            ' gcolApplication is read here, so it must already hold its final color when
            ' app_IniSetup runs, or the default captures an earlier value.
            .ValDef = gcolApplication.R & "," & _
                      gcolApplication.G & "," & _
                      gcolApplication.B
        End With
        With gauIni(GINIKEY.BUTTONSELECTEDCOLOR)
            .Sez = strSection
            .Key = GINIKEY.BUTTONSELECTEDCOLOR.ToString.Substring(0, 1) & _
                   GINIKEY.BUTTONSELECTEDCOLOR.ToString.Remove(0, 1).ToLower
            .ValDef = gcolApplication.R & "," & _
                      gcolApplication.G & "," & _
                      gcolApplication.B
        End With

        With gauIni(GINIKEY.ACNAME)
            .Sez = strSection
            .Key = GINIKEY.ACNAME.ToString.Substring(0, 1) & _
                   GINIKEY.ACNAME.ToString.Remove(0, 1).ToLower
            .ValDef = ""
        End With

        With gauIni(GINIKEY.SUBBRAND)
            .Sez = strSection
            .Key = GINIKEY.SUBBRAND.ToString.Substring(0, 1) & _
                   GINIKEY.SUBBRAND.ToString.Remove(0, 1).ToLower
            .ValDef = ""
        End With

        With gauIni(GINIKEY.INTERNETSITE)
            .Sez = strSection
            .Key = GINIKEY.INTERNETSITE.ToString.Substring(0, 1) & _
                   GINIKEY.INTERNETSITE.ToString.Remove(0, 1).ToLower
            .ValDef = " "
        End With
        With gauIni(GINIKEY.REGISTERSITE)
            .Sez = strSection
            .Key = GINIKEY.REGISTERSITE.ToString.Substring(0, 1) & _
                   GINIKEY.REGISTERSITE.ToString.Remove(0, 1).ToLower
            .ValDef = "https://signup.example"
        End With


        strSection = GINISEZ.PROCEDURE.ToString
        With gauIni(GINIKEY.PROCNAME)
            .Sez = strSection
            .Key = GINIKEY.PROCNAME.ToString.Substring(0, 1) & _
                   GINIKEY.PROCNAME.ToString.Remove(0, 1).ToLower
            .ValDef = ""
        End With
        With gauIni(GINIKEY.PROCSTATUS)
            .Sez = strSection
            .Key = GINIKEY.PROCSTATUS.ToString.Substring(0, 1) & _
                   GINIKEY.PROCSTATUS.ToString.Remove(0, 1).ToLower
            .ValDef = ""
        End With
    End Sub

#Region " --- CALIBRAZIONE VALLALIN ==================================================="

    Public Sub app_ResetProdTests()

        Dim NfProdFile As String = App.strPath & NF_PROD_TEST

        ' Grows the name, page and trial-mode arrays to 26 entries, 0 to 25, keeping existing
        ' contents. aProdTests is indexed 0 to 25 below without being resized, so it must already
        ' have at least 26 entries.
        ReDim Preserve aProdTestPages(25)
        ReDim Preserve aProdTestTrialModes(25)
        ReDim Preserve aProdTestNames(25)

        'Set all tests at program status
        For i As Integer = 0 To 25
            ' Every test starts as NOT_PROGRAMMED.
            aProdTests(i) = TEST_STATUS.NOT_PROGRAMMED
        Next

        'Set all tests at not perfomed status
        For i As Integer = 0 To aEmeaProductionTestsSequence.Length - 1
            ' Only the tests listed in the sequence become NOT_PERFOMED. Each element of the
            ' sequence is a test index, not a position.
            aProdTests(aEmeaProductionTestsSequence(i)) = TEST_STATUS.NOT_PERFOMED
        Next

        Dim s As String = ""
        For i As Integer = 0 To 25
            ' Builds one "name = status text" line per test, with no section header. app_ReadIni
            ' and app_WriteIni read and update these lines using an empty section.
            s = s & aProdTestNames(i) & " = " & aProdTestStatus(aProdTests(i)) & vbCrLf
        Next

        ' The file is deleted and recreated, so every earlier result is discarded.
        File.Delete(NfProdFile)
        Dim m_sw As StreamWriter = File.CreateText(NfProdFile)
        m_sw.Write(s)
        m_sw.Close()

        ' Resets the in-memory progress so the next run starts again from the first test.
        gblnProductionTestResumed = False
        gintProductionTest = 0
        gintProductionTestStatus = TEST_STATUS.NOT_PERFOMED

    End Sub

    Public Sub app_UpdateProdTest(ByVal test As PRODUCTION_TESTS, ByVal status As TEST_STATUS)

        ' Replaces the status line for this test anywhere in the file. If the file or the line
        ' does not exist, nothing is written.
        app_WriteIni(App.strPath & NF_PROD_TEST, _
                     "", _
                     aProdTestNames(test), _
                     aProdTestStatus(status))

    End Sub

    Public Function app_GetProdTestStatus(ByVal test As PRODUCTION_TESTS) As TEST_STATUS

        Dim strStatus As String = app_ReadIni(App.strPath & NF_PROD_TEST, _
                                              "", _
                                              aProdTestNames(test))

        ' Default result when the file, the line or a known status text is missing.
        app_GetProdTestStatus = TEST_STATUS.NOT_PROGRAMMED
        ' Maps the stored text back to its status by scanning aProdTestStatus entries 0 to 4. If
        ' the text is "X" and aProdTestStatus(3) is "X", the result is 3.
        For idxStatus As Integer = 0 To 4
            If strStatus = aProdTestStatus(idxStatus) Then
                app_GetProdTestStatus = idxStatus
            End If
        Next

    End Function

    Public Function app_GetProdGetLastTest() As Integer

        Dim NfProdFile As String = App.strPath & NF_PROD_TEST
        Dim bolExit As Boolean = False

        ' Creates the file with fresh statuses on first use, so the reads below always have a
        ' file.
        If Not File.Exists(NfProdFile) Then
            app_ResetProdTests()
        End If

        For i As Integer = 0 To 25
            ' Reloads every status from the file into aProdTests, overwriting the in-memory
            ' values.
            aProdTests(i) = app_GetProdTestStatus(i)
        Next

        'Scan the procdution tests list until a no passed test is found (error, not perfomed yet...)
        Dim idx As Integer = 0
        ' Element 0 of the sequence is read before any length check, so the sequence must have at
        ' least one entry.
        While bolExit = False

            ' Looks up the status of the test at position idx in the sequence, not of test idx.
            Dim test As TEST_STATUS = aProdTests(aEmeaProductionTestsSequence(idx))

            If test = TEST_STATUS.PASSED Then
                idx = idx + 1
                If idx > aEmeaProductionTestsSequence.Length - 1 Then
                    ' If every test in the sequence passed, the result is -1. With a 3-test
                    ' sequence where only the first two passed, the loop returns 2.
                    idx = -1
                    bolExit = True
                End If
            Else
                bolExit = True
            End If

        End While

        ' The result is a position in aEmeaProductionTestsSequence, or -1 when all tests passed.
        app_GetProdGetLastTest = idx

    End Function

    Public Sub app_SetNextProdTest(ByVal test As PRODUCTION_TESTS)

        ' Accepts test values up to the sequence length minus 1. With a sequence of 10, test 9
        ' gives gintProductionTest 10.
        If test <= (aEmeaProductionTestsSequence.Length - 1) Then

            gintProductionTest = test + 1
            ' Entry 5 of the settings table is used as the store for the current test number, and
            ' app_IniWriteVal writes it to the main INI file. Its key line must already exist
            ' there.
            gauIni(5).Val = gintProductionTest
            app_IniWriteVal(5)

            gintProductionTestStatus = TEST_STATUS.NOT_PERFOMED
            ' Marks the newly selected test NOT_PERFOMED in the production test file, using the
            ' incremented number as the test index.
            app_UpdateProdTest(gintProductionTest, gintProductionTestStatus)

        End If

    End Sub

#End Region

    Public Sub app_SetDataLibrary(ByVal mode As GMARKET)

        Dim idx As IOSETUPVAL
        Dim fVal As Single
        Dim strValOld As String = ""

        ' The EMEA and USA branches do the same thing. Any other market leaves the data and the
        ' file unchanged.
        Select Case mode

            Case GMARKET.EMEA


                idx = IOSETUPVAL.fPumpCapacity
                fVal = 300
                ' The value 300 is formatted with two decimals in the current culture, giving
                ' "300.00" or, with a comma separator, "300,00".
                strValOld = String.Format("{0:F2}", fVal)

                ' Passes the numeric value to io_SetData. The same value as text is then written
                ' under the key named after the IOSETUPVAL member, with a Nothing section.
                io_SetData(TYPEDATA.VALUE, idx, fVal, -1.0F)
                io_IniWriteValueString(NF_INIVALUES, Nothing, idx.ToString, strValOld)

            Case GMARKET.USA

                idx = IOSETUPVAL.fPumpCapacity
                fVal = 300
                strValOld = String.Format("{0:F2}", fVal)

                io_SetData(TYPEDATA.VALUE, idx, fVal, -1.0F)
                io_IniWriteValueString(NF_INIVALUES, Nothing, idx.ToString, strValOld)

        End Select

    End Sub

End Module

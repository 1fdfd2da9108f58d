''' <summary>
''' Builds a page listing the unit's version and identity details: serial number, refrigerant type,
''' hardware, operating system, framework, application, libraries, power board, database, printer,
''' an optional installer and the language libraries. The state machine uVersioni_Automa drives it.
''' On entry it clears the form, creates the title, OK button and list with CtlSetup, fills the
''' descriptor table with SetupPage, then reads every value with GetVersions, which also copies the
''' rows into the list. SetupPage must run before GetVersions, because it sets intModuliTot, sizes
''' auVersioni and resets the descriptions that GetVersions appends to. OK disposes the list and
''' returns to the previous page.
''' </summary>
Module uVersioni
#Region " DllImport "

#End Region

#Region " Definizioni "
    ''' <summary>
    ''' Each value is both the index into auVersioni and the row order in the list; INSTALLER comes
    ''' last so it can be left out just by lowering intModuliTot.
    ''' </summary>
    Private Enum MODULI
        SN
        GAS_TYPE

        HW
        OS
        OS_TIMESTAMP
        FRAMEWORK
        APPLICAZIONE

        LIBRERIA
        GPIO
        POWER_BOARD
        PRNIO
        PLAYER

        DB
        PRINTER

        INSTALLER

        last
    End Enum
    ''' <summary>
    ''' identificativi pag
    ''' </summary>
    Private Enum CTL
        LBLTITLE
        BTNOK

        last
    End Enum
    ''' <summary>
    ''' States of uVersioni_Automa: init clears the form, LAYOUT builds and fills the page,
    ''' USERINPUT waits for OK, done tears down and leaves.
    ''' </summary>
    Private Enum STS
        init
        LAYOUT

        USERINPUT

        done
    End Enum
    ''' <summary>
    ''' des is the row label, val the shown value, nf a file whose version is read; an empty nf (or
    ''' APPLICAZIONE) sends GetVersions to a module-specific query instead.
    ''' </summary>
    Private Structure UDT_VERSION
        Dim des As String
        Dim val As String
        Dim nf As String
    End Structure
#End Region

#Region " Dichiarazione Variabili "
    ''' <summary>
    ''' Kept between calls so each call to uVersioni_Automa resumes from the last state reached.
    ''' </summary>
    Private intSts As STS

    ''' <summary>
    ''' Created in CtlSetup, filled by GetVersions, removed and disposed in the done state.
    ''' </summary>
    Private lstM As clsLstMobile
    ''' <summary>
    ''' 43 slots to start with; SetupPage resizes it to the module rows plus 28 language rows.
    ''' </summary>
    Private auVersioni(42) As UDT_VERSION
    ''' <summary>
    ''' Rows handed to the list; rebuilt from index 0 on every GetVersions call.
    ''' </summary>
    Private aulstMdata() As UDT_LSTCOLITEM
    ''' <summary>
    ''' Number of module rows before the language rows: 15 when the installer is found, otherwise
    ''' 14.
    ''' </summary>
    Private intModuliTot As Integer
#End Region

#Region " Setup Form Pag "
    Private Sub SetupPage()
        Dim mdl As MODULI
        Dim str As String
        Dim i As LNGG

        'SN
        mdl = MODULI.SN
        auVersioni(mdl).des = lng_Gets(IDS.Serial_Number)
        auVersioni(mdl).nf = ""
        auVersioni(mdl).val = gstrSerialNumber

        'TIPO GAS
        mdl = MODULI.GAS_TYPE
        auVersioni(mdl).des = lng_Gets(IDS.Refrigerante)
        auVersioni(mdl).nf = ""
        auVersioni(mdl).val = IIf(gblnRefrigerantType, "R1234YF", "R134a")

        'APPlicazione
        mdl = MODULI.APPLICAZIONE
        auVersioni(mdl).des = lng_Gets(IDS.UnitPackVers)
        ' No value is set here; GetVersions handles APPLICAZIONE in its first branch and reads the
        ' product version, not this file's version.
        auVersioni(mdl).nf = App.strPath & App.strName & ".exe"
        'OS TIMESTAMP
        mdl = MODULI.OS_TIMESTAMP
        ' The OS file's first line is later appended to this label, so it must be reset here
        ' before each GetVersions call.
        auVersioni(mdl).des = "OS T."
        auVersioni(mdl).nf = ""
        auVersioni(mdl).val = ""
        'HW - REAL HARDWARE
        mdl = MODULI.HW
        auVersioni(mdl).des = mdl.ToString & " Version"
        auVersioni(mdl).nf = ""
        auVersioni(mdl).val = ""
        'DB
        mdl = MODULI.DB
        ' GetVersions appends the database Id suffix to this label, so resetting it here keeps the
        ' suffix from repeating.
        auVersioni(mdl).des = "European DB"
        auVersioni(mdl).nf = ""
        auVersioni(mdl).val = ""
        'OS
        mdl = MODULI.OS
        auVersioni(mdl).des = lng_Gets(IDS.OS) & " " & App.strPlatform
        auVersioni(mdl).nf = ""
        auVersioni(mdl).val = ""
        'FX
        mdl = MODULI.FRAMEWORK
        auVersioni(mdl).des = "Framework"
        auVersioni(mdl).nf = ""
        auVersioni(mdl).val = ""
        'APPlicazione
        Dim lmx As Integer
        Dim lmn As Integer
        ' mdl still holds FRAMEWORK here, so this result lands in the FRAMEWORK slot; GetVersions
        ' later replaces it with App.strFwVersion.
        str = app_GetProductVersion(lmn, lmx)
        ' Both extra numbers are needed; for example "1.2" with 3 and 4 gives "1.2 3.4", and a -1
        ' in either falls back to App.strVersion.
        If lmn > -1 And lmx > -1 Then
            auVersioni(mdl).val = str & " " & lmn & "." & lmx
        Else
            auVersioni(mdl).val = App.strVersion
        End If

        'LIBRERIA
        mdl = MODULI.LIBRERIA
        auVersioni(mdl).des = lng_Gets(IDS.Libreria)
        auVersioni(mdl).nf = App.strPath & "1234YFlib.dll"
        auVersioni(mdl).val = gstrRelDll
        'LIBGPIO
        mdl = MODULI.GPIO
        auVersioni(mdl).des = lng_Gets(IDS.Libreria) & " GPIO"
        auVersioni(mdl).nf = "\Windows\1234YF_io.dll"
        auVersioni(mdl).val = ""
        'POWER BOARD
        mdl = MODULI.POWER_BOARD
        auVersioni(mdl).des = "Power Board"
        auVersioni(mdl).nf = ""
        auVersioni(mdl).val = ""
        'LIBGPIO - PRINTER
        mdl = MODULI.PRNIO
        auVersioni(mdl).des = lng_Gets(IDS.Libreria) & " PRN"
        auVersioni(mdl).nf = "\Windows\1234YF_MiniPlus.dll"
        auVersioni(mdl).val = ""
        'PLAYER
        mdl = MODULI.PLAYER
        auVersioni(mdl).des = "Player"
        auVersioni(mdl).nf = "\Windows\player.exe"
        auVersioni(mdl).val = ""

        'PRINTER MODEL
        mdl = MODULI.PRINTER
        auVersioni(mdl).des = "Printer Model"
        auVersioni(mdl).nf = ""
        auVersioni(mdl).val = ""

        'INSTALLER
        Dim strSDPath As String
        strSDPath = app_FindSDMemoryPath()
        ' The installer row exists only when this file is present on the SD memory path.
        If IO.File.Exists(strSDPath & "updR1234YF.exe") Then
            mdl = MODULI.INSTALLER
            auVersioni(mdl).des = "Installer"
            auVersioni(mdl).nf = strSDPath & "updR1234YF.exe"
            auVersioni(mdl).val = ""

            ' INSTALLER is 14, so including it gives 15 module rows; otherwise the count is 14 and
            ' its slot stays outside the GetVersions loop.
            intModuliTot = MODULI.INSTALLER + 1
        Else
            intModuliTot = MODULI.INSTALLER
        End If
        ' Keeps existing entries and adds room for 28 language rows, e.g. 15 + 28 = 43 slots,
        ' indices 0 to 42.
        ReDim Preserve auVersioni(intModuliTot + 28 - 1)
        'prepara array versioni dll lingua
        SetupPageLngg()
        'carica descrizione Lingua e Versione            
        For i = LNGG.IT To 27
            ' Language rows sit right after the module rows; the file name is the lowercased enum
            ' name plus ".dll", and val starts as the library release string.
            auVersioni(intModuliTot + i).des = gastrLnggDes(i)
            auVersioni(intModuliTot + i).nf = App.strPath & "\" & i.ToString.ToLower & ".dll"
            auVersioni(intModuliTot + i).val = gstrRelDll
        Next
    End Sub
#End Region

#Region " Setup Controls "
    ''' <summary>
    ''' inizializza controlli
    ''' </summary>
    ''' <returns>numero tasti</returns>
    Private Function CtlSetup() As Integer
        Dim i As Integer

        Dim num As Integer

        ' Allocates the page controls named in CTL, the title label and OK button.
        app_InitCtls(CTL.last - 1)

        i = CTL.LBLTITLE
        gCtl.Ctl(i).Text = lng_Gets(IDS.Versioni)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.MSG, 10, 38, -1, 35, BTNHORMAP.last, CODCOLOR.BLUE, -1, "", ContentAlignment.TopRight)

        i = CTL.BTNOK
        gCtl.Ctl(i).Text = lng_Gets(IDS.Ok)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.BTNH, -1, -1, -1, -1, BTNHORMAP.OK, CODCOLOR.BLACK, -1, "", ContentAlignment.TopRight)

        ' The list is built hidden; the LAYOUT state shows it only after GetVersions has filled
        ' it.
        lstM = New clsLstMobile
        lstM.BackColor = Color.White
        lstM.ColFrame = gColForeColor
        lstM.Font = New Font(gstrFontUsed, 12, FontStyle.Bold)
        lstM.FontMini = New Font(gstrFontUsed, 9, FontStyle.Regular)
        lstM.ForeColor = Color.Black
        lstM.ForecolorMini = Color.Blue
        lstM.ColorBackSel = gColBackButtonSelected
        lstM.Grid = True
        lstM.HeightItem = 20
        lstM.LeftTextItem = 1
        lstM.Location = New Point(5, 65)
        lstM.Name = "lstM"
        lstM.ScrollVerticalVisible = True
        lstM.SelectedIndex = -1
        lstM.Size = New Size(310, 135)
        lstM.Text = ""
        lstM.TopTextItem = 0
        lstM.Visible = False
        ' Layout is suspended so the list and page controls are added in one pass, then resumed
        ' without forcing an immediate layout.
        fMain.SuspendLayout()
        'aggiunge i controlli alla pagina
        fMain.Controls.Add(lstM)

        For i = 0 To CTL.last - 1
            gCtl.Ctl(i).ctl.Visible = True
            fMain.Controls.Add(gCtl.Ctl(i).ctl)
        Next
        fMain.ResumeLayout(False)

        Return num
    End Function
#End Region

#Region " Automa "
    '***************************************************************************
    'AUTOMA CHE GESTISCE LO STATO DELLA PAGINA
    '**************************************************************************
    ''' <summary>
    ''' Gestione Macchina a Stati
    ''' </summary>
    Public Sub uVersioni_Automa(Optional ByVal intMode As Integer = 0, Optional ByVal intParam As Integer = -1, Optional ByVal intOption As Integer = -1)

        Static intStsOLD As Integer = -2
        Dim lErr As Integer
        Dim intBTNOK As Integer
        Dim enuIoMsg As IOMSG
        Dim intPAGCHIAMANTE As PAG
        Dim bln As Boolean
        Dim blnnext As Boolean
        Dim mdl As MODULI

        intPAGCHIAMANTE = PAG.init
        intBTNOK = -1
        enuIoMsg = -1
        lErr = -1

        ' intMode 1 restarts from init, 2 forces the state in intParam, 3 delivers a pressed
        ' button id, 4 delivers an I/O message with its error code.
        If intMode = 1 Then
            intSts = STS.init
        End If
        'controllo del parametro passato
        If intMode = 2 Then
            intSts = intParam
        End If
        If intMode = 3 Then
            intBTNOK = intParam
        End If
        If intMode = 4 Then
            enuIoMsg = intParam
            lErr = intOption
        End If

        ' Each pass handles one state; a state sets blnnext to run the next one within the same
        ' call, otherwise the loop exits and waits for the next call.
        Do
            blnnext = False
            Application.DoEvents()
            ' Logs only on a state change, since intStsOLD is Static and survives between calls.
            If intSts <> intStsOLD Then
                intStsOLD = intSts
                io_DebugString("   #app STS: " & intSts.ToString, False)
            End If

            Select Case intSts
                Case STS.init
#If Not TEST Then
                    'rimuove controlli
                    app_TogliControlli(fMain, False)
#End If
                    blnnext = True
                    intSts = STS.LAYOUT

                Case STS.LAYOUT
                    CtlSetup()
                    gblnOnChangePag = False

                    'IMPOSTA PAGINA
                    SetupPage()
                    ' idselect is never assigned in GetVersions, so mdl keeps its default 0 and
                    ' the first row gets selected; with intModuliTot at 14 or more the result is
                    ' True.
                    bln = GetVersions(mdl)

                    If bln Then
                        lstM.Visible = True
                        lstM.SelectedIndex = mdl
                        ' Scrolls so the selected row is visible before focus moves to the list.
                        lstM.ItemVisible(lstM.SelectedIndex)
                        lstM.Focus()

                        intSts = STS.USERINPUT
                    Else
                        app_MsgBox(True, MSGBOXTYP.ALARM, lng_Gets(IDS.Dati_errati), 2000, False, "")

                        blnnext = True
                        intSts = STS.done
                        intPAGCHIAMANTE = app_GotoPag(gPagp)
                    End If

                Case STS.USERINPUT
                    '********* GESTIONE MSG BOX
                    If intBTNOK > -1 Then
                        ' While a message box is open, a button press only closes it and the call
                        ' ends, leaving the state unchanged.
                        If gblnMsgBoxView Then
                            app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")
                            Exit Sub
                        Else
                            Select Case intBTNOK
                                Case CTL.BTNOK
                                    blnnext = True
                                    intSts = STS.done
                                    intPAGCHIAMANTE = app_GotoPag(gPagp)
                            End Select
                        End If
                    End If

                Case STS.done
                    ' The list is removed from the form before disposal; CtlSetup creates a new
                    ' one on the next entry.
                    fMain.Controls.Remove(lstM)
                    lstM.Dispose()
                    blnnext = False
                    If gblnMsgBoxView Then
                        app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")
                    End If
                    If gblnPrgBarView Then
                        app_ProgressBar(False, PROGRESSTYP.SETUP, 0, 100)
                    End If

                    ' Resetting both values ensures the next entry runs from scratch and logs its
                    ' first state again.
                    intSts = -1
                    intStsOLD = -2
                    app_StartPag(gPag, -1, intPAGCHIAMANTE)

            End Select

            If blnnext = False Then
                Exit Do
            End If
            ' A button id is acted on in one pass only; later passes of the same call see -1.
            intBTNOK = -1
        Loop


    End Sub
#End Region

    Private Function GetVersions(ByRef idselect As LNGG) As Boolean
        Dim i As Integer
        Dim blnValFound As Boolean
        Dim mdl As MODULI
        Dim verStr As String
        Dim verLmn As Integer
        Dim verLmx As Integer
        Dim vers As Version = Nothing
        Dim j As Integer
        Dim str As String
        Dim aristr() As String
        Dim enuLng As LNGG


        blnValFound = False

        ' The list and aulstMdata are rebuilt from scratch, with j at -1 so the first row lands at
        ' index 0.
        lstM.ItemsClear()

        ' Minimum count of lines in the OS file, and of parts in its time field, before they are
        ' used.
        Const MINCR As Integer = 2

        j = -1

        For mdl = 0 To intModuliTot - 1


            ' Set on every pass, so the result is True whenever at least one module row is
            ' processed.
            blnValFound = True

            vers = Nothing
            ' Default shown when no branch below supplies a value, e.g. OS_TIMESTAMP when its file
            ' is missing.
            auVersioni(mdl).val = "*"
            If auVersioni(mdl).nf = "" Or mdl = MODULI.APPLICAZIONE Then
                Select Case mdl
                    Case MODULI.HW
                        str = ""
                        ' The hardware version comes back in str from the I/O utility command.
                        i = io_IoUtility(IOUTILITY.COMMAND, str, 1, 1, 1)
                        auVersioni(mdl).val = str

                    Case MODULI.OS
                        vers = ce_GetOSVersion()

                    Case MODULI.OS_TIMESTAMP
                        If IO.File.Exists("\Windows\osversion") Then
                            str = app_ReadTextFile("\Windows\osversion", True)
                            aristr = str.Split(vbCr)
                            i = aristr.Length
                            If i >= 0 Then auVersioni(mdl).des &= " " & aristr(0).TrimEnd(" "c)

                            If i >= MINCR Then
                                auVersioni(mdl).val = Mid(aristr(1), 2).TrimEnd(" "c)
                                If i > MINCR Then str = Mid(aristr(2), 2) Else str = ""
                                aristr = str.Split(".")
                                If aristr.Length < MINCR Then
                                    aristr = str.Split(":")
                                End If
                                If aristr.Length >= MINCR AndAlso app_IsNumericString(aristr(0)) AndAlso app_IsNumericString(aristr(1)) Then
                                    auVersioni(mdl).val &= " " & aristr(0) & ":" & aristr(1).TrimEnd(" "c)
                                End If
                            Else
                                ' Fewer than two lines gives an empty value.
                                auVersioni(mdl).val = ""
                            End If
                        End If

                    Case MODULI.FRAMEWORK
                        auVersioni(mdl).val = App.strFwVersion
                    Case MODULI.POWER_BOARD
                        auVersioni(mdl).val = io_getVersionPowerBoard()

                    Case MODULI.APPLICAZIONE
                        verStr = app_GetProductVersion(verLmn, verLmx)
                        If verLmn > -1 And verLmx > -1 Then
                            auVersioni(mdl).val = verStr & " " & verLmn & "." & verLmx
                        Else
                            auVersioni(mdl).val = App.strVersion
                        End If

                    Case MODULI.GAS_TYPE
                        auVersioni(mdl).val = IIf(gblnRefrigerantType, "R1234YF", "R134a")

                    Case MODULI.SN
                        auVersioni(mdl).val = gstrSerialNumber

                    Case MODULI.DB
                        str = "-"
                        Dim langDBSuffix As String = ""

                        'Versione Database new version
                        If IO.File.Exists(IIf(gblnRefrigerantType, App.strPath & "dbecold1234yf.db", App.strPath & "dbecold.db")) Then
                            If db_ReadHeader(IIf(gblnRefrigerantType, App.strPath & "dbecold1234yf.db", App.strPath & "dbecold.db"), gidLngg) = 0 Then
                                ' A one-byte style version number is shown as tens and units, e.g.
                                ' 23 becomes "2.3"; if the file is missing or the header read
                                ' fails, the value is "-".
                                str = (uHead.VersioneDB \ 10) & "." & uHead.VersioneDB Mod 10
                                langDBSuffix = " (Id=" & CStr(uHead.TypeDB) & ")"
                            End If
                        End If

                        auVersioni(mdl).des &= langDBSuffix
                        auVersioni(mdl).val = str

                    Case MODULI.PRINTER
                        'MODELLO PRINTER
                        If gPrinter_mPLUS2 Then
                            auVersioni(mdl).val = "mPLUS2"
                        Else
                            auVersioni(mdl).val = "MiniPLUS"
                        End If

                    Case MODULI.LIBRERIA, MODULI.GPIO, MODULI.PRNIO, MODULI.PLAYER

                    Case Else


                End Select

            Else

                ' Fallbacks if the file version can't be read: "-" for the player, "0.0.0.-1" for
                ' the others.
                If mdl = MODULI.PLAYER Then
                    auVersioni(mdl).val = "-"
                Else
                    'carica versione lib GPIO
                    auVersioni(mdl).val = "0.0.0.-1"
                End If

                vers = ce_GetFileVersion(auVersioni(mdl).nf)

            End If

            ' A version found, for the OS or any file, replaces whatever string was set above.
            If Not IsNothing(vers) Then
                auVersioni(mdl).val = vers.Major.ToString & "." & vers.Minor.ToString & "." & vers.Build.ToString & "." & vers.Revision.ToString
            End If

            j += 1

            ' The row array grows by one per module, so its last index always equals j.
            ReDim Preserve aulstMdata(j)
            aulstMdata(j).des = auVersioni(mdl).des
            aulstMdata(j).dat = auVersioni(mdl).val
        Next


        For enuLng = LNGG.IT To 27
            ' Only language libraries whose file exists get a row; missing ones are left out of
            ' the list.
            If IO.File.Exists(auVersioni(intModuliTot + enuLng).nf) Then
                vers = Nothing
                auVersioni(intModuliTot + enuLng).val = "0.0.0.-1"
                vers = ce_GetFileVersion(auVersioni(intModuliTot + enuLng).nf)
                If Not IsNothing(vers) Then
                    auVersioni(intModuliTot + enuLng).val = vers.Major.ToString & "." & vers.Minor.ToString & "." & vers.Build.ToString & "." & vers.Revision.ToString
                End If
                j += 1
                ReDim Preserve aulstMdata(j)
                aulstMdata(j).des = auVersioni(intModuliTot + enuLng).des
                aulstMdata(j).dat = auVersioni(intModuliTot + enuLng).val
            End If
        Next


        ' All module rows come first, then the language rows, in enum order.
        lstM.ItemsAdd(aulstMdata)

        Return blnValFound
    End Function

End Module

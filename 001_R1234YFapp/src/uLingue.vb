' Drives the language-selection page as a state machine that the host calls repeatedly through
' uLingue_Automa. A start call clears the previous page's controls and builds the title, Esc and
' OK buttons plus a list of every language whose .dll file exists in the application folder, then
' waits. A press of OK stores the chosen language in the ini settings, switches the running
' language, and reloads the names, the database list and the font. If the language actually
' changed, it also reprograms the printer. The done state removes the list and hands control to
' the next page through app_StartPag, while the public gastrLnggDes is refilled by SetupPageLngg
' whenever the language changes.
Imports System.IO

Module uLingue

    ''' <summary>
    ''' Current state of the page, kept across calls and set directly from intParam by mode 2; done
    ''' sets it to -1, which matches no case, so later calls do nothing until a start call resets it
    ''' to init.
    ''' </summary>
    Dim intSts As STS

    Private Enum STS
        init = 0
        LAYOUT
        USERINPUT
        done
    End Enum
    Private Enum CTL
        LBLTITLE
        BTNESC
        BTNOK
        last
    End Enum
    ' Values of intMode, the parameter markers and the switches used by this page's automa.
    Private Const FORCE_START As Integer = 1
    Private Const FORCE_GO As Integer = 2
    Private Const FORCE_USER As Integer = 3
    Private Const FORCE_TIMER As Integer = 4
    Private Const FORCE_NONE_UN As Integer = -1
    Private Const FORCE_NONE_DK As Integer = -1
    Private Const FORCE_NONEL As Integer = -1
    Private Const FORCE_UNDEFINED As Integer = -2
    Private Const FORCE_ON As Boolean = True
    Private Const FORCE_OFF As Boolean = False
    Private Const FORCE_FLDOFF As Boolean = False
    Private Const ER_NONE As Integer = 0
    ''' <summary>
    ''' Index of the language entry in gauIni, used both to store the chosen language and to write
    ''' the old one back when printer programming fails.
    ''' </summary>
    Private Const C_SECTION_KEY_LNGG As Integer = GINIKEY.LANGUAGE

    ''' <summary>
    ''' List control created fresh by CtlSetup on every layout pass and removed and disposed in the
    ''' done state.
    ''' </summary>
    Private lstM As clsLstMobile
    ''' <summary>
    ''' Rows shown in lstM in the same order: des is the displayed name and intdat the LNGG value,
    ''' so a list row index maps straight to a language.
    ''' </summary>
    Private aulstMdata() As UDT_LSTCOLITEM
    ''' <summary>
    ''' Localized language names indexed by LNGG value; 28 slots, 0 to 27, the same range
    ''' GetLanguages scans.
    ''' </summary>
    Public gastrLnggDes(27) As String

    ''' <summary>
    ''' Fills gastrLnggDes with each language's name in the current UI language via lng_Gets, so it
    ''' must run again after the language changes, as the OK branch does; US and EU reuse the
    ''' English and Spanish names with " US" appended.
    ''' </summary>
    Public Sub SetupPageLngg()

        Dim idLngg As LNGG

        idLngg = LNGG.IT
        gastrLnggDes(idLngg) = lng_Gets(IDS.Italiano)
        idLngg = LNGG.CR
        gastrLnggDes(idLngg) = lng_Gets(IDS.Croato)
        idLngg = LNGG.DE
        gastrLnggDes(idLngg) = lng_Gets(IDS.Tedesco)
        idLngg = LNGG.EN
        gastrLnggDes(idLngg) = lng_Gets(IDS.Inglese)
        idLngg = LNGG.ES
        gastrLnggDes(idLngg) = lng_Gets(IDS.Spagnolo)
        idLngg = LNGG.FR
        gastrLnggDes(idLngg) = lng_Gets(IDS.Francese)
        idLngg = LNGG.GR
        gastrLnggDes(idLngg) = lng_Gets(IDS.Greco)
        idLngg = LNGG.HU
        gastrLnggDes(idLngg) = lng_Gets(IDS.Ungherese)
        idLngg = LNGG.NL
        gastrLnggDes(idLngg) = lng_Gets(IDS.Olandese)
        idLngg = LNGG.PL
        gastrLnggDes(idLngg) = lng_Gets(IDS.Polacco)
        idLngg = LNGG.PR
        gastrLnggDes(idLngg) = lng_Gets(IDS.linguaPR)
        idLngg = LNGG.RU
        gastrLnggDes(idLngg) = lng_Gets(IDS.Russo)
        idLngg = LNGG.CZ
        gastrLnggDes(idLngg) = lng_Gets(IDS.Ceco)
        idLngg = LNGG.SL
        gastrLnggDes(idLngg) = lng_Gets(IDS.Sloveno)
        idLngg = LNGG.SW
        gastrLnggDes(idLngg) = lng_Gets(IDS.Svedese)
        idLngg = LNGG.FI
        gastrLnggDes(idLngg) = lng_Gets(IDS.Finlandese)
        idLngg = LNGG.NO
        gastrLnggDes(idLngg) = lng_Gets(IDS.Norvegese)
        idLngg = LNGG.DA
        gastrLnggDes(idLngg) = lng_Gets(IDS.Danese)
        idLngg = LNGG.TK
        gastrLnggDes(idLngg) = lng_Gets(IDS.Turco)
        idLngg = LNGG.BG
        gastrLnggDes(idLngg) = lng_Gets(IDS.Bulgaro)
        idLngg = LNGG.RO
        gastrLnggDes(idLngg) = lng_Gets(IDS.Romeno)
        idLngg = LNGG.CN
        gastrLnggDes(idLngg) = lng_Gets(IDS.Cinese)
        idLngg = LNGG.JP
        gastrLnggDes(idLngg) = lng_Gets(IDS.Giapponese)
        idLngg = LNGG.KO
        gastrLnggDes(idLngg) = lng_Gets(IDS.Koreano)
        idLngg = LNGG.US
        gastrLnggDes(idLngg) = lng_Gets(IDS.Inglese) & " US"
        idLngg = LNGG.CA
        gastrLnggDes(idLngg) = lng_Gets(IDS.Canadese)
        idLngg = LNGG.EU
        gastrLnggDes(idLngg) = lng_Gets(IDS.Spagnolo) & " US"

    End Sub

    ''' <summary>
    ''' Entry point for every event of the page; intMode 1 restarts at init, 2 jumps to the state in
    ''' intParam, 3 passes a button index in intParam, 4 records a message id and option. The loop
    ''' runs one state per pass and repeats only while that state sets blnExit to True, so a state
    ''' that leaves it False ends the call and waits for the next event.
    ''' </summary>
    Sub uLingue_Automa(Optional ByVal intMode As Integer = 0, Optional ByVal intParam As Integer = FORCE_NONE_UN, Optional ByVal intOption As Integer = FORCE_NONE_UN)

        Dim idselect As LNGG
        Dim blnRet As Boolean
        Dim blnExit As Boolean
        Dim intIndex As Integer
        Dim intIndexExit As Integer

        ' Last state written to the debug log; -2 differs from every state so the first pass
        ' always logs, and done resets it for the next visit.
        Static OldSts As Integer = FORCE_UNDEFINED

        Dim intIOMSG As IOMSG = FORCE_NONE_UN
        Dim intPage As PAG = PAG.init
        Dim intMsgOption As Integer = FORCE_NONE_UN

        ' Language active when the page was laid out, compared with gidLngg after OK to decide
        ' whether the printer must be reprogrammed, and written back if that fails.
        Static idold As LNGG = CType(-1, LNGG)

        ' No button is pending unless a mode 3 call supplies one; it is also reset after every
        ' pass so one press is handled once.
        intIndex = FORCE_NONE_UN

        If (intMode = FORCE_START) Then
            intSts = STS.init
        End If
        If (intMode = FORCE_GO) Then
            intSts = intParam
        End If

        If (intMode = FORCE_USER) Then
            intIndex = intParam
        End If

        If (intMode = FORCE_TIMER) Then
            intIOMSG = intParam
            intMsgOption = intOption
        End If


        Do


            blnExit = False

            ' Lets pending window messages run before each state so the form can repaint between
            ' chained states.
            Application.DoEvents()

            If (intSts <> OldSts) Then
                OldSts = intSts
                io_DebugString("   #app STS: " & intSts.ToString, False)
            End If


            Select Case intSts


                Case STS.init
                    ' Clears the previous page's controls from the main form, then continues
                    ' straight to LAYOUT within the same call.
                    app_TogliControlli(fMain, False)

                    blnExit = True
                    intSts = STS.LAYOUT

                Case STS.LAYOUT
                    CtlSetup()
                    gblnOnChangePag = False

                    ' Names must be filled before GetLanguages copies them into the list rows.
                    SetupPageLngg()
                    idold = gidLngg

                    '#######################
                    '###   LOAD LANGUAGE   #
                    '#######################
                    blnRet = GetLanguages(idselect)

                    ' On success idselect holds the list row of the current language, not a LNGG
                    ' value; the list is shown scrolled to that row and the call returns to wait
                    ' for a press. With no language file found, an alarm is shown and the loop
                    ' goes on to done in the same call.
                    If (blnRet) Then

                        lstM.Visible = True
                        lstM.SelectedIndex = idselect
                        lstM.ItemVisible(lstM.SelectedIndex)
                        lstM.Focus()

                        intSts = STS.USERINPUT
                    Else
                        app_MsgBox(FORCE_ON, MSGBOXTYP.ALARM, lng_Gets(IDS.Lingua_non_disponibile), 2000, False, "")
                        blnExit = True
                        intSts = STS.done
                        intPage = app_GotoPag(gPagp)
                    End If

                Case STS.USERINPUT

                    ' Acts only when a mode 3 call passed an index of 0 or more; the values 1 and
                    ' 2 handled below equal CTL.BTNESC and CTL.BTNOK.
                    If (intIndex > FORCE_NONE_DK) Then

                        ' While a message box is on screen, a press only closes it and the page
                        ' stays in USERINPUT.
                        If (gblnMsgBoxView) Then
                            app_MsgBox(FORCE_FLDOFF, MSGBOXTYP.INFO, "", -1, False, "")
                        Else

                            Select Case intIndex
                                Case 1
                                    '######
                                    '###   b1: Esc
                                    '######
                                    blnExit = True
                                    intSts = STS.done
                                    intPage = app_GotoPag(gPagp)


                                Case 2
                                    '######
                                    '###   b2: OK
                                    '######
                                    intIndexExit = lstM.SelectedIndex
                                    ' idselect is reused here as the LNGG value held by the
                                    ' selected row, e.g. if row 1 holds LNGG.DE, idselect becomes
                                    ' LNGG.DE.
                                    idselect = aulstMdata(intIndexExit).intdat
                                    ' The choice is written to the ini file before switching, so
                                    ' it persists unless the printer step below writes the old
                                    ' value back.
                                    gauIni(C_SECTION_KEY_LNGG).Val = idselect.ToString
                                    app_IniWriteVal(C_SECTION_KEY_LNGG)

                                    gidLngg = idselect
                                    intIndexExit = lng_ChangeLanguage()

                                    ' After the switch, the names, the database list and the font
                                    ' are reloaded, so the confirmation text and later pages use
                                    ' the new language.
                                    SetupPageLngg()

                                    gblnDbOnLine = db_GetDBList()
                                    lng_SetFont(False)
                                    sipMobile = Nothing
                                    ' gastrLnggDes was just refilled, so the confirmation shows
                                    ' the language name in the new language.
                                    app_MsgBox(FORCE_ON, MSGBOXTYP.INFO, lng_Gets(IDS.Lingua_impostata) & vbLf & gastrLnggDes(idselect), 3000, False, "")

                                    ' Printer programming runs only when the language really
                                    ' changed; the buttons are hidden and disabled meanwhile and
                                    ' turned back on at the end of this block.
                                    If (idold <> gidLngg) Then
                                        'lingua cambiata
                                        'rimuovo controlli che potrebbero generare il crash
                                        gCtl.Ctl(CTL.BTNOK).ctl.Visible = FORCE_OFF
                                        gCtl.Ctl(CTL.BTNESC).ctl.Visible = FORCE_OFF
                                        gCtl.Ctl(CTL.BTNOK).ctl.Enabled = FORCE_OFF
                                        gCtl.Ctl(CTL.BTNESC).ctl.Enabled = FORCE_OFF

                                        ' For the mPLUS2 printer a failure is only reported and
                                        ' the new language stays in effect.
                                        If (gPrinter_mPLUS2) Then
                                            If (app_VerifyAndProgramPrinter_mPLUS2() <> ER_NONE) Then
                                                'ERRORE
                                                app_MsgBox(FORCE_ON, MSGBOXTYP.ALARM, lng_Gets(IDS.Errore) & vbLf & lng_Gets(IDS.Lingua_non_disponibile), 2000, False, "")
                                            End If

                                        Else

                                            ' For other printers a failure restores idold in
                                            ' gidLngg and in the ini file, switches back and
                                            ' leaves for the previous page; Exit Select leaves the
                                            ' button Select, skipping the re-enable lines and the
                                            ' choice of next page below.
                                            If (app_VerifyAndProgramPrinter() <> ER_NONE) Then
                                                'ERRORE
                                                gidLngg = idold
                                                gauIni(C_SECTION_KEY_LNGG).Val = idold.ToString
                                                app_IniWriteVal(C_SECTION_KEY_LNGG)
                                                intIndexExit = lng_ChangeLanguage()

                                                blnExit = True
                                                intSts = STS.done
                                                intPage = app_GotoPag(gPagp)
                                                Exit Select
                                            End If
                                        End If

                                        gCtl.Ctl(CTL.BTNOK).ctl.Visible = FORCE_ON
                                        gCtl.Ctl(CTL.BTNESC).ctl.Visible = FORCE_ON
                                        gCtl.Ctl(CTL.BTNOK).ctl.Enabled = FORCE_ON
                                        gCtl.Ctl(CTL.BTNESC).ctl.Enabled = FORCE_ON
                                    End If

                                    blnExit = True
                                    intSts = STS.done

                                    ' During startup (gblnOnInitMain) the next page is the standby
                                    ' page, otherwise the page held in gPagp.
                                    If (gblnOnInitMain) Then
                                        intPage = app_GotoPag(PAG.STBY)
                                    Else
                                        intPage = app_GotoPag(gPagp)
                                    End If


                            End Select
                        End If

                    End If

                Case STS.done
                    ' lstM was created by CtlSetup and is removed and disposed here; a new one is
                    ' built on the next layout.
                    fMain.Controls.Remove(lstM)
                    lstM.Dispose()

                    ' False ends the loop after this pass.
                    blnExit = FORCE_OFF

                    If (gblnMsgBoxView) Then app_MsgBox(FORCE_FLDOFF, MSGBOXTYP.INFO, "", -1, False, "")
                    If (gblnPrgBarView) Then app_ProgressBar(FORCE_FLDOFF, PROGRESSTYP.SETUP, 0, 100)

                    ' -1 parks the page in no state until the next start call, and -2 makes the
                    ' next visit log its first state.
                    intSts = FORCE_NONE_UN
                    OldSts = FORCE_UNDEFINED

                    ' Opens the next page, using the page value set by the branch that led here.
                    app_StartPag(gPag, FORCE_NONE_UN, intPage)

            End Select


            ' Ends the call unless the state just run asked to chain into the next one.
            If (Not blnExit) Then Exit Do
            intIndex = FORCE_NONE_UN

        Loop

    End Sub

    ''' <summary>
    ''' Fills lstM and aulstMdata with every language whose &lt;name&gt;.dll exists in App.strPath,
    ''' scanning LNGG values 0 to 27 in numeric order; ToString gives the enum name, so LNGG.DE
    ''' looks for DE.dll. In the USA market only US, CA and EU are listed, and the result is True if
    ''' at least one row was added.
    ''' </summary>
    Private Function GetLanguages(ByRef idselect As LNGG) As Boolean

        Dim intLNGidx As Integer
        Dim file As String
        Dim idLngg As LNGG

        GetLanguages = FORCE_OFF

        lstM.ItemsClear()

        idselect = LNGG.IT

        ' The current language's row defaults to 0 if gidLngg is not among the listed files.
        idselect = 0

        ' The row counter starts at -1 so the first match becomes row 0; ReDim Preserve then grows
        ' aulstMdata one row at a time.
        intLNGidx = FORCE_NONEL
        For idLngg = 0 To 27 Step 1

            file = App.strPath & idLngg.ToString & ".dll"

            If System.IO.File.Exists(file) Then

                If (gidMarket = GMARKET.USA) Then
                    If ((idLngg.ToString = "US") Or (idLngg.ToString = "CA") Or (idLngg.ToString = "EU")) Then
                        intLNGidx += 1
                        ReDim Preserve aulstMdata(intLNGidx)
                        GetLanguages = FORCE_ON

                        aulstMdata(intLNGidx).des = gastrLnggDes(idLngg)
                        aulstMdata(intLNGidx).intdat = idLngg

                        ' Languages are compared by name; if three files are found and the current
                        ' language is the third, idselect becomes 2.
                        If (idLngg.ToString = gidLngg.ToString) Then
                            idselect = intLNGidx
                        End If
                    End If
                Else
                    intLNGidx += 1
                    ReDim Preserve aulstMdata(intLNGidx)
                    GetLanguages = FORCE_ON

                    aulstMdata(intLNGidx).des = gastrLnggDes(idLngg)
                    aulstMdata(intLNGidx).intdat = idLngg

                    If (idLngg.ToString = gidLngg.ToString) Then
                        idselect = intLNGidx
                    End If
                End If
            End If

        Next

        ' All rows are handed to the list in one call after the scan.
        lstM.ItemsAdd(aulstMdata)
    End Function

    ''' <summary>
    ''' Builds the title label and the Esc and OK buttons through the shared gCtl table, whose
    ''' indices follow CTL, then creates lstM hidden with no selection; LAYOUT shows it only after
    ''' GetLanguages succeeds.
    ''' </summary>
    Private Function CtlSetup() As Integer

        Dim i As Integer

        ' CTL.last - 1 is 2, the index of the last of the three controls LBLTITLE, BTNESC and
        ' BTNOK.
        app_InitCtls(CTL.last - 1)

        i = CTL.LBLTITLE
        gCtl.Ctl(i).Text = lng_Gets(IDS.Selezionare_lingua)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.MSG, 10, 38, _
                            -1, 35, BTNHORMAP.last, CODCOLOR.BLUE, -1, "", ContentAlignment.TopRight)

        i = CTL.BTNESC
        gCtl.Ctl(i).Text = lng_Gets(IDS.Esc)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.BTNH, -1, -1, -1, -1, BTNHORMAP.ESC, CODCOLOR.BLACK, -1, "", ContentAlignment.TopRight)

        i = CTL.BTNOK
        gCtl.Ctl(i).Text = lng_Gets(IDS.Ok)

        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.BTNH, -1, -1, -1, -1, BTNHORMAP.OK, CODCOLOR.BLACK, -1, "", ContentAlignment.TopRight)

        lstM = New clsLstMobile

        '##########################################################
        '###   SETUP DETTAGLI  lstM
        '##########################################################
        With lstM
            .Standard = FORCE_ON
            .StandardTextAlignHor = StringAlignment.Center
            .StandardTextAlignVer = StringAlignment.Center
            .BackColor = Color.White
            .ColFrame = Color.Black
            .Font = New Drawing.Font(gstrFontUsed, 16, FontStyle.Bold)
            .ForeColor = Color.Black
            .ColorBackSel = gColBackButtonSelected
            .Grid = FORCE_ON
            .HeightItem = 28
            .LeftTextItem = 1
            .Location = New Point(16, 70)
            .Name = "lstM"
            .ScrollVerticalVisible = FORCE_ON
            .SelectedIndex = FORCE_NONE_UN
            .Size = New Size(293, 120)
            .Text = ""
            .TopTextItem = 0
            .Visible = FORCE_OFF

        End With

        '##########################################################

        fMain.SuspendLayout()

        ' Layout is suspended while the list and the three controls are added to the main form.
        fMain.Controls.Add(lstM)

        ' Adds indices 0 to 2, each made visible.
        For i = 0 To CTL.last - 1
            gCtl.Ctl(i).ctl.Visible = FORCE_ON
            fMain.Controls.Add(gCtl.Ctl(i).ctl)
        Next

        fMain.ResumeLayout(False)


    End Function

End Module

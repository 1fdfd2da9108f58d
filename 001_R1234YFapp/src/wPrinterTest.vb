' Runs the printer test page: it lists the languages whose resource file is present and lets the
' user pick one with OK or Esc. It then switches the global language to the chosen one for the
' test, reprograms the printer when needed and prints a sheet of that language's code page
' characters. wPrinterTest_Automa is the only public entry; callers pass a mode that resets the
' state, forces a state or delivers a pressed control index, and intSts keeps the state between
' calls. LAYOUT calls CtlSetup, then SetupPageLnggCodePage, then GetLanguages, because the list
' must exist and the labels must be built before the list is filled. The page leaves through the
' done state, which restores gidLngg to the language saved at layout, disposes the list and starts
' the next page.
Imports System.IO
Imports R1234YFapp.modLingue

''' <summary>
''' Page state machine for the printer test. A state that sets f_exit runs the next state in the
''' same call, so several states can run in one call while waiting states return to the caller.
''' </summary>
Module wPrinterTest
    ''' <summary>
    ''' States of the page; init and LAYOUT run back to back in one call, USERINPUT and
    ''' USERINPUT_MiniPlus_Selected wait for a control index delivered with mode 3, and done hands
    ''' over to the next page.
    ''' </summary>
    Private Enum STS
        init
        LAYOUT
        USERINPUT
        USERINPUT_MiniPlus_Selected
        done
    End Enum

    ''' <summary>
    ''' Control indexes into gCtl.Ctl; a pressed control arrives as one of these values through
    ''' intParam in mode 3. last is a count sentinel, so loops and app_InitCtls use last - 1, which
    ''' is 2 here, as the highest index.
    ''' </summary>
    Private Enum CTL
        LBLTITLE
        BTNESC
        BTNOK
        last
    End Enum

    ''' <summary>
    ''' Line formats passed to prn_AddLine; the values are the ModePrn flags.
    ''' </summary>
    Private Enum SETPRINT
        normal = ModePrn.PRN_NORMAL
        empaty_line = ModePrn.PRN_LF
        smallCharacter = ModePrn.PRN_42COL
        centered = ModePrn.PRN_24COL
    End Enum

    ''' <summary>
    ''' Code page selectors handed from the OK handler to Stampa, which picks the character table to
    ''' print by this value; they are module-private numbers 0 to 7, not Windows code page
    ''' identifiers.
    ''' </summary>
    Private Enum SETCODEPAGE As Byte
        SW_CP_1252_WEST_EUROPE = 0
        SW_CP_1250_CENTRAL_EUROPE
        SW_CP_1251_CYRILLIC
        SW_CP_1253_GREEK
        SW_CP_1254_TURKISH
        SW_CP_936_SIMPLE_CHINE
        SW_CP_949_KOREAN
        SW_CP_932_JAPANESE
    End Enum

    ''' <summary>
    ''' Current state; mode 1 sets it to init, mode 2 to any value, and done sets it to -1 so that
    ''' no Case matches until the page is entered again.
    ''' </summary>
    Private intSts As STS
    ''' <summary>
    ''' List control created by CtlSetup on each layout and disposed in done; the OK handler reads
    ''' its SelectedIndex to find the chosen language.
    ''' </summary>
    Private lstM As clsLstMobile
    ''' <summary>
    ''' Items shown in lstM, one per available language; intdat holds the LNGG value and des the
    ''' label, and the list index equals the array index because the whole array is passed to
    ''' ItemsAdd.
    ''' </summary>
    Private aulstMdata() As UDT_LSTCOLITEM
    ''' <summary>
    ''' Label per language, indexed by LNGG value from 0 to 27, joining the localized language name
    ''' with its code page tag; GetLanguages copies it into the list and the OK handler shows it in
    ''' its message boxes.
    ''' </summary>
    Private gastrLnggCodePageDes(27) As String

    ''' <summary>
    ''' Rebuilds all labels through lng_Gets on each call. The code page tag of each entry must
    ''' agree with the Select on idSel in the OK handler: for example RU and BG are tagged CP 1251
    ''' here and mapped to SW_CP_1251_CYRILLIC there.
    ''' </summary>
    Private Sub SetupPageLnggCodePage()
        '   array label pagine codici
        gastrLnggCodePageDes(LNGG.IT) = lng_Gets(IDS.Italiano) & " [CP 1252]"
        gastrLnggCodePageDes(LNGG.CR) = lng_Gets(IDS.Croato) & " [CP 1250]"
        gastrLnggCodePageDes(LNGG.DE) = lng_Gets(IDS.Tedesco) & " [CP 1252]"
        gastrLnggCodePageDes(LNGG.EN) = lng_Gets(IDS.Inglese) & " [CP 1252]"
        gastrLnggCodePageDes(LNGG.ES) = lng_Gets(IDS.Spagnolo) & " [CP 1252]"
        gastrLnggCodePageDes(LNGG.FR) = lng_Gets(IDS.Francese) & " [CP 1252]"
        gastrLnggCodePageDes(LNGG.GR) = lng_Gets(IDS.Greco) & " [CP 1253]"
        gastrLnggCodePageDes(LNGG.HU) = lng_Gets(IDS.Ungherese) & " [CP 1250]"
        gastrLnggCodePageDes(LNGG.NL) = lng_Gets(IDS.Olandese) & " [CP 1252]"
        gastrLnggCodePageDes(LNGG.PL) = lng_Gets(IDS.Polacco) & " [CP 1250]"
        gastrLnggCodePageDes(LNGG.PR) = lng_Gets(IDS.linguaPR) & " [CP 1252]"
        gastrLnggCodePageDes(LNGG.RU) = lng_Gets(IDS.Russo) & " [CP 1251]"
        gastrLnggCodePageDes(LNGG.CZ) = lng_Gets(IDS.Ceco) & " [CP 1250]"
        gastrLnggCodePageDes(LNGG.SL) = lng_Gets(IDS.Sloveno) & " [CP 1250]"
        gastrLnggCodePageDes(LNGG.SW) = lng_Gets(IDS.Svedese) & " [CP 1252]"
        gastrLnggCodePageDes(LNGG.FI) = lng_Gets(IDS.Finlandese) & " [CP 1252]"
        gastrLnggCodePageDes(LNGG.NO) = lng_Gets(IDS.Norvegese) & " [CP 1252]"
        gastrLnggCodePageDes(LNGG.DA) = lng_Gets(IDS.Danese) & " [CP 1252]"
        gastrLnggCodePageDes(LNGG.TK) = lng_Gets(IDS.Turco) & " [CP 1254]"
        gastrLnggCodePageDes(LNGG.BG) = lng_Gets(IDS.Bulgaro) & " [CP 1251]"
        gastrLnggCodePageDes(LNGG.RO) = lng_Gets(IDS.Romeno) & " [CP 1250]"
        gastrLnggCodePageDes(LNGG.CN) = lng_Gets(IDS.Cinese) & " [CP 936]"
        gastrLnggCodePageDes(LNGG.JP) = lng_Gets(IDS.Giapponese) & " [CP 932]"
        gastrLnggCodePageDes(LNGG.KO) = lng_Gets(IDS.Koreano) & " [CP 949]"
        gastrLnggCodePageDes(LNGG.US) = lng_Gets(IDS.Inglese) & " US [CP 1252]"
        gastrLnggCodePageDes(LNGG.CA) = lng_Gets(IDS.Canadese) & " [CP 1252]"
        gastrLnggCodePageDes(LNGG.EU) = lng_Gets(IDS.Spagnolo) & " US [CP 1252]"
    End Sub

    ''' <summary>
    ''' Builds the page's controls: title, Esc and OK buttons from the shared gCtl table plus a new
    ''' lstM, and adds them all to fMain. The list is left hidden; LAYOUT shows it only after
    ''' GetLanguages has filled it and found at least one language.
    ''' </summary>
    Private Function CtlSetup() As Integer
        Dim i As Integer

        Dim ict As Integer

        ' Called before any gCtl.Ctl entry of this page is filled, with the highest control index
        ' of the page.
        app_InitCtls(CTL.last - 1)

        ict = CTL.LBLTITLE
        gCtl.Ctl(ict).Text = lng_Gets(IDS.PrnTest_Select_Language_for_Printer_Test)
        app_LayoutAndSetCtl(ict, CTLLAYOUTTYPE.MSG, 10, 38, -1, 35, BTNHORMAP.last, CODCOLOR.BLUE, -1, "", ContentAlignment.TopRight)
        ict = CTL.BTNESC
        gCtl.Ctl(ict).Text = lng_Gets(IDS.Esc)
        app_LayoutAndSetCtl(ict, CTLLAYOUTTYPE.BTNH, -1, -1, -1, -1, BTNHORMAP.ESC, CODCOLOR.BLACK, -1, "", ContentAlignment.TopRight)
        ict = CTL.BTNOK
        gCtl.Ctl(ict).Text = lng_Gets(IDS.Ok)
        app_LayoutAndSetCtl(ict, CTLLAYOUTTYPE.BTNH, -1, -1, -1, -1, BTNHORMAP.OK, CODCOLOR.BLACK, -1, "", ContentAlignment.TopRight)

        ' A fresh instance on each layout, since done disposes the previous one.
        lstM = New clsLstMobile

        lstM.Standard = True
        lstM.StandardTextAlignHor = StringAlignment.Center
        lstM.StandardTextAlignVer = StringAlignment.Center
        lstM.BackColor = System.Drawing.Color.White
        lstM.ColFrame = System.Drawing.Color.Black
        lstM.Font = New System.Drawing.Font(gstrFontUsed, 12.0!, System.Drawing.FontStyle.Bold)
        lstM.ForeColor = System.Drawing.Color.Black
        lstM.ColorBackSel = gColBackButtonSelected
        lstM.Grid = True
        lstM.HeightItem = 28
        lstM.LeftTextItem = 1
        lstM.Location = New System.Drawing.Point(16, 70)
        lstM.Name = "lstM"
        lstM.ScrollVerticalVisible = True
        lstM.SelectedIndex = -1
        lstM.Size = New System.Drawing.Size(293, 120)
        lstM.Text = ""
        lstM.TopTextItem = 0
        lstM.Visible = False

        ' Prompt under the form; it is hidden during printing and in done, and shown again when
        ' the page goes back to waiting for OK.
        fMain.lblMsgBottom.Text = lng_Gets(IDS.Premere_Ok_per_stampare)
        fMain.lblMsgBottom.Visible = True

        ' Layout is suspended while controls are added, and ResumeLayout(False) resumes it without
        ' forcing an immediate layout pass.
        fMain.SuspendLayout()

        '   lstM
        fMain.Controls.Add(lstM)

        '   controlli inseriti by layout e non da designer.
        For i = 0 To CTL.last - 1
            ' Every control of this page is made visible and added to the form; the OK and Esc
            ' handlers later hide and show the buttons through these same gCtl entries.
            gCtl.Ctl(i).ctl.Visible = True
            fMain.Controls.Add(gCtl.Ctl(i).ctl)
        Next
        fMain.ResumeLayout(False)

    End Function

    ''' <summary>
    ''' Drives the page. Mode 1 restarts at init, 2 jumps to the state in intParam, 3 delivers the
    ''' pressed control index in intParam, 4 carries a message code and detail, and 0 just runs the
    ''' current state. A state that finishes sets f_exit and the next state, and the code jumps back
    ''' to Start_Automa with IntDoItem cleared, so one state only handles a given press.
    ''' </summary>
    Public Sub wPrinterTest_Automa(Optional ByVal intMode As Integer = 0, Optional intParam As Integer = -1, Optional ByVal intOption As Integer = -1)

        ' -2 never equals a state value, so the first pass after entry or after done always logs
        ' the state.
        Static intStsOld As Integer = -2
        ' Language active when the page was laid out; done puts gidLngg back to this value.
        Static idLnggOld As LNGG = -1
        ' Kept between calls: a board message that arrives while a state waits in DoEvents runs the
        ' page's done state in a nested call, which must still go to the page chosen.
        Static pagNext As PAG = PAG.init
        ' -1 means no control was pressed in this call.
        Dim IntDoItem As Integer = -1
        Dim msg As IOMSG = -1
        Dim msgd As Integer = -1
        Dim f_exit As Boolean
        Dim statoOk As Boolean
        Dim ie As Integer
        Dim idSel As LNGG
        Dim bCodePage As Byte


        ' The values set here are read by the first pass through the Select below.
        If intMode = 1 Then
            intSts = STS.init
        End If
        If intMode = 2 Then
            intSts = intParam
        End If
        If intMode = 3 Then
            IntDoItem = intParam
        End If
        If intMode = 4 Then
            msg = intParam
            msgd = intOption
        End If

        GoTo Start_Automa

Start_Automa:

        ' Each pass starts as a waiting pass; only a state that sets f_exit makes the code loop.
        f_exit = False
        ' Pending window and paint messages are processed on every pass before the state runs.
        System.Windows.Forms.Application.DoEvents()

        ' Logs only when the state changes, not on every waiting call.
        If intSts <> intStsOld Then
            intStsOld = intSts
            io_DebugString("   #app STS: " & intSts.ToString, False)
        End If

        Select Case intSts
            ' Removes the previous page's controls, then the layout runs in the same call.
            Case STS.init
                app_TogliControlli(fMain, False)
                f_exit = True
                intSts = STS.LAYOUT
            Case STS.LAYOUT
                ' CtlSetup must run before GetLanguages fills lstM, and SetupPageLnggCodePage
                ' before it too, since the list items copy their text from the labels.
                CtlSetup()
                gblnOnChangePag = False
                SetupPageLnggCodePage()
                ' Saved before any change so done and the printer branches can put the system
                ' language back.
                idLnggOld = gidLngg
                statoOk = GetLanguages(idSel)
                If statoOk Then
                    lstM.Visible = True
                    ' idSel is the list position of the current language, or 0 when that language
                    ' is not listed; that row becomes the selection.
                    lstM.SelectedIndex = idSel
                    lstM.ItemVisible(lstM.SelectedIndex)
                    lstM.Focus()
                    ' f_exit stays False, so the call returns and the page waits for a press.
                    intSts = STS.USERINPUT
                Else
                    ' No language file was found: an alarm is shown and the page leaves at once to
                    ' the page that app_GotoPag returns for gPagp.
                    app_MsgBox(True, MSGBOXTYP.ALARM, lng_Gets(IDS.Lingua_non_disponibile), 2000, False, "")
                    f_exit = True
                    intSts = STS.done
                    pagNext = app_GotoPag(gPagp)
                End If

            Case STS.USERINPUT
                ' Calls without a pressed control, including the loop-back pass, do nothing in
                ' this state.
                If IntDoItem > -1 Then
                    ' A press while a message box is open only closes the box; Exit Sub leaves the
                    ' state unchanged, so the user has to press again for the action.
                    If gblnMsgBoxView Then
                        app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")
                        Exit Sub
                    End If
                    Select Case IntDoItem
                        Case CTL.BTNESC
                            f_exit = True
                            intSts = STS.done
                            pagNext = app_GotoPag(gPagp)
                        Case CTL.BTNOK
                            ' The list position maps straight to aulstMdata, whose intdat gives
                            ' the LNGG value.
                            ie = lstM.SelectedIndex
                            idSel = CType(aulstMdata(ie).intdat, LNGG)
                            SetupPageLnggCodePage()
                            ' Maps the language to the table Stampa prints; for example HU gives
                            ' SW_CP_1250_CENTRAL_EUROPE, while IT, EN, US and any language not
                            ' named here fall to 1252.
                            Select Case idSel
                                Case LNGG.RU, LNGG.BG
                                    bCodePage = SETCODEPAGE.SW_CP_1251_CYRILLIC
                                Case LNGG.TK
                                    bCodePage = SETCODEPAGE.SW_CP_1254_TURKISH
                                Case LNGG.RO, LNGG.CZ, LNGG.SL, LNGG.PL, LNGG.CR, LNGG.HU
                                    bCodePage = SETCODEPAGE.SW_CP_1250_CENTRAL_EUROPE
                                Case LNGG.GR
                                    bCodePage = SETCODEPAGE.SW_CP_1253_GREEK
                                Case LNGG.CN
                                    bCodePage = SETCODEPAGE.SW_CP_936_SIMPLE_CHINE
                                Case LNGG.KO
                                    bCodePage = SETCODEPAGE.SW_CP_949_KOREAN
                                Case LNGG.JP
                                    bCodePage = SETCODEPAGE.SW_CP_932_JAPANESE
                                Case Else
                                    'all other Europe
                                    bCodePage = SETCODEPAGE.SW_CP_1252_WEST_EUROPE
                            End Select
                            ' gidLngg takes the chosen language for the test only; idLnggOld keeps
                            ' the system language for the restore.
                            gidLngg = idSel

                            ' The buttons and the prompt are hidden during the message boxes and
                            ' the print, and the DoEvents below lets the form repaint before those
                            ' steps run.
                            gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                            gCtl.Ctl(CTL.BTNESC).ctl.Visible = False

                            fMain.lblMsgBottom.Visible = False
                            System.Windows.Forms.Application.DoEvents()
                            ' Shows the chosen language with its code page tag, taken from the
                            ' label table by LNGG index.
                            app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.Printer_Test) & vbLf & lng_Gets(IDS.PrnTest_Selected_Language) & vbLf & gastrLnggCodePageDes(idSel), 2000, False, "")
                            'if  Printer_Test selected_Language language can't be set by GP
                            If gidLngg <> idLnggOld Then
                                ' Shown only when the chosen language differs from the saved one,
                                ' naming the saved language's label as the one that stays.
                                app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.Printer_Test) & vbLf & lng_Gets(IDS.PrnTest_System_Language_remains) & vbLf & gastrLnggCodePageDes(idLnggOld) & vbLf & lng_Gets(IDS.PrnTest_Please_go_in_setup_menu_to_change_it_permanently), 6000, False, "")
                            End If

                            ' The mPLUS2 printer is reprogrammed on every OK, and a failure only
                            ' shows an alarm before the sheet is printed anyway. The other printer
                            ' is reprogrammed only when the language changed, and a failure there
                            ' cancels the print.
                            If gPrinter_mPLUS2 Then
                                If app_VerifyAndProgramPrinter_mPLUS2() <> 0 Then app_MsgBox(True, MSGBOXTYP.ALARM, lng_Gets(IDS.Errore) & vbLf & lng_Gets(IDS.Lingua_non_disponibile), 2000, False, "")
                            Else
                                If gidLngg <> idLnggOld Then
                                    If app_VerifyAndProgramPrinter() <> 0 Then
                                        ' The saved language is put back before leaving through
                                        ' done.
                                        gidLngg = idLnggOld
                                        f_exit = True
                                        intSts = STS.done
                                        pagNext = app_GotoPag(gPagp)
                                        ' Exit Select leaves the Select on IntDoItem, skipping
                                        ' Stampa and the button restore; f_exit then loops into
                                        ' done.
                                        Exit Select
                                    End If
                                End If
                            End If
                            'print
                            Stampa(bCodePage)
                            ' On mPLUS2 the saved language is put back and the printer
                            ' reprogrammed with it right after printing, and the page stays in
                            ' USERINPUT for another OK.
                            If gPrinter_mPLUS2 Then
                                gidLngg = idLnggOld
                                'reset for koi
                                If app_VerifyAndProgramPrinter_mPLUS2() <> 0 Then 'reset for koi
                                    app_MsgBox(True, MSGBOXTYP.ALARM, lng_Gets(IDS.Errore) & vbLf & lng_Gets(IDS.Lingua_non_disponibile), 2000, False, "")
                                End If
                                fMain.lblMsgBottom.Visible = True
                            Else
                                ' The other printer keeps the test language after printing: a
                                ' prompt asks whether to continue, and the next state decides
                                ' whether to restore.
                                app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.Printer_Test) & vbLf & lng_Gets(IDS.PrnTest_Press_OK_to_continue_the_printer_test_or_Press_ESC_to_finish), -1, False, "")
                                f_exit = True
                                ' f_exit loops once into the new state with IntDoItem cleared, so
                                ' that pass does nothing and the call returns to wait.
                                intSts = STS.USERINPUT_MiniPlus_Selected
                            End If
                            ' Both print branches show the buttons again here.
                            gCtl.Ctl(CTL.BTNOK).ctl.Visible = True
                            gCtl.Ctl(CTL.BTNESC).ctl.Visible = True
                            System.Windows.Forms.Application.DoEvents()
                    End Select
                End If


            Case STS.USERINPUT_MiniPlus_Selected
                ' Waits for a press after a print on the printer that is not mPLUS2.
                If IntDoItem > -1 Then
                    ' Unlike USERINPUT, the open prompt is closed and the same press is still
                    ' handled.
                    If gblnMsgBoxView Then
                        app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")
                    End If
                    Select Case IntDoItem
                        Case CTL.BTNESC
                            ' Esc: if the test language differs from the saved one, the saved
                            ' language is restored and the printer reprogrammed before leaving.
                            If gidLngg <> idLnggOld Then
                                gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                                gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                                fMain.lblMsgBottom.Visible = False
                                System.Windows.Forms.Application.DoEvents()
                                gidLngg = idLnggOld
                                If app_VerifyAndProgramPrinter() <> 0 Then
                                    's bug miniPLUS cod page changed by software comesback selected by GP
                                    f_exit = True
                                    intSts = STS.done
                                    pagNext = app_GotoPag(gPagp)
                                    ' On failure Exit Select skips the button restore below and
                                    ' the loop leaves through done.
                                    Exit Select
                                End If
                            End If
                            gCtl.Ctl(CTL.BTNOK).ctl.Visible = True
                            gCtl.Ctl(CTL.BTNESC).ctl.Visible = True
                            System.Windows.Forms.Application.DoEvents()
                            ' Esc ends in done whether or not reprogramming was needed.
                            f_exit = True
                            intSts = STS.done
                            pagNext = app_GotoPag(gPagp)
                        Case CTL.BTNOK
                            ' OK goes back to USERINPUT with gidLngg still holding the test
                            ' language; the loop-back pass does nothing, and the next OK compares
                            ' the new choice with idLnggOld again.
                            fMain.lblMsgBottom.Visible = True
                            f_exit = True
                            intSts = STS.USERINPUT
                    End Select
                End If

            Case STS.done
                ' Restores the saved language whatever path led here; the list is removed and
                ' disposed, so the next layout must build a new one.
                gidLngg = idLnggOld
                fMain.Controls.Remove(lstM)
                lstM.Dispose()

                fMain.lblMsgBottom.Visible = False
                ' done runs once and returns after starting the next page.
                f_exit = False
                If gblnMsgBoxView Then
                    app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")
                End If
                If gblnPrgBarView Then
                    app_ProgressBar(False, PROGRESSTYP.SETUP, 0, 100)
                End If
                ' -1 matches no state, so later calls do nothing until mode 1 or 2 sets one;
                ' intStsOld -2 forces a log on the next entry.
                intSts = -1
                intStsOld = -2
                ' pagNext is the page chosen by the state that moved here.
                app_StartPag(gPag, -1, pagNext)
        End Select

        ' Waiting states return here; finished states clear the consumed press and run the next
        ' state in this same call.
        If Not f_exit Then
            Exit Sub
        Else
            IntDoItem = -1
            GoTo Start_Automa
        End If
    End Sub

    ''' <summary>
    ''' Fills aulstMdata and lstM with each language whose file App.strPath &amp; name &amp; ".dll"
    ''' exists, scanning LNGG values from IT up to 27 in numeric order. In the USA market only US,
    ''' CA and EU qualify. idselect returns the list position of gidLngg, or 0 when it is not
    ''' listed, and the result is True when at least one language was added.
    ''' </summary>
    Private Function GetLanguages(ByRef idselect As LNGG) As Boolean
        Dim f_languageOk As Boolean = False
        Dim idL As LNGG
        Dim strPathFileLingua As String
        Dim ies As Integer

        lstM.ItemsClear()
        idselect = LNGG.IT
        ' The 0 replaces the IT value above: by default the first list row is selected.
        idselect = 0
        'load list
        ies = -1
        idL = LNGG.IT
        Do
            strPathFileLingua = App.strPath & idL.ToString & ".dll"
            ' The enum name builds the file name, so RU looks for App.strPath & "RU.dll".
            If File.Exists(strPathFileLingua) Then
                If gidMarket = GMARKET.USA Then
                    If idL.ToString = "US" Or idL.ToString = "CA" Or idL.ToString = "EU" Then
                        ies += 1
                        ' ReDim Preserve to ies sizes the array to the count found so far; after
                        ' three matches ies is 2 and the array holds indexes 0 to 2.
                        ReDim Preserve aulstMdata(ies)
                        f_languageOk = True
                        aulstMdata(ies).des = gastrLnggCodePageDes(idL)
                        aulstMdata(ies).intdat = idL
                        ' Names are compared, so the current language is found by its enum name
                        ' and its position becomes the preselected row.
                        If idL.ToString = gidLngg.ToString Then idselect = ies
                    End If
                Else
                    ies += 1
                    ReDim Preserve aulstMdata(ies)
                    f_languageOk = True
                    aulstMdata(ies).des = gastrLnggCodePageDes(idL)
                    aulstMdata(ies).intdat = idL
                    If idL.ToString = gidLngg.ToString Then idselect = ies
                End If
            End If
            idL += 1
        Loop Until idL > 27
        ' The whole array goes to the list, keeping the list index equal to the array index.
        lstM.ItemsAdd(aulstMdata)
        Return f_languageOk
    End Function

    ''' <summary>
    ''' Queues the test sheet with prn_AddLine and sends it with prn_Print: four blank lines, the
    ''' centered title, the printer model, then the code page number, the languages it serves in
    ''' small characters and its character table. The Latin, Cyrillic and Greek tables are rows of
    ''' 16 characters behind a fixed indent.
    ''' </summary>
    Private Sub Stampa(CodePage As Byte)
        'Stampa validazione
        Dim RigaTestoDaStamp As String
        Dim UnRigo As String

        ' Four-space indent placed before every table row.
        Const tab = "    "

        Dim UniGiapp As System.Text.Encoding
        Dim Shift As System.Text.Encoding
        Dim Codice As Byte()

        prn_AddLine(SETPRINT.empaty_line, "1")
        prn_AddLine(SETPRINT.empaty_line, "1")
        prn_AddLine(SETPRINT.empaty_line, "1")
        prn_AddLine(SETPRINT.empaty_line, "1")
        prn_AddLine(SETPRINT.centered, lng_Gets(IDS.Printer_Test))
        prn_AddLine(SETPRINT.empaty_line, "1")
        RigaTestoDaStamp = "Printer Model: "
        ' The model line follows gPrinter_mPLUS2, the same flag that chose the reprogramming path.
        If gPrinter_mPLUS2 Then
            RigaTestoDaStamp &= "mPLUS2"
        Else
            RigaTestoDaStamp &= "MiniPLUS"
        End If
        prn_AddLine(SETPRINT.normal, RigaTestoDaStamp)
        prn_AddLine(SETPRINT.empaty_line, "1")

        Select Case CodePage
            Case SETCODEPAGE.SW_CP_1252_WEST_EUROPE
                '                               1234567890123456789012345678901
                prn_AddLine(SETPRINT.normal, "Code Page 1252")
                prn_AddLine(SETPRINT.smallCharacter, "Valid for languages:")
                prn_AddLine(SETPRINT.smallCharacter, "AF (Afrikaans), DA (Danish), DE (German), EN (English), ES (Spanish), FI (Finnish), FR (French), IN (Indonesian) IT (Italian), MS (Malaysian), NL (Dutch), NO (Norwegian), PT (Portuguese), SV (Swedish)")
                prn_AddLine(SETPRINT.empaty_line, "1")
                UnRigo = " !""#$%&'()*+,-./"
                prn_AddLine(SETPRINT.normal, tab & UnRigo)
                UnRigo = "0123456789:;<=>?"
                prn_AddLine(SETPRINT.normal, tab & UnRigo)
                UnRigo = "@ABCDEFGHIJKLMNO"
                prn_AddLine(SETPRINT.normal, tab & UnRigo)
                UnRigo = "PQRSTUVWXYZ[\]^_"
                prn_AddLine(SETPRINT.normal, tab & UnRigo)
                UnRigo = "`abcdefghijklmno"
                prn_AddLine(SETPRINT.normal, tab & UnRigo)
                UnRigo = "pqrstuvwxyz{|}~ "
                prn_AddLine(SETPRINT.normal, tab & UnRigo)
                UnRigo = "€ ‚ƒ„…†‡ˆ‰Š‹Œ Ž "
                prn_AddLine(SETPRINT.normal, tab & UnRigo)
                ' A doubled quote inside the literal is one quote character, so this row is 16
                ' characters like the others.
                UnRigo = " ‘’""""•–—˜™š›œ žŸ"
                prn_AddLine(SETPRINT.normal, tab & UnRigo)
                UnRigo = " ¡¢£¤¥¦§¨©ª«¬-®¯"
                prn_AddLine(SETPRINT.normal, tab & UnRigo)
                UnRigo = "°±²³´µ¶·¸¹º»¼½¾¿"
                prn_AddLine(SETPRINT.normal, tab & UnRigo)
                UnRigo = "ÀÁÂÃÄÅÆÇÈÉÊËÌÍÎÏ"
                prn_AddLine(SETPRINT.normal, tab & UnRigo)
                UnRigo = "ÐÑÒÓÔÕÖ×ØÙÚÛÜÝÞß"
                prn_AddLine(SETPRINT.normal, tab & UnRigo)
                UnRigo = "àáâãäåæçèéêëìíîï"
                prn_AddLine(SETPRINT.normal, tab & UnRigo)
                UnRigo = "ðñòóôõö÷øùúûüýþÿ"
                prn_AddLine(SETPRINT.normal, tab & UnRigo)

            Case SETCODEPAGE.SW_CP_1250_CENTRAL_EUROPE
                prn_AddLine(SETPRINT.normal, "Code Page 1250")
                prn_AddLine(SETPRINT.smallCharacter, "Valid for languages:")
                prn_AddLine(SETPRINT.smallCharacter, "CS (Czech), HR (Croatian), HU (Hungarian), PL (Polish), RO (Romanian), SK (Slovakian), SL (Slovenian), EN (English)")
                prn_AddLine(SETPRINT.empaty_line, "1")
                UnRigo = " !""#$%&'()*+,-./"
                prn_AddLine(SETPRINT.normal, tab & UnRigo)
                UnRigo = "0123456789:;<=>?"
                prn_AddLine(SETPRINT.normal, tab & UnRigo)
                UnRigo = "@ABCDEFGHIJKLMNO"
                prn_AddLine(SETPRINT.normal, tab & UnRigo)
                UnRigo = "PQRSTUVWXYZ[\]^_"
                prn_AddLine(SETPRINT.normal, tab & UnRigo)
                UnRigo = "`abcdefghijklmno"
                prn_AddLine(SETPRINT.normal, tab & UnRigo)
                UnRigo = "pqrstuvwxyz{|}~ "
                prn_AddLine(SETPRINT.normal, tab & UnRigo)
                UnRigo = "€ ‚ „…†‡ ‰Š‹ŚŤŽŹ"
                prn_AddLine(SETPRINT.normal, tab & UnRigo)
                UnRigo = " '’""""•–— ™š›śťžź"
                prn_AddLine(SETPRINT.normal, tab & UnRigo)
                UnRigo = " ˇ˘Ł¤Ą¦§¨©Ş«¬ ®Ż"
                prn_AddLine(SETPRINT.normal, tab & UnRigo)
                UnRigo = "°±˛ł´µ¶·¸ąş»Ľ˝ľż"
                prn_AddLine(SETPRINT.normal, tab & UnRigo)
                UnRigo = "ŔÁÂĂÄĹĆÇČÉĘËĚÍÎĎ"
                prn_AddLine(SETPRINT.normal, tab & UnRigo)
                UnRigo = "ĐŃŇÓÔŐÖ×ŘŮÚŰÜÝŢß"
                prn_AddLine(SETPRINT.normal, tab & UnRigo)
                UnRigo = "ŕáâăäĺćçčéęëěíîď"
                prn_AddLine(SETPRINT.normal, tab & UnRigo)
                UnRigo = "đńňóôőö÷řůúűüýţ˙"
                prn_AddLine(SETPRINT.normal, tab & UnRigo)

            Case SETCODEPAGE.SW_CP_1251_CYRILLIC
                prn_AddLine(SETPRINT.normal, "Code Page 1251")
                prn_AddLine(SETPRINT.smallCharacter, "Valid for languages:")
                prn_AddLine(SETPRINT.smallCharacter, "BG (Bulgarian), RU (Russian), UK (Ukrainian), EN (English)")
                prn_AddLine(SETPRINT.empaty_line, "1")
                UnRigo = " !""#$%&'()*+,-./"
                prn_AddLine(SETPRINT.normal, tab & UnRigo)
                UnRigo = "0123456789:;<=>?"
                prn_AddLine(SETPRINT.normal, tab & UnRigo)
                UnRigo = "@ABCDEFGHIJKLMNO"
                prn_AddLine(SETPRINT.normal, tab & UnRigo)
                UnRigo = "PQRSTUVWXYZ[\]^_"
                prn_AddLine(SETPRINT.normal, tab & UnRigo)
                UnRigo = "`abcdefghijklmno"
                prn_AddLine(SETPRINT.normal, tab & UnRigo)
                UnRigo = "pqrstuvwxyz{|}~ "
                prn_AddLine(SETPRINT.normal, tab & UnRigo)
                UnRigo = "ЂЃ‚ѓ„…†‡€‰Љ‹ЊЌЋЏ"
                prn_AddLine(SETPRINT.normal, tab & UnRigo)
                UnRigo = "ђ'’""""•–— ™љ›њќћџ"
                prn_AddLine(SETPRINT.normal, tab & UnRigo)
                UnRigo = " ЎўЈ¤Ґ¦§Ё©Є«¬ ®Ї"
                prn_AddLine(SETPRINT.normal, tab & UnRigo)
                UnRigo = "°±Ііґµ¶·ё№є»јЅѕї"
                prn_AddLine(SETPRINT.normal, tab & UnRigo)
                UnRigo = "АБВГДЕЖЗИЙКЛМНОП"
                prn_AddLine(SETPRINT.normal, tab & UnRigo)
                UnRigo = "РСТУФХЦЧШЩЪЫЬЭЮЯ"
                prn_AddLine(SETPRINT.normal, tab & UnRigo)
                UnRigo = "абвгдежзийклмноп"
                prn_AddLine(SETPRINT.normal, tab & UnRigo)
                UnRigo = "рстуфхцчшщъыьэюя"
                prn_AddLine(SETPRINT.normal, tab & UnRigo)

            Case SETCODEPAGE.SW_CP_1253_GREEK
                prn_AddLine(SETPRINT.normal, "Code Page 1253")
                prn_AddLine(SETPRINT.smallCharacter, "Valid for languages:")
                prn_AddLine(SETPRINT.smallCharacter, "EL (Greek), EN (English)")
                prn_AddLine(SETPRINT.empaty_line, "1")
                UnRigo = " !""#$%&'()*+,-./"
                prn_AddLine(SETPRINT.normal, tab & UnRigo)
                UnRigo = "0123456789:;<=>?"
                prn_AddLine(SETPRINT.normal, tab & UnRigo)
                UnRigo = "@ABCDEFGHIJKLMNO"
                prn_AddLine(SETPRINT.normal, tab & UnRigo)
                UnRigo = "PQRSTUVWXYZ[\]^_"
                prn_AddLine(SETPRINT.normal, tab & UnRigo)
                UnRigo = "`abcdefghijklmno"
                prn_AddLine(SETPRINT.normal, tab & UnRigo)
                UnRigo = "pqrstuvwxyz{|}~ "
                prn_AddLine(SETPRINT.normal, tab & UnRigo)
                ' Spaces fill the blank positions so the row keeps its 16-character width.
                UnRigo = "€ ‚ƒ„…†‡ ‰ ‹    "
                prn_AddLine(SETPRINT.normal, tab & UnRigo)
                UnRigo = " '’""""•–— ™ ›    "
                prn_AddLine(SETPRINT.normal, tab & UnRigo)
                UnRigo = " ΅Ά£¤¥¦§¨© «¬ ®―"
                prn_AddLine(SETPRINT.normal, tab & UnRigo)
                UnRigo = "°±²³΄µ¶·ΈΉΊ»Ό½ΎΏ"
                prn_AddLine(SETPRINT.normal, tab & UnRigo)
                UnRigo = "ΐΑΒΓΔΕΖΗΘΙΚΛΜΝΞΟ"
                prn_AddLine(SETPRINT.normal, tab & UnRigo)
                UnRigo = "ΠΡ ΣΤΥΦΧΨΩΪΫάέήί"
                prn_AddLine(SETPRINT.normal, tab & UnRigo)
                UnRigo = "ΰαβγδεζηθικλμνξο"
                prn_AddLine(SETPRINT.normal, tab & UnRigo)
                UnRigo = "πρςστυφχψωϊϋόύώ "
                prn_AddLine(SETPRINT.normal, tab & UnRigo)

            Case SETCODEPAGE.SW_CP_1254_TURKISH
                prn_AddLine(SETPRINT.normal, "Code Page 1254")
                prn_AddLine(SETPRINT.smallCharacter, "Valid for languages:")
                prn_AddLine(SETPRINT.smallCharacter, "TR (Turkish), EN (English)")
                prn_AddLine(SETPRINT.empaty_line, "1")
                UnRigo = " !""#$%&'()*+,-./"
                prn_AddLine(SETPRINT.normal, tab & UnRigo)
                UnRigo = "0123456789:;<=>?"
                prn_AddLine(SETPRINT.normal, tab & UnRigo)
                UnRigo = "@ABCDEFGHIJKLMNO"
                prn_AddLine(SETPRINT.normal, tab & UnRigo)
                UnRigo = "PQRSTUVWXYZ[\]^_"
                prn_AddLine(SETPRINT.normal, tab & UnRigo)
                UnRigo = "`abcdefghijklmno"
                prn_AddLine(SETPRINT.normal, tab & UnRigo)
                UnRigo = "pqrstuvwxyz{|}~ "
                prn_AddLine(SETPRINT.normal, tab & UnRigo)
                UnRigo = "€ ‚ „…†‡ ‰Š‹Œ   "
                prn_AddLine(SETPRINT.normal, tab & UnRigo)
                UnRigo = " '’""""•–— ™š›œ  Ÿ"
                prn_AddLine(SETPRINT.normal, tab & UnRigo)
                UnRigo = " ¡¢£¤¥¦§¨©ª«¬ ®¯"
                prn_AddLine(SETPRINT.normal, tab & UnRigo)
                UnRigo = "°±²³´µ¶·¸¹º»¼½¾¿"
                prn_AddLine(SETPRINT.normal, tab & UnRigo)
                UnRigo = "ÀÁÂÃÄÅÆÇÈÉÊËÌÍÎÏ"
                prn_AddLine(SETPRINT.normal, tab & UnRigo)
                UnRigo = "ĞÑÒÓÔÕÖ×ØÙÚÛÜİŞß"
                prn_AddLine(SETPRINT.normal, tab & UnRigo)
                UnRigo = "àáâãäåæçèéêëìíîï"
                prn_AddLine(SETPRINT.normal, tab & UnRigo)
                UnRigo = "ğñòóôõö÷øùúûüışÿ"
                prn_AddLine(SETPRINT.normal, tab & UnRigo)

            Case SETCODEPAGE.SW_CP_949_KOREAN
                prn_AddLine(SETPRINT.normal, "Code Page 949")
                prn_AddLine(SETPRINT.smallCharacter, "Valid for languages:")
                prn_AddLine(SETPRINT.smallCharacter, "KO (Korean), EN (English)")
                prn_AddLine(SETPRINT.empaty_line, "1")
                UnRigo = " !""#$%&'()*+,-./"
                prn_AddLine(SETPRINT.normal, tab & UnRigo)
                UnRigo = "0123456789:;<=>?"
                prn_AddLine(SETPRINT.normal, tab & UnRigo)
                UnRigo = "@ABCDEFGHIJKLMNO"
                prn_AddLine(SETPRINT.normal, tab & UnRigo)
                UnRigo = "PQRSTUVWXYZ[\]^_"
                prn_AddLine(SETPRINT.normal, tab & UnRigo)
                UnRigo = "`abcdefghijklmno"
                prn_AddLine(SETPRINT.normal, tab & UnRigo)
                UnRigo = "pqrstuvwxyz{|}~ "
                prn_AddLine(SETPRINT.normal, tab & UnRigo)
                ' This row is queued once as written and then again below after a code page 949
                ' conversion.
                UnRigo = "ㅂㅈㄷㄱㅅㅛㅕㅑㅐㅔ[{]}"
                prn_AddLine(SETPRINT.normal, tab & UnRigo)

                ' GetEncoding("ks_c_5601-1987") is the code page 949 encoding.
                UniGiapp = System.Text.Encoding.Unicode
                Shift = System.Text.Encoding.GetEncoding("ks_c_5601-1987")

                ' The row is encoded as UTF-16, converted to code page 949 bytes, and those bytes
                ' are decoded with Encoding.Default, so the queued line is the 949 byte sequence
                ' as read through the default code page rather than the original characters.
                Codice = System.Text.Encoding.Unicode.GetBytes(UnRigo)
                Codice = System.Text.Encoding.Convert(UniGiapp, Shift, Codice)
                UnRigo = ""
                UnRigo = System.Text.Encoding.Default.GetString(Codice, 0, Codice.Length)

                prn_AddLine(SETPRINT.normal, tab & UnRigo)
                ' The remaining rows are queued as written, without that conversion, and their
                ' lengths vary.
                UnRigo = "ᄐᄑᄒᄓᄔᄕᄖᄗᄘᄙᄚᄛᄜᄝᄞᄟ"
                prn_AddLine(SETPRINT.normal, tab & UnRigo)
                UnRigo = "ᄠᄡᄢᄣᄤᄥᄦᄧᄨᄩᄪᄫᄬᄭᄮᄯ"
                prn_AddLine(SETPRINT.normal, tab & UnRigo)
                UnRigo = "ᄰᄱᄲᄳᄴᄵᄶᄷᄸᄹᄺᄻᄼᄽᄾᄿ"
                prn_AddLine(SETPRINT.normal, tab & UnRigo)
                UnRigo = "ᅀᅁᅂᅃᅄᅅᅆᅇᅈᅉᅊᅋᅌᅍᅎᅏ"
                prn_AddLine(SETPRINT.normal, tab & UnRigo)
                UnRigo = "ᅐᅑᅒᅓᅔᅕᅖᅗᅘᅙ"
                prn_AddLine(SETPRINT.normal, tab & UnRigo)
                UnRigo = "ᅡᅢᅣᅤᅥᅦᅧᅨᅩᅪᅫᅬᅭᅮᅯ"
                prn_AddLine(SETPRINT.normal, tab & UnRigo)
                UnRigo = "ᅰᅱᅲᅳᅴᅵᅶᅷᅸᅹᅺᅻᅼᅽᅾᅿ"
                prn_AddLine(SETPRINT.normal, tab & UnRigo)
                UnRigo = "ᆀᆁᆂᆃᆄᆅᆆᆇᆈᆉᆊᆋᆌᆍᆎᆏ"
                prn_AddLine(SETPRINT.normal, tab & UnRigo)
                UnRigo = "ᆐᆑᆒᆓᆔᆕᆖᆗᆘᆙᆚᆛᆜᆝᆞᆟ"
                prn_AddLine(SETPRINT.normal, tab & UnRigo)
                UnRigo = "ᆠᆡᆢᆨᆩᆪᆫᆬᆭᆮᆯ"
                prn_AddLine(SETPRINT.normal, tab & UnRigo)
                UnRigo = "ᆰᆱᆲᆳᆴᆵᆶᆷᆸᆹᆺᆻᆼᆽᆾᆿ"
                prn_AddLine(SETPRINT.normal, tab & UnRigo)
                UnRigo = "ᇀᇁᇂᇃᇄᇅᇆᇇᇈᇉᇊᇋᇌᇍᇎᇏ"
                prn_AddLine(SETPRINT.normal, tab & UnRigo)
                UnRigo = "ᇐᇑᇒᇓᇔᇕᇖᇗᇘᇙᇚᇛᇜᇝᇞᇟ"
                prn_AddLine(SETPRINT.normal, tab & UnRigo)
                UnRigo = "ᇠᇡᇢᇣᇤᇥᇦᇧᇨᇩᇪᇫᇬᇭᇮᇯ"
                prn_AddLine(SETPRINT.normal, tab & UnRigo)
                UnRigo = "ᇰᇱᇲᇳᇴᇵᇶᇷᇸᇹ"
                prn_AddLine(SETPRINT.normal, tab & UnRigo)

        End Select

        ' One blank line ends the sheet whatever the code page.
        prn_AddLine(SETPRINT.empaty_line, "1")

        ' Sends the queued lines to the printer.
        prn_Print()

    End Sub
End Module

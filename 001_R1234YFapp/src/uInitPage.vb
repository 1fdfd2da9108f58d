' Runs the start-up page that shows the licence text, reports serial-number or checksum alarms, or
' walks the user through product activation, depending on gInitPageMode. wInitPage_Automa is a
' state machine kept in module state (intSts, the error counter, the reused txtEula box). Each
' call first applies its intMode argument, then loops through states for as long as a step asks to
' continue, and returns when a state must wait for a button. Button presses arrive as control
' indices through intMode 3. CtlSetup builds the gCtl controls and the licence box during LAYOUT,
' and the done state tears them down and starts the next page chosen by app_GotoPag. gInitPageMode
' must be set before the machine is restarted with intMode 1, because LAYOUT and every button
' branch read it.
Option Strict Off
Option Explicit On
Imports System.Drawing.Font
Imports System.Text

Module uInitPage

    ''' <summary>
    ''' Created once and reused on later entries. CtlSetup adds it to fMain in EULA mode, LAYOUT
    ''' fills and shows it, and the done state removes it from the form again.
    ''' </summary>
    Private txtEula As TextBox
    ''' <summary>
    ''' Picks which of the four flows the page runs. It is read when the controls are laid out and
    ''' again at every button, so changing it mid-flow changes what OK and Esc do.
    ''' </summary>
    Public gInitPageMode As INITPAGEMODE = INITPAGEMODE.EULA
    ''' <summary>
    ''' Every mode goes init, then LAYOUT, then USERINPUT. Activation goes on to USERINPUT2
    ''' (instructions shown), USERINPUT3 (code entry), USERINPUT4 (exit notice, needs OK) or
    ''' USERINPUT_EXIT (success, needs OK). done starts the next page.
    ''' </summary>
    Private Enum STS
        init
        LAYOUT
        USERINPUT
        USERINPUT2
        USERINPUT3
        USERINPUT4
        USERINPUT_EXIT
        done
    End Enum
    ''' <summary>
    ''' Module-level, so the state survives between calls to wInitPage_Automa; each call resumes
    ''' where the last one stopped.
    ''' </summary>
    Private intSts As STS
    ''' <summary>
    ''' Failed code entries since the last LAYOUT. Both wrong codes and failed EEPROM writes add to
    ''' it, and LAYOUT resets it to 0.
    ''' </summary>
    Private intCountErrorInputCode As Integer
    ' Layout: first row and row spacing of the key fields, and the size factor.
    Private Const Y_STD As Integer = 45
    ''' <summary>
    ''' Row n of the key fields sits at Y_STD + n * STEP_STD: the product key row at 45 + 35 = 80
    ''' and the activation code row at 45 + 70 = 115.
    ''' </summary>
    Private Const STEP_STD As Integer = 35
    ''' <summary>
    ''' Multiplies the licence box geometry and the entry font size; at 1 the values are used as
    ''' written.
    ''' </summary>
    Private Const DIM_PERCENT As Integer = 1
    ''' <summary>
    ''' Indexes into gCtl.Ctl. The order matters: loops run from 0 to last - 1, and activation shows
    ''' indices 0 to 3 by number (the two labels and two text fields). last is a count, not a
    ''' control.
    ''' </summary>
    Private Enum CTL
        LBLCODDES
        TXTCOD
        LBLCONTROCODDES
        TXTCONTROCOD
        BTNESC
        BTNOK
        BTNLEGAL
        last
    End Enum
    Public Enum INITPAGEMODE
        EULA
        SNERROR
        CHKERROR
        ACTIVATION
    End Enum
    ''' <summary>
    ''' Fills the gCtl slots with the product key, the labels and the buttons, lays them out and
    ''' adds them to fMain hidden. Only Esc and OK are then shown, and in EULA mode the licence box
    ''' is attached too. LAYOUT calls it before any mode-specific visibility changes.
    ''' </summary>
    Private Function CtlSetup() As Integer

        Dim i As Integer
        Dim bytStrSerial(14) As Byte
        Dim strStrSerial As String
        Dim ret As Boolean

        ' CTL.last - 1 is the highest control index, BTNLEGAL.
        app_InitCtls(CTL.last - 1)

        ' The buffer holds 15 bytes (indices 0 to 14), but only the first 14 are decoded below.
        ret = eepromGetPersonalCode(bytStrSerial)

        ' ASCII decoding turns any byte above 127 into "?", so the key is always 14 characters,
        ' even when the read failed.
        strStrSerial = System.Text.Encoding.ASCII.GetString(bytStrSerial, 0, 14)

        ' On a failed read, the localized error text replaces whatever bytes were decoded, so the
        ' key field shows an error word instead.
        If ret = False Then
            strStrSerial = lng_Gets(IDS.Errore)
        End If
        i = CTL.TXTCOD
        gCtl.Ctl(i).Text = strStrSerial
        ' Read-only value field at x 150, width 162, on row 1 (y 80). Its label is placed at x 2,
        ' width 147, on the same row.
        Call app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.VALMINI, 150, Y_STD + 1 * STEP_STD, 162)

        i = CTL.LBLCODDES
        gCtl.Ctl(i).Text = lng_Gets(IDS.Product_Activ_Key)
        Call app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.DESMINI, 2, Y_STD + 1 * STEP_STD, 147)


        i = CTL.TXTCONTROCOD
        ' Starts empty on every layout pass, so returning to LAYOUT after USERINPUT4 clears any
        ' earlier attempt.
        gCtl.Ctl(i).Text = ""
        Call app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.INPUTUSER, 150, Y_STD + 2 * STEP_STD, 162, , , , 20)

        i = CTL.LBLCONTROCODDES
        gCtl.Ctl(i).Text = lng_Gets(IDS.Activation_Code)
        Call app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.DESMINI, 2, Y_STD + 2 * STEP_STD, 147)


        i = CTL.BTNESC
        gCtl.Ctl(i).Text = lng_Gets(IDS.Esc)
        Call app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.BTNH, , , , , BTNHORMAP.ESC)

        i = CTL.BTNOK
        gCtl.Ctl(i).Text = lng_Gets(IDS.Ok)
        Call app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.BTNH, , , , , BTNHORMAP.OK)

        i = CTL.BTNLEGAL
        ' The "HELP=" prefix is part of the caption, so it counts toward the width computed below.
        gCtl.Ctl(i).Text = "HELP=" & lng_Gets(IDS.Legal)
        Call app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.BTNH, , , , , BTNHORMAP.H2)
        ' Overrides the position from the H2 slot. The width allows 8.6 px per character, capped
        ' at 215: a 12-character caption gives CInt(103.2) = 103, and a 30-character one gives
        ' 258, which is capped to 215.
        gCtl.Ctl(CTL.BTNLEGAL).ctl.Left = 130
        gCtl.Ctl(CTL.BTNLEGAL).ctl.Width = IIf(CInt(8.6 * (gCtl.Ctl(i).Text.Length)) > 215,
                                               215,
                                               CInt(8.6 * (gCtl.Ctl(i).Text.Length)))


        ' Layout is suspended while controls are added. ResumeLayout(False) at the end does not
        ' force an immediate relayout.
        fMain.SuspendLayout()
        Select Case gInitPageMode
            Case INITPAGEMODE.EULA
                ' Reuses the existing box on later entries, so its properties are reset here each
                ' time before it is added to the form again.
                If IsNothing(txtEula) Then
                    txtEula = New TextBox
                End If
                txtEula.BackColor = Color.Gray
                txtEula.Font = New Font("Arial", 8, FontStyle.Regular)
                txtEula.Location = New Point(23 * DIM_PERCENT, 41 * DIM_PERCENT)
                txtEula.Multiline = True
                txtEula.Name = "txtEula"
                txtEula.ScrollBars = ScrollBars.Vertical
                txtEula.Size = New Size(274 * DIM_PERCENT, 29 * DIM_PERCENT)
                txtEula.TabIndex = 0
                txtEula.Text = "(help)"
                ' Stays small and hidden until LAYOUT has loaded the text; LAYOUT then makes it
                ' 150 high and shows it.
                txtEula.Visible = False

                fMain.Controls.Add(txtEula)


        End Select

        ' Every control is added to the form hidden, and each mode then makes visible only the
        ' buttons it needs.
        For i = 0 To CTL.last - 1
            gCtl.Ctl(i).ctl.Visible = False
            fMain.Controls.Add(gCtl.Ctl(i).ctl)
        Next

        gCtl.Ctl(CTL.BTNESC).ctl.Visible = True
        gCtl.Ctl(CTL.BTNOK).ctl.Visible = True

        ' Legal stays hidden unless LAYOUT is in EULA mode.
        gCtl.Ctl(CTL.BTNLEGAL).ctl.Visible = False

        ' Set after app_LayoutAndSetCtl has run, so this is the font the entry field keeps.
        gCtl.Ctl(CTL.TXTCONTROCOD).ctl.Font = New Font("Arial", 9 * DIM_PERCENT, FontStyle.Regular)



        fMain.ResumeLayout(False)

    End Function
    ''' <summary>
    ''' intMode 0 resumes the current state with no input, 1 restarts at init, 2 jumps to the state
    ''' given in intParam, 3 delivers a control index (or Keys.F6) in intParam, and 4 stores a
    ''' message and its parameter. Each call keeps stepping until a state leaves xnext False.
    ''' </summary>
    Public Sub wInitPage_Automa(Optional ByVal intMode As Integer = 0,
                                Optional ByVal intParam As Integer = -1,
                                Optional ByVal intOption As Integer = -1)

        ' Remembers the last state written to the debug log, so a log line appears only when the
        ' state changes. done resets it to -2 so the next run logs init again.
        Static ev As Integer = -2
        ' Page returned by app_GotoPag and handed to app_StartPag in done.
        Dim xPagp As PAG = PAG.init
        Dim xnext As Boolean

        ' -1 means no control was pressed. States ignore any index outside 0 to CTL.last - 1.
        Dim xctlidx As Integer = -1
        Dim xmsg As IOMSG = -1
        Dim xmsgPar As Integer = -1
        Dim strMsg As String


        If intMode = 1 Then
            intSts = STS.init
        End If

        If intMode = 2 Then
            ' Option Strict Off lets any integer become the state. A value outside STS matches no
            ' case, and the call simply returns.
            intSts = intParam
        End If

        If intMode = 3 Then
            xctlidx = intParam
        End If

        If intMode = 4 Then
            xmsg = intParam
            xmsgPar = intOption
        End If

        Do
            xnext = False

            ' Lets the form repaint and handle pending events on every pass, including passes that
            ' end up waiting.
            Call Application.DoEvents()
            If intSts <> ev Then
                ev = intSts
                io_DebugString("   #app STS: " & intSts.ToString, False)
            End If

            Select Case intSts

                Case STS.init
                    ' Clears fMain through app_TogliControlli, then continues straight into LAYOUT
                    ' within the same call.
                    app_TogliControlli(fMain, False)
                    xnext = True
                    intSts = STS.LAYOUT

                Case STS.LAYOUT
                    ' Must run first: the mode branches below rely on the gCtl controls and
                    ' txtEula that it creates.
                    Call CtlSetup()
                    gblnOnChangePag = False
                    ' Each layout pass gets a fresh set of attempts, including the pass USERINPUT4
                    ' returns to when no days are left.
                    intCountErrorInputCode = 0

                    Select Case gInitPageMode
                        Case INITPAGEMODE.EULA

                            ' Looks for a file named after the current language in App.strPath,
                            ' with the .eula extension. If it is missing, the EN file is read
                            ' instead without checking that it exists.
                            strMsg = App.strPath & gidLngg.ToString & ".eula"
                            If System.IO.File.Exists(strMsg) = False Then
                                strMsg = App.strPath & LNGG.EN.ToString & ".eula"
                                strMsg = app_ReadTextFile(strMsg, True)
                            Else
                                strMsg = app_ReadTextFile(strMsg, True)
                            End If
                            ' In licence mode Esc is hidden, leaving only OK (accept) and Legal on
                            ' screen.
                            gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                            gCtl.Ctl(CTL.BTNLEGAL).ctl.Visible = True
                            txtEula.BackColor = Color.Black
                            txtEula.ForeColor = Color.White
                            txtEula.Height = 150 * DIM_PERCENT
                            txtEula.Text = strMsg
                            txtEula.Visible = True
                            txtEula.Focus()
                            ' Made read-only after focusing, so the text can be scrolled but not
                            ' edited.
                            txtEula.ReadOnly = True


                        Case INITPAGEMODE.SNERROR

                            ' Both error modes show an alarm and hide OK, so only Esc remains, and
                            ' Esc returns to gPagp.
                            Call app_MsgBox(True, MSGBOXTYP.ALARM, lng_Gets(IDS.Errore_Serial_Number))
                            gCtl.Ctl(CTL.BTNOK).ctl.Visible = False

                        Case INITPAGEMODE.CHKERROR

                            Call app_MsgBox(True, MSGBOXTYP.ALARM, lng_Gets(IDS.Errore_di_checksum) & vbLf & lng_Gets(IDS.Necessaria_calibrazione))
                            gCtl.Ctl(CTL.BTNOK).ctl.Visible = False

                        Case INITPAGEMODE.ACTIVATION

                            Dim xdaysleft As Double

                            ' The remaining days are shown through CInt, which rounds halves to
                            ' even: 12.6 shows 13, and 2.5 shows 2.
                            xdaysleft = app_GetTimeProduction()
                            ' An already activated unit is offered re-activation; otherwise the
                            ' message shows the 30-day rule and the days left.
                            If gblnUnitACActivated Then
                                strMsg = lng_Gets(IDS.AC1234X_is_already_activated) & vbLf &
                                         lng_Gets(IDS.Activate_product_now_again) & vbLf &
                                         lng_Gets(IDS.OK_Activate_now_ESC_to_quit)
                            Else
                                strMsg = lng_Gets(IDS.Product_Activation_is_required) & vbLf &
                                         lng_Gets(IDS.This_product_must_be_activated_within) & " " & 30 & " " & lng_Gets(IDS.days_to_continue_using) & vbLf & vbLf &
                                         CStr(CInt(xdaysleft)) & " " & lng_Gets(IDS.days_remaining) & vbLf & vbLf &
                                         lng_Gets(IDS.Activate_product_now) & vbLf &
                                         lng_Gets(IDS.OK_Activate_now_ESC_Remind_me_later)
                            End If

                            Call app_MsgBox(True, MSGBOXTYP.INFO, strMsg)

                    End Select
                    Call Application.DoEvents()

                    ' xnext stays False here, so the call returns and the next button press is
                    ' handled in USERINPUT.
                    intSts = STS.USERINPUT

                Case STS.USERINPUT

                    ' Keys.F6 is far above any CTL index, so callers can pass that key code
                    ' through mode 3 to mean the Legal button.
                    If xctlidx = Keys.F6 Then
                        xctlidx = CTL.BTNLEGAL
                    End If
                    If xctlidx > -1 And xctlidx < CTL.last Then
                        ' Hidden controls are ignored, so a button a mode has hidden cannot
                        ' trigger its branch.
                        If gCtl.Ctl(xctlidx).ctl.Visible Then
                            Select Case xctlidx
                                Case CTL.BTNESC
                                    Select Case gInitPageMode
                                        Case INITPAGEMODE.ACTIVATION
                                            ' Closes the activation prompt before the reminder
                                            ' replaces it.
                                            app_MsgBox(False)
                                            If gblnUnitACActivated = False Then
                                                strMsg = lng_Gets(IDS.Exiting_Product_Activation) & vbLf &
                                                         lng_Gets(IDS.Reminder_This_product_must_be_activated_in_) & " " & CStr(CInt(app_GetTimeProduction())) & " " & lng_Gets(IDS.days_to_continue_using) & vbLf &
                                                         lng_Gets(IDS.Premere_OK_per_continuare)

                                                app_MsgBox(True, MSGBOXTYP.ALARM, strMsg)
                                                gCtl.Ctl(CTL.BTNOK).ctl.Visible = True
                                                gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                                                xnext = True
                                                Call Application.DoEvents()
                                                ' USERINPUT4 shows only OK, so the reminder must be
                                                ' acknowledged before the page can be left.
                                                intSts = STS.USERINPUT4
                                            Else
                                                xnext = True
                                                intSts = STS.done
                                                ' Already activated: leave for the page in gPagp,
                                                ' which done starts.
                                                xPagp = app_GotoPag(gPagp)
                                            End If
                                        Case Else
                                            xnext = True
                                            intSts = STS.done
                                            xPagp = app_GotoPag(gPagp)
                                    End Select

                                Case CTL.BTNOK
                                    Select Case gInitPageMode
                                        Case INITPAGEMODE.EULA
                                            xnext = True
                                            intSts = STS.done
                                            ' After acceptance, a return to the legal page is
                                            ' redirected to the install page instead.
                                            If gPagp = PAG.LEGAL Then
                                                gPagp = PAG.INSTALL
                                            End If
                                            xPagp = app_GotoPag(gPagp)


                                        Case INITPAGEMODE.ACTIVATION

                                            Call app_MsgBox(False)
                                            strMsg = lng_Gets(IDS.Activation_Process) & vbLf &
                                                     lng_Gets(IDS.Manual_activation_use_your_web_browser_to_manually_register_this_product) & vbLf &
                                                     lng_Gets(IDS.Visit_the_activation_URL) & vbLf &
                                                     gauIni(INI.url_activation_page).Val & vbLf &
                                                     lng_Gets(IDS.Record_the_following_product_activation_key) & vbLf &
                                                     lng_Gets(IDS.You_will_need_enter_this_key_as_part_of_the_activation_process) & vbLf & vbLf &
                                                     lng_Gets(IDS.Premere_OK_per_continuare)

                                            app_MsgBox(True, MSGBOXTYP.INFO, strMsg)

                                            ' Shows CTL indices 0 to 3 (key label, key, code
                                            ' label, code field). Reordering CTL would change what
                                            ' appears here.
                                            For xCtl As Integer = 0 To 3
                                                gCtl.Ctl(xCtl).ctl.Visible = True
                                            Next
                                            xnext = True
                                            Call Application.DoEvents()
                                            ' USERINPUT2 waits for OK to dismiss the instructions
                                            ' before code entry starts.
                                            intSts = STS.USERINPUT2

                                        Case INITPAGEMODE.SNERROR

                                        Case INITPAGEMODE.CHKERROR

                                    End Select


                                Case CTL.BTNLEGAL
                                    xnext = True
                                    intSts = STS.done
                                    xPagp = app_GotoPag(PAG.LEGAL)
                            End Select
                        End If
                    End If

                Case STS.USERINPUT2

                    If xctlidx > -1 And xctlidx < CTL.last Then
                        If gCtl.Ctl(xctlidx).ctl.Visible Then
                            Select Case xctlidx
                                ' Same exit path as Esc in USERINPUT: a reminder and USERINPUT4 if
                                ' not activated, otherwise back to gPagp.
                                Case CTL.BTNESC
                                    app_MsgBox(False)
                                    If gblnUnitACActivated = False Then
                                        strMsg = lng_Gets(IDS.Exiting_Product_Activation) & vbLf &
                                                 lng_Gets(IDS.Reminder_This_product_must_be_activated_in_) & " " & CStr(CInt(app_GetTimeProduction())) & " " & lng_Gets(IDS.days_to_continue_using) & vbLf &
                                                 lng_Gets(IDS.Premere_OK_per_continuare)

                                        app_MsgBox(True, MSGBOXTYP.ALARM, strMsg)
                                        gCtl.Ctl(CTL.BTNOK).ctl.Visible = True
                                        gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                                        xnext = True
                                        Call Application.DoEvents()
                                        intSts = STS.USERINPUT4
                                    Else
                                        xnext = True
                                        intSts = STS.done
                                        xPagp = app_GotoPag(gPagp)
                                    End If

                                Case CTL.BTNOK
                                    Select Case gInitPageMode
                                        Case INITPAGEMODE.ACTIVATION
                                            app_MsgBox(False)
                                            xnext = True
                                            Call Application.DoEvents()
                                            ' After the instructions close, the cursor goes to the
                                            ' code field for typing.
                                            gCtl.Ctl(CTL.TXTCONTROCOD).ctl.Focus()
                                            intSts = STS.USERINPUT3
                                    End Select
                            End Select
                        End If
                    End If

                Case STS.USERINPUT3

                    If xctlidx > -1 And xctlidx < CTL.last Then
                        If gCtl.Ctl(xctlidx).ctl.Visible Then
                            Select Case xctlidx
                                Case CTL.BTNESC
                                    If gblnUnitACActivated = False Then
                                        strMsg = lng_Gets(IDS.Exiting_Product_Activation) & vbLf &
                                                 lng_Gets(IDS.Reminder_This_product_must_be_activated_in_) & " " & CStr(CInt(app_GetTimeProduction())) & " " & lng_Gets(IDS.days_to_continue_using) & vbLf &
                                                 lng_Gets(IDS.Premere_OK_per_continuare)

                                        app_MsgBox(True, MSGBOXTYP.ALARM, strMsg)
                                        gCtl.Ctl(CTL.BTNOK).ctl.Visible = True
                                        gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                                        xnext = True
                                        Call Application.DoEvents()
                                        intSts = STS.USERINPUT4
                                    Else
                                        xnext = True
                                        intSts = STS.done
                                        xPagp = app_GotoPag(gPagp)
                                    End If

                                Case CTL.BTNOK
                                    Select Case gInitPageMode
                                        Case INITPAGEMODE.ACTIVATION

                                            Dim xSnValid As Boolean
                                            Dim xisValid As Boolean
                                            Dim xinputCode As String

                                            xisValid = False
                                            xSnValid = False
                                            xinputCode = gCtl.Ctl(CTL.TXTCONTROCOD).ctl.Text

                                            ' The branch depends only on xisValid, which
                                            ' eepromIsRacValid fills through its second argument.
                                            xSnValid = eepromIsRacValid(xinputCode, xisValid)

                                            If xisValid = True Then


                                                strMsg = lng_Gets(IDS.Congratulations) & vbLf &
                                                         lng_Gets(IDS.AC1234X_has_been_successfully_activated) & vbLf & vbLf &
                                                         lng_Gets(IDS.Please_file_your_Registration_Code_in_a_safe_place_in_case_it_is_needed_a_later_date) & vbLf & vbLf &
                                                         lng_Gets(IDS.Premere_OK_per_continuare)

                                                ' The success message appears before registration is
                                                ' stored. If the write fails, the EEPROM error below
                                                ' replaces it and the unit stays unactivated.
                                                app_MsgBox(True, MSGBOXTYP.INFO, strMsg)

                                                ' The activated flag is set only after the EEPROM
                                                ' write succeeds. USERINPUT_EXIT then waits for OK.
                                                If eepromSetProductRegistration(True) Then
                                                    gblnUnitACActivated = True
                                                    xnext = True
                                                    Call Application.DoEvents()
                                                    intSts = STS.USERINPUT_EXIT
                                                Else
                                                    strMsg = "EEPROM " & lng_Gets(IDS.Errore) & vbLf &
                                                                 lng_Gets(IDS.Please_reenter_your_registration_code)
                                                    ' The state stays USERINPUT3 so the user can try
                                                    ' again. This failure also counts toward the attempt
                                                    ' limit.
                                                    app_MsgBox(True, MSGBOXTYP.ALARM, strMsg, 2000)
                                                    intCountErrorInputCode += 1
                                                    xnext = True
                                                    Call Application.DoEvents()
                                                    intSts = STS.USERINPUT3
                                                End If

                                            Else
                                                ' Attempts 1 to 5 each show a retry message and
                                                ' raise the counter from 0 to 5. The sixth failure
                                                ' finds 5 and shows the service message instead.
                                                If intCountErrorInputCode >= 5 Then
                                                    strMsg = lng_Gets(IDS.Entry_Code_ERROR) & vbLf &
                                                             lng_Gets(IDS.Please_contact_Technical_Service_for_assistance) & vbLf &
                                                             lng_Gets(IDS.XXX_XXX_XXXXXX_o_visit_URL) & ":" & vbLf &
                                                             gauIni(INI.url_activation_page).Val

                                                    app_MsgBox(True, MSGBOXTYP.ALARM, strMsg)
                                                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = True
                                                    gCtl.Ctl(CTL.BTNESC).ctl.Visible = False

                                                    xnext = True
                                                    Call Application.DoEvents()
                                                    ' After too many failures, only OK is left, and
                                                    ' USERINPUT4 decides whether the page can be left.
                                                    intSts = STS.USERINPUT4

                                                Else
                                                    strMsg = lng_Gets(IDS.Registration_Code_Invalid) & vbLf &
                                                             lng_Gets(IDS.Please_reenter_your_registration_code)
                                                    app_MsgBox(True, MSGBOXTYP.ALARM, strMsg, 2000)
                                                    intCountErrorInputCode += 1
                                                    xnext = True
                                                    Call Application.DoEvents()
                                                    intSts = STS.USERINPUT3
                                                End If
                                            End If

                                    End Select
                            End Select
                        End If
                    End If

                ' OK leaves the page only if days remain or the unit is activated. For example, 0
                ' days left and not activated goes back to LAYOUT, which rebuilds the page and
                ' resets the attempts.
                Case STS.USERINPUT4

                    If xctlidx > -1 And xctlidx < CTL.last Then
                        If gCtl.Ctl(xctlidx).ctl.Visible Then
                            Select Case xctlidx

                                Case CTL.BTNOK
                                    Select Case gInitPageMode
                                        Case INITPAGEMODE.ACTIVATION
                                            app_MsgBox(False)
                                            Dim xDaysLeft As Double
                                            xDaysLeft = app_GetTimeProduction()
                                            If xDaysLeft > 0 Or gblnUnitACActivated Then
                                                xnext = True
                                                intSts = STS.done
                                                xPagp = app_GotoPag(gPagp)

                                            Else
                                                xnext = True
                                                Call Application.DoEvents()
                                                intSts = STS.LAYOUT
                                            End If

                                    End Select
                            End Select
                        End If
                    End If

                ' After a successful activation, OK returns to the page in gPagp.
                Case STS.USERINPUT_EXIT

                    If xctlidx > -1 And xctlidx < CTL.last Then
                        If gCtl.Ctl(xctlidx).ctl.Visible Then
                            Select Case xctlidx
                                Case CTL.BTNOK
                                    Select Case gInitPageMode
                                        Case INITPAGEMODE.ACTIVATION

                                            xnext = True
                                            intSts = STS.done
                                            xPagp = app_GotoPag(gPagp)
                                    End Select
                            End Select
                        End If
                    End If


                Case STS.done
                    Select Case gInitPageMode

                        Case INITPAGEMODE.EULA

                            ' The licence box belongs to fMain only in EULA mode, so only then is
                            ' it removed.
                            fMain.Controls.Remove(txtEula)

                    End Select

                    xnext = False

                    ' Closes any message box or progress bar still open, so it does not carry over
                    ' onto the next page.
                    If gblnMsgBoxView Then
                        Call app_MsgBox(False)
                    End If
                    If gblnPrgBarView Then
                        Call app_ProgressBar(False)
                    End If
                    Call Application.DoEvents()
                    ' -1 is not an STS value, so later calls do nothing until mode 1 or 2 sets a
                    ' real state. ev returns to -2 so the next run logs from the start.
                    intSts = -1 : ev = -2
                    ' Starts the next page with the target chosen by the branch that led here.
                    Call app_StartPag(gPag, , xPagp)
            End Select


            ' Stops once a state needs user input; states that set xnext run the next state within
            ' the same call.
            If xnext = False Then
                Exit Sub
            End If

            ' Consumes the press, so a state reached in this same call does not see it. Without
            ' this, the OK that opens the instructions would also dismiss them at once in
            ' USERINPUT2.
            xctlidx = -1
        Loop

    End Sub

End Module

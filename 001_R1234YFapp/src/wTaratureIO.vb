' Runs the calibration screen for one of five ADCVAL inputs as a state machine, driven by repeated
' calls to wTaratureTXX_Automa with init, state-jump, key and I/O-message events. An init call
' picks the input from gPag, CtlSetup builds the title, message, numeric entry, unit and Esc/OK
' controls, and the I/O procedure TARATURE is started for that input. Each OK press validates the
' typed value, converts its unit and hands it to the I/O layer through AD_FLOATVALUE1: a first and
' a second reference value, plus a third value for B1_REFRIGERANTE or in production test. Warning
' and error messages from the I/O layer open message boxes whose OK/Esc answer goes back through
' AD_USER. A PROCEDURECOMPLETE message leads either to an abort report or to a success that
' records the calibration date and a file checksum in the settings.
Imports R1234YFapp.modApp
Imports R1234YFapp.modAppLayout
Imports R1234YFapp.modIo
Imports R1234YFapp.modLingue

Module wTaratureIO
    ''' <summary>
    ''' Current state, kept between calls so each event resumes where the previous call stopped; -1
    ''' after done, which matches no block until a new INIT.
    ''' </summary>
    Private intSts As STS
    Private Enum STS
        init
        LAYOUT
        STARTPROCEDURE
        INPUTZERO
        INPUTGAIN
        CHECKCALIBRATION
        WAITPHASE
        WAITUSER
        LAYOUTFINALE
        WAITFINALE
        done
    End Enum
    ''' <summary>
    ''' Control indexes into gCtl.Ctl. Key events arrive as these indexes, so BTNESC and BTNOK
    ''' double as key codes, and last bounds the valid range.
    ''' </summary>
    Private Enum CTL
        LBLTITLE
        LBLMSGVAL
        TXTVAL
        LBLVALUDM
        BTNESC
        BTNOK
        last
    End Enum
    ''' <summary>
    ''' Scratch for each typed value. It is overwritten at every OK and converted before being sent.
    ''' </summary>
    Private sngRiferimento As Single
    Private sng As Single
    Private str As String
    ''' <summary>
    ''' Chosen ADCVAL input. It selects the title, the unit, the entry format, the procedure
    ''' parameter and the settings entry written on success.
    ''' </summary>
    Private qualetaratura As ADCVAL
    ''' <summary>
    ''' Placeholder texts. CtlSetup overwrites the messages and, for any of the five inputs, the
    ''' title, unit and initial value before the controls are shown.
    ''' </summary>
    Private strTitle As String = "(title)"
    Private strMsgZero As String = "(msgzero)"
    Private strMsgVal As String = "(msgval)"
    Private strMsgCheckWeight As String = "(msgcheckweight)"
    Private strVal As String = "(val)"
    Private strUdm As String = "(u)"
    Private blnOkInput As Boolean = False
    ''' <summary>
    ''' Builds the screen for qualetaratura, so it must run after the init state has set it. Texts
    ''' come from lng_Gets, the controls are placed with app_LayoutAndSetCtl, and all six are made
    ''' visible and added to fMain.
    ''' </summary>
    Private Function CtlSetup() As Integer
        strMsgZero = lng_Gets(IDS.Appoggiare_il_primo_peso_di_riferimento_ed_inserire_il_valore) & vbLf & lng_Gets(IDS.Premere_OK_per_confermare)
        strMsgVal = lng_Gets(IDS.Appoggiare_il_secondo_peso_di_riferimento_ed_inserire_il_valore) & vbLf & lng_Gets(IDS.Premere_OK_per_confermare)
        strMsgCheckWeight = lng_Gets(IDS.Place_third_sample_weight) & vbLf & lng_Gets(IDS.Enter_the_corresponding_value) & vbLf & lng_Gets(IDS.Premere_OK_per_confermare)
        ' B1_REFRIGERANTE always uses the PESOK unit with a "00.000" entry. The other four use
        ' PESOK/"00.000" only when gblnSAE is set and otherwise use PESO with an integer "0"
        ' entry.
        Select Case qualetaratura
            Case ADCVAL.B1_REFRIGERANTE
                strTitle = lng_Gets(IDS.Taratura_bilancia_bombola)
                strUdm = app_GetsUdm(DIMENSION.PESOK)
                strVal = "00.000"
            Case ADCVAL.B2_OLIOIN
                strTitle = lng_Gets(IDS.Taratura_bilancia_in_oil) & " (1)"
                If gblnSAE Then
                    strUdm = app_GetsUdm(DIMENSION.PESOK)
                    strVal = "00.000"
                Else
                    strUdm = app_GetsUdm(DIMENSION.PESO)
                    strVal = "0"
                End If
            Case ADCVAL.B3_OLIOOUT
                strTitle = lng_Gets(IDS.Taratura_bilancia_out_oil)
                If gblnSAE Then
                    strUdm = app_GetsUdm(DIMENSION.PESOK)
                    strVal = "00.000"
                Else
                    strUdm = app_GetsUdm(DIMENSION.PESO)
                    strVal = "0"
                End If
            Case ADCVAL.B4_TRACCIANTE
                strTitle = lng_Gets(IDS.Taratura_bilancia_tracciante)
                If gblnSAE Then
                    strUdm = app_GetsUdm(DIMENSION.PESOK)
                    strVal = "00.000"
                Else
                    strUdm = app_GetsUdm(DIMENSION.PESO)
                    strVal = "0"
                End If
            Case ADCVAL.B5_OLIOIN2
                strTitle = lng_Gets(IDS.Taratura_bilancia_in_oil) & " (2)"
                If gblnSAE Then
                    strUdm = app_GetsUdm(DIMENSION.PESOK)
                    strVal = "00.000"
                Else
                    strUdm = app_GetsUdm(DIMENSION.PESO)
                    strVal = "0"
                End If
        End Select

        ' app_InitCtls is given the highest control index, CTL.last - 1, before any gCtl.Ctl entry
        ' is filled.
        app_InitCtls(CTL.last - 1)
        Dim c As Integer = 0
        With gCtl.Ctl(CTL.LBLTITLE)
            .Text = strTitle
        End With
        app_LayoutAndSetCtl(CTL.LBLTITLE, CTLLAYOUTTYPE.TITLE, 10, 40)
        c = CTL.LBLMSGVAL
        With gCtl.Ctl(c)
            .Text = strMsgZero
        End With
        ' The message label starts with the first-weight prompt. The states later swap it for the
        ' second and third prompts and back.
        app_LayoutAndSetCtl(c, CTLLAYOUTTYPE.MSG, 10, 70, , 60)
        c = CTL.TXTVAL
        With gCtl.Ctl(c)
            .Text = strVal
        End With
        ' The "00.000" mask is passed exactly when the initial text set above is "00.000", so the
        ' mask and the default value stay consistent.
        If gblnSAE Or qualetaratura = ADCVAL.B1_REFRIGERANTE Then
            app_LayoutAndSetCtl(c, CTLLAYOUTTYPE.TXT, 170, 150, 90, , , , 5, "00.000")
        Else
            app_LayoutAndSetCtl(c, CTLLAYOUTTYPE.TXT, 170, 150, 90, , , , 5)
        End If
        ' The entry box is cast to clsEditMobile. This only holds if app_LayoutAndSetCtl created
        ' that type for CTLLAYOUTTYPE.TXT.
        CType(gCtl.Ctl(c).ctl, clsEditMobile).Numeric = True
        c = CTL.LBLVALUDM
        With gCtl.Ctl(c)
            .Text = strUdm
        End With
        app_LayoutAndSetCtl(c, CTLLAYOUTTYPE.UDM, 270, 158)
        c = CTL.BTNESC
        With gCtl.Ctl(c)
            .Text = lng_Gets(IDS.Esc)
        End With
        app_LayoutAndSetCtl(c, CTLLAYOUTTYPE.BTNH, , , , , BTNHORMAP.ESC)
        c = CTL.BTNOK
        With gCtl.Ctl(c)
            .Text = lng_Gets(IDS.Ok)
        End With
        app_LayoutAndSetCtl(c, CTLLAYOUTTYPE.BTNH, , , , , BTNHORMAP.OK)

        ' Layout is suspended while the six controls are added in index order, from LBLTITLE to
        ' BTNOK, and then resumed without forcing a layout pass.
        fMain.SuspendLayout()
        For c = CTL.LBLTITLE To CTL.last - 1
            gCtl.Ctl(c).ctl.Visible = True
            fMain.Controls.Add(gCtl.Ctl(c).ctl)
        Next
        fMain.ResumeLayout(False)
    End Function
    ''' <summary>
    ''' Event entry point. intMode tells how to read intParam: a state for GOTOSTS, a control index
    ''' for KEYPC, or an IOMSG for IOMESSAGE with intOption as its code. Each call runs the current
    ''' state block once, and repeats the loop only while a block sets blnGoNext.
    ''' </summary>
    Public Sub wTaratureTXX_Automa(Optional ByVal intMode As AUTOMA = AUTOMA.none, Optional ByVal intParam As Integer = -1, Optional ByVal intOption As Integer = -1)
        ' Last state written to the debug log. It starts at -2, a value no state has, so the first
        ' pass always logs.
        Static mc As Integer = -2
        Dim blnGoNext As Boolean
        Dim intKeyPcKey As Integer = -1
        Dim enuIoMsg As IOMSG = -1
        Dim intIoMsgCode As Integer = -1
        Dim intIoMsgOpt As Integer = -1
        Dim intCtlidx As Integer = 0
        Dim pagSucc As PAG
        Dim dimDim As DIMENSION

        'MODULE INIT
        If intMode = AUTOMA.INIT Then intSts = STS.init

        ' GOTOSTS jumps straight to any state, bypassing the checks the states normally make.
        If intMode = AUTOMA.GOTOSTS Then intSts = intParam
        'MODULE Keypc MANAGE
        If intMode = AUTOMA.KEYPC Then intKeyPcKey = intParam
        ' For I/O messages the code carries options in its upper 16 bits and the message number in
        ' its lower 16 bits; they are split below.
        If intMode = AUTOMA.IOMESSAGE Then
            enuIoMsg = intParam
            intIoMsgCode = intOption
        End If

        'Debug
        If enuIoMsg > -1 Then io_DebugString("     !app MSG: " & enuIoMsg.ToString)

        ' Example: a code of &H20000 Or 176 gives intIoMsgOpt = &H20000 and intIoMsgCode = 176.
        If enuIoMsg = IOMSG._ERROR Or enuIoMsg = IOMSG._WARNING Then
            intIoMsgOpt = intIoMsgCode And &HFFFF0000
            intIoMsgCode = intIoMsgCode And &HFFFF
            ' Option bits choose the buttons: &H20000 shows Esc and &H10000 shows OK. In the
            ' example above, Esc is shown and OK is hidden. Any nonzero result converts to True.
            gCtl.Ctl(CTL.BTNESC).ctl.Visible = intIoMsgOpt And &H20000
            gCtl.Ctl(CTL.BTNOK).ctl.Visible = intIoMsgOpt And &H10000
        End If

        ' A completion code of 2 or more is kept as the abort id and flags a procedure abort,
        ' unless the user already aborted. Completion always moves to LAYOUTFINALE, whatever state
        ' was current.
        If enuIoMsg = IOMSG.PROCEDURECOMPLETE Then
            If intIoMsgCode >= 2 Then
                gblnAbortProcId = intIoMsgCode
                If Not gblnAbortUser Then gblnAbortProc = True
            End If
            intSts = STS.LAYOUTFINALE
        End If

        ' Messages are handled before the state blocks, so a state set here runs in this same
        ' call, with intKeyPcKey still -1.
        Select Case enuIoMsg
            Case IOMSG._WARNING
                Select Case intIoMsgCode
                    ' 173 opens a wait alarm. 174 closes the box and leaves only OK visible. 175
                    ' reports completion and waits for the user.
                    Case 173
                        str = lng_Gets(IDS.Attendere_prego)
                        app_MsgBox(True, MSGBOXTYP.ALARM, str)
                    Case 174
                        app_MsgBox(False, MSGBOXTYP.INFO, "")
                        gCtl.Ctl(CTL.BTNOK).ctl.Visible = True
                        gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                    Case 175
                        str = lng_Gets(IDS.Procedura_completata) & vbLf & lng_Gets(IDS.Premere_OK_per_confermare)
                        app_MsgBox(True, MSGBOXTYP.INFO, str)
                        intSts = STS.WAITUSER
                End Select
            Case IOMSG._ERROR
                Select Case intIoMsgCode
                    ' 176 is a rejected calibration. The user's OK (retry) or Esc (exit) is
                    ' collected in WAITUSER.
                    Case 176
                        str = lng_Gets(IDS.Errore) & vbLf & lng_Gets(IDS.Calibrazione_rifiutata) & vbLf & lng_Gets(IDS.OK_per_Ritentare_ESC_per_uscire)
                        app_MsgBox(True, MSGBOXTYP.ALARM, str)
                        intSts = STS.WAITUSER
                End Select
        End Select

' Loop target: a block that sets blnGoNext runs the next state at once, without waiting for
' another event.
LOOPREENTRY:
        blnGoNext = False
        ' Lets the form process pending UI events on each pass.
        Application.DoEvents()

        'DebugString
        If intSts <> mc Then
            mc = intSts
            io_DebugString("   #app STS: " & intSts.ToString)
        End If

        'BLOCKS
        Select Case intSts
            Case STS.init
                app_TogliControlli(fMain)
                ' Pages T10, T20, T30, T40 and T70 map to the five inputs. Any other page leaves
                ' qualetaratura as it was from the previous run.
                Select Case gPag
                    Case PAG.T10
                        qualetaratura = ADCVAL.B1_REFRIGERANTE
                    Case PAG.T20
                        qualetaratura = ADCVAL.B2_OLIOIN
                    Case PAG.T30
                        qualetaratura = ADCVAL.B3_OLIOOUT
                    Case PAG.T40
                        qualetaratura = ADCVAL.B4_TRACCIANTE
                    Case PAG.T70
                        qualetaratura = ADCVAL.B5_OLIOIN2
                End Select
                blnGoNext = True
                intSts = STS.LAYOUT
            Case STS.LAYOUT
                CtlSetup()
                gblnOnChangePag = False
                intSts = STS.STARTPROCEDURE
                blnGoNext = True
            ' The next state is set before the procedure starts, so the screen is already waiting
            ' for the first value.
            Case STS.STARTPROCEDURE
                intSts = STS.INPUTZERO
                'Go procedure
                Dim intProc As Integer = qualetaratura
                ' In production test mode the upper 16 bits of the parameter are all set. The
                ' input id stays in the lower 16 bits.
                If gintProductionTest >= 0 Then
                    intProc = qualetaratura Or &HFFFF0000
                Else
                    intProc = qualetaratura
                End If
                io_GoProcedure(IOPROC.TARATURE, intProc)
                gCtl.Ctl(CTL.TXTVAL).ctl.Focus()
            ' First reference value. Esc leaves for the previous page (gPagp) and marks the
            ' production test as skipped.
            Case STS.INPUTZERO
                If intKeyPcKey > -1 Then
                    Select Case intKeyPcKey
                        Case CTL.BTNESC
                            blnGoNext = True
                            pagSucc = app_GotoPag(gPagp)
                            intSts = STS.done
                            gintProductionTestStatus = TEST_STATUS.SKIPPED
                        Case CTL.BTNOK

                            ' The prompt switches to the second weight here, before validation. A
                            ' rejected entry therefore leaves the second-weight prompt on screen
                            ' while the state still waits for the first value.
                            gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = strMsgVal
                            gCtl.Ctl(CTL.LBLMSGVAL).ctl.Height = 58
                            gCtl.Ctl(CTL.TXTVAL).ctl.Focus()
                            ' Trailing spaces are dropped and a comma becomes a dot, so "2,5 " is
                            ' read as 2.5.
                            str = gCtl.Ctl(CTL.TXTVAL).ctl.Text.TrimEnd(" "c)
                            str = str.Replace(","c, "."c)
                            blnOkInput = False

                            ' The value is accepted only if it is non-empty, passes
                            ' app_IsNumericString and is zero or more. Zero is accepted.
                            If str <> "" Then
                                If app_IsNumericString(str) Then
                                    sngRiferimento = str

                                    If sngRiferimento >= 0 Then blnOkInput = True
                                End If
                            End If

                            ' A rejected value shows an alarm for 2000 and returns without
                            ' changing state, so the user can correct it and press OK again.
                            If blnOkInput = False Then
                                app_MsgBox(True, MSGBOXTYP.ALARM, lng_Gets(IDS.Il_valore_non_e_corretto), 2000)
                                gCtl.Ctl(CTL.TXTVAL).ctl.Focus()
                                Exit Sub
                            End If

                            ' B1_REFRIGERANTE is handled in PESOK and the other four in PESO.
                            Select Case qualetaratura
                                Case ADCVAL.B1_REFRIGERANTE
                                    dimDim = DIMENSION.PESOK
                                Case ADCVAL.B2_OLIOIN
                                    dimDim = DIMENSION.PESO
                                Case ADCVAL.B3_OLIOOUT
                                    dimDim = DIMENSION.PESO
                                Case ADCVAL.B4_TRACCIANTE
                                    dimDim = DIMENSION.PESO
                                Case ADCVAL.B5_OLIOIN2
                                    dimDim = DIMENSION.PESO
                            End Select
                            ' Under gblnSAE, a PESO input is multiplied by 1000: 1.5 typed for
                            ' B2_OLIOIN is sent as 1500, while 1.5 for B1_REFRIGERANTE is sent as
                            ' 1.5. Otherwise, EN-metric entries are converted to EU units.
                            If gblnSAE Then
                                If dimDim <> DIMENSION.PESOK Then sngRiferimento = sngRiferimento * 1000
                            Else
                                If gidMetrica = GMETRICA.EN Then sngRiferimento = app_ValConvert(sngRiferimento, dimDim, GMETRICA.EN, GMETRICA.EU)
                            End If
                            ' The I/O layer reads each reference value from AD_FLOATVALUE1, in the
                            ' order the states send them.
                            io_SetValue(IOTODLL.AD_FLOATVALUE1, sngRiferimento)
                            ' After sending, the field is cleared to -1 and the entry box is reset
                            ' to its default text for the next value.
                            sngRiferimento = -1
                            If gblnSAE Or qualetaratura = ADCVAL.B1_REFRIGERANTE Then
                                gCtl.Ctl(CTL.TXTVAL).ctl.Text = "00.000"
                            Else
                                gCtl.Ctl(CTL.TXTVAL).ctl.Text = "0"
                            End If
                            intSts = STS.INPUTGAIN
                    End Select
                End If
            ' Second reference value, parsed and converted the same way. Esc here returns to
            ' MENUTARATURE instead of the previous page.
            Case STS.INPUTGAIN
                If intKeyPcKey > -1 Then
                    Select Case intKeyPcKey
                        Case CTL.BTNESC
                            blnGoNext = True
                            pagSucc = app_GotoPag(PAG.MENUTARATURE)
                            intSts = STS.done
                            gintProductionTestStatus = TEST_STATUS.SKIPPED
                        Case CTL.BTNOK
                            ' The third-weight prompt is shown only when a third value will be
                            ' asked for; otherwise the label keeps its current text.
                            If qualetaratura = ADCVAL.B1_REFRIGERANTE Or gintProductionTest >= 0 Then gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = strMsgCheckWeight
                            gCtl.Ctl(CTL.LBLMSGVAL).ctl.Height = 58
                            str = gCtl.Ctl(CTL.TXTVAL).ctl.Text.TrimEnd(" "c)
                            str = str.Replace(","c, "."c)
                            blnOkInput = False

                            If str <> "" Then
                                If app_IsNumericString(str) Then
                                    sngRiferimento = str

                                    If sngRiferimento >= 0 Then blnOkInput = True
                                End If
                            End If

                            If blnOkInput = False Then
                                app_MsgBox(True, MSGBOXTYP.ALARM, lng_Gets(IDS.Il_valore_non_e_corretto), 2000)
                                gCtl.Ctl(CTL.TXTVAL).ctl.Focus()
                                Exit Sub
                            End If

                            Select Case qualetaratura
                                Case ADCVAL.B1_REFRIGERANTE
                                    dimDim = DIMENSION.PESOK
                                Case ADCVAL.B2_OLIOIN
                                    dimDim = DIMENSION.PESO
                                Case ADCVAL.B3_OLIOOUT
                                    dimDim = DIMENSION.PESO
                                Case ADCVAL.B4_TRACCIANTE
                                    dimDim = DIMENSION.PESO
                                Case ADCVAL.B5_OLIOIN2
                                    dimDim = DIMENSION.PESO
                            End Select
                            If gblnSAE Then
                                If dimDim <> DIMENSION.PESOK Then sngRiferimento = sngRiferimento * 1000
                            Else
                                If gidMetrica = GMETRICA.EN Then sngRiferimento = app_ValConvert(sngRiferimento, dimDim, GMETRICA.EN, GMETRICA.EU)
                            End If
                            io_SetValue(IOTODLL.AD_FLOATVALUE1, sngRiferimento)
                            ' A third value is collected only for B1_REFRIGERANTE or in production
                            ' test. All other runs go straight to waiting for the procedure.
                            If qualetaratura = ADCVAL.B1_REFRIGERANTE Or gintProductionTest >= 0 Then
                                intSts = STS.CHECKCALIBRATION
                            Else
                                intSts = STS.WAITPHASE
                            End If
                    End Select
                End If
            ' Third value, sent through the same AD_FLOATVALUE1 path. The entry box is not reset
            ' before it is typed.
            Case STS.CHECKCALIBRATION
                If intKeyPcKey > -1 Then
                    Select Case intKeyPcKey
                        Case CTL.BTNESC
                            blnGoNext = True
                            pagSucc = app_GotoPag(PAG.MENUTARATURE)
                            intSts = STS.done
                            gintProductionTestStatus = TEST_STATUS.SKIPPED
                        Case CTL.BTNOK
                            str = gCtl.Ctl(CTL.TXTVAL).ctl.Text.TrimEnd(" "c)
                            str = str.Replace(","c, "."c)
                            blnOkInput = False

                            If str <> "" Then
                                If app_IsNumericString(str) Then
                                    sngRiferimento = str

                                    If sngRiferimento >= 0 Then blnOkInput = True
                                End If
                            End If

                            If blnOkInput = False Then
                                app_MsgBox(True, MSGBOXTYP.ALARM, lng_Gets(IDS.Il_valore_non_e_corretto), 2000)
                                gCtl.Ctl(CTL.TXTVAL).ctl.Focus()
                                Exit Sub
                            End If

                            Select Case qualetaratura
                                Case ADCVAL.B1_REFRIGERANTE
                                    dimDim = DIMENSION.PESOK
                                Case ADCVAL.B2_OLIOIN
                                    dimDim = DIMENSION.PESO
                                Case ADCVAL.B3_OLIOOUT
                                    dimDim = DIMENSION.PESO
                                Case ADCVAL.B4_TRACCIANTE
                                    dimDim = DIMENSION.PESO
                                Case ADCVAL.B5_OLIOIN2
                                    dimDim = DIMENSION.PESO
                            End Select
                            If gblnSAE Then
                                If dimDim <> DIMENSION.PESOK Then sngRiferimento = sngRiferimento * 1000
                            Else
                                If gidMetrica = GMETRICA.EN Then sngRiferimento = app_ValConvert(sngRiferimento, dimDim, GMETRICA.EN, GMETRICA.EU)
                            End If
                            io_SetValue(IOTODLL.AD_FLOATVALUE1, sngRiferimento)
                            intSts = STS.WAITPHASE
                    End Select
                End If

            ' Waits for the I/O layer to announce a new phase with PROCEDURESTART, then restores
            ' the first-weight prompt and asks for values again.
            Case STS.WAITPHASE 'ZERO POINT
                If enuIoMsg = IOMSG.PROCEDURESTART Then
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = strMsgZero
                    intSts = STS.INPUTZERO
                End If

            Case STS.WAITUSER
                'puo essere solo in :
                'conferma fine procedura
                'richiesta ripetizione procedura per errore
                If intKeyPcKey > -1 And intKeyPcKey < CTL.last Then

                    ' Only visible buttons count, so a button hidden by the message option bits
                    ' cannot be used to answer. Both buttons are hidden again once an answer is
                    ' sent.
                    If gCtl.Ctl(intKeyPcKey).ctl.Visible Then
                        If gblnMsgBoxView Then app_MsgBox(False, MSGBOXTYP.INFO, "")
                        gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                        gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                        Select Case intKeyPcKey
                            ' The answer goes back through AD_USER: 2 for Esc and 1 for OK. The
                            ' screen then waits for the next phase.
                            Case CTL.BTNESC
                                intSts = STS.WAITPHASE
                                io_SetValue(IOTODLL.AD_USER, 2)
                            Case CTL.BTNOK
                                intSts = STS.WAITPHASE
                                io_SetValue(IOTODLL.AD_USER, 1)
                        End Select
                    End If
                End If

            ' Runs once per completion and then waits for a key in WAITFINALE.
            Case STS.LAYOUTFINALE
                intSts = STS.WAITFINALE
                gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                gCtl.Ctl(CTL.BTNESC).ctl.Visible = True
                ' A user abort marks the production test as skipped and a procedure abort marks it
                ' as failed. Both show the stored abort id.
                If gblnAbortUser Or gblnAbortProc Then
                    If gblnAbortUser Then
                        gintProductionTestStatus = TEST_STATUS.SKIPPED
                    Else
                        gintProductionTestStatus = TEST_STATUS.FAILED
                    End If
                    ShowMessageError(gblnAbortProcId, gblnAbortUser, IDS.Procedura_annullata)
                Else
                    ' Settings entries 18 to 22 match the five inputs in order. -1 means no match,
                    ' and then no date is written.
                    Dim intWriteCalibr As Integer = -1
                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = True
                    gCtl.Ctl(CTL.BTNESC).ctl.Visible = False

                    Select Case qualetaratura
                        Case ADCVAL.B1_REFRIGERANTE
                            intWriteCalibr = 18
                        Case ADCVAL.B2_OLIOIN
                            intWriteCalibr = 19
                        Case ADCVAL.B3_OLIOOUT
                            intWriteCalibr = 20
                        Case ADCVAL.B4_TRACCIANTE
                            intWriteCalibr = 21
                        Case ADCVAL.B5_OLIOIN2
                            intWriteCalibr = 22
                    End Select
                    If intWriteCalibr > -1 Then
                        ' The date is written as two-digit day and month followed by the year, for
                        ' example day 5 and month 3 give "05-03-" and then the year.
                        gauIni(intWriteCalibr).Val = String.Format("{0:00}-{1:00}-{2:00}", Now.Day, Now.Month, Now.Year)
                        app_IniWriteVal(intWriteCalibr)
                    End If

                    gintProductionTestStatus = TEST_STATUS.PASSED
                    str = lng_Gets(IDS.Taratura_completata) & vbLf & strTitle
                    app_MsgBox(True, MSGBOXTYP.INFO, str)

                    'write check sum
                    Dim cks As Integer = app_FileChksum(App.strPath & ("R1234YF_gz.ini"))
                    ' The checksum of R1234YF_gz.ini is computed after the date entry is written
                    ' and is stored in settings entry 23.
                    gauIni(23).Val = CStr(cks)
                    app_IniWriteVal(23)
                End If
            ' Any key leaves, returning to the previous page.
            Case STS.WAITFINALE
                If intKeyPcKey > -1 Then
                    blnGoNext = True
                    intSts = STS.done
                    pagSucc = app_GotoPag(gPagp)

                End If
            ' Closes any open message box or progress bar and returns the I/O layer to IDLE before
            ' starting the page chosen by the leaving state.
            Case STS.done
                If gblnMsgBoxView Then app_MsgBox(False, MSGBOXTYP.INFO, "")
                If gblnPrgBarView Then app_ProgressBar(False, PROGRESSTYP.SETUP, 0, 100)
                io_GoProcedure(IOPROC.IDLE, 0)
                ' -1 matches no state, so later events do nothing until a new INIT.
                intSts = -1
                app_StartPag(gPag, , pagSucc)
        End Select
        ' Loops only when a block asked to. An Exit Sub on a rejected value skips this.
        If blnGoNext Then GoTo LOOPREENTRY
    End Sub

End Module

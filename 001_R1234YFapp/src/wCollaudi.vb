''' <summary>
''' Produzione
''' </summary>
Module wCollaudi

#Region "TYPE"
    'INTERFACCIA
    Private Enum CTL As Integer
        ''' <summary>
        ''' Slot numbers of the gCtl.Ctl entries this page uses. Their order matters in three
        ''' places. CtlSetup loops from 0 to last - 1. It places PIC0 to PIC2 at the slots of BTN0
        ''' to BTN2 plus 3. The state machine accepts a polled index only when it is below last,
        ''' which works out to 16.
        ''' </summary>
        BTN0 = 0
        BTN1
        BTN2
        PIC0
        PIC1
        PIC2
        LBLTITLE
        LBLMSG
        LBLMSG2
        LBLVAL
        LBLVALDES
        LBLVALUDM           'Unità di misura
        TXTINPUT
        LBLINPUTUDM           'Unità di misura
        BTNESC
        BTNOK
        last
    End Enum

    ''' <summary>
    ''' The test being run. The numeric order matters because the code compares against
    ''' CHARGE_FROM_MENU: only IDLE, VACUUM and CIRCUIT get the live readings timer and the
    ''' completion message box. The value itself is also passed to io_GoProcedure together with the
    ''' COLLAUDO procedure.
    ''' </summary>
    Public Enum GIDTRIAL As Integer
        IDLE = 0
        VACUUM
        CIRCUIT
        CHARGE_FROM_MENU
        CHARGE_FROM_PROD_TEST
        OUTPUT_TEST
        DRAIN_OIL_FROM_MENU
        DRAIN_OIL_FROM_PROD_TEST
        HIGH_VOLTAGE_TEST
        HIGH_VOLTAGE_TEST_RESPONSE
        PRINT_PRODUCTION_TEST_REPORT
    End Enum

    ''' <summary>
    ''' Drawing style for TextOut. VALF draws a reading in white over a black cleared box. VALA
    ''' draws a header in black inside a white framed box.
    ''' </summary>
    Public Enum TIPOVAL As Integer
        VALF = 0
        VALA
    End Enum

    ''' <summary>
    ''' Chooses how a DATVALUECHANGED message is read: either as elapsed seconds shown as m:ss, or
    ''' as the charged refrigerant weight. The FASE_START handling sets it for the vacuum, leak and
    ''' charge phases.
    ''' </summary>
    Private Enum STSVALUE As Integer
        DATA_CHANGE_TIME = 0
        DATA_CHANGE_GAS
    End Enum

    ''' <summary>
    ''' States of wCollaudi_Automa. done is given 13, the value the sequence already reaches. After
    ''' done the state is set to VALORE_DEFAULT, which matches no case, so later calls do nothing
    ''' until a restart with mode 1 or a state forced with MODE_SM.
    ''' </summary>
    Private Enum STS As Integer
        init = 0
        LAYOUT
        STARTPRODTEST
        WAITUSERPRODTEST
        STARTPROCEDURE
        RUNPROCEDURE
        WAIT_ENTER_VALUE
        WAITPHASE
        WAITUSER
        WAITUSER_TOGGLE
        WAITUSER_DRAINOIL
        LAYOUTFINALE
        WAITFINALE
        done = 13
    End Enum
#End Region

#Region "DEFINE"
    ''' <summary>
    ''' Printed above and below each block of the production test report.
    ''' </summary>
    Private Const SEPARATOR = "------------------------"
    ' intMode of wCollaudi_Automa (1 restarts at init).
    Private Const MODE_IDLE As Integer = 0
    Private Const MODE_SM As Integer = 2
    Private Const MODE_IO As Integer = 3
    Private Const MODE_MSG As Integer = 4
    ''' <summary>
    ''' Stands for "no value": no control polled, no message received, and the idle state left after
    ''' done.
    ''' </summary>
    Private Const VALORE_DEFAULT As Integer = -1
    ''' <summary>
    ''' Index passed to io_GetString at each phase start; the returned text is shown on the main
    ''' form's debug label.
    ''' </summary>
    Private Const STRDLL_FILE_RAMINI As Integer = 0
    ' Channels shown by the timer: LP, HP, TK, T1, T3.
    Private Const AD_ADCIP1 As Integer = ADCVAL.P1_LP
    Private Const AD_ADCIP2 As Integer = ADCVAL.P4_HP
    Private Const AD_ADCIP3 As Integer = ADCVAL.P3_BOMBOLA
    Private Const AD_ADCTS1 As Integer = ADCVAL.T1_AMBIENT
    Private Const AD_ADCTS3 As Integer = ADCVAL.T3_BOMBOLA
    ' gauDat slot read by the library: .a = 0 while the output step test drives the outputs.
    Private Const iOUTOFF As Integer = DATVAL.VALORE11
    ''' <summary>
    ''' Ini keys whose values are printed as the footer of the production test report, under the
    ''' test results.
    ''' </summary>
    Private Const INI_DDPTITLE_EN As Integer = GINIKEY.ACNAME
    Private Const INI_DDPCOMPANY As Integer = GINIKEY.MANUFACTURER
    Private Const INI_DDPADDRESS1 As Integer = GINIKEY.INTERNETSITE
    ' _WARNING code of the vacuum pump check, apart from the modIo.WRN_* codes.
    Private Const ERR_PUMP_VACUUM_NOT_OK As Integer = 16

#End Region

#Region "DATA"

#Region "VARIABILI"
    ''' <summary>
    ''' Created in STARTPROCEDURE only for modes below CHARGE_FROM_MENU. It is disabled and disposed
    ''' in done under the same test.
    ''' </summary>
    Private WithEvents tmrTestCollaudi As Timer         'a runtime fa un new e effettua un dispose alla fine
    ''' <summary>
    ''' Shared by the timer tick and TextOut. While it is True, the tick resets its cache and draws
    ''' the headers, and TextOut rebuilds its measured sizes. STARTPROCEDURE sets it, and the tick
    ''' clears it only after the headers are drawn.
    ''' </summary>
    Private blnUnaVolta As Boolean
    ''' <summary>
    ''' Read by CtlSetup for the title and messages, and by the state machine at each user choice
    ''' and at the end. It must hold the wanted test before the state machine is started with mode
    ''' 1.
    ''' </summary>
    Public gModeTrial As GIDTRIAL
    '---Variabili---
    Private intSts As STS
    ''' <summary>
    ''' Kept across calls, so each later value change is read the way the latest vacuum, leak or
    ''' charge phase chose.
    ''' </summary>
    Private intStsValue As STSVALUE
    'varie
    Private str As String
    ''' <summary>
    ''' Module-wide counter used by the hide loops in wCollaudi_Automa and for the minutes of a time
    ''' value. CtlSetup, the timer tick and TestOUT_cycle each declare their own.
    ''' </summary>
    Private i As Integer
    Private sngLimRef As Single
    Private sng As Single
    ''' <summary>
    ''' Vacuum time read from gauDat(0) when the vacuum time entry phase starts; it becomes the
    ''' starting text of the input box.
    ''' </summary>
    Private intTimeVuotoDefault As Integer
#End Region

#End Region


#Region "FUNZIONI PRIVATE"
    ''' <summary>
    ''' Builds this page's controls for the current gModeTrial and fixes each slot's text, position
    ''' and size. It then adds all of them to the main form hidden. At the end it shows only the
    ''' title, plus OK, ESC and both message lines in the two high-voltage modes. Every other
    ''' control is shown later by the FASE_START handling in wCollaudi_Automa, as each phase begins.
    ''' </summary>
    Private Function CtlSetup() As Integer
        Dim n As Integer
        Dim dx As Integer
        Dim dy As Integer
        Dim i As Integer
        Dim y As Integer
        Dim dw As Integer
        Dim str As String = Nothing
        Dim strMsg As String = Nothing
        Dim iMaxCtl As Integer
        Dim x As Integer
        Dim dh As Integer
        Dim wBtn As Integer

        ' CTL.last - 1 is 15, the highest slot index filled below.
        app_InitCtls(CTL.last - 1)

        'BTN Horizontal
        i = CTL.BTN0
        ' The three valve buttons, whose presses send 6, 7 and 8 to the library while the circuit
        ' test waits in WAITUSER.
        gCtl.Ctl(i).Text = "EV3"
        i = CTL.BTN1
        gCtl.Ctl(i).Text = "EV16"
        i = CTL.BTN2
        gCtl.Ctl(i).Text = "EV14"

        'ICONE
        iMaxCtl = CTL.BTN2
        ' The row spacing works out as (195 - 138) \ 3 = 19 pixels.
        y = 138
        dy = 195
        dy = (dy - y) \ 3
        dh = 20
        dw = 120
        wBtn = 240
        dx = 10
        x = 20


        ' Lays out the three valve buttons and, three slots further on, their small pictures.
        ' Since i \ 3 is 0 for every i up to 2, all of them sit in one column. Button i goes at x
        ' = 20 + 30 = 50 and y = 10 + 138 + 19 * i, which gives 148, 167 and 186; each button is
        ' 240 by 20. Its 20 by 20 picture sits at x = 25 on the same row.
        For i = 0 To iMaxCtl
            y = 30 + ((30 + dw) * (i \ 3))
            n = 138 + ((i Mod 3) * dy)
            app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.BTNV, x + y, dx + n, wBtn, dh, -1, CODCOLOR.BLACK, -1, "", ContentAlignment.TopRight)
            y = 5 + ((30 + dw) * (i \ 3))
            app_LayoutAndSetCtl(i + 3, CTLLAYOUTTYPE.BTNVPICMINI, x + y, dx + n, 20, 20, -1, CODCOLOR.BLACK, -1, "", ContentAlignment.TopRight)
        Next


        'Titolo
        Select Case gModeTrial
            Case GIDTRIAL.VACUUM
                strMsg = lng_Gets(IDS.Test_vuoto)
            Case GIDTRIAL.CIRCUIT
                strMsg = lng_Gets(IDS.Test_circuito)
            Case GIDTRIAL.CHARGE_FROM_MENU
                strMsg = lng_Gets(IDS.Test_carica)
            Case GIDTRIAL.CHARGE_FROM_PROD_TEST
                strMsg = lng_Gets(IDS.Test_carica)
            Case GIDTRIAL.DRAIN_OIL_FROM_MENU
                strMsg = lng_Gets(IDS.Test_Drain_Oil)
            Case GIDTRIAL.DRAIN_OIL_FROM_PROD_TEST
                strMsg = lng_Gets(IDS.Test_Drain_Oil)
            Case GIDTRIAL.OUTPUT_TEST
                strMsg = lng_Gets(IDS.Output_Step_Test)
            Case GIDTRIAL.HIGH_VOLTAGE_TEST
                strMsg = lng_Gets(IDS.High_Voltage_Test)
            Case GIDTRIAL.HIGH_VOLTAGE_TEST_RESPONSE
                strMsg = lng_Gets(IDS.High_Voltage_Test)
        End Select
        ' Modes with no case above, such as the report print, leave strMsg as Nothing, so the
        ' title label has no text.
        i = CTL.LBLTITLE
        gCtl.Ctl(i).Text = strMsg
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.TITLE, 10, 42, -1, -1, BTNHORMAP.last, CODCOLOR.BLACK, -1, "", ContentAlignment.TopRight)


        'Messaggi
        Select Case gModeTrial
            Case GIDTRIAL.HIGH_VOLTAGE_TEST
                str = lng_Gets(IDS.Turn_the_unit_off) + _
                    Microsoft.VisualBasic.ControlChars.Lf + lng_Gets(IDS.and_connect_it) + _
                    Microsoft.VisualBasic.ControlChars.Lf + lng_Gets(IDS.to_the_testing_machine)
                y = 70
                dy = 60
            Case GIDTRIAL.HIGH_VOLTAGE_TEST_RESPONSE
                str = lng_Gets(IDS.Test_result_is)
                y = 70
                dy = 60
            Case Else
                str = ""
                y = 115
                dy = 24
        End Select
        ' Only the high-voltage modes give this line text. They place it at y 70 with height 60
        ' for the three-line prompt. Every other mode leaves it empty at y 115, for the text a
        ' phase puts there later, such as the vacuum time prompt.
        i = CTL.LBLMSG
        gCtl.Ctl(i).Text = str
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.MSG, 10, y, -1, dy, BTNHORMAP.last, CODCOLOR.BLACK, -1, "", ContentAlignment.TopRight)


        '2 messaggio
        Select Case gModeTrial
            Case GIDTRIAL.HIGH_VOLTAGE_TEST
                str = lng_Gets(IDS.Press_ok_to_continue) + Microsoft.VisualBasic.ControlChars.Lf + lng_Gets(IDS.Press_ESC_to_Skip)
                y = 130
            Case GIDTRIAL.HIGH_VOLTAGE_TEST_RESPONSE
                str = lng_Gets(IDS.Press_OK_if_passed) + Microsoft.VisualBasic.ControlChars.Lf + lng_Gets(IDS.Press_ESC_if_failed)
                y = 130
            Case Else
                str = ""
                y = 102
        End Select
        ' The second line holds the OK and ESC meanings in the high-voltage modes at y 130.
        ' Otherwise it stays empty at y 102 until the circuit phase writes its valve hint there.
        i = CTL.LBLMSG2
        gCtl.Ctl(i).Text = str
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.MSG, 10, y, -1, 45, BTNHORMAP.last, CODCOLOR.BLACK, -1, "", ContentAlignment.TopRight)


        'Label sinistra al valore
        i = CTL.LBLVALDES
        ' Left of the value; phases replace this text, for example with the charged weight caption
        ' or with each output's name during the output test.
        gCtl.Ctl(i).Text = lng_Gets(IDS.tempo)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.DES, 3, 140, 159, -1, BTNHORMAP.last, CODCOLOR.BLACK, -1, "", ContentAlignment.TopRight)
        gCtl.Ctl(i).ctl.BackColor = Color.AliceBlue

        'valore numerico
        i = CTL.LBLVAL
        gCtl.Ctl(i).Text = ""
        ' The value is 60 wide in vacuum mode and 80 otherwise. The unit labels below repeat that
        ' sum so they start 10 pixels after it, at 237 or 257.
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.VAL, 167, 140, IIf(gModeTrial = GIDTRIAL.VACUUM, 60, 80), -1, BTNHORMAP.last, CODCOLOR.BLACK, -1, "", ContentAlignment.TopRight)
        'unita' dimensionale: tempo
        i = CTL.LBLVALUDM
        gCtl.Ctl(i).Text = app_GetsUdm(DIMENSION.PESOK)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.UDM, 167 + IIf(gModeTrial = GIDTRIAL.VACUUM, 60, 80) + 10, 148, -1, -1, BTNHORMAP.last, CODCOLOR.BLACK, -1, "", ContentAlignment.TopRight)


        'TEXT
        i = CTL.TXTINPUT
        gCtl.Ctl(i).Text = ""
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.TXT, 167, 140, 50, -1, BTNHORMAP.last, CODCOLOR.BLACK, 3, "", ContentAlignment.TopRight)
        ' The entry box accepts numbers; it is shown only by the vacuum time entry phase and read
        ' in WAIT_ENTER_VALUE.
        DirectCast(gCtl.Ctl(i).ctl, clsEditMobile).Numeric = True


        'LBL UDM
        i = CTL.LBLINPUTUDM
        gCtl.Ctl(i).Text = ""
        ' Starts empty; the vacuum time entry phase fills it with the minutes unit.
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.UDM, 167 + IIf(gModeTrial = GIDTRIAL.VACUUM, 60, 80) + 10, 148, -1, -1, BTNHORMAP.last, CODCOLOR.BLACK, -1, "", ContentAlignment.TopRight)

        'Tasto ESC/NO
        i = CTL.BTNESC
        gCtl.Ctl(i).Text = lng_Gets(IDS.Esc)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.BTNH, -1, -1, -1, -1, BTNHORMAP.ESC, CODCOLOR.BLACK, -1, "", ContentAlignment.TopRight)

        'Tasto OK/YES
        i = CTL.BTNOK
        gCtl.Ctl(i).Text = lng_Gets(IDS.Ok)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.BTNH, -1, -1, -1, -1, BTNHORMAP.OK, CODCOLOR.BLACK, -1, "", ContentAlignment.TopRight)

        'RIPETO TUTTO PER SICUREZZA
        fMain.SuspendLayout()
        For i = 0 To CTL.last - 1
            gCtl.Ctl(i).ctl.Visible = False
            fMain.Controls.Add(gCtl.Ctl(i).ctl)
        Next
        Select Case gModeTrial
            Case GIDTRIAL.HIGH_VOLTAGE_TEST
                gCtl.Ctl(CTL.BTNOK).ctl.Visible = True
                gCtl.Ctl(CTL.BTNESC).ctl.Visible = True
            Case GIDTRIAL.HIGH_VOLTAGE_TEST_RESPONSE
                gCtl.Ctl(CTL.BTNOK).ctl.Visible = True
                gCtl.Ctl(CTL.BTNESC).ctl.Visible = True
        End Select
        ' The title is shown in every mode. The other controls wait for the phase handling, apart
        ' from the high-voltage prompts below.
        gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True
        Select Case gModeTrial
            Case GIDTRIAL.HIGH_VOLTAGE_TEST
                gCtl.Ctl(CTL.LBLMSG).ctl.Visible = True
                gCtl.Ctl(CTL.LBLMSG2).ctl.Visible = True
            Case GIDTRIAL.HIGH_VOLTAGE_TEST_RESPONSE
                gCtl.Ctl(CTL.LBLMSG).ctl.Visible = True
                gCtl.Ctl(CTL.LBLMSG2).ctl.Visible = True
        End Select
        fMain.ResumeLayout(False)

    End Function
#End Region

#Region "INTERFACCE PUBBLICHE"

    ''' <summary>
    ''' Drives one test page and is called again for every event. Mode 1 restarts at init; MODE_SM
    ''' forces a state; MODE_IO passes the index of a pressed control; MODE_MSG passes a library
    ''' message with its phase or value in intOption. Library messages are handled first and may
    ''' change the state. The state machine then runs and keeps looping while a step sets
    ''' blnAppoggioNextPhase. For example, one call with mode 1 goes from init through LAYOUT and
    ''' STARTPRODTEST to WAITUSERPRODTEST.
    ''' </summary>
    Public Sub wCollaudi_Automa(Optional ByVal intMode As Integer = MODE_IDLE, Optional ByVal intParam As Integer = -1, Optional ByVal intOption As Integer = -1)
        'Variabili locali
        Dim blnAppoggioNextPhase As Boolean

        'Variabili associate ad eventi di io
        Dim fsidPhase As FSID
        ' Last state seen by the loop; it is kept across calls and set back to -2 in done.
        Static intAppoggiosts_Ex As Integer = -2
        Dim intPolling As Integer           'Utilizzo di uno static per il polling in modo da salvare il precedente dlg base
        Dim io_msg As IOMSG
        Dim fase As Integer
        Dim intOptions As Integer
        'Variabili di appoggio
        Dim dpag As PAG = PAG.init
        Dim udm As String
        Dim strT As String


        ' Every call starts with no polled control and no message, so only the input given by
        ' intMode is acted on.
        intPolling = VALORE_DEFAULT
        io_msg = VALORE_DEFAULT
        fase = -1
        intOptions = -1

        ' intParam is taken as a raw state number in MODE_SM, so any STS value can be forced from
        ' outside.
        If (intMode = 1) Then intSts = STS.init
        If (intMode = MODE_SM) Then intSts = intParam
        If (intMode = MODE_IO) Then intPolling = intParam
        If (intMode = MODE_MSG) Then
            io_msg = intParam
            fase = intOption
        End If


        '-----------------------------------------------------------
        '----------------- GESTIONE MESSAGGI DLL -------------------
        '-----------------------------------------------------------

        'PULSANTI DI FASE_START
        If (io_msg = IOMSG.FASE_START) Then
            ' The high 16 bits carry button flags and the low 16 bits the phase id. Bit &H20000
            ' shows ESC and bit &H10000 shows OK. For example, &H30005 shows both buttons and
            ' leaves phase 5.
            intOptions = fase And &HFFFF0000
            fase = fase And &HFFFF
            gCtl.Ctl(CTL.BTNESC).ctl.Visible = (intOptions And &H20000)
            gCtl.Ctl(CTL.BTNOK).ctl.Visible = (intOptions And &H10000)
        End If

        'FASE_START
        If (io_msg = IOMSG.FASE_START) Then
            fsidPhase = fase
            app_GetProcPhase_RemoteAssistance(fsidPhase)

            ' A progress bar left over from the previous phase is closed before the new phase is
            ' laid out.
            If (gblnPrgBarView) Then
                app_ProgressBar(False, PROGRESSTYP.SETUP, 0, 100)
            End If

            ' Logs the phase name and shows the library's text for this phase on the main form's
            ' debug label.
            io_DebugString("       *app PHA: " & fsidPhase.ToString, False)
            io_GetString(STRDLL_FILE_RAMINI, gstrMsgFromDll)
            fMain.lblDbgString.Text = gstrMsgFromDll

            Select Case fsidPhase
                ' Vacuum time entry. Every control is hidden, and the default time comes from
                ' gauDat(0), padded to three characters (15 becomes "15 "). The state moves to
                ' WAIT_ENTER_VALUE, so OK sends the typed value and ESC sends 2.
                Case modIo.FSID.TEST_VUOTO_ENTER
                    app_PageSign("CF1")
                    For i = 0 To CTL.last - 1
                        gCtl.Ctl(i).ctl.Visible = False
                    Next
                    intTimeVuotoDefault = gauDat(0).s
                    intSts = STS.WAIT_ENTER_VALUE

                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = True
                    gCtl.Ctl(CTL.BTNESC).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.Tempo_di_vuoto)
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLMSG).ctl.Text = lng_Gets(IDS.Inserire_il_tempo_di_vuoto)
                    gCtl.Ctl(CTL.LBLMSG).ctl.BackColor = Color.Orange
                    gCtl.Ctl(CTL.LBLMSG).ctl.Visible = True
                    gCtl.Ctl(CTL.TXTINPUT).ctl.Text = CType(intTimeVuotoDefault, String).PadRight(3, " ")
                    gCtl.Ctl(CTL.TXTINPUT).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLINPUTUDM).ctl.Text = lng_Gets(IDS.min)
                    gCtl.Ctl(CTL.LBLINPUTUDM).ctl.Visible = True
                    gCtl.Ctl(CTL.TXTINPUT).ctl.Focus()

                ' Vacuum run. Later value changes are read as seconds and shown as m:ss beside the
                ' time caption. The state is left as it is, so only library messages move it on.
                Case modIo.FSID.TEST_VUOTO
                    app_PageSign("CF2")
                    intStsValue = STSVALUE.DATA_CHANGE_TIME
                    For i = 0 To CTL.last - 1
                        gCtl.Ctl(i).ctl.Visible = False
                    Next
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.Vuoto_in_corso)
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLVAL).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLVAL).ctl.Text = lng_Gets(IDS.punct_ELLIPSIS)
                    gCtl.Ctl(CTL.LBLVALDES).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLVALDES).ctl.Text = lng_Gets(IDS.tempo)

                ' All four leak phases share one layout, and only the title differs. The elapsed
                ' time is shown as in the vacuum run.
                Case modIo.FSID.TEST_VUOTO_LEAK, modIo.FSID.TEST_VUOTO_LEAK1, modIo.FSID.TEST_VUOTO_LEAK2, modIo.FSID.TEST_VUOTO_LEAK3
                    app_PageSign("CF3")

                    intStsValue = STSVALUE.DATA_CHANGE_TIME
                    For i = 0 To CTL.last - 1
                        gCtl.Ctl(i).ctl.Visible = False
                    Next

                    Select Case fsidPhase
                        Case modIo.FSID.TEST_VUOTO_LEAK
                            gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.Test_tenuta_in_corso)
                        Case modIo.FSID.TEST_VUOTO_LEAK1
                            gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.First_Vacuum_Leak_Test_in_progress)
                        Case modIo.FSID.TEST_VUOTO_LEAK2
                            gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.Second_Vacuum_Leak_Test_in_progress)
                        Case modIo.FSID.TEST_VUOTO_LEAK3
                            gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.Third_Vacuum_Leak_Test_in_progress)
                    End Select

                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLVAL).ctl.Text = lng_Gets(IDS.punct_ELLIPSIS)
                    gCtl.Ctl(CTL.LBLVAL).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLVALDES).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLVALDES).ctl.Text = lng_Gets(IDS.tempo)

                ' Charge. Later value changes are read as the charged weight with its unit. Only
                ' ESC is offered, and WAITUSER lets ESC end the test as skipped.
                Case modIo.FSID.TEST_CARICA
                    For i = 0 To CTL.last - 1
                        gCtl.Ctl(i).ctl.Visible = False
                    Next
                    intStsValue = STSVALUE.DATA_CHANGE_GAS
                    intSts = STS.WAITUSER
                    gCtl.Ctl(CTL.BTNESC).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.Carica_in_corso)
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLVALUDM).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLVALUDM).ctl.Text = app_GetsUdm(DIMENSION.PESOK)
                    gCtl.Ctl(CTL.LBLVAL).ctl.Text = lng_Gets(IDS.punct_ELLIPSIS)
                    gCtl.Ctl(CTL.LBLVAL).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLVALDES).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLVALDES).ctl.Text = lng_Gets(IDS.Caricato)

                ' Circuit test. The three valve buttons and their pictures are shown with OK and
                ' ESC. In WAITUSER the valve buttons send 6, 7 and 8, while OK and ESC send 1 and
                ' 2 and swap the hint about opening or closing the valves.
                Case modIo.FSID.TEST_CIRCUITO
                    For i = 0 To CTL.last - 1
                        gCtl.Ctl(i).ctl.Visible = False
                    Next
                    intSts = STS.WAITUSER
                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = True
                    gCtl.Ctl(CTL.BTNESC).ctl.Visible = True
                    gCtl.Ctl(CTL.BTN0).ctl.Visible = True
                    gCtl.Ctl(CTL.BTN1).ctl.Visible = True
                    gCtl.Ctl(CTL.BTN2).ctl.Visible = True
                    gCtl.Ctl(CTL.PIC0).ctl.Visible = True
                    gCtl.Ctl(CTL.PIC1).ctl.Visible = True
                    gCtl.Ctl(CTL.PIC2).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLMSG2).ctl.Text = lng_Gets(IDS.Premere_OK_per_aprire_valvole)
                    gCtl.Ctl(CTL.LBLMSG2).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.Test_circuito)
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True

                ' Drain oil only offers ESC; the warnings that follow show OK when an answer needs
                ' it.
                Case modIo.FSID.TEST_DRAINOIL
                    For i = 0 To CTL.last - 1
                        gCtl.Ctl(i).ctl.Visible = False
                    Next
                    intSts = STS.WAITUSER
                    gCtl.Ctl(CTL.BTNESC).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.Test_Drain_Oil)
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True

                ' Output test. The caption and value labels later show each output's name and ON
                ' while TestOUT_cycle runs after OK.
                Case modIo.FSID.TEST_OUTPUT_TEST
                    For i = 0 To CTL.last - 1
                        gCtl.Ctl(i).ctl.Visible = False
                    Next
                    intSts = STS.WAITUSER
                    gCtl.Ctl(CTL.BTNESC).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.Output_Step_Test)
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLVALDES).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLVALDES).ctl.Text = ""
                    gCtl.Ctl(CTL.LBLVAL).ctl.Text = lng_Gets(IDS.punct_ELLIPSIS)
                    gCtl.Ctl(CTL.LBLVAL).ctl.Visible = True

            End Select

        End If

        'TEMPO AZIONE
        If (io_msg = IOMSG.INTERVALTIME) Then
            ' The phase length arrives in fase. It is kept as text for the "elapsed/total" debug
            ' line and sets the progress bar's maximum.
            gstrTTime = fase
            fMain.lblDbg2.Text = gstrTTime
            app_ProgressBar(True, PROGRESSTYP.SETUP, 0, fase)
        End If

        ' Each second, the elapsed count in fase moves the progress bar, but only while a bar is
        ' shown.
        If (io_msg = IOMSG.ORARIO1SEC) Then
            If (gblnPrgBarView) Then
                fMain.lblDbg2.Text = fase & "/" & gstrTTime
                app_ProgressBar(True, PROGRESSTYP.VALUE, fase, 100)
            End If
        End If


        'CAMBIAMENTO DI VALORI
        'TEMPO / PESO
        If (io_msg = IOMSG.DATVALUECHANGED) Then
            ' Default text for when intStsValue holds neither choice.
            strT = "---"
            Select Case intStsValue
                Case STSVALUE.DATA_CHANGE_TIME
                    sng = gauDat(0).s
                    ' Seconds become m:ss. For example, 125 gives Floor(125 / 60) = 2 and 125 Mod
                    ' 60 = 5, shown as 2:05.
                    i = Math.Floor(sng / 60)
                    strT = CStr(i) & ":" & String.Format("{0,0:d2}", CInt(Math.Floor(sng Mod 60)))
                Case STSVALUE.DATA_CHANGE_GAS
                    ' Stored in the global charged amount as well as formatted for the label.
                    gsngRefrigeranteCaricato = gauDat(0).s
                    strT = app_ValVideo(DIMENSION.PESOK05, gsngRefrigeranteCaricato, False, -1, 0, -1)
            End Select
            Try
                ' Only a change with intOption 0 is displayed; any other index is formatted but
                ' not shown.
                Select Case intOption
                    Case 0
                        gCtl.Ctl(CTL.LBLVAL).ctl.Text = strT
                End Select
            Catch ex As Exception
                ' A failure while writing the label is only logged, so message handling and the
                ' state machine still run.
                io_DebugString("------- IOMSG.DATVALUECHANGED [wVacuum_Automa()](b)", False)
            End Try
        End If

        If (io_msg = IOMSG.PROCEDURECOMPLETE) Then
            ' Codes from 2 up mark a procedure abort with that code, unless the user had already
            ' aborted. Codes 0 and 1 finish normally. LAYOUTFINALE then runs in this same call,
            ' because the state machine follows the message handling.
            If (fase >= 2 AndAlso Not (gblnAbortUser)) Then
                gblnAbortProc = True
                gblnAbortProcId = fase
            End If
            intSts = STS.LAYOUTFINALE
        End If

        'GESTIONE ERRORI E WARNING
        If (io_msg = IOMSG._ERROR Or io_msg = IOMSG._WARNING) Then
            ' Errors and warnings are split here as FASE_START is above; the warning cases below
            ' show again the buttons they need.
            intOptions = fase And &HFFFF0000
            fase = fase And &HFFFF
            gCtl.Ctl(CTL.BTNESC).ctl.Visible = (intOptions And &H20000)
            gCtl.Ctl(CTL.BTNOK).ctl.Visible = (intOptions And &H10000)
        End If
        Select Case io_msg
            Case IOMSG._ERROR
                Select Case fase
                    ' Pressure protection. The pressure from gauDat(0) is shown with the unit for
                    ' the selected metric system, and the common step below shows the alarm and
                    ' waits.
                    Case modIo.ERR_PRESSOSTAT_PROTECTION
                        '005
                        sng = gauDat(0).s
                        If (gidMetrica = GMETRICA.EN) Then
                            udm = app_GetsUdm(DIMENSION.PRESSIONE_ENPOS)
                        Else
                            udm = app_GetsUdm(DIMENSION.PRESSIONE)
                        End If
                        str = lng_Gets(IDS.Pressione_troppo_alta) + Microsoft.VisualBasic.ControlChars.Lf + String.Format("{0:F2}", app_ValVideo(DIMENSION.PRESSIONE, sng, False, -1, 0, -1)) & " " & udm & Microsoft.VisualBasic.ControlChars.Lf + lng_Gets(IDS.Controllare_collegamenti) & "."

                    ' This code and the next one open their own box and wait for the next phase,
                    ' so the common alarm step below leaves them out.
                    Case modIo.ERR_ASKEVAC
                        str = lng_Gets(IDS.Check_for_system_leaks) & Microsoft.VisualBasic.ControlChars.Lf & lng_Gets(IDS.Refers_to_user_manual_for_troubleshooting)
                        app_MsgBox(True, MSGBOXTYP.ALARM, str, -1, False, "")
                        intSts = STS.WAITPHASE

                    Case modIo.INFO_ASKEVAC
                        str = lng_Gets(IDS.Vacuum_Leak_Test_OK) & Microsoft.VisualBasic.ControlChars.Lf & lng_Gets(IDS.System_can_be_filled)
                        app_MsgBox(True, MSGBOXTYP.INFO, str, -1, False, "")
                        intSts = STS.WAITPHASE

                    ' The text ends with the OK prompt; the common step below shows it and waits
                    ' in WAITUSER.
                    Case modIo.ERR_VACUUM_NOT_OK
                        str = lng_Gets(IDS.Vacuum_Leak_Test_Failed) & Microsoft.VisualBasic.ControlChars.Lf & lng_Gets(IDS.Check_for_system_leaks) & Microsoft.VisualBasic.ControlChars.Lf & lng_Gets(IDS.Refers_to_user_manual_for_troubleshooting) & Microsoft.VisualBasic.ControlChars.Lf & lng_Gets(IDS.Premere_OK_per_continuare)

                    ' Closes any open box and answers the library with 1 at once, without waiting
                    ' for the user.
                    Case modIo.WAItOK_VACUUM_EXIT
                        app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")
                        io_SetValue(IOTODLL.AD_USER, 1)
                        intSts = STS.WAITPHASE


                    Case modIo.ERR_PRESS_TOO_HIGH
                        str = lng_Gets(IDS.Tank_pressure_is_too_high)

                End Select
                ' Every error code other than these three shows the text in str as an alarm and
                ' waits in WAITUSER for OK or ESC.
                If (fase <> modIo.WAItOK_VACUUM_EXIT And fase <> ERR_ASKEVAC And fase <> INFO_ASKEVAC) Then
                    app_MsgBox(True, MSGBOXTYP.ALARM, str, -1, False, "")
                    intSts = STS.WAITUSER
                End If
            Case IOMSG._WARNING
                Select Case fase
                    ' Each warning shows its prompt and the buttons its answer needs again,
                    ' because the flags split above may have hidden them. The charge and output
                    ' prompts wait in WAITUSER, where ESC ends the test.
                    Case modIo.WRN_CHARGE_DOIT
                        str = lng_Gets(IDS.Test_carica) & Microsoft.VisualBasic.ControlChars.Lf & lng_Gets(IDS.OK_per_Continuare_ESC_per_uscire)
                        app_MsgBox(True, MSGBOXTYP.ALARM, str, -1, False, "")
                        gCtl.Ctl(CTL.BTNESC).ctl.Visible = True
                        gCtl.Ctl(CTL.BTNOK).ctl.Visible = True
                        intSts = STS.WAITUSER

                    Case modIo.WRN_CHARGE_COMPLETED
                        str = lng_Gets(IDS.Test_carica_completato) & Microsoft.VisualBasic.ControlChars.Lf & lng_Gets(IDS.Premere_OK_per_continuare)
                        app_MsgBox(True, MSGBOXTYP.ALARM, str, -1, False, "")
                        gCtl.Ctl(CTL.BTNOK).ctl.Visible = True
                        intSts = STS.WAITUSER

                    Case modIo.WRN_DRAINOIL_DOIT
                        str = lng_Gets(IDS.Test_Drain_Oil) & Microsoft.VisualBasic.ControlChars.Lf & lng_Gets(IDS.OK_per_Continuare_ESC_per_uscire)
                        app_MsgBox(True, MSGBOXTYP.ALARM, str, -1, False, "")
                        gCtl.Ctl(CTL.BTNOK).ctl.Visible = True
                        gCtl.Ctl(CTL.BTNESC).ctl.Visible = True
                        ' Drain oil prompts wait in WAITUSER_DRAINOIL, which sends one answer and
                        ' goes back to WAITPHASE for the next phase.
                        intSts = STS.WAITUSER_DRAINOIL

                    Case modIo.WRN_DRAINOIL_IN_OIL_PRESS
                        str = lng_Gets(IDS.Pressurizing_Separator) & Microsoft.VisualBasic.ControlChars.Lf & lng_Gets(IDS.Premere_ESC_per_terminare)
                        app_MsgBox(True, MSGBOXTYP.ALARM, str, -1, False, "")
                        gCtl.Ctl(CTL.BTNESC).ctl.Visible = True
                        intSts = STS.WAITUSER_DRAINOIL

                    Case modIo.WRN_DRAINOIL_IN_VENTING
                        str = lng_Gets(IDS.Venting_Separator) & Microsoft.VisualBasic.ControlChars.Lf & lng_Gets(IDS.Premere_ESC_per_terminare)
                        app_MsgBox(True, MSGBOXTYP.ALARM, str, -1, False, "")
                        gCtl.Ctl(CTL.BTNESC).ctl.Visible = True
                        intSts = STS.WAITUSER_DRAINOIL

                    Case modIo.WRN_DRAINOIL_COMPLETED
                        str = lng_Gets(IDS.Test_Drain_Oil_completed) & Microsoft.VisualBasic.ControlChars.Lf & lng_Gets(IDS.Premere_OK_per_continuare)
                        app_MsgBox(True, MSGBOXTYP.ALARM, str, -1, False, "")
                        gCtl.Ctl(CTL.BTNOK).ctl.Visible = True
                        intSts = STS.WAITUSER_DRAINOIL

                    Case modIo.WRN_OUTPUT_DOIT
                        str = lng_Gets(IDS.Output_Step_Test) & Microsoft.VisualBasic.ControlChars.Lf & lng_Gets(IDS.OK_per_Continuare_ESC_per_uscire)
                        app_MsgBox(True, MSGBOXTYP.ALARM, str, -1, False, "")
                        gCtl.Ctl(CTL.BTNESC).ctl.Visible = True
                        gCtl.Ctl(CTL.BTNOK).ctl.Visible = True
                        intSts = STS.WAITUSER

                    Case modIo.WRN_OUTPUT_COMPLETED
                        str = lng_Gets(IDS.Output_Step_Test_completed) & Microsoft.VisualBasic.ControlChars.Lf & lng_Gets(IDS.Premere_OK_per_continuare)
                        app_MsgBox(True, MSGBOXTYP.ALARM, str, -1, False, "")
                        gCtl.Ctl(CTL.BTNOK).ctl.Visible = True
                        ' The end of the output test shares the drain oil wait, so OK only answers
                        ' 1 and goes back to WAITPHASE.
                        intSts = STS.WAITUSER_DRAINOIL

                    ' The vacuum pump check is matched among the warnings, using the module's own
                    ' code.
                    Case ERR_PUMP_VACUUM_NOT_OK
                        str = lng_Gets(IDS.Check_for_system_leaks) & Microsoft.VisualBasic.ControlChars.Lf & lng_Gets(IDS.Refers_to_user_manual_for_troubleshooting) & Microsoft.VisualBasic.ControlChars.Lf & lng_Gets(IDS.Check_if_vacuum_pump_works_properly) & Microsoft.VisualBasic.ControlChars.Lf & lng_Gets(IDS.Premere_OK_per_continuare)
                        app_MsgBox(True, MSGBOXTYP.ALARM, str, -1, False, "")
                        intSts = STS.WAITUSER
                End Select
        End Select
        '-----------------------------------------------------------
        '--------------------- GESTIONE SM -------------------------
        '-----------------------------------------------------------
        Do
            ' Each pass lets pending UI events run. The loop continues only while a step sets
            ' blnAppoggioNextPhase.
            blnAppoggioNextPhase = False
            Application.DoEvents()
            If (intSts <> intAppoggiosts_Ex) Then
                intAppoggiosts_Ex = intSts
            End If
            Select Case intSts
                Case STS.init
                    ' Removes the previous page's controls and clears both abort flags before the
                    ' new layout.
                    app_TogliControlli(fMain, False)
                    blnAppoggioNextPhase = True
                    gblnAbortProc = False
                    gblnAbortUser = False
                    intSts = STS.LAYOUT

                Case STS.LAYOUT
                    CtlSetup()
                    ' Cleared once the controls exist; app_GotoPag and app_StartPag are the ones
                    ' that change pages.
                    gblnOnChangePag = False
                    blnAppoggioNextPhase = True
                    ' The high-voltage modes skip the start prompt and wait for OK or ESC at once.
                    ' Every other mode, the report print included, goes to the start prompt.
                    Select Case gModeTrial
                        Case GIDTRIAL.HIGH_VOLTAGE_TEST
                            intSts = STS.WAITUSER
                        Case GIDTRIAL.HIGH_VOLTAGE_TEST_RESPONSE
                            intSts = STS.WAITUSER
                        Case GIDTRIAL.PRINT_PRODUCTION_TEST_REPORT
                            intSts = STS.STARTPRODTEST
                        Case Else
                            intSts = STS.STARTPRODTEST
                    End Select
                    ' The debug labels are hidden for the whole test and again in done.
                    fMain.lblDbg.Visible = False
                    fMain.lblCount.Visible = False
                    fMain.lblDbg1.Visible = False
                    fMain.lblDbg2.Visible = False

                Case STS.STARTPRODTEST
                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = True
                    gCtl.Ctl(CTL.BTNESC).ctl.Visible = True
                    Select Case gModeTrial
                        Case GIDTRIAL.VACUUM
                            str = lng_Gets(IDS.Test_vuoto)
                        Case GIDTRIAL.CIRCUIT
                            str = lng_Gets(IDS.Test_circuito)
                        Case GIDTRIAL.CHARGE_FROM_MENU
                            str = lng_Gets(IDS.Test_carica)
                        Case GIDTRIAL.CHARGE_FROM_PROD_TEST
                            str = lng_Gets(IDS.Test_carica)
                        Case GIDTRIAL.DRAIN_OIL_FROM_MENU
                            str = lng_Gets(IDS.Test_Drain_Oil)
                        Case GIDTRIAL.DRAIN_OIL_FROM_PROD_TEST
                            str = lng_Gets(IDS.Test_Drain_Oil)
                        Case GIDTRIAL.OUTPUT_TEST
                            str = lng_Gets(IDS.Output_Step_Test)
                        ' The report is printed before its prompt appears. OK then confirms the
                        ' printout, and ESC comes back here and prints it again.
                        Case GIDTRIAL.PRINT_PRODUCTION_TEST_REPORT
                            intSts = STS.WAITUSERPRODTEST
                            PrintProductionTest()
                            str = lng_Gets(IDS.Press_OK_to_confirm) & Microsoft.VisualBasic.ControlChars.Lf & lng_Gets(IDS.printed_report_validity) & Microsoft.VisualBasic.ControlChars.Lf & lng_Gets(IDS.Press_ESC_to_reprint)
                    End Select
                    ' For the tests, the prompt asks OK to run the procedure or ESC to end it.
                    If (gModeTrial <> GIDTRIAL.PRINT_PRODUCTION_TEST_REPORT) Then
                        str = str & Microsoft.VisualBasic.ControlChars.Lf & lng_Gets(IDS.Inizio_procedura) & Microsoft.VisualBasic.ControlChars.Lf & lng_Gets(IDS.Premere_OK_per_eseguire_il_test) & Microsoft.VisualBasic.ControlChars.Lf & lng_Gets(IDS.Premere_ESC_per_terminare)
                    End If
                    app_MsgBox(True, MSGBOXTYP.INFO, str, -1, False, "")
                    blnAppoggioNextPhase = True
                    intSts = STS.WAITUSERPRODTEST

                Case STS.WAITUSERPRODTEST
                    ' A press counts only for a slot in range whose control is visible, so a
                    ' hidden button cannot act.
                    If (intPolling > -1 And intPolling < CTL.last) Then
                        If (gCtl.Ctl(intPolling).ctl.Visible) Then
                            If (gblnMsgBoxView) Then
                                app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")
                            End If
                            gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                            gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                            Select Case intPolling
                                ' In report mode, ESC returns to STARTPRODTEST, which prints
                                ' again. In any other mode it ends the test as skipped and goes
                                ' back to the previous page.
                                Case CTL.BTNESC
                                    If (gModeTrial = GIDTRIAL.PRINT_PRODUCTION_TEST_REPORT) Then
                                        intSts = STS.STARTPRODTEST
                                        blnAppoggioNextPhase = True
                                    Else
                                        intSts = STS.done
                                        dpag = app_GotoPag(gPagp)
                                        blnAppoggioNextPhase = True
                                        gintProductionTestStatus = TEST_STATUS.SKIPPED
                                    End If
                                    blnAppoggioNextPhase = True
                                Case CTL.BTNOK
                                    ' OK in report mode sets the shutdown flag and ends. Without
                                    ' blnAppoggioNextPhase, the done step runs at the next call.
                                    If (gModeTrial = GIDTRIAL.PRINT_PRODUCTION_TEST_REPORT) Then
                                        gblnTUVShutdown = True
                                        intSts = STS.done
                                    Else
                                        blnAppoggioNextPhase = True
                                        intSts = STS.STARTPROCEDURE
                                    End If
                            End Select
                        End If
                    End If

                Case STS.STARTPROCEDURE
                    ' The state is set to RUNPROCEDURE before the library starts the procedure for
                    ' gModeTrial, and the loop stops here. The PROCEDURESTART message then moves
                    ' the state to WAITPHASE.
                    intSts = STS.RUNPROCEDURE
                    io_GoProcedure(IOPROC.COLLAUDO, gModeTrial)

                    ' Modes below CHARGE_FROM_MENU get live pressure and temperature readings
                    ' every 200 ms. blnUnaVolta makes the first tick draw the headers.
                    If (gModeTrial < GIDTRIAL.CHARGE_FROM_MENU) Then
                        tmrTestCollaudi = New Timer
                        tmrTestCollaudi.Enabled = False
                        tmrTestCollaudi.Interval = 200                                'Pressione
                        tmrTestCollaudi.Enabled = True
                    End If
                    blnUnaVolta = True


                Case STS.RUNPROCEDURE
                    If (io_msg = IOMSG.PROCEDURESTART) Then
                        intSts = STS.WAITPHASE
                    End If

                ' Nothing to poll here; the message handling above moves the state on.
                Case STS.WAITPHASE

                Case STS.WAITUSER      'In Action attende intervento dell'utente
                    ' In WAITUSER, OK and ESC are hidden only when this press also closed a
                    ' message box.
                    If (intPolling > -1 And intPolling < CTL.last) Then
                        If (gCtl.Ctl(intPolling).ctl.Visible) Then
                            If (gblnMsgBoxView) Then
                                app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")
                                gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                                gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                            End If
                            Select Case intPolling
                                Case CTL.BTNOK
                                    ' OK answers 1 to the library, then each mode takes its own
                                    ' step. Charge and drain oil only send the answer and keep
                                    ' waiting.
                                    io_SetValue(IOTODLL.AD_USER, 1)
                                    Select Case gModeTrial
                                        Case GIDTRIAL.CIRCUIT
                                            gCtl.Ctl(CTL.LBLMSG2).ctl.Text = lng_Gets(IDS.Premere_ESC_per_chiudere_valvole)
                                        Case GIDTRIAL.OUTPUT_TEST
                                            ' INIZIO TEST USCITA
                                            gauDat(iOUTOFF).a = 0
                                            ' TestOUT_cycle blocks this call until every output
                                            ' has been switched, and the test then ends as passed.
                                            ' The done step runs at the next call.
                                            TestOUT_cycle()
                                            intSts = STS.done
                                            gintProductionTestStatus = TEST_STATUS.PASSED '------ STATUS ------
                                        Case GIDTRIAL.HIGH_VOLTAGE_TEST
                                            ' Moves the production test sequence on, sets the
                                            ' shutdown flag and waits for the next phase; no test
                                            ' status is recorded here.
                                            app_SetNextProdTest(gintProductionTest)
                                            gblnTUVShutdown = True
                                            intSts = STS.WAITPHASE
                                        Case GIDTRIAL.HIGH_VOLTAGE_TEST_RESPONSE
                                            intSts = STS.done
                                            gintProductionTestStatus = TEST_STATUS.PASSED '------ STATUS ------
                                        Case GIDTRIAL.CHARGE_FROM_MENU, GIDTRIAL.CHARGE_FROM_PROD_TEST,
                                             GIDTRIAL.DRAIN_OIL_FROM_MENU, GIDTRIAL.DRAIN_OIL_FROM_PROD_TEST
                                    End Select
                                Case CTL.BTNESC
                                    ' ESC answers 2. Circuit mode only restores the hint and keeps
                                    ' waiting. The high-voltage prompt records skipped, the
                                    ' high-voltage response records failed, and every other mode
                                    ' ends as skipped.
                                    io_SetValue(IOTODLL.AD_USER, 2)
                                    Select Case gModeTrial
                                        Case GIDTRIAL.CIRCUIT
                                            gCtl.Ctl(CTL.LBLMSG2).ctl.Text = lng_Gets(IDS.Premere_OK_per_aprire_valvole)
                                        Case GIDTRIAL.HIGH_VOLTAGE_TEST
                                            intSts = STS.done
                                            gintProductionTestStatus = TEST_STATUS.SKIPPED '------ STATUS ------
                                        Case GIDTRIAL.HIGH_VOLTAGE_TEST_RESPONSE
                                            intSts = STS.done
                                            gintProductionTestStatus = TEST_STATUS.FAILED '------ STATUS ------
                                        Case Else
                                            intSts = STS.done
                                            gintProductionTestStatus = TEST_STATUS.SKIPPED '------ STATUS ------
                                    End Select
                                ' The valve buttons send 6, 7 and 8 without changing state, so
                                ' they can be pressed repeatedly.
                                Case CTL.BTN0
                                    io_SetValue(IOTODLL.AD_USER, 6)
                                Case CTL.BTN1
                                    io_SetValue(IOTODLL.AD_USER, 7)
                                Case CTL.BTN2
                                    io_SetValue(IOTODLL.AD_USER, 8)
                            End Select
                        End If
                    End If

                Case STS.WAITUSER_DRAINOIL
                    If (intPolling > -1 And intPolling < CTL.last) Then
                        If (gCtl.Ctl(intPolling).ctl.Visible) Then
                            If (gblnMsgBoxView) Then
                                app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")
                                gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                                gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                            End If
                            Select Case intPolling
                                Case CTL.BTNOK
                                    io_SetValue(IOTODLL.AD_USER, 1)
                                Case CTL.BTNESC
                                    io_SetValue(IOTODLL.AD_USER, 2)
                            End Select
                            ' Any visible control in range moves back to WAITPHASE, but only OK
                            ' and ESC send an answer.
                            intSts = STS.WAITPHASE
                        End If
                    End If

                Case STS.WAIT_ENTER_VALUE
                    ' Unlike the other waits, a press here is taken without checking that the
                    ' control is visible.
                    If (intPolling > -1 And intPolling < CTL.last) Then
                        If (gblnMsgBoxView) Then
                            app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")
                            gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                            gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                        End If
                        Select Case intPolling
                            Case CTL.BTNOK
                                ' The box is padded with spaces and may contain a decimal comma,
                                ' so "1,5 " becomes "1.5".
                                str = gCtl.Ctl(CTL.TXTINPUT).ctl.Text.TrimEnd(" ")
                                str = str.Replace(",", ".")
                                ' An empty or non-numeric entry is not sent, and the box waits
                                ' for a new one.
                                If IsNumeric(str) Then
                                    sng = str
                                    ' The value is sent before OK as 1, so it is already set when
                                    ' the answer arrives. The state stays here until the next
                                    ' phase message.
                                    io_SetValue(IOTODLL.AD_FLOATVALUE1, sng)
                                    io_SetValue(IOTODLL.AD_USER, 1)
                                End If
                            Case CTL.BTNESC
                                io_SetValue(IOTODLL.AD_USER, 2)
                        End Select
                    End If


                ' Each OK flips a flag kept across calls, sending 4 and then 5 alternately,
                ' starting with 4. ESC sends 2 and hides both buttons.
                Case STS.WAITUSER_TOGGLE
                    Static blnTOGGLE As Boolean

                    If (intPolling > -1 And intPolling < CTL.last) Then
                        If (gCtl.Ctl(intPolling).ctl.Visible) Then
                            Select Case intPolling
                                Case CTL.BTNOK
                                    blnTOGGLE = Not (blnTOGGLE)

                                    If (blnTOGGLE) Then
                                        io_SetValue(IOTODLL.AD_USER, 4)
                                    Else
                                        io_SetValue(IOTODLL.AD_USER, 5)
                                    End If

                                Case CTL.BTNESC
                                    io_SetValue(IOTODLL.AD_USER, 2)
                                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                                    gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                            End Select
                        End If
                    End If

                Case STS.LAYOUTFINALE
                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = True
                    ' A user abort records skipped. A procedure abort records failed, and its code
                    ' is shown by ShowMessageError. Both then wait in WAITFINALE.
                    If (gblnAbortUser Or gblnAbortProc) Then
                        intSts = STS.WAITFINALE
                        If (gblnAbortUser) Then
                            gintProductionTestStatus = TEST_STATUS.SKIPPED '------ STATUS ------
                        Else
                            gintProductionTestStatus = TEST_STATUS.FAILED '------ STATUS ------
                        End If
                        ShowMessageError(gblnAbortProcId, gblnAbortUser, modLingue.IDS.Procedura_annullata)
                    Else
                        gintProductionTestStatus = TEST_STATUS.PASSED '------ STATUS ------
                        ' On success, modes below CHARGE_FROM_MENU wait for OK on a completion
                        ' box. The others go to done, which runs at the next call.
                        If (gModeTrial < GIDTRIAL.CHARGE_FROM_MENU) Then
                            str = lng_Gets(IDS.Procedura_completata) & Microsoft.VisualBasic.ControlChars.Lf & lng_Gets(IDS.Premere_OK_per_continuare)
                            app_MsgBox(True, MSGBOXTYP.INFO, str, -1, False, "")
                            intSts = STS.WAITFINALE
                        Else
                            intSts = STS.done
                        End If
                    End If


                ' Any visible control closes the box and goes back to the previous page; the loop
                ' then runs done in this same call.
                Case STS.WAITFINALE
                    If (intPolling > -1 And intPolling < CTL.last) Then
                        If (gCtl.Ctl(intPolling).ctl.Visible) Then
                            If (gblnMsgBoxView) Then app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")
                            gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                            gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                            blnAppoggioNextPhase = True
                            intSts = STS.done
                            dpag = app_GotoPag(gPagp)
                        End If
                    End If


                Case STS.done
                    fMain.Refresh()
                    ' The timer exists only in the modes that created it in STARTPROCEDURE, and
                    ' the Nothing check covers a test ended before that step.
                    If (gModeTrial < GIDTRIAL.CHARGE_FROM_MENU AndAlso tmrTestCollaudi IsNot Nothing) Then
                        tmrTestCollaudi.Enabled = False
                        tmrTestCollaudi.Dispose()
                    End If
                    blnAppoggioNextPhase = False
                    fMain.lblDbg.Visible = False
                    fMain.lblCount.Visible = False
                    fMain.lblDbg1.Visible = False
                    fMain.lblDbg2.Visible = False
                    If (gblnMsgBoxView) Then
                        app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")
                    End If

                    If (gblnPrgBarView) Then
                        app_ProgressBar(False, PROGRESSTYP.SETUP, 0, 100)
                    End If
                    ' The library is put back to IDLE and the state is left at VALORE_DEFAULT, so
                    ' later calls do nothing until restarted. The previous page is then started.
                    io_GoProcedure(modIo.IOPROC.IDLE, 0)
                    intSts = VALORE_DEFAULT
                    intAppoggiosts_Ex = -2
                    dpag = app_GotoPag(gPagp)
                    app_StartPag(gPag, VALORE_DEFAULT, dpag)

            End Select

            If (blnAppoggioNextPhase = False) Then
                Exit Do
            End If
            intPolling = VALORE_DEFAULT         'reset del flag polling in modo da evitare invocazioni involontarie alla select case sopra
        Loop
    End Sub


    ''' <summary>
    ''' Runs every 200 ms during the vacuum and circuit tests and redraws a channel only when its
    ''' raw reading has changed. ia keeps the last raw value of the five channels in header order
    ''' LP, HP, TK, T1, T3.
    ''' </summary>
    Private Sub tmrTestCollaudi_Tick(sender As Object, e As EventArgs) Handles tmrTestCollaudi.Tick
        Static ia(4) As Integer
        Dim i As Integer
        Dim str As String

        ' On the first tick after STARTPROCEDURE, the cache is filled with -999999 so every
        ' channel is drawn once. The headers sit at x = i * 64 + 16, which gives 16, 80, 144, 208
        ' and 272, at y 85.
        If (blnUnaVolta) Then
            For i = 0 To ia.Length - 1
                ia(i) = -999999
            Next

            i = 0
            TextOut(i * 64 + 16, 85, "LP", TIPOVAL.VALA, -1)
            i += 1
            TextOut(i * 64 + 16, 85, "HP", TIPOVAL.VALA, -1)
            i += 1
            TextOut(i * 64 + 16, 85, "TK", TIPOVAL.VALA, -1)
            i += 1
            TextOut(i * 64 + 16, 85, "T1", TIPOVAL.VALA, -1)
            i += 1
            TextOut(i * 64 + 16, 85, "T3", TIPOVAL.VALA, -1)
            i += 1

            ' Cleared only after the headers, so TextOut has measured its sizes during those
            ' calls.
            blnUnaVolta = False
        End If

        ' Each value is right-aligned to end at (i + 1) * 64, from 64 up to 320. The cache
        ' compares the raw .a field, while the text shows the scaled .s field.
        i = 0       'AD_ADCIP1      ':= 8; //	0.	LP				Pressione circuito
        If (gauAdc(AD_ADCIP1).a <> ia(i)) Then
            ia(i) = gauAdc(AD_ADCIP1).a
            str = app_ValVideo(DIMENSION.PRESSIONE, gauAdc(AD_ADCIP1).s, False, -1, 0, -1)
            TextOut((i + 1) * 64, 85, str, TIPOVAL.VALF, -1)
        End If
        i = 1       'AD_ADCIP2      ':= 6; //	1.	Vacuum
        If (gauAdc(AD_ADCIP2).a <> ia(i)) Then
            ia(i) = gauAdc(AD_ADCIP2).a
            str = app_ValVideo(DIMENSION.PRESSIONE, gauAdc(AD_ADCIP2).s, False, -1, 0, -1)
            TextOut((i + 1) * 64, 85, str, TIPOVAL.VALF, -1)
        End If
        i = 2       'AD_ADCIP3      ':= 5; //	2.	Vacuum
        If (gauAdc(AD_ADCIP3).a <> ia(i)) Then
            ia(i) = gauAdc(AD_ADCIP3).a
            str = app_ValVideo(DIMENSION.PRESSIONE, gauAdc(AD_ADCIP3).s, False, -1, 0, -1)
            TextOut((i + 1) * 64, 85, str, TIPOVAL.VALF, -1)
        End If
        i = 3       'AD_ADCTS1      ':= 9; //	3.	Temperatura Tank ambiente
        If (gauAdc(AD_ADCTS1).a <> ia(i)) Then
            ia(i) = gauAdc(AD_ADCTS1).a
            str = app_ValVideo(DIMENSION.TEMPERATURA, gauAdc(AD_ADCTS1).s, False, -1, 0, -1)
            TextOut((i + 1) * 64, 85, str, TIPOVAL.VALF, -1)
        End If
        i = 4       'AD_ADCTS3      ':= 11;//	4.	Temperatura Ambiente Pompa del vuoto
        If (gauAdc(AD_ADCTS3).a <> ia(i)) Then
            ia(i) = gauAdc(AD_ADCTS3).a
            str = app_ValVideo(DIMENSION.TEMPERATURA, gauAdc(AD_ADCTS3).s, False, -1, 0, -1)
            TextOut((i + 1) * 64, 85, str, TIPOVAL.VALF, -1)
        End If
    End Sub

    ''' <summary>
    ''' Draws a reading or a header ending at x on the shared graphics object gGra. The string
    ''' format and box sizes are static and are rebuilt on every call while blnUnaVolta is True, so
    ''' the first calls must come while it is still set.
    ''' </summary>
    Public Sub TextOut(ByVal x As Integer, ByVal y As Integer, ByVal str As String, ByVal quale As TIPOVAL, Optional ByVal id As Integer = -1)
        Static so As StringFormat
        Static ivalw As Integer 'larghezza text val
        Static ivalh As Integer
        Static uvalw As Integer 'larghezza text Up
        Static uvalh As Integer
        Static sizvalF As SizeF
        Static sizuvalF As SizeF
        Dim r As Rectangle
        Dim xx, yy As Integer

        'inizializzazione delle variabili
        If (blnUnaVolta = True) Then
            so = New StringFormat
            ' Far alignment makes x the right edge of the text, so values of different lengths
            ' line up on the right.
            so.Alignment = StringAlignment.Far

            'DATI INIZIALI
            sizvalF = gGra.MeasureString("XXXXX", gFntCN10)
            sizuvalF = gGra.MeasureString("XX", gFnt)
            '------------DATI STATICI:
            ivalw = sizvalF.Width
            ivalh = sizvalF.Height
            uvalw = sizuvalF.Width + 4
            uvalh = sizuvalF.Height + 2
        End If
        xx = x
        yy = y

        Select Case quale
            Case TIPOVAL.VALF
                'fai pulitura
                r = New Rectangle(xx - ivalw, yy, ivalw, ivalh)
                gGra.FillRectangle(gBruBlack, r)
                'Valori di f
                gGra.DrawString(str, gFntCN10, gBruWhite, x, y, so)
            Case TIPOVAL.VALA
                ' The header box ends at x + 2 and is framed before the text is drawn one pixel
                ' further in.
                r = New Rectangle(xx - uvalw + 2, yy, uvalw, uvalh)
                gGra.FillRectangle(gBruWhite, r)
                gGra.DrawRectangle(New Pen(Color.Black), r)

                gGra.DrawString(str, gFnt, gBruBlack, x + 1, y + 1, so)
        End Select
    End Sub

    ''' <summary>
    ''' Switches the outputs on and off one at a time while showing each output's name and ON, then
    ''' does the same for the light. It runs on the UI thread and sleeps between switches, calling
    ''' DoEvents before and after each sleep so the labels can repaint.
    ''' </summary>
    Private Sub TestOUT_cycle()
        Dim CtlOnOff As String = ""
        Dim DLY As Integer
        Dim ev As IODIG

        DLY = 500
        ' The loop index sets the switching order, not the valve number. For example, index 0 is
        ' valve output 5, index 9 is output 1, and the compressor, pump and fan come at 19, 20 and
        ' 22.
        For i As Integer = 0 To 23

            Select Case i
                'Valve Out.1 
                Case 9
                    ev = IODIG.EV01
                    CtlOnOff = "Normal discharge"
                    DLY = 500
                    'Valve Out.2
                Case 10
                    ev = IODIG.EV02
                    CtlOnOff = "Hs Discharge"
                    DLY = 500
                    'Valve Out.3 
                Case 14
                    ev = IODIG.EV03
                    CtlOnOff = "Oil inject 1"
                    DLY = 500
                    'Valve Out.4
                Case 11
                    ev = IODIG.EV04
                    CtlOnOff = "Deep recover"
                    DLY = 500
                    'Valve Out.5 
                Case 0
                    ev = IODIG.EV05
                    CtlOnOff = "High-side charge"
                    DLY = 500
                    'Valve Out.6 
                Case 1
                    ev = IODIG.EV06
                    CtlOnOff = "Low-side charge"
                    DLY = 500
                    'Valve Out.7 
                Case 2
                    ev = IODIG.EV07
                    CtlOnOff = "High-side inlet"
                    DLY = 500
                    'Valve Out.8
                Case 7
                    ev = IODIG.EV08
                    CtlOnOff = "Vacuum solenoid"
                    DLY = 500
                    'Valve Out.9 
                Case 3
                    ev = IODIG.EV09
                    CtlOnOff = "Low-side inlet"
                    DLY = 500
                    'Valve Out.10
                Case 4
                    ev = IODIG.EV10
                    CtlOnOff = "Recover"
                    DLY = 500
                    'Valve Out.11 
                Case 6
                    ev = IODIG.EV11
                    CtlOnOff = "Tank fill"
                    DLY = 500
                    'Valve Out.12
                Case 5
                    ev = IODIG.EV12
                    CtlOnOff = "Power charge"
                    DLY = 500
                    'Valve Out.13 
                Case 12
                    ev = IODIG.EV13
                    CtlOnOff = "Oil return"
                    DLY = 500
                    'Valve Out.14
                Case 13
                    ev = IODIG.EV14
                    CtlOnOff = "Oil drain"
                    DLY = 500
                    'Valve Out.15 
                Case 18
                    ev = IODIG.EV15
                    CtlOnOff = "Air purge"
                    DLY = 500
                    'Valve Out.16
                Case 16
                    ev = IODIG.EV16
                    CtlOnOff = "Dye"
                    DLY = 500
                    'Valve Out.17 
                Case 21
                    ev = IODIG.EV17
                    CtlOnOff = "Vacuum Sensor"
                    DLY = 500
                    'Valve Out.18
                Case 8
                    ev = IODIG.EV18
                    CtlOnOff = "Identifier Refrigerant"
                    DLY = 500
                    'Valve Out.19 
                Case 15
                    ev = IODIG.EV19
                    CtlOnOff = "Oil inject 2"
                    DLY = 500
                    'Valve Out.20 
                Case 17
                    ev = IODIG.EV20
                    CtlOnOff = "Tank liquid"
                    DLY = 500
                    'Compressor
                Case 19
                    ' The compressor, vacuum pump and fan stay on for 2000 ms; the valves stay on
                    ' for 500 ms.
                    ev = IODIG.COMP
                    CtlOnOff = "Compressor"
                    DLY = 2000
                    'Vacuum Pump
                Case 20
                    ev = IODIG.PUMP
                    CtlOnOff = "Vacuum pump"
                    DLY = 2000
                    'Aux1
                Case 22
                    ev = IODIG.AUX1
                    CtlOnOff = "Fan"
                    DLY = 2000
            End Select

            ' The label is set and repainted before the output goes on, so the name is visible
            ' while it is active.
            gCtl.Ctl(CTL.LBLVALDES).ctl.Text = CtlOnOff
            gCtl.Ctl(CTL.LBLVAL).ctl.Text = lng_Gets(IDS.ON_)
            Application.DoEvents()
            ' Code 1 turns the output on and code 0 turns it off after the delay.
            io_IoUtility(IOUTILITY.TOGGLE_CTL, "", ev, 1, -1)
            System.Threading.Thread.Sleep(DLY)
            Application.DoEvents()
            io_IoUtility(IOUTILITY.TOGGLE_CTL, "", ev, 0, -1)

        Next i

        'Lampada
        gCtl.Ctl(CTL.LBLVALDES).ctl.Text = "Light"
        Application.DoEvents()
        io_IoUtility(IOUTILITY.LIGHT_ON, "", -1, -1, -1)
        ' The light stays on for the delay left by the last pass of the loop, which is 2000 ms.
        System.Threading.Thread.Sleep(DLY)
        io_IoUtility(IOUTILITY.LIGHT_OFF, "", -1, -1, -1)
        Application.DoEvents()

        'Ripristino 
        gauDat(iOUTOFF).a = 1

    End Sub

    ''' <summary>
    ''' Builds the production test report line by line with prn_AddLine and prints it. After the
    ''' first print it adds one more line with code 128 and "2", then prints again.
    ''' </summary>
    Private Sub PrintProductionTest()
        prn_AddLine(8, SEPARATOR)
        prn_AddLine(8, lng_Gets(IDS.Production_test_results_prn))

        prn_AddLine(128, "1")

        ' Prints one name line and one status line per production test, with the status text
        ' chosen by that test's stored status. The high-voltage response has no line of its own: its
        ' status is the high-voltage test's (wwProductionTest).
        For i As Integer = 0 To aProdTestNames4Printer.Length - 1
            prn_AddLine(8, lng_Gets(aProdTestNames4Printer(i)))
            ' aProdTests(i) holds the stored status of test i and selects its status text for the
            ' printer.
            prn_AddLine(8, lng_Gets(aProdTestStatus4Printer(aProdTests(i))))
        Next

        prn_AddLine(8, SEPARATOR)
        ' The footer takes three values from the ini settings, between separators.
        prn_AddLine(8, gauIni(INI_DDPTITLE_EN).Val)
        prn_AddLine(8, gauIni(INI_DDPCOMPANY).Val)
        prn_AddLine(8, gauIni(INI_DDPADDRESS1).Val)
        prn_AddLine(8, SEPARATOR)

        Dim datestring As String = String.Format("{0:00}/{1:00}/{2:00}", Now.Day, Now.Month, Now.Year)
        Dim timeString As String = String.Format("{0:00}:{1:00}", Now.Hour, Now.Minute)

        ' For US the month comes first and the time is 24-hour hh:mm. Otherwise the day comes
        ' first and the time is the culture's short time. The year is printed in full, since the
        ' 00 format only pads to two digits.
        If (gidLngg = LNGG.US) Then
            datestring = String.Format("{0:00}/{1:00}/{2:00}", Now.Month, Now.Day, Now.Year)
        Else
            datestring = String.Format("{0:00}/{1:00}/{2:00}", Now.Day, Now.Month, Now.Year)
            timeString = Now.ToShortTimeString
        End If
        Dim str As String = datestring & " " & timeString
        prn_AddLine(8, str)

        prn_AddLine(8, lng_Gets(IDS.Serial_Number) & ":")
        prn_AddLine(8, gstrSerialNumber)
        ' A line with code 128 and "2" before the signature caption; the same pair is added again
        ' between the two prints.
        prn_AddLine(128, "2")
        prn_AddLine(8, lng_Gets(IDS.Firma).ToUpper)
        prn_AddLine(8, SEPARATOR)

        prn_Print()
        prn_AddLine(128, "2")
        prn_Print()
    End Sub

#End Region

End Module

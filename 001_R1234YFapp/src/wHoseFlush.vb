' Runs the hose flush page as a state machine: it lays out the page's labels and buttons, starts
' the HOSEFLUSH procedure in the device layer, and then reacts to the messages that layer sends
' back. wHoseFlush_Automa is the single entry point. intMode 1 opens the page, 2 sets the state
' directly, 3 delivers a control index for a button press, and 4 delivers a device message code
' with its value. Each call first decodes the message, which can update controls and move intSts,
' and then runs the state loop, which can pass through several states in one call. Module fields
' such as intSts, intStsValue and blnViewSeparatorOn carry the page state between calls. The
' UDMPRESSIONI handler registered in CtlSetup is removed again in STS.done.
Option Explicit On
Imports System
Imports System.Runtime.InteropServices
#If PocketPC Then
Imports Microsoft.WindowsCE.Forms
#End If

Module wHoseFlush

    'Variabili modulo
	Private Enum CTL
		''' <summary>
		''' Indexes into gCtl.Ctl. CtlSetup creates and adds one control per member before last, so
		''' last works as the count, and a new control must be placed above it.
		''' </summary>
		LBLTITLE
		LBLMSGVAL
        BTNESC
		BTNOK
		LBLTIMEDES
		LBLTIME
		LBLTIMEUDM
		LBLVAL
		LBLVALDES
        LBLVALUDM
        LBLVALLP
        LBLDESLP
        LBLUDMLP
		last
	End Enum
    ''' <summary>
    ''' States of the page automaton. On entry, init, LAYOUT and STARTPROCEDURE run back to back.
    ''' The WAIT states stop the loop until the next message or button press, and done hands over to
    ''' the next page.
    ''' </summary>
    Private Enum STS
		init
		LAYOUT
		STARTPROCEDURE
		RUNPROCEDURE
		WAITPHASE
		WAITUSER
        WAITUSER_PAUSA
        LAYOUTFINALE
        WAITFINALE
        done
	End Enum
    ''' <summary>
    ''' Chosen by the phase-start handling. It decides which gauDat slot a DATVALUECHANGED message
    ''' reads and which label receives the formatted value.
    ''' </summary>
    Private Enum STSVALUE
        DATA_CHANGE_GAS
        DATA_CHANGE_RECOVER_GAS_TIME
        DATA_CHANGE_RECOVER_GAS_TIME_LP
        DATA_TIME
    End Enum
    ''' <summary>
    ''' Reason codes in PROCEDURECOMPLETE, _WARNING and _ERROR messages. PROCEDURECOMPLETE treats
    ''' ABORT_USER and the codes above it as an abort.
    ''' </summary>
    Private Enum PROCCOMPLETE
        RECOVER_END = 0
        RECOVER_FLUSH_HOSES = 1
        ABORT_USER = 2
        FILTER_WARNING = 3
        RECOVER_NO_FLOW = 4
        RECOVER_FILTER_WARNING = 5
        CLEARING_NO_FLOW = 6
        RECOVER_NO_INLET_PRESSURE = 7
        FILTER_AREADY_COMPLETE = 8
        TEST_FAIL = 9
        FILTER_FAIL = 10
        MAIN_SOLENOID_VALVE_ON = 11
    End Enum
    ''' <summary>
    ''' Slot of gauDat with the LP pressure, as in the flushing page.
    ''' </summary>
    Private Enum DATGBL
        PRESSIONE = 2
    End Enum
    ''' <summary>
    ''' Module-level, so it survives between calls. After done it holds C_NOPARAM, which matches no
    ''' state until intMode 1 resets it to init.
    ''' </summary>
    Private intSts As STS
	Private intNumVoci As Integer
    ''' <summary>
    ''' Kept from one phase to the next when a phase does not set it; the HO1 and R01 to R03 phases
    ''' leave it unchanged.
    ''' </summary>
    Private intStsValue As STSVALUE
    ''' <summary>
    ''' Scratch values shared by the message handlers and the automaton, reused on every call.
    ''' </summary>
    Private str As String
	Private i As Integer
    Private sngLimRef As Single
    Private sng As Single
    ''' <summary>
    ''' Set by the first OK press in a WAITUSER state and cleared in done. The separator reading is
    ''' repainted only while both this and gblnViewSeparator are true.
    ''' </summary>
    Private blnViewSeparatorOn As Boolean = False
    ''' <summary>
    ''' C_NOPARAM marks "no value" for the parameters and the control index. C_NULL is used only for
    ''' intStsPrec so that it never equals a real state.
    ''' </summary>
    Private Const C_NOPARAM As Integer = -1
    Private Const C_NULL As Integer = -2
    Private Const C_LF As String = vbLf
    Private Const C_SLASH As String = "/"
    Private Const C_SEMICOLON As String = ";"
    Private Const C_SEPARATORMESS As String = ";"
    Private Const C_NEXTALARMMESS As String = "#"
    ''' <summary>
    ''' Screen position of the separator pressure readout. Every app_PaintPressureSeparator call
    ''' here uses it, so placeholder, repaint and clear all land on the same spot.
    ''' </summary>
    Private Const GRFX_POSX_VALPRESSIONI As Integer = 107
    Private Const GRFX_POSY_VALPRESSIONI As Integer = 199

    'EVENT Handler
    Public Sub OnEvent_AppLayout(ByVal code As EVNT, ByVal param1 As Integer, ByVal param2 As Integer)
        ' Registered in CtlSetup only for EN units. On UDMPRESSIONI with param2 equal to 0, it
        ' repaints the separator area with the placeholder and passes param1 on to the painter.
        Select Case code
            Case EVNT.UDMPRESSIONI
                Select Case param2
                    Case 0
                        app_PaintPressureSeparator(GRFX_POSX_VALPRESSIONI, GRFX_POSY_VALPRESSIONI, GMODEDRAW.FONDOTESTO, "...", param1)
                End Select
        End Select
    End Sub

    'Inizializzazione
    Private Function CtlSetup() As Integer
        ' This local i shadows the module field i for the whole function.
        Dim i As Integer

		' Sized with CTL.last - 1, the highest control index, which matches the range of the loop
		' that adds the controls to the form.
		app_InitCtls(CTL.last - 1)

		i = CTL.LBLTITLE
		gCtl.Ctl(i).Text = lng_Gets(IDS.Hose_Flush)
		app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.TITLE, 10, 42, -1, 45)

		i = CTL.LBLMSGVAL
		gCtl.Ctl(i).Text = ""
		app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.MSG, 10, 90, -1, 50)

        i = CTL.BTNESC
		gCtl.Ctl(i).Text = lng_Gets(IDS.Esc)
		app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.BTNH, , , , , BTNHORMAP.ESC)

		i = CTL.BTNOK
		gCtl.Ctl(i).Text = lng_Gets(IDS.Ok)
		app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.BTNH, , , , , BTNHORMAP.OK)

		i = CTL.LBLTIMEDES
        gCtl.Ctl(i).Text = lng_Gets(IDS.tempo)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.DES, 3, 140, 110)

		i = CTL.LBLTIME
        gCtl.Ctl(i).Text = ""
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.VAL, 167, 140)

		i = CTL.LBLTIMEUDM
        gCtl.Ctl(i).Text = lng_Gets(IDS.min)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.UDM, 264, 148)

        ' LBLVAL shares its position with LBLTIME, and LBLVALDES shares its position with
        ' LBLTIMEDES. The phase handlers therefore decide which control of each pair is shown.
        i = CTL.LBLVAL
        gCtl.Ctl(i).Text = lng_Gets(IDS.punct_ELLIPSIS)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.VAL, 167, 140)

		i = CTL.LBLVALDES
        gCtl.Ctl(i).Text = lng_Gets(IDS.Caricato)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.DES, 3, 140, 110)

        i = CTL.LBLVALUDM
        gCtl.Ctl(i).Text = ""
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.UDM, 270, 148)

        i = CTL.LBLVALLP
        gCtl.Ctl(i).Text = lng_Gets(IDS.punct_ELLIPSIS)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.VAL, 140, &HAF, &H5B)

        i = CTL.LBLUDMLP
        gCtl.Ctl(i).Text = app_GetsUdm(DIMENSION.PRESSIONE)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.UDM, 270, &HB2, 35)

        i = CTL.LBLDESLP
        gCtl.Ctl(i).Text = lng_Gets(IDS.LP)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.DES, 40, &HAF, &H49)

        '---- Inserimento controlli nella form
        fMain.SuspendLayout()
        ' Every control is added hidden and only the title is shown afterwards. The rest appear
        ' when a phase start message makes them visible.
        For i = CTL.LBLTITLE To CTL.last - 1
            gCtl.Ctl(i).ctl.Visible = False
            fMain.Controls.Add(gCtl.Ctl(i).ctl)
        Next
        gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True
        fMain.ResumeLayout(False)

        '---- Evento per modificare udm su carica vuoto in imperiale
        If gidMetrica = GMETRICA.EN Then
            ' Paired with the removal in STS.done under the same condition. Changing one condition
            ' without the other would leave the handler attached, or remove one that was never
            ' added.
            app_EventLayout(EVNT.UDMPRESSIONI, AddressOf OnEvent_AppLayout, True)
        End If
        'Attivazione e visualizzazione contorni del pannello
        If gblnViewSeparator Then
            ' The -9999 sentinel makes the next comparison in the separator refresh differ, so the
            ' first real reading gets painted over the placeholder.
            gsngPressureSeparatorPrec = -9999
            Call app_PaintPressureSeparator(GRFX_POSX_VALPRESSIONI, GRFX_POSY_VALPRESSIONI, GMODEDRAW.FONDOTESTO, "...")
        End If
    End Function

	'Automa di stato
	Public Sub wHoseFlush_Automa(Optional ByVal intMode As Integer = 0, Optional ByVal intParam As Integer = C_NOPARAM, Optional ByVal intOption As Integer = C_NOPARAM)
		' Static locals keep their values across calls. intStsPrec records the last state the loop
		' saw and is reset to C_NULL in done.
		Static intStsPrec As Integer = C_NULL
		' Stays PAG.init unless a path calls app_GotoPag. The value is handed to app_StartPag in
		' done.
		Dim pagNew As PAG = PAG.init
        Dim intCtlIndex As Integer = C_NOPARAM
        Dim mode As IOMSG = C_NOPARAM
        Dim param1 As Integer = C_NOPARAM
        Dim param2 As Integer = C_NOPARAM
		Dim blnExit As Boolean, blnEventExit As Boolean
        Dim s As String
        ' Remembers the current phase between calls. INTERVALTIME messages arrive later and use it
        ' to tell whether a hose flushing phase is running.
        Static fsidPhase As FSID
        Static strPag As String = ""

		'---- chiamata pagina da menu (entry point)
		If intMode = 1 Then
			' Restarting from init cascades through layout to the procedure start within this same
			' call.
			intSts = STS.init
		End If

		'---- Input da utente (param: IDCTL)
		If intMode = 2 Then
            ' Writes intParam straight into the state, so the caller must pass an STS value.
            intSts = intParam
		End If

        '---- Evento da device (param: MODE + PARAM1 + PARAM2)
		If intMode = 3 Then
            ' The WAIT states read this index. The loop clears it after the first pass, so a press
            ' is acted on only once.
            intCtlIndex = intParam
		End If
        If intMode = 4 Then
            ' intParam is the IOMSG code and intOption its value, copied into param1 for the
            ' decoding below. intOption itself stays available, and the DATA_TIME branch tests it.
            mode = intParam
            param1 = intOption
        End If

        '------
        fMain.lblDbg.Text = "Sep=" & Io_strConvert(ADCVAL.P2_SEPARATORE, -999999)
        fMain.lblCount.Text = "Lp=" & Io_strConvert(ADCVAL.P1_LP, -999999)
        fMain.lblDbg1.Text = "Pb=" & Io_strConvert(ADCVAL.P3_BOMBOLA, -999999)
        '------

        '---- Impostazione modalità di uscita
        If mode = IOMSG._ERROR Or mode = IOMSG._WARNING Or mode = IOMSG.FASE_START Then
            ' For these three messages, the high 16 bits of the value hold button flags and the
            ' low 16 bits hold the reason or phase id. For example, &H30005 gives param2 &H30000,
            ' which shows both ESC and OK, and param1 5, which is RECOVER_FILTER_WARNING. Other
            ' messages keep param1 whole.
            param2 = (param1 And &HFFFF0000)
            param1 = param1 And &HFFFF
            gCtl.Ctl(CTL.BTNESC).ctl.Visible = (param2 And &H20000) <> 0
            gCtl.Ctl(CTL.BTNOK).ctl.Visible = (param2 And &H10000) <> 0
        End If

#Const PRECARICA = 0
#If PRECARICA = 0 Then
        '---- Gestione eventi ritornati da FASE (procList)
        If mode = IOMSG.FASE_START Then
            ' Each phase start records the phase, resets the progress bar, stores the id in
            ' gblnAbortProcId and clears gblnAbortProc. It then picks the page code and the
            ' controls for that phase.
            fsidPhase = param1
            app_GetProcPhase_RemoteAssistance(fsidPhase)
            If gblnPrgBarView Then
                app_ProgressBar(False, PROGRESSTYP.SETUP, 0, 100)
            End If
            'Immagazzino id procedura interrotta (se richiesta interruzione utente)
            gblnAbortProcId = param1
            gblnAbortProc = False
            io_DebugString("       *app PHA: " & fsidPhase.ToString(), False)
            io_GetString(0, gstrMsgFromDll)
            fMain.lblDbgString.Text = gstrMsgFromDll

            fMain.lblDbg.Text = lng_Gets(IDS.punct_ELLIPSIS)
            fMain.lblCount.Text = lng_Gets(IDS.punct_ELLIPSIS)
            fMain.lblDbg1.Text = lng_Gets(IDS.punct_ELLIPSIS)
            fMain.lblDbg2.Text = lng_Gets(IDS.punct_ELLIPSIS)
            ' Phases not listed keep the current controls and state. The first five cases move to
            ' WAITPHASE, while the later recovery cases leave intSts as it is. Every listed case
            ' shows the title, with gstrProcedureInProgress on its own line above it when that
            ' text is set.
            Select Case fsidPhase
                ' Shows only the title and the in-progress message, and leaves intStsValue as it
                ' was.
                Case FSID.HOSEFLUSH_FLUSHING_HOSES
                    strPag = "HO1"
                    app_PageSign(strPag)
                    If gstrProcedureInProgress = "" Then
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.Hose_Flush)
                    Else
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = gstrProcedureInProgress & ChrW(10) & lng_Gets(IDS.Hose_Flush)
                    End If
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.in_progress)
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Visible = True
                    intSts = STS.WAITPHASE
                ' From here, DATVALUECHANGED updates go to LBLTIME as minutes and seconds.
                Case FSID.HOSEFLUSH_FLUSHING_HOSES_TIME
                    strPag = "HO2"
                    app_PageSign(strPag)
                    intStsValue = STSVALUE.DATA_TIME
                    If gstrProcedureInProgress = "" Then
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.Hose_Flush)
                    Else
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = gstrProcedureInProgress & ChrW(10) & lng_Gets(IDS.Hose_Flush)
                    End If
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLTIMEDES).ctl.Text = lng_Gets(IDS.tempo)
                    gCtl.Ctl(CTL.LBLTIMEDES).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLTIME).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLTIMEUDM).ctl.Visible = True
                    intSts = STS.WAITPHASE
                    'FASI RECUPERO
                Case FSID.RECUPERO_CHKFILTER
                    ' Recovery phases start by hiding every control, so labels from the previous
                    ' phase vanish. The title and message are then shown again.
                    For i = CTL.LBLTITLE To CTL.last - 1
                        gCtl.Ctl(i).ctl.Visible = False
                    Next
                    strPag = "R01"
                    app_PageSign(strPag)
                    intSts = STS.WAITPHASE
                    If gstrProcedureInProgress = "" Then
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.Hose_Flush)
                    Else
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = gstrProcedureInProgress & ChrW(10) & lng_Gets(IDS.Hose_Flush)
                    End If
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.Test_filtri)
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Visible = True

                Case FSID.RECUPERO_CHKPRESSURE
                    For i = CTL.LBLTITLE To CTL.last - 1
                        gCtl.Ctl(i).ctl.Visible = False
                    Next
                    strPag = "R02"
                    app_PageSign(strPag)
                    intSts = STS.WAITPHASE
                    If gstrProcedureInProgress = "" Then
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.Hose_Flush)
                    Else
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = gstrProcedureInProgress & ChrW(10) & lng_Gets(IDS.Hose_Flush)
                    End If
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.Verifica_Pressioni_in_corso)
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Visible = True

                Case FSID.RECUPERO_CLEARING
                    '---- Caso di recupero #2
                    For i = CTL.LBLTITLE To CTL.last - 1
                        gCtl.Ctl(i).ctl.Visible = False
                    Next
                    strPag = "R03"
                    app_PageSign(strPag)
                    intSts = STS.WAITPHASE
                    If gstrProcedureInProgress = "" Then
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.Hose_Flush)
                    Else
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = gstrProcedureInProgress & ChrW(10) & lng_Gets(IDS.Hose_Flush)
                    End If
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.Autopulizia)
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Visible = True

                    '---- Gestione bottoni Esc ed OK
                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                    gCtl.Ctl(CTL.BTNESC).ctl.Visible = False

                Case FSID.RECUPERO               'Avvio recupero refrigerante
                    For i = CTL.LBLTITLE To CTL.last - 1
                        gCtl.Ctl(i).ctl.Visible = False
                    Next
                    strPag = "R04"
                    app_PageSign(strPag)
                    ' The weight label texts are prepared but kept hidden. Value updates in this
                    ' mode still write the weight into LBLVAL.
                    intStsValue = STSVALUE.DATA_CHANGE_GAS
                    If gstrProcedureInProgress = "" Then
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.Hose_Flush)
                    Else
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = gstrProcedureInProgress & ChrW(10) & lng_Gets(IDS.Hose_Flush)
                    End If
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.Recupero_in_corso)
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLVALUDM).ctl.Text = app_GetsUdm(DIMENSION.PESOK)
                    gCtl.Ctl(CTL.LBLVAL).ctl.Text = lng_Gets(IDS.punct_ELLIPSIS)
                    gCtl.Ctl(CTL.LBLVALDES).ctl.Text = lng_Gets(IDS.recuperato)

                    gCtl.Ctl(CTL.LBLVALDES).ctl.Visible = False
                    gCtl.Ctl(CTL.LBLVAL).ctl.Visible = False
                    gCtl.Ctl(CTL.LBLVALUDM).ctl.Visible = False
                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                    gCtl.Ctl(CTL.BTNESC).ctl.Visible = False

                Case FSID.RECUPERO_VUOTO
                    strPag = "R05"
                    app_PageSign(strPag)
                    For i = CTL.LBLTITLE To CTL.last - 1
                        gCtl.Ctl(i).ctl.Visible = False
                    Next
                    ' In this mode, value updates write the elapsed time to LBLTIME and the LP
                    ' reading to LBLVALLP.
                    intStsValue = STSVALUE.DATA_CHANGE_RECOVER_GAS_TIME_LP
                    If gstrProcedureInProgress = "" Then
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.Hose_Flush)
                    Else
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = gstrProcedureInProgress & ChrW(10) & lng_Gets(IDS.Hose_Flush)
                    End If
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.Recupero_in_corso)
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLVALDES).ctl.Visible = False
                    gCtl.Ctl(CTL.LBLVAL).ctl.Visible = False
                    gCtl.Ctl(CTL.LBLVALUDM).ctl.Visible = False
                    gCtl.Ctl(CTL.LBLTIME).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLTIMEUDM).ctl.Visible = False
                    gCtl.Ctl(CTL.LBLTIMEDES).ctl.Visible = True
                    '---- se e imperiale
                    If gidMetrica = GMETRICA.EU Then
                        gCtl.Ctl(CTL.LBLUDMLP).ctl.Text = app_GetsUdm(DIMENSION.PRESSIONE)
                    Else
                        gCtl.Ctl(CTL.LBLUDMLP).ctl.Text = app_GetsUdm(DIMENSION.PRESSIONE_ENPOS)
                    End If
                    gCtl.Ctl(CTL.LBLVALLP).ctl.Visible = False
                    gCtl.Ctl(CTL.LBLDESLP).ctl.Visible = False
                    gCtl.Ctl(CTL.LBLUDMLP).ctl.Visible = False

                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                    gCtl.Ctl(CTL.BTNESC).ctl.Visible = False

                Case FSID.RECUPERO_FINAL_CLEARING
                    strPag = "R06"
                    app_PageSign(strPag)
                    For i = CTL.LBLTITLE To CTL.last - 1
                        gCtl.Ctl(i).ctl.Visible = False
                    Next
                    ' Weight mode, with the value, its unit and its description all hidden.
                    intStsValue = STSVALUE.DATA_CHANGE_GAS
                    If gstrProcedureInProgress = "" Then
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.Hose_Flush)
                    Else
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = gstrProcedureInProgress & ChrW(10) & lng_Gets(IDS.Hose_Flush)
                    End If
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.Pulizia)
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLVAL).ctl.Visible = False

                    gCtl.Ctl(CTL.LBLVALUDM).ctl.Text = app_GetsUdm(DIMENSION.PESOK)
                    gCtl.Ctl(CTL.LBLVALUDM).ctl.Visible = False
                    gCtl.Ctl(CTL.LBLVALDES).ctl.Text = lng_Gets(IDS.recuperato)
                    gCtl.Ctl(CTL.LBLVALDES).ctl.Visible = False

                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                    gCtl.Ctl(CTL.BTNESC).ctl.Visible = False

                Case FSID.RECUPERO_VDA_TEST
                    app_PageSign("R07")
                    For i = CTL.LBLTITLE To CTL.last - 1
                        gCtl.Ctl(i).ctl.Visible = False
                    Next
                    ' The elapsed time goes to LBLVAL with a minutes unit, and the description
                    ' stays hidden.
                    intStsValue = STSVALUE.DATA_CHANGE_RECOVER_GAS_TIME
                    If gstrProcedureInProgress = "" Then
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.Hose_Flush)
                    Else
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = gstrProcedureInProgress & ChrW(10) & lng_Gets(IDS.Hose_Flush)
                    End If
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.Pressure_rise_test_in_progress)
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Visible = True

                    gCtl.Ctl(CTL.LBLVALDES).ctl.Visible = False

                    gCtl.Ctl(CTL.LBLVAL).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLVALUDM).ctl.Text = lng_Gets(IDS.min)
                    gCtl.Ctl(CTL.LBLVALUDM).ctl.Visible = True
                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                    gCtl.Ctl(CTL.BTNESC).ctl.Visible = False

            End Select

        End If
        '---- Controllo tempo di esecuzione fase corrente (da Start a Complete) come info su dbg2
        If mode = IOMSG.INTERVALTIME Then
            ' Gives the expected phase duration. It is kept in gstrTTime for the per-second
            ' display and used as the progress bar maximum, except during the two hose flushing
            ' phases.
            gstrTTime = param1
            fMain.lblDbg2.Text = gstrTTime
            If Not (fsidPhase = FSID.HOSEFLUSH_FLUSHING_HOSES) And Not (fsidPhase = FSID.HOSEFLUSH_FLUSHING_HOSES_TIME) Then
                app_ProgressBar(True, PROGRESSTYP.SETUP, 0, param1)
            End If
        End If
        If mode = IOMSG.ORARIO1SEC Then
            If gblnPrgBarView Then
                ' For example, param1 30 with gstrTTime "120" shows "30/120".
                fMain.lblDbg2.Text = param1 & C_SLASH & gstrTTime
                app_ProgressBar(True, PROGRESSTYP.VALUE, param1, 100)
            End If
        End If
        '---- Visualizzazione valore separatore se presente
        If gblnViewSeparator And blnViewSeparatorOn Then
            If gsngPressureSeparatorPrec <> gauAdc(ADCVAL.P2_SEPARATORE).s Then
                gsngPressureSeparatorPrec = gauAdc(ADCVAL.P2_SEPARATORE).s
                s = app_ValVideo(DIMENSION.PRESSIONE, gauAdc(ADCVAL.P2_SEPARATORE).s)
                Call app_PaintPressureSeparator(GRFX_POSX_VALPRESSIONI, GRFX_POSY_VALPRESSIONI, GMODEDRAW.FONDOTESTO, s)
            End If
        End If

        '---- Gestione valore tempo di ricarica ed aggiornamento rispetto perdita pressione durante il recupero
        If mode = IOMSG.DATVALUECHANGED Then
            Select Case intStsValue
                Case STSVALUE.DATA_CHANGE_GAS
                    ' Also keeps the charged weight in the global gsngRefrigeranteCaricato. A
                    ' failing label write is logged instead of stopping the automaton.
                    gsngRefrigeranteCaricato = gauDat(DATVAL.PESOCARICATO).s

                    s = app_ValVideo(DIMENSION.PESOK05, gsngRefrigeranteCaricato)

                    Try
                        gCtl.Ctl(CTL.LBLVAL).ctl.Text = s
                    Catch ex As Exception
                        io_DebugString("------- IOMSG.DATVALUECHANGED [wFlush_Automa()]")
                    End Try

                Case STSVALUE.DATA_CHANGE_RECOVER_GAS_TIME
                    sng = gauDat(DATVAL.PSA_JOULE).s
                    ' Converts seconds to m:ss. For example, 125 gives i = 2 and 125 Mod 60 = 5,
                    ' padded by d2 to "2:05". The Floor result is converted to Integer on
                    ' assignment.
                    i = Math.Floor(sng / 60)
                    s = CStr(i) & ":" & String.Format("{0,0:d2}", CInt(Math.Floor(sng Mod 60)))
                    Try
                        gCtl.Ctl(CTL.LBLVAL).ctl.Text = s
                    Catch ex As Exception
                        io_DebugString("------- IOMSG.DATVALUECHANGED [wFlush_Automa()](b)")
                    End Try

                Case STSVALUE.DATA_CHANGE_RECOVER_GAS_TIME_LP
                    sng = gauDat(DATVAL.PSA_JOULE).s
                    ' trasformo sng in minuti
                    i = Math.Floor(sng / 60)
                    s = CStr(i) & ":" & String.Format("{0,0:d2}", CInt(Math.Floor(sng Mod 60)))
                    ' The LP reading comes from gauDat at slot DATGBL.PRESSIONE, not from a DATVAL
                    ' member.
                    sng = gauDat(DATGBL.PRESSIONE).s
                    gCtl.Ctl(CTL.LBLVALLP).ctl.Text = app_ValVideo(DIMENSION.PRESSIONE, sng)
                    If gidMetrica = GMETRICA.EN Then
                        ' In EN units, the LP unit label flips to the negative-pressure unit when
                        ' the reading drops below zero, and back when it returns to zero or above.
                        ' Because the check compares the current label text, each flip happens
                        ' only once per sign change.
                        If (sng < 0) And gCtl.Ctl(CTL.LBLUDMLP).ctl.Text = "psi" Then
                            gCtl.Ctl(CTL.LBLUDMLP).ctl.Text = app_GetsUdm(DIMENSION.PRESSIONE_ENNEG)
                        ElseIf sng >= 0 And gCtl.Ctl(CTL.LBLUDMLP).ctl.Text = "inHg" Then
                            gCtl.Ctl(CTL.LBLUDMLP).ctl.Text = app_GetsUdm(DIMENSION.PRESSIONE_ENPOS)
                        End If
                    End If
                    Try
                        gCtl.Ctl(CTL.LBLTIME).ctl.Text = s
                    Catch ex As Exception
                        io_DebugString("------- IOMSG.DATVALUECHANGED [wFlush_Automa()](b)")
                    End Try

                Case STSVALUE.DATA_TIME
                    sng = gauDat(DATVAL.PESORICARICA).s
                    i = Math.Floor(sng / 60)
                    s = CStr(i) & ":" & String.Format("{0,0:d2}", CInt(Math.Floor(sng Mod 60)))
                    Try
                        ' The time is written only when intOption is 0. Other values leave LBLTIME
                        ' unchanged.
                        Select Case intOption
                            Case 0
                                gCtl.Ctl(CTL.LBLTIME).ctl.Text = s
                        End Select
                    Catch ex As Exception
                        io_DebugString("------- IOMSG.DATVALUECHANGED [wHoseFlush_Automa()](b)")
                    End Try
            End Select
        End If

        '---- Gestione eventi ritornati da PROCEDURECOMPLETE (param1 = IDprocedura, param2 = IDmotivo)
        '     (non scrivere Return per poter gestire evento)
        If mode = IOMSG.PROCEDURECOMPLETE Then
            ' gblnAbortProc is set only when the user did not cause the abort, which lets
            ' LAYOUTFINALE name the user or the program as the cause. Every completion, aborted or
            ' not, moves to LAYOUTFINALE, and the loop below handles it in this same call.
            If param1 >= PROCCOMPLETE.ABORT_USER Then
                gblnAbortProcId = param1
                If Not gblnAbortUser Then
                    gblnAbortProc = True
                End If
            End If
            intSts = STS.LAYOUTFINALE
        End If
#End If
        ' Each warning shows a message and waits in WAITUSER, where OK or ESC is passed back
        ' through io_SetValue. A reason not listed leaves the state unchanged.
        If mode = IOMSG._WARNING Then
            Select Case param1
                Case PROCCOMPLETE.FILTER_WARNING
                    str = vbLf & lng_Gets(IDS.Connect_both_service_hoses_to_storage_ports_and_open_both_coupler_valves) & vbLf & lng_Gets(IDS.Premere_OK_per_continuare)
                    app_MsgBox(True, MSGBOXTYP.Alarm, str)
                    intSts = STS.WAITUSER
                Case PROCCOMPLETE.RECOVER_NO_FLOW
                    str = lng_Gets(IDS.No_refrigerant_flow) & vbLf & lng_Gets(IDS.Controllare_collegamenti) & vbLf & lng_Gets(IDS.Premere_OK_per_continuare)
                    app_MsgBox(True, MSGBOXTYP.Alarm, str)
                    intSts = STS.WAITUSER
                Case PROCCOMPLETE.RECOVER_END
                    str = lng_Gets(IDS.Flushing_Hoses_OK) & vbLf & lng_Gets(IDS.Premere_OK_per_continuare)
                    app_MsgBox(True, MSGBOXTYP.Alarm, str)
                    intSts = STS.WAITUSER
                Case PROCCOMPLETE.ABORT_USER
                    ' Clearing gblnAbortUser here means a later abort completion is reported as
                    ' caused by the program, unless gblnAbortUser is set again before it.
                    str = lng_Gets(IDS.Pausa_Hose_Flush)
                    app_MsgBox(True, MSGBOXTYP.Info, str)
                    intSts = STS.WAITUSER_PAUSA
                    gblnAbortUser = False
                Case PROCCOMPLETE.RECOVER_FILTER_WARNING
                    str = lng_Gets(IDS.Sostituire_filtro)
                    app_MsgBox(True, MSGBOXTYP.Alarm, str)
                    intSts = STS.WAITUSER
                Case PROCCOMPLETE.CLEARING_NO_FLOW
                    str = lng_Gets(IDS.Impianto_scarico) & vbLf & lng_Gets(IDS.Controllare_le_connessioni) & vbLf & lng_Gets(IDS.Recuperare_ugualmente_QUESTION)
                    app_MsgBox(True, MSGBOXTYP.Info, str, , True)
                    intSts = STS.WAITUSER
                Case PROCCOMPLETE.RECOVER_NO_INLET_PRESSURE
                    str = lng_Gets(IDS.System_pressure_Too_low_to_continue) & vbLf & lng_Gets(IDS.Controllare_le_connessioni) & vbLf & lng_Gets(IDS.OK_per_Continuare_ESC_per_uscire)
                    app_MsgBox(True, MSGBOXTYP.Info, str)
                    intSts = STS.WAITUSER

                Case PROCCOMPLETE.RECOVER_FLUSH_HOSES
                    str = lng_Gets(IDS.Flushing_Hoses_OK) & vbLf & lng_Gets(IDS.Connect_both_service_hoses_to_vehicle_and_open_both_coupler_valves) & vbLf & lng_Gets(IDS.Premere_OK_per_continuare)
                    app_MsgBox(True, MSGBOXTYP.Alarm, str)
                    intSts = STS.WAITUSER

            End Select
        End If

        '---- Gestione evento ritornato da ERROR con motivo di errore
        If mode = IOMSG._ERROR Then
            ' Errors follow the same pattern as warnings: show a message and wait in WAITUSER for
            ' OK or ESC.
            Select Case param1
                Case PROCCOMPLETE.FILTER_AREADY_COMPLETE
                    str = lng_Gets(IDS.Errore_Bombola_Piena)
                    app_MsgBox(True, MSGBOXTYP.Alarm, str)
                    ' In PSA configuration, the full-tank alarm text is appended to gstrMsgAlarm
                    ' only if it is not already there, and it ends with the '#' separator.
                    ' gstrDateAlarm is replaced, not appended, with the date and time separated by
                    ' ';'.
                    If (gUnitConfiguration = UNITCONFIGRATION.PSA) AndAlso (gstrMsgAlarm.IndexOf(lng_Gets(IDS.Errore_Bombola_Piena)) < 0) Then
                        gstrMsgAlarm &= lng_Gets(IDS.Errore_Bombola_Piena) & C_NEXTALARMMESS
                        gstrDateAlarm = (String.Format("{0:00}/{1:00}/{2:00}", Now.Year, Now.Month, Now.Day)) & _
                            C_SEPARATORMESS & (String.Format("{0:00}:{1:00}", Now.Hour, Now.Minute)) & C_SEPARATORMESS
                    End If


                    intSts = STS.WAITUSER
                Case PROCCOMPLETE.RECOVER_FILTER_WARNING
                    str = lng_Gets(IDS.Sostituire_filtro_EXCLAMATION)
                    app_MsgBox(True, MSGBOXTYP.Alarm, str)
                    intSts = STS.WAITUSER
                Case PROCCOMPLETE.TEST_FAIL
                    str = lng_Gets(IDS.Recovery_error) & vbLf & lng_Gets(IDS.Pressure_rise_test) & vbLf & lng_Gets(IDS.Check_system_for_leak) & vbLf & lng_Gets(IDS.Premere_OK_per_continuare)
                    app_MsgBox(True, MSGBOXTYP.Alarm, str)
                    intSts = STS.WAITUSER
                Case PROCCOMPLETE.FILTER_FAIL
                    str = lng_Gets(IDS.Recupero) & vbLf & lng_Gets(IDS.Test_fallito) & vbLf & lng_Gets(IDS.OK_per_Ritentare_ESC_per_uscire)
                    app_MsgBox(True, MSGBOXTYP.Alarm, str)
                    intSts = STS.WAITUSER

                Case PROCCOMPLETE.MAIN_SOLENOID_VALVE_ON

                    str = lng_Gets(IDS.Identifier_solenoid) & vbLf & lng_Gets(IDS.Test_fallito) & vbLf & lng_Gets(IDS.OK_per_Ritentare_ESC_per_uscire)
                    app_MsgBox(True, MSGBOXTYP.Alarm, str)
                    intSts = STS.WAITUSER
            End Select
        End If

		'---- Automa di stato
		Do
			blnExit = False
            ' Lets pending UI messages run between passes.
            Application.DoEvents()

			If intStsPrec <> intSts Then
				intStsPrec = intSts
			End If

			Select Case intSts
				#Region "STS.init"
				Case STS.init

					' blnExit is True, so LAYOUT follows in the same call.
					Call app_TogliControlli(fMain, False)
					blnExit = True
					intSts = STS.LAYOUT
				#End Region

				#Region "STS.LAYOUT"
				Case STS.LAYOUT

                    ' Builds the controls and adds them to the form, then clears gblnOnChangePag
                    ' and carries on to STARTPROCEDURE in the same call.
                    CtlSetup()
                    '----
                    gblnOnChangePag = False
					blnExit = True
                    intSts = STS.STARTPROCEDURE
                #End Region

				#Region "STS.STARTPROCEDURE"
				Case STS.STARTPROCEDURE
                    ' The state is set before io_GoProcedure is called. blnExit stays False, so
                    ' the call returns and RUNPROCEDURE waits for the next message.
                    intSts = STS.RUNPROCEDURE
                    io_GoProcedure(IOPROC.HOSEFLUSH)
				#End Region

				#Region "STS.RUNPROCEDURE"
				Case STS.RUNPROCEDURE

                    ' A FASE_START message also sets WAITPHASE directly in the phase handling, so
                    ' either message leaves this state.
                    If mode = IOMSG.PROCEDURESTART Then
                        intSts = STS.WAITPHASE
                    End If
				#End Region

				#Region "STS.WAITPHASE"
				' Nothing happens here. The message handling at the top of the method is what
				' moves the page out of this state.
				Case STS.WAITPHASE

				#End Region

                #Region "STS.WAITUSER_PAUSA"


                Case STS.WAITUSER_PAUSA
                    ' Only indices of this page's controls that are currently visible count, so
                    ' hidden buttons and out-of-range indices are ignored. An open message box is
                    ' closed before OK or ESC is forwarded.
                    If (intCtlIndex > -1) And (intCtlIndex < CTL.last) Then

                        '---- Controllo controllo abilitato
                        If gCtl.Ctl(intCtlIndex).ctl.Visible Then

                            '---- Reset visualizzazione msg se visibile
                            If gblnMsgBoxView Then
                                app_MsgBox(False, MSGBOXTYP.Info)
                            End If

                            Select Case intCtlIndex
                                Case CTL.BTNOK
                                    ' The first OK also turns on the separator display, using the
                                    ' sentinel to force a repaint.
                                    io_SetValue(IOTODLL.AD_USER, ADCVAL.UTENTE_OK)
                                    If gblnAbortUser Then
                                        gblnAbortUser = False
                                    End If
                                    '---- Impostazione attivazione  separatore se visibile
                                    If gblnViewSeparator And blnViewSeparatorOn = False Then
                                        gsngPressureSeparatorPrec = -9999
                                        blnViewSeparatorOn = True
                                        app_PaintPressureSeparator(GRFX_POSX_VALPRESSIONI, GRFX_POSY_VALPRESSIONI, GMODEDRAW.FONDOTESTO, "...")
                                    End If

                                Case CTL.BTNESC
                                    io_SetValue(IOTODLL.AD_USER, ADCVAL.UTENTE_ESC)

                            End Select

                            ' Any accepted visible control returns to WAITPHASE. A control other
                            ' than OK or ESC sends nothing to the device.
                            intSts = STS.WAITPHASE
                        End If
                    End If
                #End Region
				#Region "STS.WAITUSER"
				' Handled the same way as the pause state: close the message box, forward OK or
				' ESC, and return to WAITPHASE.
				Case STS.WAITUSER

					'---- Gestione eventi controlli abilitati nella fase corrente
					If (intCtlIndex > -1) And (intCtlIndex < CTL.last) Then

						'---- Controllo controllo abilitato
						If gCtl.Ctl(intCtlIndex).ctl.Visible Then

							'---- Reset visualizzazione msg se visibile
							If gblnMsgBoxView Then
								app_MsgBox(False, MSGBOXTYP.Info)
							End If

							Select Case intCtlIndex
								Case CTL.BTNOK
									io_SetValue(IOTODLL.AD_USER, ADCVAL.UTENTE_OK)
									If gblnAbortUser Then
										gblnAbortUser = False
									End If
									'---- Impostazione attivazione  separatore se visibile
									If gblnViewSeparator And blnViewSeparatorOn = False Then
										gsngPressureSeparatorPrec = -9999
										blnViewSeparatorOn = True
										app_PaintPressureSeparator(GRFX_POSX_VALPRESSIONI, GRFX_POSY_VALPRESSIONI, GMODEDRAW.FONDOTESTO, "...")
									End If

								Case CTL.BTNESC
									io_SetValue(IOTODLL.AD_USER, ADCVAL.UTENTE_ESC)
							End Select

							intSts = STS.WAITPHASE
						End If
					End If
				#End Region

				#Region "STS.LAYOUTFINALE"
				' Entered from every PROCEDURECOMPLETE. It sets up the end message and buttons for
				' WAITFINALE.
				Case STS.LAYOUTFINALE

					'---- Impostazione stato automa
					intSts = STS.WAITFINALE

					'---- Bottoni
					gCtl.Ctl(CTL.BTNOK).ctl.Visible = True
					' ESC is offered only when a vehicle database selection exists, which is also
					' when the abort message asks about deleting vehicle data.
					If gblnDbAutoSelected Or gblnDbPersonalSelected Then
                        'Attivare il pulsante ESC solo per db anomali 
                        gCtl.Ctl(CTL.BTNESC).ctl.Visible = True

                    Else
                        gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                    End If

					'----
					If gblnAbortUser Or gblnAbortProc Then
                        ' With vehicle data selected and gblnAsanetProcedure off, the abort
                        ' message adds the delete question, with OK for yes and ESC for no. The
                        ' cause shown in parentheses is the user if gblnAbortUser is set,
                        ' otherwise the program.
                        If (gblnDbAutoSelected Or gblnDbPersonalSelected) And (Not gblnAsanetProcedure) Then
                            str = lng_Gets(IDS.Procedura_annullata) & C_LF
                            str &= "(" & IIf(gblnAbortUser, lng_Gets(IDS.Utente), lng_Gets(IDS.Programma)) & ")" & C_LF
                            str &= lng_Gets(IDS.Cancellare_dati_veicolo) & "? " & lng_Gets(IDS.Esc) & " = " & lng_Gets(IDS.No) & C_SEMICOLON & " " & lng_Gets(IDS.Ok) & " = " & lng_Gets(IDS.Si)
                        Else
                            str = lng_Gets(IDS.Procedura_annullata) & C_LF
                            str &= "(" & IIf(gblnAbortUser, lng_Gets(IDS.Utente), lng_Gets(IDS.Programma)) & ")"
                        End If
                        app_MsgBox(True, MSGBOXTYP.Alarm, str)
                    Else
                        '----    Impostazione messaggio da gestire come alternativa alla prosecuzione con fase successiva
                        '  se in setup nel caso di passaggio automatico a fase connect
                        If gPagp = PAG.MENUSETUP Then
                            str = lng_Gets(IDS.Procedura_completata)
                            app_MsgBox(True, MSGBOXTYP.Info, str)
                        Else
                            gblnHoseFlushPerformed = True
                            blnExit = True
                            intSts = STS.done
                            pagNew = app_GotoPag(gPagp)
                        End If

                    End If
				#End Region

				#Region "STS.WAITFINALE"
				' Any visible button ends the page; OK and ESC both return to gPagp. OK also clears
				' the vehicle selection, the yes to deleting the vehicle data.
				Case STS.WAITFINALE

					If (intCtlIndex > -1) And (intCtlIndex < CTL.last) Then

						'---- Controllo controllo abilitato
						If gCtl.Ctl(intCtlIndex).ctl.Visible Then

							'---- Reset visualizzazione msg se visibile
							If gblnMsgBoxView Then
								app_MsgBox(False, MSGBOXTYP.Info)
							End If

							' Both buttons are hidden before leaving, so the end screen does not
							' keep them while the next page starts.
							gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
							gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
							If intCtlIndex = CTL.BTNOK Then
								gblnDbAutoSelected = False : gblnDbPersonalSelected = False
							End If

							blnExit = True
							intSts = STS.done
							pagNew = app_GotoPag(gPagp)
						End If
					End If
				#End Region

				#Region "STS.done"
				' Undoes what CtlSetup and the phases turned on, returns the device to IDLE, and
				' sets intSts to C_NOPARAM so that later calls without intMode 1 match no state.
				' It then starts pagNew.
				Case STS.done

                    '---- Disattivazione gestione alert
                    If gidMetrica = GMETRICA.EN Then
                        app_EventLayout(EVNT.UDMPRESSIONI, AddressOf OnEvent_AppLayout, False)
                    End If
                    'Disattivazione contorni  del pannello pressioni
                    If gblnViewSeparator Then
                        blnViewSeparatorOn = False
                        gsngPressureSeparatorPrec = -9999
                        app_PaintPressureSeparator(GRFX_POSX_VALPRESSIONI, GRFX_POSY_VALPRESSIONI, GMODEDRAW.FONDO)
                    End If
                    ' Kept False so the loop ends after this pass.
                    blnExit = False
					'---- Visualizzazione Controlli (Se Necessari)
					fMain.lblDbg.Visible = False
					fMain.lblCount.Visible = False
					fMain.lblDbg1.Visible = False
                    fMain.lblDbg2.Visible = False
					If gblnMsgBoxView Then
						app_MsgBox(False, MSGBOXTYP.Info)
					End If
					If gblnPrgBarView Then
						app_ProgressBar(False, PROGRESSTYP.SETUP, 0, 100)
					End If
					'---- 
					io_GoProcedure(IOPROC.IDLE)
					'---- Risultato eseguito
					intSts = C_NOPARAM
					intStsPrec = C_NULL
					app_StartPag(gPag, , pagNew)

				#End Region

			End Select

			If Not blnExit Then
				Exit Do
			End If
			' The control index is cleared after the first pass, so states reached by cascading do
			' not see the same press again.
			intCtlIndex = C_NOPARAM
		Loop
        '---- Uscita
	End Sub
End Module

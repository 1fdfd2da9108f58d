' Runs the vehicle-data entry page shown at the start of a procedure. CtlSetup builds six
' label/text rows, a header and the OK, DB and ESC buttons on fMain. It fills them from
' gastrCliente, the Asanet service data or the CoWo vehicle record. wIntroproc_Automa is a state
' machine that callers drive through intMode: 1 restarts it, 2 forces a state, 3 passes a user
' input id, and 4 passes an IO message with its parameter. The current state is kept in intSts,
' which the one-shot tmrInitProc handler also writes to move WAITPHASE on to INPUTUSER.
' Confirming, browsing the database or aborting all leave through the done state, which sets the
' IO side idle and starts the next page.
Option Explicit On

Module wIntroproc

    ''' <summary>
    ''' Current state of the page. It is shared by wIntroproc_Automa and tmrInitProc_Tick, and the
    ''' done state sets it to -1, which matches no state.
    ''' </summary>
    Dim intSts As STS

#Region " ENUMERAZIONI "

    ''' <summary>
    ''' Control indices into gCtl.Ctl. The order matters: every description label sits at an even
    ''' index and its text box at the next odd one, from 0 to 11. The layout loops use i \ 2 as the
    ''' row and i Mod 2 as the column.
    ''' </summary>
    Private Enum CTL
        LBLCLIENTEDES
        TXTCLIENTE

        LBLMARCADES
        TXTMARCA
        LBLMODELLODES
        TXTMODELLO

        LBLTARGADES
        TXTTARGA
        LBLKMDES
        TXTKM

        LBLVINDES
        TXTVIN

        ''' <summary>
        ''' Button indices are also the ids that arrive through intMode 3, alongside key codes such
        ''' as Keys.F1 and Keys.F7.
        ''' </summary>
        BTNESC
        BTNDB
        BTNOK

        LBLMSG0

        ''' <summary>
        ''' Count of controls (16). CtlSetup creates, shows and adds indices 0 to last - 1, and the
        ''' F7 search scans the same range.
        ''' </summary>
        last
    End Enum

    ''' <summary>
    ''' States of wIntroproc_Automa, in the order a normal run passes through them. The two
    ''' INPUTUSER_CHECK states wait for the answer to a warning box, and LAYOUTFINALE/WAITFINALE
    ''' handle an abort.
    ''' </summary>
    Private Enum STS
        init
        LAYOUT
        WAITPHASE
        INPUTUSER
        INPUTUSER_CHECK_AMBI_TEMP
        INPUTUSER_CHECK_TANK_REF
        LAYOUTFINALE
        WAITFINALE
        done
    End Enum

#End Region

#Region " COSTANTI "

    ''' <summary>
    ''' Vertical layout of the six rows. The step is (205 - 45) \ 6 = 26, so the rows sit at y = 45,
    ''' 71, 97, 123, 149 and 175.
    ''' </summary>
    Const LAY_YBASE As Integer = 45
    Const LAY_YBOTTOM As Integer = 205
    Const LAY_NUMxCOL As Integer = 6
    ''' <summary>
    ''' X position of the description labels. LAY_CTLX is the x of the text boxes in the standard
    ''' layout only; the TESLA/OPEL_VAUXHALL layout uses 120.
    ''' </summary>
    Const LAY_CTLDX As Integer = 3
    Const LAY_CTLX As Integer = 130

#End Region

#Region " VARIABILI "

    Dim str As String
    Dim bln As Boolean

    ''' <summary>
    ''' True while the soft input panel opened with F7 is showing. idSIP holds the gCtl index of the
    ''' text box it was opened for.
    ''' </summary>
    Dim blnSIP As Boolean = False
    Dim idSIP As Integer = 0

    ''' <summary>
    ''' One-shot timer created in the LAYOUT state. Its tick reveals OK and DB after 3000 ms if
    ''' PROCEDURECOMPLETE has not already done so.
    ''' </summary>
    Private WithEvents tmrInitProc As Windows.Forms.Timer

#End Region


    ''' <summary>
    ''' Creates and places all page controls, then adds them to fMain. It has two layouts. For TESLA
    ''' or OPEL_VAUXHALL with a personal DB selection, the plate, km and VIN rows are relabelled to
    ''' show refrigerant, oil and oil type. Every other case uses the standard
    ''' customer/make/model/plate/km/VIN form. OK and DB are left hidden and disabled here.
    ''' </summary>
    Private Function CtlSetup() As Integer

        Const FNAME As String = "CtlSetup"

        Dim i As Integer
        Dim posY As Integer
        Dim inter As Integer
        Dim q As Integer

        posY = LAY_YBASE
        ' Row spacing: (205 - 45) \ 6 = 26 pixels.
        inter = (LAY_YBOTTOM - posY) \ LAY_NUMxCOL

        'controls creation
        app_InitCtls(CTL.last - 1)

        If gUnitConfiguration = UNITCONFIGRATION.TESLA Then

            'header
            i = CTL.LBLMSG0
            gCtl.Ctl(i).Text = "TESLA DataBase Selection"

        ElseIf gUnitConfiguration = UNITCONFIGRATION.OPEL_VAUXHALL Then

            'header
            i = CTL.LBLMSG0
            gCtl.Ctl(i).Text = "OV DataBase Selection"

        Else

            'header
            i = CTL.LBLMSG0
            gCtl.Ctl(i).Text = "DataBase Selection"

        End If
        ' The header is laid out whatever configuration chose its text; the standard branch of the
        ' LAYOUT state hides it again.
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.TITLE, 10, 42, -1, posY, BTNHORMAP.last, CODCOLOR.BLACK, , "", ContentAlignment.TopRight)

        If (gUnitConfiguration = UNITCONFIGRATION.TESLA Or gUnitConfiguration = UNITCONFIGRATION.OPEL_VAUXHALL) And gblnDbPersonalSelected Then

            i = CTL.TXTCLIENTE
            ' Inside this branch gblnDbPersonalSelected is true, so each IIf here yields the
            ' gastrCliente entry. The TXTTARGA row shows entry 6 and TXTKM shows entry 4.
            gCtl.Ctl(i).Text = IIf(gblnDbAutoSelected Or gblnDbPersonalSelected, gastrCliente(0), "")
            i = CTL.LBLCLIENTEDES
            gCtl.Ctl(i).Text = lng_Gets(IDS.Cliente)
            i = CTL.TXTMARCA
            gCtl.Ctl(i).Text = IIf(gblnDbAutoSelected Or gblnDbPersonalSelected, gastrCliente(1), "")
            i = CTL.LBLMARCADES
            gCtl.Ctl(i).Text = lng_Gets(IDS.Marca)
            i = CTL.TXTMODELLO
            gCtl.Ctl(i).Text = IIf(gblnDbAutoSelected Or gblnDbPersonalSelected, gastrCliente(2), "")
            i = CTL.LBLMODELLODES
            gCtl.Ctl(i).Text = lng_Gets(IDS.Modello)
            i = CTL.TXTTARGA
            gCtl.Ctl(i).Text = IIf(gblnDbAutoSelected Or gblnDbPersonalSelected, gastrCliente(6), "") + " [g]"
            i = CTL.LBLTARGADES
            gCtl.Ctl(i).Text = lng_Gets(IDS.Refrigerante)
            i = CTL.TXTKM
            gCtl.Ctl(i).Text = IIf(gblnDbAutoSelected Or gblnDbPersonalSelected, gastrCliente(4), "") + " [ml]"
            i = CTL.LBLKMDES
            gCtl.Ctl(i).Text = "Oil"

            i = CTL.TXTVIN
            gCtl.Ctl(i).Text = IIf(gblnDbAutoSelected Or gblnDbPersonalSelected, gastrCliente(5), "")
            i = CTL.LBLVINDES
            gCtl.Ctl(i).Text = "Oil Type"

            ' Lays out indices 0..11. For example, TXTKM (9) goes to row 9 \ 2 = 4 at y = 45 + 4 *
            ' 26 = 149, and 9 Mod 2 = 1 puts it in the input column at x 120.
            For i = CTL.LBLCLIENTEDES To CTL.TXTVIN
                q = posY + ((i \ 2) Mod LAY_NUMxCOL) * inter
                Select Case i Mod 2
                Case Is = 0
                    app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.DES, LAY_CTLDX, q, 112, -1, , , , , ContentAlignment.TopRight)
                Case Is = 1
                    ' With gidLngg set to LNGG.KO the text boxes use the INPUTIME layout type;
                    ' otherwise they use INPUTUSER.
                    If gidLngg = LNGG.KO Then
                        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.INPUTIME, 120, q, 190, -1, , , , , ContentAlignment.TopRight)
                    Else
                        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.INPUTUSER, 120, q, 190, -1, , , , , ContentAlignment.TopRight)
                    End If
                End Select
                ' Each text box is made editable; the LAYOUT state then disables the ones that
                ' must stay read-only.
                If gCtl.Ctl(i).typ = CTLTYP.TXT Then
                    CType(gCtl.Ctl(i).ctl, clsEditMobile).NoEditabled = False
                End If
            Next

        Else

            If gblnAsanetProcedure Then
                ' marca holds make and model separated by a line feed. With only one part both
                ' fields are cleared, not just the model.
                Dim result As String() = AsanetRunningService.marca.Split(CType(vbLf, Char))
                If (result.Length > 1) Then

                    i = CTL.TXTMARCA
                    gCtl.Ctl(i).Text = result(0)

                    i = CTL.TXTMODELLO
                    gCtl.Ctl(i).Text = result(1)
                Else

                    i = CTL.TXTMARCA
                    gCtl.Ctl(i).Text = ""
                    i = CTL.TXTMODELLO
                    gCtl.Ctl(i).Text = ""
                End If

                i = CTL.TXTTARGA
                gCtl.Ctl(i).Text = AsanetRunningService.targa

                i = CTL.TXTKM
                gCtl.Ctl(i).Text = AsanetRunningService.km

                Dim other_data As String = AsanetRunningService.other_data
                ' other_data is split on ';' and fields 1 and 2 are always read, so it must
                ' contain at least three fields. For example, "A;B;C" gives "A B C", while ";B;C"
                ' skips the empty first field and gives "B C".
                result = other_data.Split(CType(";", Char))
                If result(0) <> "" Then

                    i = CTL.TXTCLIENTE
                    gCtl.Ctl(i).Text = result(0) + " " + result(1) + " " + result(2)

                Else

                    i = CTL.TXTCLIENTE
                    gCtl.Ctl(i).Text = result(1) + " " + result(2)

                End If

            Else
                If gblnCoWoIntroProc Then

                    ' Null strings are replaced with "" so the text assignments below and the
                    ' change comparisons made on OK always work on strings.
                    If gvehicleData.name Is Nothing Then gvehicleData.name = ""
                    If gvehicleData.surname Is Nothing Then gvehicleData.surname = ""
                    If gvehicleData.make Is Nothing Then gvehicleData.make = ""
                    If gvehicleData.model Is Nothing Then gvehicleData.model = ""
                    If gvehicleData.plate Is Nothing Then gvehicleData.plate = ""

                    ' A blank task is created when none is selected, so later reads of
                    ' gCoWoSelectedTask.user never dereference Nothing.
                    If (gCoWoSelectedTask Is Nothing) Then
                        gCoWoSelectedTask = New CoWoTask
                        gCoWoSelectedTask.user = ""
                    ElseIf gCoWoSelectedTask.user Is Nothing Then
                        gCoWoSelectedTask.user = ""
                    End If

                    gCtl.Ctl(CTL.TXTMARCA).Text = gvehicleData.make
                    gCtl.Ctl(CTL.TXTMODELLO).Text = gvehicleData.model
                    gCtl.Ctl(CTL.TXTTARGA).Text = gvehicleData.plate
                    gCtl.Ctl(CTL.TXTKM).Text = gvehicleData.km
                    gCtl.Ctl(CTL.TXTCLIENTE).Text = gCoWoSelectedTask.user

                Else

                    ' Make, model and customer are taken from gastrCliente for either an auto or a
                    ' personal selection. Plate, km and VIN are taken only for an auto selection.
                    i = CTL.TXTCLIENTE
                    gCtl.Ctl(i).Text = IIf(gblnDbAutoSelected Or gblnDbPersonalSelected, gastrCliente(0), "")
                    i = CTL.TXTMARCA
                    gCtl.Ctl(i).Text = IIf(gblnDbAutoSelected Or gblnDbPersonalSelected, gastrCliente(1), "")
                    i = CTL.TXTMODELLO
                    gCtl.Ctl(i).Text = IIf(gblnDbAutoSelected Or gblnDbPersonalSelected, gastrCliente(2), "")
                    i = CTL.TXTTARGA
                    gCtl.Ctl(i).Text = IIf(gblnDbAutoSelected, gastrCliente(3), "")
                    i = CTL.TXTKM
                    gCtl.Ctl(i).Text = IIf(gblnDbAutoSelected, gastrCliente(4), "")

                End If
            End If

            i = CTL.LBLCLIENTEDES
            gCtl.Ctl(i).Text = lng_Gets(IDS.Cliente)
            i = CTL.LBLMARCADES
            gCtl.Ctl(i).Text = lng_Gets(IDS.Marca)
            i = CTL.LBLMODELLODES
            gCtl.Ctl(i).Text = lng_Gets(IDS.Modello)
            i = CTL.LBLTARGADES
            gCtl.Ctl(i).Text = lng_Gets(IDS.Targa)
            i = CTL.LBLKMDES
            gCtl.Ctl(i).Text = lng_Gets(IDS.Km)
            ' In CoWo mode the first row shows the operator name, taken from the task user,
            ' instead of the customer.
            If gblnCoWoIntroProc Then
                i = CTL.LBLCLIENTEDES
                gCtl.Ctl(i).Text = lng_Gets(IDS.Operator_)
                If gvehicleData.vin Is Nothing Then gvehicleData.vin = ""
                gCtl.Ctl(CTL.TXTVIN).Text = gvehicleData.vin
            Else
                i = CTL.TXTVIN
                gCtl.Ctl(i).Text = IIf(gblnDbAutoSelected, gastrCliente(5), "")
                i = CTL.LBLCLIENTEDES
                gCtl.Ctl(i).Text = lng_Gets(IDS.Cliente)
            End If

            i = CTL.LBLVINDES
            gCtl.Ctl(i).Text = lng_Gets(IDS.VIN)
            ' Same row arithmetic as the other layout, with labels 122 wide and inputs at
            ' LAY_CTLX, 170 wide.
            For i = CTL.LBLCLIENTEDES To CTL.TXTVIN
                q = posY + ((i \ 2) Mod LAY_NUMxCOL) * inter
                Select Case i Mod 2
                Case Is = 0
                    app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.DES, LAY_CTLDX, q, 122, -1, , , , , ContentAlignment.TopRight)
                Case Is = 1
                    If gidLngg = LNGG.KO Then
                        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.INPUTIME, LAY_CTLX, q, 170, -1, , , , , ContentAlignment.TopRight)
                    Else
                        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.INPUTUSER, LAY_CTLX, q, 170, -1, , , , , ContentAlignment.TopRight)
                    End If
                End Select
                If gCtl.Ctl(i).typ = CTLTYP.TXT Then
                    CType(gCtl.Ctl(i).ctl, clsEditMobile).NoEditabled = False
                End If
            Next

            ' The km field accepts only numbers in this layout, which lets the CoWo OK path
            ' convert it with CInt.
            CType(gCtl.Ctl(CTL.TXTKM).ctl, clsEditMobile).Numeric = True


        End If

        ' The three buttons take fixed slots in the horizontal button bar chosen by BTNHORMAP
        ' rather than explicit coordinates.
        i = CTL.BTNOK
        gCtl.Ctl(i).Text = lng_Gets(IDS.Ok)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.BTNH, , , , , BTNHORMAP.OK)

        i = CTL.BTNDB
        gCtl.Ctl(i).Text = lng_Gets(IDS.Db)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.BTNH, , , , , BTNHORMAP.H1)

        i = CTL.BTNESC
        gCtl.Ctl(i).Text = lng_Gets(IDS.Esc)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.BTNH, , , , , BTNHORMAP.ESC)

        ' Layout is suspended while all 16 controls are made visible and added, so fMain does not
        ' re-layout once per control.
        fMain.SuspendLayout()

        For i = 0 To CTL.last - 1
            gCtl.Ctl(i).ctl.Visible = True
            fMain.Controls.Add(gCtl.Ctl(i).ctl)
        Next

        ' OK and DB stay hidden until PROCEDURECOMPLETE or the timer tick shows them. This stops
        ' the user confirming before the intro phase has had time to run.
        gCtl.Ctl(CTL.BTNOK).ctl.Enabled = False
        gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
        gCtl.Ctl(CTL.BTNDB).ctl.Enabled = False
        gCtl.Ctl(CTL.BTNDB).ctl.Visible = False

        fMain.ResumeLayout(False)

        ' Marks the first page state as "I00"; each later user input in INPUTUSER marks I01, I02
        ' and so on.
        app_PageSign("I00")

        If gblnCoWoIntroProc Then
            gCtl.Ctl(CTL.BTNESC).ctl.Enabled = True
            ' In CoWo mode DB is enabled ahead of time when DB analysis is requested or no TecDoc
            ' type was found; it still stays hidden until revealed.
            If gblnCoWoAnalisiDb Or Not gblnTecDocTypeFound Then
                gCtl.Ctl(CTL.BTNDB).ctl.Enabled = True
            Else
                gCtl.Ctl(CTL.BTNDB).ctl.Enabled = False
            End If

        End If

    End Function

    ''' <summary>
    ''' Entry point of the page state machine. intMode 1 restarts at init, 2 jumps to the state in
    ''' intParam, 3 delivers a control or key id in intParam, and 4 delivers an IO message in
    ''' intParam with its parameter in intOption. Each call may run several states in a row within
    ''' the Do loop.
    ''' </summary>
    Sub wIntroproc_Automa(Optional intMode As Integer = 0, Optional intParam As Integer = -1, Optional intOption As Integer = -1)

        Const FNAME As String = "wIntroproc_Automa"

        ' Both start at -2, which no state or message uses, so the first state and first message
        ' are always logged. After that only changes are logged.
        Static l_sts As Integer = -2
        Static l_msg As IOMSG = -2

        Dim nextPag As PAG = PAG.init
        Dim blnExit As Boolean
        Dim tipo As Integer = -1
        Dim id As Integer = -1
        Dim msg As IOMSG = -1
        Dim par As Integer = -1
        Dim s As Single
        Dim i As Integer
        Dim strInput As String

        If intMode = 1 Then
            intSts = STS.init
        End If
        If intMode = 2 Then
            intSts = intParam
        End If

        If intMode = 3 Then
            id = intParam
        End If
        If intMode = 4 Then
            msg = intParam
            par = intOption
        End If

        If msg > -1 Then

            If l_msg <> msg Then
                l_msg = msg
                io_DebugString("     !wIntroproc ioMSG: " & msg.ToString)
            End If

        End If

        ' PROCEDURECOMPLETE with a parameter of 2 or more ends the page as a program abort, unless
        ' the user has already aborted. Lower values mean the intro phase finished and input can
        ' begin.
        If msg = IOMSG.PROCEDURECOMPLETE Then

            If par >= 2 Then
                If Not gblnAbortUser Then
                    gblnAbortProc = True
                    gblnAbortProcId = par
                End If
                intSts = STS.LAYOUTFINALE
            Else
                ' Any overlay still open from the intro phase is closed before OK and DB are
                ' revealed and focus is placed on the first visible text box.
                If gblnMsgBoxView Then app_MsgBox(False)
                If gblnPrgBarView Then app_ProgressBar(False, PROGRESSTYP.SETUP)
                If gblnInputBoxView Then app_InputBox(False, INPUTBOXTYP.ALFANUMERIC)

                gCtl.Ctl(CTL.BTNOK).ctl.Enabled = True
                gCtl.Ctl(CTL.BTNOK).ctl.Visible = True
                gCtl.Ctl(CTL.BTNDB).ctl.Enabled = True
                gCtl.Ctl(CTL.BTNDB).ctl.Visible = True
                If gCtl.Ctl(CTL.TXTCLIENTE).ctl.Visible Then
                    gCtl.Ctl(CTL.TXTCLIENTE).ctl.Focus()
                Else
                    gCtl.Ctl(CTL.TXTMARCA).ctl.Focus()
                End If

                intSts = STS.INPUTUSER
            End If
        End If

        If msg = IOMSG._ERROR Or msg = IOMSG._WARNING Then
            ' The parameter packs flags in the high 16 bits and a message code in the low 16. For
            ' example, &H300CF gives tipo = &H30000, which shows both ESC (&H20000) and OK
            ' (&H10000), and par = 207.
            tipo = par And CInt(&HFFFF0000)
            par = par And &HFFFF
            gCtl.Ctl(CTL.BTNESC).ctl.Visible = CBool(tipo And CInt(&H20000))
            gCtl.Ctl(CTL.BTNOK).ctl.Visible = CBool(tipo And CInt(&H10000))
        End If

        Select Case msg
            Case Is = IOMSG._WARNING
                Select Case par
                    ' Code 207 is the low outside temperature warning. It stops the timer and
                    ' clears gblnAbortUser so the user's OK or ESC answer is awaited in
                    ' INPUTUSER_CHECK_AMBI_TEMP.
                    Case Is = 207
                        If gblnInputBoxView Then app_InputBox(False)
                        If gblnMsgBoxView Then app_MsgBox(False)
                        app_MsgBox(True, MSGBOXTYP.WARNING, lng_Gets(IDS.External_Temp_Too_Low_TITLE) & vbLf & lng_Gets(IDS.External_Temp_Too_Low) & vbLf & lng_Gets(IDS.OK_per_Continuare_ESC_per_uscire))
                        intSts = STS.INPUTUSER_CHECK_AMBI_TEMP
                        gCtl.Ctl(CTL.BTNOK).ctl.Enabled = True
                        gCtl.Ctl(CTL.BTNOK).ctl.Visible = True
                        gCtl.Ctl(CTL.BTNDB).ctl.Visible = False
                        tmrInitProc.Enabled = False
                        gblnAbortUser = False
                        If gCtl.Ctl(CTL.TXTCLIENTE).ctl.Visible Then
                            gCtl.Ctl(CTL.TXTCLIENTE).ctl.Focus()
                        Else
                            gCtl.Ctl(CTL.TXTMARCA).ctl.Focus()
                        End If
                    Case Is = 206
                        ' Shortfall of the tank reading from 3.6, after subtracting tare and dead
                        ' space. For example, a reading of 2.5 with tare 0.4 and dead space 0.2
                        ' gives 3.6 - 1.9 = 1.7, shown as "1.700" with the unit from app_GetsUdm.
                        s = 3.6F - (gauAdc(0).s - gauTare(0).sngTara - gTankDeadSpace)
                        If gblnInputBoxView Then app_InputBox(False)
                        If gblnMsgBoxView Then app_MsgBox(False)
                        app_MsgBox(True, MSGBOXTYP.ALARM, lng_Gets(IDS.Refrigerant_Tank_Not_Optimal_TITLE) & vbLf & lng_Gets(IDS.Refrigerant_Tank_Not_Optimal_1) & vbLf & lng_Gets(IDS.Refrigerant_Tank_Not_Optimal_2) & " " & String.Format("{0:F3}", s) & " " & app_GetsUdm(DIMENSION.PESOK) & vbLf & lng_Gets(IDS.OK_per_Continuare_ESC_per_uscire))
                        ' The user's answer is awaited in INPUTUSER_CHECK_TANK_REF, handled the
                        ' same way as the temperature warning.
                        intSts = STS.INPUTUSER_CHECK_TANK_REF
                        gCtl.Ctl(CTL.BTNOK).ctl.Enabled = True
                        gCtl.Ctl(CTL.BTNOK).ctl.Visible = True
                        gCtl.Ctl(CTL.BTNDB).ctl.Visible = False
                        tmrInitProc.Enabled = False
                        gblnAbortUser = False
                        gCtl.Ctl(CTL.TXTCLIENTE).ctl.Focus()
                        If gCtl.Ctl(CTL.TXTCLIENTE).ctl.Visible Then
                            gCtl.Ctl(CTL.TXTCLIENTE).ctl.Focus()
                        Else
                            gCtl.Ctl(CTL.TXTMARCA).ctl.Focus()
                        End If
                End Select
        End Select

        ' Each pass runs one state. A state that sets blnExit to True makes the loop run the new
        ' state at once; otherwise the call returns and waits for the next input or message.
        Do

            blnExit = False
            If l_sts <> intSts Then
                l_sts = intSts
                io_DebugString("   #wIntroproc STS: " & intSts.ToString)
            End If

            Select Case intSts

                ' The intro check on the IO side starts only when the procedure in progress is
                ' load, automatic or flushing, matched against the localized names.
                Case Is = STS.init

                    'go to intro procedure
                    If gstrProcedureInProgress = lng_Gets(IDS.Carica) Or _
                        gstrProcedureInProgress = lng_Gets(IDS.Automatica) Or _
                       gstrProcedureInProgress = lng_Gets(IDS.Flushing) Then
                        io_GoProcedure(IOPROC.INTROCHECK)
                    End If

                    'clear a zone form
                    app_TogliControlli(fMain, False)
                    'open read timer screen; every timer tick execute complete automa
                    blnExit = True
                    ' blnExit forces a second pass straight into LAYOUT in this same call.
                    intSts = STS.LAYOUT

                Case Is = STS.LAYOUT

                    CtlSetup()

                    app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.Wait))

                    ' In the TESLA/OPEL_VAUXHALL personal layout the data rows are read-only and
                    ' the customer row is hidden. The standard layout hides the header instead and
                    ' keeps the fields editable.
                    If (gUnitConfiguration = UNITCONFIGRATION.TESLA Or gUnitConfiguration = UNITCONFIGRATION.OPEL_VAUXHALL) And gblnDbPersonalSelected Then
                        gCtl.Ctl(CTL.TXTMARCA).ctl.Enabled = False
                        gCtl.Ctl(CTL.TXTMODELLO).ctl.Enabled = False
                        gCtl.Ctl(CTL.TXTTARGA).ctl.Enabled = False
                        gCtl.Ctl(CTL.TXTKM).ctl.Enabled = False
                        gCtl.Ctl(CTL.TXTVIN).ctl.Enabled = False
                        gCtl.Ctl(CTL.TXTCLIENTE).ctl.Visible = False
                        gCtl.Ctl(CTL.LBLCLIENTEDES).ctl.Visible = False

                    Else
                        gCtl.Ctl(CTL.LBLMSG0).ctl.Visible = False

                        gCtl.Ctl(CTL.TXTTARGA).ctl.Enabled = True
                        gCtl.Ctl(CTL.TXTKM).ctl.Enabled = True
                        gCtl.Ctl(CTL.TXTVIN).ctl.Enabled = True
                        gCtl.Ctl(CTL.LBLCLIENTEDES).ctl.Visible = True
                        gCtl.Ctl(CTL.TXTCLIENTE).ctl.Visible = True
                    End If

                    gblnOnChangePag = False
                    gMultiEdit = True

                    If gCtl.Ctl(CTL.TXTCLIENTE).ctl.Visible Then
                        gCtl.Ctl(CTL.TXTCLIENTE).ctl.Focus()
                    Else
                        gCtl.Ctl(CTL.TXTMARCA).ctl.Focus()
                    End If

                    ' The loop runs one more pass into WAITPHASE, which does nothing and ends the
                    ' call.
                    blnExit = True

                    If gblnIXTEVIOTask Then app_GetTaskIXTEVIODetails(gCtl.Ctl(CTL.TXTCLIENTE).ctl.Text, gCtl.Ctl(CTL.TXTMARCA).ctl.Text, gCtl.Ctl(CTL.TXTMODELLO).ctl.Text, gCtl.Ctl(CTL.TXTTARGA).ctl.Text, gCtl.Ctl(CTL.TXTKM).ctl.Text, gCtl.Ctl(CTL.TXTVIN).ctl.Text)

                    ' A new timer is created on each LAYOUT. It is disposed by its own tick or in
                    ' LAYOUTFINALE.
                    tmrInitProc = New Windows.Forms.Timer
                    tmrInitProc.Interval = 3000
                    tmrInitProc.Enabled = True

                    intSts = STS.WAITPHASE
                    'se si è nello stato automatica la procedura carica non abilita il tasto ok 
                    'perchè significa che la chiamata alla pagina non è fatta da un operatore a banco
                    If gstrProcedureInProgress <> lng_Gets(IDS.Carica) And _
                        gstrProcedureInProgress <> lng_Gets(IDS.Automatica) And _
                       gstrProcedureInProgress <> lng_Gets(IDS.Flushing) Then
                        ' OK is only enabled here; it stays invisible until the timer tick or
                        ' PROCEDURECOMPLETE shows it.
                        gCtl.Ctl(CTL.BTNOK).ctl.Enabled = True
                        If gCtl.Ctl(CTL.TXTCLIENTE).ctl.Visible Then
                            gCtl.Ctl(CTL.TXTCLIENTE).ctl.Focus()
                        Else
                            gCtl.Ctl(CTL.TXTMARCA).ctl.Focus()
                        End If
                    End If

                    io_SetValue(IOTODLL.AD_USER, 9)

                ' The ESC answer is sent to the IO side as 2 and OK as 1. Any other id only closes
                ' the box. In every case input returns to INPUTUSER.
                Case Is = STS.INPUTUSER_CHECK_AMBI_TEMP
                    If id > -1 Then
                        If gblnMsgBoxView Then app_MsgBox(False)
                        Select Case id
                            Case Is = CTL.BTNESC
                                io_SetValue(IOTODLL.AD_USER, 2)
                            Case Is = CTL.BTNOK
                                io_SetValue(IOTODLL.AD_USER, 1)
                        End Select
                        intSts = STS.INPUTUSER
                    End If

                Case Is = STS.INPUTUSER_CHECK_TANK_REF
                    If id > -1 Then
                        If gblnMsgBoxView Then app_MsgBox(False)
                        Select Case id
                            Case Is = CTL.BTNESC
                                io_SetValue(IOTODLL.AD_USER, 2)
                            Case Is = CTL.BTNOK
                                io_SetValue(IOTODLL.AD_USER, 1)
                        End Select
                        intSts = STS.INPUTUSER
                    End If

                ' Nothing happens here; the state is left through the timer tick,
                ' PROCEDURECOMPLETE or a warning message.
                Case Is = STS.WAITPHASE


                ' The code above runs on every call while waiting, input or not, keeping the
                ' message box closed, DB shown and the wireless check polled.
                Case Is = STS.INPUTUSER
                    If gblnMsgBoxView Then app_MsgBox(False)
                    gCtl.Ctl(CTL.BTNDB).ctl.Enabled = True
                    gCtl.Ctl(CTL.BTNDB).ctl.Visible = True

                    app_CheckWireless()
                    'wait user request
                    If id > -1 Then

                        ' This static counter is never reset, so page signs keep counting across
                        ' visits: the first input gives "I01", the tenth "I10", and past 99 they
                        ' grow to three digits.
                        Static idPage As Integer = 1

                        app_PageSign("I" & CStr(idPage).PadLeft(2, "0"c))
                        idPage += 1

                        Select Case id

                            ' ESC aborts by the user. LAYOUTFINALE then runs in the same call and
                            ' offers to clear the selected vehicle.
                            Case Is = CTL.BTNESC
                                blnExit = True
                                intSts = STS.LAYOUTFINALE
                                gblnAbortUser = True

                            Case Is = CTL.BTNOK
                                If gCtl.Ctl(CTL.BTNOK).ctl.Enabled Then
                                    ' OK is ignored while the soft input panel is open or while OK
                                    ' is disabled.
                                    If Not blnSIP Then
                                        bln = True
                                        If gPagp = PAG.DIAGNOSI Then
                                            If Not gblnDbAutoSelected Then
                                                str = lng_Gets(IDS.Selezionare_veicolo)
                                                app_MsgBox(True, MSGBOXTYP.INFO, str, 2000)
                                                ' On the DIAGNOSI page a vehicle must first be
                                                ' chosen from the database. Returning here keeps the
                                                ' page in INPUTUSER.
                                                Exit Sub
                                            End If
                                        End If
                                        If bln Then

                                            If gblnCoWoIntroProc Then
                                                gvehicleData.operator_ = gCtl.Ctl(CTL.TXTCLIENTE).ctl.Text.TrimEnd(" "c)
                                                ' Each patch flag is set only when the entered value
                                                ' differs from the stored CoWo value, so unchanged
                                                ' data is not sent back.
                                                gCowo.FlagSendPatchOperator = IIf(gCoWoSelectedTask.user <> gvehicleData.operator_, True, False)

                                                gCowo.FlagSendPatchVehicle = False
                                                strInput = gCtl.Ctl(CTL.TXTMARCA).ctl.Text.TrimEnd(" "c)
                                                If gvehicleData.make <> strInput Then
                                                    gCowo.FlagSendPatchVehicle = True
                                                    gvehicleData.make = strInput
                                                End If
                                                strInput = gCtl.Ctl(CTL.TXTMODELLO).ctl.Text.TrimEnd(" "c)
                                                If gvehicleData.model <> strInput Then
                                                    gCowo.FlagSendPatchVehicle = True
                                                    gvehicleData.model = strInput
                                                End If
                                                strInput = gCtl.Ctl(CTL.TXTTARGA).ctl.Text.TrimEnd(" "c)
                                                If gvehicleData.plate <> strInput Then
                                                    gCowo.FlagSendPatchVehicle = True
                                                    gvehicleData.plate = strInput
                                                End If
                                                strInput = gCtl.Ctl(CTL.TXTVIN).ctl.Text.TrimEnd(" "c)
                                                If gvehicleData.vin <> strInput Then
                                                    gCowo.FlagSendPatchVehicle = True
                                                    gvehicleData.vin = strInput
                                                End If

                                                ' TXTKM must be empty, taken as 0, or hold text that
                                                ' CInt converts. The field is set Numeric only in the
                                                ' standard layout.
                                                strInput = gCtl.Ctl(CTL.TXTKM).ctl.Text.TrimEnd(" "c)
                                                i = If(strInput = "", 0, CInt(strInput))
                                                gCowo.FlagSendPatchMileage = IIf(i <> gvehicleData.km, True, False)
                                                gvehicleData.km = i
                                            End If

                                            ' All six fields are stored with trailing spaces
                                            ' removed. This happens whether or not the VIN check
                                            ' below passes.
                                            gastrCliente(0) = gCtl.Ctl(CTL.TXTCLIENTE).ctl.Text.TrimEnd(" "c)
                                            gastrCliente(1) = gCtl.Ctl(CTL.TXTMARCA).ctl.Text.TrimEnd(" "c)
                                            gastrCliente(2) = gCtl.Ctl(CTL.TXTMODELLO).ctl.Text.TrimEnd(" "c)
                                            gastrCliente(3) = gCtl.Ctl(CTL.TXTTARGA).ctl.Text.TrimEnd(" "c)
                                            gastrCliente(4) = gCtl.Ctl(CTL.TXTKM).ctl.Text.TrimEnd(" "c)
                                            gastrCliente(5) = gCtl.Ctl(CTL.TXTVIN).ctl.Text.TrimEnd(" "c)

                                            If gblnVinModuleEnable Then
                                                ' With the VIN module on, leaving the page requires
                                                ' a 17-character VIN. Otherwise the label turns red
                                                ' and the page stays in INPUTUSER with focus on the
                                                ' VIN field.
                                                If IsVinValid(gastrCliente(5)) Then
                                                    gCtl.Ctl(CTL.LBLVINDES).ctl.ForeColor = Color.Black

                                                    blnExit = True
                                                    intSts = STS.done
                                                    nextPag = app_GotoPag(gPagp)
                                                Else

                                                    gCtl.Ctl(CTL.TXTVIN).ctl.Focus()
                                                    gCtl.Ctl(CTL.LBLVINDES).ctl.ForeColor = Color.Red
                                                    app_MsgBox(True, MSGBOXTYP.ALARM, lng_Gets(IDS.WCode_VIN_Manual_Enter) & vbLf & lng_Gets(IDS.WCode_A_correct_VIN_requires_17_digit), 3000)


                                                End If
                                            Else
                                                blnExit = True
                                                intSts = STS.done
                                                nextPag = app_GotoPag(gPagp)
                                            End If
                                        End If
                                    End If
                                End If

                            ' F1 and the DB button both start a database browse, but only when a
                            ' database is online.
                            Case Keys.F1, CTL.BTNDB

                                If Not gblnDbOnLine Then
                                    app_MsgBox(True, MSGBOXTYP.ALARM, lng_Gets(IDS.Nessun_DB_presente), 800)
                                Else
                                    ' Customer, plate, km and VIN are kept for the browse; make
                                    ' and model are not written here.
                                    gastrCliente(0) = gCtl.Ctl(CTL.TXTCLIENTE).ctl.Text.TrimEnd(" "c)
                                    gastrCliente(3) = gCtl.Ctl(CTL.TXTTARGA).ctl.Text.TrimEnd(" "c)
                                    gastrCliente(4) = gCtl.Ctl(CTL.TXTKM).ctl.Text.TrimEnd(" "c)
                                    gastrCliente(5) = gCtl.Ctl(CTL.TXTVIN).ctl.Text.TrimEnd(" "c)

                                    'esegue il browse db
                                    gblnBrowseDbRequest = True

                                    blnExit = True
                                    intSts = STS.done
                                    nextPag = app_GotoPag(gPagp)

                                End If

                            Case Keys.F7

                                ' The soft input panel is not offered in the read-only
                                ' TESLA/OPEL_VAUXHALL layout.
                                If (gUnitConfiguration = UNITCONFIGRATION.TESLA Or gUnitConfiguration = UNITCONFIGRATION.OPEL_VAUXHALL) And gblnDbPersonalSelected Then
                                    Exit Select
                                End If
                                ' The first press opens the panel for the first focused
                                ' clsEditMobile found by index. If no such control has focus, the
                                ' flag is reset and nothing opens. The next press closes it.
                                If Not blnSIP Then
                                    blnSIP = True
                                    idSIP = 0
                                    While idSIP < CTL.last
                                        If gCtl.Ctl(idSIP).ctl.Focused Then
                                            If TypeOf gCtl.Ctl(idSIP).ctl Is clsEditMobile Then
                                                CType(gCtl.Ctl(idSIP).ctl, clsEditMobile).SIP = True

                                                Exit While
                                            End If
                                        End If
                                        idSIP += 1
                                    End While
                                    If idSIP < CTL.last Then
                                        app_SipMobile(True, gCtl.Ctl(idSIP).ctl)
                                    Else
                                        blnSIP = False
                                    End If
                                Else
                                    blnSIP = False
                                    app_SipMobile(False)
                                End If


                        End Select
                    End If

                Case Is = STS.LAYOUTFINALE

                    ' The timer is stopped and disposed here too, because an abort can arrive
                    ' before its tick.
                    tmrInitProc.Enabled = False
                    tmrInitProc.Dispose()

                    intSts = STS.WAITFINALE

                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = True
                    gCtl.Ctl(CTL.BTNESC).ctl.Visible = True

                    If gblnAbortUser Or gblnAbortProc Then
                        If gblnInputBoxView Then app_InputBox(False)
                        If gblnMsgBoxView Then app_MsgBox(False)
                        ' After an abort with a vehicle selected, the user is asked whether to
                        ' clear it, with OK meaning yes. The answer is handled in WAITFINALE.
                        ' Asanet runs and cases with no selection show the abort reason instead.
                        If (gblnDbAutoSelected Or gblnDbPersonalSelected) And Not gblnAsanetProcedure Then
                            str = lng_Gets(IDS.Procedura_annullata) & vbLf & "(" & IIf(gblnAbortUser, lng_Gets(IDS.Utente), lng_Gets(IDS.Programma)) & ")" & vbLf & lng_Gets(IDS.Cancellare_dati_veicolo) & "? " & vbLf & lng_Gets(IDS.Esc) & " = " & lng_Gets(IDS.No) & "; " & lng_Gets(IDS.Ok) & " = " & lng_Gets(IDS.Si)
                            app_MsgBox(True, MSGBOXTYP.ALARM, str)
                        Else
                            ShowMessageError(gblnAbortProcId, gblnAbortUser, IDS.Procedura_annullata)
                        End If
                    Else
                        ' Without an abort, which PROCEDURECOMPLETE cannot cause here, the page
                        ' goes straight to done.
                        blnExit = True
                        intSts = STS.done
                        nextPag = app_GotoPag(gPagp)
                    End If

                Case Is = STS.WAITFINALE

                    ' Any input ends the page. Only OK after a selection clears the auto and
                    ' personal selection flags.
                    If id > -1 Then
                        If gblnDbAutoSelected Or gblnDbPersonalSelected Then
                            Select Case id
                                Case Is = CTL.BTNOK
                                    gblnDbAutoSelected = False
                                    gblnDbPersonalSelected = False

                            End Select

                        End If
                        blnExit = True
                        intSts = STS.done
                        nextPag = app_GotoPag(gPagp)
                    End If

                ' Closing state. It stops the timer, closes overlays and puts the IO procedure
                ' back to IDLE before the next page starts.
                Case Is = STS.done

                    blnExit = False

                    If tmrInitProc IsNot Nothing Then tmrInitProc.Enabled = False

                    If gblnMsgBoxView Then app_MsgBox(False)
                    If gblnPrgBarView Then app_ProgressBar(False, PROGRESSTYP.SETUP)

                    io_GoProcedure(IOPROC.IDLE)

                    ' -1 matches no state, so later calls do nothing until intMode 1 restarts the
                    ' page. Resetting l_sts makes the next run log its first state again.
                    intSts = -1
                    l_sts = -2
                    app_StartPag(gPag, , nextPag)

            End Select

            If Not blnExit Then Exit Do

            ' Clearing id makes sure a single user input is handled by only one state, even when
            ' the loop runs several passes.
            id = -1

        Loop

    End Sub

    ''' <summary>
    ''' One-shot handler. It reveals OK and DB, disposes the timer and moves to INPUTUSER. It does
    ''' not call wIntroproc_Automa, so INPUTUSER is processed on the next call into the state
    ''' machine.
    ''' </summary>
    Private Sub tmrInitProc_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tmrInitProc.Tick
        Const FNAME As String = "tmrInitProc_Tick"

        tmrInitProc.Enabled = False
        Try
            gCtl.Ctl(CTL.BTNOK).ctl.Enabled = True
            gCtl.Ctl(CTL.BTNOK).ctl.Visible = True
            gCtl.Ctl(CTL.BTNDB).ctl.Enabled = True
            gCtl.Ctl(CTL.BTNDB).ctl.Visible = True

            tmrInitProc.Dispose()
            ' A pending warning answer takes priority: the check states are left as they are, so
            ' OK or ESC still goes to the IO side.
            If intSts <> STS.INPUTUSER_CHECK_AMBI_TEMP And intSts <> STS.INPUTUSER_CHECK_TANK_REF Then intSts = STS.INPUTUSER
            Application.DoEvents()
            tmrInitProc.Enabled = False
        Catch ex As Exception
            tmrInitProc.Dispose()
            Application.DoEvents()
        End Try

    End Sub

    ''' <summary>
    ''' Checks only that the VIN is present and exactly 17 characters long, with no character rules.
    ''' Nothing or "" gives False, and a 16-character string also gives False.
    ''' </summary>
    Public Function IsVinValid(vin As String) As Boolean
        Dim ris As Boolean
        If Not String.IsNullOrEmpty(vin) AndAlso vin.Length = 17 Then
            ris = True
        Else
            ris = False
        End If
        Return ris
    End Function

End Module

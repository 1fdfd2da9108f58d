''' <summary>
''' Runs the automatic service screen as a state machine. CtlSetup builds the option buttons,
''' picture buttons, input fields and labels. wAutomatica_Automa is called again for each init
''' request, key press and I/O library message, and moves intSts through layout, procedure start,
''' option entry, warnings and the final screen. Each call first handles the incoming library
''' message, which may set a new state, then loops over the state Select for as long as a step flags
''' an internal transition. Chosen amounts stay in uCarica until OK, when they are written to gauDat
''' slots and the library is answered through AD_USER.
''' </summary>
Module wAutomatica
    ''' <summary>
    ''' Set when OK confirms the options with the separator view on, and cleared in the done state;
    ''' while set, every call repaints the separator box when the bottle pressure reading changes.
    ''' </summary>
    Private blnViewSeparatorOn As Boolean = False

    ''' <summary>
    ''' One entry of the charge options: v holds the amount, or the mode code for MODE, with -1
    ''' meaning no amount; sel tells whether the entry is selected.
    ''' </summary>
    Private Structure DATIAUTOMATICA
        Dim v As Single
        Dim sel As Boolean
    End Structure
    ''' <summary>
    ''' One entry per real IDVALAUTOMATICA member: the bound is last - 1 = 5, and the VB bound is
    ''' inclusive, so indexes run 0..5.
    ''' </summary>
    Private uCarica(IDVALAUTOMATICA.last - 1) As DATIAUTOMATICA
    ''' <summary>
    ''' Current automaton state. The message handling at the top of wAutomatica_Automa can overwrite
    ''' it before the state loop runs. After done it is -1, which matches no case until an INIT
    ''' call.
    ''' </summary>
    Private intSts As STS
    ''' <summary>
    ''' Chooses how a DATVALUECHANGED message is shown in the value label; its default is the first
    ''' STSVALUE member.
    ''' </summary>
    Private intStsValue As STSVALUE
    Private blnOkInput As Boolean = False
    ''' <summary>
    ''' blnEditOn is True while an input field is open for typing, and intEditOn then holds that
    ''' field's CTL index; otherwise intEditOn is -1. Every branch that changes one also changes the
    ''' other.
    ''' </summary>
    Private blnEditOn As Boolean = False
    Private intEditOn As Integer = -1

    ''' <summary>
    ''' Last option button index, set to 7 by CtlSetup. Loops use 0..intNumVoci for the buttons and
    ''' 8..8 + intNumVoci for their picture buttons.
    ''' </summary>
    Private intNumVoci As Integer


    ''' <summary>
    ''' Scratch values kept between calls; sng and sng1 carry the defaults loaded at phase entry and
    ''' the parsed input on OK.
    ''' </summary>
    Private sng As Single, sng1 As Single
    Private str As String
    Private strVal As String
    Private int As Integer
    Private intTimeVuotoDefault As Integer

    ''' <summary>
    ''' Layout callback, registered by CtlSetup only under EN metric and removed in the done state.
    ''' On a UDMPRESSIONI event with param2 = 0 it redraws the separator box at the current x
    ''' position with a placeholder text and param1.
    ''' </summary>
    Public Sub OnEvent_AppLayout(ByVal code As EVNT, ByVal param1 As Integer, ByVal param2 As Integer)
        Select Case code
            Case EVNT.UDMPRESSIONI
                Select Case param2
                    Case 0
                        app_PaintPressureSeparator(intXseparatore, 199, GMODEDRAW.FONDOTESTO, "...", param1)
                End Select
        End Select
    End Sub

    ''' <summary>
    ''' Creates and positions every control of the screen and adds them to fMain hidden; under EN
    ''' metric it also registers OnEvent_AppLayout. The LAYOUT state calls it once per run, and the
    ''' AUTOMATIC_ENTER_VALUE phase later shows and colors the controls.
    ''' </summary>
    Private Function CtlSetup() As Integer
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim row0 As Integer
        Dim row1 As Integer

        Dim intX0 As Integer = 30
        Dim intY1 As Integer = 222 - 17

        ' Row pitch of the eight option rows: (205 - 30) \ 8 = 21 pixels.
        Dim uRowVoci As Integer = (intY1 - intX0) \ 8

        Dim h As Integer = 20
        Dim intXstart2 As Integer          'di +

        Dim uCol1 As Integer
        Dim intXstart1 As Integer = 120          'di -

        Dim uCol2 As Integer


        ' Allocates a gCtl slot for every CTL member. Captions are then written by plain index, so
        ' their order must match CTL.BTN_HP..BTN_VAC.
        app_InitCtls(CTL.last - 1)

        i = 0
        ' Option buttons 0 to 7 get captions in CTL order: HP, LP, HP+LP, refrigerant, oil 1, oil
        ' 2, dye, vacuum.
        gCtl.Ctl(i).Text = lng_Gets(IDS.HP)
        i = i + 1
        gCtl.Ctl(i).Text = lng_Gets(IDS.LP)
        i = i + 1
        gCtl.Ctl(i).Text = lng_Gets(IDS.HP) + "+" + lng_Gets(IDS.LP)
        i = i + 1
        gCtl.Ctl(i).Text = lng_Gets(IDS.Refrigerante)
        i = i + 1
        gCtl.Ctl(i).Text = lng_Gets(IDS.Olio_extra) + " (1)"
        i = i + 1
        gCtl.Ctl(i).Text = lng_Gets(IDS.Olio_extra) + " (2)"
        i = i + 1
        gCtl.Ctl(i).Text = lng_Gets(IDS.Tracciante)

        i = i + 1
        gCtl.Ctl(i).Text = lng_Gets(IDS.Vuoto)

        ' i is 7 here, the index of BTN_VAC.
        intNumVoci = i
        '------------------------------------------------------------------------------'
        uCol1 = 0
        uCol2 = 10
        ' Column pitch in the placement loop is 30 + intXstart1 = 150, and intXstart2 is the
        ' button width.
        intXstart1 = 120
        intXstart2 = 120

        '- LAYOUT TITOLO:
        i = CTL.LBLTITLE
        gCtl.Ctl(i).Text = lng_Gets(IDS.Procedura_automatica)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.TITLE, 10, 42, -1, 45)

        '- LAYOUT MESSAGGIO :
        i = CTL.LBLMSGVAL
        gCtl.Ctl(i).Text = ""
        ' The message label starts empty.
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.MSG, 10, 90, -1, 40)

        '- LAYOUT DES peso da caricare"
        i = CTL.LBLVALDES
        gCtl.Ctl(i).Text = lng_Gets(IDS.Caricato)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.DES, 3, 140, 110)

        '- LAYOUT VAL peso da caricare:
        i = CTL.LBLVAL
        gCtl.Ctl(i).Text = lng_Gets(IDS.punct_ELLIPSIS)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.VAL, 167, 140)

        '- LAYOUT UDM peso da caricare
        i = CTL.LBLVALUDM
        ' The loaded value label shows the kilo weight unit.
        gCtl.Ctl(i).Text = app_GetsUdm(DIMENSION.PESOK)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.UDM, 264, 148)


        ' Each input field sits on the row of its option button. Row n is at 5 + 30 + n * 21, so
        ' the dye field (row 6) is at 161, slightly above the dye button top at 10 + 30 + 126 =
        ' 166.
        row0 = 5 + intX0 + 6 * uRowVoci
        i = CTL.TXTDYE
        gCtl.Ctl(i).Text = "7"
        If (gidMetrica = GMETRICA.EN) Then
            ' Under EN metric the field gets the trailing arguments 4 and a two-decimal pattern;
            ' otherwise it gets 3 and no pattern.
            app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.INPUTUSER, 170, row0, 80, -1, , , 4, "0.00")
        Else
            app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.INPUTUSER, 170, row0, 80, -1, , , 3)
        End If
        ' The cast expects INPUTUSER controls to be clsEditMobile; each input field gets numeric
        ' entry and NoTab after layout.
        DirectCast(gCtl.Ctl(i).ctl, clsEditMobile).Numeric = True
        DirectCast(gCtl.Ctl(i).ctl, clsEditMobile).NoTab = True


        '- LAYOUT UDM (peso"):
        i += 1
        gCtl.Ctl(i).Text = app_GetsUdm(DIMENSION.CAPACITA)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.UDM, 260, row0 + 8)


        '###########################################################
        row0 = 5 + intX0 + 3 * uRowVoci
        i = CTL.TXTREF
        gCtl.Ctl(i).Text = "0"
        ' In SAE mode the refrigerant is typed with three decimals next to a kilo unit, and OK
        ' later multiplies it by 1000. Otherwise a plain weight unit is used.
        If (gblnSAE) Then
            app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.INPUTUSER, 170, row0, 80, -1, , , 5, "0.000")
        Else
            app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.INPUTUSER, 170, row0, 80, -1, , , 4)
        End If
        DirectCast(gCtl.Ctl(i).ctl, clsEditMobile).Numeric = True
        DirectCast(gCtl.Ctl(i).ctl, clsEditMobile).NoTab = True

        i += 1
        If (gblnSAE) Then
            gCtl.Ctl(i).Text = app_GetsUdm(DIMENSION.PESOK)
        Else
            gCtl.Ctl(i).Text = app_GetsUdm(DIMENSION.PESO)
        End If

        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.UDM, 260, row0 + 8)


        '##########################################################
        row0 = 5 + intX0 + 7 * uRowVoci
        ' The vacuum field takes whole minutes; OK later keeps the value between 5 and 180.
        i = CTL.TXTVUOTO
        gCtl.Ctl(i).Text = "0"
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.INPUTUSER, 170, row0, 80, -1, , , 3)
        DirectCast(gCtl.Ctl(i).ctl, clsEditMobile).Numeric = True
        DirectCast(gCtl.Ctl(i).ctl, clsEditMobile).NoTab = True

        i += 1
        gCtl.Ctl(i).Text = lng_Gets(IDS.min)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.UDM, 260, row0 + 8)

        '##########################################################
        row0 = 5 + intX0 + 4 * uRowVoci
        i = CTL.TXTOILE
        gCtl.Ctl(i).Text = "0"
        If (gidMetrica = GMETRICA.EN) Then
            app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.INPUTUSER, 170, row0, 80, -1, , , 4, "0.00")
        Else
            app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.INPUTUSER, 170, row0, 80, -1, , , 3)
        End If
        DirectCast(gCtl.Ctl(i).ctl, clsEditMobile).Numeric = True
        DirectCast(gCtl.Ctl(i).ctl, clsEditMobile).NoTab = True

        i += 1
        gCtl.Ctl(i).Text = app_GetsUdm(DIMENSION.CAPACITA)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.UDM, 260, row0 + 8)

        '##########################################################
        row0 = 5 + intX0 + 5 * uRowVoci
        i = CTL.TXTOILEPOE
        gCtl.Ctl(i).Text = "0"
        If (gidMetrica = GMETRICA.EN) Then
            app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.INPUTUSER, 170, row0, 80, -1, , , 4, "0.00")
        Else
            app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.INPUTUSER, 170, row0, 80, -1, , , 3)
        End If
        DirectCast(gCtl.Ctl(i).ctl, clsEditMobile).Numeric = True
        DirectCast(gCtl.Ctl(i).ctl, clsEditMobile).NoTab = True

        i += 1
        gCtl.Ctl(i).Text = app_GetsUdm(DIMENSION.CAPACITA)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.UDM, 260, row0 + 8)

        i = CTL.LBLTEXTINFO
        ' Only the MB configuration fills the hose-connection notice. The label is laid out in
        ' every configuration and made visible at phase entry.
        Select Case gUnitConfiguration
            Case UNITCONFIGRATION.MB
                gCtl.Ctl(i).Text = lng_Gets(IDS.Attention) & ControlChars.Lf & _
                                       lng_Gets(IDS.Selection_indicating_hoses_to_be_connected_to_the_vehicle) _
                                       & ControlChars.Lf & lng_Gets(IDS.Charge_through_HP_only)


            Case Else
                gCtl.Ctl(i).Text = ""
        End Select

        ' Height is 16 * (2 + 2) = 64 pixels, room for four 16-pixel lines at the 8-point font set
        ' next.
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.MSG, 160, 35, 150, CInt(16 * (2 + 2)))
        gCtl.Ctl(i).ctl.Font = New Font(gstrFontUsed, 8, FontStyle.Regular)

        '- LAYOUT BTNH -ESC-:
        i = CTL.BTNESC
        gCtl.Ctl(i).Text = lng_Gets(IDS.Esc)

        ' ESC and OK use fixed slots of the horizontal button bar, so no coordinates are passed.
        ' OK is reached with i += 1 because BTNOK follows BTNESC in CTL.
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.BTNH, , , , , BTNHORMAP.ESC)

        '- LAYOUT BTNH -OK-:
        i += 1
        gCtl.Ctl(i).Text = lng_Gets(IDS.Ok)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.BTNH, , , , , BTNHORMAP.OK)


        ' With intNumVoci = 7, i \ 8 is always 0. So every button sits at x = 30, every picture at
        ' x = 5, and row i lands at y = 10 + 30 + i * 21; the refrigerant row (i = 3) is at 103.
        ' The picture paired with button i is control i + 8.
        For i = 0 To intNumVoci
            k = 30 + (30 + intXstart1) * (i \ 8)
            row0 = intX0 + (i Mod 8) * uRowVoci
            app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.BTNV, uCol1 + k, uCol2 + row0, intXstart2, h, -1)
            k = 5 + (30 + intXstart1) * (i \ 8)
            app_LayoutAndSetCtl(i + 8, CTLLAYOUTTYPE.BTNVPICMINI, uCol1 + k, uCol2 + row0, 20, 20, -1)
        Next

        '--------------------------------------------------------------------------------------'
        fMain.SuspendLayout()
        ' TXTREF..BTNOK covers the fields, unit labels, title and message labels and both buttons;
        ' the option buttons and their pictures are added after them.
        For i = CTL.TXTREF To CTL.BTNOK
            fMain.Controls.Add(gCtl.Ctl(i).ctl)
        Next
        For i = 0 To intNumVoci
            fMain.Controls.Add(gCtl.Ctl(i).ctl)
        Next

        For i = 8 To (8 + intNumVoci)
            fMain.Controls.Add(gCtl.Ctl(i).ctl)
        Next

        ' Every control starts hidden; the AUTOMATIC_ENTER_VALUE phase decides what is shown.
        For i = 0 To CTL.last - 1
            gCtl.Ctl(i).ctl.Visible = False
        Next

        Dim pict As PictureBox

        ' Optional 24 x 24 logo at (30, 10), loaded from the application folder. It is added
        ' straight to fMain and is not kept in gCtl.
        If (gblnCoWoProcedurePDF) Then
            pict = New PictureBox()
            pict.Width = 24
            pict.Height = 24
            pict.Image = ce_GetBitmapFromFile(App.strPath & "logoIXTEVIO.bmp")
            pict.Left = 30
            pict.Top = 10
            pict.SizeMode = PictureBoxSizeMode.StretchImage
            pict.Visible = True
            fMain.Controls.Add(pict)
        End If
        fMain.ResumeLayout(False)

        If gidMetrica = GMETRICA.EN Then
            '  For Metric.EN, layout PSI pressure separator indicator
            Dim ev As New evnt_AppLayoutEventHandler(AddressOf OnEvent_AppLayout)
            ' Matched by the removal in the done state, so the handler is active only while this
            ' screen is up.
            app_EventLayout(EVNT.UDMPRESSIONI, ev, True)
        End If

    End Function
    ''' <summary>
    ''' Single entry point of the screen. intMode tells why it was called: INIT restarts from the
    ''' init state, GOTOSTS jumps to the state in intParam, KEYPC passes a pressed control index,
    ''' and IOMESSAGE passes a library message in intParam with its option in intOption.
    ''' </summary>
    Sub wAutomatica_Automa(Optional ByVal intMode As AUTOMA = AUTOMA.none, Optional ByVal intParam As Integer = -1, Optional ByVal intOption As Integer = -1)
        ' Last state written to the trace. It is static so the trace prints only on state changes
        ' across calls, and done resets it to -2 so the next run logs its first state.
        Static hr As Integer = -2
        Dim blnInterno As Boolean
        Dim uItem As Integer
        Dim uCtl As Integer
        Dim uCol As Integer
        Dim blnShow As Boolean
        Dim colBack As Color
        Dim id As FSID
        Dim idPag As PAG = PAG.init
        Dim intKeyPad As Integer
        Dim msg As IOMSG
        Dim opt As Integer
        Dim sogliacap As Single
        Dim sogliapeso As Single
        Dim qq As Single
        Dim intVal As Integer

        ' -1 means no key, no message and no option for this call; the state cases test these
        ' values.
        intKeyPad = -1
        msg = -1
        opt = -1

        If intMode = AUTOMA.INIT Then intSts = STS.init
        If intMode = AUTOMA.GOTOSTS Then
            intSts = intParam
        End If
        If intMode = AUTOMA.KEYPC Then
            intKeyPad = intParam

        End If

        ' Library messages are dropped before the layout exists and while the final screen waits
        ' for a key, so they cannot touch missing controls or move intSts there.
        If intMode = AUTOMA.IOMESSAGE Then
            If intSts = STS.init Or intSts = STS.WAITFINALE Then
                Trace.WriteLine("wAutomatica IO canc")
                Exit Sub
            End If
            msg = intParam
            opt = intOption
        End If

        ' The debug labels show the separator, LP and bottle readings on every call; a new phase
        ' resets them to an ellipsis.
        fMain.lblDbg.Text = "Sep=" & Io_strConvert(ADCVAL.P2_SEPARATORE)
        fMain.lblCount.Text = "Lp=" & Io_strConvert(ADCVAL.P1_LP)
        fMain.lblDbg1.Text = "Pb=" & Io_strConvert(ADCVAL.P3_BOMBOLA)

        ' Logs every message except the once-per-second tick.
        If msg > -1 AndAlso msg <> IOMSG.ORARIO1SEC Then
            io_DebugString("     !wAutom MSG: " & msg.ToString)
        End If

        ' A new phase from the library: its id arrives in opt and decides the next state.
        If msg = IOMSG.FASE_START Then
            id = opt
            app_GetProcPhase_RemoteAssistance(id)

            ' Any progress bar of the previous phase is reset.
            If gblnPrgBarView Then
                app_ProgressBar(False, PROGRESSTYP.SETUP, 0, 100)
            End If

            io_DebugString("       *wAutom PHA: " & id.ToString)
            ' Reads library string 0 into gstrMsgFromDll for the debug label.
            io_GetString(0, gstrMsgFromDll)

            fMain.lblDbgString.Text = gstrMsgFromDll

            fMain.lblDbg.Text = lng_Gets(IDS.punct_ELLIPSIS)
            fMain.lblCount.Text = lng_Gets(IDS.punct_ELLIPSIS)
            fMain.lblDbg1.Text = lng_Gets(IDS.punct_ELLIPSIS)
            fMain.lblDbg2.Text = lng_Gets(IDS.punct_ELLIPSIS)

            ' The value-entry phase resets all choices, reloads the last values into the fields
            ' and waits for the user.
            If id = FSID.AUTOMATIC_ENTER_VALUE Then
                app_PageSign("A00")


                gblnAutomaticSkipToVacuum = False
                gblnAutomaticGoHoseFlush = False
                intSts = STS.USEROPTION_WAITUSER

                ' Every entry starts unselected with no amount; the defaults below then fill the
                ' amounts.
                For uItem = 0 To uCarica.Length - 1
                    uCarica(uItem).v = -1
                    uCarica(uItem).sel = False
                Next

                ' STARTPROCEDURE sets blnRealFirstTime, so the first value phase of a run takes
                ' the refrigerant from p2bombola times 1000 and the vacuum time from
                ' ctrlv_tempovuoto. Later phases read the values OK stored in p2bombola and
                ' p1peso_tempo_vuoto, which are already in stored units, so no scaling is applied.
                If blnRealFirstTime Then
                    sng = gauDat(IDDATI.p2bombola).s * 1000
                    sng1 = gauDat(IDDATI.ctrlv_tempovuoto).s
                    blnRealFirstTime = False
                Else
                    sng = gauDat(IDDATI.p2bombola).s
                    sng1 = gauDat(IDDATI.p1peso_tempo_vuoto).s
                End If


                uCarica(IDVALAUTOMATICA.REF).v = sng
                gCtl.Ctl(CTL.TXTREF).ctl.Text = app_ValVideo(DIMENSION.PESO, sng)


                ' The same p3_portata value prefills the oil 2 field when gblnOilType is set, and
                ' the oil 1 field otherwise.
                If gblnOilType Then
                    sng = gauDat(IDDATI.p3_portata).s  'gblnOilType = a OLIOPOE:
                    uCarica(IDVALAUTOMATICA.OILPOE).v = sng
                    gCtl.Ctl(CTL.TXTOILEPOE).ctl.Text = app_ValVideo(DIMENSION.CAPACITA, sng)
                Else
                    ' a OLIOCANDENSATORE (o NESSUNO):
                    sng = gauDat(IDDATI.p3_portata).s
                    uCarica(IDVALAUTOMATICA.OILE).v = sng
                    gCtl.Ctl(CTL.TXTOILE).ctl.Text = app_ValVideo(DIMENSION.CAPACITA, sng)
                End If

                sng = gauDat(IDDATI.p4_pesoOlio).s

                uCarica(IDVALAUTOMATICA.DYE).v = sng
                gCtl.Ctl(CTL.TXTDYE).ctl.Text = app_ValVideo(DIMENSION.CAPACITA, sng)

                uCarica(IDVALAUTOMATICA.VUO).v = sng1
                ' Vacuum minutes are shown as a whole number padded to two characters, so 7
                ' becomes "7 "; OK trims the trailing space off again.
                gCtl.Ctl(CTL.TXTVUOTO).ctl.Text = CStr(CInt(sng1)).PadRight(2, " "c)


                ' Refrigerant starts selected; the REF and VAC buttons are painted as selected
                ' further below.
                uCarica(IDVALAUTOMATICA.REF).sel = True


                blnEditOn = False
                intEditOn = -1

                ' Gives every option button its start colors. With LP disabled, the HP and LP
                ' captions are blanked. A disabled dye option is painted in the background color
                ' with no caption.
                For uItem = 0 To intNumVoci
                    Select Case uItem
                        Case CTL.BTN_HP, CTL.BTN_LP
                            gCtl.Ctl(uItem).ctl.ForeColor = Color.Black
                            gCtl.Ctl(uItem).ctl.BackColor = gColBackButton

                            If gblnDisableLPButton Then
                                gCtl.Ctl(uItem).ctl.Text = ""

                            End If
                        Case CTL.BTN_HPLP, CTL.BTN_REFR, CTL.BTN_VAC
                            gCtl.Ctl(uItem).ctl.ForeColor = Color.Black
                            gCtl.Ctl(uItem).ctl.BackColor = gColBackButton
                        Case CTL.BTN_DYE
                            If gblnDyeEnabled Then
                                gCtl.Ctl(uItem).ctl.ForeColor = Color.Black
                                gCtl.Ctl(uItem).ctl.BackColor = Color.Yellow
                            Else
                                gCtl.Ctl(uItem).ctl.ForeColor = gColBackground
                                gCtl.Ctl(uItem).ctl.BackColor = gColBackground

                                gCtl.Ctl(uItem).ctl.Text = ""
                            End If
                        Case CTL.BTN_OIL
                            gCtl.Ctl(uItem).ctl.ForeColor = Color.Black
                            gCtl.Ctl(uItem).ctl.BackColor = Color.White
                        Case CTL.BTN_OILPOE
                            gCtl.Ctl(uItem).ctl.ForeColor = Color.Black
                            gCtl.Ctl(uItem).ctl.BackColor = Color.Green
                    End Select
                    gCtl.Ctl(uItem).ctl.Visible = True
                    gCtl.Ctl(uItem).ctl.Enabled = True
                Next

                For uItem = 8 To (8 + intNumVoci)
                    gCtl.Ctl(uItem).ctl.Visible = True
                    gCtl.Ctl(uItem).ctl.Enabled = True
                Next


                ' Disabled options stay visible but are not enabled, so the Enabled check in the
                ' option handler ignores presses on the dye and oil buttons.
                If Not gblnDyeEnabled Then
                    gCtl.Ctl(CTL.BTN_DYE).ctl.Enabled = False
                    gCtl.Ctl(CTL.PIC_DYE).ctl.Enabled = False

                End If

                ' With the LP button disabled, HP and LP are locked and the mode is fixed to HP+LP
                ' (2), already selected.
                If gblnDisableLPButton Then
                    gCtl.Ctl(CTL.BTN_LP).ctl.Enabled = False
                    gCtl.Ctl(CTL.PIC_LP).ctl.Enabled = False

                    gCtl.Ctl(CTL.BTN_HP).ctl.Enabled = False
                    gCtl.Ctl(CTL.PIC_HP).ctl.Enabled = False

                    uCarica(IDVALAUTOMATICA.MODE).sel = True
                    uCarica(IDVALAUTOMATICA.MODE).v = 2

                    gCtl.Ctl(CTL.BTN_HPLP).ctl.ForeColor = Color.White
                    gCtl.Ctl(CTL.BTN_HPLP).ctl.BackColor = gColBackButton


                End If


                ' The oil buttons are disabled only when neither oil input is enabled and manual
                ' oil/dye is off.
                If Not gblnOilInEnable And Not gblnOilIn2Enable And Not gblnManualOilDye Then
                    gCtl.Ctl(CTL.BTN_OIL).ctl.Enabled = False
                    gCtl.Ctl(CTL.PIC_OIL).ctl.Enabled = False

                    gCtl.Ctl(CTL.BTN_OILPOE).ctl.Enabled = False
                    gCtl.Ctl(CTL.PIC_OILPOE).ctl.Enabled = False

                End If

                ' The USA market or SAE mode hides the dye option and both oil options.
                If gidMarket = GMARKET.USA Or gblnSAE Then
                    gCtl.Ctl(CTL.BTN_DYE).ctl.Visible = False
                    gCtl.Ctl(CTL.PIC_DYE).ctl.Visible = False

                    gCtl.Ctl(CTL.BTN_OIL).ctl.Visible = False
                    gCtl.Ctl(CTL.PIC_OIL).ctl.Visible = False

                    gCtl.Ctl(CTL.BTN_OILPOE).ctl.Visible = False
                    gCtl.Ctl(CTL.PIC_OILPOE).ctl.Visible = False
                End If

                ' A selected vehicle record overrides the refrigerant amount with its seventh
                ' entry when that entry is not empty; the string is converted implicitly to
                ' Single.
                If (gblnDbAutoSelected Or gblnDbPersonalSelected) AndAlso gastrCliente(6) <> "" Then

                    sng = gastrCliente(6)
                    uCarica(IDVALAUTOMATICA.REF).v = sng
                    gCtl.Ctl(CTL.TXTREF).ctl.Text = app_ValVideo(DIMENSION.PESO, sng)

                End If


                gCtl.Ctl(CTL.TXTREF).ctl.Visible = True
                gCtl.Ctl(CTL.LBLREFUDM).ctl.Visible = True

                gCtl.Ctl(CTL.BTN_REFR).ctl.ForeColor = Color.White
                gCtl.Ctl(CTL.BTN_REFR).ctl.BackColor = gColBackButtonSelected

                gCtl.Ctl(CTL.TXTVUOTO).ctl.Visible = True
                gCtl.Ctl(CTL.LBLVUOTOUDM).ctl.Visible = True

                gCtl.Ctl(CTL.BTN_VAC).ctl.ForeColor = Color.White
                gCtl.Ctl(CTL.BTN_VAC).ctl.BackColor = gColBackButtonSelected

                gCtl.Ctl(CTL.BTNESC).ctl.Visible = True
                gCtl.Ctl(CTL.BTNOK).ctl.Visible = True
                gCtl.Ctl(CTL.LBLTEXTINFO).ctl.Visible = True

                ' VW sets the default mode to HP (0) and highlights HP.
                If gUnitConfiguration = UNITCONFIGRATION.VW Then
                    gCtl.Ctl(CTL.BTN_LP).ctl.ForeColor = Color.Black
                    gCtl.Ctl(CTL.BTN_LP).ctl.BackColor = gColBackground
                    gCtl.Ctl(CTL.BTN_HPLP).ctl.ForeColor = Color.Black
                    gCtl.Ctl(CTL.BTN_HPLP).ctl.BackColor = gColBackground

                    gCtl.Ctl(CTL.BTN_HP).ctl.ForeColor = Color.White
                    gCtl.Ctl(CTL.BTN_HP).ctl.BackColor = gColBackButtonSelected

                    uCarica(IDVALAUTOMATICA.MODE).v = 0
                    uCarica(IDVALAUTOMATICA.MODE).sel = True

                End If


                ' Tesla disables HP and LP, shows "---" on them and fixes the mode to HP+LP (2).
                ' The key handler also ignores HP and LP presses for this configuration.
                If gUnitConfiguration = UNITCONFIGRATION.TESLA Then
                    gCtl.Ctl(CTL.BTN_HP).ctl.Enabled = False
                    gCtl.Ctl(CTL.BTN_HP).ctl.Text = "---"


                    gCtl.Ctl(CTL.BTN_LP).ctl.Enabled = False
                    gCtl.Ctl(CTL.BTN_LP).ctl.Text = "---"

                    gCtl.Ctl(CTL.BTN_HPLP).ctl.ForeColor = Color.White
                    gCtl.Ctl(CTL.BTN_HPLP).ctl.BackColor = gColBackButtonSelected

                    uCarica(IDVALAUTOMATICA.MODE).v = 2
                    uCarica(IDVALAUTOMATICA.MODE).sel = True


                End If

            ElseIf id = FSID.AUTOMATIC_PROCEDURE_START Then
                ' A procedure-start phase moves straight to the final layout.
                intSts = STS.LAYOUTFINALE

            ElseIf id = FSID.AUTOMATIC_SKIP_TO_VACUUM Then
                ' Skipping to vacuum zeroes the recovered refrigerant and oil totals before the
                ' final layout.
                gblnAutomaticSkipToVacuum = True
                gsngRefrigeranteRecuperato = 0
                gsngOlioRecuperato = 0

                intSts = STS.LAYOUTFINALE
            ElseIf id = FSID.AUTOMATIC_GO_HOSEFLUSH Then
                ' The hose-flush request is only flagged for other code, and the screen then
                ' closes through the final layout.
                gblnAutomaticGoHoseFlush = True

                intSts = STS.LAYOUTFINALE

            Else
                ' Unknown phase: the page sign is "?" followed by the numeric id padded with "?"
                ' to three characters, so id 7 gives "?7??", and the title shows the id.
                str = "?" & CStr(id).PadRight(3, "?"c)
                app_PageSign(str)

                gCtl.Ctl(CTL.LBLTITLE).ctl.Text = id.ToString
                gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True

            End If
        End If

        ' The library announces a total time in opt. It is kept as text and used as the maximum of
        ' the progress bar.
        If msg = IOMSG.INTERVALTIME Then
            gstrTTime = CStr(opt)
            fMain.lblDbg2.Text = gstrTTime

            app_ProgressBar(True, PROGRESSTYP.SETUP, 0, opt)
        End If

        ' Every second the label shows elapsed/total, so opt 30 with a total of 120 shows
        ' "30/120", and the bar moves.
        If msg = IOMSG.ORARIO1SEC Then
            If gblnPrgBarView Then
                fMain.lblDbg2.Text = CStr(opt) & "/" & gstrTTime

                app_ProgressBar(True, PROGRESSTYP.VALUE, opt, 100)
            End If
        End If


        ' The bottle reading is repainted only when it differs from the last painted value;
        ' setting gsngPressureSeparatorPrec to -9999 forces the next repaint.
        If gblnViewSeparator And blnViewSeparatorOn Then
            If gsngPressureSeparatorPrec <> gauAdc(ADCVAL.P3_BOMBOLA).s Then
                gsngPressureSeparatorPrec = gauAdc(ADCVAL.P3_BOMBOLA).s
                strVal = app_ValVideo(DIMENSION.PRESSIONE, gauAdc(ADCVAL.P3_BOMBOLA).s)
                app_PaintPressureSeparator(intXseparatore, 199, GMODEDRAW.FONDOTESTO, strVal)
            End If
        End If

        ' The value label shows the changing quantity. Oil and dye use capacity units; gas also
        ' records the loaded refrigerant weight and shows it rounded to the PESOK05 format.
        If msg = IOMSG.DATVALUECHANGED Then
            Select Case intStsValue


                Case STSVALUE.DATA_CHANGE_OIL

                    strVal = app_ValVideo(DIMENSION.CAPACITA, gauDat(IDDATI.p2bombola).s)


                Case STSVALUE.DATA_CHANGE_DYE
                    strVal = app_ValVideo(DIMENSION.CAPACITA, gauDat(IDDATI.p2bombola).s)

                Case STSVALUE.DATA_CHANGE_GAS
                    gsngRefrigeranteCaricato = gauDat(IDDATI.p2bombola).s

                    strVal = app_ValVideo(DIMENSION.PESOK05, gsngRefrigeranteCaricato)


            End Select
            ' A failed label update is only logged.
            Try

                gCtl.Ctl(CTL.LBLVAL).ctl.Text = strVal

            Catch ex As Exception
                io_DebugString("------- IOMSG.DATVALUECHANGED [wCarica_Automa()]")

            End Try

        End If

        ' An option of 2 or more stores that abort id and marks a program abort, unless the user
        ' already aborted. Either way the final layout follows.
        If msg = IOMSG.PROCEDURECOMPLETE Then
            If opt >= 2 Then
                gblnAbortProcId = opt
                If Not gblnAbortUser Then
                    gblnAbortProc = True
                End If
            End If

            intSts = STS.LAYOUTFINALE
        End If

        ' Errors and warnings carry button flags in the upper 16 bits and a code in the lower 16.
        ' For example, opt = &H10001 gives g = SHOWOK and opt = 1: OK is shown, ESC is hidden, and
        ' a warning would ask for the leak-test time.
        If msg = IOMSG._ERROR Or msg = IOMSG._WARNING Then
            Dim g As Integer

            g = (opt And &HFFFF0000)
            opt = (opt And &HFFFF)

            If (g And IOOPT.SHOWCANCEL) Then

                gCtl.Ctl(CTL.BTNESC).ctl.Visible = True
            Else
                gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
            End If
            If (g And IOOPT.SHOWOK) Then

                gCtl.Ctl(CTL.BTNOK).ctl.Visible = True
            Else
                gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
            End If


        End If
        '-------------------------------------------------
        '_WARNING:
        '-------------------------------------------------
        If msg = IOMSG._WARNING Then

            ' Each warning opens a box and waits in its own state for OK or ESC.
            Select Case opt
                Case IOWARNINGOPT.CHECKOILTYPE

                    ' SAE asks a yes/no question about POE oil; other setups recommend a hose
                    ' flush, with OK to run it and ESC to skip it.
                    If gblnSAE Then
                        str = ControlChars.Lf &
                        lng_Gets(IDS.Charging_a_hybrid_system_that_uses_POE_oil) & ControlChars.Lf &
                        lng_Gets(IDS.Ok_Si_Esc_No)

                    Else
                        str = ControlChars.Lf &
                        lng_Gets(IDS.You_select_OIL_2_for_for_this_charge_procedure_EXCLAMATION) & ControlChars.Lf &
                        lng_Gets(IDS.It_is_raccomanded_to_perform_hose_flush_before_start_the_charge) & ControlChars.Lf &
                        lng_Gets(IDS.Press_OK_run_hose_flush_Press_ESC_skip_hose_flush)

                    End If

                    app_MsgBox(True, MSGBOXTYP.ALARM, str)

                    intSts = STS.EWID_WAITUSER
                Case IOWARNINGOPT.SHOW_INTERVALTIMETEXT
                    '- Richiesta Inserimento VALORE:

                    Dim tt As Single = 0
                    Dim vv As Single = 0

                    ' Reads the current leak-test time from library value 113 to prefill the input
                    ' box.
                    io_GetData(TYPEDATA.VALUE, 113, tt, vv)

                    str = lng_Gets(IDS.Insert_Leak_Test_time) & ControlChars.Lf &
                                       "(" & lng_Gets(IDS.minuti) & ")" & ControlChars.Lf &
                    lng_Gets(IDS.Premere_OK_per_continuare)
                    ' Numeric input box with the length argument 3. Its text box txtMobInput is
                    ' read back in EWID_WAITUSER_INSERT_TIME.
                    app_InputBox(True, INPUTBOXTYP.NUMERIC, str, 3)

                    txtMobInput.Text = tt.ToString

                    intSts = STS.EWID_WAITUSER_INSERT_TIME


            End Select

        End If
        ' Each pass runs one state. A step that sets blnInterno continues at once with the new
        ' state and a cleared key; any other step ends the call, and the next key or message
        ' resumes from intSts.
        While True
            blnInterno = False


            ' Lets pending window messages run between steps.
            Application.DoEvents()


            If intSts <> hr Then
                hr = intSts
                io_DebugString("   #wAutom STS: " & intSts.ToString)
            End If

            Select Case intSts
                Case STS.init
                    ' init removes the previous page's controls from fMain, then the loop
                    ' continues into LAYOUT.
                    app_TogliControlli(fMain)

                    blnInterno = True
                    intSts = STS.LAYOUT
                Case STS.LAYOUT
                    CtlSetup()


                    ' The page change is marked complete once the new controls exist.
                    gblnOnChangePag = False

                    blnInterno = True
                    intSts = STS.STARTPROCEDURE
                ' Resets the loaded refrigerant and the first-entry flag, then starts the
                ' automatic procedure in the library. The call ends here and the next step waits
                ' for PROCEDURESTART.
                Case STS.STARTPROCEDURE
                    gsngRefrigeranteCaricato = 0

                    blnRealFirstTime = True
                    intSts = STS.RUNPROCEDURE

                    io_GoProcedure(IOPROC.AUTOMATIC)

                Case STS.RUNPROCEDURE
                    If msg = IOMSG.PROCEDURESTART Then

                        intSts = STS.WAITPHASE
                    End If
                ' WAITPHASE does nothing itself; the next FASE_START or PROCEDURECOMPLETE message
                ' sets the state before the loop runs.
                Case STS.WAITPHASE
                Case STS.USEROPTION_WAITUSER


                    ' Only control indexes up to BTNOK count as keys here. While a message box is
                    ' open, a key only closes it.
                    If intKeyPad > -1 And intKeyPad <= CTL.BTNOK Then

                        If gblnMsgBoxView Then
                            app_MsgBox()
                            Exit Sub
                        End If
                        Select Case intKeyPad
                            Case CTL.BTN_HP, CTL.BTN_LP, CTL.BTN_HPLP


                                ' Mode buttons are ignored while a field is open. HP and LP
                                ' presses are also ignored when LP is disabled or on Tesla. The
                                ' pressed button is highlighted and the other mode buttons are
                                ' reset.
                                If Not blnEditOn Then
                                    If gblnDisableLPButton AndAlso (intKeyPad = CTL.BTN_LP Or _
                                        intKeyPad = CTL.BTN_HP) Then
                                        Exit Sub
                                    End If

                                    If gUnitConfiguration = UNITCONFIGRATION.TESLA AndAlso _
                                    (intKeyPad = CTL.BTN_LP Or intKeyPad = CTL.BTN_HP) Then
                                        Exit Sub
                                    End If

                                    uCarica(IDVALAUTOMATICA.MODE).sel = True

                                    gCtl.Ctl(intKeyPad).ctl.ForeColor = Color.White
                                    gCtl.Ctl(intKeyPad).ctl.BackColor = gColBackButtonSelected

                                    Select Case intKeyPad
                                        Case CTL.BTN_HP

                                            uCarica(IDVALAUTOMATICA.MODE).v = 0

                                            uItem = CTL.BTN_LP
                                            gCtl.Ctl(uItem).ctl.ForeColor = Color.Black
                                            gCtl.Ctl(uItem).ctl.BackColor = gColBackButton
                                            uItem = CTL.BTN_HPLP
                                            gCtl.Ctl(uItem).ctl.ForeColor = Color.Black
                                            gCtl.Ctl(uItem).ctl.BackColor = gColBackButton

                                        ' LP mode (1) cannot carry oil or dye. Their buttons get
                                        ' their idle colors back, they are deselected, and their
                                        ' fields and unit labels are hidden.
                                        Case CTL.BTN_LP
                                            uCarica(IDVALAUTOMATICA.MODE).v = 1

                                            uItem = CTL.BTN_HP
                                            gCtl.Ctl(uItem).ctl.ForeColor = Color.Black
                                            gCtl.Ctl(uItem).ctl.BackColor = gColBackButton
                                            uItem = CTL.BTN_HPLP
                                            gCtl.Ctl(uItem).ctl.ForeColor = Color.Black
                                            gCtl.Ctl(uItem).ctl.BackColor = gColBackButton

                                            If gblnDyeEnabled Then
                                                uItem = CTL.BTN_DYE
                                                gCtl.Ctl(uItem).ctl.ForeColor = Color.Black
                                                gCtl.Ctl(uItem).ctl.BackColor = Color.Yellow
                                            End If

                                            uItem = CTL.BTN_OIL
                                            gCtl.Ctl(uItem).ctl.ForeColor = Color.Black
                                            gCtl.Ctl(uItem).ctl.BackColor = Color.White

                                            uItem = CTL.BTN_OILPOE
                                            gCtl.Ctl(uItem).ctl.ForeColor = Color.Black
                                            gCtl.Ctl(uItem).ctl.BackColor = Color.Green

                                            uCarica(IDVALAUTOMATICA.OILE).sel = False
                                            uCarica(IDVALAUTOMATICA.DYE).sel = False
                                            uCarica(IDVALAUTOMATICA.OILPOE).sel = False

                                            'Cancello eventuali valori presenti:
                                            uItem = CTL.TXTOILE
                                            gCtl.Ctl(uItem).ctl.Visible = False
                                            gCtl.Ctl(uItem + 1).ctl.Visible = False


                                            uItem = CTL.TXTDYE
                                            gCtl.Ctl(uItem).ctl.Visible = False
                                            gCtl.Ctl(uItem + 1).ctl.Visible = False


                                            uItem = CTL.TXTOILEPOE
                                            gCtl.Ctl(uItem).ctl.Visible = False
                                            gCtl.Ctl(uItem + 1).ctl.Visible = False

                                        Case CTL.BTN_HPLP
                                            ' HP+LP is code 2; oil and dye choices are kept.
                                            uCarica(IDVALAUTOMATICA.MODE).v = 2

                                            uItem = CTL.BTN_HP
                                            gCtl.Ctl(uItem).ctl.ForeColor = Color.Black
                                            gCtl.Ctl(uItem).ctl.BackColor = gColBackButton
                                            uItem = CTL.BTN_LP
                                            gCtl.Ctl(uItem).ctl.ForeColor = Color.Black
                                            gCtl.Ctl(uItem).ctl.BackColor = gColBackButton
                                    End Select

                                End If


                            ' Maps the pressed option button to its input field (uCtl) and its
                            ' uCarica entry (uCol).
                            Case CTL.BTN_REFR, CTL.BTN_OIL, CTL.BTN_OILPOE, CTL.BTN_DYE, CTL.BTN_VAC
                                If Not blnEditOn Then
                                    Select Case intKeyPad
                                        Case CTL.BTN_DYE
                                            uCtl = CTL.TXTDYE
                                            uCol = IDVALAUTOMATICA.DYE

                                        Case CTL.BTN_REFR
                                            uCtl = CTL.TXTREF
                                            uCol = IDVALAUTOMATICA.REF

                                        Case CTL.BTN_VAC
                                            uCtl = CTL.TXTVUOTO
                                            uCol = IDVALAUTOMATICA.VUO

                                        Case CTL.BTN_OIL
                                            uCtl = CTL.TXTOILE
                                            uCol = IDVALAUTOMATICA.OILE

                                        Case CTL.BTN_OILPOE
                                            uCtl = CTL.TXTOILEPOE
                                            uCol = IDVALAUTOMATICA.OILPOE
                                    End Select


                                    ' A disabled button, such as dye when it is not enabled, ends
                                    ' the call with no action.
                                    If Not gCtl.Ctl(intKeyPad).ctl.Enabled Then
                                        Exit Sub

                                    End If
                                    ' With LP mode (1), oil and dye are refused with a one-second
                                    ' message.
                                    If uCarica(IDVALAUTOMATICA.MODE).v = 1 AndAlso _
                                    (uCtl = CTL.TXTDYE Or uCtl = CTL.TXTOILE Or uCtl = CTL.TXTOILEPOE) Then
                                        app_MsgBox(True, 1, lng_Gets(IDS.LP_selezionato) & ControlChars.Lf & lng_Gets(IDS.Olio) & ", " & lng_Gets(IDS.Tracciante_non_abilitato), 1000)

                                        Exit Sub
                                    End If
                                    ' And binds before Or, so this reads (dye not enabled and dye
                                    ' pressed) or (manual oil/dye and dye pressed). These toggle
                                    ' branches select without an amount and open no field: v
                                    ' becomes 1 on select and -1 on deselect.
                                    If Not gblnDyeEnabled And uCtl = CTL.TXTDYE Or gblnManualOilDye And uCtl = CTL.TXTDYE Then
                                        If Not uCarica(uCol).sel Then
                                            uCarica(uCol).sel = True

                                            gCtl.Ctl(intKeyPad).ctl.ForeColor = Color.White
                                            gCtl.Ctl(intKeyPad).ctl.BackColor = gColBackButtonSelected
                                            uCarica(uCol).v = 1
                                        Else
                                            uCarica(uCol).sel = False

                                            gCtl.Ctl(intKeyPad).ctl.ForeColor = Color.Black
                                            gCtl.Ctl(intKeyPad).ctl.BackColor = Color.Yellow
                                            uCarica(uCol).v = -1
                                        End If
                                    ElseIf Not gblnOilInEnable And uCtl = CTL.TXTOILE Or gblnManualOilDye And uCtl = CTL.TXTOILE Then
                                        'OILE
                                        If Not uCarica(uCol).sel Then
                                            ' Selecting oil 1 as a toggle deselects oil 2, so only
                                            ' one oil type stays selected; the oil 2 branch below
                                            ' does the reverse.
                                            uCarica(uCol).sel = True

                                            gCtl.Ctl(intKeyPad).ctl.ForeColor = Color.White
                                            gCtl.Ctl(intKeyPad).ctl.BackColor = gColBackButtonSelected
                                            uCarica(uCol).v = 1
                                            'Cancello eventuali valori presenti:

                                            uCarica(IDVALAUTOMATICA.OILPOE).sel = False

                                            gCtl.Ctl(CTL.BTN_OILPOE).ctl.ForeColor = Color.Black
                                            gCtl.Ctl(CTL.BTN_OILPOE).ctl.BackColor = Color.Green
                                            uCarica(IDVALAUTOMATICA.OILPOE).v = -1


                                        Else
                                            uCarica(uCol).sel = False

                                            gCtl.Ctl(intKeyPad).ctl.ForeColor = Color.Black
                                            gCtl.Ctl(intKeyPad).ctl.BackColor = Color.White
                                            uCarica(uCol).v = -1
                                        End If
                                    ElseIf Not gblnOilIn2Enable And uCtl = CTL.TXTOILEPOE Or gblnManualOilDye And uCtl = CTL.TXTOILEPOE Then
                                        If Not uCarica(uCol).sel Then
                                            uCarica(uCol).sel = True

                                            gCtl.Ctl(intKeyPad).ctl.ForeColor = Color.White
                                            gCtl.Ctl(intKeyPad).ctl.BackColor = gColBackButtonSelected
                                            uCarica(uCol).v = 1

                                            'Cancello eventuali valori presenti:
                                            uCarica(IDVALAUTOMATICA.OILE).sel = False

                                            gCtl.Ctl(CTL.BTN_OIL).ctl.ForeColor = Color.Black
                                            gCtl.Ctl(CTL.BTN_OIL).ctl.BackColor = Color.White
                                            uCarica(IDVALAUTOMATICA.OILE).v = -1

                                        Else
                                            uCarica(uCol).sel = False

                                            gCtl.Ctl(intKeyPad).ctl.ForeColor = Color.Black
                                            gCtl.Ctl(intKeyPad).ctl.BackColor = Color.Green
                                            uCarica(uCol).v = -1
                                        End If

                                    Else

                                        ' Refrigerant and vacuum always open their field for
                                        ' typing. OK and ESC are hidden while editing, and the OK
                                        ' and ESC keys then commit or cancel the field.
                                        If intKeyPad = CTL.BTN_REFR Or intKeyPad = CTL.BTN_VAC Then
                                            intEditOn = uCtl
                                            blnEditOn = True

                                            gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                                            gCtl.Ctl(CTL.BTNESC).ctl.Visible = False

                                            gCtl.Ctl(uCtl).ctl.Enabled = True
                                            gCtl.Ctl(uCtl).ctl.Focus()

                                        ElseIf intKeyPad = CTL.BTN_DYE And Not gblnDyeEnabled Then
                                            'disabilitato:
                                            gCtl.Ctl(CTL.TXTDYE).ctl.Visible = False
                                            gCtl.Ctl(CTL.TXTDYE + 1).ctl.Visible = False

                                        ElseIf (intKeyPad = CTL.BTN_DYE Or intKeyPad = CTL.BTN_OIL Or intKeyPad = CTL.BTN_OILPOE) _
                                        AndAlso Not gblnManualOilDye Then
                                            ' With automatic dosing, the first press opens the field for an amount
                                            ' and the second press deselects it and hides it.
                                            If Not uCarica(uCol).sel Then
                                                blnShow = True
                                                intEditOn = uCtl
                                                blnEditOn = True
                                                gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                                                gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                                            Else
                                                intEditOn = -1
                                                blnEditOn = False
                                                blnShow = False
                                                uCarica(uCol).sel = False

                                                gCtl.Ctl(CTL.BTNOK).ctl.Visible = True
                                                gCtl.Ctl(CTL.BTNESC).ctl.Visible = True
                                            End If

                                            ' The field uCtl and its unit label uCtl + 1 follow
                                            ' blnShow together.
                                            gCtl.Ctl(uCtl).ctl.Visible = blnShow
                                            gCtl.Ctl(uCtl).ctl.Enabled = blnShow

                                            gCtl.Ctl(uCtl + 1).ctl.Visible = blnShow
                                            gCtl.Ctl(uCtl).ctl.Enabled = blnShow

                                            If blnShow Then
                                                gCtl.Ctl(uCtl).ctl.Focus()
                                                ' Opening one oil field hides and deselects the
                                                ' other oil, so at most one oil type is selected.
                                                If intKeyPad = CTL.BTN_OIL Then
                                                    'disabilitato:
                                                    gCtl.Ctl(CTL.TXTOILEPOE).ctl.Visible = False
                                                    gCtl.Ctl(CTL.TXTOILEPOE + 1).ctl.Visible = False

                                                    uCarica(IDVALAUTOMATICA.OILPOE).sel = False


                                                    gCtl.Ctl(CTL.BTN_OILPOE).ctl.ForeColor = Color.Black
                                                    gCtl.Ctl(CTL.BTN_OILPOE).ctl.BackColor = Color.Green


                                                ElseIf intKeyPad = CTL.BTN_OILPOE Then
                                                    'disabilitato:

                                                    gCtl.Ctl(CTL.TXTOILE).ctl.Visible = False
                                                    gCtl.Ctl(CTL.TXTOILE + 1).ctl.Visible = False

                                                    uCarica(IDVALAUTOMATICA.OILE).sel = False


                                                    gCtl.Ctl(CTL.BTN_OIL).ctl.ForeColor = Color.Black
                                                    gCtl.Ctl(CTL.BTN_OIL).ctl.BackColor = Color.White

                                                End If

                                            Else
                                                ' Deselecting restores the button's idle color:
                                                ' yellow for dye, white for oil 1, green for oil 2.
                                                Dim colBtn As Color

                                                Select Case intKeyPad
                                                    Case CTL.BTN_DYE
                                                        colBtn = Color.Yellow
                                                    Case CTL.BTN_OIL
                                                        colBtn = Color.White

                                                    Case CTL.BTN_OILPOE
                                                        colBtn = Color.Green
                                                    Case Else
                                                        colBtn = gColBackground
                                                End Select
                                                gCtl.Ctl(intKeyPad).ctl.ForeColor = Color.Black
                                                gCtl.Ctl(intKeyPad).ctl.BackColor = colBtn
                                            End If
                                        End If
                                    End If
                                End If

                            Case CTL.BTNESC
                                ' Refrigerant and vacuum edits cannot be cancelled; ESC is ignored
                                ' until OK accepts a value.
                                If blnEditOn Then
                                    If intEditOn = CTL.TXTREF Then
                                        Exit Sub

                                    ElseIf intEditOn = CTL.TXTVUOTO Then
                                        Exit Sub

                                    Else
                                        ' Other fields are deselected, their button gets its idle
                                        ' color back, and the field and its unit label are hidden,
                                        ' because the local blnShow is still False in this branch.
                                        uItem = intEditOn

                                        Select Case intEditOn

                                            Case CTL.TXTDYE
                                                uCtl = CTL.BTN_DYE
                                                uCol = IDVALAUTOMATICA.DYE
                                                colBack = Color.Yellow
                                            Case CTL.TXTOILE
                                                uCtl = CTL.BTN_OIL
                                                uCol = IDVALAUTOMATICA.OILE
                                                colBack = Color.White
                                            Case CTL.TXTREF
                                                uCtl = CTL.BTN_REFR
                                                uCol = IDVALAUTOMATICA.REF
                                                colBack = gColBackground

                                            Case CTL.TXTVUOTO
                                                uCtl = CTL.BTN_VAC
                                                uCol = IDVALAUTOMATICA.VUO
                                                colBack = gColBackground

                                            Case CTL.TXTOILEPOE
                                                uCtl = CTL.BTN_OILPOE
                                                uCol = IDVALAUTOMATICA.OILPOE
                                                colBack = Color.Green
                                        End Select

                                        uCarica(uCol).sel = False

                                        gCtl.Ctl(uCtl).ctl.ForeColor = Color.Black
                                        gCtl.Ctl(uCtl).ctl.BackColor = colBack

                                        gCtl.Ctl(uItem).ctl.Visible = blnShow
                                        gCtl.Ctl(uItem + 1).ctl.Visible = blnShow

                                        blnEditOn = False

                                        gCtl.Ctl(CTL.BTNOK).ctl.Visible = True
                                        gCtl.Ctl(CTL.BTNESC).ctl.Visible = True


                                        intEditOn = -1

                                        gCtl.Ctl(CTL.BTNESC).ctl.Focus()
                                    End If

                                Else

                                    ' ESC outside editing answers the library with 2 and waits for
                                    ' its next phase.
                                    io_SetValue(IOTODLL.AD_USER, 2)
                                    intSts = STS.WAITPHASE
                                End If


                            Case CTL.BTNOK
                                ' OK while editing parses the open field and checks its limits. If
                                ' the value is accepted, the entry is marked selected and editing
                                ' ends.
                                If blnEditOn Then
                                    Dim t As String

                                    uItem = intEditOn

                                    Select Case intEditOn

                                        Case CTL.TXTDYE
                                            uCtl = CTL.BTN_DYE
                                            uCol = IDVALAUTOMATICA.DYE
                                        Case CTL.TXTOILE
                                            uCtl = CTL.BTN_OIL
                                            uCol = IDVALAUTOMATICA.OILE
                                        Case CTL.TXTREF
                                            uCtl = CTL.BTN_REFR
                                            uCol = IDVALAUTOMATICA.REF
                                        Case CTL.TXTVUOTO
                                            uCtl = CTL.BTN_VAC
                                            uCol = IDVALAUTOMATICA.VUO
                                        Case CTL.TXTOILEPOE
                                            uCtl = CTL.BTN_OILPOE
                                            uCol = IDVALAUTOMATICA.OILPOE
                                    End Select

                                    ' Trailing spaces can come from the padded vacuum text.
                                    str = gCtl.Ctl(intEditOn).ctl.Text.TrimEnd(" "c)
                                    If app_IsNumericString(str) Then
                                        ' Under EN metric, oil and dye amounts are rounded down to
                                        ' a last digit of 0 or 5: "2.37" becomes "2.35" and "2.34"
                                        ' becomes "2.30". The field then shows the rounded text.
                                        If uCol <> IDVALAUTOMATICA.REF And uCol <> IDVALAUTOMATICA.VUO And gidMetrica = GMETRICA.EN Then
                                            t = Right(str, 1)

                                            If CInt(t) >= 0 And CInt(t) <= 4 Then
                                                t = "0"
                                            Else
                                                t = "5"
                                            End If


                                            str = str.Remove(str.Length - 1, 1) & t
                                            gCtl.Ctl(intEditOn).ctl.Text = str
                                        End If
                                        sng = CSng(str)


                                        ' And binds before Or, so the refrigerant is converted
                                        ' only when SAE is off. Under EN metric, oil, dye and
                                        ' non-SAE refrigerant entries are converted from EN to EU
                                        ' weight.
                                        If uCol <> IDVALAUTOMATICA.VUO AndAlso gidMetrica = GMETRICA.EN AndAlso _
                                            (intEditOn = CTL.TXTOILE Or intEditOn = CTL.TXTDYE Or intEditOn = CTL.TXTOILEPOE _
                                         Or intEditOn = CTL.TXTREF And Not gblnSAE) Then

                                            sng = app_ValConvert(sng, DIMENSION.PESO, GMETRICA.EN, GMETRICA.EU)


                                        End If

                                        ' SAE refrigerant typed in kilos is stored times 1000, so
                                        ' 0.450 becomes 450.
                                        If intEditOn = CTL.TXTREF And gblnSAE Then
                                            uCarica(uCol).v = sng * 1000
                                        Else
                                            uCarica(uCol).v = sng
                                        End If

                                        If intEditOn <> CTL.TXTVUOTO Then

                                            Dim strOperatorErrore As String = Nothing

                                            ' Each field takes its limit from gauDat: refrigerant
                                            ' from p24 times 1000, oil 1 from p7, oil 2 from p8,
                                            ' dye from p9. The refrigerant message shows the limit
                                            ' in grams, or converted with an ounce label under EN
                                            ' metric.
                                            Select Case intEditOn
                                                Case CTL.TXTREF
                                                    sogliapeso = gauDat(IDDATI.p24_pbg_max).s * 1000

                                                    strOperatorErrore = lng_Gets(IDS.Not_enough_refrigerant) & ControlChars.Lf & _
                                                    lng_Gets(IDS.Max_Chargeable_Quantity_COLON) & " " _
                                                    & IIf(gidMetrica = GMETRICA.EU, CStr(CInt(sogliapeso)), CStr(CInt(app_ValConvert(sogliapeso, DIMENSION.PESO, GMETRICA.EU, GMETRICA.EN)))) _
                                                    & " " & IIf(gidMetrica = GMETRICA.EU, lng_Gets(IDS.gr), lng_Gets(IDS.oz))

                                                Case CTL.TXTOILE 'OLIO
                                                    sogliapeso = gauDat(IDDATI.p7_pbg_min_oil).s

                                                    strOperatorErrore = lng_Gets(IDS.Not_enough_oil) & ControlChars.Lf & lng_Gets(IDS.Controllo_olio_boccetto)

                                                Case CTL.TXTOILEPOE
                                                    sogliapeso = gauDat(IDDATI.p8_pbg_min_oilpoe).s

                                                    strOperatorErrore = lng_Gets(IDS.Not_enough_oil) & ControlChars.Lf & lng_Gets(IDS.Controllo_olio_boccetto)

                                                Case CTL.TXTDYE
                                                    sogliapeso = gauDat(IDDATI.p9_pbg_min_tracc).s


                                                    strOperatorErrore = lng_Gets(IDS.Not_enough_dye) & ControlChars.Lf & lng_Gets(IDS.Controllo_tracciante_boccetto)

                                            End Select

                                            ' Zero or negative entries skip the limit check. A
                                            ' stored value above the limit shows the message for
                                            ' 2.5 seconds and leaves the field open.
                                            If sng > 0 Then
                                                If uCarica(uCol).v > sogliapeso Then
                                                    '- se cosi è, apre il "comando" (finestra modale dove appare messaggio di peso minimo) e ritorna subito:


                                                    app_MsgBox(True, , strOperatorErrore, 2500)

                                                    ' On PSA units the not-enough-refrigerant text is
                                                    ' added once to the alarm list, followed by "#". The
                                                    ' alarm time is stamped as
                                                    ' year/month/day;hour:minute; with each part at
                                                    ' least two digits.
                                                    If gUnitConfiguration = UNITCONFIGRATION.PSA And intEditOn = CTL.TXTREF Then
                                                        If gstrMsgAlarm.IndexOf(lng_Gets(IDS.Not_enough_refrigerant)) < 0 Then
                                                            gstrMsgAlarm = gstrMsgAlarm & lng_Gets(IDS.Not_enough_refrigerant) & "#"
                                                            gstrDateAlarm = String.Format("{0:00}/{1:00}/{2:00}", Now.Year, Now.Month, Now.Day) & ";" & String.Format("{0:00}:{1:00}", Now.Hour, Now.Minute) & ";"

                                                        End If

                                                    End If
                                                    Exit Sub
                                                End If
                                            End If

                                        Else

                                            ' Vacuum minutes must lie in 5..180. An out-of-range
                                            ' entry is replaced with the nearer bound and the
                                            ' field stays open, so a second OK accepts it; typing
                                            ' 3 shows 5.
                                            If sng < 5 Then
                                                gCtl.Ctl(intEditOn).ctl.Text = (5).ToString
                                                Exit Sub

                                            ElseIf sng > 180 Then
                                                gCtl.Ctl(intEditOn).ctl.Text = (180).ToString
                                                Exit Sub
                                            End If
                                        End If


                                        ' Accepted: the entry is selected, its button highlighted,
                                        ' the bar buttons shown again and focus moved to OK.
                                        uCarica(uCol).sel = True
                                        gCtl.Ctl(uCtl).ctl.ForeColor = Color.White
                                        gCtl.Ctl(uCtl).ctl.BackColor = gColBackButtonSelected


                                        gCtl.Ctl(CTL.BTNOK).ctl.Visible = True
                                        gCtl.Ctl(CTL.BTNESC).ctl.Visible = True

                                        blnEditOn = False

                                        intEditOn = -1

                                        gCtl.Ctl(CTL.BTNOK).ctl.Focus()
                                    End If

                                Else
                                    ' OK outside editing needs a selected mode. Otherwise it asks
                                    ' for HP, LP or both, but stays silent when the LP button is
                                    ' disabled, where the mode is fixed.
                                    If uCarica(IDVALAUTOMATICA.MODE).sel Then

                                        Dim b As String = Nothing
                                        Dim sngMaxRef As Single

                                        ' The refrigerant amount is checked again against the same
                                        ' maximum before anything is written.
                                        sngMaxRef = gauDat(IDDATI.p24_pbg_max).s * 1000

                                        b = lng_Gets(IDS.Not_enough_refrigerant) & ControlChars.Lf & _
                                        lng_Gets(IDS.Max_Chargeable_Quantity_COLON) _
                                        & IIf(gidMetrica = GMETRICA.EU, CStr(CInt(sngMaxRef)), CStr(CInt(app_ValConvert(sngMaxRef, DIMENSION.PESO, GMETRICA.EU, GMETRICA.EN)))) _
                                        & " " & IIf(gidMetrica = GMETRICA.EU, lng_Gets(IDS.gr), lng_Gets(IDS.oz))


                                        If uCarica(IDVALAUTOMATICA.REF).v > 0 AndAlso uCarica(IDVALAUTOMATICA.REF).v > sngMaxRef Then

                                            app_MsgBox(True, , b, 2500)

                                            If gUnitConfiguration = UNITCONFIGRATION.PSA Then
                                                If gstrMsgAlarm.IndexOf(lng_Gets(IDS.Not_enough_refrigerant)) < 0 Then

                                                    gstrMsgAlarm = gstrMsgAlarm & lng_Gets(IDS.Not_enough_refrigerant) & "#"
                                                    gstrDateAlarm = String.Format("{0:00}/{1:00}/{2:00}", Now.Year, Now.Month, Now.Day) & ";" & String.Format("{0:00}:{1:00}", Now.Hour, Now.Minute) & ";"


                                                End If
                                            End If
                                            Exit Sub
                                        End If

                                        ' Results are handed over through gauDat: the mode code
                                        ' into ctrlv_tempovuoto, the refrigerant into p2bombola
                                        ' and the vacuum minutes into p1peso_tempo_vuoto. The next
                                        ' value phase reads these back.
                                        gauDat(IDDATI.ctrlv_tempovuoto).s = uCarica(IDVALAUTOMATICA.MODE).v
                                        gauDat(IDDATI.p2bombola).s = uCarica(IDVALAUTOMATICA.REF).v

                                        gauDat(IDDATI.p1peso_tempo_vuoto).s = uCarica(IDVALAUTOMATICA.VUO).v

                                        gsngTempoVuoto = gauDat(IDDATI.p1peso_tempo_vuoto).s

                                        ' The vacuum slot's a field is 1 only on MB units.
                                        If gUnitConfiguration = UNITCONFIGRATION.MB Then
                                            gauDat(IDDATI.p1peso_tempo_vuoto).a = 1
                                        Else
                                            gauDat(IDDATI.p1peso_tempo_vuoto).a = 0

                                        End If

                                        ' -1 marks dye or oil as not chosen. Selected amounts are
                                        ' stored as they are under EN metric, and otherwise go
                                        ' through the ml-to-gr conversion.
                                        gauDat(IDDATI.p4_pesoOlio).s = -1
                                        If uCarica(IDVALAUTOMATICA.DYE).sel Then
                                            If gidMetrica = GMETRICA.EN Then
                                                gauDat(IDDATI.p4_pesoOlio).s = uCarica(IDVALAUTOMATICA.DYE).v

                                            Else
                                                gauDat(IDDATI.p4_pesoOlio).s = app_Convert_GR_ML(uCarica(IDVALAUTOMATICA.DYE).v, CONVERSION_MLGR.ML2GR)

                                            End If

                                        End If

                                        gauDat(IDDATI.p3_portata).s = -1
                                        ' Oil 1 wins when both oils are selected. The chosen type
                                        ' (0 for oil 1, 1 for oil 2) is sent as library value 48
                                        ' and saved with two decimals in R1234YF_values.ini.
                                        If uCarica(IDVALAUTOMATICA.OILE).sel Then
                                            gblnOilType = False


                                            Dim sngOilType As Single = 0
                                            str = String.Format("{0:F2}", sngOilType)


                                            io_SetData(TYPEDATA.VALUE, 48, sngOilType)
                                            io_IniWriteValueString("R1234YF_values.ini", Nothing, IOSETUPVAL.bOilType.ToString(), str)


                                            If gidMetrica = GMETRICA.EN Then
                                                gauDat(IDDATI.p3_portata).s = uCarica(IDVALAUTOMATICA.OILE).v

                                            Else
                                                gauDat(IDDATI.p3_portata).s = app_Convert_GR_ML(uCarica(IDVALAUTOMATICA.OILE).v, CONVERSION_MLGR.ML2GR)

                                            End If


                                        ElseIf uCarica(IDVALAUTOMATICA.OILPOE).sel Then
                                            gblnOilType = True

                                            Dim sngOilType As Single = 1
                                            str = String.Format("{0:F2}", sngOilType)
                                            io_SetData(TYPEDATA.VALUE, 48, sngOilType)
                                            io_IniWriteValueString("R1234YF_values.ini", Nothing, IOSETUPVAL.bOilType.ToString(), str)

                                            If gidMetrica = GMETRICA.EN Then
                                                gauDat(IDDATI.p3_portata).s = uCarica(IDVALAUTOMATICA.OILPOE).v

                                            Else
                                                gauDat(IDDATI.p3_portata).s = app_Convert_GR_ML(uCarica(IDVALAUTOMATICA.OILPOE).v, CONVERSION_MLGR.ML2GR)

                                            End If

                                        End If

                                        ' With no oil chosen, a non-SAE run that is not LP-only is
                                        ' refused with a one-second message. Otherwise the library
                                        ' gets 1 and the screen waits for the next phase.
                                        If gauDat(IDDATI.p3_portata).s = -1 And Not gblnSAE AndAlso uCarica(IDVALAUTOMATICA.MODE).v <> 1 Then
                                            app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.Olio_1_o_Olio_2) & ControlChars.Lf & lng_Gets(IDS.Necessari), 1000)

                                        Else
                                            io_SetValue(IOTODLL.AD_USER, 1)


                                            intSts = STS.WAITPHASE

                                            ' The separator box goes at x 135 when manual oil or
                                            ' dye is chosen or oil 2 is selected, else at 107.
                                            ' -9999 makes the first real reading paint.
                                            If gblnViewSeparator Then
                                                gsngPressureSeparatorPrec = -9999
                                                If gblnManualOilDye And (uCarica(IDVALAUTOMATICA.OILE).sel Or uCarica(IDVALAUTOMATICA.DYE).sel) Or uCarica(IDVALAUTOMATICA.OILPOE).sel Then
                                                    intXseparatore = 135
                                                Else
                                                    intXseparatore = 107
                                                End If
                                                blnViewSeparatorOn = True
                                                app_PaintPressureSeparator(intXseparatore, 199, GMODEDRAW.FONDOTESTO, "...")

                                            End If
                                        End If
                                    Else

                                        If Not gblnDisableLPButton Then
                                            app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.HP_o_LP_o_HP_e_LP) & ControlChars.Lf & lng_Gets(IDS.Necessari), 1000)

                                        End If

                                    End If

                                End If

                        End Select

                    End If
                ' Only visible buttons count, so the warning flags decide whether OK or ESC can
                ' answer. OK sends 1, ESC sends 2, and the state returns to WAITPHASE.
                Case STS.EWID_WAITUSER
                    If intKeyPad > -1 And intKeyPad <= CTL.BTNOK Then

                        If gCtl.Ctl(intKeyPad).ctl.Visible Then
                            If gblnMsgBoxView Then
                                app_MsgBox()
                            End If

                            Select Case intKeyPad
                                Case CTL.BTNOK

                                    io_SetValue(IOTODLL.AD_USER, 1)

                                Case CTL.BTNESC

                                    io_SetValue(IOTODLL.AD_USER, 2)

                            End Select
                            intSts = STS.WAITPHASE

                        End If
                    End If
                ' Accepts a leak-test time of 1 to 120 minutes from the input box.
                Case STS.EWID_WAITUSER_INSERT_TIME

                    If intKeyPad > -1 And intKeyPad <= CTL.BTNOK Then
                        If gCtl.Ctl(intKeyPad).ctl.Visible Then

                            Select Case intKeyPad
                                Case CTL.BTNOK

                                    strVal = txtMobInput.Text
                                    If app_IsNumericString(strVal) Then
                                        qq = CSng(strVal)

                                        ' An out-of-range value is replaced by the bound in the
                                        ' box and must be confirmed again; typing 200 shows 120.
                                        If qq < 1 Then
                                            'set 1 min

                                            txtMobInput.Text = (1).ToString
                                            Exit Sub

                                        ElseIf qq > 120 Then
                                            'set 2h

                                            txtMobInput.Text = (120).ToString
                                            Exit Sub

                                        End If

                                        'ottimo: invio valore alla dll che passa alla procedura in esecuzione:

                                        io_SetData(TYPEDATA.VALUE, 51, qq, intVal)

                                        ' The time sent to library value 51 is also saved with two
                                        ' decimals in the ini file. The box is then closed and the
                                        ' library gets 1.
                                        io_IniWriteValueString("R1234YF_values.ini", Nothing, IOSETUPVAL.fTimeLeakTest_VDA.ToString(), String.Format("{0:F2}", qq))


                                        app_InputBox()
                                        io_SetValue(IOTODLL.AD_USER, 1)

                                        intSts = STS.WAITPHASE
                                    Else

                                        ' Non-numeric text is replaced by the library's current
                                        ' value 113.
                                        io_GetData(TYPEDATA.VALUE, 113, qq, intVal)

                                        txtMobInput.Text = qq.ToString()

                                    End If

                            End Select


                        End If
                    End If
                ' Final screen: ESC is always shown, and OK only with a selected vehicle record.
                Case STS.LAYOUTFINALE
                    intSts = STS.WAITFINALE

                    If gblnDbAutoSelected Or gblnDbPersonalSelected Then
                        gCtl.Ctl(CTL.BTNOK).ctl.Visible = True
                    Else
                        gCtl.Ctl(CTL.BTNOK).ctl.Visible = False

                    End If

                    gCtl.Ctl(CTL.BTNESC).ctl.Visible = True

                    ' After an abort, open boxes are closed and the cause, user or program, is
                    ' shown. With a vehicle record, unless gblnAsanetProcedure is set, the message
                    ' also asks whether to clear the vehicle data. Without an abort the loop goes
                    ' straight to done and to the page held in gPagp.
                    If gblnAbortUser Or gblnAbortProc Then

                        If gblnInputBoxView Then
                            app_InputBox()
                        End If

                        If gblnMsgBoxView Then
                            app_MsgBox()
                        End If

                        If (gblnDbAutoSelected Or gblnDbPersonalSelected) And Not gblnAsanetProcedure Then


                            str = lng_Gets(IDS.Procedura_annullata) & ControlChars.Lf & "(" &
                                IIf(gblnAbortUser, lng_Gets(IDS.Utente), lng_Gets(IDS.Programma)) & ")" & ControlChars.Lf & _
                                lng_Gets(IDS.Cancellare_dati_veicolo) & "? " & ControlChars.Lf & _
                                lng_Gets(IDS.Esc) & " = " & lng_Gets(IDS.No) & "; " & lng_Gets(IDS.Ok) & " = " & lng_Gets(IDS.Si)

                        Else
                            str = lng_Gets(IDS.Procedura_annullata) & ControlChars.Lf & "(" &
                                            IIf(gblnAbortUser, lng_Gets(IDS.Utente), lng_Gets(IDS.Programma)) & ")"

                        End If


                        app_MsgBox(True, MSGBOXTYP.ALARM, str)


                    Else
                        blnInterno = True
                        intSts = STS.done
                        idPag = app_GotoPag(gPagp)
                    End If
                Case STS.WAITFINALE


                    ' Any key ends the final wait. OK with a vehicle record clears both record
                    ' flags, which is the yes answer to clearing the vehicle data.
                    If intKeyPad > -1 Then
                        If gblnDbAutoSelected Or gblnDbPersonalSelected Then
                            Select Case intKeyPad
                                Case CTL.BTNOK
                                    gblnDbAutoSelected = False
                                    gblnDbPersonalSelected = False
                            End Select
                        End If
                        blnInterno = True
                        intSts = STS.done
                        idPag = app_GotoPag(gPagp)
                    End If
                Case STS.done
                    ' Logs when done was reached through an internal transition.
                    If blnInterno Then io_DebugString("Aiuto: blnInterno settato!!")
                    ' Removes the handler that CtlSetup registered.
                    If gidMetrica = GMETRICA.EN Then
                        '  For Metric.EN, layout PSI pressure separator indicator
                        Dim ev As New evnt_AppLayoutEventHandler(AddressOf OnEvent_AppLayout)
                        app_EventLayout(EVNT.UDMPRESSIONI, ev, False)
                    End If

                    ' Stops the separator repaints and redraws the box with GMODEDRAW.FONDO.
                    If gblnViewSeparator Then
                        blnViewSeparatorOn = False
                        gsngPressureSeparatorPrec = -9999
                        app_PaintPressureSeparator(intXseparatore, 199, GMODEDRAW.FONDO, "...")

                    End If

                    '------------------------------

                    blnInterno = False


                    fMain.lblDbg.Visible = False
                    fMain.lblCount.Visible = False
                    fMain.lblDbg1.Visible = False
                    fMain.lblDbg2.Visible = False

                    If gblnMsgBoxView Then
                        app_MsgBox()
                    End If
                    If gblnPrgBarView Then
                        app_ProgressBar()
                    End If
                    ' The library returns to idle. The state becomes -1, so only an INIT call
                    ' restarts the screen, and the page chosen earlier is started.
                    io_GoProcedure(IOPROC.IDLE)

                    intSts = -1
                    hr = -2
                    app_StartPag(gPag, , idPag)

                    Exit While
            End Select

            If blnInterno Then
                intKeyPad = -1
            Else
                Exit While
            End If

        End While
    End Sub

    ''' <summary>
    ''' Index into uCarica. MODE holds 0 for HP, 1 for LP and 2 for HP+LP; last only sizes the
    ''' array.
    ''' </summary>
    Private Enum IDVALAUTOMATICA
        MODE
        DYE
        REF
        VUO
        OILE
        OILPOE
        last
    End Enum

    ''' <summary>
    ''' Slots of gauDat shared with the library for the automatic procedure.
    ''' </summary>
    Private Enum IDDATI
        ''' <summary>
        ''' Vacuum minutes; its a field marks MB units.
        ''' </summary>
        p1peso_tempo_vuoto = 0
        p2bombola = 1
        p3_portata = 2
        p4_pesoOlio = 3
        p7_pbg_min_oil = 4
        p8_pbg_min_oilpoe = 5
        p9_pbg_min_tracc = 6
        p24_pbg_max = 7
        ''' <summary>
        ''' Receives the mode code on OK and gives the vacuum default on the first entry of a run.
        ''' </summary>
        ctrlv_tempovuoto = 8
    End Enum

    ''' <summary>
    ''' Button flags in the upper 16 bits of _ERROR and _WARNING messages.
    ''' </summary>
    Private Enum IOOPT
        ''' <summary>
        ''' Example: &amp;H30000 shows both OK and ESC.
        ''' </summary>
        SHOWOK = &H10000
        SHOWCANCEL = &H20000
    End Enum

    ''' <summary>
    ''' Warning codes in the lower 16 bits of _WARNING messages.
    ''' </summary>
    Private Enum IOWARNINGOPT
        CHECKOILTYPE = 0
        SHOW_INTERVALTIMETEXT = 1
    End Enum

    ''' <summary>
    ''' Set in STARTPROCEDURE and cleared on the first AUTOMATIC_ENTER_VALUE phase, so only that
    ''' entry applies the times-1000 scaling.
    ''' </summary>
    Private blnRealFirstTime As Boolean = True


    Private Enum STSVALUE
        DATA_CHANGE_OIL
        DATA_CHANGE_DYE
        DATA_CHANGE_GAS
    End Enum

    ''' <summary>
    ''' Normal flow is init, LAYOUT, STARTPROCEDURE, RUNPROCEDURE, WAITPHASE. Library phases then
    ''' move the screen between USEROPTION_WAITUSER, the EWID wait states and WAITPHASE, ending with
    ''' LAYOUTFINALE, WAITFINALE and done.
    ''' </summary>
    Private Enum STS
        init
        LAYOUT
        STARTPROCEDURE
        RUNPROCEDURE
        WAITPHASE
        FASE_CARICA_REFRIGERANTE
        FASE_CARICA_OLIO
        FASE_CARICA_TRACCINATE
        USEROPTION_WAITUSER
        EWID_WAITUSER
        EWID_WAITUSER_INSERT_TIME
        LAYOUTFINALE
        WAITFINALE
        done
    End Enum


    ''' <summary>
    ''' The order matters. Buttons 0-7 are paired with their pictures at +8, each text field is
    ''' followed by its unit label, BTNESC is followed by BTNOK, and key indexes up to BTNOK are
    ''' accepted.
    ''' </summary>
    Private Enum CTL
        BTN_HP
        BTN_LP
        BTN_HPLP
        BTN_REFR
        BTN_OIL
        BTN_OILPOE
        BTN_DYE
        BTN_VAC
        PIC_HP
        PIC_LP
        PIC_HPLP
        PIC_REFR
        PIC_OIL
        PIC_OILPOE
        PIC_DYE
        PIC_VAC

        TXTREF

        LBLREFUDM

        TXTOILE
        LBLOILEUDM
        TXTOILEPOE
        LBLOILEUDMPOE
        TXTDYE
        LBLDYEUDM
        TXTVUOTO
        LBLVUOTOUDM


        LBLTITLE
        LBLVAL
        LBLVALDES
        LBLVALUDM
        LBLMSGVAL
        LBLTEXTINFO

        BTNESC
        BTNOK
        last
    End Enum
End Module

' Runs the recovery page as an event-driven state machine. wRecupero_Automa is called with INIT,
' GOTOSTS, KEYPC or IOMESSAGE and keeps its state in the module-level intSts between calls. An IO
' message is handled first: a phase start redraws the page and moves the state, timing messages
' drive the progress bar, and error and warning codes open a message box and move to a wait state.
' A loop then runs the current state with the same message or key, and runs again only when a
' transition sets blnInterno. Wait states pass OK, ESC or vacuum presses to the procedure with
' io_SetValue(IOTODLL.AD_USER, ...), and intOldSts lets a paused state resume after the answer.
' The done state saves warranty refrigerant data, sets the procedure to IDLE and starts the next
' page; Stampa prints the gas identification result.
Imports StoreDataModule.StoreDataModule

Module wRecupero
#Region "Declarations"
     ''' <summary>
     ''' States of wRecupero_Automa, kept in intSts across calls. init must stay first with value 0,
     ''' because every resume check treats an intOldSts above 0 as a saved state to return to. The
     ''' phase states are entered from FASE_START messages before the loop runs. The *_WAITUSER
     ''' states wait for a press on a visible button. done removes the page's hooks and starts the
     ''' next page.
     ''' </summary>
     Private Enum STS As Integer
        init
        LAYOUT
        STARTPRODTEST
        WAITUSERPRODTEST
        STARTPROCEDURE
        RUNPROCEDURE
        WAITPHASE
        CHECKFILTER_PHASE
        CHECKFILTER_MSGBOX
        CHECKFILTER_MSGBOX_WAITUSER
        CHECKPRESSIONI_PHASE
        CHECKPRESSIONI_MSGBOX_WAITUSER
        CLEARING_PHASE

        RECOVERY_PHASE      'Scarica tubetti, totale, bombola e riempimanto autoclave
        VUOTO_PHASE         'Messa a vuoto impianto
        GAS_IDENTIFY_PHASE

        PULIZIA_FINALE_PHASE

        RUN_AIRPURGE
        ERRORS_MSGBOX_WAITUSER
        
        GAS_IDENTIFY_WAITUSER
        GAS_IDENTIFY_WAITUSER2 'sono qui perchè c'è bisogno che WaitPadre non tenda un OK che quindi passa come INIT, configuro WaitUser per tenere anche l'Ok.
        GAS_IDENTIFY_WAITUSER_PRINT

        LAYOUTFINALE
        WAITFINALE
        done
    End Enum
   
    ''' <summary>
    ''' Value of an on/off setting written with io_SetData.
    ''' </summary>
    Private Enum FLG
        OFF = 0
    End Enum
    ''' <summary>
    ''' Its Tick handler stops the timer and enables OK and ESC again, so each time the timer is
    ''' enabled it re-enables the buttons once.
    ''' </summary>
    Private WithEvents tmrRec As Timer              'Timer generico
    ''' <summary>
    ''' intSts is the current state. intOldSts holds a state saved when a pause or a resumable
    ''' warning is shown; STS.init (0) in it means nothing is saved. The wait states read it after
    ''' an answer and clear it back to init.
    ''' </summary>
    Private intSts, intOldSts As STS                'Stato del programma
    Private sngRecuperabile As Single
    Private sngDaRecuperare As Single
    ''' <summary>
    ''' Records whether the filter report in CHECKFILTER_PHASE arrived as _ERROR or _WARNING.
    ''' CHECKFILTER_MSGBOX uses it to pick the box type and text. CHECKFILTER_MSGBOX_WAITUSER uses
    ''' it to decide whether ESC ends the page (error) or only answers the procedure (warning).
    ''' </summary>
    Private iomReplaceFilter As IOMSG
    ''' <summary>
    ''' Indexes into gCtl.Ctl for this page's controls. A key press arrives as one of these indexes
    ''' in intTasto. last is the exclusive upper bound that every wait state checks before reading
    ''' gCtl.Ctl(intTasto). CtlSetup adds indexes 0 through BTVACUUM to the form, and the phase code
    ''' hides the same range.
    ''' </summary>
    Private Enum CTL As Integer
        LBLRF = 0
        LBLRFDES = 1
        LBLRFUDM = 2
        LBLOLIO = 3
        LBLOLIOUDM = 4
        LBLTIMEDES = 5
        LBLMSG0 = 6
        LBLMSG1 = 7
        BTNESC = 8
        BTNOK = 9
        BTVACUUM = 10
        last
    End Enum
    ''' <summary>
    ''' Refrigerant weight read from procedure value 3 when the filter check reports code 1. It is
    ''' shown in the CHECKFILTER_MSGBOX text with CStr, not through app_ValVideo.
    ''' </summary>
    Private sngRefFiltered As Single
    ''' <summary>
    ''' Recovered refrigerant weight, starting at -9999 until the first procedure start.
    ''' STARTPROCEDURE resets it to 0, and each DATVALUECHANGED in the recovery, vacuum (option 0)
    ''' and final clearing phases copies it from gauDat(DATVAL.REC_FREON).
    ''' </summary>
    Public gsngRefrigeranteRecuperato As Single = -9999
    ''' <summary>
    ''' Set only by analyser warning 137. The done state reads it to store R1234yf as 95 or 0 in the
    ''' warranty data, then clears it so the next run starts from False.
    ''' </summary>
    Public gblnGasTestPassed As Boolean = False
    ''' <summary>
    ''' Warnings 155 and 156 set it True and warning 145 sets it False; nothing else in the module
    ''' changes it, so the value carries over from one run to the next. Warning 158 and Stampa read
    ''' it to choose the tested or not-tested identifier text.
    ''' </summary>
    Private blnAnalyzerTest2 As Boolean = False 'screeen test and 3 times recover passed.
#End Region

    ''' <summary>
    ''' Callback for EVNT.UDMPRESSIONI. CtlSetup registers it only when the metric is EN, and the
    ''' done state removes it under the same condition. Only param2 = 0 acts: the separator pressure
    ''' box at the fixed 137,199 position is repainted with the placeholder text, and param1 is
    ''' passed through as the last argument.
    ''' </summary>
    Public Sub OnEvent_AppLayout(ByVal code As EVNT, ByVal param1 As Integer, ByVal param2 As Integer)
        Select Case code
            Case EVNT.UDMPRESSIONI
                Select Case param2
                    Case 0
                        app_PaintPressureSeparator(137, 199, GMODEDRAW.FONDOTESTO, "...", CInt(param1))
                End Select
        End Select
    End Sub


    'disegna il layout
    Private Function CtlSetup() As Integer
        Dim i As Integer
        Dim idxCtl As Integer
        ' Minimum size handed to app_InitCtls, which clears the control table before this page's
        ' controls are set up again.
        Const MINARRAYSIZE As Integer = 10

        'cancella tutti i controlli 
        app_InitCtls(MINARRAYSIZE)
        ' Each control gets its text first and is then placed by app_LayoutAndSetCtl by layout
        ' type and fixed coordinates. Labels pass BTNHORMAP.last. The three buttons pass -1
        ' coordinates and take the ESC, OK and H1 button slots instead.
        idxCtl = CTL.LBLMSG0
        gCtl.Ctl(idxCtl).Text = lng_Gets(IDS.Quantita_max_recuperabile)
        app_LayoutAndSetCtl(idxCtl, CTLLAYOUTTYPE.TITLE, 10, 42, -1, -1, BTNHORMAP.last, CODCOLOR.BLACK, -1, "", ContentAlignment.TopRight)

        idxCtl = CTL.LBLOLIO
        gCtl.Ctl(idxCtl).Text = lng_Gets(IDS.punct_ELLIPSIS)
        app_LayoutAndSetCtl(idxCtl, CTLLAYOUTTYPE.VAL, 170, 70, -1, -1, BTNHORMAP.last, CODCOLOR.BLACK, -1, "", ContentAlignment.TopRight)
        idxCtl = CTL.LBLOLIOUDM
        gCtl.Ctl(idxCtl).Text = app_GetsUdm(DIMENSION.PESOK)
        app_LayoutAndSetCtl(idxCtl, CTLLAYOUTTYPE.UDM, 270, 78, -1, -1, BTNHORMAP.last, CODCOLOR.BLACK, -1, "", ContentAlignment.TopRight)

        idxCtl = CTL.LBLTIMEDES
        gCtl.Ctl(idxCtl).Text = lng_Gets(IDS.tempo)
        app_LayoutAndSetCtl(idxCtl, CTLLAYOUTTYPE.DES, 90, 140, 110, -1, BTNHORMAP.last, CODCOLOR.BLACK, -1, "", ContentAlignment.TopRight)
        
        idxCtl = CTL.LBLMSG1
        gCtl.Ctl(idxCtl).Text = ""
        ' Left empty here. Each FASE_START phase writes its own step text into this label and
        ' makes it visible.
        app_LayoutAndSetCtl(idxCtl, CTLLAYOUTTYPE.MSG, 10, 80, -1, 16 + 16 + 16, BTNHORMAP.last, CODCOLOR.BLACK, -1, "", ContentAlignment.TopRight)

        idxCtl = CTL.LBLRF
        gCtl.Ctl(idxCtl).Text = ""
        app_LayoutAndSetCtl(idxCtl, CTLLAYOUTTYPE.VAL, 40, 140, -1, -1, BTNHORMAP.last, CODCOLOR.BLACK, -1, "", ContentAlignment.TopRight)
        idxCtl = CTL.LBLRFUDM
        gCtl.Ctl(idxCtl).Text = app_GetsUdm(DIMENSION.PESOK)
        app_LayoutAndSetCtl(idxCtl, CTLLAYOUTTYPE.UDM, 140, 148, -1, -1, BTNHORMAP.last, CODCOLOR.BLACK, -1, "", ContentAlignment.TopRight)
        idxCtl = CTL.LBLRFDES
        gCtl.Ctl(idxCtl).Text = lng_Gets(IDS.recuperato)
        app_LayoutAndSetCtl(idxCtl, CTLLAYOUTTYPE.DES, 180, 140, 110, -1, BTNHORMAP.last, CODCOLOR.BLACK, -1, "", ContentAlignment.TopRight)
        ' LBLRFDES and, below, the vacuum button get a bold 10-point font in gstrFontUsed, set
        ' after their layout call.
        gCtl.Ctl(idxCtl).ctl.Font = New Drawing.Font(gstrFontUsed, 10, FontStyle.Bold)


        idxCtl = CTL.BTNESC
        gCtl.Ctl(idxCtl).Text = lng_Gets(IDS.Esc)
        app_LayoutAndSetCtl(idxCtl, CTLLAYOUTTYPE.BTNH, -1, -1, -1, -1, BTNHORMAP.ESC, CODCOLOR.BLACK, -1, "", ContentAlignment.TopRight)
        idxCtl = CTL.BTNOK
        gCtl.Ctl(idxCtl).Text = lng_Gets(IDS.Ok)
        app_LayoutAndSetCtl(idxCtl, CTLLAYOUTTYPE.BTNH, -1, -1, -1, -1, BTNHORMAP.OK, CODCOLOR.BLACK, -1, "", ContentAlignment.TopRight)
        idxCtl = CTL.BTVACUUM
        gCtl.Ctl(idxCtl).Text = lng_Gets(IDS.Vuoto)
        app_LayoutAndSetCtl(idxCtl, CTLLAYOUTTYPE.BTNH, -1, -1, -1, -1, BTNHORMAP.H1, CODCOLOR.BLACK, -1, "", ContentAlignment.TopRight)
        gCtl.Ctl(idxCtl).ctl.Font = New Drawing.Font(gstrFontUsed, 10, FontStyle.Bold)

        ' All controls up to BTVACUUM are added hidden between SuspendLayout and ResumeLayout, so
        ' the form lays them out in one pass. Each phase later shows only the controls it needs.
        fMain.SuspendLayout()
        For i = 0 To CTL.BTVACUUM
            gCtl.Ctl(i).ctl.Visible = False
            fMain.Controls.Add(gCtl.Ctl(i).ctl)
        Next
        '----------------------------------
        If gblnCoWoProcedurePDF Then
            ' With gblnCoWoProcedurePDF set, a 24x24 stretched picture loaded from the application
            ' folder is added at 30,10. It is not in gCtl, so the hide loops in the phase handling
            ' never hide it.
            Dim PicCloud As New System.Windows.Forms.PictureBox
            PicCloud.Width = 24
            PicCloud.Height = 24
            PicCloud.Image = ce_GetBitmapFromFile(App.strPath & "logoIXTEVIO.bmp")
            PicCloud.Left = 30
            PicCloud.Top = 10
            PicCloud.SizeMode = PictureBoxSizeMode.StretchImage
            PicCloud.Visible = True
            fMain.Controls.Add(PicCloud)
        End If
        fMain.ResumeLayout(False)
        '------------------------------------
        'Se necessario modo Inglese, catturo l'evento del cambio misura
        If gidMetrica = GMETRICA.EN Then
            ' Registers OnEvent_AppLayout only for the EN metric. The done state unregisters it
            ' under the same test, so the two conditions must stay in step.
            app_EventLayout(EVNT.UDMPRESSIONI, AddressOf OnEvent_AppLayout, True)
        End If

        If gblnViewSeparator Then
            ' Setting the previous value to -9999 makes the next real reading count as different,
            ' so the first update in wRecupero_Automa replaces the placeholder drawn here.
            gsngPressureSeparatorPrec = -9999
            app_PaintPressureSeparator(137, 199, GMODEDRAW.FONDOTESTO, "...", -1)
        End If

    End Function
    ''' <summary>
    ''' Fills wEsiti.RefrigerantDataItems for the warranty record. R1234yf is 95 only when
    ''' GasTestPassed is True, otherwise 0. Every other gas share and the high-side pressure are set
    ''' to 0. Low-side pressure, humidity and temperature are copied from gauAdc at the moment of
    ''' the call, which in this module is the done state.
    ''' </summary>
    Public Sub WarrantyCode_SaveRefrigerantData(Optional ByVal GasTestPassed As Boolean = False)
        If GasTestPassed Then
            '95%
            wEsiti.RefrigerantDataItems.R1234yf = 95
        Else
            wEsiti.RefrigerantDataItems.R1234yf = 0
        End If

        wEsiti.RefrigerantDataItems.R134a = 0 'No 134a reported.
        wEsiti.RefrigerantDataItems.R152a_HC = 0 'No R152a_HC reported.
        wEsiti.RefrigerantDataItems.R22 = 0
        wEsiti.RefrigerantDataItems.Other = 0
        wEsiti.RefrigerantDataItems.Air = 0
        wEsiti.RefrigerantDataItems.HighSidePressure = 0
        wEsiti.RefrigerantDataItems.LowSidePressure = gauAdc(ADCVAL.P203_PRESS_BP).s
        wEsiti.RefrigerantDataItems.Humidity = gauAdc(ADCVAL.HUMIDITY).s
        wEsiti.RefrigerantDataItems.Temperature = gauAdc(ADCVAL.TEMPERATURE).s
    End Sub
    ''' <summary>
    ''' Copies the same three ADC readings into PreRecoverDataItems, with the high-side pressure
    ''' fixed at 0. The values are whatever gauAdc holds when it is called.
    ''' </summary>
    Public Sub WarrantyCode_SavePreRecoverData()
        wEsiti.PreRecoverDataItems.HighSidePressure = 0 'No HP.
        wEsiti.PreRecoverDataItems.LowSidePressure = gauAdc(ADCVAL.P203_PRESS_BP).s
        wEsiti.PreRecoverDataItems.Humidity = gauAdc(ADCVAL.HUMIDITY).s
        wEsiti.PreRecoverDataItems.Temperature = gauAdc(ADCVAL.TEMPERATURE).s
    End Sub
    ''' <summary>
    ''' Module-level scratch shared by the branches of wRecupero_Automa. sng receives procedure
    ''' value 3 for the filter-weight messages, and str builds message and page-sign text.
    ''' </summary>
    Private sng As Single
    Private sng1 As Single
    Private str As String
    Public Sub wRecupero_Automa(Optional ByVal intMode As AUTOMA = AUTOMA.none, Optional ByVal intParam As Integer = -1, Optional ByVal intOption As Integer = -1)
        ' Last state written to the debug log, so a state is logged once when entered and not on
        ' every pass. -2 matches no state. done resets it to -2 so the first state of the next run
        ' is logged.
        Static sttIntTasti As Integer = -2
        Dim i As Integer
        ' pagDest is local and starts at PAG.init on every call. A page chosen in a branch reaches
        ' app_StartPag only when the done state runs within the same call.
        Dim pagDest As PAG = PAG.init
        Dim intTasto As Integer = -1
        ' -1 means no IO message. Only IOMESSAGE mode replaces it, so KEYPC, GOTOSTS and INIT
        ' calls skip every message branch and only run the loop.
        Dim iomMsg As IOMSG = CType(-1, IOMSG)
        Dim fs As FSID
        Dim intOption1 As Integer = -1
        Dim intBtnFlags As Integer = -1
        Dim strVideo As String
        Dim strPerc As String
        Dim sngTime As Single
        Dim sngPress As Single
        Dim vblMsgArr() As String

        '---------------------------------------------------------------------------

        'resetto la richiesta di uscita dal programma non appena c'e' un comando di mode
        If intMode = AUTOMA.INIT Then
            ' INIT restarts the machine from init, GOTOSTS jumps to the state passed in intParam,
            ' and KEYPC passes the pressed control index on as intTasto.
            intSts = STS.init
        End If
        If intMode = AUTOMA.GOTOSTS Then intSts = CType(intParam, STS)
        If intMode = AUTOMA.KEYPC Then intTasto = intParam
        ' IO messages are dropped while the page is still at init or waiting on the final screen,
        ' so a late message cannot move a finished run. After done, intSts is -1. That value
        ' passes this check but matches no state in the loop, so the call ends without effect
        ' until INIT.
        If intMode = AUTOMA.IOMESSAGE Then
            'Se siamo sul finale e il buzzer e' ancora acceso ignora especialmente il timeout sul finale
            If intSts = wRecupero.STS.init Or intSts = wRecupero.STS.WAITFINALE Then
                Trace.WriteLine("wRecover IO canc")
                Exit Sub
            End If
            ' intOption1 carries the message payload. For _ERROR and _WARNING it is split further
            ' down into button flags and a code.
            iomMsg = CType(intParam, IOMSG)
            intOption1 = intOption
        End If

        io_DebugString("++wRecover " & intSts.ToString & " - Mode: " & intMode.ToString, False)
        ' The debug labels show separator, low-pressure and cylinder readings on every call. A
        ' phase start resets them to an ellipsis, and done hides them.
        fMain.lblDbg.Text = "Sep=" & Io_strConvert(ADCVAL.P2_SEPARATORE, -999999, False)
        fMain.lblCount.Text = "Lp=" & Io_strConvert(ADCVAL.P1_LP, -999999, False)
        fMain.lblDbg1.Text = "Pb=" & Io_strConvert(ADCVAL.P3_BOMBOLA, -999999, False)

        ' Logs every IO message except the one-second tick.
        If iomMsg > -1 AndAlso iomMsg <> IOMSG.ORARIO1SEC Then io_DebugString("     !app MSG: " & iomMsg.ToString, False)
        ' A phase start decides what the page shows. Each known phase sets a page sign, moves
        ' intSts to the matching state, hides every control, and then shows the title and step
        ' text. The loop below then runs that state with the same FASE_START message, which its
        ' handlers ignore.
        If iomMsg = IOMSG.FASE_START Then
            fs = CType(intOption1, FSID)

            If gblnPrgBarView Then app_ProgressBar(False, PROGRESSTYP.SETUP, 0, 100)
            '------------------------------
            app_GetProcPhase_RemoteAssistance(fs)

            '-------------------------------
            io_DebugString("       *app PHA: " & fs.ToString, False)
            ' Reads the procedure's message string into gstrMsgFromDll and shows it in the debug
            ' string label.
            io_GetString(0, gstrMsgFromDll)
            fMain.lblDbgString.Text = gstrMsgFromDll
            fMain.lblDbg.Text = lng_Gets(IDS.punct_ELLIPSIS)
            fMain.lblCount.Text = lng_Gets(IDS.punct_ELLIPSIS)
            fMain.lblDbg1.Text = lng_Gets(IDS.punct_ELLIPSIS)
            fMain.lblDbg2.Text = lng_Gets(IDS.punct_ELLIPSIS)
            Select Case fs
                Case FSID.RECUPERO_CHKFILTER
                    app_PageSign("R01")
                    intSts = STS.CHECKFILTER_PHASE
                    For i = 0 To CTL.BTVACUUM
                        gCtl.Ctl(i).ctl.Visible = False
                    Next
                    ' The title is the running procedure's name when gstrProcedureInProgress is
                    ' set, otherwise the generic recovery text. Every phase below repeats this
                    ' rule.
                    If gstrProcedureInProgress = "" Then gCtl.Ctl(CTL.LBLMSG0).ctl.Text = lng_Gets(IDS.Recupero) Else gCtl.Ctl(CTL.LBLMSG0).ctl.Text = gstrProcedureInProgress
                    gCtl.Ctl(CTL.LBLMSG0).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLMSG1).ctl.Text = lng_Gets(IDS.Test_filtri)
                    gCtl.Ctl(CTL.LBLMSG1).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLRFDES).ctl.Visible = False
                    gCtl.Ctl(CTL.LBLOLIO).ctl.Visible = False
                    gCtl.Ctl(CTL.LBLOLIOUDM).ctl.Visible = False
                    gCtl.Ctl(CTL.LBLTIMEDES).ctl.Visible = False


                ' The flush variant shows the same page sign, state and texts as the plain filter
                ' check.
                Case FSID.RECUPERO_CHKFILTER_FLUSH
                    app_PageSign("R01")
                    intSts = STS.CHECKFILTER_PHASE
                    For i = 0 To CTL.BTVACUUM
                        gCtl.Ctl(i).ctl.Visible = False
                    Next
                    If gstrProcedureInProgress = "" Then gCtl.Ctl(CTL.LBLMSG0).ctl.Text = lng_Gets(IDS.Recupero) Else gCtl.Ctl(CTL.LBLMSG0).ctl.Text = gstrProcedureInProgress
                    gCtl.Ctl(CTL.LBLMSG0).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLMSG1).ctl.Text = lng_Gets(IDS.Test_filtri)
                    gCtl.Ctl(CTL.LBLMSG1).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLRFDES).ctl.Visible = False
                    gCtl.Ctl(CTL.LBLOLIO).ctl.Visible = False
                    gCtl.Ctl(CTL.LBLOLIOUDM).ctl.Visible = False
                    gCtl.Ctl(CTL.LBLTIMEDES).ctl.Visible = False

                Case FSID.RECUPERO_CHKPRESSURE, FSID.RECUPERO_CHKPRESSURE_CLEAR_FILTER
                    app_PageSign("R02")
                    intSts = STS.CHECKPRESSIONI_PHASE
                    For i = 0 To CTL.BTVACUUM
                        gCtl.Ctl(i).ctl.Visible = False
                    Next
                    If gstrProcedureInProgress = "" Then gCtl.Ctl(CTL.LBLMSG0).ctl.Text = lng_Gets(IDS.Recupero) Else gCtl.Ctl(CTL.LBLMSG0).ctl.Text = gstrProcedureInProgress
                    gCtl.Ctl(CTL.LBLMSG0).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLMSG1).ctl.Text = lng_Gets(IDS.Verifica_Pressioni_in_corso)
                    gCtl.Ctl(CTL.LBLMSG1).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLRFDES).ctl.Visible = False
                    gCtl.Ctl(CTL.LBLOLIO).ctl.Visible = False
                    gCtl.Ctl(CTL.LBLOLIOUDM).ctl.Visible = False
                    gCtl.Ctl(CTL.LBLTIMEDES).ctl.Visible = False

                    '-------------------------------------------------------
                Case FSID.RECUPERO_CLEARING
                    app_PageSign("R03")
                    intSts = STS.CLEARING_PHASE
                    For i = 0 To CTL.BTVACUUM
                        gCtl.Ctl(i).ctl.Visible = False
                    Next
                    If gstrProcedureInProgress = "" Then gCtl.Ctl(CTL.LBLMSG0).ctl.Text = lng_Gets(IDS.Recupero) Else gCtl.Ctl(CTL.LBLMSG0).ctl.Text = gstrProcedureInProgress
                    gCtl.Ctl(CTL.LBLMSG0).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLMSG1).ctl.Text = lng_Gets(IDS.Autopulizia)
                    gCtl.Ctl(CTL.LBLMSG1).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLRFDES).ctl.Visible = False
                    gCtl.Ctl(CTL.LBLOLIO).ctl.Visible = False
                    gCtl.Ctl(CTL.LBLOLIOUDM).ctl.Visible = False
                    gCtl.Ctl(CTL.LBLTIMEDES).ctl.Visible = False

                    ' When gblnMsgBoxView says a box is up, app_MsgBox with False takes it down,
                    ' as it does throughout this module. A box from the previous phase therefore
                    ' does not stay over the clearing screen.
                    If gblnMsgBoxView Then app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")    'cancello il msgbox SOLO se sto inizializzando
                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                    gCtl.Ctl(CTL.BTNESC).ctl.Visible = False

                Case FSID.RECUPERO
                    app_PageSign("R04")
                    intSts = STS.RECOVERY_PHASE
                    For i = 0 To CTL.BTVACUUM
                        gCtl.Ctl(i).ctl.Visible = False
                    Next
                    If gstrProcedureInProgress = "" Then
                        gCtl.Ctl(CTL.LBLMSG0).ctl.Text = lng_Gets(IDS.Recupero)
                    Else
                        gCtl.Ctl(CTL.LBLMSG0).ctl.Text = gstrProcedureInProgress
                    End If
                    gCtl.Ctl(CTL.LBLMSG0).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLMSG1).ctl.Text = lng_Gets(IDS.Recupero_in_corso)
                    gCtl.Ctl(CTL.LBLMSG1).ctl.Visible = True

                    ' The recovered-weight value, unit and caption appear only while
                    ' gblnViewRecoverWeight is set. done clears that flag, so it must be set again
                    ' before each run that should show the weight.
                    If gblnViewRecoverWeight = False Then
                        gCtl.Ctl(CTL.LBLRF).ctl.Visible = False
                        gCtl.Ctl(CTL.LBLRFUDM).ctl.Visible = False
                        gCtl.Ctl(CTL.LBLRFDES).ctl.Visible = False
                    Else
                        gCtl.Ctl(CTL.LBLRF).ctl.Visible = True
                        gCtl.Ctl(CTL.LBLRFUDM).ctl.Visible = True
                        gCtl.Ctl(CTL.LBLRFDES).ctl.Visible = True
                    End If
                    ' Puts LBLRFDES back at its CtlSetup place, width and text, because the vacuum
                    ' phase moves it, narrows it and gives it the LP caption.
                    gCtl.Ctl(CTL.LBLRFDES).ctl.Left = 180
                    gCtl.Ctl(CTL.LBLRFDES).ctl.Top = 140
                    gCtl.Ctl(CTL.LBLRFDES).ctl.Width = 110

                    gCtl.Ctl(CTL.LBLRFDES).ctl.Text = lng_Gets(IDS.recuperato)
                    gCtl.Ctl(CTL.LBLOLIO).ctl.Visible = False
                    gCtl.Ctl(CTL.LBLOLIOUDM).ctl.Visible = False
                    gCtl.Ctl(CTL.LBLTIMEDES).ctl.Visible = False

                    If gblnMsgBoxView Then app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")    'cancello il msgbox SOLO se sto inizializzando
                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                    gCtl.Ctl(CTL.BTNESC).ctl.Visible = False


                ' The vacuum phase reuses LBLRF for the elapsed time and repositions LBLOLIO and
                ' its unit as a pressure field below it.
                Case FSID.RECUPERO_VUOTO
                    app_PageSign("R05")
                    intSts = STS.VUOTO_PHASE
                    For i = 0 To CTL.BTVACUUM
                        gCtl.Ctl(i).ctl.Visible = False
                    Next
                    If gstrProcedureInProgress = "" Then gCtl.Ctl(CTL.LBLMSG0).ctl.Text = lng_Gets(IDS.Recupero) Else gCtl.Ctl(CTL.LBLMSG0).ctl.Text = gstrProcedureInProgress
                    gCtl.Ctl(CTL.LBLMSG0).ctl.Visible = True

                    gCtl.Ctl(CTL.LBLMSG1).ctl.Text = lng_Gets(IDS.Recupero_in_corso)
                    gCtl.Ctl(CTL.LBLMSG1).ctl.Visible = True

                    gCtl.Ctl(CTL.LBLRFDES).ctl.Visible = False
                    gCtl.Ctl(CTL.LBLRF).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLRFUDM).ctl.Visible = False
                    gCtl.Ctl(CTL.LBLTIMEDES).ctl.Visible = True

                    ' The pressure field goes 35 pixels below LBLRF and lines up with LBLRFUDM,
                    ' and its caption moves to LBLRF's left. If LBLRF sits at top 140, LBLOLIO
                    ' moves to 175 and its unit label to 178.
                    gCtl.Ctl(CTL.LBLOLIO).ctl.Top = gCtl.Ctl(CTL.LBLRF).ctl.Top + 35
                    gCtl.Ctl(CTL.LBLOLIO).ctl.Left = gCtl.Ctl(CTL.LBLRFUDM).ctl.Left
                    gCtl.Ctl(CTL.LBLRFDES).ctl.Top = gCtl.Ctl(CTL.LBLOLIO).ctl.Top
                    gCtl.Ctl(CTL.LBLRFDES).ctl.Left = gCtl.Ctl(CTL.LBLRF).ctl.Left

                    gCtl.Ctl(CTL.LBLRFDES).ctl.Text = lng_Gets(IDS.LP)
                    ' Narrows the caption to two thirds of its current width: 110 becomes
                    ' CInt(73.33) = 73. Only the recovery and final clearing phases set 110 again.
                    ' Entering the vacuum phase twice without them narrows the caption a second
                    ' time, from 73 to 49.
                    gCtl.Ctl(CTL.LBLRFDES).ctl.Width = CInt(gCtl.Ctl(CTL.LBLRFDES).ctl.Width / 1.5)

                    gCtl.Ctl(CTL.LBLOLIOUDM).ctl.Top = gCtl.Ctl(CTL.LBLOLIO).ctl.Top + 3

                    ' With the EU metric the plain pressure unit is shown. Otherwise the
                    ' positive-pressure unit is the starting text, which VUOTO_PHASE swaps by the
                    ' sign of the reading.
                    If gidMetrica = GMETRICA.EU Then
                        gCtl.Ctl(CTL.LBLOLIOUDM).ctl.Text = app_GetsUdm(DIMENSION.PRESSIONE)
                    Else
                        gCtl.Ctl(CTL.LBLOLIOUDM).ctl.Text = app_GetsUdm(DIMENSION.PRESSIONE_ENPOS)
                    End If
                    ' The pressure field, its unit and its caption are laid out but left hidden.
                    ' VUOTO_PHASE still writes the pressure into LBLOLIO when option 2 arrives.
                    gCtl.Ctl(CTL.LBLRFDES).ctl.Visible = False
                    gCtl.Ctl(CTL.LBLOLIO).ctl.Visible = False
                    gCtl.Ctl(CTL.LBLOLIOUDM).ctl.Visible = False
                Case FSID.RECUPERO_FINAL_CLEARING
                    app_PageSign("R06")
                    intSts = STS.PULIZIA_FINALE_PHASE
                    For i = 0 To CTL.BTVACUUM
                        gCtl.Ctl(i).ctl.Visible = False
                    Next
                    If gstrProcedureInProgress = "" Then gCtl.Ctl(CTL.LBLMSG0).ctl.Text = lng_Gets(IDS.Recupero) Else gCtl.Ctl(CTL.LBLMSG0).ctl.Text = gstrProcedureInProgress
                    gCtl.Ctl(CTL.LBLMSG0).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLMSG1).ctl.Text = lng_Gets(IDS.Recovery_final_clearing)
                    gCtl.Ctl(CTL.LBLMSG1).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLRF).ctl.Text = lng_Gets(IDS.punct_ELLIPSIS)
                    gCtl.Ctl(CTL.LBLRFDES).ctl.Left = 180
                    gCtl.Ctl(CTL.LBLRFDES).ctl.Top = 140
                    gCtl.Ctl(CTL.LBLRFDES).ctl.Width = 110
                    gCtl.Ctl(CTL.LBLRFDES).ctl.Text = lng_Gets(IDS.recuperato)

                    If gblnViewRecoverWeight = False Then
                        gCtl.Ctl(CTL.LBLRF).ctl.Visible = False
                        gCtl.Ctl(CTL.LBLRFUDM).ctl.Visible = False
                        gCtl.Ctl(CTL.LBLRFDES).ctl.Visible = False
                    Else
                        gCtl.Ctl(CTL.LBLRF).ctl.Visible = True
                        gCtl.Ctl(CTL.LBLRFUDM).ctl.Visible = True
                        gCtl.Ctl(CTL.LBLRFDES).ctl.Visible = True
                    End If
                    gCtl.Ctl(CTL.LBLOLIO).ctl.Visible = False
                    gCtl.Ctl(CTL.LBLOLIOUDM).ctl.Visible = False
                    gCtl.Ctl(CTL.LBLTIMEDES).ctl.Visible = False


                ' Runs in VUOTO_PHASE, so time and pressure updates and ESC behave as in the
                ' vacuum phase, with LBLRF showing the time.
                Case FSID.RECUPERO_VDA_TEST
                    app_PageSign("R07")  'identica a recupero vuoto
                    intSts = STS.VUOTO_PHASE
                    For i = 0 To CTL.BTVACUUM
                        gCtl.Ctl(i).ctl.Visible = False
                    Next
                    If gstrProcedureInProgress = "" Then gCtl.Ctl(CTL.LBLMSG0).ctl.Text = lng_Gets(IDS.Recupero) Else gCtl.Ctl(CTL.LBLMSG0).ctl.Text = gstrProcedureInProgress
                    gCtl.Ctl(CTL.LBLMSG0).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLMSG1).ctl.Text = lng_Gets(IDS.Pressure_rise_test_in_progress)
                    gCtl.Ctl(CTL.LBLMSG1).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLRFDES).ctl.Visible = False
                    gCtl.Ctl(CTL.LBLRF).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLRFUDM).ctl.Visible = False
                    gCtl.Ctl(CTL.LBLTIMEDES).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLOLIO).ctl.Visible = False
                    gCtl.Ctl(CTL.LBLOLIOUDM).ctl.Visible = False




                ' Both gas identification phases show only the title and a wait text. The analyser
                ' warnings handled in GAS_IDENTIFY_PHASE drive everything after that.
                Case FSID.RECUPERO_IDENTIFY_GAS
                    app_PageSign("R07")
                    intSts = STS.GAS_IDENTIFY_PHASE
                    For i = 0 To CTL.BTVACUUM
                        gCtl.Ctl(i).ctl.Visible = False
                    Next
                    If gstrProcedureInProgress = "" Then gCtl.Ctl(CTL.LBLMSG0).ctl.Text = lng_Gets(IDS.Recupero) Else gCtl.Ctl(CTL.LBLMSG0).ctl.Text = gstrProcedureInProgress
                    gCtl.Ctl(CTL.LBLMSG0).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLMSG1).ctl.Text = lng_Gets(IDS.Gas_Analyser) + ChrW(10) + lng_Gets(IDS.Attendere)
                    gCtl.Ctl(CTL.LBLMSG1).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLRFDES).ctl.Visible = False
                    gCtl.Ctl(CTL.LBLRF).ctl.Visible = False
                    gCtl.Ctl(CTL.LBLRFUDM).ctl.Visible = False
                    gCtl.Ctl(CTL.LBLTIMEDES).ctl.Visible = False
                    gCtl.Ctl(CTL.LBLOLIO).ctl.Visible = False
                    gCtl.Ctl(CTL.LBLOLIOUDM).ctl.Visible = False


                Case FSID.RECUPERO_IDENTIFY_GAS_CLEAR_HOSES
                    app_PageSign("R07")
                    intSts = STS.GAS_IDENTIFY_PHASE
                    For i = 0 To CTL.BTVACUUM
                        gCtl.Ctl(i).ctl.Visible = False
                    Next
                    If gstrProcedureInProgress = "" Then gCtl.Ctl(CTL.LBLMSG0).ctl.Text = lng_Gets(IDS.Recupero) Else gCtl.Ctl(CTL.LBLMSG0).ctl.Text = gstrProcedureInProgress
                    gCtl.Ctl(CTL.LBLMSG0).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLMSG1).ctl.Text = lng_Gets(IDS.Pulizia_tubi_DOT) + " " + lng_Gets(IDS.Attendere_prego)
                    gCtl.Ctl(CTL.LBLMSG1).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLRFDES).ctl.Visible = False
                    gCtl.Ctl(CTL.LBLRF).ctl.Visible = False
                    gCtl.Ctl(CTL.LBLRFUDM).ctl.Visible = False
                    gCtl.Ctl(CTL.LBLTIMEDES).ctl.Visible = False
                    gCtl.Ctl(CTL.LBLOLIO).ctl.Visible = False
                    gCtl.Ctl(CTL.LBLOLIOUDM).ctl.Visible = False


                ' Marks the production test failed, raises the vacuum request and ends the page.
                ' The loop starts after this block, so done runs in this same call and uses the
                ' pagDest set here.
                Case FSID.RECUPERO_CALL_VACUUM
                    gintProductionTestStatus = TEST_STATUS.FAILED
                    gblnRequestVacumm = True
                    intSts = STS.done
                    pagDest = CType(app_GotoPag(gPagp), PAG) 'stessa pagina di recupero freon per richeista vacum
                    Dim blnInterno As Boolean = True


                ' Shows the hose-clear text and waits in WAITPHASE for the next phase start.
                Case FSID.CARICA_HOSE_CLEAR
                    app_PageSign("C10")
                    intSts = STS.WAITPHASE
                    For i = 0 To CTL.BTVACUUM
                        gCtl.Ctl(i).ctl.Visible = False
                    Next
                    If gstrProcedureInProgress = "" Then
                        gCtl.Ctl(CTL.LBLMSG0).ctl.Text = lng_Gets(IDS.Recupero)
                    Else
                        gCtl.Ctl(CTL.LBLMSG0).ctl.Text = gstrProcedureInProgress
                    End If
                    gCtl.Ctl(CTL.LBLMSG0).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLMSG1).ctl.Text = lng_Gets(IDS.Pulizia_tubi)  '"Vuotare i tubetti"
                    gCtl.Ctl(CTL.LBLMSG1).ctl.Visible = True

                ' Unknown phase. The page sign becomes "?" followed by the phase number padded to
                ' three characters with "?", so 7 gives "?7??" and 123 gives "?123". The phase
                ' name is shown as text, and intSts is not changed.
                Case Else
                    'pagina 62 errore non valido
                    str = "?" & CStr(CInt(fs)).PadRight(3, "?"c)
                    app_PageSign(str)
                    For i = 0 To CTL.BTVACUUM
                        gCtl.Ctl(i).ctl.Visible = False
                    Next
                    If gstrProcedureInProgress = "" Then gCtl.Ctl(CTL.LBLMSG0).ctl.Text = lng_Gets(IDS.Recupero) Else gCtl.Ctl(CTL.LBLMSG0).ctl.Text = gstrProcedureInProgress
                    gCtl.Ctl(CTL.LBLMSG0).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLMSG1).ctl.Text = fs.ToString
                    gCtl.Ctl(CTL.LBLMSG1).ctl.Visible = True
            End Select
        End If

        ' INTERVALTIME carries the phase's total time. It is kept as text in gstrTTime for the
        ' tick display and sets up the progress bar with that total.
        If iomMsg = IOMSG.INTERVALTIME Then
            gstrTTime = CStr(intOption1)
            fMain.lblDbg2.Text = gstrTTime
            app_ProgressBar(True, PROGRESSTYP.SETUP, 0, intOption1)
        End If
        ' While the progress bar is showing, each one-second tick shows elapsed over total, for
        ' example "30/120", and moves the bar to the elapsed value.
        If iomMsg = IOMSG.ORARIO1SEC AndAlso gblnPrgBarView Then
            fMain.lblDbg2.Text = CStr(intOption1) & "/" & gstrTTime
            app_ProgressBar(True, PROGRESSTYP.VALUE, intOption1, 100)
        End If
        '------------------------------------------------------------------------
        'AGGIORNA VALORE Pressione SEPARATORE
        If gblnViewSeparator Then    'ogni volta che c'e' un delta pressioni aggiorno lo schema
            ' The separator pressure is repainted only when the reading differs from the last
            ' painted value. A call with an unchanged reading draws nothing.
            If gsngPressureSeparatorPrec <> gauAdc(ADCVAL.P2_SEPARATORE).s Then
                gsngPressureSeparatorPrec = gauAdc(ADCVAL.P2_SEPARATORE).s
                strVideo = app_ValVideo(DIMENSION.PRESSIONE, gauAdc(ADCVAL.P2_SEPARATORE).s, False, CType(-1, ADCVAL), 0, -1)
                app_PaintPressureSeparator(137, 199, GMODEDRAW.FONDOTESTO, strVideo, -1)
            End If
        End If

        'cerca errori cercati e non e visualizza il messaggio
        '-----------------------------------------------------------------------
        If iomMsg = IOMSG._ERROR Or iomMsg = IOMSG._WARNING Then
            ' The payload packs button flags in the high 16 bits and the message code in the low
            ' 16. For &H30079 the flags are &H30000, so both the ESC bit &H20000 and the OK bit
            ' &H10000 are set and both buttons show, and the code is &H79 = 121. Every code
            ' comparison below uses this masked low word.
            intBtnFlags = intOption1 And &HFFFF0000 'Verifica il codice ritornato e lo visualizza nella label relativa
            intOption1 = intOption1 And &HFFFF
            gCtl.Ctl(CTL.BTNESC).ctl.Visible = (intBtnFlags And &H20000) <> 0
            gCtl.Ctl(CTL.BTNOK).ctl.Visible = (intBtnFlags And &H10000) <> 0
        End If

        '---------------------------------------------------------------------
        'Gestione  automa phase messaggio ricevuto
        Select Case iomMsg
            Case IOMSG._ERROR
                Select Case intOption1 'Case Gestiti
                    Case 65 'mtAlmGrafTrimixBombolaPiena
                        str = lng_Gets(IDS.Errore_Bombola_Piena)
                        app_MsgBox(True, MSGBOXTYP.ALARM, str, -1, False, "")

                        ' With the PSA configuration, the full-cylinder alarm is appended to
                        ' gstrMsgAlarm followed by "#", unless IndexOf finds it anywhere in the
                        ' list.
                        If (gUnitConfiguration = UNITCONFIGRATION.PSA AndAlso
                           gstrMsgAlarm.IndexOf(lng_Gets(IDS.Errore_Bombola_Piena)) < 0) Then

                            gstrMsgAlarm = gstrMsgAlarm & lng_Gets(IDS.Errore_Bombola_Piena) & "#"
                            ' The stamp is year/month/day followed by hour:minute, each part
                            ' ending in ";". It replaces the previous stamp instead of being
                            ' appended like the message.
                            gstrDateAlarm = String.Format("{0:00}/{1:00}/{2:00}", Now.Year, Now.Month, Now.Day) & ";" & String.Format("{0:00}:{1:00}", Now.Hour, Now.Minute) & ";"
                        End If

                        ' Each handled error ends in ERRORS_MSGBOX_WAITUSER without saving
                        ' intOldSts, so the user's answer leads to WAITPHASE.
                        intSts = STS.ERRORS_MSGBOX_WAITUSER
                    Case 121 'Recover Freon error
                        vblMsgArr = New String() {lng_Gets(IDS.Recovery_error), ChrW(10),
                                                  lng_Gets(IDS.Pressure_rise_test), ChrW(10),
                                                  lng_Gets(IDS.Check_system_for_leak), ChrW(10),
                                                  lng_Gets(IDS.Premere_OK_per_continuare)}
                        str = String.Concat(vblMsgArr)

                        app_MsgBox(True, MSGBOXTYP.ALARM, str, -1, False, "")
                        intSts = STS.ERRORS_MSGBOX_WAITUSER

                    Case 165
                        ' Reads procedure value 3 as the filter weight. The message shows it
                        ' against 150 labelled as the maximum, both formatted as weights through
                        ' app_ValVideo.
                        io_GetData(TYPEDATA.VALUE, 3, sng, i)
                        vblMsgArr = New String() {lng_Gets(IDS.Filter_weight_COLON), app_ValVideo(DIMENSION.PESOK, sng, False, CType(-1, ADCVAL), 0, -1), CStr(app_GetsUdm(DIMENSION.PESOK)), ChrW(10),
                                                  app_ValVideo(DIMENSION.PESOK, CSng(150), False, CType(-1, ADCVAL), 0, -1), CStr(app_GetsUdm(DIMENSION.PESOK)), " ", lng_Gets(IDS.max), ChrW(10),
                                                  lng_Gets(IDS.Filter_must_be_replaced), ChrW(10),
                                                  lng_Gets(IDS.Premere_OK_per_continuare)}
                        str = String.Concat(vblMsgArr)
                        app_MsgBox(True, MSGBOXTYP.ALARM, str, -1, False, "")
                        intSts = STS.ERRORS_MSGBOX_WAITUSER

                    Case 166 'mtAlmGrafFiltroIntasato -->
                        io_GetData(TYPEDATA.VALUE, 3, sng, i)
                        ' The margin shown is 150 minus the weight read, so a filter at 120 shows
                        ' 30 more before it expires. Codes 166, 167 and 168 build this same text.
                        vblMsgArr = New String() {lng_Gets(IDS.Filter_weight_COLON), app_ValVideo(DIMENSION.PESOK, sng, False, CType(-1, ADCVAL), 0, -1), CStr(app_GetsUdm(DIMENSION.PESOK)), ChrW(10),
                                                  lng_Gets(IDS.Filter_will_expire_with), " ", app_ValVideo(DIMENSION.PESOK, CSng(150.0 - sng), False, CType(-1, ADCVAL), 0, -1), CStr(app_GetsUdm(DIMENSION.PESOK)), ChrW(10),
                                                  lng_Gets(IDS.more_refrigerant), ChrW(10),
                                                  lng_Gets(IDS.Premere_OK_per_continuare)}
                        str = String.Concat(vblMsgArr)
                        app_MsgBox(True, MSGBOXTYP.ALARM, str, -1, False, "")
                        intSts = STS.ERRORS_MSGBOX_WAITUSER

                    Case 167 'mtAlmGrafFiltroIntasato -->
                        io_GetData(TYPEDATA.VALUE, 3, sng, i)
                        vblMsgArr = New String() {lng_Gets(IDS.Filter_weight_COLON), app_ValVideo(DIMENSION.PESOK, sng, False, CType(-1, ADCVAL), 0, -1), CStr(app_GetsUdm(DIMENSION.PESOK)), ChrW(10),
                                                  lng_Gets(IDS.Filter_will_expire_with), " ", app_ValVideo(DIMENSION.PESOK, CSng(150.0 - sng), False, CType(-1, ADCVAL), 0, -1), CStr(app_GetsUdm(DIMENSION.PESOK)), ChrW(10),
                                                  lng_Gets(IDS.more_refrigerant), ChrW(10),
                                                  lng_Gets(IDS.Premere_OK_per_continuare)}
                        str = String.Concat(vblMsgArr)
                        app_MsgBox(True, MSGBOXTYP.ALARM, str, -1, False, "")
                        intSts = STS.ERRORS_MSGBOX_WAITUSER

                    Case 168 'mtInAlmGrafFiltroIntasato
                        io_GetData(TYPEDATA.VALUE, 3, sng, i)
                        vblMsgArr = New String() {lng_Gets(IDS.Filter_weight_COLON), app_ValVideo(DIMENSION.PESOK, sng, False, CType(-1, ADCVAL), 0, -1), CStr(app_GetsUdm(DIMENSION.PESOK)), ChrW(10),
                                                  lng_Gets(IDS.Filter_will_expire_with), " ", app_ValVideo(DIMENSION.PESOK, CSng(150.0 - sng), False, CType(-1, ADCVAL), 0, -1), CStr(app_GetsUdm(DIMENSION.PESOK)), ChrW(10),
                                                  lng_Gets(IDS.more_refrigerant), ChrW(10),
                                                  lng_Gets(IDS.Premere_OK_per_continuare)}
                        str = String.Concat(vblMsgArr)

                        app_MsgBox(True, MSGBOXTYP.ALARM, str, -1, False, "")
                        intSts = STS.ERRORS_MSGBOX_WAITUSER

                    ' 182 and 183 ask for OK to retry or ESC to leave. The wait state passes that
                    ' choice on as answer 1 or 2.
                    Case 182
                        vblMsgArr = New String() {lng_Gets(IDS.Recupero), ChrW(10),
                                                  lng_Gets(IDS.Test_fallito), ChrW(10),
                                                  lng_Gets(IDS.OK_per_Ritentare_ESC_per_uscire)}

                        str = String.Concat(vblMsgArr)
                        app_MsgBox(True, MSGBOXTYP.ALARM, str, -1, False, "")
                        intSts = STS.ERRORS_MSGBOX_WAITUSER
                    Case 183
                        vblMsgArr = New String() {lng_Gets(IDS.Identifier_solenoid), ChrW(10),
                                                  lng_Gets(IDS.Test_fallito), ChrW(10),
                                                  lng_Gets(IDS.OK_per_Ritentare_ESC_per_uscire)}

                        str = String.Concat(vblMsgArr)
                        app_MsgBox(True, MSGBOXTYP.ALARM, str, -1, False, "")
                        intSts = STS.ERRORS_MSGBOX_WAITUSER
                    Case 162
                        vblMsgArr = New String() {lng_Gets(IDS.Gas_Identify), ChrW(10),
                                                  lng_Gets(IDS.Not_enough_refrigerant_for_the_analysis), ChrW(10),
                                                  lng_Gets(IDS.Premere_OK_per_terminare)}

                        str = String.Concat(vblMsgArr)
                        app_MsgBox(True, MSGBOXTYP.ALARM, str, -1, False, "")
                        intSts = STS.ERRORS_MSGBOX_WAITUSER
                End Select
                '---------------------------------------------------------------------
            Case IOMSG._WARNING
                Select Case intOption1
                    ' Pause. The current state is saved in intOldSts, so after the answer
                    ' ERRORS_MSGBOX_WAITUSER returns to it instead of to WAITPHASE. Codes 185 and
                    ' 184 save the state the same way.
                    Case 209 'Pausa Recupero
                        str = lng_Gets(IDS.Pausa_Recupero) 'qualche problema a terminare ciclo
                        app_MsgBox(True, MSGBOXTYP.INFO, str, -1, False, "")
                        intOldSts = intSts
                        intSts = STS.ERRORS_MSGBOX_WAITUSER
                    Case 185
                        str = lng_Gets(IDS.Test_recupero) + ChrW(10) +
                              lng_Gets(IDS.OK_per_Continuare_ESC_per_uscire)
                        app_MsgBox(True, MSGBOXTYP.INFO, str, -1, False, "")
                        intOldSts = intSts
                        intSts = STS.ERRORS_MSGBOX_WAITUSER

                    Case 184
                        vblMsgArr = New String() {lng_Gets(IDS.Test_recupero_completato), ChrW(10),
                                                  lng_Gets(IDS.Make_sure_ID_hose_connected), ChrW(10),
                                                  lng_Gets(IDS.Premere_OK_per_continuare)}
                        str = String.Concat(vblMsgArr)

                        app_MsgBox(True, MSGBOXTYP.INFO, str, -1, False, "")
                        intOldSts = intSts
                        intSts = STS.ERRORS_MSGBOX_WAITUSER

                    Case 172
                        str = lng_Gets(IDS.Test_tenuta_Passed) + ChrW(10) + lng_Gets(IDS.Premere_OK_per_continuare)
                        app_MsgBox(True, MSGBOXTYP.INFO, str, -1, False, "")
                        intSts = STS.ERRORS_MSGBOX_WAITUSER

                    ' A purity failure also clears blnAnalyzerTest2, so a later 158 prompt and
                    ' printout report the identifier as not tested.
                    Case 145
                        vblMsgArr = New String() {lng_Gets(IDS.Purity_test_failed), ChrW(10),
                                                  lng_Gets(IDS.Verify_Refrigerant_Identifier_correct_working), ChrW(10),
                                                  lng_Gets(IDS.Press_ok_to_continue_Press_ESC_to_Abort)}
                        str = String.Concat(vblMsgArr) 'PURITY TEST FAILED. OK to continue Recovery, ESC to abort CMD.
                        app_MsgBox(True, MSGBOXTYP.INFO, str, -1, False, "")
                        intSts = STS.ERRORS_MSGBOX_WAITUSER
                        blnAnalyzerTest2 = False

                    Case 146 'GAS ANALIZER not working correctly. Please contact equipment manufacturer for service
                        vblMsgArr = New String() {lng_Gets(IDS.Gas_Analyser), ChrW(10),
                                                  lng_Gets(IDS.Refrigerant_Identifier_not_working_correctly), ChrW(10),
                                                  lng_Gets(IDS.Please_contact_equipment_manufacturer_service), ChrW(10),
                                                  lng_Gets(IDS.Premere_OK_per_terminare)}

                        str = String.Concat(vblMsgArr)
                        app_MsgBox(True, MSGBOXTYP.INFO, str, -1, False, "")
                        intSts = STS.ERRORS_MSGBOX_WAITUSER
                    Case 147
                        vblMsgArr = New String() {lng_Gets(IDS.Gas_Identify), ChrW(10),
                                                  lng_Gets(IDS.Disconnect_AC_service_station_from_vehicle), ChrW(10),
                                                  lng_Gets(IDS.Drain_service_hoses), ChrW(10),
                                                  lng_Gets(IDS.Press_OK_when_operation_is_completed)}

                        str = String.Concat(vblMsgArr)
                        app_MsgBox(True, MSGBOXTYP.INFO, str, -1, False, "")
                        intSts = STS.ERRORS_MSGBOX_WAITUSER


                    Case 148 'Disconnect unit from vehicle.
                        vblMsgArr = New String() {lng_Gets(IDS.Gas_Identify), ChrW(10),
                                                  lng_Gets(IDS.Disconnect_analyzer_from_vehicle), ChrW(10),
                                                  lng_Gets(IDS.Press_OK_when_operation_is_completed)}

                        str = String.Concat(vblMsgArr)
                        app_MsgBox(True, MSGBOXTYP.INFO, str, -1, False, "") 'Disconnect the unit from the vehicle.
                        intSts = STS.ERRORS_MSGBOX_WAITUSER
                    Case 149
                        vblMsgArr = New String() {lng_Gets(IDS.Gas_Identify), ChrW(10),
                                                  lng_Gets(IDS.Disconnect_AC_service_station), ChrW(10),
                                                  lng_Gets(IDS.Drain_service_hoses), ChrW(10),
                                                  lng_Gets(IDS.Press_OK_when_operation_is_completed)}

                        str = String.Concat(vblMsgArr)
                        app_MsgBox(True, MSGBOXTYP.INFO, str, -1, False, "")
                        intSts = STS.ERRORS_MSGBOX_WAITUSER
                    Case 150 'Disconnect Analyzer from vehicle.Press OK when operation is complete.
                        str = lng_Gets(IDS.Disconnect_analyzer) + ChrW(10) + lng_Gets(IDS.Press_OK_when_operation_is_completed)

                        app_MsgBox(True, MSGBOXTYP.INFO, str, -1, False, "")
                        intSts = STS.ERRORS_MSGBOX_WAITUSER

                    Case 154 'Connect tank that contains 1234YF test refrigerant to unit source port.
                        vblMsgArr = New String() {lng_Gets(IDS.Gas_Identify), ChrW(10),
                                                  lng_Gets(IDS.Connect_tank_that_contains_1234YF_test_refrigerant), ChrW(10),
                                                  lng_Gets(IDS.Premere_OK_per_continuare)}

                        str = String.Concat(vblMsgArr)
                        app_MsgBox(True, MSGBOXTYP.INFO, str, -1, False, "")
                        intSts = STS.ERRORS_MSGBOX_WAITUSER

                    ' 155 and 156 show the same text, and both mark the identifier as tested for
                    ' the 158 prompt and Stampa.
                    Case 155
                        vblMsgArr = New String() {lng_Gets(IDS.Refrigerant_Identifier_is_ok), ChrW(10),
                                                  lng_Gets(IDS.Close_tank_valve), ChrW(10),
                                                  lng_Gets(IDS.Premere_OK_per_continuare)}

                        str = String.Concat(vblMsgArr)
                        app_MsgBox(True, MSGBOXTYP.INFO, str, -1, False, "")
                        intSts = STS.ERRORS_MSGBOX_WAITUSER
                        blnAnalyzerTest2 = True
                    Case 156
                        vblMsgArr = New String() {lng_Gets(IDS.Refrigerant_Identifier_is_ok), ChrW(10),
                                                  lng_Gets(IDS.Close_tank_valve), ChrW(10),
                                                  lng_Gets(IDS.Premere_OK_per_continuare)}

                        str = String.Concat(vblMsgArr)
                        app_MsgBox(True, MSGBOXTYP.INFO, str, -1, False, "")
                        intSts = STS.ERRORS_MSGBOX_WAITUSER
                        blnAnalyzerTest2 = True

                    Case 157 'Drain contaminated refrigerant from vehicle for disposal.
                        vblMsgArr = New String() {lng_Gets(IDS.Gas_Identify), ChrW(10),
                                                  lng_Gets(IDS.Drain_contaminated_refrigerant_from_vehicle_for_disposal), ChrW(10),
                                                  lng_Gets(IDS.Premere_OK_per_continuare)}

                        str = String.Concat(vblMsgArr)
                        app_MsgBox(True, MSGBOXTYP.INFO, str, -1, False, "")
                        intSts = STS.ERRORS_MSGBOX_WAITUSER

                    Case 158
                        'The Refrigerant Identified was tested three times and shown to be unacceptable for reuse. Press OK to print the result. 
                        'If the printed result has not been attached to Service Order, the system will not let you proceed.
                        If blnAnalyzerTest2 Then
                            str = lng_Gets(IDS.Identifier_Tested)
                        Else
                            str = lng_Gets(IDS.Identifier_Not_Tested)
                        End If

                        ' The first line of the 158 prompt depends on whether 155 or 156 marked
                        ' the identifier tested since the last 145.
                        vblMsgArr = New String() {str, ChrW(10),
                                                  lng_Gets(IDS.Refrigerant_tested_three_times), ChrW(10),
                                                  lng_Gets(IDS.Vehicle_Refrigerant_Not_Ok), ChrW(10),
                                                  lng_Gets(IDS.Premere_Ok_per_stampare), ChrW(10),
                                                  lng_Gets(IDS.Press_ESC_to_Skip)}

                        str = String.Concat(vblMsgArr)
                        app_MsgBox(True, MSGBOXTYP.INFO, str, -1, False, "")
                        ' Goes to the print wait state instead of the generic one; there, OK
                        ' prints the result before the procedure is answered.
                        intSts = STS.GAS_IDENTIFY_WAITUSER_PRINT

                    Case 151
                        vblMsgArr = New String() {lng_Gets(IDS.Gas_Identify), ChrW(10),
                                                  lng_Gets(IDS.Drain_contaminated_refrigerant_from_vehicle_for_disposal), ChrW(10),
                                                  lng_Gets(IDS.Drain_service_hoses), ChrW(10),
                                                  lng_Gets(IDS.Premere_OK_per_continuare)}


                        str = String.Concat(vblMsgArr)
                        app_MsgBox(True, MSGBOXTYP.INFO, str, -1, False, "")
                        intSts = STS.ERRORS_MSGBOX_WAITUSER

                    Case 35
                        str = lng_Gets(IDS.Scollegare_tubi_HP_LP) + ChrW(10) + lng_Gets(IDS.Premere_OK_per_continuare)
                        app_MsgBox(True, MSGBOXTYP.INFO, str, -1, False, "")
                        ' Besides the message, sounds the disconnect-hoses beep and sends the
                        ' disconnect-hoses notice to remote assistance.
                        io_DisconnectHosesBeep()
                        app_GetMsg_RemoteAssistance(TYPE_MSG_RA.DISCONNECT_HOSES)
                        intSts = STS.ERRORS_MSGBOX_WAITUSER
                    Case 36
                        vblMsgArr = New String() {lng_Gets(IDS.Recupero), ChrW(10),
                                      lng_Gets(IDS.Connect_both_service_hoses_and_open_both_coupler_valves), ChrW(10),
                                      lng_Gets(IDS.Premere_OK_per_continuare)}

                        str = String.Concat(vblMsgArr)
                        app_MsgBox(True, MSGBOXTYP.INFO, str, -1, False, "")

                        intSts = STS.ERRORS_MSGBOX_WAITUSER


                    Case 159 'Connect identifier sample hose to source tank fitting.
                        vblMsgArr = New String() {lng_Gets(IDS.Gas_Identify), ChrW(10),
                                                  lng_Gets(IDS.Connect_identifier_sample_hose_to_source_tank_fitting), ChrW(10),
                                                  lng_Gets(IDS.Press_ok_to_continue)}


                        str = String.Concat(vblMsgArr)
                        app_MsgBox(True, MSGBOXTYP.INFO, str, -1, False, "")
                        intSts = STS.ERRORS_MSGBOX_WAITUSER
                    Case 160 'Verify coupler valve open.
                        vblMsgArr = New String() {lng_Gets(IDS.Gas_Identify), ChrW(10),
                                                  lng_Gets(IDS.Check_refrigerant_identifier_coupler_is_open), ChrW(10),
                                                  lng_Gets(IDS.Press_ok_to_continue)}


                        str = String.Concat(vblMsgArr)
                        app_MsgBox(True, MSGBOXTYP.INFO, str, -1, False, "")
                        intSts = STS.ERRORS_MSGBOX_WAITUSER

                    Case 161 'Verify refrigerant presence in the vehicle tank.
                        vblMsgArr = New String() {lng_Gets(IDS.Gas_Identify), ChrW(10),
                                                  lng_Gets(IDS.Verify_refrigerant_presence_in_the_vehicle), ChrW(10),
                                                  lng_Gets(IDS.Press_ok_to_continue)}

                        str = String.Concat(vblMsgArr)
                        app_MsgBox(True, MSGBOXTYP.INFO, str, -1, False, "")
                        intSts = STS.ERRORS_MSGBOX_WAITUSER

                    Case 144 'errore non cercato

                        str = lng_Gets(IDS.Attention) + ChrW(10) + lng_Gets(IDS.Refrigerant_contaminated)
                        app_MsgBox(True, MSGBOXTYP.INFO, str, -1, False, "")
                        ' The contamination notice moves to GAS_IDENTIFY_PHASE without waiting for
                        ' a button, so the box stays up while further analyser messages arrive.
                        intSts = STS.GAS_IDENTIFY_PHASE

                End Select
        End Select

        ' Procedure end. A payload of 2 or more is kept as the abort id. gblnAbortProc is raised
        ' only when the user had not already aborted, so the final screen can tell the two cases
        ' apart. In every case the final layout runs next, in this call.
        If iomMsg = IOMSG.PROCEDURECOMPLETE Then
            If intOption1 >= 2 Then  'DLL torna 2 in ABORT e 3 in manutentive
                gblnAbortProcId = intOption1
                If gblnAbortUser = False Then
                    gblnAbortProc = True
                End If
            End If
            intSts = STS.LAYOUTFINALE
        End If

        ' Runs the current state. A branch that sets blnInterno makes the loop run the new state
        ' at once with the key cleared; otherwise the call returns and waits for the next event.
        ' The same iomMsg stays visible to every pass, and DoEvents keeps the form responsive
        ' between passes.
        Do While True
            ' Declared with an initializer inside the loop, so it is False again at the start of
            ' every pass.
            Dim blnInterno As Boolean = False
            System.Windows.Forms.Application.DoEvents()
            If intSts <> sttIntTasti Then
                sttIntTasti = intSts
                io_DebugString("   #app STS: " & intSts.ToString, False)
            End If

            Select Case intSts
                Case STS.init
                    ' Removes the previous page's controls, then goes straight on to the layout in
                    ' the same call.
                    app_TogliControlli(fMain, False)
                    blnInterno = True
                    intSts = STS.LAYOUT

                Case STS.LAYOUT
                    CtlSetup()

                    gblnOnChangePag = False
                    blnInterno = True
                    ' A non-negative gintProductionTest first asks the user whether to run the
                    ' recovery test; otherwise the procedure starts directly.
                    If gintProductionTest >= 0 Then '*-058293 
                        intSts = STS.STARTPRODTEST
                    Else
                        intSts = STS.STARTPROCEDURE
                    End If
                Case STS.STARTPRODTEST
                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = True
                    gCtl.Ctl(CTL.BTNESC).ctl.Visible = True
                    vblMsgArr = New String() {lng_Gets(IDS.Recovery_test_prn), ChrW(10),
                                              lng_Gets(IDS.Inizio_procedura), ChrW(10),
                                              lng_Gets(IDS.Premere_OK_per_eseguire_il_test), ChrW(10),
                                              lng_Gets(IDS.Premere_ESC_per_terminare)}


                    str = String.Concat(vblMsgArr)
                    app_MsgBox(True, MSGBOXTYP.INFO, str, -1, False, "")
                    intSts = STS.WAITUSERPRODTEST

                Case STS.WAITUSERPRODTEST
                    ' A key counts only if it is a valid control index and that control is
                    ' visible, so presses on hidden buttons are ignored. Every wait state below
                    ' uses the same guard.
                    If intTasto > -1 And intTasto < CTL.last Then
                        If gCtl.Ctl(intTasto).ctl.Visible = True Then
                            If gblnMsgBoxView Then app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")
                            gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                            gCtl.Ctl(CTL.BTNESC).ctl.Visible = False

                            Select Case intTasto
                                Case CTL.BTNESC
                                    ' ESC marks the test skipped and leaves to the previous page
                                    ' through done in this same call. OK starts the procedure on
                                    ' the next pass.
                                    intSts = STS.done
                                    pagDest = CType(app_GotoPag(gPagp), PAG) 'meglio tornareindietro, invece di scolego
                                    blnInterno = True
                                    gintProductionTestStatus = TEST_STATUS.SKIPPED 'no test
                                Case CTL.BTNOK
                                    intSts = STS.STARTPROCEDURE
                                Case CTL.BTVACUUM
                            End Select
                        End If
                    End If
                Case STS.STARTPROCEDURE
                    ' Clears both recovered totals and the filter change request before the
                    ' procedure starts, so the displays and later pages do not carry the previous
                    ' run's values.
                    gsngRefrigeranteRecuperato = 0
                    wScaricoOlio.gsngOlioRecuperato = 0
                    gblnChangeFilterRequest = False
                    intSts = STS.RUNPROCEDURE
                    ' A positive gblnModeRecupero is passed as the recovery mode once and then set
                    ' back to NORMAL, so the next run uses mode 0 unless it is set again.
                    If gblnModeRecupero > 0 Then
                        io_GoProcedure(IOPROC.RECUPERO, gblnModeRecupero)
                        gblnModeRecupero = LAUCHTESTPAGE.NORMAL
                    Else
                        io_GoProcedure(IOPROC.RECUPERO, 0)
                    End If

                Case STS.RUNPROCEDURE
                    ' Waits for the procedure to confirm its start. Later states are set by the
                    ' FASE_START handling.
                    If iomMsg = IOMSG.PROCEDURESTART Then
                        intSts = STS.WAITPHASE
                    End If

                ' Nothing to do. The phase-start handling above the loop moves the state when the
                ' next phase begins.
                Case STS.WAITPHASE

                Case STS.RUN_AIRPURGE
                    intSts = STS.done
                    pagDest = CType(app_GotoPag(PAG.AIR), PAG)
                Case STS.CHECKFILTER_PHASE
                    Select Case iomMsg
                        Case IOMSG._ERROR
                            ' Filter code 1, as error or warning, records which kind it was and
                            ' the filtered weight. It then draws the box in the same call through
                            ' blnInterno.
                            If intOption1 = 1 Then
                                iomReplaceFilter = IOMSG._ERROR

                                io_GetData(TYPEDATA.VALUE, 3, sngRefFiltered, i)
                                blnInterno = True
                                intSts = STS.CHECKFILTER_MSGBOX
                            End If

                        Case IOMSG._WARNING
                            If intOption1 = 1 Then
                                iomReplaceFilter = IOMSG._WARNING

                                io_GetData(TYPEDATA.VALUE, 3, sngRefFiltered, i)
                                blnInterno = True
                                intSts = STS.CHECKFILTER_MSGBOX
                            End If
                            If intOption1 = 209 Then
                                'pausa recupero

                                str = lng_Gets(IDS.Pausa_Recupero)
                                app_MsgBox(True, MSGBOXTYP.INFO, str, -1, False, "")
                                intOldSts = intSts
                                intSts = STS.ERRORS_MSGBOX_WAITUSER
                            End If

                            If intOption1 = 163 Then
                                ' Flush-filter warnings 163 and 164 go to the generic wait state,
                                ' which answers OK as 1 and ESC as 2.
                                str = ChrW(10) & lng_Gets(IDS.Possible_clogged_flush_filter) + ChrW(10) + lng_Gets(IDS.Press_OK_to_Replace_Press_ESC_to_Abort)
                                app_MsgBox(True, MSGBOXTYP.INFO, str, -1, False, "")
                                intSts = STS.ERRORS_MSGBOX_WAITUSER
                            End If
                            If intOption1 = 164 Then
                                str = ChrW(10) + lng_Gets(IDS.Replace_flush_filter) + ChrW(10) + lng_Gets(IDS.Premere_OK_per_continuare)
                                app_MsgBox(True, MSGBOXTYP.INFO, str, -1, False, "")
                                intSts = STS.ERRORS_MSGBOX_WAITUSER
                            End If
                    End Select

                Case STS.CHECKFILTER_MSGBOX
                    ' Box type 2 with the Cambio_filtro_necessario text for an error, type 1 with
                    ' the Cambiare_il_filtro_QUESTION text for a warning. The weight is printed
                    ' with CStr, so 12.5 shows as "12.5" with the weight unit after it.
                    If iomReplaceFilter = IOMSG._ERROR Then
                        i = 2
                        str = CStr(sngRefFiltered) + " " + CStr(app_GetsUdm(DIMENSION.PESOK)) + " " + lng_Gets(IDS.Filtrato) + ChrW(10) + lng_Gets(IDS.Cambio_filtro_necessario)
                    Else
                        i = 1
                        str = CStr(sngRefFiltered) + " " + CStr(app_GetsUdm(DIMENSION.PESOK)) + " " + lng_Gets(IDS.Filtrato) + ChrW(10) + lng_Gets(IDS.Cambiare_il_filtro_QUESTION)
                    End If
                    app_MsgBox(True, CType(i, MSGBOXTYP), str, -1, False, "")
                    intSts = STS.CHECKFILTER_MSGBOX_WAITUSER

                Case STS.CHECKFILTER_MSGBOX_WAITUSER
                    If intTasto > -1 And intTasto < CTL.last Then
                        If gCtl.Ctl(intTasto).ctl.Visible = True Then
                            If gblnMsgBoxView Then app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")
                            gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                            gCtl.Ctl(CTL.BTNESC).ctl.Visible = False

                            Select Case intTasto
                                Case CTL.BTNESC 'errore, fine messaggio
                                    ' On an error, ESC ends the page with the test failed. On a
                                    ' warning, ESC only sends answer 2, and the state stays here
                                    ' with the buttons hidden.
                                    If iomReplaceFilter = IOMSG._ERROR Then
                                        intSts = STS.done
                                        pagDest = CType(app_GotoPag(gPagp), PAG)
                                        blnInterno = True
                                        gintProductionTestStatus = TEST_STATUS.FAILED
                                    End If
                                    io_SetValue(IOTODLL.AD_USER, 2)

                                Case CTL.BTNOK
                                    gblnChangeFilterRequest = True 'utente vuole cambiare il filtro!"

                                    ' OK requests a filter change and leaves to the previous page.
                                    ' Answer 1 is sent before the next pass runs done, which sets
                                    ' the procedure to IDLE.
                                    pagDest = CType(app_GotoPag(gPagp), PAG)
                                    intSts = STS.done
                                    blnInterno = True
                                    io_SetValue(IOTODLL.AD_USER, 1)

                            End Select
                        End If
                    End If

                Case STS.CHECKPRESSIONI_PHASE
                    Select Case iomMsg
                        Case IOMSG._WARNING
                            ' For code 2 the vacuum-recovery button is offered only when neither
                            ' gblnChargeGoToRecovery nor gblnGasAnalyser is set. Pressing it later
                            ' sends answer 3.
                            If intOption1 = 2 Then
                                If gblnChargeGoToRecovery = False And Not gblnGasAnalyser Then
                                    gCtl.Ctl(CTL.BTVACUUM).ctl.Visible = True
                                End If

                                vblMsgArr = New String() {lng_Gets(IDS.Impianto_scarico), ChrW(10),
                                                          lng_Gets(IDS.Controllare_le_connessioni), ChrW(10),
                                                          lng_Gets(IDS.Recuperare_ugualmente_QUESTION)}

                                str = String.Concat(vblMsgArr)
                                app_MsgBox(True, MSGBOXTYP.INFO, str, -1, True, "")
                                intSts = STS.ERRORS_MSGBOX_WAITUSER
                            End If

                            If intOption1 = 3 Then
                                vblMsgArr = New String() {lng_Gets(IDS.Test_pressioni), ChrW(10),
                                                          lng_Gets(IDS.System_pressure_Too_low_to_continue), ChrW(10),
                                                          lng_Gets(IDS.Controllare_le_connessioni), ChrW(10),
                                                          lng_Gets(IDS.OK_per_Continuare_ESC_per_uscire)}
                                str = String.Concat(vblMsgArr)
                                app_MsgBox(True, MSGBOXTYP.INFO, str, -1, False, "")
                                intSts = STS.ERRORS_MSGBOX_WAITUSER
                            End If
                            ' Code 115 goes to GAS_IDENTIFY_WAITUSER, whose answer leads to
                            ' WAITPHASE.
                            If intOption1 = 115 Then
                                vblMsgArr = New String() {lng_Gets(IDS.Gas_Identify), ChrW(10),
                                                          lng_Gets(IDS.Connect_Identifier_test_hose_to_low_side_port_on_AC_System), ChrW(10),
                                                          lng_Gets(IDS.Premere_OK_per_continuare)}
                                str = String.Concat(vblMsgArr)
                                app_MsgBox(True, MSGBOXTYP.INFO, str, -1, False, "")
                                intSts = STS.GAS_IDENTIFY_WAITUSER
                            End If
                            If intOption1 = 209 Then
                                str = lng_Gets(IDS.Pausa_Recupero) 'qualche problema a terminare ciclo
                                app_MsgBox(True, MSGBOXTYP.INFO, str, -1, False, "")
                                intOldSts = intSts
                                intSts = STS.ERRORS_MSGBOX_WAITUSER
                            End If
                    End Select

                Case STS.GAS_IDENTIFY_PHASE
                    Select Case iomMsg
                        Case IOMSG._WARNING
                            Select Case intOption1
                                ' 124 and 125 both close the box; only 125 leaves for WAITPHASE.
                                Case 124 'Gas_Identify... " & Chr(10) & "Attendere_prego"}
                                    app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")

                                Case 125 'Gas_Identify
                                    app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")

                                    intSts = STS.WAITPHASE
                                ' Progress notices (126, 131, 133, 134, 135) show a box and stay
                                ' in this phase. Connection, data, analyser and purity errors go
                                ' to GAS_IDENTIFY_WAITUSER. Instruction steps (122, 123, 132, 136,
                                ' 138) go to GAS_IDENTIFY_WAITUSER2, which returns here after the
                                ' answer.
                                Case 126 '"Gas_Analyser" & Chr(10) & "Warm Up..."}"
                                    str = lng_Gets(IDS.Gas_Analyser) + ChrW(10) + lng_Gets(IDS.Warm_Up_ELLIPSIS)
                                    app_MsgBox(True, MSGBOXTYP.INFO, str, -1, False, "")
                                    intSts = STS.GAS_IDENTIFY_PHASE


                                Case 127 '"Gas_Analyser" & Chr(10) & "Connection Error" & Chr(10) & "Premere_OK_per_continuare"}
                                    vblMsgArr = New String() {lng_Gets(IDS.Gas_Analyser), ChrW(10),
                                                              lng_Gets(IDS.Errore_connessione), ChrW(10),
                                                              lng_Gets(IDS.Premere_OK_per_terminare)}

                                    str = String.Concat(vblMsgArr)
                                    app_MsgBox(True, MSGBOXTYP.INFO, str, -1, False, "")
                                    intSts = STS.GAS_IDENTIFY_WAITUSER

                                Case 128
                                    vblMsgArr = New String() {lng_Gets(IDS.Gas_Analyser), ChrW(10),
                                                              lng_Gets(IDS.Errore_comunicazione_Analysis_Gas), ChrW(10),
                                                              lng_Gets(IDS.Premere_OK_per_terminare)}

                                    str = String.Concat(vblMsgArr)
                                    app_MsgBox(True, MSGBOXTYP.INFO, str, -1, False, "")
                                    intSts = STS.GAS_IDENTIFY_WAITUSER

                                Case 129
                                    vblMsgArr = New String() {lng_Gets(IDS.Gas_Analyser), ChrW(10),
                                                              lng_Gets(IDS.Dati_errati), ChrW(10),
                                                              lng_Gets(IDS.Premere_OK_per_terminare)}

                                    str = String.Concat(vblMsgArr)
                                    app_MsgBox(True, MSGBOXTYP.INFO, str, -1, False, "")
                                    intSts = STS.GAS_IDENTIFY_WAITUSER
                                Case 130 '"Wrong_test_number" & Chr(10) & Premere_OK_per_continuare}"

                                    str = lng_Gets(IDS.Wrong_test_number) + ChrW(10) + lng_Gets(IDS.Premere_OK_per_terminare)

                                    app_MsgBox(True, MSGBOXTYP.INFO, str, -1, False, "")
                                    intSts = STS.GAS_IDENTIFY_WAITUSER

                                Case 123
                                    vblMsgArr = New String() {lng_Gets(IDS.Gas_Identify), ChrW(10),
                                                      lng_Gets(IDS.Turn_unit_off_remove_shroud_Sostituire_Identifier_filter_and_identifier_sample_hose_assembly), ChrW(10),
                                                      lng_Gets(IDS.Premere_OK_per_continuare)}
                                    str = String.Concat(vblMsgArr)
                                    app_MsgBox(True, MSGBOXTYP.INFO, str, -1, False, "")
                                    intSts = STS.GAS_IDENTIFY_WAITUSER2

                                Case 122 'Sostituire_Identifier_filter_and_identifier_sample_hose_assembly." & Chr(10) & _
                                    'Premere_OK_per_continuare
                                    vblMsgArr = New String() {lng_Gets(IDS.Gas_Identify), ChrW(10),
                                                      lng_Gets(IDS.Sostituire_Identifier_filter_and_identifier_sample_hose_assembly), ChrW(10),
                                                      lng_Gets(IDS.Premere_OK_per_continuare)}
                                    str = String.Concat(vblMsgArr)
                                    app_MsgBox(True, MSGBOXTYP.INFO, str, -1, False, "")
                                    intSts = STS.GAS_IDENTIFY_WAITUSER2

                                Case 131 'Attendere calibrazione
                                    str = lng_Gets(IDS.Gas_Analyser) + ChrW(10) + lng_Gets(IDS.Calibration_in_progress_ELLIPSIS)
                                    app_MsgBox(True, MSGBOXTYP.INFO, str, -1, False, "")
                                    intSts = STS.GAS_IDENTIFY_PHASE

                                Case 132 '"Gas_Identify..." & Chr(10) & "Premere_OK_per_continuare"}"
                                    str = lng_Gets(IDS.Gas_Identify_ELLIPSIS) + ChrW(10) + lng_Gets(IDS.Premere_OK_per_continuare)
                                    app_MsgBox(True, MSGBOXTYP.INFO, str, -1, False, "")
                                    intSts = STS.GAS_IDENTIFY_WAITUSER2

                                Case 133 '"Gas_Identify..."
                                    str = lng_Gets(IDS.Gas_Identify_ELLIPSIS)
                                    app_MsgBox(True, MSGBOXTYP.INFO, str, -1, False, "")
                                    intSts = STS.GAS_IDENTIFY_PHASE

                                Case 134 '"Gas_Analyser" & Chr(10) & "Repeating Gas Identify..."
                                    str = lng_Gets(IDS.Gas_Analyser) + ChrW(10) + lng_Gets(IDS.Repeating_Gas_Identify_ELLIPSIS)
                                    app_MsgBox(True, MSGBOXTYP.INFO, str, -1, False, "")
                                    intSts = STS.GAS_IDENTIFY_PHASE
                                Case 135 '"Gas_Analyser" & Chr(10) & "Last Gas Identify..."
                                    str = lng_Gets(IDS.Gas_Analyser) + ChrW(10) + lng_Gets(IDS.Last_Gas_Identify_ELLIPSIS)
                                    app_MsgBox(True, MSGBOXTYP.INFO, str, -1, False, "")
                                    intSts = STS.GAS_IDENTIFY_PHASE

                                Case 136 'Gas_Identify Open valves on identifier  sample hose
                                    vblMsgArr = New String() {lng_Gets(IDS.Gas_Identify), ChrW(10),
                                                              lng_Gets(IDS.Open_valves_on_identifier_sample_hose), ChrW(10),
                                                              lng_Gets(IDS.Premere_OK_per_continuare)}
                                    str = String.Concat(vblMsgArr)
                                    app_MsgBox(True, MSGBOXTYP.INFO, str, -1, False, "")
                                    intSts = STS.GAS_IDENTIFY_WAITUSER2

                                Case 138 'ifdefis repeateble
                                    vblMsgArr = New String() {lng_Gets(IDS.Gas_Identify), ChrW(10),
                                                      lng_Gets(IDS.Close_valve_on_identifier_sample_hose), ChrW(10),
                                                      lng_Gets(IDS.Premere_OK_per_continuare)}
                                    str = String.Concat(vblMsgArr)
                                    app_MsgBox(True, MSGBOXTYP.INFO, str, -1, False, "")
                                    intSts = STS.GAS_IDENTIFY_WAITUSER2

                                'achtung per come è strutturato il programma,se superato il test lascio continuare 
                                'se rimane aperta l'elettrovalvola questo starà a chi usa la macchina notare che il test è stato passato
                                Case 137
                                    strPerc = "0 %"
                                    ' 137 marks the gas test passed for the warranty data saved at
                                    ' done, and stays in this phase.
                                    gblnGasTestPassed = True
                                    str = lng_Gets(IDS.Refrigerante) + ChrW(10) + lng_Gets(IDS.purity_accettable)
                                    app_MsgBox(True, MSGBOXTYP.INFO, str, -1, False, "")

                                    intSts = STS.GAS_IDENTIFY_PHASE

                                Case 139 '"Purity_test_failed" / Recover_contaminated_refrigerant_from_system_and_hoses / OK to re-try ESC to end program
                                    vblMsgArr = New String() {lng_Gets(IDS.Purity_test_failed), ChrW(10),
                                                              lng_Gets(IDS.Recover_contaminated_refrigerant_from_system_and_hoses), ChrW(10),
                                                              lng_Gets(IDS.OK_per_Ritentare_ESC_per_uscire)}

                                    str = String.Concat(vblMsgArr)
                                    app_MsgBox(True, MSGBOXTYP.INFO, str, -1, False, "")

                                    intSts = STS.GAS_IDENTIFY_WAITUSER

                                Case 140 'Analyzer error unstable output
                                    vblMsgArr = New String() {lng_Gets(IDS.Analyzer_error_1), ChrW(10),
                                                              lng_Gets(IDS.unstable_output), ChrW(10),
                                                              lng_Gets(IDS.Move_unit_away_from_any_EMF_or_RFI_sources), ChrW(10),
                                                              lng_Gets(IDS.Premere_OK_per_eseguire_il_test)}

                                    str = String.Concat(vblMsgArr)
                                    app_MsgBox(True, MSGBOXTYP.INFO, str, -1, False, "")
                                    intSts = STS.GAS_IDENTIFY_WAITUSER
                                Case 141 'Analyzer error high output
                                    vblMsgArr = New String() {lng_Gets(IDS.Analyzer_error_2), ChrW(10),
                                                              lng_Gets(IDS.high_output), ChrW(10),
                                                              lng_Gets(IDS.Move_unit_away_from_any_EMF_or_RFI_sources), ChrW(10),
                                                              lng_Gets(IDS.Premere_OK_per_eseguire_il_test)}

                                    str = String.Concat(vblMsgArr)
                                    app_MsgBox(True, MSGBOXTYP.INFO, str, -1, False, "")
                                    intSts = STS.GAS_IDENTIFY_WAITUSER
                                Case 142 'Analyzer error air calibration too low
                                    vblMsgArr = New String() {lng_Gets(IDS.Analyzer_error_3), ChrW(10),
                                                              lng_Gets(IDS.Air_calibration_low), ChrW(10),
                                                              lng_Gets(IDS.Check_ventilation), ChrW(10),
                                                              lng_Gets(IDS.Premere_OK_per_eseguire_il_test)}
                                    str = String.Concat(vblMsgArr)
                                    app_MsgBox(True, MSGBOXTYP.INFO, str, -1, False, "")
                                    intSts = STS.GAS_IDENTIFY_WAITUSER
                                Case 143 'Analyzer error identifier out of temperature range
                                    vblMsgArr = New String() {lng_Gets(IDS.Analyzer_error_4), ChrW(10),
                                                              lng_Gets(IDS.Identifier_out_of_temperature_range), ChrW(10),
                                                              lng_Gets(IDS.Premere_OK_per_eseguire_il_test)}

                                    str = String.Concat(vblMsgArr)
                                    app_MsgBox(True, MSGBOXTYP.INFO, str, -1, False, "")
                                    intSts = STS.GAS_IDENTIFY_WAITUSER


                                Case 209 'Pausa Recupero
                                    str = lng_Gets(IDS.Pausa_Recupero) 'qualche problema a terminare ciclo
                                    app_MsgBox(True, MSGBOXTYP.INFO, str, -1, False, "")
                                    intOldSts = intSts
                                    intSts = STS.GAS_IDENTIFY_WAITUSER

                            End Select
                    End Select

                ' Both answers lead to WAITPHASE. If intOldSts holds a state, that state is used
                ' instead, and gblnAbortUser is cleared.
                Case STS.GAS_IDENTIFY_WAITUSER
                    If intTasto > -1 And intTasto < CTL.last Then
                        If gCtl.Ctl(intTasto).ctl.Visible = True Then
                            If gblnMsgBoxView Then app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")
                            gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                            gCtl.Ctl(CTL.BTNESC).ctl.Visible = False

                            Select Case intTasto
                                Case CTL.BTNESC 'errore, fine messaggio
                                    intSts = STS.WAITPHASE
                                    io_SetValue(IOTODLL.AD_USER, 2) 'IO_IT_ANSW_ESC

                                Case CTL.BTNOK
                                    intSts = STS.WAITPHASE
                                    io_SetValue(IOTODLL.AD_USER, 1) 'IO_IT_ANSW_OK

                            End Select
                            ' Resuming a saved state. If a pause saved RECOVERY_PHASE (13), OK
                            ' still sends 1, but intSts becomes 13 and intOldSts goes back to init
                            ' (0), so the next answer no longer resumes.
                            If CInt(intOldSts) > 0 Then
                                intSts = intOldSts
                                intOldSts = STS.init
                                gblnAbortUser = False
                            End If

                        End If
                    End If
                ' Same answers as GAS_IDENTIFY_WAITUSER, but the state returns to
                ' GAS_IDENTIFY_PHASE so the analyser step messages keep being handled there.
                Case STS.GAS_IDENTIFY_WAITUSER2
                    If intTasto > -1 And intTasto < CTL.last Then
                        If gCtl.Ctl(intTasto).ctl.Visible = True Then
                            If gblnMsgBoxView Then app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")
                            gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                            gCtl.Ctl(CTL.BTNESC).ctl.Visible = False

                            Select Case intTasto
                                Case CTL.BTNESC 'errore, fine messaggio
                                    intSts = STS.GAS_IDENTIFY_PHASE
                                    io_SetValue(IOTODLL.AD_USER, 2) 'IO_IT_ANSW_ESC
                                Case CTL.BTNOK
                                    intSts = STS.GAS_IDENTIFY_PHASE
                                    io_SetValue(IOTODLL.AD_USER, 1) 'IO_IT_ANSW_OK
                            End Select
                            If CInt(intOldSts) > 0 Then
                                intSts = intOldSts
                                intOldSts = STS.init
                                gblnAbortUser = False
                            End If
                        End If
                    End If
                ' ESC and OK both send answer 1 to the procedure; only OK prints first.
                Case STS.GAS_IDENTIFY_WAITUSER_PRINT
                    If intTasto > -1 And intTasto < CTL.last Then
                        If gCtl.Ctl(intTasto).ctl.Visible = True Then
                            gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                            gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                            If gblnMsgBoxView Then app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")
                            Select Case intTasto
                                Case CTL.BTNESC 'errore, fine messaggio
                                    intSts = STS.WAITPHASE

                                    io_SetValue(IOTODLL.AD_USER, 1)

                                Case CTL.BTNOK
                                    ' The buttons are disabled and DoEvents lets the form repaint
                                    ' before the print. They are enabled again before the answer
                                    ' is sent.
                                    gCtl.Ctl(CTL.BTNOK).ctl.Enabled = False
                                    gCtl.Ctl(CTL.BTNESC).ctl.Enabled = False
                                    System.Windows.Forms.Application.DoEvents()
                                   
                                    intSts = STS.WAITPHASE
                                    Stampa()
                                    gCtl.Ctl(CTL.BTNOK).ctl.Enabled = True
                                    gCtl.Ctl(CTL.BTNESC).ctl.Enabled = True
                                    io_SetValue(IOTODLL.AD_USER, 1) 'IO_IT_ANSW_OK

                            End Select
                        End If
                    End If
                Case STS.ERRORS_MSGBOX_WAITUSER
                    ' Key code 115 is treated as a press of the vacuum button.
                    If intTasto = 115 Then intTasto = CTL.BTVACUUM
                    If intTasto > -1 And intTasto < CTL.last Then
                        If gCtl.Ctl(intTasto).ctl.Visible = True Then
                            If gblnMsgBoxView Then app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")
                            gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                            gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                            ' All three buttons are hidden after an answer, so the visibility
                            ' guard rejects a second press on the same box.
                            gCtl.Ctl(CTL.BTVACUUM).ctl.Visible = False
                            Select Case intTasto
                                Case CTL.BTNESC 'errore, fine messaggio
                                    intSts = STS.WAITPHASE
                                    io_SetValue(IOTODLL.AD_USER, 2) 'IO_IT_ANSW_ESC

                                Case CTL.BTNOK
                                    intSts = STS.WAITPHASE
                                    io_SetValue(IOTODLL.AD_USER, 1) 'IO_IT_ANSW_OK

                                Case CTL.BTVACUUM 'Recupero a Vuoto
                                    intSts = STS.WAITPHASE
                                    io_SetValue(IOTODLL.AD_USER, 3) 'IO_IT_ANSW_XTRA1
                            End Select
                            If CInt(intOldSts) > 0 Then
                                intSts = intOldSts
                                intOldSts = STS.init
                                ' 8 is CTL.BTNESC, so after ESC on a resumed state gblnAbortUser
                                ' is left as it is.
                                If intTasto <> 8 Then gblnAbortUser = False
                            End If
                            ' gstrMsgProcedure is cleared after each accepted answer.
                            gstrMsgProcedure = ""
                        End If
                    End If

                ' Clearing shows only its fixed text and has nothing to update.
                Case STS.CLEARING_PHASE
                Case STS.RECOVERY_PHASE
                    ' Every DATVALUECHANGED updates the stored total, but only option 0 writes it
                    ' to the weight label.
                    If CInt(iomMsg) > -1 Then
                        Select Case CType(iomMsg, IOMSG)
                            Case IOMSG.DATVALUECHANGED
                                gsngRefrigeranteRecuperato = gauDat(DATVAL.REC_FREON).s
                                strVideo = app_ValVideo(DIMENSION.PESOK05, gsngRefrigeranteRecuperato, False, CType(-1, ADCVAL), 0, -1)
                                ' The label write is guarded, so a failure is logged with tag (a)
                                ' and the state machine goes on.
                                Try
                                    Select Case intOption
                                        Case 0
                                            gCtl.Ctl(CTL.LBLRF).ctl.Text = strVideo
                                    End Select
                                Catch ex As Exception
                                    io_DebugString("------- IOMSG.DATVALUECHANGED [wRecupero_Automa()](a)", False)
                                End Try
                        End Select
                    End If

                Case STS.VUOTO_PHASE
                    ' ESC during the vacuum phase sends answer 2 without changing the state; the
                    ' procedure's next messages decide what follows.
                    If intTasto > -1 Then
                        Select Case intTasto
                            Case CTL.BTNESC
                                io_SetValue(IOTODLL.AD_USER, 2) 'keyEsc
                        End Select
                    End If

                    If CInt(iomMsg) > -1 Then
                        Select Case CType(iomMsg, IOMSG)
                            Case IOMSG.DATVALUECHANGED
                                Try
                                    ' Option 0 stores the weight, option 1 writes the elapsed time
                                    ' to LBLRF, and option 2 writes the pressure to LBLOLIO.
                                    Select Case intOption
                                        Case 0
                                            gsngRefrigeranteRecuperato = gauDat(DATVAL.REC_FREON).s
                                            strVideo = app_ValVideo(DIMENSION.PESOK05, gsngRefrigeranteRecuperato, False, CType(-1, ADCVAL), 0, -1)
                                        Case 1
                                            sngTime = gauDat(DATVAL.REC_TIMEVUOTO).s
                                            ' Seconds become m:ss. For 125 s, Floor(125/60) = 2
                                            ' and 125 Mod 60 = 5, shown as "2:05".
                                            i = CInt(Math.Floor(sngTime / 60))
                                            strVideo = i & ":" & String.Format("{0,0:d2}", CInt(sngTime Mod 60))
                                            gCtl.Ctl(CTL.LBLRF).ctl.Text = strVideo
                                        Case 2
                                            sngPress = gauDat(DATVAL.PRESSIONE).s
                                            gCtl.Ctl(CTL.LBLOLIO).ctl.Text = app_ValVideo(DIMENSION.PRESSIONE, sngPress, False, CType(-1, ADCVAL), 0, -1)
                                            If gidMetrica = GMETRICA.EN Then
                                                ' With the EN metric, the unit label is compared
                                                ' with the literal texts "psi" and "inHg", so it
                                                ' changes only when the reading crosses zero. A
                                                ' negative reading while "psi" is shown switches to
                                                ' the negative-pressure unit, and a reading of zero
                                                ' or more while "inHg" is shown switches back.
                                                If sngPress < 0 And gCtl.Ctl(CTL.LBLOLIOUDM).ctl.Text = "psi" Then
                                                    gCtl.Ctl(CTL.LBLOLIOUDM).ctl.Text = app_GetsUdm(DIMENSION.PRESSIONE_ENNEG)
                                                ElseIf sngPress >= 0 And gCtl.Ctl(CTL.LBLOLIOUDM).ctl.Text = "inHg" Then
                                                    gCtl.Ctl(CTL.LBLOLIOUDM).ctl.Text = app_GetsUdm(DIMENSION.PRESSIONE_ENPOS)
                                                End If
                                            End If
                                    End Select
                                Catch ex As Exception
                                    io_DebugString("------- IOMSG.DATVALUECHANGED [wRecupero_Automa()](b)", False)
                                End Try
                        End Select
                    End If
                ' Final clearing updates the weight like RECOVERY_PHASE and also sends ESC on to
                ' the procedure as answer 2.
                Case STS.PULIZIA_FINALE_PHASE
                    If intTasto > -1 Then
                        Select Case intTasto
                            Case CTL.BTNESC
                                io_SetValue(IOTODLL.AD_USER, 2) 'keyEsc
                        End Select
                    End If

                    If CInt(iomMsg) > -1 Then
                        Select Case CType(iomMsg, IOMSG)
                            Case IOMSG.DATVALUECHANGED
                                gsngRefrigeranteRecuperato = gauDat(DATVAL.REC_FREON).s
                                strVideo = app_ValVideo(DIMENSION.PESOK05, gsngRefrigeranteRecuperato, False, CType(-1, ADCVAL), 0, -1)
                                Try
                                    Select Case intOption
                                        Case 0
                                            gCtl.Ctl(CTL.LBLRF).ctl.Text = strVideo
                                    End Select
                                Catch ex As Exception
                                    io_DebugString("------- IOMSG.DATVALUECHANGED [wRecupero_Automa()](c)", False)
                                End Try
                        End Select
                    End If
                ' Entered from PROCEDURECOMPLETE. OK is offered only while a database vehicle
                ' selection is active; ESC is always shown.
                Case STS.LAYOUTFINALE
                    intSts = STS.WAITFINALE
                    If gblnDbAutoSelected Or gblnDbPersonalSelected Then
                        gCtl.Ctl(CTL.BTNOK).ctl.Visible = True

                    Else
                        gCtl.Ctl(CTL.BTNOK).ctl.Visible = False

                    End If

                    gCtl.Ctl(CTL.BTNESC).ctl.Visible = True
                    ' An aborted run is SKIPPED when the user aborted and FAILED when the program
                    ' did. The box names who aborted. With a database selection and
                    ' gblnAsanetProcedure not set, it also asks whether to clear the vehicle data,
                    ' with ESC meaning no and OK meaning yes.
                    If gblnAbortUser Or gblnAbortProc Then


                        '*-055206 se annullata disabilito enter e non permetto upload link
                        If gblnAbortUser Then
                            gintProductionTestStatus = TEST_STATUS.SKIPPED
                        Else
                            gintProductionTestStatus = TEST_STATUS.FAILED
                        End If

                        If gblnInputBoxView Then app_InputBox(False, INPUTBOXTYP.ALFANUMERIC, "", -1, False, "")
                        If gblnMsgBoxView Then app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")

                        '*-057129 se annullata faccio avvenire la proceduta normale
                        If (gblnDbAutoSelected Or gblnDbPersonalSelected) And
                            Not gblnAsanetProcedure Then
                            str = lng_Gets(IDS.Procedura_annullata) & ChrW(10) &
                                "(" & IIf(gblnAbortUser, lng_Gets(IDS.Utente), lng_Gets(IDS.Programma)) & ")" &
                                ChrW(10) & lng_Gets(IDS.Cancellare_dati_veicolo) & "? " & ChrW(10) & lng_Gets(IDS.Esc) & " = " & lng_Gets(IDS.No) & "; " & lng_Gets(IDS.Ok) & " = " & lng_Gets(IDS.Si)
                        Else

                            str = lng_Gets(IDS.Procedura_annullata) & ChrW(10) &
                                "(" & IIf(gblnAbortUser, lng_Gets(IDS.Utente), lng_Gets(IDS.Programma)) & ")"
                        End If

                        app_MsgBox(True, MSGBOXTYP.ALARM, str, -1, False, "")
                    Else
                        ' A run that was not aborted is marked passed and leaves through done in
                        ' the same call, with no final screen.
                        gintProductionTestStatus = TEST_STATUS.PASSED
                        blnInterno = True
                        intSts = STS.done
                        pagDest = CType(app_GotoPag(gPagp), PAG)
                    End If


                Case STS.WAITFINALE

                    '*-057099
                    If intTasto > -1 And intTasto < CTL.last Then
                        ' OK clears the database selection. This runs before the visibility check,
                        ' so it depends only on the key.
                        If gblnDbAutoSelected Or gblnDbPersonalSelected Then
                            Select Case intTasto

                                Case CTL.BTNOK

                                    gblnDbAutoSelected = False
                                    gblnDbPersonalSelected = False
                                    io_DebugString("resettato db", False)

                            End Select
                        End If

                        ' Any visible button then ends the page and leaves to the previous page
                        ' through done.
                        If gCtl.Ctl(intTasto).ctl.Visible = True Then
                            io_DebugString("resettato db 1", False)
                            If gblnMsgBoxView Then app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")
                            gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                            gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                            blnInterno = True
                            intSts = STS.done
                            pagDest = CType(app_GotoPag(gPagp), PAG)
                            io_DebugString("resettato db 2", False)
                        End If
                    End If

                ' Teardown: saves the warranty refrigerant data and removes the pressure-unit
                ' hook. It repaints the separator in FONDO mode, hides the debug labels, closes
                ' the message box and progress bar, and sets the procedure to IDLE.
                Case STS.done
                    If blnInterno Then
                        io_DebugString("Aiuto: blnInterno settato!!", False)
                    End If
                    WarrantyCode_SaveRefrigerantData(gblnGasTestPassed)
                    gblnGasTestPassed = False
                    If gidMetrica = GMETRICA.EN Then
                        app_EventLayout(EVNT.UDMPRESSIONI, AddressOf OnEvent_AppLayout, False)
                    End If
                    If gblnViewSeparator Then
                        gsngPressureSeparatorPrec = -9999
                        app_PaintPressureSeparator(137, 199, GMODEDRAW.FONDO, "...", -1)
                    End If
                    gblnViewRecoverWeight = False
                    ' With blnInterno False this is the last pass of the loop. intSts is set to -1
                    ' below, which matches no state until the next INIT.
                    blnInterno = False
                    fMain.lblDbg.Visible = False
                    fMain.lblCount.Visible = False
                    fMain.lblDbg1.Visible = False
                    fMain.lblDbg2.Visible = False

                    If gblnMsgBoxView Then app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")    'cancello il msgbox SOLO se sto inizializzando
                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                    gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                    If gblnPrgBarView Then app_ProgressBar(False, PROGRESSTYP.SETUP, 0, 100)
                    io_GoProcedure(IOPROC.IDLE, 0)

                    intSts = CType(-1, STS)
                    sttIntTasti = -2
                    Dim sngTuv As Single, sngTVal As Single
                    ' Reads procedure value 43. When it is 3.0, it is set to OFF in the procedure
                    ' and written as "0.00" (FLG.OFF formatted with F2) under fTUVflag in
                    ' R1234YF_values.ini, and the next page becomes the TUV pressure decay leak
                    ' check instead of pagDest.
                    io_GetData(TYPEDATA.VALUE, 43, sngTuv, sngTVal)

                    If sngTuv = 3.0 Then
                        Dim strVal As String = CStr(String.Format("{0:F2}", CDbl(FLG.OFF)))
                        io_SetData(TYPEDATA.VALUE, 43, FLG.OFF, -1)
                        io_IniWriteValueString("R1234YF_values.ini", vbNullString, IOSETUPVAL.fTUVflag.ToString, strVal)

                        pagDest = CType(app_GotoPag(PAG.TUVPRESSUREDECAYLEAKCHECK), PAG)
                    End If

                    ' Starts the target page from the current gPag. pagDest is still PAG.init when
                    ' no branch in this call chose a page.
                    app_StartPag(CInt(gPag), -1, CInt(pagDest))


            End Select

            If blnInterno Then
                intTasto = -1
            Else
                Exit Do
            End If
        Loop

    End Sub
    ''' <summary>
    ''' Prints the gas identification result. The header and vehicle data come first, then the
    ''' section title between two 128 "1" lines, then the tested or not-tested line chosen by
    ''' blnAnalyzerTest2 and the fixed result lines. It prints, adds a 128 "2" line and prints
    ''' again.
    ''' </summary>
    Private Sub Stampa()
        prn_Intestazione(True, False)
        prn_DatiVeicolo()


        prn_AddLine(128, "1")
        prn_AddLine(8, lng_Gets(IDS.Gas_Identify).ToUpper)
        prn_AddLine(128, "1")

        If blnAnalyzerTest2 Then
            'PURITY TEST COMPLETED. Refrigerant identifier TESTED 
            prn_AddLine(8, lng_Gets(IDS.Identifier_Tested))
        Else
            'PURITY TEST COMPLETED. Refrigerant identifier NOT TESTED 
            prn_AddLine(8, lng_Gets(IDS.Identifier_Not_Tested))
        End If

        prn_AddLine(8, lng_Gets(IDS.Refrigerant_tested_prn))

        prn_AddLine(8, lng_Gets(IDS.three_times_prn))

        prn_AddLine(8, lng_Gets(IDS.Vehicle_Refrigerant_prn))

        'Not Acceptable for reuse. 
        prn_AddLine(8, lng_Gets(IDS.Not_Ok_prn))

        prn_Print()
        prn_AddLine(128, "2")
        prn_Print()
    End Sub


    ''' <summary>
    ''' One-shot handler: it stops tmrRec, enables OK and ESC, and lets the form repaint.
    ''' </summary>
    Private Sub tmrAnag_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tmrRec.Tick
        tmrRec.Enabled = False
        gCtl.Ctl(CTL.BTNOK).ctl.Enabled = True
        gCtl.Ctl(CTL.BTNESC).ctl.Enabled = True
        System.Windows.Forms.Application.DoEvents()
    End Sub

End Module

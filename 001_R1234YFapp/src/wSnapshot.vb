Module wSnapshot
#Region "layout cost"
    '----------------------------------------------- LAYOUT COSTANTS ------------------------------------------
    '*******************************************************
    '*************** SPUNTI INIZIO FINE LINEE Or coordinate assolute
    Const LAY_SPUNTAW As Integer = 20 'Or coordinate assolute
    Const LAY_SPUNTAX As Integer = 10 'Or coordinate assolute
    '*************** MENU
    Const LAY_MENUYBASE As Integer = 60
    Const LAY_MENUYBOTTOM As Integer = 210
    Const LAY_MENUNUMxCOL As Integer = 5
    Const LAY_MENUHCTL As Integer = 20
    Const LAY_MENUWCTL As Integer = 50
    Const LAY_MENUXCTL As Integer = 30
    Const LAY_MENUXPIC As Integer = 5
    Const LAY_MENUHPIC As Integer = 20
    Const LAY_MENUWPIC As Integer = 20

    Private y0 As Integer   'variabili dimensione calcolate in lay_visualizza
    Private y1 As Integer   'variabili dimensione calcolate in lay_visualizza
    Private h0 As Integer   'variabili dimensione calcolate in lay_visualizza
    Private h1 As Integer   'variabili dimensione calcolate in lay_visualizza
    Private w As Integer   'variabili dimensione calcolate in lay_visualizza
    Private l0 As Integer   'variabili dimensione calcolate in lay_visualizza
    Private t0 As Integer   'variabili dimensione calcolate in lay_visualizza
    Private w0 As Integer   'variabili dimensione calcolate in lay_visualizza
#End Region

#Region "variabili usate per visualizzazione strumento"
    Private intSts As STS                   'stato prestazione automa
    Private lstM As clsLstMobile
    Private aulstMdata() As UDT_LSTCOLITEM  'Array delle variabili da simulare
    Private auPeak() As UDT_PEAK            'Array dei min e max di ogni ingresso
    Private idIoAdc As ADCVAL               'ID adc variabile corrente (selezionata da utente)
    Private idIoAdcBitMask As Short
#End Region

#Region "Enumeratori e strutture"
    '*******************************************************
    '********** struttura array controlli maschera**********
    Private Enum CTL
        LBLTITLE
        BTNESC
        BTNOK
        last
    End Enum

    Private Structure UDT_PEAK 'peak di ogni sensore utilizzato per lo snapshot
        Dim min As Integer
        Dim max As Integer
    End Structure
    '*******************************************************
    '******************** stati operativi   ****************
    Private Enum STS
        init
        LAYOUT
        USERINPUT
        done
    End Enum
#End Region

    Public Sub OnEvent_AppLayout(ByVal code As EVNT, ByVal param1 As Integer, ByVal param2 As Integer)
        Dim i As Integer
        Select Case code
            Case EVNT.UDMPRESSIONI
                Select Case param2
                    ' param2 is mapped to list rows in the order Setup_IoAna builds them: 0->3,
                    ' 1->0, 2->1, 3->2. Reordering those rows breaks this map. Any other param2
                    ' leaves i at 0 and rewrites row 0.
                    Case 0 : i = 3
                    Case 1 : i = 0
                    Case 3 : i = 2
                    Case 2 : i = 1
                End Select
                ' Only the unit text of the selected row changes; its reading and item type are
                ' passed back unchanged.
                Call lstM.ItemTriploModify(i, aulstMdata(i).dat, aulstMdata(i).itemtype, aulstMdata(i).dat1, app_GetsUdm(CType(param1, DIMENSION)))
        End Select
    End Sub

    Private Function CtlSetup() As Integer
        Dim ictl As Integer

        'Parametri di visualizzazione
        y0 = LAY_MENUYBASE
        y1 = LAY_MENUYBOTTOM
        ' With these constants, h1 = (210 - 60) \ 5 = 30.
        h1 = (y1 - y0) \ LAY_MENUNUMxCOL
        h0 = LAY_MENUHCTL
        w = LAY_MENUWCTL
        w0 = 0

        ' CTL.last - 1 = 2 is the highest control index; the loop below adds controls 0 to 2.
        Call app_InitCtls(CTL.last - 1)

        ictl = CTL.LBLTITLE
        gCtl.Ctl(ictl).Text = lng_Gets(IDS.Istantanea)
        Call app_LayoutAndSetCtl(ictl, CTLLAYOUTTYPE.TITLE, LAY_SPUNTAX, 32, -1, 25, BTNHORMAP.LAST, CODCOLOR.BLUE, -1, "", ContentAlignment.TopRight)
        ictl = CTL.BTNESC
        gCtl.Ctl(ictl).Text = lng_Gets(IDS.Esc)
        Call app_LayoutAndSetCtl(ictl, CTLLAYOUTTYPE.BTNH, -1, -1, -1, -1, BTNHORMAP.ESC, CODCOLOR.BLACK, -1, "", ContentAlignment.TopRight)
        ictl = CTL.BTNOK
        gCtl.Ctl(ictl).Text = lng_Gets(IDS.Ok)
        Call app_LayoutAndSetCtl(ictl, CTLLAYOUTTYPE.BTNH, -1, -1, -1, -1, BTNHORMAP.OK, CODCOLOR.BLACK, -1, "", ContentAlignment.TopRight)

        'Controlli specifici di questa maschera
        lstM = New clsLstMobile
        With lstM
            .Triplo = True
            .BackColor = Color.White
            .ColFrame = Color.Black
            .Font = New Font(gstrFontUsed, 11, FontStyle.Bold)
            .FontMini = New Font(gstrFontUsed, 8, FontStyle.Bold)
            .ForeColor = Color.Black
            .Grid = True
            .HeightItem = 26
            .LeftTextItem = 1
            .Location = New Point(5, 53)
            .Name = "lstM"
            .ScrollVerticalVisible = True
            .SelectedIndex = -1
            .Size = New System.Drawing.Size(310, 155)
            .Text = ""
            .TopTextItem = 0
            .TriploWidth1 = 220
            .TriploWidth2 = 60
            .TriploBackcolor2 = Color.White
            .ForeColor = Color.Black
            .TriploForecolor2 = Color.Blue
            .TriploFont2 = New Font(gstrFontUsed, 8, FontStyle.Bold)
            .TriploFont3 = New Font(gstrFontUsed, 8, FontStyle.Regular)
            .StandardTextAlignHor = StringAlignment.Near
            .Visible = False
            .MagnifyColor = .ForeColor
        End With

        'Add di tutti i controlli
        fMain.SuspendLayout()
        fMain.Controls.Add(lstM)
        For ictl = 0 To CTL.last - 1
            gCtl.Ctl(ictl).ctl.Visible = True
            fMain.Controls.Add(gCtl.Ctl(ictl).ctl)
        Next

        fMain.ResumeLayout(False)
        If gidMetrica = GMETRICA.EN Then
            ' The unit-change callback is registered only for the EN metric. STS.done removes it
            ' under the same check, so the two conditions must stay alike.
            Call app_EventLayout(EVNT.UDMPRESSIONI, AddressOf OnEvent_AppLayout, True)
        End If
    End Function

    '******************************************************
    Public Sub wSnapshot_Automa(Optional ByVal intMode As Integer = 0, _
                                Optional ByVal intParam As Integer = -1, _
                                Optional ByVal intOption As Integer = -1)

        ' lusts starts at -2, which no state uses, so the first pass always logs. STS.done sets it
        ' back to -2 for the next entry.
        Static lusts As Integer = -2        'must be declared as an integer
        Dim blnExit As Boolean              'indica la necessita' di uscire dalla subroutine
        Dim blnReturnToCaller As Boolean
        Dim ictl As Integer                 'Controllo generic
        Dim iIndex As Integer               'indice della lista
        Dim iofun As IOMSG                  'funzione di uscita        
        Dim pagExit As PAG
        Dim iduscita As Integer             'Posizione del cursore nella funzione di uscita UDM

        '======================================================================================================
        '==================== U S C I T A   D A   F U N Z I O N E   A U T O M A   S U B   T O P  ===============
        '======================================================================================================
        pagExit = PAG.init
        iIndex = -1
        iofun = -1
        iduscita = -1
        ' intMode 1 restarts from init, 2 forces the state given in intParam, 3 passes a key
        ' index, and 4 passes an IO message with its value in intOption.
        If intMode = 1 Then intSts = STS.init
        If intMode = 2 Then intSts = intParam           'forzatura stato automa
        If intMode = 3 Then iIndex = intParam           'mode dedicated to internal subtypes
        If intMode = 4 Then                             'mode for dialog funct manager
            iofun = intParam
            iduscita = intOption
        End If
        '======================================================================================================
        Do
            blnExit = False
            ' DoEvents lets pending UI messages run on each pass of the loop.
            Application.DoEvents()
            If intSts <> lusts Then lusts = intSts : io_DebugString("   #app STS: " & intSts.ToString, False)
            Select Case intSts
                '======================================================================================================
                '==================== S T A T O   I N I Z I A L I Z Z A Z I O N E   M A S C H E R A    ===============
                '======================================================================================================
                Case STS.init
                    Call app_TogliControlli(fMain, False)
                    blnExit = True
                    intSts = STS.LAYOUT
                    '======================================================================================================
                    '==================== S T A T O   I N I Z I A L I Z Z A Z I O N E   M E N U     =======================
                    '======================================================================================================
                Case STS.LAYOUT
                    Call CtlSetup()                 'Mostra i comandi della maschera corrente
                    ' The mask is cleared together with the list rebuild, so no channel starts
                    ' active.
                    idIoAdcBitMask = 0              'di default non si monitorano analog in
                    gblnOnChangePag = False
                    intSts = STS.USERINPUT          'layout ok, lo mette in funzione
                    Call Setup_IoAna(idIoAdc)       'elenco analog in
                    Call ResetPeak()
                    ' Setup_IoAna returns 0 through idIoAdc, so the first row is selected on
                    ' entry.
                    lstM.SelectedIndex = idIoAdc
                    lstM.ItemVisible(lstM.SelectedIndex)
                    lstM.Visible = True
                    lstM.Focus()
                    ' SERVICE here is paired with IDLE in STS.done.
                    Call io_GoProcedure(IOPROC.SERVICE, 0)
                    '============================================================================================================================
                    '==================== U S E R   I N P U T     ===============
                    '============================================================================================================================
                Case STS.USERINPUT
                    If iIndex > -1 Then
                        Select Case iIndex
                            Case 1                  'key esc
                                blnExit = True
                                intSts = STS.done
                                ' pagExit is taken here because STS.done passes it to
                                ' app_StartPag.
                                pagExit = CType(app_GotoPag(gPagp), PAG)
                            Case 2                  'ok
                                '********************* imposta canale aggiunto/escluso dalla simulazione       
                                ictl = lstM.SelectedIndex
                                ' idIoAdc takes the row's ADC id, not the row index. The bitmask
                                ' below uses that id as the bit position, so each listed id must
                                ' stay below 15 for 1 << id to fit in the Short mask.
                                idIoAdc = aulstMdata(ictl).intdat
                                '**** toggle analog in to simulate
                                aulstMdata(ictl).itemtype = IIf(aulstMdata(ictl).itemtype = LSTITEM.STANDARD_SUPPLEMENTARE, _
                                                                     LSTITEM.NOACTIVE_SUPPLEMENTARE, LSTITEM.STANDARD_SUPPLEMENTARE)
                                lstM.ItemTriploModify(ictl, aulstMdata(ictl).dat, aulstMdata(ictl).itemtype, "", "")
                                ' Switching a channel on restarts its min and max from the
                                ' sentinels. Switching it off keeps the old peaks.
                                If aulstMdata(ictl).itemtype = LSTITEM.STANDARD_SUPPLEMENTARE Then
                                    Call ResetPeak(ictl)
                                End If
                                '**** bitmask di tutti i canali attivi
                                idIoAdcBitMask = IIf(aulstMdata(ictl).itemtype = LSTITEM.STANDARD_SUPPLEMENTARE, _
                                                     idIoAdcBitMask Or (1 << idIoAdc), _
                                                     idIoAdcBitMask And Not (1 << idIoAdc))
                                ' The whole mask of active channels is sent on every toggle, not
                                ' only the changed bit.
                                Call io_SetValue(IOTODLL.AD_FLOATVALUE1, idIoAdcBitMask)
                                '*********************
                        End Select
                    End If
                    '************* callback from comandi before dialog
                    If iofun > -1 Then
                        Select Case iofun
                            Case IOMSG.ADCVALUECHANGED                  'ADCVALUECHANGED, param1 param2 id adcval, valore
                                idIoAdc = iduscita
                                For ictl = 0 To aulstMdata.Length - 1   'cerca indice
                                    If aulstMdata(ictl).intdat = idIoAdc Then
                                        Exit For
                                    End If
                                Next
                                ' When no row holds this ADC id, the For loop leaves ictl at
                                ' aulstMdata.Length, so this bound check ignores channels that are
                                ' not in the list.
                                If ictl >= 0 And ictl < aulstMdata.Length Then
                                    ' The reading and the peaks are updated for every listed row,
                                    ' whether active or not.
                                    aulstMdata(ictl).dat = io_AdcValGets(idIoAdc, False)
                                    aulstMdata(ictl).dat1 = gauAdc(idIoAdc).a
                                    lstM.ItemTriploModify(ictl, aulstMdata(ictl).dat, aulstMdata(ictl).itemtype, aulstMdata(ictl).dat1, "")
                                    iduscita = -1
                                    ' The min and max checks are separate Ifs, so the first sample
                                    ' after a reset sets both. Here iduscita only flags a change:
                                    ' 0 for min, 1 for max, -1 for none.
                                    If gauAdc(idIoAdc).a < auPeak(ictl).min Then        'check min da persistence o da update
                                        auPeak(ictl).min = gauAdc(idIoAdc).a
                                        iduscita = 0
                                    End If
                                    If gauAdc(idIoAdc).a > auPeak(ictl).max Then        'check max da persistence o da update
                                        auPeak(ictl).max = gauAdc(idIoAdc).a
                                        iduscita = 1
                                    End If
                                    If iduscita > -1 Then
                                        ' For example, a min of 1234 shows as "MIN=00001234". The
                                        ' text is rebuilt only when a peak moves.
                                        aulstMdata(ictl).des1 = "MIN=" & CStr(auPeak(ictl).min).PadLeft(8, CType("0", Char)) & ControlChars.Lf & _
                                                                "MAX=" & CStr(auPeak(ictl).max).PadLeft(8, CType("0", Char))
                                        lstM.ItemTriploModify(ictl, aulstMdata(ictl).dat, LSTITEM.CHANGEDES1, aulstMdata(ictl).des1, "")
                                        iduscita = -1
                                    End If
                                End If
                        End Select
                    End If
                    '======================================================================================================
                    '==================== S T A T O   U S C I T A ===============
                    '======================================================================================================
                Case STS.done
                    If gidMetrica = GMETRICA.EN Then
                        Call app_EventLayout(EVNT.UDMPRESSIONI, AddressOf OnEvent_AppLayout, False)
                    End If
                    ' lstM is created anew by every CtlSetup, so on leaving it is removed from the
                    ' form and disposed.
                    fMain.Controls.Remove(lstM)
                    lstM.Dispose()
                    blnExit = False
                    If gblnMsgBoxView Then Call app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")               'toglie messaggi di menu
                    If gblnPrgBarView Then Call app_ProgressBar(False, PROGRESSTYP.SETUP, 0, 100)       'toglie progress bar setup
                    ' -1 matches no state, so later calls do nothing until intMode 1 or 2 sets a
                    ' state again.
                    intSts = -1
                    lusts = -2
                    Call io_GoProcedure(IOPROC.IDLE, 0)
                    Call app_StartPag(gPag, -1, pagExit)
            End Select
            ' The loop repeats only when a state sets blnExit. Init runs straight into LAYOUT, and
            ' Esc runs straight into done, within one call.
            If Not blnExit Then Exit Do
            ' Clearing iIndex stops the same key from being handled again on the repeated pass.
            iIndex = -1              'parametri no da utilizzare piu'
        Loop
    End Sub

    Private Sub ResetPeak(Optional ByVal index As Integer = -1)
        Dim i As Integer
        If index = -1 Then
            For i = 0 To auPeak.Length - 1
                ' The sentinels are min 2^24 = 16777216 and max -16777216. Any reading inside that
                ' range replaces both on the first sample after a reset.
                auPeak(i).min = 2 ^ 24
                auPeak(i).max = -1 * auPeak(i).min
            Next
        Else
            i = index
            auPeak(i).min = 2 ^ 24
            auPeak(i).max = -1 * auPeak(i).min
        End If
    End Sub

    Private Function Setup_IoAna(ByRef idselect As Integer) As Boolean
        'Legge gli ingressi analogici
        Dim ncan As Integer             'numero di ingressi analogici monitorati
        Dim idadc As ADCVAL             'ID ADCVAL corrente

        ' Both assignments come before any check, so the function always returns True.
        Setup_IoAna = False
        lstM.ItemsClear()
        idselect = -1
        Setup_IoAna = True

        ncan = 0
        idadc = ADCVAL.P2_SEPARATORE
        ' With ncan = 0 this ReDim makes a one-element array. Each ReDim Preserve below grows it
        ' by one and keeps the earlier rows.
        ReDim aulstMdata(ncan)
        aulstMdata(ncan).intdat = idadc
        aulstMdata(ncan).des = io_AdcNameGets(idadc)
        aulstMdata(ncan).des1 = "MIN= -" & ControlChars.Lf & "MAX= -"
        aulstMdata(ncan).app = io_AdcUdmGets(idadc)
        ' Every row starts inactive, which matches the idIoAdcBitMask = 0 set in STS.LAYOUT.
        aulstMdata(ncan).itemtype = LSTITEM.NOACTIVE_SUPPLEMENTARE
        aulstMdata(ncan).dat = "-.-"
        aulstMdata(ncan).dat1 = "-"
        ncan += 1

        ReDim Preserve aulstMdata(ncan)
        idadc = ADCVAL.P4_HP
        aulstMdata(ncan).intdat = idadc
        aulstMdata(ncan).des = io_AdcNameGets(idadc)
        aulstMdata(ncan).des1 = "MIN= -" & ControlChars.Lf & "MAX= -"
        aulstMdata(ncan).app = io_AdcUdmGets(idadc)
        aulstMdata(ncan).itemtype = LSTITEM.NOACTIVE_SUPPLEMENTARE
        aulstMdata(ncan).dat = "-.-"
        aulstMdata(ncan).dat1 = "-"
        ncan += 1

        ReDim Preserve aulstMdata(ncan)
        idadc = ADCVAL.P1_LP
        aulstMdata(ncan).intdat = idadc
        aulstMdata(ncan).des = io_AdcNameGets(idadc)
        aulstMdata(ncan).des1 = "MIN= -" & ControlChars.Lf & "MAX= -"
        aulstMdata(ncan).app = io_AdcUdmGets(idadc)
        aulstMdata(ncan).itemtype = LSTITEM.NOACTIVE_SUPPLEMENTARE
        aulstMdata(ncan).dat = "-.-"
        aulstMdata(ncan).dat1 = "-"
        ncan += 1

        ReDim Preserve aulstMdata(ncan)
        idadc = ADCVAL.P3_BOMBOLA
        aulstMdata(ncan).intdat = idadc
        aulstMdata(ncan).des = io_AdcNameGets(idadc)
        aulstMdata(ncan).des1 = "MIN= -" & ControlChars.Lf & "MAX= -"
        aulstMdata(ncan).app = io_AdcUdmGets(idadc)
        aulstMdata(ncan).itemtype = LSTITEM.NOACTIVE_SUPPLEMENTARE
        aulstMdata(ncan).dat = "-.-"
        aulstMdata(ncan).dat1 = "-"
        ncan += 1

        ReDim Preserve aulstMdata(ncan)
        idadc = ADCVAL.T1_AMBIENT
        aulstMdata(ncan).intdat = idadc
        aulstMdata(ncan).des = io_AdcNameGets(idadc)
        aulstMdata(ncan).des1 = "MIN= -" & ControlChars.Lf & "MAX= -"
        aulstMdata(ncan).app = io_AdcUdmGets(idadc)
        aulstMdata(ncan).itemtype = LSTITEM.NOACTIVE_SUPPLEMENTARE
        aulstMdata(ncan).dat = "-.-"
        aulstMdata(ncan).dat1 = "-"
        ncan += 1

        ReDim Preserve aulstMdata(ncan)
        idadc = ADCVAL.T3_BOMBOLA
        aulstMdata(ncan).intdat = idadc
        aulstMdata(ncan).des = io_AdcNameGets(idadc)
        aulstMdata(ncan).des1 = "MIN= -" & ControlChars.Lf & "MAX= -"
        aulstMdata(ncan).app = io_AdcUdmGets(idadc)
        aulstMdata(ncan).itemtype = LSTITEM.NOACTIVE_SUPPLEMENTARE
        aulstMdata(ncan).dat = "-.-"
        aulstMdata(ncan).dat1 = "-"

        ' ncan is not incremented after the last row, so it equals the last index (5), and ReDim
        ' gives auPeak six slots, one per row of aulstMdata.
        ReDim auPeak(ncan)

        idselect = 0 'ordine lst item = ordine delle variabili (ID DLL)
        Call lstM.ItemsAdd(aulstMdata)
        Setup_IoAna = True

    End Function

End Module

''' <summary>
''' Drives the board test page as a state machine that the host calls again and again through
''' wBoardTest_Automa. Mode 1 restarts it, mode 2 forces a state, mode 3 passes a pressed button and
''' mode 4 passes an IO message with its option. From init it builds the page, then enables one ADC
''' channel per one-second tick, then lets the user quit with ESC or start with OK a cycle that
''' switches each digital output on and off in turn. Setup_Display fills aulstMdata, which every
''' state shares: row 0 shows the digital output under test and rows 1 onward hold one ADC channel
''' each.
''' </summary>
Module wBoardTest

    Private Enum STS
        init
        LAYOUT
        USERINPUT
        WAITPROCOK
        done
    End Enum


    'LAYOUT BUTTONS  N CONTROLS
    Private Enum CTL
        LBLTITLE
        BTNESC
        BTNOK
        last
    End Enum

#Region "COSTANTI"

    Private Const LAY_SPUNTAW As Integer = 20 : Private Const LAY_SPUNTAX As Integer = 10
    Private Const LAY_MENUYBASE As Integer = 60
    Private Const LAY_MENUYBOTTOM As Integer = 210
    Private Const LAY_MENUNUMxCOL As Integer = 5
    Private Const LAY_MENUHCTL As Integer = 20 : Private Const LAY_MENUWCTL As Integer = 50
    Private Const LAY_MENUXCTL As Integer = 30
    Private Const LAY_MENUXPIC As Integer = 5 : Private Const LAY_MENUHPIC As Integer = 20
    Private Const LAY_MENUWPIC As Integer = 20 'effettivi x text


    Private y0 As Integer : Private y1 As Integer : Private h0 As Integer : Private h1 As Integer
    Private w As Integer : Private l0 As Integer : Private t0 As Integer
    Private w0 As Integer

#End Region

#Region "VARIABILI"
    
    'SEQUENZAMENTO
    Private intSts As STS
    Private lstM As clsLstMobile, aulstMdata() As UDT_LSTCOLITEM   'definte in uscita per logging...
    Private idIoAdc As ADCVAL
    Private idIoDig As IODIG
    Private idIoAdcBitMask As Int16 'peccato che possa visualizzarne solamente 16 (ma x ora gli misuro tutti...)
    Private blnOnTest As Boolean

#End Region

#Region "SETUP"
    '%%%%%%%%%%%%%%''
    ' - Name: CtlSetup
    ' - Fn:   Create
    '%%%%%%%%%%%%%%''
    'Setup bottoni e controlli vari nella Main Form
    Private Function CtlSetup() As Integer
        'Local variables
        Dim i As Integer

        'Label, Buttons 
        y0 = LAY_MENUYBASE : y1 = LAY_MENUYBOTTOM
        ' With the base and bottom constants, h1 = (210 - 60) \ 5 = 30.
        h1 = (y1 - y0) \ LAY_MENUNUMxCOL : h0 = LAY_MENUHCTL
        w = LAY_MENUWCTL : w0 = 0

        ' CTL.last - 1 is the highest control index, here 2 (BTNOK).
        app_InitCtls(CTL.last - 1)

        'Form Title
        i = CTL.LBLTITLE : gCtl.Ctl(i).Text = lng_Gets(IDS.Test_Board)                  'labels
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.TITLE, LAY_SPUNTAX, LAY_SPUNTAW + 11, -1, LAY_SPUNTAW + 5, BTNHORMAP.last, CODCOLOR.BLUE)

        'Buttons: BASSO
        i = CTL.BTNESC : gCtl.Ctl(i).Text = lng_Gets(IDS.Esc) : app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.BTNH, , , , , BTNHORMAP.ESC)
        i = CTL.BTNOK : gCtl.Ctl(i).Text = lng_Gets(IDS.Ok) : app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.BTNH, , , , , BTNHORMAP.OK)

        'ICONS AND LIST OF DATA
        lstM = New clsLstMobile
        lstM.Triplo = True
        lstM.BackColor = Color.White : lstM.ColFrame = gColForeColor
        lstM.Font = New Font(gstrFontUsed, 10, FontStyle.Regular) : lstM.MagnifyFont = New Font(gstrFontUsed, 10, FontStyle.Bold)
        lstM.ForeColor = Color.Black : lstM.ForecolorMini = Color.Blue : lstM.Grid = True
        ' TriploWidth2 is worked out after Size has set Width to 310, so it gets 310 - 230 = 80.
        lstM.HeightItem = 12 : lstM.LeftTextItem = 1 : lstM.Location = New System.Drawing.Point(5, 52) : lstM.Name = "lstM" : lstM.ScrollVerticalVisible = True : lstM.SelectedIndex = -1 : lstM.Size = New System.Drawing.Size(310, 155) : lstM.Text = "" : lstM.TopTextItem = 0 : lstM.TriploWidth1 = 230 : lstM.TriploWidth2 = lstM.Width - lstM.TriploWidth1
        ' The list starts hidden and is shown only after Setup_Display has filled it in the LAYOUT
        ' state.
        lstM.ForeColor = Color.Black : lstM.TriploFont2 = New Font(gstrFontUsed, 10, FontStyle.Bold) : lstM.TriploFont3 = New Font(gstrFontUsed, 8, FontStyle.Regular) : lstM.StandardTextAlignHor = StringAlignment.Near : lstM.Visible = False

        'Visualizzazione
        fMain.SuspendLayout()
        fMain.Controls.Add(lstM)
        ' Adds every entry of the CTL enum except last, all visible, between SuspendLayout and
        ' ResumeLayout so the form lays out only once.
        For i = 0 To CTL.last - 1
            gCtl.Ctl(i).ctl.Visible = True : fMain.Controls.Add(gCtl.Ctl(i).ctl)
        Next

        ' ESC and OK stay hidden while the ADC channels are being enabled. The WAITPROCOK state
        ' shows them once every channel is on.
        gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
        gCtl.Ctl(CTL.BTNESC).ctl.Visible = False

        fMain.ResumeLayout(False)

    End Function

#End Region

    '%%%%%%%%%%%%%%''
    ' - Name: wBoardTest_Automa
    ' - Fn:   Crea la struttura completa della pagina (titolo, bottoni, icone e lista dati)...
    '%%%%%%%%%%%%%%''
#Region "AUTOMA"

    ''' <summary>
    ''' Each call runs at least one pass of the state engine. A state that sets blnExit to True, as
    ''' init and ESC do, runs the next state in the same call, so init goes straight on to LAYOUT
    ''' and ESC goes straight on to done.
    ''' </summary>
    Public Sub wBoardTest_Automa(Optional intMode As Integer = 0, Optional intParam As Integer = -1, Optional intOption As Integer = -1)

        'Static Variables
        Static intStsOld As Integer = -2
        'Local variables
        Dim blnExit As Boolean, intRes As Integer
        Dim idpagNext As PAG, intBtnPressed As Integer
        Dim ioMsgRx As IOMSG, intItem As Integer, intAdcValueChanged As Integer

        'INIZIALIZZAZIONE
        idpagNext = PAG.init : intBtnPressed = -1 : ioMsgRx = -1 : intItem = -1
        ' Index of the next aulstMdata row whose channel is enabled on the next tick. LAYOUT sets
        ' it to 1 because row 0 is the digital row.
        Static intCtlHandling As Integer = 0

        ' Mode 1 is the only way back to init after done, because done leaves intSts at -1, which
        ' matches no state.
        If intMode = 1 Then
            intSts = STS.init
        End If
        If intMode = 2 Then intSts = intParam
        If intMode = 3 Then intBtnPressed = intParam
        If intMode = 4 Then ioMsgRx = intParam : intItem = intOption

        'CICLO MACCHINA
        Do

            blnExit = False
            Application.DoEvents()

            'ENTRY SELECT
            If intSts <> intStsOld Then
                ' intStsOld starts at -2 and done sets it back to -2, so the first pass after each
                ' start always logs the state.
                intStsOld = intSts : io_DebugString("   #app STS: " + intSts.ToString, False)
            End If


            'INPUT SENZA CAMBI DI STATO
            '   ADC changes
            If ioMsgRx > -1 Then
                ' Channel value updates are handled in every state, before the state engine runs.
                Select Case ioMsgRx
                    Case IOMSG.ADCVALUECHANGED
                        idIoAdc = intOption
                        ' Looks for the row that shows the channel in rows 1 onward. If no row
                        ' matches, the loop ends with intRes equal to Length and the guard below
                        ' skips the update.
                        For intRes = 1 To aulstMdata.Length - 1
                            If aulstMdata(intRes).intdat = idIoAdc Then Exit For
                        Next
                        If intRes > 0 And intRes < aulstMdata.Length Then
                            aulstMdata(intRes).dat = gauAdc(idIoAdc).a : lstM.ItemTriploModify(intRes, aulstMdata(intRes).dat, aulstMdata(intRes).itemtype)
                        End If
                End Select
            End If


            'STATE ENGINE   
            Select Case intSts


                'STATE: SEQUENZAMENTO
                Case STS.init
                    ' Sets blnExit so the same call goes on into LAYOUT.
                    app_TogliControlli(fMain)
                    blnExit = True : intSts = STS.LAYOUT


                'STATE: SETUP GRAFICA  
                Case STS.LAYOUT

                    'Setup Controlli (PIC, LABEL, BTN)
                    CtlSetup()

                    'Setup sfondo pagina
                    gblnOnChangePag = False

                    '   Reset variables
                    idIoAdcBitMask = 0
                    ' Setup_Display takes idIoAdc ByRef and leaves it at 0.
                    Setup_Display(idIoAdc)
                    lstM.SelectedIndex = -1 : lstM.Visible = True

                    'att-serv processo lettura AD
                    io_GoProcedure(IOPROC.SERVICE)
                    app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.Attendere))

                    intCtlHandling = 1 : blnOnTest = False
                    intSts = STS.WAITPROCOK


                'STATE: WAIT INPUTS BASE
                Case STS.WAITPROCOK

                    'gestione messaggi asincroni provenienti da uProcessi
                    If ioMsgRx > -1 Then
                        Select Case ioMsgRx
                            Case IOMSG.ORARIO1SEC

                                'Ciclo lettura AD
                                idIoAdc = aulstMdata(intCtlHandling).intdat : idIoAdcBitMask = idIoAdcBitMask Or 1 << idIoAdc
                                io_SetValue(IOTODLL.AD_FLOATVALUE1, idIoAdcBitMask)
                                ' With rows 0 to 4, the ticks handle rows 1, 2, 3 and 4. After the
                                ' fourth tick every listed channel is enabled and the page moves
                                ' on to user input.
                                If intCtlHandling = aulstMdata.Length - 1 Then
                                    app_MsgBox(False, MSGBOXTYP.INFO) : intSts = STS.USERINPUT
                                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = True : gCtl.Ctl(CTL.BTNESC).ctl.Visible = True
                                End If
                                intCtlHandling += 1
                        End Select
                    End If


                'STATE: UTENTE
                Case STS.USERINPUT

                    'BOTTONI
                    If intBtnPressed > -1 Then
                        Select Case intBtnPressed
                            Case CTL.BTNESC
                                ' blnExit makes done run in this same call, with idpagNext as the
                                ' page to start next.
                                blnExit = True : intSts = STS.done : idpagNext = app_GotoPag(gPagp)
                            Case CTL.BTNOK
                                ' Hides OK while the cycle runs. idIoDig = -1 makes the first tick
                                ' move to output 0.
                                gCtl.Ctl(CTL.BTNOK).ctl.Visible = False : idIoDig = -1 : blnOnTest = True
                        End Select
                    End If

                    'ICONA DIGITALI
                    If blnOnTest Then
                        If ioMsgRx > -1 Then
                            If ioMsgRx = IOMSG.ORARIO1SEC Then
                                'wf stampo vuoto...
                                If aulstMdata(0).intdat = 0 Then idIoDig += 1
                                aulstMdata(0).intdat = 1 - aulstMdata(0).intdat
                                aulstMdata(0).itemtype = (IIf(aulstMdata(0).intdat, LSTITEM.STANDARD_RADIO, LSTITEM.NOACTIVE_RADIO))
                                aulstMdata(0).des = idIoDig.ToString + " " + io_DigNameGets(idIoDig)
                                lstM.ItemTriploModify(0, aulstMdata(0).intdat, aulstMdata(0).itemtype, aulstMdata(0).des)
                                ' The cycle stops only after AUX2 has been switched off. OK then
                                ' shows again so the cycle can be started once more.
                                io_IoUtility(IOUTILITY.doWriteDig, , idIoDig, aulstMdata(0).intdat) : If idIoDig = IODIG.AUX2 And aulstMdata(0).intdat = 0 Then blnOnTest = False : gCtl.Ctl(CTL.BTNOK).ctl.Visible = True
                            End If
                        End If
                    End If

                'CONCLUSIONE - CHIUSURA COMUNICAZIONI SERVER/PC
                Case STS.done

                    'PULIZIA GRAFICA
                    fMain.Controls.Remove(lstM) : lstM.Dispose()
                    blnExit = False

                    'Oscuramento Msg
                    If gblnMsgBoxView Then app_MsgBox(False, MSGBOXTYP.INFO)

                    'Nascondo ProgressBar x tutti
                    If gblnPrgBarView Then app_ProgressBar(False, PROGRESSTYP.SETUP)

                    'Sequenzamento e uscita
                    intSts = -1 : intStsOld = -2
                    ' Resets intSts to -1 and intStsOld to -2, then returns the IO process to idle
                    ' before the next page starts.
                    io_GoProcedure(IOPROC.IDLE)
                    app_StartPag(gPag, , idpagNext)

            End Select

            If blnExit = False Then Exit Do
            ' The button is cleared after the first pass so a state reached in the same call
            ' doesn't act on it again.
            intBtnPressed = -1

        Loop

    End Sub

#End Region

#Region "PAGE SPECS"
    ''' <summary>
    ''' Always returns True. The idselect value ends at 0.
    ''' </summary>
    Private Function Setup_Display(ByRef idselect As Integer) As Boolean
        'Local variables
        Dim itm As Integer, adc As ADCVAL, dig As IODIG
        Dim blnStato As Boolean = False

        lstM.ItemsClear()
        idselect = -1

        'setup standard
        blnStato = True
        'stampante e usb x primo in lista...
        itm = 0 : ReDim aulstMdata(itm)
        ' Row 0 is the digital output row. It starts off (intdat 0, shown as "0", inactive radio),
        ' and the test cycle in USERINPUT relies on that starting value.
        aulstMdata(itm).des = "" : aulstMdata(itm).intdat = 0 : aulstMdata(itm).dat = CStr(aulstMdata(itm).intdat) : aulstMdata(itm).app = ""
        aulstMdata(itm).itemtype = LSTITEM.NOACTIVE_RADIO
        aulstMdata(itm).magnify = True


        ' Adds one row for each ADCVAL from B1_REFRIGERANTE to MONITOR_ENVTEMP. The row's intdat
        ' keeps the channel id, so value updates and the bitmask can find it, and "-.-" shows
        ' until the first reading arrives.
        For adc = ADCVAL.B1_REFRIGERANTE To ADCVAL.MONITOR_ENVTEMP
            itm = itm + 1 : ReDim Preserve aulstMdata(itm)
            aulstMdata(itm).des = io_AdcNameGets(adc) : aulstMdata(itm).intdat = adc : aulstMdata(itm).dat = "-.-"
            aulstMdata(itm).itemtype = LSTITEM.STANDARD
        Next

        idselect = 0

        lstM.ItemsAdd(aulstMdata)

        Return blnStato

    End Function
#End Region

End Module

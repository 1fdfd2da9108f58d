''' <summary>
''' Shows the WiFi card name, connected SSID, IP address, subnet mask, gateway and DHCP state on the
''' main form, then waits for OK or Esc to leave the page. uWiFiInfo_Automa is a state machine that
''' is called again and again, and it keeps its state in intSts between calls. The init state clears
''' the form, and LAYOUT calls CtlSetup to create and place the controls. GETINFO fills the controls
''' from the WiFi globals and the gaudtTCPInfo table, and USERINPUT waits for a button id. The done
''' state closes any open message box or progress bar, starts the target page and leaves intSts at
''' -1, which no state matches.
''' </summary>
Module uWiFiInfo
    ''' <summary>
    ''' Indexes into gCtl.Ctl. The first twelve members must stay in label/value pairs, because
    ''' CtlSetup places indexes 0 to 11 by parity: even on the left, odd on the right. last is the
    ''' number of real controls and is not a control itself.
    ''' </summary>
    Private Enum CTL
        LBLCARD
        LBLCARDVALUE
        LBLSSID
        LBLSSIDVALUE
        LBLIPADDRESS
        LBLIPADDRESSVALUE
        LBLSUBNET
        LBLSUBNETVALUE
        LBLGATEWAY
        LBLGATEWAYVALUE
        LBLDHCP
        LBLDHCPVALUE
        BTNESC
        BTNOK
        LBLTITLE
        last
    End Enum
    Private Enum STS
        init
        LAYOUT
        GETINFO
        USERINPUT
        done
    End Enum

    ''' <summary>
    ''' Starts at 0, which is STS.init, so the first call builds the page. After done it holds -1,
    ''' so later calls do nothing until mode 1 or 2 sets it again.
    ''' </summary>
    Dim intSts As STS
    ''' <summary>
    ''' Set while GETINFO fills the page, so a call that arrives while it is still set skips the
    ''' query instead of starting a second one.
    ''' </summary>
    Dim inGetInfo As Boolean = False

    ' ********************************************************************************************************************
    ' La procedura effettua il setup dei controlli
    ' ********************************************************************************************************************
    Const LAY_YBASE = 70
    ''' <summary>
    ''' With LAY_YBASE this gives the vertical span of the six label/value rows, which is divided
    ''' into LAY_NUMxCOL equal steps. Labels sit at x LAY_CTLDX and values at x LAY_CTLX.
    ''' </summary>
    Const LAY_YBOTTOM = 205
    Const LAY_NUMxCOL = 6
    Const LAY_CTLDX = 3
    Const LAY_CTLX = 160
    Dim str As String
    ''' <summary>
    ''' Creates the page controls, writes their starting texts, places them and adds them to fMain.
    ''' Value labels start as "-", and DHCP starts empty, until GETINFO overwrites them.
    ''' </summary>
    Private Function CtlSetup() As Integer
        Dim lngColBase As Integer
        Dim i As Integer
        Dim intRow As Integer
        Dim intDeltaY As Integer
        Dim intYPos As Integer
        Dim intCol As Integer

        lngColBase = LAY_YBASE
        ' Row spacing uses integer division: (205 - 70) \ 6 = 135 \ 6 = 22 pixels.
        intDeltaY = (LAY_YBOTTOM - lngColBase) \ LAY_NUMxCOL

        ' Inizializzazione
        app_InitCtls(CTL.last - 1)

        'Inizializzo il contenuto dei controlli
        i = CTL.LBLCARD
        gCtl.Ctl(i).Text = "Card"

        i = CTL.LBLCARDVALUE
        gCtl.Ctl(i).Text = "-"

        i = CTL.LBLSSID
        gCtl.Ctl(i).Text = lng_Gets(IDS.WIFI_SSID)

        i = CTL.LBLSSIDVALUE
        gCtl.Ctl(i).Text = "-"

        i = CTL.LBLIPADDRESS
        gCtl.Ctl(i).Text = lng_Gets(IDS.Ip_Address)

        i = CTL.LBLIPADDRESSVALUE
        gCtl.Ctl(i).Text = "-"

        i = CTL.LBLSUBNET
        gCtl.Ctl(i).Text = lng_Gets(IDS.Subnet_Mask)

        i = CTL.LBLSUBNETVALUE
        gCtl.Ctl(i).Text = "-"

        i = CTL.LBLGATEWAY
        gCtl.Ctl(i).Text = lng_Gets(IDS.Default_Gateway)

        i = CTL.LBLGATEWAYVALUE
        gCtl.Ctl(i).Text = "-"

        i = CTL.LBLDHCP
        gCtl.Ctl(i).Text = "DHCP"

        i = CTL.LBLDHCPVALUE
        gCtl.Ctl(i).Text = ""

        ' CONTROLLI LBL
        For i = 0 To LAY_NUMxCOL * 2 - 1
            ' Calcolo posizionamento
            intRow = i \ 2 Mod LAY_NUMxCOL
            ' \ binds tighter than Mod, so the row is i \ 2, and Mod 6 changes nothing for i up to
            ' 11. For i = 5 (LBLIPADDRESSVALUE) the row is 2 and intYPos = 70 + 44 - 5 = 109. Odd
            ' i puts a blue value box at x 160, y 114; even i puts a bold description at x 3 on
            ' the same row.
            intYPos = lngColBase + intRow * intDeltaY - 5
            intCol = i Mod 2

            Select Case intCol
                Case 0
                    app_LayoutAndSetCtl(i, _
                        CTLLAYOUTTYPE.DES, LAY_CTLDX, intYPos + LAY_CTLDX, 150, -1, BTNHORMAP.last, CODCOLOR.BLACK, -1, "", ContentAlignment.TopRight)
                    gCtl.Ctl(i).ctl.Font = New Font(gstrFontUsed, 11, FontStyle.Bold)

                Case 1
                    app_LayoutAndSetCtl(i, _
                        CTLLAYOUTTYPE.VAL, LAY_CTLX, intYPos + 5, 140, 20, BTNHORMAP.last, CODCOLOR.BLACK, -1, "", ContentAlignment.TopRight)

                    gCtl.Ctl(i).ctl.BackColor = Color.Blue
                    gCtl.Ctl(i).ctl.Font = New Font(gstrFontUsed, 11, FontStyle.Bold)
            End Select
        Next i

        i = CTL.LBLTITLE
        gCtl.Ctl(i).Text = lng_Gets(IDS.WIFI_WiFi_Info)
        app_LayoutAndSetCtl(i, _
            CTLLAYOUTTYPE.TITLE, 10, 35, -1, 25, BTNHORMAP.last, CODCOLOR.BLUE, -1, "", ContentAlignment.TopRight)

        i = CTL.BTNOK
        gCtl.Ctl(i).Text = lng_Gets(IDS.Ok)
        app_LayoutAndSetCtl(i, _
            CTLLAYOUTTYPE.BTNH, -1, -1, -1, -1, BTNHORMAP.OK, CODCOLOR.BLACK, -1, "", ContentAlignment.TopRight)

        i = CTL.BTNESC
        gCtl.Ctl(i).Text = lng_Gets(IDS.Esc)
        app_LayoutAndSetCtl(i, _
            CTLLAYOUTTYPE.BTNH, -1, -1, -1, -1, BTNHORMAP.ESC, CODCOLOR.BLACK, -1, "", ContentAlignment.TopRight)
        ' FINE IMPAGINAZIONE

        ' Rende visibili i controlli del form
        fMain.SuspendLayout()
        ' Every control from 0 to CTL.last - 1 is made visible and added in one batch between
        ' SuspendLayout and ResumeLayout(False). This keeps the form from laying itself out after
        ' each Add.
        For i = 0 To CTL.last - 1
            gCtl.Ctl(i).ctl.Visible = True
            fMain.Controls.Add(gCtl.Ctl(i).ctl)
        Next i
        fMain.ResumeLayout(False)
    End Function
    ' ********************************************************************************************************************
    '
    '   UITool Automa
    ' ********************************************************************************************************************
    Public Sub uWiFiInfo_Automa( _
        Optional ByVal intMode As Integer = 0, _
        Optional ByVal intParam As Integer = -1, _
        Optional ByVal intOption As Integer = -1)

        Static PagRequesterId As Integer = -2

        Dim blnNext As Boolean
        Dim blnFirst As Boolean
        Dim i As Integer
        Dim intBtnId As Integer
        Dim ioMessage As IOMSG
        Dim SequenceStep As Integer

        ' This is local, so it stays PAG.init unless USERINPUT sets it earlier in the same call.
        ' Jumping straight to done with mode 2 therefore starts PAG.init.
        Dim PagTarget As PAG = modApp.PAG.init

        ' Mode 0 just runs the current state. Mode 1 restarts at init, and mode 2 jumps to the
        ' state in intParam. Mode 3 passes the pressed control index in intParam. Mode 4 passes an
        ' IO message in intParam and a sequence step in intOption. The -1 defaults mean no button
        ' and no message.
        intBtnId = -1
        ioMessage = -1
        SequenceStep = -1

        blnFirst = False

        ' Resetto l'automa
        If intMode = 1 Then intSts = STS.init
        If intMode = 2 Then intSts = intParam

        ' Pressione Tasti
        If intMode = 3 Then intBtnId = intParam

        ' Comandamenti dall'IO
        If intMode = 4 Then
            ioMessage = CType(intParam, IOMSG)
            SequenceStep = intOption
        End If

        ' Each pass runs one state. A state that sets blnNext goes on to the next state in the
        ' same call; otherwise the call returns. So init, LAYOUT and GETINFO normally run together
        ' in a single call.
        Do
            blnNext = False
            ' Lets pending form messages run between passes, for example drawing the controls just
            ' added.
            Application.DoEvents()

            Select Case intSts
                Case STS.init
                    ' Gestione dei controlli:
                    app_TogliControlli(fMain, False)
                    blnNext = True

                    intSts = STS.LAYOUT
                Case STS.LAYOUT

                    ' Blocco un eventuale doppio accesso alla subroutine di layout:
                    If Not blnFirst Then

                        ' SCREEN SETUP
                        CtlSetup()

                        ' blnFirst is local and starts False on every call, so it only blocks a
                        ' second layout within the same call.
                        blnFirst = True
                        gblnOnChangePag = False


                        io_GoProcedure(IOPROC.IDLE, 1000)

                        intSts = STS.GETINFO
                        blnNext = True
                    End If
                ' Everything here runs on the calling thread. After WF_Callback(7, 0, "") comes a
                ' fixed 200 ms sleep, during which the form cannot respond. Then WF_GetInfoTcpIp
                ' is called, and gaudtTCPInfo is read as it stands after that wait.
                Case STS.GETINFO
                    ' chiamata asincrona alla routine di ricerca delle info sulla scheda WiFi
                    If Not inGetInfo Then

                        ' Setto il flag in modo da non accedere ad ulteriori chiamate
                        inGetInfo = True
                        If gblnWFIsConnected Then
                        Else
                        End If

                        ' Popola il form con i dati della scheda WiFi che sta caricando
                        gCtl.Ctl(CTL.LBLCARDVALUE).ctl.Text = gstrWFCardName

                        ' Visualizzo eventuale AP con cui sono connesso
                        gCtl.Ctl(CTL.LBLSSIDVALUE).ctl.Text = gstrWFSSIDConnected

                        ' Invio i dati di Ricerca dell'indirizzo IP
                        ' sulla specifica interfaccia indicata
                        WF_Callback(7, 0, "")

                        ' Aspetto un ragionevole tempo che venga svolto il task
                        ' che interroga le info sull'IP
                        System.Threading.Thread.Sleep(200)

                        ' Interrogo le informazioni raccolte.
                        WF_GetInfoTcpIp()

                        ' Verifico che esista almeno una scheda attiva 
                        ' Compilo le info: 
                        ' Stato 

                        If Not IsNothing(gaudtTCPInfo) Then
                            ' A row is used when its strName equals gstrWFCardName, and if several
                            ' rows match, the last one wins. If none matches, the values keep
                            ' their "-" placeholders and DHCP stays blank. The IP is shown as it
                            ' is, while an empty gateway or subnet shows "(none)".
                            For i = 0 To gaudtTCPInfo.Length - 1

                                ' Identifico la scheda attiva (WiFi o LAN)
                                If gstrWFCardName = gaudtTCPInfo(i).strName Then

                                    'NESSUN CONTROLLO SULLA CORRETTA ASSEGNAZIONE DELL'IP MA:
                                    'PER I CAMPI VUOTI SI VISUALIZZA "NONE" poichè il campo vuoto sembra un errore

                                    ' Indirizzo IP 
                                    gCtl.Ctl(CTL.LBLIPADDRESSVALUE).ctl.Text = gaudtTCPInfo(i).strIP

                                    ' Gateway
                                    gCtl.Ctl(CTL.LBLGATEWAYVALUE).ctl.Text = IIf( _
                                        gaudtTCPInfo(i).strGateway = "", _
                                        "(none)", _
                                        gaudtTCPInfo(i).strGateway)

                                    ' Subnet mask
                                    gCtl.Ctl(CTL.LBLSUBNETVALUE).ctl.Text = IIf( _
                                        gaudtTCPInfo(i).strSubnetMask = "", _
                                         "(none)", _
                                         gaudtTCPInfo(i).strSubnetMask)

                                    ' Stato del DHCP 
                                    gCtl.Ctl(CTL.LBLDHCPVALUE).ctl.Text = IIf( _
                                       gaudtTCPInfo(i).blnDhcpEnabled, _
                                       "enabled", _
                                       "disabled")

                                End If
                            Next i
                        End If

                        ' blnNext is not set here, so the call returns once the page is filled.
                        ' The guard flag is cleared only after the state has moved on.
                        intSts = STS.USERINPUT
                        inGetInfo = False
                    End If

                Case STS.USERINPUT

                    ' GESTIONE MESSAGGI ASIMCRONI PROVENIENTI DALL'IO
                    If ioMessage = IOMSG.IDLE Then
                    End If

                    ' GESTIONE EVENTI INTERFACCIA
                    If intBtnId > -1 Then
                        ' Only ESC and OK are handled, and each only while its control is enabled.
                        ' Both end the page with the target from app_GotoPag(gPagp). Any other id
                        ' leaves the page in USERINPUT.
                        Select Case intBtnId

                            Case CTL.BTNESC
                                ' INDIETRO
                                If gCtl.Ctl(CTL.BTNESC).ctl.Enabled Then
                                    ' Passo il comando di richiesta del nuovo layout
                                    blnNext = True
                                    intSts = STS.done

                                    ' Setto il rientro ad un pagina specifica: 
                                    PagTarget = app_GotoPag(gPagp)

                                End If

                            Case CTL.BTNOK
                                ' PROSEGUI
                                If gCtl.Ctl(CTL.BTNOK).ctl.Enabled Then
                                    blnNext = True
                                    intSts = STS.done

                                    ' Setto il rientro ad un pagina specifica: 
                                    PagTarget = app_GotoPag(gPagp)

                                End If
                                blnFirst = False

                        End Select
                    End If

                ' Reached in the same call as the button press, so PagTarget still holds the
                ' target set in USERINPUT. It then sends IO back to idle and starts that page.
                Case STS.done
                    blnNext = False
                    If gblnMsgBoxView Then
                        app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")
                    End If

                    If gblnPrgBarView Then
                        app_ProgressBar(False, PROGRESSTYP.SETUP, 0, 100)
                    End If

                    ' -1 is outside STS, so the Select matches no Case until mode 1 or 2 resets
                    ' the state.
                    intSts = -1

                    PagRequesterId = -2

                    io_GoProcedure(IOPROC.IDLE, 0)
                    app_StartPag(gPag, -1, PagTarget)


            End Select
            If Not blnNext Then Exit Do
            ' A button id is used up by one pass, so a state reached through blnNext never sees
            ' the same press again.
            intBtnId = -1
        Loop

    End Sub
End Module

''' <summary>
''' Drives a page that scans for WiFi networks, lists them strongest first and connects to the one
''' the user picks, either from the list or by typing a hidden SSID, then rescans to show the new
''' connection. uWiFi_Automa is a state machine that is called again for each reset, state change,
''' button or message-box event. Within one call it keeps stepping while a state sets blnOK, and
''' returns to wait for the next event when no state does. CtlSetup builds the labels, buttons and
''' list on fMain from the init state. GetWiFiSSID merges the preferred networks into
''' gaudtWIFIAvailable, sorts that array and fills the list, so the row the user selects is used
''' directly as an index into the array. The module fields keep the state, counters and typed SSID
''' between calls.
''' </summary>
Module uWiFi

    '''macchina a stati finiti
    Private intSts As STS

    '''oggetto lista
    Private lstM As clsLstMobile

    '''struttura dati di visualizzazione della lista 
    Private aulstMdata() As UDT_LSTCOLITEM

    ''' <summary>
    ''' Counts progress ticks while waiting for the scan, and is reused in POSTCONNECT to count
    ''' message-box events with code 0; each of those two paths sets it to 0 before using it.
    ''' </summary>
    Private intBlink As Integer
    ''' <summary>
    ''' Counts passes of the WAITFORLIST loop; every 1000 passes adds one to intBlink.
    ''' </summary>
    Private intProgress As Integer

    ''''valore di reset time out
    Private intTOScanWiFi As Integer

    ''' <summary>
    ''' True while the input box asks for a hidden SSID rather than a passcode;
    ''' USERINPUT_PASSCODE_SSID uses it to decide what the OK button confirms.
    ''' </summary>
    Private blnInputSSID As Boolean
    ''' <summary>
    ''' Hidden SSID kept between the SSID step and the passcode step; a non-empty value makes the
    ''' connect step use it instead of the list selection, and it is cleared once used.
    ''' </summary>
    Private strInputSSID As String

    ''' <summary>
    ''' Buffers for the card name and the connected SSID, filled by WF_GetCardConnectedSSID in
    ''' POSTCONNECT and reallocated before each call.
    ''' </summary>
    Private strC As String = Nothing
    Private strS As String = Nothing

    ''' <summary>
    ''' Values double as indices into gCtl.Ctl and as the button codes received in intCtlCode, so
    ''' their order matters: CtlSetup adds LBLTITLE through BTNSCAN, and USERINPUT_PASSCODE_SSID
    ''' accepts only codes below BTNSCAN.
    ''' </summary>
    Private Enum CTL
        LBLTITLE
        LBLMSGVAL
        BTNESC
        BTNOK  'bottone che viene disabilitato quando non è visibile la lista
        BTNSCAN
        ''' <summary>
        ''' Marks the end of the enum; CtlSetup passes last - 1, the highest control index.
        ''' </summary>
        last
    End Enum
    ''' <summary>
    ''' States of uWiFi_Automa; the value -1 that done stores matches none of them, so later calls
    ''' do nothing until a reset (intMode 1) or an explicit state (intMode 2).
    ''' </summary>
    Private Enum STS
        init
        CHECK_CARD
        USERINPUT
        GETKEY
        GETSSID
        USERINPUT_PASSCODE_SSID
        REQUESTLIST
        WAITFORLIST
        WIFILIST
        POSTCONNECT
        done
    End Enum

    ''' <summary>
    ''' Builds the page: it reserves the control slots, lays out two labels and three buttons,
    ''' creates a hidden three-part (Triplo) clsLstMobile list and adds everything to fMain. It is
    ''' called from the init state after app_TogliControlli has cleared the form.
    ''' </summary>
    Private Function CtlSetup() As Integer
        Dim i As Integer
        Dim cTmp As Integer

        '---------------------------------
        'deifnizione dei controlli mobile
        '---------------------------------
        app_InitCtls(CTL.last - 1)

        cTmp = CTL.LBLTITLE 'titolo lista
        gCtl.Ctl(cTmp).Text = "..."
        app_LayoutAndSetCtl(cTmp, CTLLAYOUTTYPE.MSG, 10, 38, -1, 35, BTNHORMAP.last _
         , CODCOLOR.BLUE, -1, "", ContentAlignment.TopRight)

        cTmp = CTL.LBLMSGVAL ' messaggi vari
        gCtl.Ctl(cTmp).Text = ""
        app_LayoutAndSetCtl(cTmp, CTLLAYOUTTYPE.MSG, 10, 85, -1, 115, BTNHORMAP.last _
         , CODCOLOR.BLACK, -1, "", ContentAlignment.TopRight)

        cTmp = CTL.BTNESC 'bottone escape
        gCtl.Ctl(cTmp).Text = lng_Gets(IDS.Esc)
        app_LayoutAndSetCtl(cTmp, CTLLAYOUTTYPE.BTNH, -1, -1, -1, -1, BTNHORMAP.ESC, CODCOLOR.BLACK, -1, "", ContentAlignment.TopRight)

        cTmp = CTL.BTNSCAN 'bottone scan  
        gCtl.Ctl(cTmp).Text = "SCAN"
        app_LayoutAndSetCtl(cTmp, CTLLAYOUTTYPE.BTNH, -1, -1, -1, -1, BTNHORMAP.H1, CODCOLOR.BLACK, -1, "", ContentAlignment.TopRight)

        cTmp = CTL.BTNOK 'bottone valido  
        gCtl.Ctl(cTmp).Text = lng_Gets(IDS.Ok)
        app_LayoutAndSetCtl(cTmp, CTLLAYOUTTYPE.BTNH, -1, -1, -1, -1, BTNHORMAP.OK, CODCOLOR.BLACK, -1, "", ContentAlignment.TopRight)


        '-----------------------------------
        ' definizione della lista
        '-----------------------------------
        lstM = New clsLstMobile
        ' The list starts hidden with no selected row (SelectedIndex -1); WIFILIST shows it only
        ' once at least one network has been found.
        lstM.Triplo = True
        lstM.BackColor = System.Drawing.Color.White
        lstM.ColFrame = System.Drawing.Color.Black
        lstM.Font = New System.Drawing.Font(gstrFontUsed, 12, FontStyle.Bold)
        lstM.FontMini = New System.Drawing.Font(gstrFontUsed, 8, FontStyle.Regular)
        lstM.ForeColor = System.Drawing.Color.Black
        lstM.Grid = True
        lstM.HeightItem = 26
        lstM.LeftTextItem = 1
        lstM.Location = New System.Drawing.Point(5, 75)
        lstM.Name = "lstM"
        lstM.ScrollVerticalVisible = True
        lstM.SelectedIndex = -1
        lstM.Size = New System.Drawing.Size(310, 140)
        lstM.Text = ""
        lstM.TopTextItem = 0
        lstM.TriploWidth1 = 210
        lstM.TriploWidth2 = 70
        lstM.TriploBackcolor2 = System.Drawing.Color.White
        lstM.ForeColor = System.Drawing.Color.Black
        lstM.TriploForecolor2 = System.Drawing.Color.Blue
        lstM.TriploForecolor3 = System.Drawing.Color.White
        lstM.TriploFont2 = New System.Drawing.Font(gstrFontUsed, 8, FontStyle.Regular)
        lstM.TriploFont3 = New System.Drawing.Font(gstrFontUsed, 10, FontStyle.Bold)
        lstM.StandardTextAlignHor = StringAlignment.Near
        lstM.Visible = False

        '-----------------------
        'SU FORM
        '-----------------------
        fMain.lblMsgBottom.Text = "Press HELP to Search"

        '----------------------
        'aggiungiamo alla fom 
        '----------------------
        fMain.SuspendLayout()
        ' The list is added before the labels and buttons; SuspendLayout and ResumeLayout(False)
        ' batch the additions without forcing an immediate layout pass.
        fMain.Controls.Add(lstM)

        'Loop per i controlli normali
        '-----------------------------
        i = CTL.LBLTITLE
        ' Covers every control from LBLTITLE to BTNSCAN, which is all five slots, since BTNSCAN is
        ' the last entry before last.
        Do While i <= CTL.BTNSCAN
            gCtl.Ctl(i).ctl.Visible = True
            fMain.Controls.Add(gCtl.Ctl(i).ctl)
            i += 1
        Loop
        fMain.ResumeLayout(False)

    End Function

    ''' <summary>
    ''' macchina a stati del modulo
    ''' </summary>
    ''' <remarks>
    ''' <code>
    ''' 'intMode
    ''' 'enIndotosts = 2 per settare lo stato
    ''' 'enIindotosts = 1  reset  
    ''' 'enIindotosts = 3 per evento bottone 
    ''' '                 intParam= codice evento
    ''' 'enIindotosts = 4 per evento MSGBox 
    ''' '                 intParam= codice evento
    ''' '                 intOption= se la msgb oveva input data i.e. codice evento =5 valore impostato
    ''' </code>
    ''' </remarks>
    Public Sub uWiFi_Automa(Optional ByVal intMode As Integer = 0, Optional ByVal intParam As Integer = -1, Optional ByVal intOption As Integer = -1)
        ' Page result passed to app_StartPag in done; it stays PAG.init unless a path to done sets
        ' it through app_GotoPag(gPagp).
        Dim intResult As PAG
        Dim intCtlCode As Integer
        Dim intOTT As Integer
        Dim intIMSG As IOMSG
        Dim blnOK As Boolean
        ' Static, so it survives between calls; comparing it with intSts logs each state change
        ' only once. done sets it to -2 so that the first state of the next run is logged.
        Static intLastSts As Integer = STS.done
        Dim blnWifiListAvailable As Boolean
        Dim lIP As Long
        Dim nLen As Integer
        Dim intAuth As Integer = -1
        Dim intPrivacy As Integer = -1
        ' Static counter of post-connect rescans. POSTCONNECT sets it to 1, and WIFILIST rescans
        ' while it is 1 or 2 and resets it to 0 once it passes 2, so a connection is followed by
        ' two extra scans.
        Static intRetry As Integer = 0
        Dim strSsid As String
        Dim strStringKey As String

        ' Event inputs start at -1, and only the mode that supplies them fills them: mode 3 sets
        ' intCtlCode, mode 4 sets intIMSG and intOTT, and modes 1 and 2 force the state. Mode 0
        ' just reruns the current state.
        intResult = PAG.init
        intCtlCode = -1
        intIMSG = -1
        intOTT = -1
        If intMode = 1 Then intSts = STS.init
        If intMode = 2 Then intSts = intParam
        If intMode = 3 Then intCtlCode = intParam
        If intMode = 4 Then intIMSG = intParam : intOTT = intOption

        ' Each pass runs one state. A state that sets blnOK moves on at once in the same call;
        ' otherwise the loop exits and the module waits for the next event. DoEvents keeps the
        ' form responsive during long chains such as the scan wait.
        Do 'loop modificato per girare nella macchina a stati
            blnOK = False
            Application.DoEvents()

            If intSts <> intLastSts Then
                intLastSts = intSts
                io_DebugString("   #WIFI STS: " & CType(intSts, STS).ToString, False)
            End If

            Select Case intSts
                Case STS.init

                    ' Clears the previous page's controls before CtlSetup adds this page's own.
                    app_TogliControlli(fMain, False)


                    CtlSetup()

                    'fa qui quello che fa app_setupcontrols()
                    gblnOnChangePag = False

                    ' A fresh run starts with no pending post-connect rescans, no empty-scan count
                    ' and the input box in passcode mode.
                    intRetry = 0
                    intTOScanWiFi = 0
                    blnInputSSID = False

                    gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.WIFI_search_networks)
                    gCtl.Ctl(CTL.BTNOK).ctl.Enabled = True
                    ' Scan is disabled and hidden here; later states change only its Enabled flag.
                    gCtl.Ctl(CTL.BTNSCAN).ctl.Enabled = False
                    gCtl.Ctl(CTL.BTNSCAN).ctl.Visible = False

                    gCtl.Ctl(CTL.BTNESC).ctl.Enabled = True
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Visible = True

                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.Attendere_ELLIPSIS)

                    intSts = STS.CHECK_CARD

                    blnOK = True

                ' Refreshes the wireless service before scanning. A result of -2 is treated as a
                ' hardware failure: an alarm is shown and the page is left through done. Any other
                ' result goes on to REQUESTLIST.
                Case STS.CHECK_CARD
                    intSts = STS.REQUESTLIST
                    blnOK = True

                    lIP = WF_RefreshWzc()
                    If lIP = -2 Then 'rotura hw
                        app_MsgBox(True, MSGBOXTYP.ALARM, lng_Gets(IDS.NET_Network_not_available) & vbLf & lng_Gets(IDS.Retry), 5000, False, "")
                        blnOK = True
                        intSts = STS.done
                        intResult = app_GotoPag(gPagp)
                    End If

                    ' Runs on both outcomes, so the title is also set on the failure path before
                    ' done runs.
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.WIFI_Available_Wireless_Networks)

                Case STS.REQUESTLIST

                    ' All buttons are disabled during the scan and are enabled again in WIFILIST
                    ' once a list is shown.
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Visible = True
                    gCtl.Ctl(CTL.BTNOK).ctl.Enabled = False
                    gCtl.Ctl(CTL.BTNSCAN).ctl.Enabled = False
                    gCtl.Ctl(CTL.BTNESC).ctl.Enabled = False
                    fMain.lblMsgBottom.Visible = False
                    '-----------------------------------------
                    ' viene lanciato qui un thread
                    ' qui ci si mette in loop di attesa 
                    ' (fino a che non arriva la risposta)
                    '-----------------------------------------
                    intProgress = 0
                    ' The counters for the wait in WAITFORLIST restart at 0 for every scan.
                    intBlink = 0
                    Threading.Thread.Sleep(500)
                    Application.DoEvents()
                    ' Sets up the progress bar on a 0 to 100 range, then WF_Callback and
                    ' WF_ScanSSID start the scan, which WAITFORLIST then polls.
                    app_ProgressBar(True, PROGRESSTYP.SETUP, 0, 100)
                    WF_Callback(1, 0, "")
                    WF_ScanSSID()
                    intSts = STS.WAITFORLIST
                    blnOK = True

                ' Busy-waits inside the same call: blnOK stays True, so the loop keeps running
                ' with DoEvents until the list is ready. After 6 × 1000 passes (intBlink > 5) the
                ' list is taken as ready after reading the connected SSID; a True already held by
                ' the global gblnWFListReady ends the wait sooner.
                Case STS.WAITFORLIST

                    blnOK = True
                    intProgress += 1
                    If intProgress Mod 1000 = 0 Then
                        intBlink += 1
                        ' intBlink Mod 100 keeps the bar value within 0 to 99.
                        app_ProgressBar(True, PROGRESSTYP.VALUE, intBlink Mod 100, 100)
                    End If
                    'blink con frequenza 1Hz la barra di scan
                    If intBlink > 5 Then
                        WiFi_GetConnectedSSID()
                        gblnWFListReady = True
                    End If

                    If gblnWFListReady Then
                        ' Cleared on use so that the next scan waits again.
                        gblnWFListReady = False
                        intSts = STS.WIFILIST
                        app_ProgressBar(True, PROGRESSTYP.AUTOTERMINATE, 0, 100)
                        blnOK = True
                    End If

                ' Rebuilds the list from the scan results. With results, the user is asked to pick
                ' a network. Without results the scan is repeated, and the 11th empty result in a
                ' row gives up with a network alarm and leaves the page.
                Case STS.WIFILIST

                    '-------------------------------------------------
                    '             SCAN CONCLUSO
                    '-------------------------------------------------
                    blnWifiListAvailable = GetWiFiSSID()

                    If blnWifiListAvailable Then
                        gCtl.Ctl(CTL.LBLMSGVAL).ctl.Visible = False 'toglie il messaggio "Attendere..."
                        lstM.Visible = True

                        'se seleziono programmaticamente l'item 
                        'parte l'evento di selezione
                        '--------------------------------------
                        lstM.SelectedIndex = 0
                        ' ItemVisible brings the selected row into view, and Focus lets the keys
                        ' drive the list.
                        lstM.ItemVisible(lstM.SelectedIndex)
                        lstM.Focus()
                        gCtl.Ctl(CTL.BTNESC).ctl.Enabled = True
                        gCtl.Ctl(CTL.BTNOK).ctl.Enabled = True
                        gCtl.Ctl(CTL.BTNSCAN).ctl.Enabled = True
                        If gblnPrgBarView Then app_ProgressBar(False, PROGRESSTYP.SETUP, 0, 100)

                        ' A successful scan resets the empty-scan count.
                        intTOScanWiFi = 0
                        WF_RefreshWzc()

                        blnOK = True
                        intSts = STS.USERINPUT

                        ' After a connection intRetry is 1, 2 or 3. Values 1 and 2 show a wait
                        ' message and trigger another scan. The value 3 ends the sequence and
                        ' leaves the list shown, with Scan disabled and the bottom hint hidden.
                        If intRetry > 0 Then
                            fMain.lblMsgBottom.Visible = False
                            gCtl.Ctl(CTL.BTNSCAN).ctl.Enabled = False

                            If intRetry > 2 Then
                                intRetry = 0
                            Else
                                app_MsgBox(True, MSGBOXTYP.ALARM, lng_Gets(IDS.Attendere_prego) & vbLf & lng_Gets(IDS.Attendere_ELLIPSIS), 5000, False, "")
                                intRetry += 1
                                intTOScanWiFi = 0
                                blnInputSSID = False
                                intSts = STS.REQUESTLIST
                                blnOK = True
                            End If
                        Else
                            ' Normal case: the "Press HELP to Search" hint and the Scan button
                            ' become available.
                            fMain.lblMsgBottom.Visible = True
                            gCtl.Ctl(CTL.BTNSCAN).ctl.Enabled = True
                        End If


                    Else
                        ' Example: results that are empty ten times in a row send the machine back
                        ' to REQUESTLIST each time; on the eleventh the count is 11 > 10 and the
                        ' page closes.
                        intTOScanWiFi += 1
                        If intTOScanWiFi > 10 Then
                            'errore hardware!!!
                            app_MsgBox(True, MSGBOXTYP.ALARM, lng_Gets(IDS.NET_Network_not_available) & vbLf & lng_Gets(IDS.Retry), 5000, False, "")
                            intTOScanWiFi = 0
                            WF_RefreshWzc()
                            Application.DoEvents()
                            blnOK = True
                            intSts = STS.done
                            intResult = app_GotoPag(gPagp)
                        Else
                            intSts = STS.REQUESTLIST
                            blnOK = True
                        End If
                    End If


                ' Waits for a button. With no event (intCtlCode -1) blnOK stays False and the call
                ' returns. Codes from CTL and IOMSG share this Select, so the first Case that
                ' matches a value wins.
                Case STS.USERINPUT
                    If intCtlCode > -1 Then
                        Select Case intCtlCode
                            Case CTL.BTNESC
                                blnOK = True
                                intSts = STS.done
                                intResult = app_GotoPag(gPagp)
                            ' A rescan goes back to init, which rebuilds the page controls and the
                            ' list from scratch.
                            Case CTL.BTNSCAN, IOMSG.EXITPAG_SCAN  'scan rilanciato da bottone speciale
                                intRetry = 0
                                intTOScanWiFi = 0
                                blnInputSSID = False
                                intSts = STS.init
                                blnOK = True

                            ' A SCANCHANGED event leads to the hidden-SSID prompt rather than to a
                            ' rescan.
                            Case IOMSG.SCANCHANGED  'scan rilanciato da cambio del memstick
                                intSts = STS.GETSSID
                                blnOK = True

                            ' OK starts the connect path for the selected row by asking for its
                            ' passcode.
                            Case CTL.BTNOK
                                intSts = STS.GETKEY
                                blnOK = True
                        End Select
                    End If


                ' Reached both for a listed network and after a hidden SSID was typed. It clears
                ' blnInputSSID so that the next OK is read as the passcode, and disconnects the
                ' current network before asking.
                Case STS.GETKEY
                    blnInputSSID = False
                    '-------------------------------------------------
                    'è stato invocato il bottone ok
                    'e ora si chiede la password
                    '-------------------------------------------------
                    WF_Disconnect()
                    Application.DoEvents()
                    app_InputBox(True, INPUTBOXTYP.ALFANUMERIC, lng_Gets(IDS.WIFI_Insert_the_Passcode), 30, False, "")
                    intSts = STS.USERINPUT_PASSCODE_SSID
                    blnOK = True

                ' Sets blnInputSSID so that the OK in USERINPUT_PASSCODE_SSID stores the text as
                ' the SSID and returns to GETKEY for the passcode.
                Case STS.GETSSID
                    blnInputSSID = True
                    Application.DoEvents()
                    app_InputBox(True, INPUTBOXTYP.ALFANUMERIC, "Insert hidden SSID", 13, False, "")
                    intSts = STS.USERINPUT_PASSCODE_SSID
                    blnOK = True

                ' Only visible controls with codes below BTNSCAN are accepted here, so any code at
                ' or above BTNSCAN is ignored while the input box is open. The hidden-SSID path
                ' runs GETSSID, then OK stores the SSID, then GETKEY, then OK connects.
                Case STS.USERINPUT_PASSCODE_SSID
                    If intCtlCode > -1 And intCtlCode < CTL.BTNSCAN Then
                        If gCtl.Ctl(intCtlCode).ctl.Visible Then
                            Select Case intCtlCode
                                Case CTL.BTNESC
                                    blnOK = True
                                    intSts = STS.done
                                    intResult = app_GotoPag(gPagp)
                                Case CTL.BTNOK
                                    If blnInputSSID Then
                                        ' The typed SSID is kept in strInputSSID so that the
                                        ' passcode step can still use it after the box is reopened
                                        ' for the key.
                                        strInputSSID = txtMobInput.Text
                                        app_InputBox(False, INPUTBOXTYP.ALFANUMERIC, "", -1, False, "")
                                        Application.DoEvents()
                                        intSts = STS.GETKEY
                                        blnOK = True

                                    Else
                                        ' Buttons stay disabled through the connection attempt;
                                        ' they are enabled again when a later WIFILIST shows the
                                        ' list.
                                        gCtl.Ctl(CTL.BTNSCAN).ctl.Enabled = False
                                        gCtl.Ctl(CTL.BTNOK).ctl.Enabled = False
                                        gCtl.Ctl(CTL.BTNESC).ctl.Enabled = False

                                        'qui presumo che abbia inserito la pass
                                        'la leggo 
                                        strStringKey = txtMobInput.Text
                                        app_InputBox(False, INPUTBOXTYP.ALFANUMERIC, "", -1, False, "")

                                        Application.DoEvents()

                                        ' A stored hidden SSID takes priority over the list and is
                                        ' cleared, so the next connection uses the list again. A
                                        ' manual entry uses the fixed auth and privacy codes 7 and
                                        ' 6 instead of values from a scan.
                                        If strInputSSID <> "" Then
                                            strSsid = strInputSSID
                                            strInputSSID = ""
                                            If strSsid <> "" Then
                                                intAuth = 7
                                                intPrivacy = 6
                                            End If
                                        Else
                                            ' SelectedIndex indexes gaudtWIFIAvailable directly;
                                            ' this holds because GetWiFiSSID builds row i from
                                            ' array entry i after sorting that same array.
                                            strSsid = gaudtWIFIAvailable(lstM.SelectedIndex).strName
                                            app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.WIFI_Connecting_to) & vbLf & strSsid, -1, False, "")
                                            intAuth = gaudtWIFIAvailable(lstM.SelectedIndex).intAutenticationMode
                                            intPrivacy = gaudtWIFIAvailable(lstM.SelectedIndex).intPrivacy
                                        End If
                                        blnInputSSID = False
                                        app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.WIFI_Connecting_to) & vbLf & strSsid, -1, False, "")
                                        ' A refresh and a one-second pause come before the
                                        ' connection call.
                                        WF_RefreshWzc()

                                        Threading.Thread.Sleep(1000)
                                        lIP = WF_ConnectSSID(strSsid, strStringKey, intAuth, intPrivacy)


                                        ' A return of 0 from WF_ConnectSSID is reported as an
                                        ' invalid passcode, and the list is scanned again. Any
                                        ' other value goes to POSTCONNECT with intBlink reset, so
                                        ' it can count message events.
                                        If lIP = 0 Then

                                            app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")
                                            app_MsgBox(True, MSGBOXTYP.ALARM, lng_Gets(IDS.WIFI_Invalid_passcode) & vbLf & strSsid, 3500, False, "")
                                            intSts = STS.REQUESTLIST
                                            blnOK = True

                                        Else
                                            blnOK = True
                                            intBlink = 0
                                            intSts = STS.POSTCONNECT
                                        End If

                                    End If
                            End Select
                        End If
                    End If


                ' Waits for message-box events with code 0 (intMode 4); each one raises intBlink,
                ' and on the second one the connection result is read. The call that arrives here
                ' from the connect step has no such event, so it returns without a change.
                Case STS.POSTCONNECT


                    If intIMSG = 0 Then 'server libero
                        intBlink += 1
                    End If

                    If intBlink = 2 Then
                        intBlink = 0
                        If gblnMsgBoxView Then app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")

                        ' These are 255-character buffers filled with Chr(0).
                        ' WF_GetCardConnectedSSID fills them, and the code keeps the text before
                        ' the first Chr(0).
                        strC = StrDup(255, Chr(0))
                        strS = StrDup(255, Chr(0))

                        gintWFStatus = WF_GetCardConnectedSSID(strC, strS)

                        ' Defaults apply when nothing is reported. A status below 0 keeps "(none)"
                        ' for both values, 0 sets only the card name, and a status above 0 also
                        ' sets the SSID and marks the unit as connected.
                        gstrWFCardName = "(none)"
                        gstrWFSSIDConnected = "(none)"
                        gblnWFIsConnected = False
                        If gintWFStatus >= 0 Then
                            nLen = strC.IndexOf(Chr(0))
                            gstrWFCardName = strC.Substring(0, nLen)
                            If gintWFStatus > 0 Then
                                nLen = strS.IndexOf(Chr(0))
                                gstrWFSSIDConnected = strS.Substring(0, nLen)
                                gblnWFIsConnected = True
                            End If

                        End If
                        ' intRetry = 1 starts the post-connect rescans handled in WIFILIST, so the
                        ' list then shows the new connection.
                        intRetry = 1
                        intTOScanWiFi = 0
                        blnInputSSID = False
                        intSts = STS.REQUESTLIST
                        blnOK = True
                    End If


                ' Tears down the page: it removes and disposes the list, closes any open message,
                ' progress or input box, then starts page gPag with intResult. blnOK False ends
                ' the loop.
                Case STS.done
                    'reset delle variabili
                    '---------------------
                    fMain.Controls.Remove(lstM)
                    lstM.Dispose()
                    fMain.lblMsgBottom.Visible = False

                    blnOK = False

                    'spegnere tutto

                    If gblnMsgBoxView Then app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")
                    If gblnPrgBarView Then app_ProgressBar(False, PROGRESSTYP.SETUP, 0, 100)
                    If gblnInputBoxView Then app_InputBox(False, INPUTBOXTYP.ALFANUMERIC, "", -1, False, "")

                    ' The value -1 matches no state, so stray calls after leaving the page do
                    ' nothing, and -2 makes sure the next state is logged.
                    intSts = -1
                    intLastSts = -2
                    app_StartPag(gPag, -1, intResult)

            End Select
            If blnOK = False Then Exit Do
            'qui si riparte da capo di un loop che gira
            '----------------------------------------------
            intCtlCode = -1
        Loop
    End Sub
    ''''compare function
    Private Function PerSegnaleCrescente( _
      ByVal occurrences1 As UDT_WIFISSID, _
      ByVal occurrences2 As UDT_WIFISSID _
   ) As Integer

        ' Array.Sort comparer on UDT_WIFISSID that orders by intSignal in ascending order.
        Return occurrences1.intSignal.CompareTo(occurrences2.intSignal)

    End Function
    ''''compare function
    Private Function PerSegnaleDeCrescente( _
     ByVal occurrences1 As UDT_WIFISSID, _
     ByVal occurrences2 As UDT_WIFISSID _
  ) As Integer

        ' Swapping the operands gives descending intSignal order; GetWiFiSSID uses it so that the
        ' strongest network becomes row 0.
        Return occurrences2.intSignal.CompareTo(occurrences1.intSignal)

    End Function
    ''''compare function
    Private Function PerNome( _
   ByVal occurrences1 As UDT_WIFISSID, _
   ByVal occurrences2 As UDT_WIFISSID _
) As Integer

        ' Orders by strName through String.Compare.
        Return String.Compare(occurrences1.strName, occurrences2.strName)

    End Function


    ''' <summary>
    ''' mette le risorse wifi nella lista
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>interroga il driver risponde subito non ci sono stati bloccanti
    ''' utilizza la struttura dati della lista
    ''' mette nella lista le risorse wifi 
    '''    </remarks>
    Private Function GetWiFiSSID() As Boolean
        ' Bar count derived from the signal in dBm.
        Dim intSign As Integer
        Dim strTmp As String
        Dim i As Integer
        Dim j As Integer
        Dim intK As Integer
        Dim intX As Integer
        Dim blnFound As Boolean
        i = 0
        Dim blnWifiListAvailable As Boolean = False
        Dim blnErr As Boolean = False

        ' Starts with a one-element array; it is passed to the list only when at least one entry
        ' was filled.
        ReDim aulstMdata(i)

        ' Merges the preferred networks into the available ones, only when both arrays exist and
        ' the available array is not empty. A preferred name found among the scanned entries marks
        ' that entry as preferred and clears the preferred entry's out-of-range flag; a name that
        ' is not found is appended with its own flags.
        If IsNothing(gaudtWIFIPreferred) = False Then
            If IsNothing(gaudtWIFIAvailable) = False Then
                If gaudtWIFIAvailable.Length > 0 Then
                    j = gaudtWIFIAvailable.Length - 1
                    ' intX keeps the last index of the scanned entries, so appended preferred
                    ' entries are not matched against later preferred names.
                    intX = j
                    If gaudtWIFIPreferred.Length > 0 Then
                        For i = 0 To gaudtWIFIPreferred.Length - 1
                            blnFound = False
                            For intK = 0 To intX
                                If gaudtWIFIPreferred(i).strName = gaudtWIFIAvailable(intK).strName Then
                                    blnFound = True
                                    gaudtWIFIAvailable(intK).blnPreferred = True
                                    gaudtWIFIPreferred(i).blnOutOfRange = False
                                End If
                            Next intK
                            If blnFound = False Then
                                j += 1
                                ' gaudtWIFIAvailable is changed in place, and the appended entries
                                ' stay in it.
                                ReDim Preserve gaudtWIFIAvailable(j)
                                gaudtWIFIAvailable(j) = gaudtWIFIPreferred(i)
                            End If
                        Next i
                    End If
                End If
            End If
        End If

        If IsNothing(gaudtWIFIAvailable) = False Then
            If gaudtWIFIAvailable.Length > 0 Then
                'ordinate per potenza 
                lstM.ItemsClear()
                ' Sorted strongest first; row i of the list is built from entry i, so intdat
                ' always equals the row index.
                Array.Sort(gaudtWIFIAvailable, AddressOf PerSegnaleDeCrescente)
                i = 0
                For j = 0 To gaudtWIFIAvailable.Length - 1

                    'inserimento in lista con i gaudtWIFI
                    'l'indice dell'array viene messo in uldtdata.idata
                    ReDim Preserve aulstMdata(i)
                    aulstMdata(i).des = gaudtWIFIAvailable(j).strName
                    blnWifiListAvailable = True
                    aulstMdata(i).intdat = j
                    aulstMdata(i).itemtype = LSTITEM.STANDARD_SUPPLEMENTARE
                    If gaudtWIFIAvailable(j).blnPreferred Then
                        aulstMdata(i).des1 = "Preferred"
                        ' "©" marks the preferred network the unit is connected to, and "†" a
                        ' preferred network that is out of range. Either mark also changes the
                        ' title; when both apply, the out-of-range text wins because it is set
                        ' later.
                        If gstrWFSSIDConnected = gaudtWIFIAvailable(j).strName Then
                            aulstMdata(i).app = "©"
                            gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.WIFI_Unit_connected_to) & " " & gaudtWIFIAvailable(j).strName
                        End If
                        If gaudtWIFIAvailable(j).blnOutOfRange Then
                            aulstMdata(i).app = "†"
                            gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.WIFI_Unit_associated_with) & " " & gaudtWIFIAvailable(j).strName
                        End If
                    End If
                    ' Out-of-range entries get no bars and a fixed "0 dBm" label.
                    If gaudtWIFIAvailable(j).blnOutOfRange Then
                        aulstMdata(i).dat = "(-)"
                        aulstMdata(i).dat1 = "0 dBm"
                    Else
                        ' Bars from dBm: intSign = -intSignal, and 100 or more gives 1 bar;
                        ' otherwise the bar count is (100 - intSign) / 10 + 1, rounded to Integer.
                        ' Example: -62 dBm gives 62, then 38, then 3.8 + 1 = 4.8, which rounds to
                        ' 5 bars ("|||||").
                        intSign = gaudtWIFIAvailable(j).intSignal * -1
                        If intSign >= 100 Then
                            intSign = 1
                        Else
                            intSign = 100 - intSign
                            intSign = (intSign / 10) + 1
                        End If
                        strTmp = New String("|", intSign)
                        aulstMdata(i).dat = strTmp
                        aulstMdata(i).dat1 = (gaudtWIFIAvailable(j).intSignal) & "dBm"
                    End If
                    i += 1
                Next
            End If
        End If

        ' blnErr carries the success value: True when at least one row was added to the list,
        ' which WIFILIST reads as a list being available.
        If blnWifiListAvailable Then
            blnErr = True
            lstM.ItemsAdd(aulstMdata)
        Else
            blnErr = False
        End If
        Return blnErr

    End Function

End Module

' Runs a Wi-Fi check screen as a re-entrant state machine: each call to uWiFiTest_Automa moves
' intSts through as many states as it can, and returns when a state must wait for the user or for
' time to pass. After the user picks a market, a matching profile text file supplies the SSID, the
' encoded passcode and optional authentication and encryption codes. The unit then connects, and
' once an SSID is reported as connected, a host reachability check reports pass or fail. A scan
' path (REQUESTLIST, WAITFORLIST, WIFILIST) instead merges preferred and scanned networks into the
' same list control through GetWiFiSSID. CtlSetup must run before any state touches lstM, and the
' done state disposes lstM and starts the page chosen earlier.
Imports StoreDataModule
Imports R1234YFapp.modApp
Imports R1234YFapp.modAppLayout
Imports R1234YFapp.modLingue


Module uWiFiTest

    ''' <summary>
    ''' Each member is an index into gCtl.Ctl, and last is the count sentinel, so new controls must
    ''' go before last.
    ''' </summary>
    Private Enum CTL
        lblTitle
        btnEsc
        btnOk
        btnScan
        last
    End Enum
    ''' <summary>
    ''' Values held by intSts. The state machine also stores -1, which matches no case, after done
    ''' has run.
    ''' </summary>
    Private Enum STS
        init
        USERINPUT
        GETKEY
        GETSSID
        USERINPUT_PASSCODE_SSID
        REQUESTLIST
        WAITFORLIST
        WIFILIST
        POSTCONNECT
        COUNTRYSELECT
        USERINPUT2
        PINGTEST
        WAITUSER
        done
    End Enum

    ''' <summary>
    ''' Current state, kept between calls so that each call to uWiFiTest_Automa resumes where the
    ''' last one stopped.
    ''' </summary>
    Private intSts As STS
    ''' <summary>
    ''' List control created in CtlSetup and disposed in the done state, so it is only valid between
    ''' those two states.
    ''' </summary>
    Private lstM As clsLstMobile
    ''' <summary>
    ''' Row buffer rebuilt by both GetMarket and GetWiFiSSID before being handed to lstM.ItemsAdd.
    ''' </summary>
    Private aulstMdata() As UDT_LSTCOLITEM
    ''' <summary>
    ''' Two localized market names indexed by GMARKET value, so the GMARKET range used in GetMarket
    ''' must fit indexes 0 and 1.
    ''' </summary>
    Private astrMarketDes(1) As String
    ''' <summary>
    ''' Counts each 1000 passes through WAITFORLIST. Once it exceeds 5, the list is treated as
    ''' ready.
    ''' </summary>
    Private intBlink As Integer
    ''' <summary>
    ''' Raw pass counter for WAITFORLIST, reset to 0 in REQUESTLIST.
    ''' </summary>
    Private intProgress As Integer
    ''' <summary>
    ''' Number of consecutive scans that produced an empty list. It is reset in init and after a
    ''' successful list.
    ''' </summary>
    Private intTOScanWiFi As Integer
    Private blnInputSSID As Boolean
    Private strInputSSID As String
    Private strC As String = Nothing
    Private strS As String = Nothing
    ''' <summary>
    ''' Builds the title label and the three buttons, then creates the hidden three-column list and
    ''' adds everything to fMain inside SuspendLayout/ResumeLayout. The function returns 0, because
    ''' rc is never assigned.
    ''' </summary>
    Private Function CtlSetup() As Integer
        Dim rc As Integer
        Dim idx As Integer
        '
        'setup ctl
        app_InitCtls(CTL.last - 1)
        '
        idx = CTL.lblTitle
        ' The placeholder text is replaced by the localized title in the init state.
        gCtl.Ctl(idx).Text = "..."
        app_LayoutAndSetCtl(idx, CTLLAYOUTTYPE.MSG, 10, 38, -1, 35, BTNHORMAP.last, CODCOLOR.BLUE, -1, "", ContentAlignment.MiddleCenter)
        '
        idx = CTL.btnEsc
        gCtl.Ctl(idx).Text = lng_Gets(IDS.Esc)
        app_LayoutAndSetCtl(idx, CTLLAYOUTTYPE.BTNH, , , , , BTNHORMAP.ESC, CODCOLOR.BLACK, , "", ContentAlignment.MiddleCenter)
        '
        idx = CTL.btnScan
        gCtl.Ctl(idx).Text = "SCAN"
        app_LayoutAndSetCtl(idx, CTLLAYOUTTYPE.BTNH, , , , , BTNHORMAP.H1, CODCOLOR.BLACK, , "", ContentAlignment.MiddleCenter)
        '
        idx = CTL.btnOk
        gCtl.Ctl(idx).Text = lng_Gets(IDS.Ok)
        app_LayoutAndSetCtl(idx, CTLLAYOUTTYPE.BTNH, , , , , BTNHORMAP.OK, CODCOLOR.BLACK, , "", ContentAlignment.MiddleCenter)
        ' A new list is created on every call, so the previous one must already have been removed
        ' and disposed by the done state.
        lstM = New clsLstMobile()
        lstM.Triplo = True
        lstM.BackColor = Color.White
        lstM.ColFrame = Color.Black
        lstM.Font = New Font(gstrFontUsed, 12, FontStyle.Bold)
        lstM.FontMini = New Font(gstrFontUsed, 8, FontStyle.Regular)
        lstM.ForeColor = Color.Black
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
        ' The first two column widths, 210 + 70, leave 30 of the 310-pixel width for the third
        ' column.
        lstM.TriploWidth1 = 210
        lstM.TriploWidth2 = 70
        lstM.TriploBackcolor2 = Color.White
        lstM.ForeColor = Color.Black
        lstM.TriploForecolor2 = Color.Blue
        lstM.TriploForecolor3 = Color.White
        lstM.TriploFont2 = New Font(gstrFontUsed, 8, FontStyle.Regular)
        lstM.TriploFont3 = New Font(gstrFontUsed, 10, FontStyle.Bold)
        lstM.StandardTextAlignHor = StringAlignment.Near
        ' Kept hidden until COUNTRYSELECT or WIFILIST fills it.
        lstM.Visible = False

        '
        With fMain
            .SuspendLayout()
            ' The list is added before the buttons, inside the suspended layout, so everything
            ' appears in one redraw.
            .Controls.Add(lstM)
            ' CTL.last is 4, so indexes 0 to 3 cover the title label and all three buttons.
            For idx = 0 To (CTL.last - 1)
                gCtl.Ctl(idx).ctl.Visible = True
                fMain.Controls.Add(gCtl.Ctl(idx).ctl)
            Next
            .ResumeLayout(False)
        End With
        '
        Return rc
    End Function
    ''' <summary>
    ''' Entry point for every event on this screen. intMode 1 restarts from init, 2 jumps to the
    ''' state in intParam, 3 delivers the index of the pressed control in intParam, and 4 passes an
    ''' IO message and a selection. With the default mode 0, the loop simply resumes the stored
    ''' state.
    ''' </summary>
    Public Sub uWiFiTest_Automa(Optional ByVal intMode As Integer = 0 _
                              , Optional ByVal intParam As Integer = -1 _
                              , Optional ByVal intOption As Integer = -1 _
                              )
        Dim blnNext As Boolean
        Dim blnAve As Boolean
        Dim intPagNext As PAG
        Dim strMsg As String
        Dim intLivSel As Integer
        Dim iomsgrequest As IOMSG
        Dim intSel As Integer
        Dim indexSSID As Integer
        Dim idselect As GMARKET
        Dim RtrnCode As Integer
        Dim intMsgTyp As MSGBOXTYP
        Dim strPathIp As String
        ' Size of the null-filled buffers passed to WF_GetCardConnectedSSID.
        Const intMAXDIM As Integer = 256
        Dim intSSIDFound As Integer
        Dim strSSIDRequested As String
        Dim strPassCodeRequested As String
        ' Starts at -2 so that the first state, and the -1 left by done, always differ from it and
        ' get logged.
        Static intSubStsOld As Integer = -2

        intPagNext = PAG.init
        intLivSel = -1
        iomsgrequest = -1
        intSel = -1
        blnAve = False
        If intMode = 1 Then
            intSts = STS.init
        End If
        If intMode = 2 Then
            intSts = intParam
        End If
        If intMode = 3 Then
            intLivSel = intParam
        End If
        If intMode = 4 Then
            iomsgrequest = intParam
            intSel = intOption
        End If
        '
        Do
            blnNext = False
            ' Lets the UI process events during the busy passes of WAITFORLIST and between chained
            ' states.
            Application.DoEvents()
            ' Writes a debug line only when the state changes, not on every pass.
            If intSts <> intSubStsOld Then
                intSubStsOld = intSts
                io_DebugString("   #WIFI STS: " & intSts.ToString, False)
            End If


            Select Case intSts
                Case STS.init
                    'set ctl in maschera
                    Call app_TogliControlli(fMain, False)
                    Call CtlSetup()
                    gblnOnChangePag = False
                    intTOScanWiFi = 0
                    blnInputSSID = False

                    gCtl.Ctl(CTL.lblTitle).ctl.Text = lng_Gets(IDS.WIFI_Test)
                    gCtl.Ctl(CTL.btnOk).ctl.Enabled = True
                    gCtl.Ctl(CTL.btnScan).ctl.Enabled = True
                    gCtl.Ctl(CTL.btnEsc).ctl.Enabled = True
                    ' The scan button is hidden in this flow, so only Ok and Esc drive USERINPUT2.
                    gCtl.Ctl(CTL.btnScan).ctl.Visible = False
                    intSts = STS.COUNTRYSELECT
                    blnNext = True
                Case STS.COUNTRYSELECT
                    gCtl.Ctl(CTL.btnOk).ctl.Enabled = True
                    gCtl.Ctl(CTL.btnEsc).ctl.Enabled = True
                    ' Fills lstM with the markets and returns the row to preselect in idselect.
                    blnAve = GetMarket(idselect)
                    lstM.Visible = True
                    lstM.SelectedIndex = idselect
                    lstM.ItemVisible(lstM.SelectedIndex)
                    lstM.Focus()
                    ' blnNext stays False here, so the method returns and waits for a mode 3 call
                    ' carrying the pressed button.
                    intSts = STS.USERINPUT2
                Case STS.USERINPUT2
                    ' intLivSel holds the pressed control only on the first pass of a call,
                    ' because the loop resets it to -1 after each chained state.
                    If intLivSel = CTL.btnOk Then
                        strPathIp = String.Empty
                        ' Rows 0 and 2 share one profile file, and row 1 uses the other. Any other
                        ' index leaves the path empty, and File.Exists then returns False, which
                        ' takes the missing-file branch.
                        Select Case lstM.SelectedIndex
                            Case 0, 2
                                strPathIp = App.strPath & "AhmWifiProfile.txt"
                            Case 1
                                strPathIp = App.strPath & "HciWifiProfile.txt"
                        End Select

                        gCtl.Ctl(CTL.btnOk).ctl.Enabled = False
                        gCtl.Ctl(CTL.btnEsc).ctl.Enabled = False
                        'automatic connection with station
                        Dim authenticationType As Integer = 6
                        Dim encryptionType As Integer = 7
                        strSSIDRequested = Nothing
                        strPassCodeRequested = Nothing
                        intSSIDFound = -1

                        Dim arrFile() As String = Nothing
                        If IO.File.Exists(strPathIp) Then
                            app_ReadTextFileInLines(strPathIp, arrFile)
                            If arrFile.Length > 1 Then
                                strSSIDRequested = arrFile(0).ToString
                                strPassCodeRequested = arrFile(1).ToString
                                If arrFile.Length > 3 Then
                                    authenticationType = CType(arrFile(2), Integer)
                                    encryptionType = CType(arrFile(3), Integer)
                                End If
                            End If
                            app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.WIFI_Connecting_to) & vbLf & strSSIDRequested)
                            Application.DoEvents()
                            Threading.Thread.Sleep(1000)
                            strPassCodeRequested = PassCodeDecode(strPassCodeRequested)
                            ' done and the return page are set up front. Only a successful connect
                            ' below overrides the state with WAITUSER, and blnNext stays True so
                            ' that state runs at once.
                            intSts = STS.done
                            blnNext = True
                            intPagNext = app_GotoPag(gPagp)
                            ' Compares against the marker string handled here as "no usable
                            ' passcode". In that case no connection is attempted and the alarm
                            ' below is shown.
                            If strPassCodeRequested <> "(no!one)" Then
                                Call WF_RefreshWzc()
                                Threading.Thread.Sleep(1000)
                                ' A return value of 0 means the connect request was accepted. Any
                                ' other value shows the SSID-or-passcode alarm and ends the
                                ' screen.
                                intSSIDFound = modIo.WF_ConnectSSID(strSSIDRequested, strPassCodeRequested, authenticationType, encryptionType)
                                If intSSIDFound <> 0 Then
                                    ' Closes the "connecting" box opened above before the alarm
                                    ' replaces it.
                                    app_MsgBox(False, MSGBOXTYP.INFO, "")
                                    app_MsgBox(True, MSGBOXTYP.ALARM, lng_Gets(IDS.Errore_connessione) & vbLf _
                                               & lng_Gets(IDS.WIFI_SSID_not_found) & vbLf _
                                               & lng_Gets(IDS.WIFI_o) & vbLf _
                                               & lng_Gets(IDS.WIFI_Invalid_passcode), 3500)
                                Else
                                    app_MsgBox(False, MSGBOXTYP.INFO, "")
                                    app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.WIFI_Connecting_to) & vbLf _
                                               & lng_Gets(IDS.WIFI_SSID) & " = " & strSSIDRequested, 15000)
                                    intSts = STS.WAITUSER
                                End If
                            Else
                                app_MsgBox(True, MSGBOXTYP.ALARM, lng_Gets(IDS.Errore_connessione) & vbLf _
                                           & lng_Gets(IDS.WIFI_SSID_not_found) & vbLf _
                                           & lng_Gets(IDS.WIFI_o) & vbLf _
                                           & lng_Gets(IDS.WIFI_Invalid_passcode), 3500)
                            End If
                        Else
                            ' The state stays USERINPUT2 here, so the screen remains on the list
                            ' after the alarm.
                            app_MsgBox(True, MSGBOXTYP.ALARM, lng_Gets(IDS.Errore_connessione) & vbLf & lng_Gets(IDS.WIFI_Wifi_setup_file_missing), 3000)
                        End If
                    End If
                    ' Esc leaves the screen without touching the Wi-Fi settings.
                    If intLivSel = CTL.btnEsc Then
                        intSts = STS.done
                        blnNext = True
                        intPagNext = app_GotoPag(gPagp)
                    End If
                Case STS.WAITUSER
                    app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.Attendere_prego))
                    ' Fixed 256-character null-filled buffers that receive the card name and the
                    ' SSID. The text before the first null is taken as the value.
                    Dim cstrWFCardName = New String(vbNullChar, intMAXDIM)
                    Dim cstrWFSSIDConnected = New String(vbNullChar, intMAXDIM)
                    gintWFStatus = WF_GetCardConnectedSSID(cstrWFCardName, cstrWFSSIDConnected)
                    ' The globals are reset to "(none)" and not connected before each query, so a
                    ' failed query never leaves old values behind.
                    gstrWFCardName = "(none)"
                    gstrWFSSIDConnected = "(none)"
                    gblnWFIsConnected = False
                    ' A negative status leaves the state at WAITUSER with blnNext False. The next
                    ' call repeats the query.
                    If gintWFStatus >= 0 Then
                        indexSSID = cstrWFCardName.IndexOf(vbNullChar)
                        gstrWFCardName = cstrWFCardName.Substring(0, indexSSID)
                        ' A positive status means an SSID is connected. A status of 0 means the
                        ' card was found but nothing is connected, which ends the screen with the
                        ' alarm.
                        If gintWFStatus > 0 Then
                            indexSSID = cstrWFSSIDConnected.IndexOf(vbNullChar)
                            gstrWFSSIDConnected = cstrWFSSIDConnected.Substring(0, indexSSID) 'anche con null finale!
                            gblnWFIsConnected = True
                            ' This 30-second box stays open during the reachability check and is
                            ' closed by the done state.
                            app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.WIFI_Connecting_to) & vbLf _
                                       & gstrWFSSIDConnected & vbLf _
                                       & lng_Gets(IDS.Attendere_prego), 30000)
                            'and ping test
                            intSts = STS.PINGTEST
                            blnNext = True
                        Else
                            app_MsgBox(True, MSGBOXTYP.ALARM, lng_Gets(IDS.Errore_connessione) & vbLf _
                                       & lng_Gets(IDS.WIFI_SSID_not_found) & vbLf _
                                       & lng_Gets(IDS.WIFI_o) & vbLf _
                                       & lng_Gets(IDS.WIFI_Invalid_passcode), 3500)
                            'automatic doing nothing
                            intSts = STS.done
                            blnNext = True
                            intPagNext = app_GotoPag(gPagp)
                        End If
                    End If

                Case STS.REQUESTLIST
                    app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.Attendere_prego))
                    gCtl.Ctl(CTL.btnOk).ctl.Enabled = False
                    gCtl.Ctl(CTL.btnScan).ctl.Enabled = False
                    gCtl.Ctl(CTL.btnEsc).ctl.Enabled = False
                    intProgress = 0
                    intBlink = 0
                    ' Resets the progress bar to a 0 to 100 range. WAITFORLIST then advances it.
                    app_ProgressBar(True, PROGRESSTYP.SETUP, 0, 100)
                    WF_Callback(1, 0, "")
                    Call WF_ScanSSID()
                    intSts = STS.WAITFORLIST
                    blnNext = True
                ' blnNext is always True here, so this state spins inside one call until the list
                ' is marked ready.
                Case STS.WAITFORLIST
                    blnNext = True
                    intProgress = intProgress + 1
                    ' Example: the bar advances at passes 1000, 2000 and so on. At pass 6000,
                    ' intBlink reaches 6, which is greater than 5, and the ready flag is forced.
                    If intProgress Mod 1000 = 0 Then
                        intBlink = intBlink + 1
                        app_ProgressBar(True, PROGRESSTYP.VALUE, intBlink Mod 100)
                    End If
                    If intBlink > 5 Then
                        ' Reads the connected SSID before the list is built, so GetWiFiSSID can
                        ' mark that entry.
                        Call WiFi_GetConnectedSSID()
                        gblnWFListReady = True
                    End If
                    If gblnWFListReady Then
                        ' Cleared before use so that a later scan waits again.
                        gblnWFListReady = False
                        intSts = STS.WIFILIST
                        app_ProgressBar(True, PROGRESSTYP.AUTOTERMINATE)
                        app_MsgBox(False, MSGBOXTYP.INFO, "")
                        blnNext = True
                    End If
                Case STS.WIFILIST
                    app_MsgBox(False, MSGBOXTYP.INFO, "")
                    ' Returns False when no networks are known, which sends the machine back to
                    ' REQUESTLIST for another scan.
                    blnAve = GetWiFiSSID()
                    If blnAve = True Then
                        lstM.Visible = True
                        lstM.SelectedIndex = 0
                        lstM.ItemVisible(lstM.SelectedIndex)
                        lstM.Focus()
                        gCtl.Ctl(CTL.btnEsc).ctl.Enabled = False
                        gCtl.Ctl(CTL.btnOk).ctl.Enabled = False
                        gCtl.Ctl(CTL.btnScan).ctl.Enabled = False
                        If gblnPrgBarView Then
                            app_ProgressBar(False, PROGRESSTYP.SETUP)
                        End If
                        intTOScanWiFi = 0
                        Call WF_RefreshWzc()
                        blnNext = True
                        intSts = STS.PINGTEST
                    Else
                        intSts = STS.REQUESTLIST
                        blnNext = True
                        intTOScanWiFi = intTOScanWiFi + 1
                        ' The counter reaches 11 on the eleventh empty list in a row. The screen
                        ' then gives up with an alarm and ends.
                        If intTOScanWiFi > 10 Then
                            app_MsgBox(True, MSGBOXTYP.ALARM, "SSID not found", 3000)
                            blnNext = True
                            intSts = STS.done
                            intPagNext = app_GotoPag(gPagp)
                        End If
                    End If
                Case STS.PINGTEST
                    Dim pingTarget As String
                    pingTarget = "192.168.001.001"
                    strMsg = String.Empty
                    ' done is set before the check, so whatever the outcome, the result message is
                    ' followed by the done state in the same call.
                    intSts = STS.done
                    intPagNext = app_GotoPag(gPagp)
                    blnNext = True
                    RtrnCode = FileDownloader.IsHostAccessible(pingTarget)
                    intMsgTyp = MSGBOXTYP.none
                    ' A return code of 3 or more counts as passed. Any lower code counts as
                    ' failed.
                    If RtrnCode >= 3 Then
                        strMsg = lng_Gets(IDS.WIFI_Test) & vbLf _
                        & lng_Gets(IDS.Passed)
                    Else
                        strMsg = lng_Gets(IDS.WIFI_Test) & vbLf _
                        & lng_Gets(IDS.Failed)
                    End If
                    app_MsgBox(True, MSGBOXTYP.INFO, strMsg, 2000)
                Case STS.done
                    ' The list and the fonts created for it in CtlSetup are disposed here. They
                    ' are rebuilt on the next init.
                    fMain.Controls.Remove(lstM)
                    lstM.Font.Dispose()
                    lstM.FontMini.Dispose()
                    lstM.TriploFont2.Dispose()
                    lstM.TriploFont3.Dispose()
                    lstM.Dispose()

                    gCtl.Ctl(CTL.btnOk).ctl.Enabled = True
                    gCtl.Ctl(CTL.btnEsc).ctl.Enabled = True
                    blnNext = False
                    ' Closes any message, progress or input box still open from earlier states.
                    If gblnMsgBoxView Then
                        app_MsgBox(False, MSGBOXTYP.INFO, "")
                    End If
                    If gblnPrgBarView Then
                        app_ProgressBar(False, PROGRESSTYP.SETUP)
                    End If
                    If gblnInputBoxView Then
                        app_InputBox(False, INPUTBOXTYP.ALFANUMERIC)
                    End If
                    ' -1 matches no case, so later calls with mode 0 do nothing until mode 1
                    ' restarts from init. Resetting intSubStsOld makes the next run log its first
                    ' state.
                    intSts = -1
                    intSubStsOld = -2
                    ' Switches to the page stored in intPagNext by whichever state chose to
                    ' finish.
                    app_StartPag(gPag, , intPagNext)
            End Select
            If blnNext = False Then
                Exit Do
            End If
            intLivSel = -1
        Loop
    End Sub
    ''' <summary>
    ''' Comparison for Array.Sort that orders by signal, weakest first.
    ''' </summary>
    Private Function PerSegnaleCrescente(ByVal occurrences1 As UDT_WIFISSID, ByVal occurrences2 As UDT_WIFISSID) As Integer
        Return occurrences1.intSignal.CompareTo(occurrences2.intSignal)
    End Function
    ''' <summary>
    ''' Comparison for Array.Sort that orders by signal, strongest first. With dBm values, -40 sorts
    ''' before -70.
    ''' </summary>
    Private Function PerSegnaleDeCrescente(ByVal occurrences1 As UDT_WIFISSID, ByVal occurrences2 As UDT_WIFISSID) As Integer
        Return occurrences2.intSignal.CompareTo(occurrences1.intSignal)
    End Function
    ''' <summary>
    ''' Comparison for Array.Sort that orders alphabetically by network name.
    ''' </summary>
    Private Function PerNome(ByVal occurrences1 As UDT_WIFISSID, ByVal occurrences2 As UDT_WIFISSID) As Integer
        Return String.Compare(occurrences1.strName, occurrences2.strName)
    End Function
    ''' <summary>
    ''' Merges the preferred networks into the scanned list, sorts by signal and loads lstM. It
    ''' returns True if at least one row was added. When no networks are available, it returns False
    ''' and leaves lstM unchanged.
    ''' </summary>
    Private Function GetWiFiSSID() As Boolean
        Dim blnFound As Boolean
        Dim found As Boolean
        Dim j As Integer
        Dim i As Integer
        Dim k As Integer
        Dim intLastAvailable As Integer
        Dim strDes As String
        Dim intSignal As Integer
        '
        j = 0
        blnFound = False
        GetWiFiSSID = False
        ' Resets the row buffer to one empty row. It is then grown one row per network with ReDim
        ' Preserve.
        ReDim aulstMdata(j)
        ' Merging happens only when both arrays exist and the available list is not empty.
        ' Preferred networks alone are never shown.
        If IsNothing(gaudtWIFIPreferred) = False AndAlso IsNothing(gaudtWIFIAvailable) = False Then
            If gaudtWIFIAvailable.Length > 0 Then
                i = gaudtWIFIAvailable.Length - 1
                ' Matching stops at the last scanned entry. Preferred entries appended below are
                ' never compared again, and duplicate names among them each get their own row.
                intLastAvailable = i
                If gaudtWIFIPreferred.Length > 0 Then
                    For k = 0 To gaudtWIFIPreferred.Length - 1
                        found = False
                        For j = 0 To intLastAvailable
                            ' Every scanned entry with the same name is marked preferred, not only
                            ' the first one.
                            If (gaudtWIFIPreferred(k).strName = gaudtWIFIAvailable(j).strName) Then
                                found = True
                                gaudtWIFIAvailable(j).blnPreferred = True
                                gaudtWIFIPreferred(k).blnOutOfRange = False
                            End If
                        Next
                        If found = False Then
                            ' A preferred network missing from the scan is appended as a copy and
                            ' keeps its own flags, including blnOutOfRange.
                            i = i + 1
                            ReDim Preserve gaudtWIFIAvailable(i)
                            gaudtWIFIAvailable(i) = gaudtWIFIPreferred(k)
                        End If
                    Next
                End If
            End If
        End If
        If IsNothing(gaudtWIFIAvailable) = False Then
            If gaudtWIFIAvailable.Length > 0 Then
                lstM.ItemsClear()
                ' The array is sorted before the rows are built, so each row's intdat is the index
                ' into the sorted array.
                Array.Sort(gaudtWIFIAvailable, AddressOf PerSegnaleDeCrescente)
                j = 0
                For i = 0 To gaudtWIFIAvailable.Length - 1
                    ReDim Preserve aulstMdata(j)
                    aulstMdata(j).des = gaudtWIFIAvailable(i).strName
                    blnFound = True
                    aulstMdata(j).intdat = i
                    aulstMdata(j).itemtype = LSTITEM.STANDARD_SUPPLEMENTARE
                    If gaudtWIFIAvailable(i).blnPreferred = True Then
                        aulstMdata(j).des1 = "Preferred"
                        ' The title shows the last marked entry in sorted order. The out-of-range
                        ' marker and its title win over the connected marker for the same entry.
                        If gstrWFSSIDConnected = gaudtWIFIAvailable(i).strName Then
                            aulstMdata(j).app = "©"
                            gCtl.Ctl(CTL.lblTitle).ctl.Text = lng_Gets(IDS.WIFI_Unit_connected_to) & " " & gaudtWIFIAvailable(i).strName
                        End If
                        If gaudtWIFIAvailable(i).blnOutOfRange = True Then
                            aulstMdata(j).app = "†"
                            gCtl.Ctl(CTL.lblTitle).ctl.Text = lng_Gets(IDS.WIFI_Unit_associated_with) & " " & gaudtWIFIAvailable(i).strName
                        End If
                    End If
                    'colonna2
                    If gaudtWIFIAvailable(i).blnOutOfRange = True Then
                        aulstMdata(j).dat = "(-)"
                        aulstMdata(j).dat1 = "0 dBm"
                    Else
                        ' Converts dBm into 1 to 11 bars. For example, -30 gives 30, then 100 - 30
                        ' = 70, then 70 / 10 + 1 = 8 bars. Any value of -100 or lower gives 1 bar.
                        intSignal = gaudtWIFIAvailable(i).intSignal * (-1)
                        If intSignal >= 100 Then
                            intSignal = 1
                        Else
                            intSignal = 100 - intSignal
                            ' The Double result is rounded to an Integer on assignment. For
                            ' example, -45 gives 5.5 + 1 = 6.5, which rounds to 6.
                            intSignal = intSignal / 10 + 1
                        End If
                        strDes = New String("|"c, intSignal)
                        aulstMdata(j).dat = strDes
                        aulstMdata(j).dat1 = gaudtWIFIAvailable(i).intSignal & "dBm"
                    End If
                    j = j + 1
                Next
            End If
        End If
        If blnFound = True Then
            GetWiFiSSID = True
            lstM.ItemsAdd(aulstMdata)
        Else
            GetWiFiSSID = False
        End If

    End Function
    ''' <summary>
    ''' Loads the two localized market names into lstM and returns in idselect the row to preselect.
    ''' It returns True when at least one market was added.
    ''' </summary>
    Private Function GetMarket(ByRef idselect As GMARKET) As Boolean
        Dim blnMarketfound As Boolean
        Dim j As Integer
        Dim k As GMARKET
        '
        blnMarketfound = False
        j = 0
        astrMarketDes(j) = lng_Gets(IDS.USA)
        j = 1
        astrMarketDes(j) = lng_Gets(IDS.EMEA)
        lstM.ItemsClear()
        j = 0
        ' The default comes from the configuration entry, and it is overridden when a market name
        ' matches gidMarket.
        idselect = gauIni(10).IdDef
        ' Two rows, matching the two names in astrMarketDes.
        ReDim aulstMdata(1)
        j = -1
        For k = GMARKET.USA To GMARKET.last - 1
            j = j + 1
            blnMarketfound = True
            aulstMdata(j).des = astrMarketDes(k)
            aulstMdata(j).intdat = k
            ' The market is matched by enum name, and idselect is set to the list row j, not to
            ' the enum value.
            If k.ToString = gidMarket.ToString Then
                idselect = j
            End If
        Next
        lstM.ItemsAdd(aulstMdata)
        Return blnMarketfound
    End Function

End Module

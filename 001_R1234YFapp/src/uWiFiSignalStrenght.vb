' Drives the Wi-Fi signal-strength page as a state machine. uWiFiSignalStrenght_Automa is called
' again and again with a mode that can restart it, force a state, pass a pressed control code or
' pass an I/O message; within one call it chains states until a state leaves autostsdone False.
' The user-input state shows the signal level, which CheckWirelessSignalStrenght polls at most
' every three seconds, and lets the user scan, enter a passcode or type a hidden SSID. A scan goes
' through REQUESTLIST, WAITFORLIST and WIFILIST, where GetWiFiSSID merges preferred networks into
' the scanned list, sorts it by signal and fills the list control. A connection attempt goes
' through the passcode input; POSTCONNECT then reads back the connected card and SSID and starts a
' rescan, and the module fields carry state, counters and input from one call to the next.
Imports System.Threading

Module uWiFiSignalStrenght

    ''' <summary>
    ''' Current state, kept between calls; done sets it to -1, which matches no state, so calls do
    ''' nothing until mode 1 or 2 sets it again.
    ''' </summary>
    Private intSts As STS
    ''' <summary>
    ''' List shown on fMain and removed in done; its SelectedIndex is used directly as an index into
    ''' gaudtWIFIAvailable.
    ''' </summary>
    Private lstM As clsLstMobile
    ''' <summary>
    ''' Row data that GetWiFiSSID builds and hands to lstM in a single ItemsAdd call.
    ''' </summary>
    Private aulstMdata() As UDT_LSTCOLITEM
    '
    Private intBlink As Integer
    ''' <summary>
    ''' Loop-pass counter for WAITFORLIST; only its multiples of 1000 have an effect.
    ''' </summary>
    Private intProgress As Integer
    ''' <summary>
    ''' Counts consecutive scans that gave an empty list; the eleventh makes the page stop retrying
    ''' and report that no SSID was found.
    ''' </summary>
    Private intTOScanWiFi As Integer
    ''' <summary>
    ''' True while the input box asks for a hidden SSID instead of a passcode; it decides what OK
    ''' does in USERINPUT_PASSCODE_SSID.
    ''' </summary>
    Private blnInputSSID As Boolean
    ''' <summary>
    ''' Hidden SSID typed by the user, kept until the next passcode entry uses it and clears it.
    ''' </summary>
    Private strInputSSID As String
    ''' <summary>
    ''' Buffers for WF_GetCardConnectedSSID, filled with nulls in POSTCONNECT before each call.
    ''' </summary>
    Private strC As String = Nothing
    Private strS As String = Nothing

    'da mettere nella UDT
    Private Enum CTL As Integer
        LBLTITLE
        LBLSIGDESC
        LBLSIGVAL
        LBLSIGUDM
        BTNESC
        BTNOK
        BTNSCAN
        last
    End Enum

    ''' <summary>
    ''' GETKEY and GETSSID each open an input box and then hand over to USERINPUT_PASSCODE_SSID,
    ''' which waits for OK or Esc.
    ''' </summary>
    Private Enum STS As Integer
        init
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
    ''' Return code of the Wi-Fi library calls: 0 is success.
    ''' </summary>
    Private Enum RCERR As Integer
        NOERR = 0
    End Enum

    ''' <summary>
    ''' Sets text and layout for each control, then adds the list and every control to fMain between
    ''' SuspendLayout and ResumeLayout so the form lays out once; LBLSIGVAL's text is rewritten on
    ''' every USERINPUT pass.
    ''' </summary>
    Private Function CtlSetup() As Integer

        Dim i As Integer
        ' CTL.last - 1 is 6, the index of BTNSCAN, the highest control index.
        app_InitCtls(CTL.last - 1)
        i = CTL.LBLTITLE
        gCtl.Ctl(i).Text = lng_Gets(IDS.NET_WiFi_Signal_Strength)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.MSG, 10, 38, -1, 35, BTNHORMAP.last, CODCOLOR.BLUE, -1)
        i = CTL.BTNESC
        gCtl.Ctl(i).Text = lng_Gets(IDS.Esc)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.BTNH, -1, -1, -1, -1, BTNHORMAP.ESC, CODCOLOR.BLACK)
        i = CTL.BTNSCAN
        gCtl.Ctl(i).Text = "SCAN"
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.BTNH, -1, -1, -1, -1, BTNHORMAP.H1, CODCOLOR.BLACK)
        i = CTL.BTNOK
        gCtl.Ctl(i).Text = lng_Gets(IDS.Ok)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.BTNH, -1, -1, -1, -1, BTNHORMAP.OK, CODCOLOR.BLACK)
        i = CTL.LBLSIGDESC
        gCtl.Ctl(i).Text = lng_Gets(IDS.WIFI_Signal_Strength)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.MSGSUP_EXT, New Point(20, 90), New Size(280, 30), _
                            Color.Black, gColBackground, False, False, Nothing, StringAlignment.Center, _
                            StringAlignment.Center, 20)
        i = CTL.LBLSIGVAL
        gCtl.Ctl(i).Text = "100"
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.MSGSUP_EXT, New Point(85, 125), New Size(150, 40), _
                            gColForeValuesUdm, gColBackValuesUdm, False, False, Nothing, StringAlignment.Center, _
                            StringAlignment.Center, 30)
        i = CTL.LBLSIGUDM
        gCtl.Ctl(i).Text = "DB"
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.UDM, 240, 149, -1, -1, BTNHORMAP.last, CODCOLOR.BLACK)
        '
        fMain.lblMsgBottom.Text = "Press HELP to Search"

        With fMain
            .SuspendLayout()
            .Controls.Add(lstM)
            '
            For i = 0 To CTL.last - 1
                gCtl.Ctl(i).ctl.Visible = True
                .Controls.Add(gCtl.Ctl(i).ctl)
            Next
            '
            .ResumeLayout(False)
        End With

    End Function

    ''' <summary>
    ''' intMode 1 restarts at init, 2 jumps to the state in intParam, 3 passes a control code in
    ''' intParam, 4 passes an I/O message and sub-message, and 0 only runs the current state. A
    ''' state that sets autostsdone makes the Do loop run the next state at once; the first state
    ''' that leaves it False ends the call.
    ''' </summary>
    Public Sub uWiFiSignalStrenght_Automa(Optional ByVal intMode As Int32 = 0, _
                                          Optional ByVal intParam As Int32 = -1, _
                                          Optional ByVal intOption As Int32 = -1)

        Dim pagnext As PAG = PAG.init
        ' Static across calls; -2 matches no state, so the first pass after entry or after done
        ' always logs the state.
        Static oldsts As Int32 = -2
        Dim autostsdone As Boolean
        Dim isr As Boolean

        Dim msgen As IOMSG = -1 ' prende il msg di ritorno dalle funzioni di io
        Dim codPressed As Integer = -1
        Dim subMsgen As Integer = -1

        If intMode = 1 Then
            intSts = STS.init
        End If

        If intMode = 2 Then
            intSts = intParam
        End If

        If intMode = 3 Then
            codPressed = intParam
        End If
        '
        If intMode = 4 Then
            msgen = intParam
            subMsgen = intOption
        End If

        '
        Static progWifi As Integer = 0
        '
        Do
            autostsdone = False
            Application.DoEvents()
            '
            If oldsts <> intSts Then
                oldsts = intSts
                io_DebugString("   #WIFI STS: " & CType(intSts, [Enum]).ToString, False)
            End If
            '--------------------------------------------------------------------------
            Select Case intSts
                Case STS.init
                    app_TogliControlli(fMain, False)
                    CtlSetup()
                    gblnOnChangePag = False
                    progWifi = 0
                    intTOScanWiFi = 0
                    blnInputSSID = False

                    gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.WIFI_Signal_Strength)
                    gCtl.Ctl(CTL.BTNOK).ctl.Enabled = True
                    ' init leaves the scan button hidden and disabled; USERINPUT still reacts to
                    ' the BTNSCAN code or 117.
                    gCtl.Ctl(CTL.BTNSCAN).ctl.Enabled = False
                    gCtl.Ctl(CTL.BTNSCAN).ctl.Visible = False

                    gCtl.Ctl(CTL.BTNESC).ctl.Enabled = True

                    ' init does not scan; it goes straight to waiting for keys.
                    intSts = STS.USERINPUT
                    autostsdone = True

                Case STS.REQUESTLIST

                    ' Buttons stay disabled for the whole scan; WIFILIST enables them again when
                    ' it shows a list or stops retrying.
                    gCtl.Ctl(CTL.BTNOK).ctl.Enabled = False
                    gCtl.Ctl(CTL.BTNSCAN).ctl.Enabled = False
                    gCtl.Ctl(CTL.BTNESC).ctl.Enabled = False
                    'importantissimo
                    fMain.lblMsgBottom.Visible = False

                    intProgress = 0
                    intBlink = 0

                    ' Blocks the UI thread for 500 ms; DoEvents then handles pending messages
                    ' before the progress bar is set up and WF_Callback(1) runs ahead of the scan
                    ' request.
                    Thread.Sleep(500)
                    Application.DoEvents()
                    app_ProgressBar(True, PROGRESSTYP.SETUP, 0, 100)
                    WF_Callback(1)
                    '
                    WF_ScanSSID()

                    intSts = STS.WAITFORLIST

                    autostsdone = True

                    '-------------------------------------------
                Case STS.WAITFORLIST
                    ' autostsdone is always True here, so the Do loop keeps cycling inside this
                    ' call, with DoEvents on each pass, until the list is ready; the wait is
                    ' measured in loop passes, not time.
                    autostsdone = True
                    intProgress += 1
                    If intProgress Mod 1000 = 0 Then
                        intBlink += 1
                        app_ProgressBar(True, PROGRESSTYP.VALUE, intBlink Mod 100)
                    End If
                    '
                    If intBlink > 5 Then
                        WiFi_GetConnectedSSID()
                        gblnWFListReady = True
                    End If

                    If gblnWFListReady Then
                        gblnWFListReady = False

                        intSts = STS.WIFILIST

                        app_ProgressBar(True, PROGRESSTYP.AUTOTERMINATE, 0, 100)
                        autostsdone = True
                    End If


                    '----------------------------------------
                Case STS.WIFILIST
                    ' GetWiFiSSID returns True only if it built at least one row.
                    isr = GetWiFiSSID()
                    If isr Then
                        lstM.Visible = True
                        lstM.SelectedIndex = 0
                        lstM.ItemVisible(lstM.SelectedIndex)
                        lstM.Focus()
                        gCtl.Ctl(CTL.BTNESC).ctl.Enabled = True
                        gCtl.Ctl(CTL.BTNOK).ctl.Enabled = True
                        gCtl.Ctl(CTL.BTNSCAN).ctl.Enabled = True


                        If gblnPrgBarView Then
                            app_ProgressBar(False, PROGRESSTYP.SETUP, 0, 100)
                        End If


                        intTOScanWiFi = 0
                        WF_RefreshWzc()
                        autostsdone = True

                        ' USERINPUT is the default next state; the progWifi branch below can
                        ' replace it with REQUESTLIST.
                        intSts = STS.USERINPUT
                        ' Trace after a connection: POSTCONNECT sets progWifi to 1; the next two
                        ' lists each show a wait message and rescan (progWifi becomes 2, then 3);
                        ' the third list finds 3, resets it to 0 and stays in USERINPUT, so the
                        ' networks are scanned three times after connecting.
                        If progWifi > 0 Then
                            fMain.lblMsgBottom.Visible = False
                            gCtl.Ctl(CTL.BTNSCAN).ctl.Enabled = False
                            If progWifi > 2 Then
                                progWifi = 0
                            Else
                                app_MsgBox(True, MSGBOXTYP.ALARM, _
                                           lng_Gets(IDS.Attendere_prego) & vbLf & _
                                           lng_Gets(IDS.Attendere_ELLIPSIS))
                                progWifi += 1
                                intTOScanWiFi = 0
                                blnInputSSID = False
                                intSts = STS.REQUESTLIST
                                autostsdone = True
                            End If
                        Else
                            fMain.lblMsgBottom.Visible = True
                            gCtl.Ctl(CTL.BTNSCAN).ctl.Enabled = True
                        End If


                    Else
                        ' Empty list: scan again. REQUESTLIST does not reset intTOScanWiFi, so it
                        ' counts consecutive failures until the eleventh makes the page give up.
                        intSts = STS.REQUESTLIST
                        autostsdone = True
                        intTOScanWiFi += 1
                        If intTOScanWiFi > 10 Then
                            app_MsgBox(True, MSGBOXTYP.ALARM, lng_Gets(IDS.WIFI_SSID_not_found))
                            intTOScanWiFi = 0
                            WF_RefreshWzc()
                            fMain.lblMsgBottom.Visible = True

                            gCtl.Ctl(CTL.BTNESC).ctl.Enabled = True
                            gCtl.Ctl(CTL.BTNOK).ctl.Enabled = True
                            gCtl.Ctl(CTL.BTNSCAN).ctl.Enabled = True
                            Application.DoEvents()
                            autostsdone = True

                            intSts = STS.USERINPUT
                        End If

                    End If

                    '------------------------------------  
                Case STS.USERINPUT
                    ' Runs on every call that reaches USERINPUT, so the shown value is refreshed
                    ' whenever the page is called, while the poll inside happens at most every 3
                    ' seconds.
                    app_CheckWireless()
                    Dim s As String = app_ValVideo(DIMENSION.PERCENTUALE, CheckWirelessSignalStrenght())
                    gCtl.Ctl(CTL.LBLSIGVAL).ctl.Text = s
                    '----------------------------------------
                    If codPressed > -1 Then
                        Select Case codPressed
                            Case CTL.BTNESC
                                autostsdone = True
                                intSts = STS.done
                                pagnext = app_GotoPag(gPagp)
                            ' Codes 117 and 114 are accepted here along with the control indices.
                            ' A scan restarts from init with its counters cleared.
                            Case CTL.BTNSCAN, 117
                                progWifi = 0
                                intTOScanWiFi = 0
                                blnInputSSID = False
                                intSts = STS.init
                                autostsdone = True

                            Case 114
                                '
                                intSts = STS.GETSSID
                                autostsdone = True
                            Case CTL.BTNOK
                                ' OK on the list starts a connection to the selected network,
                                ' asking for its passcode first.
                                intSts = STS.GETKEY
                                autostsdone = True


                        End Select
                    End If


                    '----------------------------------------
                Case STS.GETKEY
                    ' Clears the hidden-SSID flag so the next OK is taken as the passcode, and
                    ' drops the current connection before the input box opens.
                    blnInputSSID = False
                    WF_Disconnect()
                    System.Windows.Forms.Application.DoEvents()
                    '
                    app_InputBox(True, INPUTBOXTYP.ALFANUMERIC, lng_Gets(IDS.WIFI_Insert_the_Passcode), 30)
                    intSts = STS.USERINPUT_PASSCODE_SSID
                    autostsdone = True
                Case STS.GETSSID
                    ' On this path OK stores the SSID and goes back to GETKEY, so strInputSSID is
                    ' already set when the passcode arrives.
                    blnInputSSID = True
                    System.Windows.Forms.Application.DoEvents()
                    app_InputBox(True, INPUTBOXTYP.ALFANUMERIC, "Insert hidden SSID", 13)
                    intSts = STS.USERINPUT_PASSCODE_SSID
                    autostsdone = True


                    '-------------------------------------------
                Case STS.USERINPUT_PASSCODE_SSID

                    ' Only codes of visible page controls are handled here; 114 and 117 are not
                    ' below CTL.last, which is 7, so they are ignored.
                    If codPressed > -1 And codPressed < CTL.last Then
                        If gCtl.Ctl(codPressed).ctl.Visible = True Then
                            Select Case codPressed
                                Case CTL.BTNESC
                                    autostsdone = True
                                    intSts = STS.done
                                    pagnext = app_GotoPag(gPagp)
                                Case CTL.BTNOK

                                    If blnInputSSID Then
                                        strInputSSID = txtMobInput.Text
                                        app_InputBox(False)
                                        System.Windows.Forms.Application.DoEvents()
                                        intSts = STS.GETKEY
                                        autostsdone = True

                                    Else


                                        gCtl.Ctl(CTL.BTNOK).ctl.Enabled = False
                                        gCtl.Ctl(CTL.BTNSCAN).ctl.Enabled = False
                                        gCtl.Ctl(CTL.BTNESC).ctl.Enabled = False
                                        Dim strKeyPresharet As String = txtMobInput.Text
                                        app_InputBox(False)
                                        System.Windows.Forms.Application.DoEvents()
                                        Dim strSSID As String
                                        Dim acm As Int32
                                        Dim ps As Int32

                                        ' strInputSSID starts as Nothing, and a VB string
                                        ' comparison treats Nothing as equal to "", so when no
                                        ' SSID was typed the selected list entry is used. A typed
                                        ' SSID is cleared here, so it serves one attempt only,
                                        ' with acm 7 and ps 6 passed for it.
                                        If Not strInputSSID = "" Then
                                            strSSID = strInputSSID
                                            strInputSSID = ""
                                            If Not strSSID = "" Then
                                                acm = 7
                                                ps = 6

                                            End If


                                        Else
                                            ' Row i of the list matches array index i, because
                                            ' GetWiFiSSID adds one row per array entry in sorted
                                            ' order.
                                            strSSID = gaudtWIFIAvailable(lstM.SelectedIndex).strName
                                            app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.WIFI_Connecting_to) & vbLf & strSSID)

                                            acm = gaudtWIFIAvailable(lstM.SelectedIndex).intAutenticationMode
                                            ps = gaudtWIFIAvailable(lstM.SelectedIndex).intPrivacy
                                        End If

                                        blnInputSSID = False

                                        app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.WIFI_Connecting_to) & vbLf & strSSID)
                                        WF_RefreshWzc()

                                        Thread.Sleep(1000)

                                        Dim irsc As Int32

                                        irsc = WF_ConnectSSID(strSSID, strKeyPresharet, acm, ps)

                                        ' Any nonzero return is shown as an invalid passcode after
                                        ' the info box is closed, and the list is scanned again.
                                        If irsc <> RCERR.NOERR Then
                                            app_MsgBox(False, MSGBOXTYP.INFO)
                                            app_MsgBox(True, MSGBOXTYP.ALARM, lng_Gets(IDS.WIFI_Invalid_passcode) & vbLf & strSSID, 3500)
                                            intSts = STS.REQUESTLIST
                                            autostsdone = True
                                        Else
                                            autostsdone = True
                                            intBlink = 0
                                            ' POSTCONNECT counts idle messages, so intBlink starts
                                            ' again from 0.
                                            intSts = STS.POSTCONNECT

                                        End If
                                    End If
                            End Select
                        End If
                    End If
                    '------------------------------------
                Case STS.POSTCONNECT
                    ' Only IDLE messages count. autostsdone stays False until the second one, so
                    ' the call ends and POSTCONNECT resumes on a later mode 4 call.
                    If msgen = IOMSG.IDLE Then
                        intBlink += 1
                    End If
                    If intBlink = 2 Then
                        intBlink = 0
                        If gblnMsgBoxView Then
                            app_MsgBox(False, MSGBOXTYP.INFO)
                        End If

                        ' The buffers start as nulls, so the text before the first null is what
                        ' the library wrote.
                        strC = New String(vbNullChar, 256)
                        strS = New String(vbNullChar, 256)
                        Dim i As Int32

                        gintWFStatus = WF_GetCardConnectedSSID(strC, strS)
                        gstrWFCardName = "(none)"
                        gstrWFSSIDConnected = "(none)"
                        gblnWFIsConnected = False

                        ' A status below 0 leaves both names as "(none)"; 0 reads only the card
                        ' name; above 0 also reads the SSID and marks the unit as connected.
                        If gintWFStatus >= 0 Then
                            i = strC.IndexOf(vbNullChar)
                            gstrWFCardName = strC.Substring(0, i)

                            If gintWFStatus > 0 Then
                                i = strS.IndexOf(vbNullChar)
                                gstrWFSSIDConnected = strS.Substring(0, i)
                                gblnWFIsConnected = True
                            End If
                        End If

                        ' Hands over to the rescan sequence in WIFILIST.
                        progWifi = 1
                        intTOScanWiFi = 0
                        blnInputSSID = False
                        intSts = STS.REQUESTLIST

                        autostsdone = True
                    End If



                    '-----------------------------
                Case STS.done
                    ' Removes the list, closes any open message, progress or input box, and starts
                    ' the page chosen by the key handler.
                    fMain.Controls.Remove(lstM)
                    fMain.lblMsgBottom.Visible = False
                    autostsdone = False

                    If gblnMsgBoxView Then app_MsgBox(False, MSGBOXTYP.INFO)
                    If gblnPrgBarView Then app_ProgressBar(False, PROGRESSTYP.SETUP)
                    If gblnInputBoxView Then app_InputBox(False)
                    '
                    intSts = -1
                    oldsts = -2
                    app_StartPag(gPag, -1, pagnext)
                    '----------------------------
            End Select
            '--------------------------------------------------------------------------
            If Not autostsdone Then
                Exit Do
            End If
            codPressed = -1
        Loop

    End Sub

    ''' <summary>
    ''' Comparer for Array.Sort that orders entries by intSignal, lowest first.
    ''' </summary>
    Private Function PerSegnaleCrescente(ByVal occurrences1 As modIo.UDT_WIFISSID, _
                                        ByVal occurrences2 As modIo.UDT_WIFISSID) As Integer
        Return occurrences1.intSignal.CompareTo(occurrences2.intSignal)
    End Function


    ''' <summary>
    ''' Swapped operands give descending order, so a -40 dBm entry sorts before a -70 dBm one.
    ''' </summary>
    Private Function PerSegnaleDeCrescente(ByVal occurrences1 As modIo.UDT_WIFISSID, _
                                          ByVal occurrences2 As modIo.UDT_WIFISSID) As Integer
        Return occurrences2.intSignal.CompareTo(occurrences1.intSignal)
    End Function


    ''' <summary>
    ''' Orders by name with String.Compare, which by default is culture-sensitive and
    ''' case-sensitive.
    ''' </summary>
    Private Function PerNome(ByVal occurrences1 As modIo.UDT_WIFISSID, ByVal occurrences2 As modIo.UDT_WIFISSID) As Integer


        Return String.Compare(occurrences1.strName, occurrences2.strName)
    End Function

    ''' <summary>
    ''' Changes gaudtWIFIAvailable in place (flags, appended entries, sort order), may set the title
    ''' text, and fills lstM; it returns True only when at least one row was built.
    ''' </summary>
    Private Function GetWiFiSSID() As Boolean


        Dim i As Integer = 0
        Dim c As Integer
        Dim blnNext As Boolean

        Dim j As Integer
        Dim intLastAvail As Integer
        Dim blnfound As Boolean
        Dim rc As Boolean = False
        Dim int_ As Integer
        Dim bar As String

        ' Starts with one empty row; if nothing is found rc stays False and lstM is not touched.
        ReDim aulstMdata(i)

        ' The merge runs only when both arrays exist and at least one network was scanned.
        If Not IsNothing(gaudtWIFIPreferred) AndAlso Not IsNothing(gaudtWIFIAvailable) AndAlso gaudtWIFIAvailable.Length > 0 Then
            j = gaudtWIFIAvailable.Length - 1
            intLastAvail = j

            If gaudtWIFIPreferred.Length > 0 Then
                For c = 0 To gaudtWIFIPreferred.Length - 1
                    blnNext = False

                    ' The search covers only entries that were there before this merge (up to
                    ' intLastAvail); a preferred network that is not found is appended with the
                    ' flags of its preferred record.
                    For i = 0 To intLastAvail
                        If gaudtWIFIPreferred(c).strName = gaudtWIFIAvailable(i).strName Then
                            blnNext = True
                            gaudtWIFIAvailable(i).blnPreferred = True
                            gaudtWIFIPreferred(c).blnOutOfRange = False
                        End If
                    Next
                    If Not blnNext Then

                        j += 1
                        ReDim Preserve gaudtWIFIAvailable(j)
                        gaudtWIFIAvailable(j) = gaudtWIFIPreferred(c)

                    End If
                Next
            End If
        End If


        If Not IsNothing(gaudtWIFIAvailable) Then
            If gaudtWIFIAvailable.Length > 0 Then


                lstM.ItemsClear()

                ' Strongest signal first; because the array is sorted in place, row i and index j
                ' stay equal, and the connection step relies on that.
                Array.Sort(gaudtWIFIAvailable, AddressOf PerSegnaleDeCrescente)


                i = 0
                For j = 0 To gaudtWIFIAvailable.Length - 1

                    ReDim Preserve aulstMdata(i)
                    aulstMdata(i).des = gaudtWIFIAvailable(j).strName
                    rc = True
                    aulstMdata(i).intdat = j
                    aulstMdata(i).itemtype = LSTITEM.STANDARD_SUPPLEMENTARE
                    If gaudtWIFIAvailable(j).blnPreferred Then
                        aulstMdata(i).des1 = "Preferred"

                        ' When more than one entry sets the title, the last one in sorted order
                        ' wins; for the same entry, "associated with" for out of range replaces
                        ' "connected to".
                        If gstrWFSSIDConnected = gaudtWIFIAvailable(j).strName Then
                            aulstMdata(i).app = "©"
                            gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.WIFI_Unit_connected_to) & " " & gaudtWIFIAvailable(j).strName
                            '

                        End If
                        '
                        If gaudtWIFIAvailable(j).blnOutOfRange Then

                            aulstMdata(i).app = "†"
                            gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.WIFI_Unit_associated_with) & " " & gaudtWIFIAvailable(j).strName
                        End If

                    End If
                    '
                    If gaudtWIFIAvailable(j).blnOutOfRange Then
                        ' Out-of-range entries get no bar and show 0 dBm.
                        aulstMdata(i).dat = "(-)"
                        aulstMdata(i).dat1 = "0 dBm"
                    Else
                        ' Bar length from dBm: int_ = -signal; 100 or more gives 1 bar, otherwise
                        ' (100 - int_) / 10 + 1 rounded by CInt. For -30 dBm that is 70 / 10 + 1 =
                        ' 8 bars; for -45 dBm it is 6.5, which CInt rounds to the even 6.
                        int_ = -1 * gaudtWIFIAvailable(j).intSignal

                        If int_ >= 100 Then
                            int_ = 1
                        Else
                            int_ = 100 - int_
                            int_ = CInt(int_ / 10 + 1)
                        End If

                        ' Chr(124) is the '|' character, repeated once per bar.
                        bar = New String(Chr(124), int_)
                        aulstMdata(i).dat = bar
                        aulstMdata(i).dat1 = gaudtWIFIAvailable(j).intSignal.ToString & "dBm"
                    End If

                    i += 1
                Next
            End If
        End If

        If rc Then

            blnfound = True
            lstM.ItemsAdd(aulstMdata)


        Else
            blnfound = False
        End If

        Return blnfound


    End Function

    ''' <summary>
    ''' Returns the last signal value read for the connected SSID and polls at most once every 3000
    ''' ms; between polls, when not connected, or when the query fails it returns the cached value,
    ''' which is 0 until the first success.
    ''' </summary>
    Private Function CheckWirelessSignalStrenght() As Int32
        Static tmNext As Int64 = 0
        Static ticknow As Int64 = 0

        Static bliSigErr As Integer = 0
        Static bliSigWaning As Integer = 0

        Dim ris As Int32
        '
        Dim i As Integer

        Static inRifSig As Int32 = 0

        Dim c, e, st As Int32
        Dim strAuth As String
        Dim strPriv As String

        ' Current time in milliseconds from Now.Ticks; tmNext starts at 0, so the first call
        ' polls.
        ticknow = CType(Now.Ticks / TimeSpan.TicksPerMillisecond, Long)
        '
        If ticknow >= tmNext Or tmNext = -1 Then
            tmNext = ticknow + 3000
            WiFi_GetConnectedSSID()

            If gblnWFIsConnected Then

                If gstrWifiTcpIp = "0.0.0.0" Then
                    WF_Callback(7)
                    WF_GetInfoTcpIp()
                    If Not IsNothing(gaudtTCPInfo) Then

                        For i = 0 To gaudtTCPInfo.Length - 1
                            If gstrWFCardName = gaudtTCPInfo(i).strName Then
                                gstrWifiTcpIp = gaudtTCPInfo(i).strIP
                                gstrWiFiMacAddress = gaudtTCPInfo(i).strMacAddress
                            End If
                        Next
                    End If

                End If


                ' ris receives the signal value; c and e index the authentication and privacy name
                ' tables.
                st = WF_GetSSIDInfo(gstrWFSSIDConnected, ris, c, e)

                If st = RCERR.NOERR Then
                    strAuth = gastrWFAuthenticationMode(c)
                    strPriv = gastrWFPrivacyMode(e)
                    inRifSig = ris
                End If


            End If
        End If

        Return inRifSig

    End Function

End Module

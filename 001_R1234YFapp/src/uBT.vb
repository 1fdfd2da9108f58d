' Runs the Bluetooth device page as a state machine. uBT_Automa shows a wait box, builds the page
' controls and a device list, and searches for devices with retries. It then waits for the user to
' pick a device and, after a successful connection, writes Bluetooth PAN settings to the registry.
' Outside code re-enters it with a mode that restarts it, forces a status, passes a pressed
' control or passes a board message. CtlSetup must run before any state touches lstM or the
' buttons, and GetBTDevices fills lstM and aulstMdata with matching indexes. The status and retry
' counter live in module fields, so they persist between calls.
Imports System
Imports System.Threading
Imports System.Net.Sockets
Imports Microsoft.Win32
Module uBT
    ''' <summary>
    ''' Values index gCtl.Ctl. The USERINPUT branch matches the pressed-control numbers 1, 2 and 3,
    ''' which equal BTNESC, BTNOK and BTNUPDATE, so renumbering here changes which button does what;
    ''' last marks the end of the list.
    ''' </summary>
    Private Enum CTL
        LBLTITLE = 0
        BTNESC = 1
        BTNOK = 2
        BTNUPDATE = 3
        last = 4
    End Enum
    Private Enum STS
        init = 0
        LAYOUT1 = 1
        LAYOUT2 = 2
        USERINPUT = 3
        WAITPHASE = 4
        PRECONNECT = 5
        CONNECT = 6
        AFTERCONNECT = 7
        done = 8
    End Enum
    '
    Private intSts As STS
    ''' <summary>
    ''' Reset to 0 when OK is pressed, before the connection states run.
    ''' </summary>
    Private lngBTADD As ULong = 0

    ''' <summary>
    ''' Counts failed searches in a row; it is cleared on a successful search and when the page
    ''' gives up.
    ''' </summary>
    Private intRetrySearch As Integer = 0
    Private lstM As clsLstMobile
    ''' <summary>
    ''' Kept parallel to the rows of lstM, so aulstMdata(lstM.SelectedIndex).des is the description
    ''' of the highlighted device.
    ''' </summary>
    Private aulstMdata() As UDT_LSTCOLITEM
    ''' <summary>
    ''' Read only in AFTERCONNECT, where 1 takes the success path and any other value shows the
    ''' connection error.
    ''' </summary>
    Private retConnection As Short
    '
    Private Function CtlSetup() As Integer
        Dim i As Integer
        Dim k As Integer
        ' Passes 3 (CTL.last - 1); the loop further down adds indexes 0 through 3 to the form,
        ' which covers all four controls.
        Call app_InitCtls(CTL.last - 1)
        '0
        k = CTL.LBLTITLE
        gCtl.Ctl(k).Text = lng_Gets(IDS.BlueTooh_Found)
        Call app_LayoutAndSetCtl(k, CTLLAYOUTTYPE.MSG, 10, 38, -1, 35, BTNHORMAP.last, CODCOLOR.BLUE, -1, "", ContentAlignment.TopRight)
        'ESC
        k = CTL.BTNESC
        gCtl.Ctl(k).Text = lng_Gets(IDS.Esc)
        Call app_LayoutAndSetCtl(k, CTLLAYOUTTYPE.BTNH, , , , , BTNHORMAP.ESC, CODCOLOR.BLACK, , "", ContentAlignment.TopRight)
        'OK
        k = CTL.BTNOK
        gCtl.Ctl(k).Text = lng_Gets(IDS.Ok)
        Call app_LayoutAndSetCtl(k, CTLLAYOUTTYPE.BTNH, , , , , BTNHORMAP.OK, CODCOLOR.BLACK, , "", ContentAlignment.TopRight)
        '4
        k = CTL.BTNUPDATE
        gCtl.Ctl(k).Text = "MENU=" & lng_Gets(IDS.Aggiornare)
        Call app_LayoutAndSetCtl(k, CTLLAYOUTTYPE.BTNH, , , , , BTNHORMAP.H1, CODCOLOR.BLACK, , "", ContentAlignment.TopRight)
        ' Set after the layout call so it overrides whatever width the layout gave this button.
        gCtl.Ctl(CTL.BTNUPDATE).ctl.Width = 130
        'lstCommand
        If lstM IsNot Nothing Then fMain.Controls.Remove(lstM)
        lstM = New clsLstMobile
        '
        lstM.Standard = True
        lstM.StandardTextAlignHor = StringAlignment.Center
        lstM.StandardTextAlignVer = StringAlignment.Center
        lstM.BackColor = Color.White
        lstM.ColFrame = Color.Black
        lstM.Font = New System.Drawing.Font("Arial", 12, FontStyle.Bold)
        lstM.ForeColor = Color.Black
        lstM.ColorBackSel = gColBackButtonSelected
        lstM.Grid = True
        lstM.HeightItem = 26 ' ll.pw
        lstM.LeftTextItem = 1
        lstM.Location = New System.Drawing.Point(5, 65)
        lstM.Name = "lstM"
        lstM.ScrollVerticalVisible = True
        lstM.SelectedIndex = -1
        lstM.Size = New System.Drawing.Size(310, 140)
        lstM.Text = ""
        lstM.TopTextItem = 0
        ' The list stays hidden until a search succeeds, when LAYOUT2 shows it and selects the
        ' first row.
        lstM.Visible = False
        '-----------------------------------------------------------------------------------------------------------------
        'define controls for the page
        fMain.SuspendLayout()
        'add LISTVIEW control custom
        fMain.Controls.Add(lstM)
        For i = 0 To CTL.last - 1
            gCtl.Ctl(i).ctl.Visible = True
            fMain.Controls.Add(gCtl.Ctl(i).ctl)
        Next
        '3
        'define controls logic behaviour
        gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
        gCtl.Ctl(CTL.BTNUPDATE).ctl.Visible = False
        gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
        fMain.ResumeLayout(False)
    End Function
    ''' <summary>
    ''' intMode 0 resumes the current status, 1 restarts from init, 2 forces status intParam, 3
    ''' hands in control intParam as pressed and 4 hands in board message intParam with intOption.
    ''' Each loop pass calls DoEvents and runs the current state. If the state sets updVwR, the loop
    ''' makes another pass at once; otherwise the call returns until the next event.
    ''' </summary>
    Public Sub uBT_Automa(Optional ByVal intMode As Integer = 0, Optional ByVal intParam As Integer = -1, Optional ByVal intOption As Integer = -1)
        ' Starts at -2, which matches no status, so the first pass always logs the status; done
        ' resets it for the same reason.
        Static intAutMode As Integer = -2
        Dim updVwR As Boolean
        Dim intIoMsg As IOMSG = -1
        Dim intIoMsgParam As Integer = -1
        ' Static: the board messages that DoEvents takes during the search run this automaton nested, and
        ' the nested call may be the one that reaches done with the page to go back to.
        Static intNextPAg As PAG = PAG.init
        Dim intCTLact As Integer = -1
        ' ----------------------------------
        Select Case intMode
            Case 1 : intSts = STS.init
            Case 2 : intSts = intParam ' change status 
            Case 3 : intCTLact = intParam ' CTL pressed
            Case 4 : intIoMsg = intParam : intIoMsgParam = intOption ' IOMSG 
        End Select
        While True
            updVwR = False
            Call Application.DoEvents()
            ' Logs only when the status changed since the last pass, not on every loop.
            If intSts <> intAutMode Then
                intAutMode = intSts
                Call io_DebugString("   #app STS: " & intSts.ToString)
            End If
            Select Case intSts
                ' Shows the wait box, then goes on to the search (LAYOUT1) in this same call.
                Case STS.init
                    '----------------------------
                    Call app_TogliControlli(fMain)
                    Call app_MsgBox(True, MSGBOXTYP.WAIT, lng_Gets(IDS.Searching_BT_devices_ELLIPSIS) & vbLf & lng_Gets(IDS.Attendere_prego) & vbLf & "(" & lng_Gets(IDS.approx) & " 30 " & lng_Gets(IDS.sec) & ")")
                    Call Thread.Sleep(200)
                    updVwR = True
                    intSts = STS.LAYOUT1
                ' Adds one more loop pass, with its DoEvents, before the slow search in LAYOUT2.
                Case STS.LAYOUT1
                    updVwR = True
                    intSts = STS.LAYOUT2
                ' Each attempt rebuilds the controls and the list. Example: when every search
                ' fails, intRetrySearch goes 1, 2 and on up to 10 between attempts, so the 11th
                ' failure shows the alarm and leaves. Every failed attempt except the last waits 1
                ' s plus 2.5 s.
                Case STS.LAYOUT2
                    Call CtlSetup()
                    gblnOnChangePag = False
                    '
                    If GetBTDevices() Then
                        Call app_MsgBox(False, MSGBOXTYP.INFO)
                        lstM.Visible = True
                        ' Selecting row 0 ensures SelectedIndex is valid when OK later reads
                        ' aulstMdata with it.
                        lstM.SelectedIndex = 0 '
                        lstM.ItemVisible(lstM.SelectedIndex) 'SCROLL VISIBILITY
                        lstM.Focus()
                        intRetrySearch = 0
                        gCtl.Ctl(CTL.BTNOK).ctl.Visible = True
                        gCtl.Ctl(CTL.BTNUPDATE).ctl.Visible = True
                        gCtl.Ctl(CTL.BTNESC).ctl.Visible = True
                        intSts = STS.USERINPUT
                    Else
                        Thread.Sleep(1000)
                        updVwR = True
                        intSts = STS.LAYOUT1
                    End If
                    If intSts = STS.USERINPUT Then
                        ' devices found: wait for the user
                    ElseIf intRetrySearch >= 10 Then
                        intRetrySearch = 0
                        Call app_MsgBox(False, MSGBOXTYP.INFO)
                        Call app_MsgBox(True, MSGBOXTYP.ALARM, lng_Gets(IDS.Bluetooth_devices_not_found) & vbLf & lng_Gets(IDS.Retry), 3500)
                        updVwR = True
                        intSts = STS.done
                        intNextPAg = CType(app_GotoPag(gPagp), PAG) ' back page
                    Else
                        intRetrySearch = intRetrySearch + 1
                        Thread.Sleep(2500)
                        updVwR = True
                        intSts = STS.LAYOUT1
                    End If
                Case STS.USERINPUT
                    If intCTLact > -1 Then
                        ' While a message box is open, a key press only closes it and returns,
                        ' leaving the status at USERINPUT.
                        If gblnMsgBoxView Then
                            Call app_MsgBox(False, MSGBOXTYP.INFO)
                            Exit Sub
                        End If
                        Select Case intCTLact
                            Case 1 'btn BACK
                                updVwR = True
                                intSts = STS.done
                                intNextPAg = CType(app_GotoPag(gPagp), PAG) ' back page
                            ' F7 and BTNUPDATE both search again. The list is removed first
                            ' because CtlSetup builds and adds a new one.
                            Case Keys.F7, 3
                                Call fMain.Controls.Remove(lstM)
                                If gblnMsgBoxView Then Call app_MsgBox(False, MSGBOXTYP.INFO)
                                updVwR = True
                                intSts = STS.init
                            ' The buttons are hidden so no further press can arrive while the
                            ' connection states run.
                            Case 2
                                'get BT ADD from item selected
                                lngBTADD = 0
                                Call app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.Connection_to) & " " & aulstMdata(lstM.SelectedIndex).des & vbLf & lng_Gets(IDS.When_needed_insert_PIN_1111_on_the_PC_Windows))
                                gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                                gCtl.Ctl(CTL.BTNUPDATE).ctl.Visible = False
                                gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                                updVwR = True
                                intSts = STS.PRECONNECT
                        End Select
                    End If
                Case STS.PRECONNECT
                    Try
                    Catch ex As SocketException
                    End Try
                Case STS.CONNECT
                    intSts = STS.AFTERCONNECT
                    updVwR = True
                    ' The 2 s pause runs before AFTERCONNECT, because updVwR makes the loop
                    ' continue into it directly.
                    Thread.Sleep(2000)
                Case STS.AFTERCONNECT
                    '---------------------------------------
                    Call app_MsgBox(False, MSGBOXTYP.INFO)
                    Call Application.DoEvents()
                    System.Threading.Thread.Sleep(2000)
                    '------------------------------
                    If retConnection = 1 Then
                        Dim str As String = Nothing
                        ' The key is opened for writing. If it does not exist, the values are
                        ' skipped but the success message is still shown.
                        Dim regStr As RegistryKey = Registry.LocalMachine.OpenSubKey("Software\Microsoft\Bluetooth\pan", True)
                        If regStr IsNot Nothing Then
                            ' set value 
                            regStr.SetValue("MediaDelay", "30000", RegistryValueKind.DWord)
                            regStr.SetValue("ActivateOnBoot", "1", RegistryValueKind.DWord)
                            '  write it always on disc
                            regStr.Flush()
                            regStr.Close()
                        End If
                        gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                        gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                        gCtl.Ctl(CTL.BTNUPDATE).ctl.Visible = False
                        Call app_MsgBox(True, MSGBOXTYP.INFO, aulstMdata(lstM.SelectedIndex).des & " " & lng_Gets(IDS.selected) & vbLf & lng_Gets(IDS.Restart_AC_unit_to_make_BLUETOOTH_connection))
                        intSts = STS.WAITPHASE
                        updVwR = True
                    Else
                        ' On failure the status returns to USERINPUT, so the same list is still
                        ' there for another choice.
                        Call app_MsgBox(True, MSGBOXTYP.ALARM, lng_Gets(IDS.BT_Connection_ERROR), 2500)
                        intSts = STS.USERINPUT
                        updVwR = True
                    End If
                ' No status change and no updVwR, so each later call returns here until something
                ' outside forces another status.
                Case STS.WAITPHASE
                    'wait ripristino 
                Case STS.done
                    '--------------------------
                    Call fMain.Controls.Remove(lstM)
                    updVwR = False
                    If gblnMsgBoxView Then Call app_MsgBox(False, MSGBOXTYP.INFO)
                    If gblnPrgBarView Then Call app_ProgressBar(False, PROGRESSTYP.SETUP, 0, 100)
                    ' -1 matches no state, so calls that arrive after leaving the page do nothing.
                    intSts = -1
                    intAutMode = -2
                    Call app_StartPag(gPag, , intNextPAg)
            End Select
            If updVwR = False Then Exit Sub
            ' Clearing the pressed control after each pass makes a press act only once, even
            ' though the loop continues.
            intCTLact = -1
        End While
    End Sub
    ''' <summary>
    ''' Clears the list and resizes aulstMdata to a single element at index 0 before filling. The
    ''' array goes to lstM only when devices were found, and the Boolean result decides between
    ''' USERINPUT and another attempt in LAYOUT2.
    ''' </summary>
    Private Function GetBTDevices() As Boolean
        Dim i As Integer
        Dim found As Boolean
        i = 0
        'list items fill
        found = False
        GetBTDevices = False
        '-------------
        Call lstM.ItemsClear()
        ReDim aulstMdata(i)
        '----------------------------------------------------------------------------------------------------------------------------------------
        If found Then
            ' fill 
            GetBTDevices = True
            Call lstM.ItemsAdd(aulstMdata)
        Else
            GetBTDevices = False
        End If
    End Function
End Module

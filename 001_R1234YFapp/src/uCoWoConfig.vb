' Shows a page for editing four connection settings (address, TCP port, user name and password),
' then tries to register with the server they describe, and saves them only if that works.
' uCoWoConfig_Automa is a state machine that the page framework calls again and again. It loads
' the saved settings into a local copy, builds the controls through CtlSetup and waits for OK or
' ESC events. On OK it reads the edited text through OnChangeValues and copies it into the shared
' gstrCoWoConfig. Registration goes through CoWo_RegisterServer, whose result CONNECT_WAIT polls
' before moving to a success or failure state, and the current state is kept in intSts between
' calls.
Imports System.Threading


Module uCoWoConfig


#Region "enums"
    ''' <summary>
    ''' States of uCoWoConfig_Automa; done finally stores -1 in intSts, which is outside this enum,
    ''' so no case matches until a call with mode 1 or 2 sets a state again.
    ''' </summary>
    Private Enum STS
        init
        LAYOUT
        USERINPUT
        CONNECT_TRY
        CONNECT_WAIT
        CONNECT_RESULT_OK
        CONNECT_RESULT_NO
        CONNECT_RESULT_WAIT_USERINPUT
        done
    End Enum

    ''' <summary>
    ''' Values are both indexes into gCtl.Ctl and the event ids the automa receives; the first eight
    ''' must stay in label/text-box pairs because CtlSetup places them by index \ 2 for the row and
    ''' index Mod 2 for the column, and last must stay after LBLTITLE.
    ''' </summary>
    Private Enum CTL
        LBLIPADDRESS = 0
        TXTIPADDRESS
        LBLPORT
        TXTPORT
        LBLUSER
        TXTUSER
        LBLPASSWD
        TXTPASSWD

        BTNESC
        BTNOK
        LBLTITLE

        last
    End Enum
    ''' <summary>
    ''' Rows span LAY_YBASE to LAY_YBOTTOM in LAY_NUMxCOL equal steps; labels sit at x = LAY_CTLDX
    ''' and inputs at x = LAY_CTLX.
    ''' </summary>
    Private Const LAY_YBASE As Integer = 75
    Private Const LAY_YBOTTOM As Integer = 205
    Private Const LAY_NUMxCOL As Integer = 5
    Private Const LAY_CTLDX As Integer = 3
    Private Const LAY_CTLX As Integer = 160

    Private Enum ACTIONS
        YES
        NO
    End Enum
#End Region

    Private intSts As STS

    Private str As String
    Private intResult As Integer
    Private intProgress As Integer

    ''' <summary>
    ''' Working copy of the settings, with upper bound LAY_NUMxCOL - 1 and so five slots; entries 0
    ''' to 3 hold address, port, user and password, and the init loop copies gstrCoWoConfig index by
    ''' index, so that array must not hold more than five entries.
    ''' </summary>
    Private astrCoWoConfig(LAY_NUMxCOL - 1) As String

#Region "layout"
    Private Function CtlSetup() As Integer

        Dim n As Integer

        Dim intYbase As Integer = LAY_YBASE

        Dim intDy As Integer
        Dim intCtl As Integer
        Dim intCol As Integer
        Dim y As Integer

        ' Row height: (205 - 75) \ 5 = 26 pixels.
        intDy = (LAY_YBOTTOM - intYbase) \ LAY_NUMxCOL

        ' CTL.last - 1 is LBLTITLE, the highest index this page uses.
        app_InitCtls(CTL.last - 1)

#Region "tags"

        intCtl = CTL.LBLIPADDRESS
        gCtl.Ctl(intCtl).Text = lng_Gets(IDS.Ip_Address)

        intCtl = CTL.TXTIPADDRESS
        gCtl.Ctl(intCtl).Text = gstrCoWoConfig(0)


        intCtl = CTL.LBLPORT
        gCtl.Ctl(intCtl).Text = lng_Gets(IDS.TCP_Port)

        intCtl = CTL.TXTPORT
        gCtl.Ctl(intCtl).Text = gstrCoWoConfig(1)

        intCtl = CTL.LBLUSER
        gCtl.Ctl(intCtl).Text = lng_Gets(IDS.Utente)

        intCtl = CTL.TXTUSER
        gCtl.Ctl(intCtl).Text = gstrCoWoConfig(2)

        intCtl = CTL.LBLPASSWD
        gCtl.Ctl(intCtl).Text = lng_Gets(IDS.Password)

        intCtl = CTL.TXTPASSWD
        gCtl.Ctl(intCtl).Text = gstrCoWoConfig(3)


        ' Example: intCtl 5 (TXTUSER) gives row 5 \ 2 = 2, y = 75 + 2 * 26 = 127, column 1, so it
        ' is an input at x = 160; intCtl 4, its label, lands on the same row at x = 3.
        For intCtl = 0 To 7
            y = intYbase + CInt(((intCtl \ 2) Mod LAY_NUMxCOL) * intDy)
            intCol = intCtl Mod 2
            Select Case intCol
                Case 0
                    app_LayoutAndSetCtl(intCtl, CTLLAYOUTTYPE.DES, LAY_CTLDX, y, 150)
                Case 1
                    app_LayoutAndSetCtl(intCtl, CTLLAYOUTTYPE.INPUTUSER, LAY_CTLX, y, 150, 20)
            End Select
        Next
#End Region

#Region "btns"
        intCtl = CTL.LBLTITLE
        gCtl.Ctl(intCtl).Text = lng_Gets(IDS.CoRe_Configuration)
        app_LayoutAndSetCtl(intCtl, CTLLAYOUTTYPE.TITLE, 10, 35, , 25, , CODCOLOR.BLUE)

        intCtl = CTL.BTNOK
        gCtl.Ctl(intCtl).Text = lng_Gets(IDS.Ok)
        app_LayoutAndSetCtl(intCtl, CTLLAYOUTTYPE.BTNH, , , , , BTNHORMAP.OK)

        intCtl = CTL.BTNESC
        gCtl.Ctl(intCtl).Text = lng_Gets(IDS.Esc)
        app_LayoutAndSetCtl(intCtl, CTLLAYOUTTYPE.BTNH, , , , , BTNHORMAP.ESC)

#End Region

        ' aggiunge ctls
        With fMain
            ' Layout is suspended while every control from index 0 through LBLTITLE is made
            ' visible and added, so the form is not laid out again after each Add.
            .SuspendLayout()
            For intCtl = 0 To CTL.LBLTITLE
                gCtl.Ctl(intCtl).ctl.Visible = True
                .Controls.Add(gCtl.Ctl(intCtl).ctl)
            Next
            .ResumeLayout(False)
        End With


    End Function

#End Region

    ''' <summary>
    ''' Mode 1 restarts at init, 2 jumps to the state in intParam, 3 delivers the control id in
    ''' intParam as an event, 4 returns at once and 0 resumes the current state. Each pass runs one
    ''' state, and the loop goes on only while that state sets blnEvnt, so OK, CONNECT_TRY and
    ''' CONNECT_WAIT can run within one call, while a state that leaves blnEvnt False ends the call.
    ''' </summary>
    Public Sub uCoWoConfig_Automa(Optional ByVal intMode As Integer = 0, Optional ByVal intParam As Integer = -1, Optional ByVal intOption As Integer = -1)

        Dim blnEvnt As Boolean
        Dim n As Integer

        Dim intNewPag As PAG = PAG.init
        Dim blnValueChanged As Boolean

        ' Last state logged; done resets it to -2 so the next run logs its first state again.
        Static oldsts As Integer = -2
        Dim intEvn As Integer = -1

        If intMode = 1 Then intSts = STS.init
        If intMode = 2 Then intSts = intParam
        If intMode = 3 Then intEvn = intParam
        If intMode = 4 Then
            Exit Sub
        End If

        '...................................................................loop automa
        Do
            blnEvnt = False
            Application.DoEvents()


            If intSts <> oldsts Then
                oldsts = intSts
                io_DebugString("   #app uCoWoConfig: " & CType(intSts, STS).ToString, False)
            End If

            Select Case intSts
                Case STS.init
                    app_TogliControlli(fMain, False)

                    ' app_LoadCoWoSettings fills gstrCoWoConfig; the copy lets edits be compared
                    ' against it and saved only after a successful connection.
                    app_LoadCoWoSettings()
                    For n = 0 To gstrCoWoConfig.Length - 1
                        astrCoWoConfig(n) = gstrCoWoConfig(n)
                    Next

                    blnEvnt = True
                    intSts = STS.LAYOUT

                Case STS.LAYOUT
                    CtlSetup()
                    gblnOnChangePag = False
                    gMultiEdit = True
                    gCtl.Ctl(CTL.TXTIPADDRESS).ctl.Focus()
                    intSts = STS.USERINPUT
                Case STS.USERINPUT

                    ' Only events passed with mode 3 get here, since intEvn starts at -1 and is
                    ' set back to -1 after each looping pass.
                    If intEvn > -1 Then
                        Select Case intEvn
                            Case CTL.BTNESC
                                If gCtl.Ctl(CTL.BTNESC).ctl.Enabled = True Then

                                    blnEvnt = True
                                    intSts = STS.done

                                    intNewPag = app_GotoPag(PAG.COWO)
                                End If
                            Case CTL.BTNOK
                                io_DebugString("OK Pressed ", False)
                                ' Both buttons stay disabled during the attempt; the failed-input
                                ' branch of CONNECT_TRY and both result states enable them again.
                                gCtl.Ctl(CTL.BTNESC).ctl.Enabled = False
                                gCtl.Ctl(CTL.BTNOK).ctl.Enabled = False
                                blnEvnt = True
                                ' OnChangeValues must run before the copy below, because it is
                                ' what reads the text boxes into astrCoWoConfig.
                                blnValueChanged = OnChangeValues()


                                ' Clearing the flag makes CONNECT_TRY register again even if a
                                ' connection was already up.
                                If gCowoConnected = True Then
                                    gCowoConnected = False
                                End If

                                gstrCoWoConfig(0) = astrCoWoConfig(0)
                                gstrCoWoConfig(1) = astrCoWoConfig(1)
                                gstrCoWoConfig(2) = astrCoWoConfig(2)
                                gstrCoWoConfig(3) = astrCoWoConfig(3)

                                intSts = STS.CONNECT_TRY
                        End Select
                    End If
                Case STS.CONNECT_TRY
                    intProgress = 0

                    If gCowoConnected = False Then
                        ' All four fields must be non-empty; otherwise control returns to
                        ' USERINPUT with the buttons enabled, and since blnEvnt stays False the
                        ' call ends there.
                        If gstrCoWoConfig(0) <> "" And _
                        gstrCoWoConfig(1) <> "" And _
                        gstrCoWoConfig(2) <> "" And _
                        gstrCoWoConfig(3) <> "" Then

                            'Create server object and connect
                            Dim numPort As Integer = 0
                            Try
                                ' A port CInt cannot convert, such as "abc", leaves numPort at 0
                                ' instead of stopping the attempt.
                                numPort = CInt(gstrCoWoConfig(1))
                            Catch ex As Exception
                            End Try

                            app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.Wait))
                            Application.DoEvents()


                            gCowo = New CoWoServer("https", gstrCoWoConfig(0), numPort, gstrCoWoConfig(2), gstrCoWoConfig(3))

                            ' Registration finishes here within this call; intResult is 0 on
                            ' success and 1 otherwise.
                            intResult = CoWo_RegisterServer()

                            blnEvnt = True
                            intSts = STS.CONNECT_WAIT

                        Else
                            intSts = STS.USERINPUT
                            gCtl.Ctl(CTL.BTNESC).ctl.Enabled = True
                            gCtl.Ctl(CTL.BTNOK).ctl.Enabled = True
                        End If
                    End If

                ' intResult does not change while waiting, so a 0 moves to CONNECT_RESULT_OK on
                ' the first pass, while a 1 keeps looping with 100 ms sleeps until intProgress
                ' reaches 21, about 2.1 seconds, then goes to CONNECT_RESULT_NO.
                Case STS.CONNECT_WAIT

                    blnEvnt = True
                    intProgress += 1

                    Thread.Sleep(100)
                    Application.DoEvents()

                    If intResult = 0 Then
                        blnEvnt = True
                        intSts = STS.CONNECT_RESULT_OK

                    End If

                    If intProgress > 20 Then
                        blnEvnt = True
                        intSts = STS.CONNECT_RESULT_NO
                    End If


                Case STS.CONNECT_RESULT_OK
                    app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.CoRe_Server_succesfully_connected), 2500)
                    gCowoConnected = True

                    gCtl.Ctl(CTL.BTNOK).ctl.Enabled = True
                    gCtl.Ctl(CTL.BTNESC).ctl.Enabled = True
                    ' Settings reach storage only in this branch; after a failure gstrCoWoConfig
                    ' keeps the edited values but nothing is saved.
                    app_IniWriteGeneral2("\NANDFlash\ac\COWO.cfg", "COWOInformation", "LAST_CONNECTION_STATUS", "TRUE")

                    app_SaveCoWoSettings(astrCoWoConfig)
                    blnEvnt = True
                    intSts = STS.done
                    ' Success returns to the page in gPagp, while ESC goes to PAG.COWO.
                    intNewPag = app_GotoPag(gPagp)

                Case STS.CONNECT_RESULT_NO
                    ' Closes the wait box before the alarms; the buttons are enabled because the
                    ' next state only reacts to OK and ESC events.
                    app_MsgBox(False, MSGBOXTYP.INFO)
                    gCtl.Ctl(CTL.BTNOK).ctl.Enabled = True
                    gCtl.Ctl(CTL.BTNESC).ctl.Enabled = True
                    app_IniWriteGeneral2("\NANDFlash\ac\COWO.cfg", "COWOInformation", "LAST_CONNECTION_STATUS", "FALSE")

                    gCowoConnected = False
                    app_MsgBox(True, MSGBOXTYP.ALARM, lng_Gets(IDS.Errore_connessione), 2500)


                    str = lng_Gets(IDS.CoRe_server_not_found) & _
                  Chr(10) & lng_Gets(IDS.WIFI_Please_retry) & " or press ESC"

                    app_MsgBox(True, MSGBOXTYP.ALARM, str)


                    ' blnEvnt is not set, so the call ends here and the next button event is
                    ' handled in CONNECT_RESULT_WAIT_USERINPUT.
                    intSts = STS.CONNECT_RESULT_WAIT_USERINPUT

                Case STS.CONNECT_RESULT_WAIT_USERINPUT
                    ' The range check guards the gCtl.Ctl lookup and events from hidden controls
                    ' are ignored; OK goes back to editing with the text boxes unchanged, ESC
                    ' leaves to PAG.COWO.
                    If intEvn > -1 And intEvn < CTL.last Then
                        If gCtl.Ctl(intEvn).ctl.Visible = True Then
                            Select Case intEvn
                                Case CTL.BTNOK
                                    app_MsgBox(False)
                                    blnEvnt = True
                                    intSts = STS.USERINPUT

                                Case CTL.BTNESC
                                    blnEvnt = True
                                    intSts = STS.done

                                    intNewPag = app_GotoPag(PAG.COWO)

                            End Select

                        End If
                    End If
                Case STS.done

                    ' Closes any message, progress or input box still open, parks the automa at
                    ' -1, sets the I/O procedure to idle and starts the page that the state
                    ' leading here chose in intNewPag.
                    blnEvnt = False
                    If gblnMsgBoxView Then
                        app_MsgBox(False)
                    End If
                    If gblnPrgBarView Then
                        app_ProgressBar(False)
                    End If

                    If gblnInputBoxView Then
                        app_InputBox(False)
                    End If
                    intSts = -1
                    oldsts = -2
                    io_GoProcedure(IOPROC.IDLE)
                    '...............................................end of automa

                    app_StartPag(gPag, -1, intNewPag) ' force local automa evn more loop event

            End Select

            If blnEvnt = False Then Exit Do
            intEvn = -1
        Loop

    End Sub

    ' --------------------------------------------------------------------
    Private Function OnChangeValues() As Boolean
        Dim n As Integer

        OnChangeValues = False

        astrCoWoConfig(0) = gCtl.Ctl(CTL.TXTIPADDRESS).ctl.Text.TrimEnd(" "c)
        astrCoWoConfig(1) = gCtl.Ctl(CTL.TXTPORT).ctl.Text.TrimEnd(" "c)
        astrCoWoConfig(2) = gCtl.Ctl(CTL.TXTUSER).ctl.Text.TrimEnd(" "c)
        astrCoWoConfig(3) = gCtl.Ctl(CTL.TXTPASSWD).ctl.Text.TrimEnd(" "c)

        ' The loop covers all five slots, including index 4, which no text box fills.
        For n = 0 To astrCoWoConfig.Length - 1
            If astrCoWoConfig(n) <> gstrCoWoConfig(n) Then
                OnChangeValues = True
                Exit For
            End If
        Next

    End Function


    '' REGISTRAZIONE DEL SERVER COWO
    Private msgError As String
    '---------------------------------------------------------------------------------------------
    Private Function CoWo_RegisterServer() As Integer
        ' Returns 0 when gCowo exists and RegisterTaskTypes succeeds; returns 1 if gCowo is
        ' Nothing or registration fails, leaving the reason in msgError.
        Dim success As Boolean

        If gCowo Is Nothing Then
            msgError = "Server not valid"
            Return 1
        End If

        success = gCowo.RegisterTaskTypes()

        If (success = False) Then
            msgError = gCowo.GetErrorMessage()
            Return 1
        End If

        io_DebugString("Register success")
        Return 0

    End Function


#Region "message box"

    Private action As ACTIONS
    ''' <summary>
    ''' Asks a yes/no question with a critical icon and No as the default button; any answer other
    ''' than Yes maps to ACTIONS.NO.
    ''' </summary>
    Private Function mkMessageBoxYN(ByVal title As String, ByVal msg As String) As ACTIONS

        Dim result As MsgBoxResult
        Dim mbs As MsgBoxStyle

        mbs = MsgBoxStyle.YesNo + MsgBoxStyle.Critical + MsgBoxStyle.DefaultButton2

        result = MsgBox(msg, mbs, title)
        If result = MsgBoxResult.Yes Then
            mkMessageBoxYN = ACTIONS.YES
        Else
            mkMessageBoxYN = ACTIONS.NO
        End If

    End Function

#End Region

End Module

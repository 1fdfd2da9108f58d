''' <summary>
''' Runs the serial-number page as a state machine. Each call to uSerialN_Automa resets the state,
''' forces a state, or delivers a pressed control index; the loop then runs states one after another
''' while a state sets loopastatus, and otherwise returns to wait for the next call. After CtlSetup
''' builds the page, a message box offers the barcode reader (OK) or manual entry (ESC), and that
''' choice decides whether the text box is cleared and how many OK presses come before the serial is
''' written. On a write, the text with spaces removed goes to EEPROM as ASCII bytes: success updates
''' gstrSerialNumber, gauDat and gblnSNError and marks the production test passed, while ESC marks
''' it skipped. Both exits go through the done state, which closes any message box or progress bar
''' and starts the next page.
''' </summary>
Module uSerialN
    ''' <summary>
    ''' Indexes into gCtl.Ctl for this page; last is a count (5), not a control, so the loops run to
    ''' last - 1, and TXTSN (2) is the value the OK counter i is compared with.
    ''' </summary>
    Private Enum CTL
        LBLTITLE
        LBLSNDES
        TXTSN
        BTNESC
        BTNOK
        last
    End Enum
    ''' <summary>
    ''' The states normally run in the order init, LAYOUT, STARTPRODTEST, WAITUSERPRODTEST,
    ''' USERINPUT, done, which differs from the order they are declared in.
    ''' </summary>
    Private Enum STS
        init
        STARTPRODTEST
        WAITUSERPRODTEST
        LAYOUT
        USERINPUT
        done
    End Enum
    ''' <summary>
    ''' intMode of the automa: 1 restarts, 2 sets the state, 3 passes a control, 4 an IO message.
    ''' </summary>
    Private Enum MODE
        init = 1
        [set] = 2
        cmd = 3
        iocmd = 4
    End Enum
    Private Const [ON] As Boolean = True
    Private Const OFF As Boolean = False
    ''' <summary>
    ''' Serial-number flag in gauDat: 0 is a valid serial.
    ''' </summary>
    Private Enum RESULT
        OK = 0
    End Enum
    ''' <summary>
    ''' Kept at module level so the state survives between calls; done sets it to -1, which no case
    ''' matches, so later calls do nothing until an init or set call.
    ''' </summary>
    Private intSts As STS
    ''' <summary>
    ''' Shared scratch text: first the prompt message, later the serial read from the text box.
    ''' </summary>
    Private str As String
    Private Const SN_PRODUCTIONX_1234YF As String = "XXXXXXXXXXXXX"
    ''' <summary>
    ''' Creates this page's five controls through app_InitCtls, sets the text and layout of each,
    ''' then adds them all to fMain inside one SuspendLayout/ResumeLayout pair. ismobile only picks
    ''' the text-box layout (INPUTUSER when True, INPUTBARCODEREADER otherwise), and the automa
    ''' always passes True.
    ''' </summary>
    Private Function CtlSetup(ByVal ismobile As Boolean) As Integer
        Dim c As Integer

        '-----------------------------------------------
        'gCtl inizialization
        '-----------------------------------------------
        Call app_InitCtls(CTL.last - 1)
        '-----------------------------------------------

        '-----------------------------------------------
        'set and layout controls for page
        c = CTL.LBLTITLE
        gCtl.Ctl(c).Text = lng_Gets(IDS.Numero_di_serie)
        Call app_LayoutAndSetCtl(c, CTLLAYOUTTYPE.MSG, 10, 38, -1, 35, BTNHORMAP.last, CODCOLOR.BLUE, -1, "")

        c = CTL.TXTSN
        ' The box starts with the stored serial; the barcode path clears it later in
        ' WAITUSERPRODTEST, while the ESC path keeps it.
        gCtl.Ctl(c).Text = gstrSerialNumber
        If ismobile = True Then
            Call app_LayoutAndSetCtl(c, CTLLAYOUTTYPE.INPUTUSER, 100, 100, 180, , BTNHORMAP.last, CODCOLOR.BLACK, 13, "")
        Else
            Call app_LayoutAndSetCtl(c, CTLLAYOUTTYPE.INPUTBARCODEREADER, 100, 100, 180, , BTNHORMAP.last, CODCOLOR.BLACK, 13, "")

        End If

        c = CTL.LBLSNDES
        gCtl.Ctl(c).Text = "#SN"
        Call app_LayoutAndSetCtl(c, CTLLAYOUTTYPE.DES, 3, 100, 90, , BTNHORMAP.last, CODCOLOR.BLACK)

        c = CTL.BTNESC
        gCtl.Ctl(c).Text = lng_Gets(IDS.Esc)
        Call app_LayoutAndSetCtl(c, CTLLAYOUTTYPE.BTNH, , , , , BTNHORMAP.ESC)

        c = CTL.BTNOK
        gCtl.Ctl(c).Text = lng_Gets(IDS.Ok)
        Call app_LayoutAndSetCtl(c, CTLLAYOUTTYPE.BTNH, , , , , BTNHORMAP.OK)
        '-----------------------------------------------
        '-----------------------------------------------
        fMain.SuspendLayout()
        For c = 0 To CTL.last - 1
            gCtl.Ctl(c).ctl.Visible = True
            fMain.Controls.Add(gCtl.Ctl(c).ctl)
        Next
        fMain.ResumeLayout(False)
        '-----------------------------------------------

    End Function
    ''' <summary>
    ''' Entry point for every event of this page. intMode picks what the call carries (see MODE);
    ''' with the default 0 nothing is changed and the current state runs once. id is cleared after
    ''' every pass, so a press is seen by only one state.
    ''' </summary>
    Sub uSerialN_Automa(Optional ByVal intMode As Integer = 0, Optional ByVal intParam As Integer = -1, Optional ByVal intOption As Integer = -1)
        '----------------------- local variable
        Static intStsOld As Integer = -2
        Dim loopastatus As Boolean
        ' Counter of OK presses in USERINPUT; as a Static it keeps its value across calls and is
        ' only set when WAITUSERPRODTEST handles a button.
        Static i As Integer = 0
        Dim intNewPag As PAG = PAG.init
        Dim id As Integer = -1
        Dim idio As IOMSG = -1
        Dim idioopt As Integer = -1
        '-----------------------------------------------
        'init local variable
        '-----------------------------------------------
        If intMode = MODE.init Then intSts = STS.init
        If intMode = MODE.set Then intSts = intParam
        If intMode = MODE.cmd Then id = intParam
        If intMode = MODE.iocmd Then idio = intParam : idioopt = intOption
        '-----------------------------------------------
        '-----------------------------------------------
        Do
            loopastatus = False
            Application.DoEvents()
            '---------------------------------------------
            'debug
            If intSts <> intStsOld Then
                intStsOld = intSts
                io_DebugString("   #app STS: " & intSts.ToString)
            End If
            '---------------------------------------------
            Select Case intSts
            Case STS.init
                app_TogliControlli(fMain)
                loopastatus = True
                intSts = STS.LAYOUT
            Case STS.LAYOUT
                CtlSetup(True)
                gblnOnChangePag = False
                intSts = STS.STARTPRODTEST
                loopastatus = True

            Case STS.STARTPRODTEST
                ' Asks the operator to choose; the loop then runs WAITUSERPRODTEST once with no
                ' id, which does nothing and ends the call.
                str = lng_Gets(IDS.Press_OK_to_use_Barcode_reader) & vbLf & lng_Gets(IDS.Press_ESC_otherwise)
                app_MsgBox(True, MSGBOXTYP.INFO, str)
                intSts = STS.WAITUSERPRODTEST
                loopastatus = True
            Case STS.WAITUSERPRODTEST
                ' Acts only on a valid index of a visible control; an open message box is closed
                ' first and the press is still handled, unlike in USERINPUT.
                If (id > -1 And id < CTL.last) Then 'se è un id
                    If gCtl.Ctl(id).ctl.Visible = True Then

                        '-----------------------------------------------
                        'sele as MessaggeBox is showing progress bar set not visible 
                        'another action is required
                        If gblnMsgBoxView = True Then
                            app_MsgBox(OFF)
                        End If
                        ' Neither choice sets loopastatus, so the call returns and USERINPUT
                        ' handles the next press.
                        Select Case id
                        Case CTL.BTNESC
                            intSts = STS.USERINPUT
                            gCtl.Ctl(CTL.TXTSN).ctl.Focus()
                            ' ESC path: i already equals TXTSN, so the first OK in USERINPUT
                            ' writes the serial.
                            i = CTL.TXTSN
                        Case CTL.BTNOK
                            ' Barcode path: the box is emptied and i starts at LBLTITLE (0), so
                            ' USERINPUT only advances i on two OK presses (0 to 1, then 1 to 2)
                            ' and writes on the third.
                            Dim c1 As clsEditMobile = gCtl.Ctl(CTL.TXTSN).ctl
                            c1.Mobile = False
                            c1.Text = ""
                            intSts = STS.USERINPUT
                            gCtl.Ctl(CTL.TXTSN).ctl.Focus()
                            i = CTL.LBLTITLE
                        End Select
                        '-----------------------------------------------

                    End If
                End If
            Case STS.USERINPUT
                If (id > -1) Then 'se è un id

                    '-----------------------------------------------
                    'sele as MessaggeBox is showing progress bar set not visible 
                    'another action is required
                    If gblnMsgBoxView = True Then
                        ' While a message box is open, a press only closes it and the call
                        ' returns, so the operator must press again.
                        app_MsgBox(OFF) : Exit Sub
                    Else
                        Select Case id
                        Case CTL.BTNESC
                            loopastatus = True
                            intSts = STS.done
                            intNewPag = app_GotoPag(gPagp)
                            ' ESC leaves without writing and records the production test as
                            ' skipped.
                            gintProductionTestStatus = TEST_STATUS.skipped
                        Case CTL.BTNOK
                            ' Writes only once the counter has reached TXTSN; before that each OK
                            ' just advances i.
                            If i >= CTL.TXTSN Then

                                str = gCtl.Ctl(CTL.TXTSN).ctl.Text
                                ' Only space characters are removed, so "AB 12 3" becomes "AB123";
                                ' characters outside ASCII become '?' in GetBytes.
                                str = str.Replace(" ", "")

                                Dim stream() As Byte = System.Text.Encoding.ASCII.GetBytes(str)

                                ' On failure the state stays USERINPUT, so the operator can
                                ' correct the text and press OK again.
                                If eepromSetSerialNumber(stream) Then
                                    Dim ErrMsg As String = lng_Gets(IDS.Serial_Number_Ok)
                                    '-----------------------------------------------
                                    'show msgbox
                                    app_MsgBox([ON], MSGBOXTYP.alarm, ErrMsg, 2000)
                                    '-----------------------------------------------
                                    'save new system data used
                                    gstrSerialNumber = str
                                    gauDat(DAT.serialn).a = RESULT.OK
                                    gblnSNError = False

                                    loopastatus = True
                                    intSts = STS.done
                                    intNewPag = app_GotoPag(gPagp)
                                    gintProductionTestStatus = TEST_STATUS.passed
                                Else
                                    Dim ErrMsg As String = "EEPROM : " & lng_Gets(IDS.Errore_Serial_Number)
                                    app_MsgBox([ON], MSGBOXTYP.alarm, ErrMsg, 2000)
                                End If
                            Else
                                i = i + 1
                            End If
                        End Select
                    End If
                End If

            Case STS.done
                loopastatus = False
                If gblnMsgBoxView = True Then app_MsgBox(OFF)
                If gblnPrgBarView = True Then app_ProgressBar(OFF, PROGRESSTYP.setup)
                intSts = -1 : intStsOld = -2
                ' Starts the page chosen on leaving, taken from app_GotoPag(gPagp); loopastatus is
                ' False, so the loop then ends.
                app_StartPag(gPag, , intNewPag)
                '-----------------------------------------------
            End Select
            '-----------------------------------------------
            '-----------------------------------------------
            If loopastatus = False Then Exit Do
            id = -1
        Loop
        '-----------------------------------------------
    End Sub

End Module

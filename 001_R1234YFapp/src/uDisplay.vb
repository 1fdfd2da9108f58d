''' <summary>
''' Runs a display-test page as a state machine: it shows a title, a prompt and ESC/OK buttons, and
''' on OK it blanks the screen and steps through full-screen colours on a timer. Callers drive
''' uDisplay_Automa with a mode and an optional key index. It loops through states only while a
''' state asks to continue, and returns to the caller to wait for input. The timer handler shares
''' itd and intSts with the automaton. It advances one colour per tick and, on its final step,
''' restores the controls and puts the automaton back in USERINPUT.
''' </summary>
Module uDisplay

    Private Enum STS
        init
        LAYOUT
        USERINPUT
        TEST
        done
    End Enum
    ''' <summary>
    ''' Current automaton state; the timer handler also writes it, setting USERINPUT when the colour
    ''' sequence ends.
    ''' </summary>
    Private intSts As STS

    Private Enum TESTDISPLAY
        BLACK
        WHITE
        R
        G
        B
        last
    End Enum
    ''' <summary>
    ''' Step of the colour sequence; the OK branch sets it to -1, so the first tick matches no case
    ''' and only advances it to BLACK.
    ''' </summary>
    Private itd As TESTDISPLAY

    ''' <summary>
    ''' Created in LAYOUT and disposed in done; WithEvents lets its Tick event run tmrKeypad_Tick.
    ''' </summary>
    Private WithEvents tmrDisplay As Timer

    Private Enum CTL
        LBLTITLE
        LBLMSG
        BTNESC
        BTNOK
        last
    End Enum


    Private Function CtlSetup() As Integer


        ' Prepares gCtl for indices up to CTL.last - 1, which is 0 to 3 for the four controls set
        ' up below.
        app_InitCtls(CTL.last - 1)

        Dim i As Integer = CTL.LBLTITLE

        ''titolo
        i = CTL.LBLTITLE
        gCtl.Ctl(i).Text = lng_Gets(IDS.Display_test)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.MSG, 10, 38, -1, 35, _
                                    BTNHORMAP.last, CODCOLOR.BLUE, -1, "", ContentAlignment.TopRight)

        ''accendi testo
        i = CTL.LBLMSG
        gCtl.Ctl(i).Text = lng_Gets(IDS.Premere_OK_per_eseguire_il_test)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.MSG, 10, 70, -1, 60, _
                                    BTNHORMAP.last, CODCOLOR.BLACK, -1, "", ContentAlignment.TopRight)

        ''esc
        i = CTL.BTNESC
        gCtl.Ctl(i).Text = lng_Gets(IDS.Esc)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.BTNH, -1, -1, -1, -1, _
                                  BTNHORMAP.ESC, CODCOLOR.BLACK, -1, "", ContentAlignment.TopRight)

        ''ok
        i = CTL.BTNOK
        gCtl.Ctl(i).Text = lng_Gets(IDS.Ok)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.BTNH, -1, -1, -1, -1, _
                                    BTNHORMAP.OK, CODCOLOR.BLACK, -1, "", ContentAlignment.TopRight)

        ' Layout is suspended while all four controls are shown and added, so the form lays out
        ' only once at ResumeLayout.
        fMain.SuspendLayout()

        For i = CTL.LBLTITLE To CTL.last - 1
            gCtl.Ctl(i).ctl.Visible = True
            fMain.Controls.Add(gCtl.Ctl(i).ctl)
        Next i

        fMain.ResumeLayout(False)

    End Function


    Public Sub uDisplay_Automa(Optional ByVal intMode As Integer = 0, Optional ByVal intParam As Integer = -1, Optional ByVal intOption As Integer = -1)

        'ver 1.0.0  26-09-2007

        Dim sTastoSelez As Integer = -1
        Dim sioMsg As IOMSG = -1
        Dim siMsgPar As Integer = -1
        Dim iret As PAG = PAG.init


        ' Mode 1 restarts from init, mode 2 jumps to the state given in intParam, and mode 3
        ' delivers the pressed control as an index into CTL; mode 0 just reruns the current state.
        If intMode = 1 Then intSts = STS.init

        If intMode = 2 Then intSts = intParam

        If intMode = 3 Then sTastoSelez = intParam

        If intMode = 4 Then
            sioMsg = intParam
            siMsgPar = intOption
        End If


        Dim blnExit As Boolean
        Dim i As Integer

        ''inizio MAIN LOOP automa -------------------------------------
        Do

            ' Each pass runs one state; the loop repeats only if that state sets blnExit, so init
            ' falls straight into LAYOUT while USERINPUT returns control to the caller.
            blnExit = False

            Application.DoEvents()

            ' Keeps the last logged state across calls, so a debug line is written only on a
            ' change; done resets it to -2 so the next entry logs again.
            Static pEn As STS = -2
            If intSts <> pEn Then
                pEn = intSts
                io_DebugString("   #app STS: " & CType(intSts, STS).ToString, False)
            End If

            Select Case intSts


                Case STS.init

                    app_TogliControlli(fMain, False)

                    blnExit = True
                    intSts = STS.LAYOUT


                Case STS.LAYOUT

                    CtlSetup()

                    gblnOnChangePag = False

                    intSts = STS.USERINPUT

                    tmrDisplay = New Timer
                    tmrDisplay.Enabled = False


                Case STS.USERINPUT

                    If sTastoSelez > -1 Then

                        Select Case sTastoSelez

                            Case CTL.BTNESC

                                blnExit = True
                                intSts = STS.done
                                iret = app_GotoPag(gPagp)


                            Case CTL.BTNOK

                                For i = CTL.LBLTITLE To CTL.last - 1
                                    gCtl.Ctl(i).ctl.Visible = False
                                Next i

                                fMain.picLogo.Visible = False

                                intSts = STS.TEST

                                itd = -1


                                ' A 1 ms interval makes the first tick fire almost at once; the
                                ' BLACK step raises it to 3000 ms, so each colour stays about 3 s.
                                tmrDisplay.Interval = 1
                                tmrDisplay.Enabled = True


                        End Select
                    End If


                Case STS.TEST

                    ' ESC during the test jumps to the last step and calls the handler directly,
                    ' restoring background and controls without waiting for the remaining ticks.
                    If sTastoSelez = CTL.BTNESC Then
                        itd = TESTDISPLAY.last
                        Call tmrKeypad_Tick(Nothing, Nothing)
                    End If

                Case STS.done

                    blnExit = False

                    tmrDisplay.Enabled = False
                    tmrDisplay.Dispose()


                    fMain.picLogo.Visible = True
                    fMain.picLogo.Focus()


                    If gblnMsgBoxView Then
                        app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")
                    End If
                    If gblnPrgBarView Then
                        app_ProgressBar(False, PROGRESSTYP.SETUP, 0, 100)
                    End If


                    ' -1 matches no state, so later calls without mode 1 or 2 do nothing; iret
                    ' holds the page returned by app_GotoPag when ESC was pressed.
                    intSts = -1
                    pEn = -2
                    app_StartPag(gPag, -1, iret)


            End Select

            If Not blnExit Then Exit Do

            ' Clears the key after the first pass so a state reached by looping cannot act on the
            ' same press twice.
            sTastoSelez = -1

        Loop
        ''end MAIN LOOP automa -------------------------------------------------------


    End Sub

    Private Sub tmrKeypad_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrDisplay.Tick
        Select Case itd

            Case TESTDISPLAY.BLACK

                tmrDisplay.Interval = 3000
                fMain.BackColor = Color.Black

                'test contrast
                Dim rect2 As Rectangle = New Rectangle(10, 10, 25, 10)
                ' Draws a 25x10 white block at (10,10) on the black screen through gGra, and
                ' Update forces the repaint immediately.
                gGra.FillRectangle(gBruWhite, rect2)

                fMain.Update()

                Exit Select

            Case TESTDISPLAY.WHITE
                fMain.BackColor = Color.White
            Case TESTDISPLAY.R
                fMain.BackColor = Color.FromArgb(255, 0, 0)
            Case TESTDISPLAY.G
                fMain.BackColor = Color.FromArgb(0, 255, 0)
            Case TESTDISPLAY.B
                fMain.BackColor = Color.FromArgb(0, 0, 255)
            Case TESTDISPLAY.last
                fMain.BackColor = gColBackground

                For i As Integer = CTL.LBLTITLE To CTL.last - 1
                    gCtl.Ctl(i).ctl.Visible = True
                Next i

                fMain.picLogo.Visible = True
                fMain.picLogo.Focus()

                ' Back in USERINPUT, a new OK resets itd to -1 and runs the whole sequence again.
                intSts = STS.USERINPUT
        End Select
        itd = itd + 1
    End Sub


End Module

''' <summary>
''' Shows a page listing four refrigerant counters and lets the operator overwrite the selected one
''' after entering a password. uGestioneRefrigerante_Automa runs the page as a state machine. It
''' clears the form, builds the title, OK and Esc controls and a mobile list through CtlSetup, reads
''' the counter values into auCountersRefrigerant with SetupPage, then turns them into list rows
''' with GetCountersRefrigerant. SetupPage must run before GetCountersRefrigerant, because the
''' latter reads the values the former stored. After a correct password the chosen counter is
''' written through modIo and to an ini file, and the list is rebuilt to show the new value.
''' </summary>
Module uGestioneRefrigerante
    Private Enum CTL
        LBLTITLE
        BTNOK
        BTNESC
        last
    End Enum
    Private Enum STS
        init
        LAYOUT
        USERINPUT
        PWDINPUT
        done
    End Enum

    Private Structure UDT_COUNTERS
        Dim des As String
        Dim val As String
    End Structure
    ''' <summary>
    ''' Four slots, indices 0 to 3, filled by SetupPage in the order of the enum range and read back
    ''' by index in GetCountersRefrigerant. val is a String, so the Single read from modIo is turned
    ''' into text here and back into a number later.
    ''' </summary>
    Dim auCountersRefrigerant(3) As UDT_COUNTERS

    ''' <summary>
    ''' Current state of the page, kept between calls because the automa returns whenever it must
    ''' wait for input.
    ''' </summary>
    Dim intSts As STS
    Dim lstM As clsLstMobile
    ''' <summary>
    ''' Rows handed to lstM, grown with ReDim Preserve to one entry per counter and indexed by the
    ''' list selection when the confirmation message is built.
    ''' </summary>
    Dim aulstMdata() As UDT_LSTCOLITEM

    Private Sub SetupPage()
        Dim scal As Integer
        Dim ios As modIo.IOSETUPVAL
        Dim lft As Single
        Dim udm As Integer
        Dim i As Integer

        ' i tracks the array slot while ios walks the enum, so the first counter of the range
        ' lands in slot 0.
        i = 0
        For ios = modIo.IOSETUPVAL.fRefrigerant_Recovered To modIo.IOSETUPVAL.fRefrigerant_Replenished
            auCountersRefrigerant(i).des = ios.ToString
            scal = 0
            ' Asks modIo for the current value of this setup item, which comes back in lft; scal
            ' is cleared before every call.
            modIo.io_GetData(scal, ios, lft, udm)
            auCountersRefrigerant(i).val = lft
            i += 1
        Next

    End Sub
    Private Function CtlSetup() As Integer
        ' Prepares control slots for every CTL entry before last, the same slots the loop near the
        ' end makes visible and adds to the form.
        app_InitCtls(CTL.last - 1)
        Dim intRet As Integer
        Dim idx As Integer

        idx = CTL.LBLTITLE
        gCtl.Ctl(idx).Text = lng_Gets(IDS.Gestione_refrigerante)
        app_LayoutAndSetCtl(idx, CTLLAYOUTTYPE.MSG, 10, 38, , 35, BTNHORMAP.last, CODCOLOR.BLUE, , "", ContentAlignment.TopRight)

        idx = CTL.BTNOK
        gCtl.Ctl(idx).Text = lng_Gets(IDS.Ok)
        app_LayoutAndSetCtl(idx, CTLLAYOUTTYPE.BTNH, , , , , BTNHORMAP.OK, CODCOLOR.BLACK, , , ContentAlignment.TopRight)

        idx = CTL.BTNESC
        gCtl.Ctl(idx).Text = lng_Gets(IDS.Esc)
        app_LayoutAndSetCtl(idx, CTLLAYOUTTYPE.BTNH, , , , , BTNHORMAP.ESC, CODCOLOR.BLACK, , , ContentAlignment.TopRight)


        ' A fresh list is built on every layout pass; it stays hidden until LAYOUT has loaded its
        ' rows.
        lstM = New clsLstMobile()
        lstM.BackColor = System.Drawing.Color.White
        lstM.ColFrame = gColForeColor
        lstM.Font = New System.Drawing.Font(gstrFontUsed, 12.0!, System.Drawing.FontStyle.Bold)
        lstM.FontMini = New System.Drawing.Font(gstrFontUsed, 9.0!, System.Drawing.FontStyle.Regular)
        lstM.ForeColor = System.Drawing.Color.Black
        lstM.ForecolorMini = System.Drawing.Color.Blue
        lstM.ColorBackSel = gColBackButtonSelected
        lstM.Grid = True
        lstM.HeightItem = 30
        lstM.LeftTextItem = 1
        lstM.Location = New System.Drawing.Point(5, 65)
        lstM.Name = "lstM"
        lstM.ScrollVerticalVisible = True
        lstM.SelectedIndex = -1
        lstM.Size = New System.Drawing.Size(310, 120)
        lstM.Text = ""
        lstM.TopTextItem = 0
        lstM.Visible = False

        ' Layout is suspended while the controls are added, so the form lays them out once.
        fMain.SuspendLayout()
        fMain.Controls.Add(lstM)
        For idx = 0 To CTL.last - 1
            gCtl.Ctl(idx).ctl.Visible = True
            fMain.Controls.Add(gCtl.Ctl(idx).ctl)
        Next
        fMain.ResumeLayout(False)


        Return intRet
    End Function

    ''' <summary>
    ''' Called repeatedly, with intMode saying what the call carries: 1 restarts at init, 2 jumps to
    ''' the state in intParam, 3 passes the pressed button index in intParam, and 4 passes a message
    ''' and its option. Each call runs states until one leaves blnContinue False, then returns to
    ''' wait for the next event.
    ''' </summary>
    Sub uGestioneRefrigerante_Automa(Optional ByVal intMode As Integer = 0, Optional ByVal intParam As Integer = -1, Optional ByVal intOption As Integer = -1)
        Dim ios As IOSETUPVAL
        ' Static, so it survives between calls; the state is logged only when it differs from the
        ' last one logged.
        Static intStsOld As Integer = -2
        Dim blnContinue As Boolean
        Dim blnRet As Boolean
        Dim pagNext As PAG
        Dim intButtonPressed As Integer
        Dim ioMessage As IOMSG
        Dim intMsgOption As Integer
        Dim strInputBoxText As String

        pagNext = PAG.init
        intButtonPressed = -1
        ioMessage = -1
        intMsgOption = -1
        strInputBoxText = Nothing

        If intMode = 1 Then
            intSts = STS.init
        End If
        If intMode = 2 Then
            intSts = intParam
        End If
        If intMode = 3 Then
            intButtonPressed = intParam
        End If
        If intMode = 4 Then
            ioMessage = intParam
            intMsgOption = intOption
        End If

        Do
            blnContinue = False

            Application.DoEvents()
            If intSts <> intStsOld Then
                intStsOld = intSts
                io_DebugString("   #app STS: " & intSts.ToString, False)
            End If
            Select Case intSts
                Case STS.init
                    app_TogliControlli(fMain)
                    blnContinue = True
                    intSts = STS.LAYOUT


                Case STS.LAYOUT
                    CtlSetup()

                    gblnOnChangePag = False

                    SetupPage()

                    ' Fills lstM from the values SetupPage just stored. On True the first row is
                    ' selected and input is awaited; otherwise an alarm shows for two seconds and
                    ' the page returns to gPagp.
                    blnRet = GetCountersRefrigerant(ios)

                    If blnRet = True Then
                        lstM.Visible = True
                        lstM.SelectedIndex = 0
                        lstM.Focus()
                        intSts = STS.USERINPUT
                    Else
                        app_MsgBox(True, MSGBOXTYP.ALARM, lng_Gets(IDS.Item_non_disponibile), 2000)
                        blnContinue = True
                        intSts = STS.done
                        pagNext = app_GotoPag(gPagp)
                    End If


                Case STS.USERINPUT
                    If intButtonPressed > -1 Then
                        ' While a message box is up, a button press only closes it and is not
                        ' acted on.
                        If gblnMsgBoxView = True Then
                            app_MsgBox(False)
                            Exit Sub
                        End If

                        Select Case intButtonPressed
                            Case CTL.BTNOK
                                ' OK hides itself and opens an alphanumeric input box whose
                                ' maximum length equals the length of the expected password.
                                gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                                gCtl.Ctl(CTL.BTNESC).ctl.Visible = True
                                strInputBoxText = (lng_Gets(IDS.Inserire_password))
                                app_InputBox(True, INPUTBOXTYP.ALFANUMERIC, strInputBoxText, "8635".Length)
                                intSts = STS.PWDINPUT

                            Case CTL.BTNESC
                                blnContinue = True
                                intSts = STS.done
                                pagNext = app_GotoPag(gPagp)
                        End Select
                    End If

                Case STS.PWDINPUT
                    Select Case intButtonPressed
                        Case CTL.BTNESC
                            app_InputBox(False)
                            intSts = STS.LAYOUT
                            blnContinue = True
                        ' Runs on every call in this state, not only on button presses. Nothing
                        ' happens until the typed text reaches the expected length; then the box
                        ' is closed and the text is compared.
                        Case Else
                            Dim lungpwd As Integer = "8635".Length
                            Dim strpwd As String = "8635"
                            Dim strPwdFromKeyboard As String = txtMobInput.Text
                            If strPwdFromKeyboard.Length = lungpwd Then
                                app_InputBox(False)
                                If strPwdFromKeyboard = strpwd Then
                                    Dim refsel As Integer = lstM.SelectedIndex
                                    ' Maps the list row index to its counter; an index outside 0
                                    ' to 3 leaves ios unchanged.
                                    Select Case refsel
                                        Case 0
                                            ios = IOSETUPVAL.fRefrigerant_Recovered
                                        Case 1
                                            ios = IOSETUPVAL.fRefrigerant_Filtered
                                        Case 2
                                            ios = IOSETUPVAL.fRefrigerant_Charged
                                        Case 3
                                            ios = IOSETUPVAL.fRefrigerant_Replenished
                                    End Select

                                    ' a starts at zero and is passed to io_SetData for the chosen
                                    ' counter. Whatever a holds afterwards is written to the ini
                                    ' with two decimals under the counter's enum name, so zero is
                                    ' stored as 0.00.
                                    Dim a As Single = 0
                                    modIo.io_SetData(modIo.TYPEDATA.VALUE, ios, a, -1)


                                    Dim str As String = String.Format("{0:F2}", a)
                                    io_IniWriteValueString("R1234YF_values.ini", Nothing, ios.ToString(), str)

                                    ' Reloads the values and rebuilds the rows so the list shows
                                    ' what was just stored. Math.Max keeps the message lookup in
                                    ' range when no row is selected (index -1).
                                    SetupPage()

                                    GetCountersRefrigerant(ios)
                                    app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.Valori_memorizzati) & vbLf & aulstMdata(Math.Max(refsel, 0)).des, 2000)

                                    intSts = STS.USERINPUT

                                    lstM.Visible = True
                                    lstM.SelectedIndex = refsel
                                    lstM.Refresh()
                                    lstM.Focus()

                                Else
                                    ' A wrong password returns silently to list input; in either
                                    ' case both buttons are shown again.
                                    intSts = STS.USERINPUT
                                End If
                                gCtl.Ctl(CTL.BTNOK).ctl.Visible = True
                                gCtl.Ctl(CTL.BTNESC).ctl.Visible = True
                            End If

                    End Select

                Case STS.done
                    ' Removes and disposes the list before leaving. intSts and intStsOld are then
                    ' set to values no state uses, so the next entry logs its first state.
                    fMain.Controls.Remove(lstM)
                    lstM.Dispose()

                    blnContinue = False
                    If gblnMsgBoxView = True Then
                        app_MsgBox(False)
                    End If
                    If gblnPrgBarView = True Then
                        app_ProgressBar(False)
                    End If
                    intSts = -1
                    intStsOld = -2
                    app_StartPag(gPag, , pagNext)
            End Select

            If blnContinue = False Then Exit Do

            ' Clears the press so a state reached through blnContinue does not see the same button
            ' again.
            intButtonPressed = -1
        Loop


    End Sub


    Private Function GetCountersRefrigerant(ByRef idselect As LNGG) As Boolean
        Dim blnRet As Boolean = False
        Dim i As Integer
        Dim ios As IOSETUPVAL
        Dim desMsg As String
        Dim f As Single
        Dim strV As String

        ' Rows are cleared and rebuilt from scratch, with slot i following the same enum order as
        ' SetupPage.
        lstM.ItemsClear()

        i = -1
        For ios = IOSETUPVAL.fRefrigerant_Recovered To IOSETUPVAL.fRefrigerant_Replenished
            i += 1
            ReDim Preserve aulstMdata(i)


            Select Case ios
                Case IOSETUPVAL.fRefrigerant_Recovered
                    desMsg = lng_Gets(IDS.Refrigerant_recovered)

                Case IOSETUPVAL.fRefrigerant_Charged
                    desMsg = lng_Gets(IDS.Refrigerant_charged)

                Case IOSETUPVAL.fRefrigerant_Filtered
                    desMsg = lng_Gets(IDS.Refrigerant_filtered)

                Case IOSETUPVAL.fRefrigerant_Replenished
                    desMsg = lng_Gets(IDS.Refrigerant_replenished)

                Case Else
                    desMsg = lng_Gets(IDS.Refrigerant_recovered)
            End Select

            f = auCountersRefrigerant(i).val
            ' Formats the stored value as a weight; the unit text is then appended after a space.
            strV = app_ValVideo(DIMENSION.PESOK, f, False, -1, 0)

            aulstMdata(i).des = desMsg
            aulstMdata(i).dat = strV & " " & app_GetsUdm(DIMENSION.PESOK)
            ' The enum value is kept in intdat next to the row text.
            aulstMdata(i).intdat = ios
        Next


        lstM.ItemsAdd(aulstMdata)

        blnRet = True

        Return blnRet
    End Function

End Module

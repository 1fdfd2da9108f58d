' Shows a live list of analog readings on a service page and runs it as a state machine.
' wServiceDisplay_Automa is the entry point: each call can reset the state, force a state, pass a
' pressed control or pass an IO message. On entry it runs CtlSetup to build the title, buttons and
' list, then Setup_Display to fill aulstMdata with one row per ADC channel, chosen by
' gModeServiceDisplay. While waiting, each one-second IO tick adds the next row's channel to a
' bitmask sent to the IO layer; after that, ADC change messages rewrite the matching row. Esc or a
' completed procedure then either asks for a pass/fail verdict in production test or removes the
' list and moves to the destination page.
Imports R1234YFapp.modApp
Imports R1234YFapp.modAppLayout
Imports R1234YFapp.modIo
Imports R1234YFapp.modLingue

Module wServiceDisplay
    ''' <summary>
    ''' Indexes into gCtl.Ctl for this page; last equals the control count (3) and is used as the
    ''' upper bound when checking a pressed-control index.
    ''' </summary>
    Private Enum CTL
        LBLTITLE
        BTNESC
        BTNOK
        last
    End Enum
    ''' <summary>
    ''' Row data shared by Setup_Display, which builds it, and by the state machine and
    ''' OnEvent_AppLayout, which rewrite single rows by index. Row order matches list item order, so
    ''' an index into this array is also an index into lstM.
    ''' </summary>
    Dim aulstMdata() As UDT_LSTCOLITEM
    Dim lstM As clsLstMobile
    ''' <summary>
    ''' Current state of wServiceDisplay_Automa; it keeps its value between calls because the
    ''' machine advances over many calls.
    ''' </summary>
    Dim intSts As STS
    Public Enum GIDSERVICEDISPLAY
        OILINOUT
        PRESSURE
        TRANSDUCERTEST
        OILIN
        OILOUT
        LOADCELLS
    End Enum
    ''' <summary>
    ''' Must be set before wServiceDisplay_Automa enters STS.init, because CtlSetup reads it for the
    ''' title and Setup_Display reads it for the set of rows.
    ''' </summary>
    Public gModeServiceDisplay As GIDSERVICEDISPLAY
    ''' <summary>
    ''' List row whose unit is refreshed for each pressure unit.
    ''' </summary>
    Private Enum LSTDATITEM
        ATMOSFERE = 0
        PSIA = 1
        PSIR = 2
        BAR = 3
    End Enum
    Private Const LAY_SPUNTAW = 20
    Private Const LAY_SPUNTAX = 10
    Private Const LAY_MENUYBASE = 60
    Private Const LAY_MENUYBOTTOM = 210
    Private Const LAY_MENUNUMxCOL = 5
    Private Const LAY_MENUHCTL = 20
    Private Const LAY_MENUWCTL = 50
    Private Const LAY_MENUXCTL = 30
    Private Const LAY_MENUXPIC = 5
    Private Const LAY_MENUHPIC = 20
    Private Const LAY_MENUWPIC = 20
    Private y0, y1, h0, h1, w As Integer
    Private l0, t0, w0 As Integer
    Private idIoAdc As ADCVAL
    ''' <summary>
    ''' One bit per ADC channel that has been enabled so far, sent to the IO layer on each tick;
    ''' reset to 0 in STS.LAYOUT so each page entry starts with no channels.
    ''' </summary>
    Private idIoAdcBitMask As Short
    Private Function CtlSetup() As Integer

        y0 = LAY_MENUYBASE
        y1 = LAY_MENUYBOTTOM
        ' With the constants above, (210 - 60) \ 5 gives a row pitch of 30.
        h1 = (y1 - y0) \ LAY_MENUNUMxCOL
        h0 = LAY_MENUHCTL
        w = LAY_MENUWCTL
        w0 = 0

        ' CTL.last - 1 is 2, the index of the highest control (BTNOK).
        app_InitCtls(CTL.last - 1)

        Dim ff, i As Integer
        Dim des As String = ""

        ' OILINOUT, OILIN and OILOUT match no title string, so des stays empty and the title label
        ' shows nothing.
        Select Case gModeServiceDisplay
            Case GIDSERVICEDISPLAY.OILINOUT
            Case GIDSERVICEDISPLAY.OILIN
            Case GIDSERVICEDISPLAY.OILOUT
            Case GIDSERVICEDISPLAY.LOADCELLS
                des = lng_Gets(IDS.Display_cells)
            Case GIDSERVICEDISPLAY.PRESSURE
                des = lng_Gets(IDS.Display_pressures)
            Case GIDSERVICEDISPLAY.TRANSDUCERTEST
                des = lng_Gets(IDS.Transducer_test)
        End Select

        '------- Testo titolo
        i = CTL.LBLTITLE
        gCtl.Ctl(i).Text = des
        ' The title is placed at x 10, y 40 with height 25, with the -1 argument passed for the
        ' width.
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.TITLE, LAY_SPUNTAX, 40, -1, 25, BTNHORMAP.last, CODCOLOR.BLUE)


        i = CTL.BTNESC
        gCtl.Ctl(i).Text = lng_Gets(IDS.Esc) ' "P1p3 - Esc Bt"
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.BTNH, , , , , BTNHORMAP.ESC, CODCOLOR.BLACK)

        i = CTL.BTNOK
        gCtl.Ctl(i).Text = lng_Gets(IDS.Ok)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.BTNH, , , , , BTNHORMAP.OK, CODCOLOR.BLACK)

        '----- Lista analisi
        lstM = New clsLstMobile

        ' Triplo makes each row a three-column item: description, value and a smaller
        ' supplementary column holding the "Val"/"Raw" pair.
        lstM.Triplo = True
        lstM.BackColor = Color.White
        lstM.ColFrame = Color.Black
        lstM.Font = New Font(gstrFontUsed, 12, FontStyle.Bold)
        lstM.FontMini = New Font(gstrFontUsed, 8)
        lstM.ForeColor = Color.Black
        lstM.Grid = True
        lstM.HeightItem = 26
        lstM.LeftTextItem = 1
        lstM.Location = New Point(5, 70)
        lstM.Name = "lstM"
        lstM.ScrollVerticalVisible = True
        lstM.SelectedIndex = -1
        lstM.Size = New Size(310, 170)
        lstM.Text = ""
        lstM.TopTextItem = 0

        ' The first column width reuses LAY_MENUYBOTTOM, so it is 210 pixels, leaving 70 for the
        ' second column inside the 310-pixel list.
        lstM.TriploWidth1 = LAY_MENUYBOTTOM
        lstM.TriploWidth2 = 70
        lstM.TriploBackcolor2 = Color.White
        lstM.ForeColor = Color.Black
        lstM.TriploForecolor2 = Color.Blue
        lstM.TriploFont2 = New Font(gstrFontUsed, 8, FontStyle.Bold)
        lstM.TriploFont3 = New Font(gstrFontUsed, 8)

        lstM.StandardTextAlignHor = StringAlignment.Near

        ' Kept hidden until STS.LAYOUT has filled the rows, so the list never shows empty.
        lstM.Visible = False

        ' The combined oil view has six rows, so the title, Esc button and list are moved to other
        ' fixed positions and Esc is made 20 high.
        If gModeServiceDisplay = GIDSERVICEDISPLAY.OILINOUT Then
            gCtl.Ctl(CTL.LBLTITLE).ctl.Top = 35
            gCtl.Ctl(CTL.BTNESC).ctl.Height = 20
            gCtl.Ctl(CTL.BTNESC).ctl.Top = 216
            lstM.Top = 57
        End If

        ' Layout is suspended so the list and the three controls are added as one batch.
        fMain.SuspendLayout()
        fMain.Controls.Add(lstM)
        For i = 0 To CTL.BTNOK
            gCtl.Ctl(i).ctl.Visible = True
            fMain.Controls.Add(gCtl.Ctl(i).ctl)
        Next i


        ' Esc and OK are added but hidden; the state machine shows Esc once all channels are
        ' enabled, and shows both when it asks for a verdict.
        gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
        gCtl.Ctl(CTL.BTNOK).ctl.Visible = False

        fMain.ResumeLayout(False)

        ' The pressure-unit handler is registered only in the EN metric; STS.done unregisters it
        ' under the same condition, so the two checks must stay matched.
        If gidMetrica = GMETRICA.EN Then
            ff = EVNT.UDMPRESSIONI
            app_EventLayout(ff, AddressOf OnEvent_AppLayout)
        End If

    End Function

    ''' <summary>
    ''' Called when the pressure unit changes: param2 picks the row and param1 the unit whose text
    ''' replaces the row's unit column, while the value and raw text are kept.
    ''' </summary>
    Public Sub OnEvent_AppLayout(ByVal code As EVNT, ByVal param1 As Integer, ByVal param2 As Integer)
        Dim i As Integer
        Select Case code
            Case EVNT.UDMPRESSIONI
                ' A param2 outside the four listed units leaves i at 0, so row 0 gets the new unit
                ' text.
                Select Case param2
                    Case DIMENSION.ATMOSFERE
                        i = LSTDATITEM.ATMOSFERE
                    Case DIMENSION.PSIA
                        i = LSTDATITEM.PSIA
                    Case DIMENSION.PSIR
                        i = LSTDATITEM.PSIR
                    Case DIMENSION.BAR
                        i = LSTDATITEM.BAR
                End Select
                lstM.ItemTriploModify(i, aulstMdata(i).dat, aulstMdata(i).itemtype, aulstMdata(i).dat1, app_GetsUdm(param1))
        End Select
    End Sub

    ''' <summary>
    ''' intMode 1 resets to STS.init, 2 forces the state given in intParam, 3 passes a pressed
    ''' control index in intParam, and 4 passes an IO message in intParam with its option in
    ''' intOption. The loop repeats only while a state sets blnAgain, so one call can run several
    ''' states in a row.
    ''' </summary>
    Public Sub wServiceDisplay_Automa(Optional ByVal intMode As Integer = 0, Optional ByVal intParam As Integer = -1, Optional ByVal intOption As Integer = -1)
        ' Remembers the last logged state so the debug line is written only when the state
        ' changes; it is reset to -2 in STS.done so the next entry logs again.
        Static lstSts As Integer = -2
        ' Set once all rows are enabled; while false, ADC change and procedure-complete messages
        ' are ignored.
        Static blnIOMsgUse As Boolean = False
        ' Index of the next row whose channel is enabled on the next one-second tick.
        Static intIOMsgProc As Integer = 0
        Dim blnAgain As Boolean
        Dim intIdx, intPnlParam, ioMsgOption As Integer
        Dim iopmsg As IOMSG
        Dim idPagdest As PAG = PAG.init
        Dim strMsg As String

        intPnlParam = -1 : iopmsg = -1 : ioMsgOption = -1

        If intMode = 1 Then intSts = STS.init
        If intMode = 2 Then intSts = CType(intParam, STS)
        If intMode = 3 Then
            intPnlParam = intParam
        End If
        If intMode = 4 Then
            iopmsg = intParam
            ioMsgOption = intOption
        End If

        Do
            blnAgain = False
            Application.DoEvents()

            If intSts <> lstSts Then
                lstSts = intSts
                io_DebugString("   #app STS: " & intSts.ToString)
            End If

            ' IO messages are handled before the state switch, so a state set here (RESPONSE or
            ' done) runs in the same pass without needing blnAgain.
            If blnIOMsgUse AndAlso iopmsg > -1 Then
                Select Case iopmsg
                    Case IOMSG.ADCVALUECHANGED 'NotificaValoreAdc
                        idIoAdc = intOption

                        ' Linear search for the row showing this channel; if none matches, intIdx
                        ' ends equal to the array length and the range check below skips the
                        ' update.
                        For intIdx = 0 To aulstMdata.Length - 1
                            If aulstMdata(intIdx).intdat = idIoAdc Then Exit For
                        Next

                        If intIdx >= 0 And intIdx < aulstMdata.Length Then
                            If gintProductionTest >= 0 Then 'Test produzione
                                aulstMdata(intIdx).dat = io_AdcValGets(idIoAdc, False)
                            Else
                                aulstMdata(intIdx).dat = io_AdcValGets(idIoAdc, False)
                            End If

                            ' The supplementary column shows the raw converter reading next to the
                            ' converted value.
                            aulstMdata(intIdx).dat1 = CStr(gauAdc(idIoAdc).a)
                            lstM.ItemTriploModify(intIdx, aulstMdata(intIdx).dat, aulstMdata(intIdx).itemtype, aulstMdata(intIdx).dat1)
                        End If

                    Case IOMSG.PROCEDURECOMPLETE 'ProcedimentoCompletato
                        blnIOMsgUse = False
                        ' An option of 2 or more marks the procedure as aborted with that option
                        ' as its id, unless the user already aborted.
                        If ioMsgOption >= 2 AndAlso Not gblnAbortUser Then
                            gblnAbortProc = True
                            gblnAbortProcId = ioMsgOption
                        End If
                        idPagdest = app_GotoPag(gPagp)
                        If gintProductionTest >= 0 Then 'Test produzione
                            intSts = STS.RESPONSE
                        Else
                            intSts = STS.done
                        End If
                End Select
            End If

            Select Case intSts

                Case STS.init
                    ' Clears the previous page's controls; blnAgain makes STS.LAYOUT run in the
                    ' same call.
                    app_TogliControlli(fMain)
                    blnAgain = True
                    intSts = STS.LAYOUT

                Case STS.LAYOUT
                    CtlSetup()

                    gblnOnChangePag = False

                    idIoAdcBitMask = 0

                    intSts = STS.WAITPROCOK

                    ' Builds the rows for the current mode and fills lstM; idIoAdc is passed as
                    ' the selection argument, and idselect ends at 0.
                    Setup_Display(idIoAdc)

                    lstM.SelectedIndex = -1

                    lstM.Visible = True
                    ' Starts the IO service procedure and shows a wait box that stays up until
                    ' every channel has been enabled.
                    io_GoProcedure(IOPROC.SERVICE)

                    app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.Attendere))

                    intIOMsgProc = 0

                Case STS.WAITPROCOK
                    If iopmsg > -1 Then
                        ' Only the one-second tick advances this state. For example, with four
                        ' pressure rows, ticks 1 to 4 enable rows 0 to 3, and the fourth tick
                        ' closes the wait box and moves to USERINPUT.
                        If iopmsg = IOMSG.ORARIO1SEC Then
                            idIoAdc = CType(aulstMdata(intIOMsgProc).intdat, ADCVAL)
                            ' Adds the channel's bit to the mask; if the channel id were 3, the
                            ' mask would gain bit value 8. The mask is a Short, so CShort can hold
                            ' channel bits 0 to 14.
                            idIoAdcBitMask = CShort(idIoAdcBitMask Or (1 << idIoAdc))
                            io_SetValue(IOTODLL.AD_FLOATVALUE1, idIoAdcBitMask)

                            If intIOMsgProc = aulstMdata.Length - 1 Then
                                app_MsgBox(False, MSGBOXTYP.INFO)

                                intSts = STS.USERINPUT
                                ' From here on, ADC change messages update the list.
                                blnIOMsgUse = True
                                gCtl.Ctl(CTL.BTNESC).ctl.Visible = True

                            End If
                            intIOMsgProc = intIOMsgProc + 1


                        End If
                    End If

                Case STS.USERINPUT
                    ' Only Esc acts here; blnAgain runs the next state (RESPONSE in production
                    ' test, done otherwise) in the same call.
                    If intPnlParam > -1 Then
                        Select Case intPnlParam
                            Case CTL.BTNESC
                                blnIOMsgUse = False
                                blnAgain = True
                                If gintProductionTest >= 0 Then 'Test produzione
                                    intSts = STS.RESPONSE
                                Else
                                    intSts = STS.done
                                End If
                                idPagdest = app_GotoPag(gPagp)
                        End Select
                    End If

                ' Production test only: shows OK and Esc together with a message asking the
                ' operator to press OK if the check passed or Esc if it failed.
                Case STS.RESPONSE
                    intSts = STS.WAITFINALE
                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = True
                    gCtl.Ctl(CTL.BTNESC).ctl.Visible = True
                    strMsg = lng_Gets(IDS.Procedura_completata) & vbLf & lng_Gets(IDS.Press_OK_if_passed) & vbLf & lng_Gets(IDS.Press_ESC_if_failed)
                    app_MsgBox(True, MSGBOXTYP.INFO, strMsg)

                Case STS.WAITFINALE

                    ' The visibility check ignores a control index whose control is not shown.
                    If intPnlParam > -1 And intPnlParam < CTL.last Then
                        If gCtl.Ctl(intPnlParam).ctl.Visible Then
                            If gblnMsgBoxView Then app_MsgBox(False, MSGBOXTYP.INFO)

                            gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                            gCtl.Ctl(CTL.BTNESC).ctl.Visible = False

                            Select Case intPnlParam
                                Case CTL.BTNESC
                                    ' The operator's choice is stored as the production test
                                    ' result; OK also clears a pending user abort.
                                    gintProductionTestStatus = TEST_STATUS.FAILED

                                Case CTL.BTNOK
                                    If gblnAbortUser Then gblnAbortUser = False
                                    gintProductionTestStatus = TEST_STATUS.PASSED

                            End Select
                            blnAgain = True
                            intSts = STS.done

                            idPagdest = app_GotoPag(gPagp)

                        End If
                    End If

                ' Unregisters the pressure-unit handler, disposes the list, closes any open
                ' message box or progress bar, returns IO to idle and starts the destination page.
                Case STS.done

                    If gidMetrica = GMETRICA.EN Then
                        intIdx = EVNT.UDMPRESSIONI
                        app_EventLayout(intIdx, AddressOf OnEvent_AppLayout, False)
                    End If

                    fMain.Controls.Remove(lstM)
                    lstM.Dispose()

                    blnAgain = False

                    If gblnMsgBoxView Then app_MsgBox(False, MSGBOXTYP.INFO)
                    If gblnPrgBarView Then app_ProgressBar(False, PROGRESSTYP.SETUP)


                    ' An invalid state and lstSts -2 leave the machine inactive until the next
                    ' call with intMode 1.
                    intSts = CType(-1, STS) : lstSts = -2
                    io_GoProcedure(IOPROC.IDLE)

                    app_StartPag(gPag, -1, idPagdest)

            End Select

            If Not blnAgain Then Exit Do
            ' Clears the pressed control so a press handled in this pass is not handled again by
            ' the state run next.
            intPnlParam = -1
        Loop


    End Sub

    ''' <summary>
    ''' Rebuilds aulstMdata for gModeServiceDisplay and loads it into lstM. Every row starts with
    ''' the placeholders "-.-" and "-" until the first ADC change message. The row count sets how
    ''' many one-second ticks STS.WAITPROCOK waits: 6 for OILINOUT, 4 or 5 for the pressure modes, 2
    ''' for OILIN, 1 for OILOUT and 5 for LOADCELLS.
    ''' </summary>
    Private Function Setup_Display(ByRef idselect As Integer) As Boolean
        Dim ff As Integer
        Dim idvalue As ADCVAL
        Dim blnOk As Boolean = False
        lstM.ItemsClear() : idselect = -1
        blnOk = True

        Select Case gModeServiceDisplay
            Case GIDSERVICEDISPLAY.OILINOUT
                ff = 0
                idvalue = ADCVAL.B2_OLIOIN
                ' ReDim with 0 creates a single-row array and drops any rows from a previous
                ' entry; each later ReDim Preserve adds one row and keeps the earlier ones.
                ReDim aulstMdata(ff)
                aulstMdata(ff).des = lng_Gets(IDS.Olio_nuovo) & " 1"
                aulstMdata(ff).intdat = CInt(idvalue)
                aulstMdata(ff).dat = "-.-"
                aulstMdata(ff).app = app_GetsUdm(DIMENSION.CAPACITA)
                aulstMdata(ff).itemtype = LSTITEM.STANDARD_SUPPLEMENTARE
                ' The two lines of des1 label the value and raw entries shown in the supplementary
                ' column.
                aulstMdata(ff).des1 = "Val" & vbLf & "Raw"
                aulstMdata(ff).dat1 = "-"

                ff = ff + 1
                ReDim Preserve aulstMdata(ff)
                idvalue = ADCVAL.B5_OLIOIN2
                aulstMdata(ff).des = lng_Gets(IDS.Olio_nuovo) & " 2"
                aulstMdata(ff).intdat = CInt(idvalue)
                aulstMdata(ff).dat = "-.-"
                aulstMdata(ff).app = app_GetsUdm(DIMENSION.CAPACITA)
                aulstMdata(ff).itemtype = LSTITEM.STANDARD_SUPPLEMENTARE
                aulstMdata(ff).des1 = "Val" & vbLf & "Raw"
                aulstMdata(ff).dat1 = "-"

                ff = ff + 1
                ReDim Preserve aulstMdata(ff)
                idvalue = ADCVAL.B4_TRACCIANTE
                aulstMdata(ff).des = lng_Gets(IDS.Tracciante)
                aulstMdata(ff).intdat = CInt(idvalue)
                aulstMdata(ff).dat = "-.-"
                aulstMdata(ff).app = app_GetsUdm(DIMENSION.CAPACITA)
                aulstMdata(ff).itemtype = LSTITEM.STANDARD_SUPPLEMENTARE
                aulstMdata(ff).des1 = "Val" & vbLf & "Raw"
                aulstMdata(ff).dat1 = "-"

                ff = ff + 1
                ReDim Preserve aulstMdata(ff)
                idvalue = ADCVAL.B3_OLIOOUT
                aulstMdata(ff).des = lng_Gets(IDS.Olio_usato)
                aulstMdata(ff).intdat = CInt(idvalue)
                aulstMdata(ff).dat = "-.-"
                aulstMdata(ff).app = app_GetsUdm(DIMENSION.CAPACITA)
                aulstMdata(ff).itemtype = LSTITEM.STANDARD_SUPPLEMENTARE
                aulstMdata(ff).des1 = "Val" & vbLf & "Raw"
                aulstMdata(ff).dat1 = "-"

                ff = ff + 1
                ReDim Preserve aulstMdata(ff)
                idvalue = ADCVAL.T1_AMBIENT
                aulstMdata(ff).des = lng_Gets(IDS.Temp_ambiente)
                aulstMdata(ff).intdat = CInt(idvalue)
                aulstMdata(ff).dat = "-.-"
                aulstMdata(ff).app = app_GetsUdm(DIMENSION.TEMPERATURA)
                aulstMdata(ff).itemtype = LSTITEM.STANDARD_SUPPLEMENTARE
                aulstMdata(ff).des1 = "Val" & vbLf & "Raw"
                aulstMdata(ff).dat1 = "-"

                ff = ff + 1
                ReDim Preserve aulstMdata(ff)
                idvalue = ADCVAL.H_HUMIDITY
                aulstMdata(ff).des = lng_Gets(IDS.Umidita)
                aulstMdata(ff).intdat = CInt(idvalue)
                aulstMdata(ff).dat = "-.-"
                aulstMdata(ff).app = app_GetsUdm(DIMENSION.PERCENTUALE)
                aulstMdata(ff).itemtype = LSTITEM.STANDARD_SUPPLEMENTARE
                aulstMdata(ff).des1 = "Val" & vbLf & "Raw"
                aulstMdata(ff).dat1 = "-"

            ' Both pressure modes share one row set; they differ only in the title chosen in
            ' CtlSetup.
            Case GIDSERVICEDISPLAY.PRESSURE, GIDSERVICEDISPLAY.TRANSDUCERTEST

                ff = 0
                ReDim aulstMdata(ff)
                idvalue = ADCVAL.P1_LP
                aulstMdata(ff).des = lng_Gets(IDS.Pressione_LP)
                aulstMdata(ff).intdat = CInt(idvalue)
                aulstMdata(ff).dat = "-.-"
                aulstMdata(ff).app = app_GetsUdm(DIMENSION.PRESSIONE)
                aulstMdata(ff).itemtype = LSTITEM.STANDARD_SUPPLEMENTARE
                aulstMdata(ff).des1 = "Val" & vbLf & "Raw"
                aulstMdata(ff).dat1 = "-"

                ff = ff + 1
                ReDim Preserve aulstMdata(ff)
                idvalue = ADCVAL.P4_HP
                aulstMdata(ff).des = lng_Gets(IDS.Pressione_HP)
                aulstMdata(ff).intdat = CInt(idvalue)
                aulstMdata(ff).dat = "-.-"
                aulstMdata(ff).app = app_GetsUdm(DIMENSION.PRESSIONE)
                aulstMdata(ff).itemtype = LSTITEM.STANDARD_SUPPLEMENTARE
                aulstMdata(ff).des1 = "Val" & vbLf & "Raw"
                aulstMdata(ff).dat1 = "-"

                ff = ff + 1
                ReDim Preserve aulstMdata(ff)
                idvalue = ADCVAL.P3_BOMBOLA
                aulstMdata(ff).des = lng_Gets(IDS.Pressione_Bombola)
                aulstMdata(ff).intdat = CInt(idvalue)
                aulstMdata(ff).dat = "-.-"
                aulstMdata(ff).app = app_GetsUdm(DIMENSION.PRESSIONE)
                aulstMdata(ff).itemtype = LSTITEM.STANDARD_SUPPLEMENTARE
                aulstMdata(ff).des1 = "Val" & vbLf & "Raw"
                aulstMdata(ff).dat1 = "-"

                ff = ff + 1
                ReDim Preserve aulstMdata(ff)
                idvalue = ADCVAL.P2_SEPARATORE
                aulstMdata(ff).des = lng_Gets(IDS.Pressione_Separatore)
                aulstMdata(ff).intdat = CInt(idvalue)
                aulstMdata(ff).dat = "-.-"
                aulstMdata(ff).app = app_GetsUdm(DIMENSION.PRESSIONE)
                aulstMdata(ff).itemtype = LSTITEM.STANDARD_SUPPLEMENTARE
                aulstMdata(ff).des1 = "Val" & vbLf & "Raw"
                aulstMdata(ff).dat1 = "-"

                ' The vacuum row is added only when this setting in the ini file converts to a
                ' nonzero number, so this mode has five rows instead of four.
                Dim strMode As String = io_IniGetValueString("R1234YF_values.ini", Nothing, IOSETUPVAL.bVacuumSensorPresent.ToString)
                If CInt(strMode) <> "0.0" Then

                    ff = ff + 1
                    ReDim Preserve aulstMdata(ff)
                    idvalue = ADCVAL.P5_VACUUM
                    aulstMdata(ff).des = lng_Gets(IDS.Vacuum_transducer)
                    aulstMdata(ff).intdat = CInt(idvalue)
                    aulstMdata(ff).dat = "-.-"
                    ' The vacuum transducer uses its own vacuum-pressure unit rather than the one
                    ' used by the other pressure rows.
                    aulstMdata(ff).app = app_GetsUdm(DIMENSION.PRESSIONE_VUOTO)
                    aulstMdata(ff).itemtype = LSTITEM.STANDARD_SUPPLEMENTARE
                    aulstMdata(ff).des1 = "Val" & vbLf & "Raw"
                    aulstMdata(ff).dat1 = "-"
                End If

            Case GIDSERVICEDISPLAY.OILIN
                ff = 0
                idvalue = ADCVAL.B2_OLIOIN
                ReDim aulstMdata(ff)
                aulstMdata(ff).des = lng_Gets(IDS.Olio_nuovo) & " 1"
                aulstMdata(ff).intdat = CInt(idvalue)
                aulstMdata(ff).dat = "-.-"
                aulstMdata(ff).app = app_GetsUdm(DIMENSION.CAPACITA)
                aulstMdata(ff).itemtype = LSTITEM.STANDARD_SUPPLEMENTARE
                aulstMdata(ff).des1 = "Val" & vbLf & "Raw"
                aulstMdata(ff).dat1 = "-"

                ff = ff + 1
                ReDim Preserve aulstMdata(ff)
                idvalue = ADCVAL.B5_OLIOIN2
                aulstMdata(ff).des = lng_Gets(IDS.Olio_nuovo) & " 2"
                aulstMdata(ff).intdat = CInt(idvalue)
                aulstMdata(ff).dat = "-.-"
                aulstMdata(ff).app = app_GetsUdm(DIMENSION.CAPACITA)
                aulstMdata(ff).itemtype = LSTITEM.STANDARD_SUPPLEMENTARE
                aulstMdata(ff).des1 = "Val" & vbLf & "Raw"
                aulstMdata(ff).dat1 = "-"

            Case GIDSERVICEDISPLAY.OILOUT
                ff = 0

                ReDim Preserve aulstMdata(ff)
                idvalue = ADCVAL.B3_OLIOOUT
                aulstMdata(ff).des = lng_Gets(IDS.Olio_usato)
                aulstMdata(ff).intdat = CInt(idvalue)
                aulstMdata(ff).dat = "-.-"
                aulstMdata(ff).app = app_GetsUdm(DIMENSION.CAPACITA)
                aulstMdata(ff).itemtype = LSTITEM.STANDARD_SUPPLEMENTARE
                aulstMdata(ff).des1 = "Val" & vbLf & "Raw"
                aulstMdata(ff).dat1 = "-"

            Case GIDSERVICEDISPLAY.LOADCELLS
                ff = 0
                idvalue = ADCVAL.B2_OLIOIN
                ReDim aulstMdata(ff)
                aulstMdata(ff).des = lng_Gets(IDS.Olio_nuovo) & " 1"
                aulstMdata(ff).intdat = CInt(idvalue)
                aulstMdata(ff).dat = "-.-"
                aulstMdata(ff).app = app_GetsUdm(DIMENSION.CAPACITA)
                aulstMdata(ff).itemtype = LSTITEM.STANDARD_SUPPLEMENTARE
                aulstMdata(ff).des1 = "Val" & vbLf & "Raw"
                aulstMdata(ff).dat1 = "-"

                ff = ff + 1
                ReDim Preserve aulstMdata(ff)
                idvalue = ADCVAL.B5_OLIOIN2
                aulstMdata(ff).des = lng_Gets(IDS.Olio_nuovo) & " 2"
                aulstMdata(ff).intdat = CInt(idvalue)
                aulstMdata(ff).dat = "-.-"
                aulstMdata(ff).app = app_GetsUdm(DIMENSION.CAPACITA)
                aulstMdata(ff).itemtype = LSTITEM.STANDARD_SUPPLEMENTARE
                aulstMdata(ff).des1 = "Val" & vbLf & "Raw"
                aulstMdata(ff).dat1 = "-"

                ff = ff + 1
                ReDim Preserve aulstMdata(ff)
                idvalue = ADCVAL.B4_TRACCIANTE
                aulstMdata(ff).des = lng_Gets(IDS.Tracciante)
                aulstMdata(ff).intdat = CInt(idvalue)
                aulstMdata(ff).dat = "-.-"
                aulstMdata(ff).app = app_GetsUdm(DIMENSION.CAPACITA)
                aulstMdata(ff).itemtype = LSTITEM.STANDARD_SUPPLEMENTARE
                aulstMdata(ff).des1 = "Val" & vbLf & "Raw"
                aulstMdata(ff).dat1 = "-"

                ff = ff + 1
                ReDim Preserve aulstMdata(ff)
                idvalue = ADCVAL.B3_OLIOOUT
                aulstMdata(ff).des = lng_Gets(IDS.Olio_usato)
                aulstMdata(ff).intdat = CInt(idvalue)
                aulstMdata(ff).dat = "-.-"
                aulstMdata(ff).app = app_GetsUdm(DIMENSION.CAPACITA)
                aulstMdata(ff).itemtype = LSTITEM.STANDARD_SUPPLEMENTARE
                aulstMdata(ff).des1 = "Val" & vbLf & "Raw"
                aulstMdata(ff).dat1 = "-"

                ff = ff + 1
                ReDim Preserve aulstMdata(ff)
                idvalue = ADCVAL.B1_REFRIGERANTE
                aulstMdata(ff).des = lng_Gets(IDS.Refrigerante)
                aulstMdata(ff).intdat = CInt(idvalue)
                aulstMdata(ff).dat = "-.-"
                ' The refrigerant load cell is the only row shown in a weight unit; the other
                ' load-cell rows use the capacity unit.
                aulstMdata(ff).app = app_GetsUdm(DIMENSION.PESOK)
                aulstMdata(ff).itemtype = LSTITEM.STANDARD_SUPPLEMENTARE
                aulstMdata(ff).des1 = "Val" & vbLf & "Raw"
                aulstMdata(ff).dat1 = "-"

        End Select

        ' Loads every row into the list in array order, so array indexes match list item indexes.
        idselect = 0
        lstM.ItemsAdd(aulstMdata)

        Return blnOk
    End Function
    ''' <summary>
    ''' Normal order: init, LAYOUT, WAITPROCOK, USERINPUT, then done. In production test, RESPONSE
    ''' and WAITFINALE come before done.
    ''' </summary>
    Private Enum STS
        init
        LAYOUT
        USERINPUT
        WAITPROCOK
        RESPONSE
        WAITFINALE
        done

    End Enum

End Module

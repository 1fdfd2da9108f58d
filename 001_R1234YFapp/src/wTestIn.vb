' Runs the analog-input test page as a state machine that the host calls repeatedly through
' wTestIn_Automa. Each call passes a mode that restarts the state, forces a state, delivers a
' control press or delivers an IO message. On entering the layout state, CtlSetup builds the
' title, Esc and Ok controls plus a three-column list. Setup_IoAna then fills the list with
' thirteen ADC rows and an RPM row, and the IO service procedure starts. During user input, Ok
' toggles the selected row and sends a bitmask of active rows to the IO layer, and ADC change
' messages refresh row values. OnEvent_AppLayout is subscribed only under EN metric, to relabel
' pressure units.
Imports System.Net 'IP
Imports System.Reflection
Imports R1234YFapp.modLingue.IDS
Imports R1234YFapp.modApp

Module wTestIn
    ''' <summary>
    ''' States normally run init, LAYOUT, USERINPUT, then done on Esc; a PROCEDURECOMPLETE message
    ''' instead leads through LAYOUTFINALE and WAITFINALE to done.
    ''' </summary>
    Private Enum STS As Integer
        init
        LAYOUT
        USERINPUT
        LAYOUTFINALE
        WAITFINALE
        done
    End Enum
    Private intSts As STS

    Private lstM As clsLstMobile
    ''' <summary>
    ''' Holds one entry per list row: rows 0 to 12 are ADC channels by index and row 13 is RPM.
    ''' Setup_IoAna rebuilds it on every layout.
    ''' </summary>
    Private aulstMdata() As UDT_LSTCOLITEM


#Region "    Layout height and width ctrls"

    Private Const LAY_SPUNTAW = 20
    Private Const LAY_SPUNTAX = 10
    Private Const LAY_MENUYBASE = 60    ' Menu label title
    Private Const LAY_MENUYBOTTOM = 210
    Private Const LAY_MENUNUMxCOL = 5
    Private Const LAY_MENUHCTL = 20
    Private Const LAY_MENUWCTL = 50
    Private Const LAY_MENUXCTL = 30
    Private Const LAY_MENUXPIC = 5
    Private Const LAY_MENUHPIC = 20
    Private Const LAY_MENUWPIC = 20


    Private y0, y1, h0, h1, w, l0 As Integer, t0, w0 As Integer

    ''' <summary>
    ''' Holds the last selected or updated row. It is bound to Setup_IoAna's idselect, which sets it
    ''' to 0.
    ''' </summary>
    Private idIoAdc As ADCVAL
    ''' <summary>
    ''' Holds one bit per active row; for example, rows 0 and 3 active give 9. It is cleared on each
    ''' layout, and the whole mask is sent to the IO layer on every toggle.
    ''' </summary>
    Private idIoAdcBitMask As Short

    ''' <summary>
    ''' These values index gCtl.Ctl, and last acts as the count, so the setup loop covers 0 to last
    ''' - 1.
    ''' </summary>
    Private Enum CTL As Integer
        LBLTITLE
        BTNESC
        BTNOK
        last
    End Enum

#End Region

#Region "    Local Routine ......................................................................... "

    Private Function CtlSetup() As Integer

        y0 = LAY_MENUYBASE
        y1 = LAY_MENUYBOTTOM

        ' Sets the row pitch: (210 - 60) \ 5 = 30.
        h1 = (y1 - y0) \ LAY_MENUNUMxCOL

        h0 = LAY_MENUHCTL
        w = LAY_MENUWCTL

        w0 = 0

        ' Passes the highest CTL index, 2, which is the same bound the add loop below uses.
        app_InitCtls(CTL.last - 1) 'setup iniziale

        Dim i As Integer

        i = CTL.LBLTITLE
        gCtl.Ctl(i).Text = lng_Gets(IDS.Test_ingressi) '; stringa
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.TITLE, LAY_SPUNTAX, 35, , 25, BTNHORMAP.last, CODCOLOR.BLUE)

        i = CTL.BTNESC
        gCtl.Ctl(i).Text = lng_Gets(IDS.Esc)  '; stringe
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.BTNH, , , , , BTNHORMAP.ESC, CODCOLOR.BLACK)
        i = CTL.BTNOK
        gCtl.Ctl(i).Text = lng_Gets(IDS.Ok)  '; stringe
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.BTNH, , , , , BTNHORMAP.OK, CODCOLOR.BLACK)

        'creazione  controlli aggiuntivi 
        'listbox
        lstM = New clsLstMobile
        lstM.Triplo = True
        lstM.BackColor = Color.White
        lstM.ColFrame = gColForeColor
        lstM.Font = New Font(gstrFontUsed, 12, FontStyle.Bold)
        lstM.FontMini = New Font(gstrFontUsed, 8, FontStyle.Regular)
        lstM.ForeColor = Color.Black
        lstM.Grid = True
        lstM.HeightItem = 26
        lstM.LeftTextItem = 1
        lstM.Location = New System.Drawing.Point(5, 65)
        lstM.Name = "lstM"
        lstM.ScrollVerticalVisible = True
        lstM.SelectedIndex = -1
        lstM.Size = New System.Drawing.Size(310, 140)
        lstM.Text = ""
        lstM.TopTextItem = 0
        ' The column widths reuse the menu Y constants, 210 and 60 pixels, which together take 270
        ' of the list's 310-pixel width.
        lstM.TriploWidth1 = LAY_MENUYBOTTOM
        lstM.TriploWidth2 = LAY_MENUYBASE
        lstM.TriploBackcolor2 = Color.White
        lstM.ForeColor = Color.Black
        lstM.TriploForecolor2 = Color.Blue
        lstM.TriploFont2 = New Font(gstrFontUsed, 8, FontStyle.Bold)
        lstM.TriploFont3 = New Font(gstrFontUsed, 8, FontStyle.Regular)
        lstM.StandardTextAlignHor = StringAlignment.Near
        ' Keeps the list hidden until the LAYOUT state has filled it through Setup_IoAna.
        lstM.Visible = False

        ' Suspends layout while the list and the three controls are added, so fMain does not
        ' relayout after each addition.
        fMain.SuspendLayout()
        fMain.Controls.Add(lstM)

        For i = 0 To CTL.last - 1

            gCtl.Ctl(i).ctl.Visible = True
            fMain.Controls.Add(gCtl.Ctl(i).ctl)

        Next i

        fMain.ResumeLayout(False)


        ' Only EN metric subscribes to pressure-unit events; the done state unsubscribes under the
        ' same test, so each add has a matching remove.
        If gidMetrica = GMETRICA.EN Then
            Dim mydel As New evnt_AppLayoutEventHandler(AddressOf OnEvent_AppLayout)
            app_EventLayout(EVNT.UDMPRESSIONI, mydel, True)
        End If

    End Function


    ''' <summary>
    ''' Here param2 picks the pressure row and param1 is the unit code passed to app_GetsUdm. The
    ''' row is rewritten with its current value, type and second column plus the new unit text.
    ''' </summary>
    Public Sub OnEvent_AppLayout(code As EVNT, param1 As Integer, param2 As Integer)
        '    handles all events from AppLayout

        Dim i As Integer

        If code = EVNT.UDMPRESSIONI Then

            ' Maps the pressure index to a list row; for example, param2 = 3 rewrites row 7. Any
            ' other param2 leaves i at 0, so row 0 is the one rewritten.
            Select Case param2

                Case 0 : i = 4 ' GAS
                Case 1 : i = 5 ' HP
                Case 3 : i = 7 ' suction demand
                Case 2 : i = 6 ' suction control
                Case 4 : i = 11 ' oil press
            End Select

            lstM.ItemTriploModify(i, aulstMdata(i).dat, aulstMdata(i).itemtype, aulstMdata(i).dat1, app_GetsUdm(param1))

        End If

    End Sub


#End Region

#Region "    Automa .............................................................................. "

    ''' <summary>
    ''' Handles each host call by mode: 1 restarts at init, 2 forces state intParam, 3 delivers
    ''' control intParam, and 4 delivers IO message intParam with intOption as its parameter. With
    ''' 0, the current state simply runs. A state that sets blnExit makes the loop run again in the
    ''' same call, so one call may pass through several states.
    ''' </summary>
    Public Sub wTestIn_Automa(Optional ByVal intMode As Integer = 0, _
                                     Optional ByVal intParam As Integer = -1, _
                                     Optional ByVal intOption As Integer = -1)

        Dim blnExit As Boolean
        Dim idCtl As Integer
        Dim idio As Integer
        Dim idMsg As IOMSG
        Dim idart As Integer
        Dim idMsgParam As Integer
        Dim idPag As PAG
        Dim imvdig As Integer
        Dim lim As Single
        Dim tmr As Single

#Region " init vblocali statiche "
        ' Starts at -2, which no state uses, so the first pass always logs its state.
        Static stsPrec As Integer = -2

#End Region

        ' inizio USER INPUT 
        idPag = PAG.init
        idCtl = -1
        idMsg = -1
        idMsgParam = -1
        idart = -1
        ' User input / Debug inibith()
        If intMode = 1 Then intSts = STS.init
        If intMode = 2 Then intSts = intParam
        ' user input tastiera
        If intMode = 3 Then idCtl = intParam
        '%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%
        If intMode = 4 Then
            idMsg = intParam
            idMsgParam = intOption
        End If

        ' A finished IO procedure moves any current state to LAYOUTFINALE. A parameter of 2 or
        ' more is stored as the abort id and marks the procedure aborted unless the user already
        ' aborted, which makes LAYOUTFINALE show an error.
        If idMsg = IOMSG.PROCEDURECOMPLETE Then
            If idMsgParam >= 2 Then
                gblnAbortProcId = idMsgParam
                If Not gblnAbortUser Then
                    gblnAbortProc = True
                End If
            End If
            intSts = STS.LAYOUTFINALE
        End If
        '%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%%
        If idMsg = IOMSG._ERROR Or idMsg = IOMSG._WARNING Then
            ' Error and warning parameters pack flags in the high 16 bits and a code in the low
            ' 16. For example, &H20005 gives idart &H20000, which shows Esc and hides Ok, and
            ' leaves idMsgParam at 5.
            idart = idMsgParam And &HFFFF0000
            idMsgParam = idMsgParam And &HFFFF
            ' 20131108
            gCtl.Ctl(CTL.BTNESC).ctl.Visible = (idart And &H20000) <> 0
            gCtl.Ctl(CTL.BTNOK).ctl.Visible = (idart And &H10000) <> 0
        End If

        Do
            blnExit = False

            ' Lets pending UI messages run on every pass of the loop.
            Application.DoEvents()

            If intSts <> stsPrec Then
                stsPrec = intSts
                io_DebugString("   #app STS: " & intSts.ToString)
            End If

            Select Case intSts

                ' Clears fMain's controls and loops straight on to LAYOUT within the same call.
                Case STS.init
                    app_TogliControlli(fMain)
                    blnExit = True
                    intSts = STS.LAYOUT

                Case STS.LAYOUT
                    CtlSetup()
                    gblnOnChangePag = False

                    ' Starts with an empty mask, matching Setup_IoAna, which sets every row's
                    ' intdat to 0.
                    idIoAdcBitMask = 0

                    intSts = STS.USERINPUT

                    ' Fills the list and sets idIoAdc to 0, so the first row is selected and
                    ' scrolled into view before the list is shown.
                    Setup_IoAna(idIoAdc)
                    lstM.SelectedIndex = idIoAdc
                    lstM.ItemVisible(lstM.SelectedIndex)
                    lstM.Visible = True
                    lstM.Focus()

                    ' The completion of this procedure arrives later as PROCEDURECOMPLETE through
                    ' intMode 4.
                    io_GoProcedure(IOPROC.SERVICE, 0)

                Case STS.USERINPUT

                    If idCtl > -1 Then
                        Select Case idCtl
                            Case CTL.BTNESC
                                ' Esc reaches done within this same call, because blnExit makes
                                ' the loop run once more.
                                intSts = STS.done
                                blnExit = True
                                idPag = app_GotoPag(gPagp)
                            Case CTL.BTNOK

                                idIoAdc = lstM.SelectedIndex
                                ' caso fiamma
                                If idIoAdc = ADCVAL.P4_HP Then
                                    io_GetData(TYPEDATA.VALUE, 90, lim, tmr)
                                    If lim < 1.0 Then
                                        Exit Select
                                    End If
                                End If
                                ' Flips the row between 0 and 1, showing an active row as standard
                                ' and an inactive row as not active.
                                aulstMdata(idIoAdc).intdat = 1 - aulstMdata(idIoAdc).intdat
                                aulstMdata(idIoAdc).itemtype = IIf(aulstMdata(idIoAdc).intdat = 1, LSTITEM.STANDARD_SUPPLEMENTARE, LSTITEM.NOACTIVE_SUPPLEMENTARE)
                                lstM.ItemTriploModify(idIoAdc, aulstMdata(idIoAdc).dat, aulstMdata(idIoAdc).itemtype)

                                ' Sets or clears the row's bit according to its new type; for
                                ' example, activating row 3 with mask 1 gives 9. The whole mask
                                ' then goes to the IO layer.
                                idIoAdcBitMask = IIf(aulstMdata(idIoAdc).itemtype = LSTITEM.STANDARD_SUPPLEMENTARE, _
                                                     idIoAdcBitMask Or (1 << idIoAdc), _
                                                     idIoAdcBitMask And Not (1 << idIoAdc))

                                io_SetValue(IOTODLL.AD_FLOATVALUE1, idIoAdcBitMask) ' messaggio ad IoDll

                        End Select
                    End If

                    If idMsg > -1 Then
                        Select Case idMsg

                            ' The channel arrives in intOption. Channels below 13 refresh their
                            ' own row from io_AdcValGets and gauAdc; any channel from 13 up is
                            ' written to the ADCVAL.last row from gauDat(0).s with a blank second
                            ' column.
                            Case IOMSG.ADCVALUECHANGED
                                Static msgRx As Integer = 0
                                ' Being Static, this count accumulates across calls.
                                msgRx += 1
                                idIoAdc = intOption
                                If idIoAdc < 13 Then
                                    aulstMdata(idIoAdc).dat = io_AdcValGets(idIoAdc, False)
                                    aulstMdata(idIoAdc).dat1 = gauAdc(idIoAdc).a
                                    lstM.ItemTriploModify(idIoAdc, aulstMdata(idIoAdc).dat, aulstMdata(idIoAdc).itemtype, aulstMdata(idIoAdc).dat1)
                                Else
                                    idIoAdc = ADCVAL.last
                                    aulstMdata(idIoAdc).dat = gauDat(0).s
                                    aulstMdata(idIoAdc).dat1 = " "
                                    lstM.ItemTriploModify(idIoAdc, aulstMdata(idIoAdc).dat, aulstMdata(idIoAdc).itemtype, aulstMdata(idIoAdc).dat1)
                                End If
                        End Select
                    End If

                Case STS.LAYOUTFINALE

                    ' With no abort flag set, no error is shown and the state moves on to wait for
                    ' a control press.
                    If gblnAbortUser Or gblnAbortProc Then

                        intSts = STS.WAITFINALE

                        ' On abort only Esc stays visible, and the error is then shown with the
                        ' stored abort id and whether the user aborted.
                        gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                        gCtl.Ctl(CTL.BTNESC).ctl.Visible = True

                        ' 20131108
                        ShowMessageError(gblnAbortProcId, gblnAbortUser, IDS.Vuoto_annullato)

                    Else
                        intSts = STS.WAITFINALE
                    End If

                Case STS.WAITFINALE
                    ' Any control press ends the page and goes back to gPagp.
                    If idCtl > -1 Then
                        blnExit = True
                        intSts = STS.done
                        idPag = app_GotoPag(gPagp)
                    End If


                ' Tears down the page: unsubscribes the unit event, removes and disposes the list,
                ' closes any open message box or progress bar, sets IO to idle and starts the
                ' target page.
                Case STS.done
                    If gidMetrica = GMETRICA.EN Then
                        Dim mydel As New evnt_AppLayoutEventHandler(AddressOf OnEvent_AppLayout)
                        app_EventLayout(EVNT.UDMPRESSIONI, mydel, False)
                    End If
                    fMain.Controls.Remove(lstM)
                    lstM.Dispose()

                    blnExit = False

                    If gblnMsgBoxView Then app_MsgBox(False)
                    If gblnPrgBarView Then app_ProgressBar(False)

                    ' -1 matches no state, so later calls do nothing until intMode 1 restarts at
                    ' init. stsPrec goes back to -2 so the next state gets logged.
                    intSts = -1
                    stsPrec = -2
                    io_GoProcedure(IOPROC.IDLE)
                    app_StartPag(gPag, , idPag)
            End Select
            ' Leaves after one state unless that state asked to continue; the control is then
            ' cleared so it is not handled twice.
            If Not blnExit Then Exit Do
            idCtl = -1
        Loop
    End Sub

#End Region

#Region "    TESTIN (analogiche) --------------------------------------------"


    ''' <summary>
    ''' Rebuilds aulstMdata and the list with 14 rows: 13 ADC channels, then RPM. It returns True
    ''' and sets idselect to 0. The local idIoAdc shadows the module field, which changes only
    ''' through idselect.
    ''' </summary>
    Private Function Setup_IoAna(ByRef idselect As Integer) As Boolean

        Dim idIoAdc As ADCVAL
        Dim ris As Boolean
        Dim i As Integer

        ris = False
        lstM.ItemsClear()
        idselect = -1

        ris = True

        For i = 0 To 12

            idIoAdc = i

            ' Grows the array by one entry per row while keeping earlier rows.
            ReDim Preserve aulstMdata(i)
            aulstMdata(i).des = io_AdcNameGets(idIoAdc)
            aulstMdata(i).itemtype = LSTITEM.NOACTIVE_SUPPLEMENTARE
            ' Applies the same index-90 check as the Ok handler: a limit below 1.0 makes this row
            ' not active.
            If idIoAdc = ADCVAL.P4_HP Then

                Dim lim As Single
                Dim timer As Single
                Call io_GetData(TYPEDATA.VALUE, 90, lim, timer)

                If lim < 1.0 Then
                    aulstMdata(i).itemtype = LSTITEM.NOACTIVE
                End If

            End If

            aulstMdata(i).intdat = 0
            aulstMdata(i).app = io_AdcUdmGets(idIoAdc)
            Dim prova As Single
            Dim prova1 As Single
            Dim gas As String
            Dim zg As String

            ' Reads two numbers for channel i. The second is shown as Z with three decimals and
            ' the first as G with ten; for example, 1.5 shows as Z=1.500.
            io_GetData(TYPEDATA.ADCVAL, i, prova, prova1)

            gas = String.Format("{0:F3}", prova1)
            zg = String.Format("{0:F10}", prova)

            aulstMdata(i).des1 = "Z=" & gas & vbLf & "G=" & zg
            ' These placeholders stay until the row's first ADCVALUECHANGED message.
            aulstMdata(i).dat = "-.-"
            aulstMdata(i).dat1 = "---"
        Next


        ' RPM
        i = 13 '<- pos array   
        ' Index 13 follows the last ADC row, and io_AdcUdmGets is called with 13 for its units.
        ReDim Preserve aulstMdata(i)

        Dim limRpm As Single
        Dim timeRpm As Single

        aulstMdata(i).des = lng_Gets(IDS.RPM)
        aulstMdata(i).itemtype = LSTITEM.NOACTIVE_SUPPLEMENTARE
        aulstMdata(i).intdat = 0
        aulstMdata(i).app = io_AdcUdmGets(i)
        ' The RPM limit comes from value index 33 in SAE mode, otherwise from 53. CInt rounds it
        ' for display, so 2999.6 shows as 3000.
        If gblnSAE Then
            Call io_GetData(TYPEDATA.VALUE, 33, limRpm, timeRpm)
        Else
            Call io_GetData(TYPEDATA.VALUE, 53, limRpm, timeRpm)
        End If
        aulstMdata(i).des1 = "LIM=" & CInt(limRpm).ToString & vbLf & "TIME(sec)=" & GRPM_TIME
        aulstMdata(i).dat = "-.-"
        aulstMdata(i).dat1 = "---"

        idselect = 0
        ' Adds all 14 rows in one call once the array is complete.
        lstM.ItemsAdd(aulstMdata)

        Return ris

    End Function

#End Region

End Module

' Drives a gas-analyser screen. A state machine in wGasAnalyser_Automa builds a three-column list
' of analyser commands, reads the analyser model type, and then turns each row the user toggles on
' into a device command. GasAnalyser_SendCommand sends the command for a row and passes the return
' code and reply buffer to one of two parsers, chosen by the model type. The parsers turn codes
' into row text; for a pending state they sleep one second and resend, so polling runs as nested
' calls until a final answer arrives. Row indices double as COMANDI values throughout, and the
' fields intRetCmd, intLengthCmd, abytRet and strDataCmd carry each reply from the sender to the
' parsers.
Imports System.Threading
Imports System.Drawing
Imports System.Windows.Forms
Imports CodeBetter.Json
Imports Microsoft.WindowsCE.Forms

Module wGasAnalyser
    ''' <summary>
    ''' Page states, visited in the order init, LAYOUT, USERINPUT, done; done leaves intSts at -1,
    ''' which is outside the enum, until mode 1 restarts the page.
    ''' </summary>
    Private Enum STS
        init = 0
        LAYOUT
        USERINPUT
        done
    End Enum
    ''' <summary>
    ''' Current state, kept between calls so that each event call resumes where the previous one
    ''' stopped.
    ''' </summary>
    Private intSts As STS

    ''' <summary>
    ''' Each value is also the row index of that command in aulstMdata and the id the parsers switch
    ''' on. The code actually sent to the device is remapped by refIdList in
    ''' GasAnalyser_SendCommand. LAST_TEST (8) owns rows 8 to 12.
    ''' </summary>
    Private Enum COMANDI
        REFIDTYPE = 0
        SYSTEM_CHECK = 1
        CALIBRATE = 2
        ANALYZE = 3
        FILTER = 4
        GET_DEVICE = 5
        GET_SW = 6
        GET_SERIAL = 7
        LAST_TEST = 8
    End Enum

    ''' <summary>
    ''' Analyser model types. The model read during layout picks the reply parser and decides which
    ''' rows can be toggled.
    ''' </summary>
    Private Enum REFIDTYPE
        REFIDMODELTYPE_UNKNOWN = 0
        REFIDMODELTYPE_NEUTR_VDA
        REFIDMODELTYPE_NEUTR_SAE
        REFIDMODELTYPE_BOSCH_VDA
        REFIDMODELTYPE_BOSCH_SAE
        REFIDMODELTYPE_MAX
    End Enum
    ''' <summary>
    ''' Set during layout from gcRefID, then replaced by the value returned through refIdOut.
    ''' </summary>
    Private gRefIdType As REFIDTYPE = REFIDTYPE.REFIDMODELTYPE_UNKNOWN

    '-------------------------------------------------------------------------------
    ' CONTROLLI LAYOUT WINDOWS
    '-------------------------------------------------------------------------------
    Private lstM As clsLstMobile
    ''' <summary>
    ''' Template control slots. last is the count, so app_InitCtls gets last - 1 (2) and CtlSetup
    ''' adds slots 0 to 2 to the form.
    ''' </summary>
    Private Enum CTL
        LBLTITLE
        BTNESC
        BTNOK
        last
    End Enum
    ''' <summary>
    ''' Row data shown in lstM, rebuilt by Setup_GasList with 13 rows (0 to 12). dat holds the
    ''' result text, app the short code shown in the last column, and intdat the 0/1 toggle state.
    ''' </summary>
    Private aulstMdata() As UDT_LSTCOLITEM
    Private Const LAY_SPUNTAW As Integer = 20
    Private Const LAY_SPUNTAX As Integer = 10
    Private Const LAY_MENUYBASE As Integer = 60
    Private Const LAY_MENUYBOTTOM As Integer = 210
    Private Const LAY_MENUNUMxCOL As Integer = 5
    Private Const LAY_MENUHCTL As Integer = 20
    Private Const LAY_MENUWCTL As Integer = 50
    Private Const LAY_MENUXCTL As Integer = 30
    Private Const LAY_MENUXPIC As Integer = 5
    Private Const LAY_MENUHPIC As Integer = 20
    Private Const LAY_MENUWPIC As Integer = 20
    ''' <summary>
    ''' Layout values computed in CtlSetup from the LAY_ constants.
    ''' </summary>
    Private y0, y1, h0, h1, w, l0, t0, w0 As Integer

    ''' <summary>
    ''' Set when a command starts and cleared only when a parser reaches a final answer; while it is
    ''' set, USERINPUT discards row selections.
    ''' </summary>
    Private blnCommandInProgress As Boolean = False
    ''' <summary>
    ''' Selected row. Setup_GasList resets it to 0 by reference, and USERINPUT reloads it from
    ''' lstM.SelectedIndex.
    ''' </summary>
    Private idIoGas As Integer
    ''' <summary>
    ''' A 100-character buffer of spaces passed to the RI_COMMAND call. Its characters are read
    ''' afterwards as the reply, both directly (Bosch status flags) and through the ASCII copy
    ''' abytRet.
    ''' </summary>
    Private strDataCmd As String = New String(" ", 100)
    Private abytRet() As Byte
    ''' <summary>
    ''' Return code of the last command, with 65535 folded to -1.
    ''' </summary>
    Private intRetCmd As Integer
    ''' <summary>
    ''' Reply length reported for the last command; it also gates the LAST_TEST split and
    ''' Analyze_Result.
    ''' </summary>
    Private intLengthCmd As Integer
    ''' <summary>
    ''' Text for the row being answered; a row is redrawn only when this differs from strValue_prec.
    ''' </summary>
    Private strValue As String = ""
    ''' <summary>
    ''' Text last drawn during the current command cycle; it is cleared when the cycle ends, so the
    ''' next command always draws.
    ''' </summary>
    Private strValue_prec As String = ""
    '-------------------------------------------------------------------------------
    ' EVENTI IMPOSTATI COME GLOBALI
    '-------------------------------------------------------------------------------
    Public Sub OnEvent_AppLayout(ByVal code As modApp.EVNT, ByVal param1 As Integer, ByVal param2 As Integer)
        Dim idx As Integer
        ' Registered in CtlSetup only for the EN metric. With param2 = 1 it rewrites row 5,
        ' keeping its text and type and putting the unit string for param1 in the last column. Any
        ' other param2 leaves idx at 0, so row 0 is the one rewritten.
        Select Case code
            Case modApp.EVNT.UDMPRESSIONI
                Select Case param2
                    Case 1 'ml litri
                        idx = 5
                End Select
                lstM.ItemTriploModify(idx, aulstMdata(idx).dat, aulstMdata(idx).itemtype, aulstMdata(idx).dat1, app_GetsUdm(param1))
        End Select
    End Sub
    '-------------------------------------------------------------------------------
    ' SETUP CONTROLLI
    '-------------------------------------------------------------------------------
    Private Function CtlSetup() As Integer
        ' Creates the title, ESC and OK template controls and the list lstM, and places them on
        ' fMain. It must run after init has cleared the form, and the done state undoes its event
        ' registration under the same metric test.
        Dim ctlid As Integer = 0
        Dim i As Integer
        '
        ' parametri layout
        '
        y0 = LAY_MENUYBASE
        y1 = LAY_MENUYBOTTOM
        ' Row height for five rows between y 60 and 210: (210 - 60) \ 5 = 30.
        h1 = (y1 - y0) \ LAY_MENUNUMxCOL
        h0 = LAY_MENUHCTL
        w = LAY_MENUWCTL
        w0 = 0
        ' 
        ' inizializza controlli
        '
        app_InitCtls(CTL.last - 1)
        '
        ' TITOLO
        '
        ctlid = CTL.LBLTITLE
        gCtl.Ctl(ctlid).Text = lng_Gets(IDS.Gas_Analyser)
        app_LayoutAndSetCtl(ctlid, CTLLAYOUTTYPE.TITLE, LAY_SPUNTAX, 35, -1, 25, BTNHORMAP.last, CODCOLOR.BLUE, -1, "", ContentAlignment.TopRight)
        '
        ' ESC
        '
        ctlid = CTL.BTNESC
        gCtl.Ctl(ctlid).Text = lng_Gets(IDS.Esc)
        app_LayoutAndSetCtl(ctlid, CTLLAYOUTTYPE.BTNH, -1, -1, -1, -1, BTNHORMAP.ESC, CODCOLOR.BLACK, -1, "", ContentAlignment.TopRight)
        '
        ' OK
        '
        ctlid = CTL.BTNOK
        gCtl.Ctl(ctlid).Text = lng_Gets(IDS.Ok)
        app_LayoutAndSetCtl(ctlid, CTLLAYOUTTYPE.BTNH, -1, -1, -1, -1, BTNHORMAP.OK, CODCOLOR.BLACK, -1, "", ContentAlignment.TopRight)
        '
        ' istanza controlli diretti
        '
        lstM = New clsLstMobile
        '
        ' Costruzione controllo
        '
        lstM.Triplo = True
        lstM.BackColor = Color.White
        lstM.ColFrame = Color.Black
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
        ' Widths of the first two columns in the three-column row layout.
        lstM.TriploWidth1 = 140
        lstM.TriploWidth2 = 110
        lstM.TriploBackcolor2 = Color.White
        lstM.ForeColor = Color.Black
        lstM.TriploForecolor2 = Color.Blue
        lstM.TriploForecolor3 = Color.Blue
        lstM.TriploFont2 = New Font(gstrFontUsed, 8, FontStyle.Bold)
        lstM.TriploFont3 = New Font(gstrFontUsed, 8, FontStyle.Regular)
        lstM.StandardTextAlignHor = StringAlignment.Near
        ' Kept hidden until the LAYOUT state has filled the rows.
        lstM.Visible = False
        '
        ' ADD CONTROLLI 
        '
        fMain.SuspendLayout()
        '
        ' controlli diretti
        '
        fMain.Controls.Add(lstM)
        '
        ' Controlli template
        '
        For i = 0 To CTL.last - 1
            ' Slots 0 to CTL.last - 1 cover the title and both buttons.
            gCtl.Ctl(i).ctl.Visible = True
            fMain.Controls.Add(gCtl.Ctl(i).ctl)
        Next
        '
        fMain.ResumeLayout(False)
        '
        ' eventi globali
        '
        If gidMetrica = modApp.GMETRICA.EN Then
            ' Only EN-metric layouts subscribe to unit-change events; done unsubscribes under the
            ' same test, so each subscription is removed exactly once.
            app_EventLayout(EVNT.UDMPRESSIONI, AddressOf OnEvent_AppLayout, True)
        End If
    End Function
    '-------------------------------------------------------------------------------
    ' ROUTINE MDI
    '-------------------------------------------------------------------------------
    Public Sub wGasAnalyser_Automa(Optional ByVal intMode As Integer = 0, Optional ByVal intParam As Integer = -1, Optional ByVal intOption As Integer = -1)
        ' Static so the state is logged only when it changes. -2 never equals a state, so the
        ' first pass always logs, and done restores it for the next visit.
        Static intStsPrec As Integer = -2
        Dim ok As Boolean
        Dim intAltPag As PAG = PAG.init
        Dim idx As Integer = -1
        Dim ioMessage As IOMSG = -1
        Dim ioData As Integer
        Dim ioOpt As Integer = -1
        Dim refIdOut As UShort
        Dim intConnected As Integer

        ' intMode says what the caller supplies: 1 restarts at init, 2 forces the state in
        ' intParam, 3 passes a selection code in intParam, and 4 passes an IO message and option.
        ' 0 just runs the current state.
        Select Case intMode
            Case 1
                intSts = STS.init
            Case 2
                intSts = intParam
            Case 3
                idx = intParam
            Case 4
                ioMessage = intParam
                ioOpt = intOption
        End Select

StartAutoma:

        ok = False

        ' Lets pending window messages run on each pass through the state loop.
        System.Windows.Forms.Application.DoEvents()

        If intSts <> intStsPrec Then
            intStsPrec = intSts
            io_DebugString("   #app STS: " & intSts.ToString, False)
        End If

        Select Case intSts
            Case STS.init
                '
                ' togli controlli
                '
                app_TogliControlli(fMain, False)
                ' ok = True makes the loop at the end of the sub fall straight into LAYOUT during
                ' this same call.
                ok = True
                intSts = STS.LAYOUT
                '
            Case STS.LAYOUT
                '
                ' layout e setup controlli
                '
                CtlSetup()
                gblnOnChangePag = False
                intSts = STS.USERINPUT

                ' Rebuilds all 13 rows and resets idIoGas to 0, so the list opens on row 0.
                Setup_GasList(idIoGas)
                '
                ' visione finale
                '
                lstM.SelectedIndex = idIoGas
                lstM.ItemVisible(lstM.SelectedIndex)
                lstM.Visible = True
                lstM.Focus()
                io_GoProcedure(IOPROC.IDLE, 0)

                ' gcRefID is parsed as a number and converted to the enum. A parse failure shows
                ' the message and falls back to NEUTR_VDA. An empty gcRefID leaves the previous
                ' gRefIdType in place.
                If Not String.IsNullOrEmpty(gcRefID) Then
                    Try
                        gRefIdType = Double.Parse(gcRefID)
                    Catch ex As Exception
                        MessageBox.Show("Err: " & ex.Message)
                        gRefIdType = REFIDTYPE.REFIDMODELTYPE_NEUTR_VDA
                    End Try
                End If
                Dim refIdIn As UInt16 = gRefIdType
                ' The parsed type goes in as refIdIn, and gRefIdType is then replaced by refIdOut.
                ' The name shown below and the parser choice therefore follow the value returned
                ' here.
                io_IoUtility(IOUTILITY.RI_DPN, "", refIdOut, refIdIn, 0)
                gRefIdType = refIdOut
                ' A connected count of 0 shows the connection error and leaves row 0 blank.
                ' Otherwise row 0 shows the model name; an unmatched value is shown as "Err
                ' RefId:" followed by the number.
                io_IoUtility(IOUTILITY.RI_QUANTITY, "", intConnected, 0, 0)

                If intConnected = 0 Then
                    Dim msg As String
                    msg = lng_Gets(IDS.Errore_connessione)
                    app_MsgBox(True, MSGBOXTYP.INFO, msg, -1, False, "")
                Else
                    Dim deviceName As String = "??"
                    Select Case gRefIdType
                        Case REFIDTYPE.REFIDMODELTYPE_UNKNOWN
                            deviceName = ("Unknown")
                        Case REFIDTYPE.REFIDMODELTYPE_NEUTR_VDA
                            deviceName = ("VDA EU")
                        Case REFIDTYPE.REFIDMODELTYPE_NEUTR_SAE
                            deviceName = ("SAE USA")
                        Case REFIDTYPE.REFIDMODELTYPE_BOSCH_VDA
                            deviceName = ("VDA BOSCH")
                        Case REFIDTYPE.REFIDMODELTYPE_BOSCH_SAE
                            deviceName = ("SAE BOSCH")
                        Case Else
                            deviceName = "Err RefId:" & CInt(gRefIdType)
                    End Select
                    Riempi_item_ListBox(0, deviceName, "")
                End If

                lstM.Refresh()

            Case STS.USERINPUT
                ' A selection that arrives while a command cycle is running is turned into -1 and
                ' ignored.
                If idx > -1 Then
                    If blnCommandInProgress Then
                        idx = -1
                    End If
                    Select Case idx

                        ' Selection code 1 ends the page: ok carries the loop straight into done,
                        ' which starts the page returned by app_GotoPag.
                        Case 1
                            io_IoUtility(IOUTILITY.RI_MISC, "", 0, 0, 0)
                            ok = True
                            intSts = STS.done
                            intAltPag = app_GotoPag(gPagp)

                        Case 2
                            idIoGas = lstM.SelectedIndex
                            ' If (idIoGas) is true for any nonzero value, so row 0, the model-name
                            ' row, never toggles.
                            If (idIoGas) Then
                                ' Neutral models fold rows 9 to 12 onto row 8, so picking any
                                ' last-test row runs LAST_TEST; other models ignore rows 8 and
                                ' above.
                                If gRefIdType = REFIDTYPE.REFIDMODELTYPE_NEUTR_SAE Or gRefIdType = REFIDTYPE.REFIDMODELTYPE_NEUTR_VDA Then
                                    If idIoGas > 8 Then
                                        idIoGas = 8
                                    End If
                                Else
                                    If idIoGas >= 8 Then
                                        Exit Select
                                    End If
                                End If
                                ' Toggle: intdat flips between 0 and 1 and the row style follows
                                ' it. Turning a row on sends the command; turning it off blanks
                                ' its result through GasAnalyser_Manage with mode False.
                                aulstMdata(idIoGas).intdat = 1 - aulstMdata(idIoGas).intdat
                                aulstMdata(idIoGas).itemtype = IIf(aulstMdata(idIoGas).intdat = 1, LSTITEM.STANDARD_SUPPLEMENTARE, LSTITEM.NOACTIVE_SUPPLEMENTARE)
                                lstM.ItemTriploModify(idIoGas, aulstMdata(idIoGas).dat, aulstMdata(idIoGas).itemtype, "", "")
                                If aulstMdata(idIoGas).itemtype = LSTITEM.STANDARD_SUPPLEMENTARE Then
                                    '
                                    ' -- active or restart --
                                    ' read the value
                                    ' 
                                    blnCommandInProgress = True
                                    ' The row shows an ellipsis before the send because the send
                                    ' blocks until the command reaches a final answer.
                                    Riempi_item_ListBox(idIoGas, lng_Gets(IDS.punct_ELLIPSIS), " ")
                                    GasAnalyser_SendCommand(idIoGas)
                                Else
                                    GasAnalyser_Manage(idIoGas, False)
                                End If
                            End If

                    End Select
                End If
                '
            Case STS.done
                '
                ' rimuovi controlli e LAYOUT
                '
                If gidMetrica = modApp.GMETRICA.EN Then
                    ' Unregisters under the same metric test that CtlSetup used to register.
                    app_EventLayout(EVNT.UDMPRESSIONI, AddressOf OnEvent_AppLayout, False)
                End If
                '
                fMain.Controls.Remove(lstM)
                lstM.Dispose()
                ok = False
                '
                If gblnMsgBoxView Then app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")
                If gblnPrgBarView Then app_ProgressBar(False, PROGRESSTYP.SETUP, 0, 100)
                '
                intSts = -1

                ' Restores the static log sentinel so the next visit logs its first state.
                intStsPrec = -2

                io_GoProcedure(IOPROC.IDLE, 0)
                ' Starts the next page, passing the page chosen by selection code 1, or PAG.init
                ' if done was reached another way.
                app_StartPag(gPag, -1, intAltPag)

        End Select
        '
        If ok Then
            ' The selection is consumed before looping so that the next state does not act on it
            ' again.
            idx = -1
            GoTo StartAutoma
        End If

    End Sub


    ''' <summary>
    ''' Rebuilds the rows from scratch. Row 0 holds the model name, rows 1 to 8 are named after the
    ''' lowercased COMANDI values (so row index equals command value), and rows 9 to 12 are extra
    ''' last-test slots (2) to (5). Every row starts inactive (intdat 0) with blank result columns.
    ''' idselect ends at 0, and the function always returns True.
    ''' </summary>
    Private Function Setup_GasList(ByRef idselect As Integer) As Boolean
        Dim ok As Boolean = False
        '
        ' svuota la lista
        '
        lstM.ItemsClear()
        idselect = -1
        '
        ok = True
        '
        Dim index As Integer
        '
        ' refIdType
        '
        index = 0
        ' ReDim Preserve grows the array by one slot per row and keeps the earlier rows.
        ReDim Preserve aulstMdata(index)
        aulstMdata(index).des = "RefIdType" & ""
        aulstMdata(index).itemtype = LSTITEM.NOACTIVE_SUPPLEMENTARE
        aulstMdata(index).intdat = 0
        aulstMdata(index).app = ""
        aulstMdata(index).des1 = ""
        aulstMdata(index).dat = " "
        aulstMdata(index).dat1 = " "
        '
        ' system check
        '
        index = 1
        ReDim Preserve aulstMdata(index)
        aulstMdata(index).des = COMANDI.SYSTEM_CHECK.ToString.ToLower & ""
        aulstMdata(index).itemtype = LSTITEM.NOACTIVE_SUPPLEMENTARE
        aulstMdata(index).intdat = 0
        aulstMdata(index).app = ""
        ' des1 holds a one-letter tag per command; all the last-test rows share L.
        aulstMdata(index).des1 = "N"
        aulstMdata(index).dat = " "
        aulstMdata(index).dat1 = " "

        '
        ' calibrate
        '
        index = 2
        ReDim Preserve aulstMdata(index)
        aulstMdata(index).des = COMANDI.CALIBRATE.ToString.ToLower & ""
        aulstMdata(index).itemtype = LSTITEM.NOACTIVE_SUPPLEMENTARE
        aulstMdata(index).intdat = 0
        aulstMdata(index).app = ""
        aulstMdata(index).des1 = "C"
        aulstMdata(index).dat = " "
        aulstMdata(index).dat1 = " "
        '
        ' analyze
        '
        index = 3
        ReDim Preserve aulstMdata(index)
        aulstMdata(index).des = COMANDI.ANALYZE.ToString.ToLower & ""
        aulstMdata(index).itemtype = LSTITEM.NOACTIVE_SUPPLEMENTARE
        aulstMdata(index).intdat = 0
        aulstMdata(index).app = ""
        aulstMdata(index).des1 = "A"
        aulstMdata(index).dat = " "
        aulstMdata(index).dat1 = " "
        '
        ' FILTER
        '
        index = 4
        ReDim Preserve aulstMdata(index)
        aulstMdata(index).des = COMANDI.FILTER.ToString.ToLower & ""
        aulstMdata(index).itemtype = LSTITEM.NOACTIVE_SUPPLEMENTARE
        aulstMdata(index).intdat = 0
        aulstMdata(index).app = ""
        aulstMdata(index).des1 = "R"
        aulstMdata(index).dat = " "
        aulstMdata(index).dat1 = " "
        '
        ' get_dev
        '
        index = 5
        ReDim Preserve aulstMdata(index)
        aulstMdata(index).des = COMANDI.GET_DEVICE.ToString.ToLower & ""
        aulstMdata(index).itemtype = LSTITEM.NOACTIVE_SUPPLEMENTARE
        aulstMdata(index).intdat = 0
        aulstMdata(index).app = ""
        aulstMdata(index).des1 = "D"
        aulstMdata(index).dat = " "
        aulstMdata(index).dat1 = " "
        '
        ' get_sw
        '
        index = 6
        ReDim Preserve aulstMdata(index)
        aulstMdata(index).des = COMANDI.GET_SW.ToString.ToLower & ""
        aulstMdata(index).itemtype = LSTITEM.NOACTIVE_SUPPLEMENTARE
        aulstMdata(index).intdat = 0
        aulstMdata(index).app = ""
        aulstMdata(index).des1 = "G"
        aulstMdata(index).dat = " "
        aulstMdata(index).dat1 = " "
        '
        ' get_serial
        '
        index = 7
        ReDim Preserve aulstMdata(index)
        aulstMdata(index).des = COMANDI.GET_SERIAL.ToString.ToLower & ""
        aulstMdata(index).itemtype = LSTITEM.NOACTIVE_SUPPLEMENTARE
        aulstMdata(index).intdat = 0
        aulstMdata(index).app = ""
        aulstMdata(index).des1 = "B"
        aulstMdata(index).dat = " "
        aulstMdata(index).dat1 = " "
        '
        ' last test
        '
        index = 8
        ReDim Preserve aulstMdata(index)
        aulstMdata(index).des = COMANDI.LAST_TEST.ToString.ToLower & ""
        aulstMdata(index).itemtype = LSTITEM.NOACTIVE_SUPPLEMENTARE
        aulstMdata(index).intdat = 0
        aulstMdata(index).app = ""
        aulstMdata(index).des1 = "L"
        aulstMdata(index).dat = " "
        aulstMdata(index).dat1 = " "
        '
        index += 1
        ' Rows 9 to 12 are not commands of their own; LAST_TEST fills rows 8 to 12 with five
        ' results taken from one reply.
        ReDim Preserve aulstMdata(index)
        aulstMdata(index).des = COMANDI.LAST_TEST.ToString.ToLower & " (2)"
        aulstMdata(index).itemtype = LSTITEM.NOACTIVE_SUPPLEMENTARE
        aulstMdata(index).intdat = 0
        aulstMdata(index).app = ""
        aulstMdata(index).des1 = "L"
        aulstMdata(index).dat = " "
        aulstMdata(index).dat1 = " "
        '
        index += 1
        ReDim Preserve aulstMdata(index)
        aulstMdata(index).des = COMANDI.LAST_TEST.ToString.ToLower & " (3)"
        aulstMdata(index).itemtype = LSTITEM.NOACTIVE_SUPPLEMENTARE
        aulstMdata(index).intdat = 0
        aulstMdata(index).app = ""
        aulstMdata(index).des1 = "L"
        aulstMdata(index).dat = " "
        aulstMdata(index).dat1 = " "
        '
        index += 1
        ReDim Preserve aulstMdata(index)
        aulstMdata(index).des = COMANDI.LAST_TEST.ToString.ToLower & " (4)"
        aulstMdata(index).itemtype = LSTITEM.NOACTIVE_SUPPLEMENTARE
        aulstMdata(index).intdat = 0
        aulstMdata(index).app = ""
        aulstMdata(index).des1 = "L"
        aulstMdata(index).dat = " "
        aulstMdata(index).dat1 = " "
        '
        index += 1
        ReDim Preserve aulstMdata(index)
        aulstMdata(index).des = COMANDI.LAST_TEST.ToString.ToLower & " (5)"
        aulstMdata(index).itemtype = LSTITEM.NOACTIVE_SUPPLEMENTARE
        aulstMdata(index).intdat = 0
        aulstMdata(index).app = ""
        aulstMdata(index).des1 = "L"
        aulstMdata(index).dat = " "
        aulstMdata(index).dat1 = " "
        '
        ' visione
        '
        idselect = 0
        ' The whole array is handed to the list at once, so row positions in lstM match the array
        ' indices.
        lstM.ItemsAdd(aulstMdata)
        '
        Return ok
    End Function
    ''' <summary>
    ''' Sends the command for row id and hands the result to the parser for the model type. id must
    ''' be 0 to 8, the bounds of refIdList.
    ''' </summary>
    Private Sub GasAnalyser_SendCommand(ByVal id As Integer)
        ' Maps row index to the command code sent. Rows 0 to 8 map to 0, 0, 2, 3, 1, 5, 6, 7, 4;
        ' for example, the FILTER row 4 sends 1 and the LAST_TEST row 8 sends 4. Rows 0 and 1 send
        ' the same code.
        Dim refIdList As Integer() = New Integer(COMANDI.LAST_TEST) {0, 0, 2, 3, 1, 5, 6, 7, 4}
        intRetCmd = 0

        io_IoUtility(IOUTILITY.RI_COMMAND, strDataCmd, refIdList(id), intRetCmd, intLengthCmd)
        ' 65535 is the all-ones 16-bit value; folding it to -1 lets the parsers test one code for
        ' it.
        If intRetCmd = 65535 Then intRetCmd = -1
        ' abytRet is an ASCII byte copy of strDataCmd taken after the call, so byte offsets in the
        ' parsers equal character positions in the buffer.
        abytRet = System.Text.Encoding.ASCII.GetBytes(strDataCmd)

        ' Neutral VDA and SAE share GasAnalyser_Manage and BOSCH_VDA has its own parser. Any other
        ' type only shows a message box and is not parsed.
        Select Case gRefIdType

            Case REFIDTYPE.REFIDMODELTYPE_NEUTR_VDA
                GasAnalyser_Manage(id, True)

            Case REFIDTYPE.REFIDMODELTYPE_NEUTR_SAE
                GasAnalyser_Manage(id, True)

            Case REFIDTYPE.REFIDMODELTYPE_BOSCH_VDA
                GasAnalyser_Manage_VDA_Bosch(id, True)
            Case Else
                MessageBox.Show("RefId not handled (" & gRefIdType & ")", "Error")

        End Select

    End Sub
    ''' <summary>
    ''' Turns the last reply into row text for the neutral models. With mode False it only blanks
    ''' the row. With mode True it maps intRetCmd, per command, to a text (strValue) and a short
    ''' code (stroper). A pending state sets blnRepeat, which sleeps one second and resends, nesting
    ''' another SendCommand/Manage pair on each retry until a final answer clears
    ''' blnCommandInProgress.
    ''' </summary>
    Private Sub GasAnalyser_Manage(ByVal id As Integer, ByVal mode As Boolean)
        Dim strTmp As String
        Dim stroper As String = ""
        Dim blnRepeat As Boolean = False
        Dim err As Boolean = False
        '
        ' OSSERVAZIONI 
        ' queste condizioni andrebbe fatta una per riga
        ' nella lista, in questo modo il parametro eventuale di invio
        ' comando sarebbe un semplice indice e non un codice
        '
        Dim altstr As String() = New String(4) {}
        Dim altunit As String() = New String(4) {}
        strValue = ""
        If mode = False Then
            Riempi_item_ListBox(id, " ", " ")
        ElseIf mode = True Then
            ' Return code 10 is treated as NAK for every command and skips the per-command
            ' mapping.
            Select Case intRetCmd
                Case 10
                    strValue = lng_Gets(IDS.Errore)
                    stroper = "NAK"
                    err = True
            End Select
            Dim i As Integer
            If Not err Then
                Select Case id
                    Case COMANDI.SYSTEM_CHECK
                        Select Case intRetCmd
                            Case 9
                                strValue = lng_Gets(IDS.System_OK)
                                stroper = "ACK"
                            Case 2
                                strValue = lng_Gets(IDS.Request_Calibration)
                                stroper = "Q"
                            Case 3
                                strValue = lng_Gets(IDS.In_Tank_Purge_Mode)
                                stroper = "T"
                            Case 4
                                strValue = lng_Gets(IDS.Replace_Filter)
                                stroper = "F"
                            ' -1 asks for the device status through RI_SYSTEM: status 4 is treated
                            ' as warm-up and polled again, anything else as an error. Code 0 is
                            ' always treated as warm-up.
                            Case -1, 0
                                If intRetCmd = -1 Then
                                    Dim val_sts As Integer = 0
                                    io_IoUtility(IOUTILITY.RI_SYSTEM, "", val_sts, 0, 0)
                                    If val_sts = 4 Then
                                        strValue = "WARM UP"
                                        stroper = lng_Gets(IDS.punct_ELLIPSIS)
                                        blnRepeat = True
                                    Else
                                        strValue = lng_Gets(IDS.Errore)
                                        stroper = "ERR"
                                    End If
                                Else
                                    strValue = "WARM UP"
                                    stroper = lng_Gets(IDS.punct_ELLIPSIS)
                                    blnRepeat = True
                                End If
                            Case 1
                                strValue = lng_Gets(IDS.System_OK)
                                stroper = " "
                            Case Else
                                strValue = lng_Gets(IDS.Errore)
                                stroper = "ERR"
                        End Select
                    Case COMANDI.FILTER
                        Select Case intRetCmd
                            ' Code 9 leaves strValue empty, which equals the cleared
                            ' strValue_prec, so the row keeps whatever it showed before.
                            Case 9
                            Case 5
                                strValue = "Reset " & lng_Gets(IDS.Ok)
                                stroper = "R"
                            Case Else
                                strValue = lng_Gets(IDS.Reset_the_filter_counter)
                                stroper = "r"
                        End Select
                    Case COMANDI.CALIBRATE
                        Select Case intRetCmd
                            ' Any code other than 9 counts as calibration still running and is
                            ' polled again.
                            Case 9
                                strValue = lng_Gets(IDS.Calibration_OK)
                                stroper = "ACK"
                            Case Else
                                strValue = lng_Gets(IDS.Calibration_in_progress_DOT) & lng_Gets(IDS.Attendere_ELLIPSIS)
                                stroper = "c"
                                blnRepeat = True
                        End Select

                    Case COMANDI.ANALYZE

                        ' A result is parsed only for code 8 with a reply of at least 11 bytes
                        ' whose first byte is not 97; Analyze_Result then fills strValue and
                        ' stroper.
                        If intRetCmd = 8 Then
                            If abytRet(0) <> 97 And intLengthCmd >= 11 Then


                                Analyze_Result(abytRet, strValue, stroper)

                            Else
                                strValue = lng_Gets(IDS.Errore)
                                stroper = "ERR"
                            End If
                        ElseIf intRetCmd = 10 Then
                            strValue = lng_Gets(IDS.Errore)
                            stroper = "ERR"
                        Else
                            strValue = lng_Gets(IDS.Analysis_in_progress_DOT) & lng_Gets(IDS.Attendere_ELLIPSIS)
                            stroper = "a"
                            blnRepeat = True
                        End If

                    Case COMANDI.GET_DEVICE
                        If intRetCmd = 12 Then
                            ' The device id is the first 4 reply characters.
                            strValue = System.Text.Encoding.ASCII.GetString(abytRet, 0, 4)
                            stroper = "d"
                        Else
                            strValue = lng_Gets(IDS.Errore)
                            stroper = "ERR"
                        End If

                    Case COMANDI.GET_SERIAL '7
                        If intRetCmd = 14 Then
                            ' The serial number is the first 7 reply characters.
                            strValue = System.Text.Encoding.ASCII.GetString(abytRet, 0, 7)
                            stroper = "b"
                        Else
                            strValue = lng_Gets(IDS.Errore)
                            stroper = "ERR"
                        End If
                    Case COMANDI.GET_SW
                        If intRetCmd = 13 Then
                            strTmp = System.Text.Encoding.ASCII.GetString(abytRet, 0, 4)
                            ' Four characters are split as major.minor; for example, "0123"
                            ' becomes "Vers. 01.23".
                            strValue = "Vers. " & Mid(strTmp, 1, 2) & "." & Mid(strTmp, 3, 2)
                            stroper = "g"
                        Else
                            strValue = lng_Gets(IDS.Errore)
                            stroper = "ERR"
                        End If
                    Case 8
                        '
                        ' -- comando LastTest --
                        ' deriva dalla lista precedente
                        '
                        Dim stream As Byte() = Nothing
                        '
                        If intRetCmd = 11 And intLengthCmd >= 60 Then
                            '
                            ' devo parsare la risposta
                            ' creo un byte array
                            '
                            ReDim stream(0 To 10)
                            ' The reply is cut into 11-byte records, each followed by one skipped
                            ' byte (i += 1), so records start at 0, 12, 24, 36 and 48. A 60-byte
                            ' reply yields exactly five records, one per last-test row.
                            Dim ib As Integer = 0
                            Dim ir As Integer = 0
                            For i = 0 To intLengthCmd - 1
                                stream(ib) = abytRet(i)
                                ib += 1
                                If ib = 11 Then   ' devo dare la risposta
                                    Analyze_Result(stream, altstr(ir), altunit(ir))
                                    ib = 0
                                    ir += 1
                                    i += 1
                                    ReDim stream(0 To 10)
                                End If
                            Next
                        Else
                            ' Any other reply marks all five last-test rows as errors.
                            For i = 0 To altstr.Length - 1
                                altstr(i) = lng_Gets(IDS.Errore)
                                altunit(i) = "ERR"
                            Next
                        End If
                End Select
            End If

            ' LAST_TEST writes each of the five results to rows 8 to 12. After a NAK (err) it
            ' takes the single-row path, which still fills all five rows through
            ' Riempi_item_ListBox.
            If Not err And id = COMANDI.LAST_TEST Then
                For i = 0 To altstr.Length - 1
                    aulstMdata(id + i).dat = altstr(i)
                    aulstMdata(id + i).app = altunit(i)
                    lstM.ItemTriploModify(id + i, aulstMdata(id + i).dat, aulstMdata(id + i).itemtype, aulstMdata(id + i).dat1, aulstMdata(id + i).app)
                Next
            Else

                ' Redrawing only when the text changes stops repeated polling from repainting the
                ' same message every second.
                If strValue_prec <> strValue Then
                    Riempi_item_ListBox(id, strValue, stroper)
                    strValue_prec = strValue
                End If

                ' Exit Sub skips the cleanup below, so blnCommandInProgress stays set and
                ' strValue_prec keeps the drawn text through the retry.
                If blnRepeat Then
                    Thread.Sleep(1000)
                    GasAnalyser_SendCommand(id)
                    Exit Sub
                End If
            End If
        End If
        ' Reached only on a final answer: it re-enables row selection and clears the last drawn
        ' text so that the next command always draws.
        blnCommandInProgress = False
        strValue_prec = ""
    End Sub

    ''' <summary>
    ''' Reply parser for BOSCH_VDA. It follows the same flow as GasAnalyser_Manage, including
    ''' redraw-on-change and the one-second resend loop, but has no shared NAK check, so err stays
    ''' False. Each command has its own code table.
    ''' </summary>
    Private Sub GasAnalyser_Manage_VDA_Bosch(ByVal id As Integer, ByVal mode As Boolean)
        Dim stroper As String = ""
        Dim blnRepeat As Boolean = False
        Dim err As Boolean = False

        ' Static, so it survives between commands. It is set when an analyze reply reports an
        ' error; it then makes the next system-check reply with code 1 be read for fault flags
        ' instead of setup flags, after which it is cleared.
        Static blnReptRS As Boolean = False

        Dim altstr As String() = New String(4) {}
        Dim altunit As String() = New String(4) {}
        strValue = ""
        If mode = False Then
            Riempi_item_ListBox(id, " ", " ")
        ElseIf mode = True Then


            If Not err Then
                Select Case id
                    Case COMANDI.SYSTEM_CHECK
                        Select Case intRetCmd
                            Case 9
                                strValue = lng_Gets(IDS.System_OK)
                            Case 2
                                strValue = lng_Gets(IDS.Request_Calibration)
                            Case 3
                                strValue = lng_Gets(IDS.In_Tank_Purge_Mode)
                            Case 4
                                strValue = lng_Gets(IDS.Replace_Filter)
                            Case -1, 0
                                If intRetCmd = -1 Then
                                    Dim val_sts As Integer = 0
                                    io_IoUtility(IOUTILITY.RI_SYSTEM, "", val_sts, 0, 0)
                                    If val_sts = 4 Then
                                        strValue = "WARM UP"
                                        stroper = lng_Gets(IDS.punct_ELLIPSIS)
                                        blnRepeat = True
                                    Else
                                        strValue = lng_Gets(IDS.Errore)
                                        stroper = "ERR"
                                    End If
                                Else
                                    strValue = "WARM UP"
                                    stroper = lng_Gets(IDS.punct_ELLIPSIS)
                                    blnRepeat = True
                                End If
                            Case 1
                                strValue = lng_Gets(IDS.System_OK)
                                ' Code 1 reads single characters of the reply buffer as flags. The
                                ' first match in this order wins and later flags are not reported;
                                ' only the warm-up flag polls again.
                                If Not blnReptRS Then
                                    If strDataCmd.Chars(15) = "0" Then '(4952 should be 1)
                                        strValue = "TIME not set"
                                    ElseIf strDataCmd.Chars(14) = "0" Then '(47582 should be 1)
                                        strValue = "DATE not set"
                                    ElseIf strDataCmd.Chars(13) = "0" Then
                                        strValue = "Warmup .. wait"
                                        blnRepeat = True
                                    ElseIf strDataCmd.Chars(10) = "0" Then ' (9548 should be 1)
                                        strValue = lng_Gets(IDS.Request_Calibration)
                                    ElseIf strDataCmd.Chars(6) = "1" Then ' (1548 should be 0)
                                        strValue = "Change filter"
                                    End If
                                Else
                                    ' Fault-flag reading after an analyze error. If no flag is
                                    ' set, the text stays System_OK.
                                    If strDataCmd.Chars(4) = "1" Then
                                        strValue = "IR source broken"
                                    ElseIf strDataCmd.Chars(3) = "1" Then
                                        strValue = "Temp out of range"
                                    ElseIf strDataCmd.Chars(2) = "1" Then
                                        strValue = "Press out of range"
                                    ElseIf strDataCmd.Chars(0) = "1" Then
                                        strValue = "Flow or gas err"
                                    End If
                                    blnReptRS = False
                                End If
                            Case Else
                                strValue = lng_Gets(IDS.Errore)
                        End Select
                    Case COMANDI.FILTER
                        Select Case intRetCmd
                            ' Filter codes: 9 ack, 10 not ack, 5 reset done, 0 failed; any other
                            ' code is shown raw. None of them polls again.
                            Case 9
                                ' replace filter v3
                                strValue = "ack"

                            Case 10
                                strValue = "NOT ack"

                            Case 5
                                strValue = "Reset " & lng_Gets(IDS.Ok)

                            Case 0
                                strValue = "failed"

                            Case Else
                                strValue = "unk ret=" & intRetCmd
                        End Select
                    Case COMANDI.CALIBRATE
                        Select Case intRetCmd
                            ' Code 6 is the final success. Codes 9 and -1 both mean still
                            ' calibrating and poll again.
                            Case 6
                                strValue = lng_Gets(IDS.Calibration_OK)
                                stroper = " "
                            Case 10
                                strValue = "Err see status"

                            Case 9
                                strValue = lng_Gets(IDS.Calibration_in_progress_DOT) & lng_Gets(IDS.Attendere_ELLIPSIS)
                                blnRepeat = True

                            Case -1
                                strValue = lng_Gets(IDS.Calibration_in_progress_DOT) & lng_Gets(IDS.Attendere_ELLIPSIS)
                                stroper = "T"
                                blnRepeat = True

                            Case 0
                                strValue = "failed"

                            Case Else
                                strValue = "? resp " & intRetCmd.ToString()

                        End Select
                    Case COMANDI.ANALYZE
                        Dim str As String
                        ' Code 8 shows the first 16 reply characters directly. If they contain
                        ' "!error!!", the text goes to row 0 instead, blnReptRS is set, and a
                        ' resend is requested for row 0.
                        If intRetCmd = 8 Then
                            str = System.Text.Encoding.ASCII.GetString(abytRet, 0, 16)
                            Dim idx_err
                            idx_err = str.IndexOf("!error!!")
                            If idx_err <> -1 Then
                                id = COMANDI.REFIDTYPE
                                blnReptRS = True
                                blnRepeat = True
                                str += "See system_check"
                            End If
                            Riempi_item_ListBox(id, str, stroper)

                        ElseIf intRetCmd = 10 Then
                            strValue = "ERR request system_check"
                        ElseIf intRetCmd = 0 Then
                            strValue = "failed"

                        ElseIf intRetCmd = -1 Then
                            strValue = lng_Gets(IDS.Analysis_in_progress_DOT) & lng_Gets(IDS.Attendere_ELLIPSIS)
                            stroper = "T"
                            blnRepeat = True
                        ElseIf intRetCmd = 9 Then
                            strValue = lng_Gets(IDS.Analysis_in_progress_DOT) & lng_Gets(IDS.Attendere_ELLIPSIS)
                            blnRepeat = True
                        Else
                            strValue = "? resp " & intRetCmd
                        End If


                    Case COMANDI.GET_DEVICE
                        If intRetCmd = 12 Then
                            ' The device id is the first 4 characters; no short code is set on
                            ' success.
                            strValue = System.Text.Encoding.ASCII.GetString(abytRet, 0, 4)

                        Else
                            strValue = lng_Gets(IDS.Errore)
                            stroper = "ERR"
                        End If

                    Case COMANDI.GET_SERIAL '7
                        If intRetCmd = 14 Then
                            ' The serial number is shown as two 12-character blocks, reply bytes 0
                            ' to 11 and 12 to 23, on two lines.
                            strValue = System.Text.Encoding.ASCII.GetString(abytRet, 0, 12) & vbNewLine & System.Text.Encoding.ASCII.GetString(abytRet, 12, 12)

                        Else
                            strValue = lng_Gets(IDS.Errore)
                        End If
                    Case COMANDI.GET_SW
                        If intRetCmd = 13 Then
                            ' Shows the first 6 characters with the raw return code and reply
                            ' length appended.
                            Dim str1 As String = System.Text.Encoding.ASCII.GetString(abytRet, 0, 6)
                            strValue = "Vers. " & str1 & " " & intRetCmd & " " & intLengthCmd
                        Else
                            strValue = lng_Gets(IDS.Errore)
                            stroper = "ERR"
                        End If

                    Case 8
                        '
                        ' -- comando LastTest --
                        ' deriva dalla lista precedente
                        '
                        Dim stream As Byte() = Nothing
                        '
                        If intRetCmd = 11 And intLengthCmd >= 60 Then
                            Dim i As Integer
                            '
                            ' devo parsare la risposta
                            ' creo un byte array
                            '
                            ReDim stream(0 To 10)
                            Dim ib As Integer = 0
                            Dim ir As Integer = 0
                            ' Same split into 11-byte records on a 12-byte stride as in
                            ' GasAnalyser_Manage.
                            For i = 0 To intLengthCmd - 1
                                stream(ib) = abytRet(i)
                                ib += 1
                                If ib = 11 Then  ' devo dare la risposta
                                    Analyze_Result(stream, altstr(ir), altunit(ir))
                                    ib = 0
                                    ir += 1
                                    i += 1
                                    ReDim stream(0 To 10)
                                End If
                            Next
                        Else
                            Dim i As Integer
                            For i = 0 To altstr.Length - 1
                                altstr(i) = lng_Gets(IDS.Errore)
                                altunit(i) = "ERR"
                            Next
                        End If
                End Select
            End If

            ' err is never set in this parser, so choosing between the five-row LAST_TEST write
            ' and the single-row path depends on id alone.
            If Not err And id = COMANDI.LAST_TEST Then
                For i As Integer = 0 To altstr.Length - 1
                    aulstMdata(id + i).dat = altstr(i)
                    aulstMdata(id + i).app = altunit(i)
                    lstM.ItemTriploModify(id + i, aulstMdata(id + i).dat, aulstMdata(id + i).itemtype, aulstMdata(id + i).dat1, aulstMdata(id + i).app)
                Next
            Else

                If strValue_prec <> strValue Then
                    Riempi_item_ListBox(id, strValue, stroper)
                    strValue_prec = strValue
                End If


                ' A pending state sleeps one second and resends the same row, nesting another
                ' call; the cleanup below runs only once the answer is final.
                If blnRepeat Then
                    Thread.Sleep(1000)
                    GasAnalyser_SendCommand(id)
                    Exit Sub
                End If
            End If
        End If
        blnCommandInProgress = False
        strValue_prec = ""
    End Sub

    ''' <summary>
    ''' Formats one 11-byte test record: bytes 0 to 4 are the status, byte 5 is skipped, and bytes 6
    ''' to 10 are the test number. str1 gets both on two lines and str2 gets a verdict from the
    ''' status. The length check uses the module field intLengthCmd, the whole reply length, not the
    ''' length of aByte.
    ''' </summary>
    Private Sub Analyze_Result(ByVal aByte As Byte(), ByRef str1 As String, ByRef str2 As String)
        If intLengthCmd >= 11 Then
            Dim str As String = System.Text.Encoding.ASCII.GetString(aByte, 0, 5)
            '
            str1 = "STATUS = " & str & vbLf
            str1 = str1 & "TEST N. = " & System.Text.Encoding.ASCII.GetString(aByte, 6, 5)

            '
            If str = "00000" Then
                str2 = "PASS"
            ElseIf str = "99999" Then
                str2 = "FAIL"
            ElseIf str = "00001" Then
                str2 = "ERR#1"
            ElseIf str = "00002" Then
                str2 = "ERR#2"
            ElseIf str = "00003" Then
                str2 = "ERR#3"
            ElseIf str = "00004" Then
                str2 = "ERR#4"
            ElseIf str = "00005" Then
                str2 = "ERR#5"
            Else
                str2 = "???"
            End If
        Else
            str1 = lng_Gets(IDS.Errore)
            str2 = "ERR"
        End If
        ' The raw record is shown in a message box on every call, so a LAST_TEST reply opens one
        ' box per record, five in all.
        MessageBox.Show(System.Text.Encoding.ASCII.GetString(aByte, 0, aByte.Length))
    End Sub
    ''' <summary>
    ''' Writes a result text and short code into a row and refreshes that row in lstM, keeping the
    ''' row's type and second column. For LAST_TEST the same pair goes into all five rows 8 to 12,
    ''' so the array must already hold 13 rows.
    ''' </summary>
    Private Sub Riempi_item_ListBox(ByVal id As Integer, ByVal str1 As String, ByVal str2 As String)
        If id = COMANDI.LAST_TEST Then
            For i As Integer = 0 To 4
                aulstMdata(id + i).dat = str1
                aulstMdata(id + i).app = str2

                lstM.ItemTriploModify(id + i, aulstMdata(id + i).dat, aulstMdata(id + i).itemtype, aulstMdata(id + i).dat1, aulstMdata(id + i).app)
            Next
        Else
            aulstMdata(id).dat = str1
            aulstMdata(id).app = str2
            lstM.ItemTriploModify(id, aulstMdata(id).dat, aulstMdata(id).itemtype, aulstMdata(id).dat1, aulstMdata(id).app)
        End If

    End Sub
End Module

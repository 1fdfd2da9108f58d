' Runs the Asanet service page as a state machine that is called repeatedly through uAsanet_Automa
' and keeps its state in module-level fields between calls. Init builds the title, Esc and OK
' controls and a hidden list box, sends ASANETLIST_REQUEST, and waits up to 15 s; it restarts up
' to three times before giving up. A MARPOSS_STOP message moves it to LAYOUT. There
' Setup_Asanet_ListBox reads AsanetServices.txt, splits each line on ";" and fills aulstMdata,
' listing "New" orders before the others. OK on a "New" row copies that row into
' AsanetRunningService and sends "<order>;START". A second OK continues only if MARPOSS_START has
' set gblnReadyToAsanetTest. Done disposes the list, deletes the file and clears the customer
' globals. CtlSetup must run first, because it creates lstM, which the list routines use.
Imports CBase
Imports R1234YFapp.clsR1234yfDB

Module uAsanet
    ''' <summary>
    ''' intSts is the current automa state. lstM is the list control, created by Draw_listBox_init
    ''' and disposed in STS.done. aulstMdata holds the row data behind the list and is indexed by
    ''' lstM.SelectedIndex.
    ''' </summary>
    Dim intSts As STS, lstM As clsLstMobile, aulstMdata() As UDT_LSTCOLITEM

    'EAS - APP Asanet File Management
    '-------------------
    '1 Record for Supplementary Test 
    '=================
    ' ;New Order
    '[0] 'TARGA
    '[1] 'MARCA
    '[2] 'MODELLO
    '[3] 'TYPE
    '[4] 'KBA 1
    '[5] 'KBA 2/3
    '[6] 'Kilometer Stand
    '[7] 'VIN
    '[8] 'ORDINE
    '[9] 'POSITION
    '[10] 'ORDERSTATE (New)
    '[11] 'CUSTOMER DETAILS (TITLE)
    '[12] 'CUSTOMER DETAILS (FIRST NAME)
    '[13] 'CUSTOMER DETAILS (LAST NAME)
    '[14] 'CUSTOMER DETAILS (ADDRESS LINE 1)
    '[15] 'CUSTOMER DETAILS (CITY)
    '[16] 'CUSTOMER DETAILS (POST CODE)
    '[17] 'CUSTOMER DETAILS (TEL_H)
    '[18] 'DATA TEST DA ASANET

    Private Enum ASANETFILEFIELD
        'Minimi
        TARGA
        MARCA
        MODELLO
        [TYPE]
        KBA1
        KBA23
        KM
        VIN
        ORDINE
        POSITION
        ORDERSTATE
        'Optional
        CUSTOMER_TITLE
        CUSTOMER_FIRSTNAME
        CUSTOMER_LASTNAME
        CUSTOMER_ADDRESS
        CUSTOMER_CITY
        CUSTOMER_ZIP
        CUSTOMER_TEL
        DATA
        ''' <summary>
        ''' last equals 19, the number of fields (TARGA=0 through DATA=18). Setup_Asanet_ListBox
        ''' skips any line with fewer fields.
        ''' </summary>
        last
    End Enum
    ''' <summary>
    ''' These values index AsanetRunningService.other_data after a split on ";".
    ''' Setup_Asanet_ListBox builds des2 in exactly this order: title, first name, last name,
    ''' address, city, zip, tel, VIN, type, KBA1, KBA23, which are positions 0 to 10.
    ''' </summary>
    Public Enum ASANET_OTHERDATA
        'CUSTOMER DETAILS
        CUSTOMER_TITLE
        CUSTOMER_FIRSTNAME
        CUSTOMER_LASTNAME
        CUSTOMER_ADDRESS
        CUSTOMER_CITY
        CUSTOMER_ZIP
        CUSTOMER_TEL
        VIN
        [TYPE]
        KBA1
        KBA23
    End Enum

    Private Const LAY_SPUNTAW As Integer = 20, LAY_SPUNTAX As Integer = 10
    ''' <summary>
    ''' With these values CtlSetup computes h1 = (210 - 60) \ 5 = 30.
    ''' </summary>
    Private Const LAY_MENUYBASE As Integer = 60, LAY_MENUYBOTTOM As Integer = 210, LAY_MENUNUMxCOL = 5, LAY_MENUHCTL As Integer = 20, LAY_MENUWCTL As Integer = 50, LAY_MENUXCTL As Integer = 30
    Private Const LAY_MENUXPIC = 5, LAY_MENUHPIC = 20, LAY_MENUWPIC = 20
    ''' <summary>
    ''' The delete loop runs I = 0 To 3, which allows up to four attempts with 500 ms between them.
    ''' </summary>
    Private Const ASANET_MAX_DELETE_RETRY As Integer = 3, ASANET_DELETE_RETRY_DELAY As Integer = 500
    ''' <summary>
    ''' The read loop runs retry = 0 To 3, which allows up to four reads of AsanetServices.txt.
    ''' </summary>
    Private Const ASANET_MAX_READ_RETRY As Integer = 3, ASANET_READ_RETRY_DELAY As Integer = 500
    ''' <summary>
    ''' This is the number of seconds init_wait allows for the list before it times out.
    ''' </summary>
    Private Const ASANET_WAIT_LIST_TIMEOUT As Integer = 15
    Dim y0 As Integer, y1 As Integer, h0 As Integer, h1 As Integer, w As Integer, l0 As Integer, t0 As Integer, w0 As Integer
    Dim str As String
    Private Const TIME_WAIT_ASANET As Long = 250000
    Dim DateStart As DateTime
    ''' <summary>
    ''' After the first request, a timeout restarts init up to three more times, so at most four
    ''' list requests go out per entry in mode 1.
    ''' </summary>
    Private Const MAX_ASALIST_EMPTY_RETRY As Integer = 3
    Private Enum IDFLAG
        REPORTS
        BUZZER
        OIL
        PAGPOE
        STKIT
        ASANETWORK
    End Enum
    ''' <summary>
    ''' These values index gCtl.Ctl and are the button codes passed in iret. last = 3 is both the
    ''' control count and the upper bound of the iret check.
    ''' </summary>
    Private Enum CTL
        LBLTITLE
        BTNESC
        BTNOK
        last
    End Enum

    ''' <summary>
    ''' Creates the three page controls and the list box, and adds them to fMain inside one
    ''' SuspendLayout/ResumeLayout pair so the form lays them out once.
    ''' </summary>
    Private Function CtlSetup() As Integer
        Dim c As Integer

        ' Sets the shared layout variables: h1 = 30, from the band between y = 60 and y = 210
        ' split into five rows.
        y0 = LAY_MENUYBASE : y1 = LAY_MENUYBOTTOM : h1 = (y1 - y0) \ 5 : h0 = 20
        w = LAY_MENUWCTL : w0 = 0

        ' Passes CTL.last - 1 = 2, the highest control index used on this page.
        Call app_InitCtls(CTL.last - 1)

        c = CTL.LBLTITLE : gCtl.Ctl(c).Text = lng_Gets(IDS.Asanetwork_Service) : Call app_LayoutAndSetCtl(c, CTLLAYOUTTYPE.TITLE, LAY_SPUNTAX, 35, -1, 25, BTNHORMAP.last, CODCOLOR.BLUE)
        c = CTL.BTNESC : gCtl.Ctl(c).Text = lng_Gets(IDS.Esc) : Call app_LayoutAndSetCtl(c, CTLLAYOUTTYPE.BTNH, , , , , BTNHORMAP.ESC, CODCOLOR.BLACK)
        c = CTL.BTNOK : gCtl.Ctl(c).Text = lng_Gets(IDS.Ok) : Call app_LayoutAndSetCtl(c, CTLLAYOUTTYPE.BTNH, , , , , BTNHORMAP.OK, CODCOLOR.BLACK)

        ' Creates lstM and adds it to fMain hidden. The title and buttons are added after it.
        Call Draw_listBox_init()

        Call fMain.SuspendLayout()
        For c = 0 To CTL.last - 1
            With gCtl.Ctl(c)
                .ctl.Visible = True : fMain.Controls.Add(.ctl)
            End With
        Next
        Call fMain.ResumeLayout(False)
    End Function

    Private Enum STS
        init
        init_wait
        LAYOUT
        USERINPUT
        USERWAIT
        done
    End Enum


    ''' <summary>
    ''' intMode selects the caller's intent. Mode 1 restarts at init and refills the retry counter.
    ''' Mode 2 forces intSts to intParam. Mode 3 passes a button index in intParam. Mode 4 passes an
    ''' IOMSG code. Mode 0 only runs the current state.
    ''' </summary>
    Public Sub uAsanet_Automa(Optional ByVal intMode As Integer = 0, Optional ByVal intParam As Integer = -1, Optional ByVal intOption As Integer = -1)
        ' Static values survive between calls. intStsOld starts at -2 so the first state always
        ' gets logged. blnRemoveAllSTOPFiles is set by init and consumed by the first LAYOUT that
        ' fills the list.
        Static intStsOld As Integer = -2, alarmTimeret As Long = 0, blnRemoveAllSTOPFiles As Boolean = False
        Dim fExit As Boolean
        Dim selectedSvcIndex As Integer, datediffsecondsOld As Long
        Dim pagdest As PAG = PAG.init, iret As Integer = -1, msgID As IOMSG = -1, mode As Integer = -1
        ' The retry counter is refilled only here, so timeouts and the not-ready path in USERWAIT
        ' both draw on the same budget.
        If intMode = 1 Then intSts = STS.init : asalist_empty_retry = MAX_ASALIST_EMPTY_RETRY
        If intMode = 2 Then intSts = intParam
        If intMode = 3 Then iret = intParam
        If intMode = 4 Then msgID = intParam : mode = intOption
        If intMode = 4 Then
            Select Case intParam
                Case IOMSG.MARPOSS_STOP  'From Marposs Stopped
                    'if Asanet is waiting for action, we remove the messagebox
                    If blnAsanetWaiting Then
                        If gblnMsgBoxView Then app_MsgBox(False, MSGBOXTYP.INFO, "")
                        blnAsanetWaiting = False
                    End If
                    If gblnMsgBoxView Then Exit Select
                    ' Skips the clear while a previous clear is still waiting for LAYOUT to
                    ' redraw.
                    If blnListBoxDrawing = False Then Clear_listBox()
                    intSts = STS.LAYOUT
                Case IOMSG.MARPOSS_START 'From Marposs Started
                    ' USERWAIT reads this flag when OK is pressed. LAYOUT resets it, so the flag
                    ' must arrive after the list is shown.
                    gblnReadyToAsanetTest = True
            End Select
        End If
' When a state sets fExit, control jumps back here with iret cleared, so several transitions can
' run in one call. Otherwise the sub returns and waits for the next call.
sprientry:
        fExit = False
        Application.DoEvents()
        ' Logs the state only when it changes.
        If intStsOld <> intSts Then intStsOld = intSts : io_DebugString("   #ASANET STS: " & intSts.ToString)
        Select Case intSts
            Case STS.init
                app_TogliControlli(fMain)
                fExit = True

                Call CtlSetup()

                'visibilita' ctl specifici di questa pag
                gCtl.Ctl(CTL.BTNOK).ctl.Visible = False : gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                'draw menu
                app_PaintAsanetService(GMODEDRAW.FONDO, AsanetRunningService)
                'per evitare ciclo
                gblnOnChangePag = False
                ' Marks the STOP files for removal once the list has been drawn successfully.
                blnRemoveAllSTOPFiles = True
                Call ce_SendEventData("ASANETLIST_REQUEST")
                blnAsanetWaiting = True
                ' Shows the attempt number only on retries. On the first pass the value is 3 - 3 =
                ' 0, so nothing is shown; after one timeout it is 3 - 2 = 1, so "1" is shown.
                str = lng_Gets(IDS.Asanetwork_Service) & vbLf & lng_Gets(IDS.Connection) & "... " & IIf(MAX_ASALIST_EMPTY_RETRY - asalist_empty_retry > 0, MAX_ASALIST_EMPTY_RETRY - asalist_empty_retry, "")
                Call app_MsgBox(1, , str)

                alarmTimeret = 0
                intSts = STS.init_wait
                DateStart = Now()
                datediffsecondsOld = -1
            Case STS.init_wait
                fExit = True
                ' fExit keeps this state looping, with a 100 ms sleep and DoEvents on each pass.
                ' Any change to intSts made while events are processed is seen on the next pass.
                Dim datediffseconds As Long = DateDiff(DateInterval.Second, DateStart, Now)
                If datediffsecondsOld <> datediffseconds Then datediffsecondsOld = datediffseconds
                ' Example: a request sent at 10:00:00 times out on the first pass at or after
                ' 10:00:15.
                If datediffseconds >= ASANET_WAIT_LIST_TIMEOUT Then
                    'timeout retrieving Asanet list
                    If gblnMsgBoxView Then app_MsgBox(False, MSGBOXTYP.INFO, "")

                    ' Going back to init sends a new request and resets the timer. When the
                    ' counter reaches 0, the page shows a connection error and returns to the main
                    ' menu.
                    If asalist_empty_retry > 0 Then
                        asalist_empty_retry -= 1 : intSts = STS.init
                    Else
                        'no records in the asanet list
                        str = lng_Gets(IDS.Asanetwork_Service) & vbLf & lng_Gets(IDS.Connection_error)
                        Call app_MsgBox(1, MSGBOXTYP.ALARM, str, 2000)
                        Call Clear_DatiAsanet()
                        intSts = STS.done : pagdest = app_GotoPag(PAG.MENUMAIN)
                    End If

                Else
                    Threading.Thread.Sleep(100)
                End If
            Case STS.LAYOUT
                'per evitare ciclo
                gblnOnChangePag = False : gblnReadyToAsanetTest = False
                Application.DoEvents() 'Attesa PopUp prima dell’azzeramento
                ' Returns False when the file could not be read, or when no line has all 19
                ' fields.
                If Setup_Asanet_ListBox(selectedSvcIndex) = False Then
                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = False : gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                    'no record
                    str = lng_Gets(IDS.order_list_empty)
                    Call app_MsgBox(1, MSGBOXTYP.INFO, str, 3000)
                    fExit = True
                    intSts = STS.done : pagdest = app_GotoPag(PAG.MENUMAIN)
                Else
                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = True : gCtl.Ctl(CTL.BTNESC).ctl.Visible = True
                    ' Clears any earlier selection, so AsanetRunningService only holds data chosen
                    ' from this list.
                    Call Clear_DatiAsanet()
                    'to cancel all the reports stop files created at startup (IOMSG.ASANET_START)
                    If blnRemoveAllSTOPFiles Then
                        Call app_removeAllSTOPFiles()
                        blnRemoveAllSTOPFiles = False
                    End If
                    ' Selects the index returned by Setup_Asanet_ListBox, which is 0 (the first
                    ' row), and scrolls to it.
                    lstM.SelectedIndex = selectedSvcIndex
                    lstM.ItemVisible(lstM.SelectedIndex)
                    lstM.Visible = True : lstM.Focus()
                    Application.DoEvents() 'Attesa PopUp prima dell’azzeramento
                    ' Clearing the flag allows Clear_listBox to run again.
                    blnListBoxDrawing = False
                    intSts = STS.USERINPUT
                End If
            Case STS.USERINPUT
                ' iret is set only in mode 3, so other calls fall through. Buttons that are hidden
                ' are ignored.
                If (iret > -1 And iret < CTL.last) Then
                    If gCtl.Ctl(iret).ctl.Visible = True Then
                        Select Case iret
                            Case CTL.BTNESC   'Esc
                                fExit = True : intSts = STS.done : pagdest = app_GotoPag(PAG.MENUMAIN)
                            Case CTL.BTNOK 'avvio test
                                If lstM.Items.Count <= 0 Then
                                    fExit = True : intSts = STS.done : pagdest = app_GotoPag(PAG.MENUMAIN)
                                    Exit Select
                                End If
                                ' Only rows in the "New" state can start a test. Pressing OK on a
                                ' grey row leaves the state unchanged.
                                If aulstMdata(lstM.SelectedIndex).itemtype = LSTITEM.STANDARD_SUPPLEMENTARE Then
                                    Dim siz() As String = {"", ""}, aust() As String = siz
                                    selectedSvcIndex = lstM.SelectedIndex
                                    Dim destring As String = aulstMdata(lstM.SelectedIndex).des1
                                    ' des1 holds "MARCA<LF>MODELLO", so aust(0) is the make and
                                    ' aust(1) the model. They are joined with a space in the
                                    ' confirmation text, below the plate and above the
                                    ' order/position.
                                    aust = destring.Split(vbLf)
                                    siz = New String() {aulstMdata(lstM.SelectedIndex).des.ToString, vbLf, aust(0), " ", aust(1), vbLf, aulstMdata(lstM.SelectedIndex).dat1, vbLf, lng_Gets(IDS.OK_per_Continuare_ESC_per_uscire)}
                                    str = String.Concat(siz)
                                    AsanetRunningService.targa = aulstMdata(lstM.SelectedIndex).des.ToString
                                    AsanetRunningService.ordine = aulstMdata(lstM.SelectedIndex).dat1.ToString
                                    ' marca keeps the whole des1 value, including the line feed
                                    ' between make and model.
                                    AsanetRunningService.marca = aulstMdata(lstM.SelectedIndex).des1.ToString
                                    AsanetRunningService.km = aulstMdata(lstM.SelectedIndex).dat2.ToString
                                    AsanetRunningService.other_data = aulstMdata(lstM.SelectedIndex).des2.ToString()
                                    AsanetRunningService.ora_inizio_test = Format(Now, "dd.MM.yyyy HH:mm")
                                    gblnAsanetProcedure = True
                                    ' ordine is dat1, which is ORDINE & "/" & POSITION. For
                                    ' example, order 123 at position 2 sends "123/2;START".
                                    Call ce_SendEventData(AsanetRunningService.ordine & ";START")
                                    Call app_MsgBox(True, MSGBOXTYP.INFO, str)
                                    intSts = STS.USERWAIT
                                End If
                        End Select
                    End If
                End If
            Case STS.USERWAIT
                ' Esc sends the matching STOP and rebuilds the list through LAYOUT. OK continues
                ' only if MARPOSS_START arrived after the list was drawn.
                If (iret > -1 And iret < CTL.last) Then
                    If gCtl.Ctl(iret).ctl.Visible = True Then
                        Select Case iret
                            'esce senza avvio procedura di test
                            Case CTL.BTNESC   'Esc
                                If gblnMsgBoxView Then app_MsgBox(False, MSGBOXTYP.INFO, "")
                                gblnAsanetProcedure = False
                                Call ce_SendEventData(AsanetRunningService.ordine & ";STOP")
                                fExit = True : Call Clear_listBox() : intSts = STS.LAYOUT
                            Case CTL.BTNOK 'avvio test
                                If gblnMsgBoxView Then app_MsgBox(False, MSGBOXTYP.INFO, "")
                                Application.DoEvents()
                                If gblnReadyToAsanetTest = True Then
                                    pagdest = app_GotoPag(PAG.MENURRR) : fExit = True : intSts = STS.done
                                Else
                                    str = lng_Gets(IDS.Asanetwork_Service) & vbLf & lng_Gets(IDS.Comunication_Error)
                                    Call app_MsgBox(1, MSGBOXTYP.ALARM, str, 2000)
                                    Call ce_SendEventData(AsanetRunningService.ordine & ";STOP")
                                    fExit = True
                                    ' Goes back to init, which requests the list again. The retry
                                    ' counter is not refilled here.
                                    intSts = STS.init
                                End If
                        End Select
                    End If
                End If
            Case STS.done
                ' Removes and disposes the list. A new one is created by CtlSetup on the next
                ' init.
                fMain.Controls.Remove(lstM)
                lstM.Dispose() : lstM = Nothing
                'delete Asanet File
                Dim I As Integer
                fExit = False
                ' Stops at the first attempt that does not throw, including when the file is
                ' already gone. A failure on the last attempt is ignored.
                For I = 0 To ASANET_MAX_DELETE_RETRY
                    Try
                        If IO.File.Exists(App.strPath & "AsanetServices.txt") Then IO.File.Delete(App.strPath & "AsanetServices.txt")
                        Exit For
                    Catch ex As Exception
                        If I < ASANET_MAX_DELETE_RETRY Then
                            'Esperjen e file operisjon  te perfunduar
                            Threading.Thread.Sleep(ASANET_DELETE_RETRY_DELAY)
                        End If
                    End Try
                Next
                'cleanup gastrCliente salvato durante la lettura form Asanet
                For I = 0 To 6
                    ' Clears entries 0 to 6 of the customer data saved while the Asanet data was
                    ' read.
                    gastrCliente(I) = ""
                Next
                gblnDbAutoSelected = False : gblnDbPersonalSelected = False
                If gblnMsgBoxView Then app_MsgBox(False, MSGBOXTYP.INFO, "")
                If gblnPrgBarView Then app_ProgressBar(False, PROGRESSTYP.SETUP)
                ' A value of -1 matches no state, so the automa stays idle until mode 1 or mode 2
                ' sets a state. Resetting intStsOld makes the next state get logged.
                intSts = -1 : intStsOld = -2 : app_StartPag(gPag, , pagdest)

        End Select
        ' Clears iret so a button press is handled by only one state.
        If fExit Then iret = -1 : GoTo sprientry
    End Sub

    ''' <summary>
    ''' Filled from the selected row when OK is pressed in USERINPUT, and emptied by
    ''' Clear_DatiAsanet. other_data keeps the ";"-joined customer and vehicle fields in
    ''' ASANET_OTHERDATA order.
    ''' </summary>
    Public AsanetRunningService As AsanetServiceRunning
    Public Structure AsanetServiceRunning
        Public ordine As String
        Public targa As String
        Public marca As String
        Public [type] As String
        Public km As String
        Public other_data As String
        Public ora_inizio_test As String
        Public ora_fine_test As String
    End Structure

    ''' <summary>
    ''' gblnReadyToAsanetTest is set by MARPOSS_START and cleared in LAYOUT. blnAsanetWaiting is
    ''' True while the connection message from init is on screen. blnListBoxDrawing blocks repeated
    ''' Clear_listBox calls until LAYOUT redraws. asalist_empty_retry counts the restarts left after
    ''' a timeout.
    ''' </summary>
    Dim gblnReadyToAsanetTest As Boolean = False
    Dim blnAsanetWaiting As Boolean = False
    Dim blnListBoxDrawing As Boolean = False
    Dim asalist_empty_retry As Integer
    'settiamo i parametri della listbox
    Private Function Setup_Asanet_ListBox(ByRef idselect As Integer) As Boolean
        Dim k As Integer = 0, j As Integer = 0, rowindex As Integer = 0, righe1() As String = Nothing
        lstM.ItemsClear()
        idselect = -1
        Dim retry As Integer
        ' A read that returns no lines waits 1 s and tries again. A read that throws waits 500 ms,
        ' except on the last attempt, which forces rowindex to -1.
        For retry = 0 To ASANET_MAX_READ_RETRY
            Try
                rowindex = app_ReadTextFileInLines(App.strPath & "AsanetServices.txt", righe1)
                If rowindex > 0 Then Exit For
                Threading.Thread.Sleep(1000)
            Catch ex As Exception
                If retry < ASANET_MAX_READ_RETRY Then
                    'Esperjen e file operisjon  te perfunduar
                    Threading.Thread.Sleep(ASANET_READ_RETRY_DELAY)
                Else
                    rowindex = -1
                End If
            End Try
        Next
        If rowindex <= 0 Then Setup_Asanet_ListBox = False : Exit Function

        'New order (verde)
        Dim righe() As String
        ' Runs in two passes over the same lines with one shared counter j. Rows whose state is
        ' exactly "New" come first and get the STANDARD_SUPPLEMENTARE type. Every other state
        ' follows as NOACTIVE_SUPPLEMENTARE.
        For k = 0 To rowindex - 1
            If righe1(k) <> "" Then
                righe = righe1(k).Split(";")
                ' A line needs at least 19 fields. For example, a line without the DATA field
                ' splits into 18 parts and is skipped silently; extra fields are ignored.
                If righe.Length >= ASANETFILEFIELD.last Then 'campi minimi obbligatori
                    ' The comparison is case-sensitive, so a row whose state reads "new" goes into
                    ' the grey pass.
                    If righe(ASANETFILEFIELD.ORDERSTATE) = "New" Then
                        ' Grows the array by one slot per accepted row, keeping the earlier rows.
                        ReDim Preserve aulstMdata(j)
                        aulstMdata(j).des = righe(ASANETFILEFIELD.TARGA)
                        aulstMdata(j).intdat = 0
                        ' app holds the short state label from FormatOrder, for example "NEW" or
                        ' "Interr".
                        aulstMdata(j).app = FormatOrder(righe(ASANETFILEFIELD.ORDERSTATE))
                        aulstMdata(j).itemtype = LSTITEM.STANDARD_SUPPLEMENTARE

                        aulstMdata(j).des1 = righe(ASANETFILEFIELD.MARCA) & vbLf & righe(ASANETFILEFIELD.MODELLO)
                        aulstMdata(j).dat = righe(ASANETFILEFIELD.DATA)
                        'Ordine + rozzetta
                        aulstMdata(j).dat1 = righe(ASANETFILEFIELD.ORDINE) & "/" & righe(ASANETFILEFIELD.POSITION)
                        'Km
                        aulstMdata(j).dat2 = righe(ASANETFILEFIELD.KM)
                        'Dati cliente Asanet
                        'Title
                        aulstMdata(j).des2 = righe(ASANETFILEFIELD.CUSTOMER_TITLE) & ";"
                        'Name
                        aulstMdata(j).des2 &= righe(ASANETFILEFIELD.CUSTOMER_FIRSTNAME) & ";"
                        'Last Name
                        aulstMdata(j).des2 &= righe(ASANETFILEFIELD.CUSTOMER_LASTNAME) & ";"
                        'Address
                        aulstMdata(j).des2 &= righe(ASANETFILEFIELD.CUSTOMER_ADDRESS) & ";"
                        'City
                        aulstMdata(j).des2 &= righe(ASANETFILEFIELD.CUSTOMER_CITY) & ";"
                        'Zip
                        aulstMdata(j).des2 &= righe(ASANETFILEFIELD.CUSTOMER_ZIP) & ";"
                        'Tel
                        aulstMdata(j).des2 &= righe(ASANETFILEFIELD.CUSTOMER_TEL) & ";"
                        'Vin
                        aulstMdata(j).des2 &= righe(ASANETFILEFIELD.VIN) & ";"
                        'Type
                        aulstMdata(j).des2 &= righe(ASANETFILEFIELD.TYPE) & ";"
                        'kba 1
                        aulstMdata(j).des2 &= righe(ASANETFILEFIELD.KBA1) & ";"
                        'kba 23
                        aulstMdata(j).des2 &= righe(ASANETFILEFIELD.KBA23)
                        ' At this point des2 holds 11 values joined by ";" with no trailing
                        ' separator, in ASANET_OTHERDATA order.
                        j += 1
                    End If
                End If
            End If
        Next
        'No active order (grigia)
        For k = 0 To rowindex - 1
            If righe1(k) <> "" Then
                righe = righe1(k).Split(";")
                If righe.Length >= ASANETFILEFIELD.last Then 'campi minimi obbligatori
                    ' Catches every state except the exact "New", for example "Active", "Finished"
                    ' or "Aborted".
                    If righe(ASANETFILEFIELD.ORDERSTATE) <> "New" Then
                        ReDim Preserve aulstMdata(j)
                        aulstMdata(j).des = righe(ASANETFILEFIELD.TARGA)
                        aulstMdata(j).intdat = 0
                        aulstMdata(j).app = FormatOrder(righe(ASANETFILEFIELD.ORDERSTATE))
                        aulstMdata(j).itemtype = LSTITEM.NOACTIVE_SUPPLEMENTARE

                        aulstMdata(j).des1 = righe(ASANETFILEFIELD.MARCA) & vbLf & righe(ASANETFILEFIELD.MODELLO)
                        aulstMdata(j).dat = righe(ASANETFILEFIELD.DATA)
                        'Ordine + rozzetta
                        aulstMdata(j).dat1 = righe(ASANETFILEFIELD.ORDINE) & "/" & righe(ASANETFILEFIELD.POSITION)
                        'Km
                        aulstMdata(j).dat2 = righe(ASANETFILEFIELD.KM)
                        'Dati cliente Asanet
                        'Title
                        aulstMdata(j).des2 = righe(ASANETFILEFIELD.CUSTOMER_TITLE) & ";"
                        'Name
                        aulstMdata(j).des2 &= righe(ASANETFILEFIELD.CUSTOMER_FIRSTNAME) & ";"
                        'Last Name
                        aulstMdata(j).des2 &= righe(ASANETFILEFIELD.CUSTOMER_LASTNAME) & ";"
                        'Address
                        aulstMdata(j).des2 &= righe(ASANETFILEFIELD.CUSTOMER_ADDRESS) & ";"
                        'City
                        aulstMdata(j).des2 &= righe(ASANETFILEFIELD.CUSTOMER_CITY) & ";"
                        'Zip
                        aulstMdata(j).des2 &= righe(ASANETFILEFIELD.CUSTOMER_ZIP) & ";"
                        'Tel
                        aulstMdata(j).des2 &= righe(ASANETFILEFIELD.CUSTOMER_TEL) & ";"
                        'Vin
                        aulstMdata(j).des2 &= righe(ASANETFILEFIELD.VIN) & ";"
                        'Type
                        aulstMdata(j).des2 &= righe(ASANETFILEFIELD.TYPE) & ";"
                        'kba 1
                        aulstMdata(j).des2 &= righe(ASANETFILEFIELD.KBA1) & ";"
                        'kba 23
                        aulstMdata(j).des2 &= righe(ASANETFILEFIELD.KBA23)
                        j += 1
                    End If
                End If
            End If
        Next

        ' j stays at 0 when every line is empty, too short, or both.
        If j = 0 Then Setup_Asanet_ListBox = False : Exit Function
        'primo elemento selezionato
        idselect = 0
        'riempio i dati della listbox
        If aulstMdata.Length > 0 Then
            lstM.ItemsAdd(aulstMdata)
        End If

        Setup_Asanet_ListBox = True
    End Function


    ''' <summary>
    ''' Builds a new three-column list control each time it is called, and adds it to fMain hidden.
    ''' LAYOUT shows it after it has been filled.
    ''' </summary>
    Public Sub Draw_listBox_init()
        lstM = New clsLstMobile
        With lstM
            .Triplo = True
            .BackColor = Color.White
            .ColFrame = Color.Black
            .Font = New Font("Arial", 11.0!, FontStyle.Bold)
            .FontMini = New Font("Courier New", 8.0!, FontStyle.Regular)
            .ForeColor = Color.Black
            .Grid = True
            .HeightItem = 26
            .LeftTextItem = 1
            .Location = New System.Drawing.Point(2, 65)
            .Name = "lstM"
            .ScrollVerticalVisible = True
            .SelectedIndex = -1
            ' Clear_listBox restores this size.
            .Size = New System.Drawing.Size(315, 140)
            .Text = ""
            .TopTextItem = 0
            .TriploWidth1 = 187
            .TriploWidth2 = 75
            .TriploBackcolor2 = Color.White
            .ForeColor = Color.Black
            .TriploForecolor2 = Color.Blue
            .TriploFont2 = New System.Drawing.Font("Courier New", 8.0!, FontStyle.Regular)
            .TriploFont3 = New System.Drawing.Font("Courier New", 7.0!, FontStyle.Bold)
            .StandardTextAlignHor = StringAlignment.Near
            'fine dati item lista


            .Visible = False
        End With
        fMain.Controls.Add(lstM)
    End Sub

    ''' <summary>
    ''' Empties the list once per redraw. The guard flag is cleared only by LAYOUT after the list
    ''' has been shown again.
    ''' </summary>
    Public Sub Clear_listBox()
        'EVITO DOPPIA CHIAMATA
        If blnListBoxDrawing = True Then Exit Sub
        blnListBoxDrawing = True
        lstM.ItemsClear()
        lstM.Width = 315 : lstM.Height = 140
    End Sub
    ''' <summary>
    ''' Maps an order state to a short label, ignoring case. For example, "Interrupted" becomes
    ''' "Interr". Any state not in the list returns Nothing.
    ''' </summary>
    Private Function FormatOrder(ByVal order_string As String) As String
        Dim ris As String = Nothing
        Dim appo As String = order_string.ToLower.Substring(0)
        Select Case appo
            Case "new"
                ris = "NEW"
            Case "unfinished"
                ris = "Unfinish"
            Case "active"
                ris = "Active"
            Case "finished"
                ris = "Finish"
            Case "interrupted"
                ris = "Interr"
            Case "terminated"
                ris = "Term"
            Case "aborted"
                ris = "Abort"
        End Select
        Return ris
    End Function
    ''' <summary>
    ''' Resets the procedure flag and every AsanetRunningService field except type, so nothing from
    ''' a previous selection carries over.
    ''' </summary>
    Private Sub Clear_DatiAsanet()
        gblnAsanetProcedure = False
        AsanetRunningService.ordine = ""
        AsanetRunningService.targa = ""
        AsanetRunningService.marca = ""
        AsanetRunningService.km = ""
        AsanetRunningService.other_data = ""
        AsanetRunningService.ora_inizio_test = ""
        AsanetRunningService.ora_fine_test = ""
    End Sub
End Module

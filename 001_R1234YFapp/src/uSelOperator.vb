' Lets the user pick, create or delete an operator, and stores the chosen one in gstrOperatore.
' uSelOperatore_Automa is a state machine driven by repeated calls. CtlSetup builds the controls,
' and GetOperators loads Operator.csv into aulstMdata and lstM, with entry 0 fixed as "new
' operator". USERINPUT handles ESC, OK and the F7 delete key; a delete waits in MSGBOX_WAITUSER
' for confirmation, rewrites the file without the chosen operator, and restarts at init to reload
' the list. List indexes and aulstMdata indexes must stay aligned, because selection and deletion
' read aulstMdata by the list's SelectedIndex.
Option Explicit On
Imports System.IO

Module uSelOperator
#Region "Automa"
    Private Enum STS
        init = 0
        LAYOUT = 1
        USERINPUT = 2
        MSGBOX_WAITUSER = 3
        done = 4
    End Enum
    Private Enum CTL
        LBLTITLE = 0
        BTNESC = 1
        BTNOK = 2
        last = 3
    End Enum
    ''' <summary>
    ''' Current state of the machine, kept between calls; it is set to -1 after done.
    ''' </summary>
    Private intSts As STS

#End Region
#Region "Layout - controlli"
    ''' <summary>
    ''' Created in CtlSetup and disposed in done, outside gCtl.
    ''' </summary>
    Private lstM As clsLstMobile
    ''' <summary>
    ''' Parallel to the list entries: slot 0 is the "new operator" entry, and slot n holds the data
    ''' for list row n.
    ''' </summary>
    Private aulstMdata() As UDT_LSTCOLITEM
#End Region
    '
    Private Function CtlSetup() As Integer
        Dim i As Integer
        '
        app_InitCtls(CTL.last - 1)
        '
        i = CTL.LBLTITLE
        gCtl.Ctl(i).Text = lng_Gets(IDS.Select_operator)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.MSG, 10, 38, , 35, BTNHORMAP.last, CODCOLOR.BLUE, , , ContentAlignment.TopRight)
        '
        i = CTL.BTNESC
        gCtl.Ctl(i).Text = lng_Gets(IDS.Esc)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.BTNH, , , , , BTNHORMAP.ESC, CODCOLOR.BLACK, , , ContentAlignment.TopRight)
        '
        i = CTL.BTNOK
        gCtl.Ctl(i).Text = lng_Gets(IDS.Ok)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.BTNH, , , , , BTNHORMAP.OK, CODCOLOR.BLACK, , , ContentAlignment.TopRight)
        '
        lstM = New clsLstMobile
        With lstM
            .Triplo = True
            .BackColor = Color.White
            .ColFrame = Color.White
            .Font = New Font(gstrFontUsed, 10, FontStyle.Bold)
            .FontMini = New Font(gstrFontUsed, 10, FontStyle.Bold)
            .ForeColor = Color.Black
            .Grid = True
            .HeightItem = 26
            .LeftTextItem = 1
            .Location = New Point(5, 65)
            .Name = "lstM"
            .ScrollVerticalVisible = True
            .SelectedIndex = -1
            .Size = New Size(310, 140)
            .Text = ""
            .TopTextItem = 0
            .TriploWidth1 = 210
            .TriploBackcolor2 = Color.White
            .ForeColor = Color.Black
            .TriploForecolor2 = Color.Blue
            .TriploFont2 = New Font(gstrFontUsed, 10, FontStyle.Bold)
            .TriploFont3 = New Font(gstrFontUsed, 10, FontStyle.Bold)
            .StandardTextAlignHor = StringAlignment.Near
            ' Kept hidden until GetOperators has filled it.
            .Visible = False
        End With
        '
        '
        With fMain
            .SuspendLayout()
            .Controls.Add(lstM)
            ' Adds LBLTITLE, BTNESC and BTNOK to the form, in that order.
            For i = 0 To CTL.last - 1
                gCtl.Ctl(i).ctl.Visible = True
                .Controls.Add(gCtl.Ctl(i).ctl)
            Next
            .ResumeLayout(False)
        End With
        '
    End Function
    '
    Public Sub uSelOperatore_Automa(Optional intMode As Integer = uAutoma.AUTOMAMODE.iNormal, Optional intParam As Integer = -1, Optional intOption As Integer = -1)
        ' Starts at -2, which no state uses, so the first state of each entry is logged; done
        ' resets it.
        Static sintSTSold As Integer = -2
        Dim intMSGBOX As Integer = -1
        Dim sintMSGBOX As IOMSG = -1
        Dim sintMSGBOXOPTION As Integer = -1
        Dim sPag As PAG = PAG.init
        Dim bRefresh As Boolean
        Dim i As Integer
        Dim strMsg As String
        '
        'gestione input
        If intMode = uAutoma.AUTOMAMODE.iINIT Then '1
            intSts = STS.init
        End If
        If intMode = uAutoma.AUTOMAMODE.iSETSTS Then '2
            intSts = CType(intParam, STS)
        End If
        If intMode = uAutoma.AUTOMAMODE.iMSGBOX Then '3
            intMSGBOX = intParam
        End If
        If intMode = uAutoma.AUTOMAMODE.iMSGBOXOPTION Then '4
            sintMSGBOX = intParam
            sintMSGBOXOPTION = intOption
        End If

        'loop automa
NextStep:
        bRefresh = False
        Application.DoEvents() '?? aggiunta anche qui 08/09/2023

        If intSts <> sintSTSold Then '11
            sintSTSold = intSts
            io_DebugString("   #app STS: " & intSts.ToString, False)
        End If
        Select Case intSts '11
        ' E' stato chiamato da UIN (pagina SelOperator)
        ' Si seleziona un operatore
            '
            '**** INIT
            '
            Case STS.init '12
                app_TogliControlli(fMain, False)


                '
                bRefresh = True
                intSts = STS.LAYOUT
                '
                '
                '
                '**** LAYOUT
                '
            Case STS.LAYOUT '12
                '
                '----carica e setup controlli
                CtlSetup()
                '
                '
                gblnOnChangePag = False
                If GetOperators() = True Then
                    lstM.Visible = True
                    ' Selects row 0, the "new operator" entry, and scrolls it into view, so a bare
                    ' OK opens the new-operator page.
                    lstM.SelectedIndex = 0
                    lstM.ItemVisible(lstM.SelectedIndex)
                    lstM.Focus()
                    intSts = STS.USERINPUT
                Else
                    app_MsgBox(True, MSGBOXTYP.ALARM, lng_Gets(IDS.Item_non_disponibile), 2000)
                    bRefresh = True
                    intSts = STS.done
                    '
                    sPag = app_GotoPag(PAG.STBY)
                End If
                '
                '**** USER INPUT
                '
            Case STS.USERINPUT '12
                If intMSGBOX > -1 Then  '13
                    ' A visible message box is closed by the first press, and that press is
                    ' otherwise ignored.
                    If gblnMsgBoxView Then app_MsgBox(False, MSGBOXTYP.INFO, "", -1) : Exit Sub
                    'calcolo messaggio
                    Select Case intMSGBOX
                        '
                        '***** ESC
                        '
                        Case CTL.BTNESC '14
                            bRefresh = True
                            intSts = STS.done
                            sPag = app_GotoPag(PAG.STBY)
                            '
                            '***** KEYPRESS
                            '
                        Case Keys.F7 '14
                            'leggo state selezionato
                            i = lstM.SelectedIndex
                            ' Row 0 is not a stored operator, so F7 on it does nothing and the
                            ' machine stays in USERINPUT.
                            If i > 0 Then
                                strMsg = lng_Gets(IDS.Press_OK_to_delete_item) & vbLf & lng_Gets(IDS.Press_ESC_to_Quit)
                                app_MsgBox(True, MSGBOXTYP.ALARM, strMsg)
                                intSts = STS.MSGBOX_WAITUSER
                            End If
                        Case CTL.BTNOK
                            i = lstM.SelectedIndex
                            ' Row 0 leads to NEWOPERATOR. Any other row stores "des (app)", for
                            ' example "A B (C)", and returns to gPagReturn.
                            If i = 0 Then
                                sPag = app_GotoPag(PAG.NEWOPERATOR)
                            Else
                                gstrOperatore = aulstMdata(i).des & " (" & aulstMdata(i).app & ")"
                                sPag = app_GotoPag(gPagReturn)
                            End If
                            bRefresh = True
                            intSts = STS.done
                    End Select
                End If
                '
            Case STS.MSGBOX_WAITUSER
                ' Accepts only indexes of this page's controls whose control is still visible, so
                ' presses on the hidden buttons are ignored.
                If intMSGBOX > -1 And intMSGBOX < CTL.last Then 'userChoice '13
                    If gCtl.Ctl(intMSGBOX).ctl.Visible = True Then
                        'togli msgbox
                        If gblnMsgBoxView Then app_MsgBox(False, MSGBOXTYP.INFO, "", -1)
                        ' Both buttons are hidden while the choice is handled. ESC shows them
                        ' again, and OK rebuilds them through init.
                        gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                        gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                        'calcolo messaggio
                        Select Case intMSGBOX
                            Case CTL.BTNOK
                                'elimino l'operatore selezionato dal file
                                Dim aulstRaw() As String = Nothing

                                If IO.File.Exists(App.strPath & "Operator.csv") = True Then
                                    app_ReadTextFileInLines(App.strPath & "Operator.csv", aulstRaw)
                                    ' The whole file is read into memory first, then deleted and
                                    ' recreated, so every surviving line must be written back from
                                    ' aulstRaw.
                                    If IO.File.Exists(App.strPath & "Operator.csv") Then IO.File.Delete(App.strPath & "Operator.csv") : Application.DoEvents()
                                    Dim sw As StreamWriter = IO.File.CreateText(App.strPath & "Operator.csv")
                                    Try
                                        Dim indexT As Integer = lstM.SelectedIndex
                                        ' Rebuilt in the same "des;app" form used for each file
                                        ' line below, so a selected "A B" with app "" becomes "A
                                        ' B;".
                                        Dim stritemT As String = aulstMdata(indexT).des & ";" & aulstMdata(indexT).app
                                        For i = 0 To aulstRaw.Length - 1
                                            Dim itemss() As String = aulstRaw(i).Split(";")
                                            If itemss.Length >= 2 Then
                                                ' A raw line "A;B" becomes "A B;" and matches the
                                                ' example above. Every matching line is dropped,
                                                ' duplicates included, and lines with fewer than two
                                                ' fields are not written back.
                                                Dim stritem As String = itemss(0) & " " & itemss(1) & ";" & If(itemss.Length > 2, itemss(2), "")
                                                If stritem <> stritemT Then sw.WriteLine(aulstRaw(i))       ' non inserisco nella lista quello che elimino
                                            End If
                                        Next
                                    Finally
                                        ' Closes the writer even if a line throws, so the new file
                                        ' is not left open.
                                        sw.Close()
                                    End Try
                                End If

                                bRefresh = True
                                ' Going back to init clears the form and reloads the list from the
                                ' rewritten file.
                                intSts = STS.init
                            Case CTL.BTNESC
                                ' Cancelling restores both buttons and leaves the list and the
                                ' file unchanged.
                                gCtl.Ctl(CTL.BTNOK).ctl.Visible = True
                                gCtl.Ctl(CTL.BTNESC).ctl.Visible = True
                                bRefresh = True
                                intSts = STS.USERINPUT
                        End Select
                    End If
                End If
                '
                '**** DONE
                '
            Case STS.done '12
                ' The list is not part of gCtl, so it is removed and disposed here on its own.
                fMain.Controls.Remove(lstM)
                lstM.Dispose()
                bRefresh = False
                If gblnMsgBoxView Then app_MsgBox(False, MSGBOXTYP.INFO, "", -1) 'pulisco eventuali msgbox che non sono stati visibili
                If gblnPrgBarView Then app_ProgressBar(False, PROGRESSTYP.SETUP, 0, 100) 'pulisco eventuali progress bar che non sono stati visibili
                ' The state is cleared before app_StartPag hands control to the next page.
                intSts = -1

                sintSTSold = -2
                app_StartPag(gPag, , sPag)
                '
                '***********************
                '* ESCE DA AUTOMA GENERAZIONE
                '***********************
                '
        End Select
        '
        '
        'integrazione automa
        If bRefresh Then
            intMSGBOX = -1
            GoTo NextStep
        End If
    End Sub
    ''' <summary>
    ''' Fills aulstMdata and lstM from Operator.csv. A missing or empty file leaves only the "new
    ''' operator" entry.
    ''' </summary>
    Private Function GetOperators() As Boolean
        '
        ' Carica Elenco Operatori
        '
        Dim i As Integer
        Dim j As Integer
        Dim lngRead As Integer
        Dim astrRaw() As String = Nothing
        '
        GetOperators = False
        lstM.ItemsClear()
        lngRead = 0
        If IO.File.Exists(App.strPath & "Operator.csv") = True Then lngRead = app_ReadTextFileInLines(App.strPath & "Operator.csv", astrRaw)
        ' Sizes the array to lngRead + 1 slots, one extra for the fixed entry 0.
        ReDim Preserve aulstMdata(lngRead)
        '
        '----carica app
        '
        i = 0
        aulstMdata(i).des = "+ " & lng_Gets(IDS.New_operator)
        aulstMdata(i).des1 = ""
        aulstMdata(i).app = ""

        If lngRead > 0 Then
            ' The file is read backwards, so its last line becomes row 1. With lines "A;B;C" and
            ' "D;E", row 1 is "D E" with app "" and intdat 1, and row 2 is "A B" with app "C" and
            ' intdat 0.
            For j = lngRead - 1 To 0 Step -1        ' reverse
                i = i + 1
                Dim itemss() As String = astrRaw(j).Split(";")
                ' A line with fewer than two fields still takes up a slot, but that slot is not
                ' filled here.
                If itemss.Length >= 2 Then
                    aulstMdata(i).itemtype = LSTITEM.STANDARD_SUPPLEMENTARE
                    aulstMdata(i).des = itemss(0) & " " & itemss(1)
                    aulstMdata(i).app = If(itemss.Length > 2, itemss(2), "")
                    ' intdat keeps the line's position in the file.
                    aulstMdata(i).intdat = j
                End If
            Next
        End If
        lstM.ItemsAdd(aulstMdata)
        '
        GetOperators = True
    End Function
End Module

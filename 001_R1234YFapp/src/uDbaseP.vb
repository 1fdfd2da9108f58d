''' <summary>
''' Runs one screen of a personal record database, where records are entered, picked for use or
''' deleted, with the mode chosen from the current page. uDbaseP_Automa is a state machine that
''' moves from init to LAYOUT to INPUTUSER to done. Each call either resets it, forces a state,
''' delivers a pressed control id, or passes a message, and it keeps stepping through states while a
''' state asks to run on. CtlSetup builds the labels, text fields, OK/Esc buttons and a hidden list
''' box. GetRecords fills that list and caches the raw ';'-separated records in astrRecords, which
''' the OK handler searches again to map a list item back to its record. The scratch variables i, j,
''' k, idx, str, bln and sng are module-wide and shared by both routines.
''' </summary>
Module uDbaseP
    '===============================================================================
    '   MODULO GESTIONE SCHERMATA DATABASE PERSONALE D20
    '===============================================================================

    '===============================================================================
    '   COSTANTI MODULO PRIVATE
    '===============================================================================
    Const LAY_YBASE As Integer = 50
    ''' <summary>
    ''' With LAY_YBASE and LAY_NUMxCOL this fixes the row step in CtlSetup: (180 - 50) \ 5 = 26
    ''' pixels.
    ''' </summary>
    Const LAY_YBOTTOM As Integer = 180
    ''' <summary>
    ''' Number of label/text rows stacked vertically, one for each record field.
    ''' </summary>
    Const LAY_NUMxCOL As Integer = 5
    ''' <summary>
    ''' X of the description labels; they are 120 wide, so they end at 123, just left of the input
    ''' column.
    ''' </summary>
    Const LAY_CTLDX As Integer = 3

    ''' <summary>
    ''' X of the input fields; each is 170 wide and shares its row's y with its label.
    ''' </summary>
    Const LAY_CTLX As Integer = 130
    ''' <summary>
    ''' Values are indices into gCtl.Ctl and must stay in this order: CtlSetup adds every control
    ''' from 0 through BTNOK, INSERT mode shows 0 through TXTNOTE, and pressed ids are matched
    ''' against BTNESC and BTNOK.
    ''' </summary>
    Private Enum CTL
        LBLMARCADES     '0: label descrizione
        TXTMARCA        '1: text 
        LBLMODELLODES   '2: label descrizione
        TXTMODELLO      '3: text 
        LBLOLIODES      '4: label descrizione
        TXTOLIO         '5: text
        LBLCARICADES    '6: label descrizione
        TXTCARICA       '7: text 
        LBLNOTEDES      '8: label descrizione
        TXTNOTE         '9: text 
        BTNESC          '10: bottone esc
        BTNOK           '11: bottone OK
        last
    End Enum

    ''' <summary>
    ''' Slot positions in astrRecord and the order in which fields are joined for saving. CARICA
    ''' comes before OLIO here, while on screen the oil row comes first.
    ''' </summary>
    Private Enum FIELDDBP
        MARCA = 0
        MODELLO = 1
        CARICA = 2
        OLIO = 3
        NOTE = 4
        last
    End Enum


    '===============================================================================
    '   VARIABILI MODULO PRIVATE
    '===============================================================================
    Private intSts As STS
    ''' <summary>
    ''' Set in LAYOUT from gPag and read again when OK is pressed, so it must survive between calls.
    ''' </summary>
    Private idMode As MODE

    ''' <summary>
    ''' Shared scratch values. In the OK handler, i first holds the selected list index and is then
    ''' reused as the search counter, so the item's key must be read before the loop starts.
    ''' </summary>
    Private str As String
    Private bln As Boolean
    Private i As Integer
    Private sng As Single
    Private idx As Integer
    Private j As Integer
    Private k As Integer

    'x gestione array records e struttura record
    Private astrRecord(4) As String
    ''' <summary>
    ''' One raw record string per entry, as returned by app_DBpGetRecords in GetRecords. Field 0
    ''' must be the integer key that the list items carry.
    ''' </summary>
    Private astrRecords() As String = Nothing
    ''' <summary>
    ''' Holds the split fields of the record being examined during a search or a copy.
    ''' </summary>
    Private astrApp() As String = Nothing

    ''' <summary>
    ''' INSERT is the default value, 0, so it applies until gPag selects another mode.
    ''' </summary>
    Private Enum MODE
        INSERT
        SELECTION
        [DELETE]
    End Enum
    ''' <summary>
    ''' Normal order is init, LAYOUT, INPUTUSER, done; done then sets the state to -1, which matches
    ''' none of these.
    ''' </summary>
    Private Enum STS
        init
        LAYOUT
        INPUTUSER
        done
    End Enum

    '===============================================================================
    '   METODI PRIVATI DEL MODULO
    '===============================================================================
    Friend WithEvents lstLoghi As ListBox

    '*******************************************************************************
    ' DESCRIZIONE:
    ' crea layout controlli a seconda modalita richiesta
    '*******************************************************************************
    Private Function CtlSetup() As Integer

        Dim idx As Integer
        Dim dy As Integer
        Dim dypos As Integer
        Dim ybase As Integer
        ybase = LAY_YBASE
        ' Row y values are therefore 50, 76, 102, 128 and 154, five rows inside the 50 to 180
        ' band.
        dy = (LAY_YBOTTOM - ybase) \ LAY_NUMxCOL

        'INIT CONTROLLI utente
        app_InitCtls(CTL.BTNOK)

        '=======================================================================
        'CREA CONTROLLI 
        '=======================================================================
        dypos = ybase

        ' Each row passes a DES label at LAY_CTLDX and then an INPUTUSER field at LAY_CTLX with
        ' the same dypos, which keeps label and field aligned.
        idx = CTL.LBLMARCADES
        gCtl.Ctl(idx).Text = lng_Gets(IDS.Marca)
        app_LayoutAndSetCtl(idx, CTLLAYOUTTYPE.DES, LAY_CTLDX, dypos, _
            120, , BTNHORMAP.last, CODCOLOR.BLACK)

        idx = CTL.TXTMARCA
        gCtl.Ctl(idx).Text = ""
        app_LayoutAndSetCtl(idx, CTLLAYOUTTYPE.INPUTUSER, LAY_CTLX, dypos, _
           170, , BTNHORMAP.last, CODCOLOR.BLACK)

        dypos += dy
        idx = CTL.LBLMODELLODES
        gCtl.Ctl(idx).Text = lng_Gets(IDS.Modello)
        app_LayoutAndSetCtl(idx, CTLLAYOUTTYPE.DES, LAY_CTLDX, dypos, _
            120, , BTNHORMAP.last, CODCOLOR.BLACK)
        idx = CTL.TXTMODELLO
        gCtl.Ctl(idx).Text = ""
        app_LayoutAndSetCtl(idx, CTLLAYOUTTYPE.INPUTUSER, LAY_CTLX, dypos, _
           170, , BTNHORMAP.last, CODCOLOR.BLACK)

        dypos += dy
        ' Literal indices 4 to 9 are the same as CTL.LBLOLIODES to CTL.TXTNOTE, so renumbering CTL
        ' would also require changing these.
        idx = 4
        gCtl.Ctl(idx).Text = lng_Gets(IDS.Olio)
        app_LayoutAndSetCtl(idx, CTLLAYOUTTYPE.DES, LAY_CTLDX, dypos, _
            120, , BTNHORMAP.last, CODCOLOR.BLACK)
        idx = 5
        gCtl.Ctl(idx).Text = ""
        app_LayoutAndSetCtl(idx, CTLLAYOUTTYPE.INPUTUSER, LAY_CTLX, dypos, _
           170, , BTNHORMAP.last, CODCOLOR.BLACK)
        ' The cast assumes the oil field's control is a clsEditMobile; the Numeric flag is set on
        ' it after layout.
        CType(gCtl.Ctl(CTL.TXTOLIO).ctl, clsEditMobile).Numeric = True

        dypos += dy
        idx = 6
        gCtl.Ctl(idx).Text = lng_Gets(IDS.Refrigerante)
        app_LayoutAndSetCtl(idx, CTLLAYOUTTYPE.DES, LAY_CTLDX, dypos, _
            120, , BTNHORMAP.last, CODCOLOR.BLACK)
        idx = 7
        gCtl.Ctl(idx).Text = ""
        app_LayoutAndSetCtl(idx, CTLLAYOUTTYPE.INPUTUSER, LAY_CTLX, dypos, _
           170, , BTNHORMAP.last, CODCOLOR.BLACK)
        ' Charge field gets the same Numeric flag. The insert check below still parses its text
        ' before it tests the range.
        CType(gCtl.Ctl(CTL.TXTCARICA).ctl, clsEditMobile).Numeric = True

        dypos += dy
        idx = 8
        gCtl.Ctl(idx).Text = lng_Gets(IDS.Note)
        app_LayoutAndSetCtl(idx, CTLLAYOUTTYPE.DES, LAY_CTLDX, dypos, _
            120, , BTNHORMAP.last, CODCOLOR.BLACK)
        idx = 9
        gCtl.Ctl(idx).Text = ""
        app_LayoutAndSetCtl(idx, CTLLAYOUTTYPE.INPUTUSER, LAY_CTLX, dypos, _
           170, , BTNHORMAP.last, CODCOLOR.BLACK)


        '=======================================================================
        '   bottoni standard
        '=======================================================================
        'bottone OK
        idx = CTL.BTNOK
        ' No position is passed for the buttons; their placement is chosen by the BTNHORMAP value
        ' instead.
        gCtl.Ctl(idx).Text = lng_Gets(IDS.Ok)
        app_LayoutAndSetCtl(idx, CTLLAYOUTTYPE.BTNH, , , , , _
                    BTNHORMAP.OK, CODCOLOR.BLACK)

        'bottone esc
        idx = CTL.BTNESC
        gCtl.Ctl(idx).Text = lng_Gets(IDS.Esc)
        app_LayoutAndSetCtl(idx, CTLLAYOUTTYPE.BTNH, , , , , _
                    BTNHORMAP.ESC, CODCOLOR.BLACK)


        '=======================================================================
        '   elenco loghi
        '=======================================================================
        lstLoghi = New ListBox
        ' A new list is built on every layout, starts hidden, and is shown only in selection and
        ' delete modes.
        With lstLoghi
            .Font = New Font(gstrFontUsed, 10, FontStyle.Bold)
            .ForeColor = gColBackground
            .BackColor = SystemColors.Window ' CE's list default; Mono's would take the form's black
            .Location = New Point(16, 65)
            .Name = "lstLoghi"
            .Size = New Size(293, 140)
            .TabIndex = 0
            .DisplayMember = "Display"
            .ValueMember = "Value"
            .Visible = False
        End With


        '=======================================================================
        '   aggiunge controlli
        '=======================================================================
        With fMain
            ' Layout is suspended while all controls are added, then resumed without forcing an
            ' immediate layout pass.
            .SuspendLayout()
            .Controls.Add(lstLoghi)
            ' Every control from 0 to BTNOK is added hidden; only the two buttons are shown here,
            ' and LAYOUT reveals the rest according to mode.
            For idx = 0 To CTL.BTNOK
                gCtl.Ctl(idx).ctl.Visible = False
                .Controls.Add(gCtl.Ctl(idx).ctl)
            Next
            gCtl.Ctl(CTL.BTNESC).ctl.Visible = True
            gCtl.Ctl(CTL.BTNOK).ctl.Visible = True
            .ResumeLayout(False)
        End With

    End Function

    '===============================================================================
    '   METODI PUBBLICI
    '===============================================================================
    Public Sub uDbaseP_Automa(Optional ByVal intMode As Integer = 0, _
                              Optional ByVal intParam As Integer = -1, _
                              Optional ByVal intOption As Integer = -1)

        ' Remembers the last state that was logged. The start value -2 differs from every STS
        ' value, so the first state is always logged, and done sets it back to -2.
        Static _sts As Integer = -2

        Dim blnRun As Boolean
        ' Page result is passed to app_StartPag when the screen reaches done.
        Dim intPagreturn As PAG = PAG.init

        Dim idTasto As Integer = -1
        Dim idMsg As IOMSG = -1
        Dim intOption1 As Integer = -1


        '-----------------------------------------------------------------------
        'set parametri
        If intMode = 1 Then
            ' Mode 1 restarts the screen from init; mode 0 keeps whatever state is current.
            intSts = STS.init
        End If
        If intMode = 2 Then
            ' Mode 2 forces the given state number.
            intSts = intParam
        End If
        If intMode = 3 Then
            ' Mode 3 delivers a pressed control id, which only INPUTUSER acts on.
            idTasto = intParam
        End If
        If intMode = 4 Then
            ' Mode 4 carries a message id, which is logged just below.
            idMsg = intParam
            intOption1 = intOption
        End If
        If idMsg > -1 Then io_DebugString("     !app MSG: " & idMsg.ToString)


        'ciclo automa
        Do While True
            ' Each pass defaults to stopping; a state sets blnRun to run the loop again in the
            ' same call.
            blnRun = False
            ' The state is logged only when it changes, not on every pass.
            If intSts <> _sts Then
                _sts = intSts
                io_DebugString("   #app STS: " & intSts.ToString)
            End If
            Select Case intSts
                Case STS.init
                    ' Existing controls are cleared, then LAYOUT runs at once in the same call.
                    app_TogliControlli(fMain)

                    blnRun = True
                    intSts = STS.LAYOUT


                    '---------------------------------------------------------------
                Case STS.LAYOUT
                    CtlSetup()

                    ' Only pages D21, D22 and D23 set the mode; any other page keeps idMode from
                    ' the previous run.
                    gblnOnChangePag = False
                    Select Case gPag
                        Case PAG.D21 : idMode = MODE.SELECTION
                        Case PAG.D22 : idMode = MODE.INSERT
                        Case PAG.D23 : idMode = MODE.DELETE
                    End Select

                    Select Case idMode
                        Case MODE.INSERT
                            ' Shows the five labels and five text fields, which CtlSetup left
                            ' hidden.
                            For i = 0 To CTL.TXTNOTE
                                gCtl.Ctl(i).ctl.Visible = True
                            Next
                            gMultiEdit = True
                            gCtl.Ctl(CTL.TXTMARCA).ctl.Focus()

                        Case MODE.SELECTION, MODE.DELETE
                            ' First item is selected only if the read succeeded; the list is shown
                            ' either way.
                            bln = GetRecords()
                            If bln Then lstLoghi.SelectedIndex = 0
                            lstLoghi.Visible = True
                            lstLoghi.Focus()

                    End Select

                    blnRun = True
                    ' Entering INPUTUSER through blnRun clears idTasto first, so this pass does
                    ' nothing and the call returns; keys arrive in later mode 3 calls.
                    intSts = STS.INPUTUSER


                    '---------------------------------------------------------------
                Case STS.INPUTUSER
                    ' Only a key from a mode 3 call is processed; -1 means there is nothing to do.
                    If idTasto > -1 Then
                        Select Case idTasto
                            Case CTL.BTNESC     '--annulla-----------------------
                                blnRun = True
                                intSts = STS.done
                                ' Esc discards input and goes back to the previous page, gPagp.
                                intPagreturn = app_GotoPag(gPagp)

                            Case CTL.BTNOK      '--conferma---------------------

                                Select Case idMode
                                    Case MODE.SELECTION
                                        i = lstLoghi.SelectedIndex
                                        If i > -1 Then
                                            With CType(lstLoghi.Items(i), UDT_LST)
                                                ' .val is the integer key from field 0, set by
                                                ' GetRecords.
                                                idx = .val

                                                '--ricerca indice del record selezionato
                                                k = -1
                                                ' Linear search for the first record whose field 0
                                                ' is numeric and equals the key; non-numeric keys
                                                ' are skipped. For example, with records "7;…" and
                                                ' "12;…" and key 12, k becomes 1.
                                                For i = 0 To astrRecords.Length - 1
                                                    astrApp = astrRecords(i).Split(";"c)
                                                    If app_IsNumericString(astrApp(0)) Then
                                                        j = CInt(astrApp(0))
                                                        If j = idx Then
                                                            k = i
                                                            Exit For
                                                        End If
                                                    End If
                                                Next

                                                '--se trovato setta parmetri variabili logiche modello
                                                If k > -1 Then
                                                    ' Resets the customer fields, then copies record
                                                    ' fields 1, 2 and 3 into gastrCliente slots 1, 2 and
                                                    ' 6. Fields 4 and 5 are copied only for the two
                                                    ' named configurations.
                                                    app_InitCliente()
                                                    astrApp = astrRecords(k).Split(";"c)
                                                    gastrCliente(1) = astrApp(1)
                                                    gastrCliente(2) = astrApp(2)
                                                    gastrCliente(6) = astrApp(3)
                                                    If gUnitConfiguration = UNITCONFIGRATION.TESLA Or gUnitConfiguration = UNITCONFIGRATION.OPEL_VAUXHALL Then
                                                        gastrCliente(4) = astrApp(4)
                                                        gastrCliente(5) = astrApp(5)
                                                    End If
                                                    ' Marks the personal database as the source of the
                                                    ' current selection, replacing an auto-database
                                                    ' choice.
                                                    gblnDbPersonalSelected = True
                                                    gblnDbAutoSelected = False
                                                    app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.Modello_Selezionato), 1500)

                                                    blnRun = True
                                                    intSts = STS.done
                                                    intPagreturn = app_GotoPag(gPagp)
                                                    ' If a browse request is pending with a return page
                                                    ' set, navigation goes there instead of gPagp. The
                                                    ' request is cleared only when that page is STBY.
                                                    If gblnBrowseDbRequest = True Then
                                                        If gPagReturn <> PAG.init Then
                                                            intPagreturn = app_GotoPag(gPagReturn)
                                                            If gPagReturn = PAG.STBY Then
                                                                gblnBrowseDbRequest = False
                                                                gPagReturn = PAG.init
                                                            End If
                                                        End If
                                                    End If

                                                Else
                                                    app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.Dati_non_disponibili), 1500)
                                                End If
                                            End With
                                        End If

                                    ' Uses the same key search as selection; a hit deletes by key
                                    ' and stays in INPUTUSER so more items can be removed.
                                    Case MODE.DELETE
                                        i = lstLoghi.SelectedIndex
                                        If i > -1 Then
                                            With CType(lstLoghi.Items(i), UDT_LST)
                                                idx = .val

                                                '--ricerca indice del record selezionato
                                                k = -1
                                                For i = 0 To astrRecords.Length - 1
                                                    astrApp = astrRecords(i).Split(";"c)
                                                    If app_IsNumericString(astrApp(0)) Then
                                                        j = CInt(astrApp(0))
                                                        If j = idx Then
                                                            k = i
                                                            Exit For
                                                        End If
                                                    End If
                                                Next

                                                If k > -1 Then
                                                    i = app_DBpDeleteRecord(idx)
                                                    app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.Dato_eliminato), 1500)
                                                    ' Reloading keeps astrRecords and the list in step
                                                    ' with the database, so the next search sees the
                                                    ' deletion.
                                                    bln = GetRecords()

                                                Else
                                                    app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.Dati_non_disponibili), 1500)
                                                End If
                                            End With
                                        End If

                                    Case MODE.INSERT
                                        ' Make and model must be non-empty after trailing spaces
                                        ' are trimmed. The charge is range-checked only when it
                                        ' parses as numeric.
                                        bln = True
                                        i = CTL.TXTMARCA
                                        str = gCtl.Ctl(i).ctl.Text.TrimEnd(" "c)
                                        If str = "" Then bln = False

                                        If bln Then
                                            i = CTL.TXTMODELLO
                                            str = gCtl.Ctl(i).ctl.Text.TrimEnd(" "c)
                                            If str = "" Then bln = False
                                        End If
                                        If bln Then
                                            i = CTL.TXTCARICA
                                            str = gCtl.Ctl(i).ctl.Text.TrimEnd(" "c)
                                            If app_IsNumericString(str) Then
                                                sng = CSng(str)
                                                ' For example, 650 passes and 1200 or -5 fails,
                                                ' which keeps the user on the screen with an error
                                                ' message.
                                                If sng < 0 Or sng > 1000 Then
                                                    bln = False
                                                End If
                                            End If
                                        End If
                                        If bln Then
                                            blnRun = True
                                            intSts = STS.done
                                            intPagreturn = app_GotoPag(gPagp)

                                            '--costruisce stringa da salvare su db
                                            astrRecord(FIELDDBP.MARCA) = gCtl.Ctl(CTL.TXTMARCA).ctl.Text.TrimEnd(" "c).Replace(";"c, ","c)
                                            astrRecord(FIELDDBP.MODELLO) = gCtl.Ctl(CTL.TXTMODELLO).ctl.Text.TrimEnd(" "c).Replace(";"c, ","c)
                                            ' Numeric fields are saved as typed, without the ';'
                                            ' to ',' replacement used for the text fields.
                                            astrRecord(FIELDDBP.CARICA) = gCtl.Ctl(CTL.TXTCARICA).ctl.Text.TrimEnd(" "c)
                                            astrRecord(FIELDDBP.OLIO) = gCtl.Ctl(CTL.TXTOLIO).ctl.Text.TrimEnd(" "c)
                                            astrRecord(FIELDDBP.NOTE) = gCtl.Ctl(CTL.TXTNOTE).ctl.Text.TrimEnd(" "c).Replace(";"c, ","c)
                                            ' Fields are joined with ';' in FIELDDBP order, for
                                            ' example "Make;Model;650;120;note". A ';' typed in
                                            ' a text field is stored as ',', as it would become an
                                            ' extra separator when the record is split.
                                            str = astrRecord(FIELDDBP.MARCA) & ";" & _
                                                  astrRecord(FIELDDBP.MODELLO) & ";" & _
                                                  astrRecord(FIELDDBP.CARICA) & ";" & _
                                                  astrRecord(FIELDDBP.OLIO) & ";" & _
                                                  astrRecord(FIELDDBP.NOTE)
                                            '-- salva su db personale
                                            i = app_DBpInsertRecord(str)

                                            '-- gestione stati successivi
                                            blnRun = True
                                            ' Leaves the screen for gPagp once the record has been
                                            ' saved.
                                            intSts = STS.done
                                            intPagreturn = app_GotoPag(gPagp)

                                        Else
                                            ' On failure the state stays INPUTUSER, so the typed
                                            ' values remain for correction.
                                            app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.Dati_errati), 2000)
                                        End If

                                End Select
                        End Select
                    End If


                    '---------------------------------------------------------------
                Case STS.done
                    ' The list and its font are released. The font is taken before Dispose so that
                    ' it can be disposed afterwards.
                    blnRun = False
                    fMain.Controls.Remove(lstLoghi)
                    Dim fntLst As Font = lstLoghi.Font
                    lstLoghi.Dispose()
                    fntLst.Dispose()
                    ' Closes any message box or progress bar still shown by this screen.
                    If gblnMsgBoxView Then app_MsgBox(False, MSGBOXTYP.INFO)
                    If gblnPrgBarView Then app_ProgressBar(False, PROGRESSTYP.SETUP, 0, 100)
                    ' -1 matches no state, so later calls do nothing until a mode 1 call restarts
                    ' the screen.
                    intSts = -1
                    _sts = -2
                    ' Opens the page chosen by app_GotoPag during input, passing its result along.
                    app_StartPag(gPag, , intPagreturn)
            End Select
            ' Stops when the state did not ask to run on; otherwise the key is consumed so the
            ' next state cannot act on it again.
            If blnRun = False Then
                Exit Do
            Else
                idTasto = -1
            End If
        Loop

    End Sub


    ''' <summary>
    ''' Rebuilds the list from app_DBpGetRecords, stores the raw records in astrRecords for the OK
    ''' handler's key search, and returns True when the read result is not negative.
    ''' </summary>
    Private Function GetRecords() As Boolean

        Dim ret As Integer
        Dim astr() As String = Nothing
        Dim str As String

        Dim blnRecords As Boolean = False

        ' Cleared first so a reload after a delete does not keep stale items.
        lstLoghi.Items.Clear()
        ret = app_DBpGetRecords(astrRecords)
        ' A non-negative return means success; ret is then reused as the loop counter.
        If ret > -1 Then
            blnRecords = True
            For ret = 0 To astrRecords.Length - 1
                astr = astrRecords(ret).Split(";"c)
                ' Item text joins fields 1 and 2; other configurations also append field 5, so
                ' those records need at least six fields.
                If gUnitConfiguration = UNITCONFIGRATION.TESLA Or gUnitConfiguration = UNITCONFIGRATION.OPEL_VAUXHALL Then
                    str = astr(1) & " " & astr(2)
                Else
                    str = astr(1) & " " & astr(2) & " " & astr(5)
                End If
                uLstLog.des = str
                ' Field 0 becomes the item's value, and the OK handler matches it back against
                ' astrRecords.
                uLstLog.val = CInt(astr(0))
                lstLoghi.Items.Add(uLstLog)
            Next
        End If

        Return blnRecords

    End Function


End Module

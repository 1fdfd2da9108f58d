''' <summary>
''' Runs a keypad test page. A bitmap of the device keypad is shown on the main form, and each key
''' code passed in makes the matching key area flash in a highlight color for about 200 ms, with the
''' key's name in a small label. uKeypad_Automa is the single entry point and a state machine:
''' MODE.init builds the controls through CtlSetup and fills the 24-entry uKey table through
''' SetKeypad, then the machine waits in one of two input states. In free mode any key flashes, and
''' two Esc presses in a row leave the page. In production-test mode, Init_ProdTest fixes the order
''' in which all 24 keys must be pressed, and the result goes to gintProductionTestStatus. Evidenzia
''' recolors bmpKeypad in place and the timer Tick undoes it, so both share the bitmap, the uKey
''' status flags and lblKey.
''' </summary>
Module uKeypad

    ''' <summary>
    ''' Indexes into gCtl.Ctl for the page's title label and Esc button. last is the count, so
    ''' CtlSetup passes last - 1 and adds indices 0 and 1 to the form.
    ''' </summary>
    Private Enum CTL
        LBLTITLE
        BTNESC
        last
    End Enum
    ''' <summary>
    ''' States of the automaton. init and LAYOUT run in the same call, and USERINPUT and
    ''' USERINPUT_PRODTEST are the waiting states that act on a key. USERPRODTEST shows the prompt
    ''' for the next expected key, and done tears the page down. After done, intSts becomes -1,
    ''' which matches no state.
    ''' </summary>
    Private Enum STS
        init
        LAYOUT
        USERINPUT
        USERPRODTEST
        USERINPUT_PRODTEST
        done
    End Enum
    ''' <summary>
    ''' intMode of the automa: 1 restarts, 2 sets the state, 3 passes a key, 4 an IO message.
    ''' </summary>
    Private Enum MODE
        init = 1
        sts = 2
        key = 3
        msg = 4
    End Enum
    ''' <summary>
    ''' Ordinal of each physical key, used as the index into uKey. Init_ProdTest refers to these by
    ''' number (K1 is 0, KUP 19, KOK 23). last is 24, so arrays sized last - 1 have indices 0 to 23.
    ''' </summary>
    Private Enum KEYPAD
        K1
        K2
        K3
        K4
        K5
        K6
        K7
        K8
        K9
        KHELP
        K0
        KMENU
        KSTOP
        KESC
        KDATABASE
        KAUTOMATICA
        KRECUPERO
        KVUOTO
        KCARICA
        KUP
        KRIGHT
        KDOWN
        KLEFT
        KOK
        last
    End Enum
    ''' <summary>
    ''' One key area on the bitmap. des is the text shown in lblKey, and status tells whether the
    ''' area is currently highlighted. colOrg* is the exact pixel color of the key face and colHi*
    ''' the color painted over it. intCx and intCy give the center in bitmap pixels, and intW and
    ''' intH the half-width and half-height of the rectangle Evidenzia scans.
    ''' </summary>
    Private Structure UDT_KEYPAD
        Dim des As String
        Dim key As Integer 'carattere associato la tasto
        Dim status As Boolean
        Dim colOrgR As Byte
        Dim colOrgG As Byte
        Dim colOrgB As Byte
        Dim colHiR As Byte
        Dim colHiG As Byte
        Dim colHiB As Byte
        Dim intCx As Integer
        Dim intCy As Integer
        Dim intW As Integer
        Dim intH As Integer
    End Structure

    ''' <summary>
    ''' Key table filled by SetKeypad. The loops in this module run c from 0 to 23, which covers all
    ''' 24 entries.
    ''' </summary>
    Dim uKey(KEYPAD.last - 1) As UDT_KEYPAD

    ''' <summary>
    ''' Current automaton state, kept between calls so each call resumes where the last one stopped.
    ''' </summary>
    Dim intSts As STS

    Dim colFondoKey As Color = Color.FromArgb(247, 251, 239)
    Dim colFondoOk As Color = Color.FromArgb(123, 186, 33)
    Dim colFondoStop As Color = Color.FromArgb(206, 4, 24)
    Dim colFondoArrows As Color = Color.FromArgb(57, 73, 74)
    ''' <summary>
    ''' Highlight painted over most keys; Stop and Ok use yellow instead.
    ''' </summary>
    Dim colHiKey As Color = Color.FromArgb(123, 186, 33)
    ''' <summary>
    ''' Face colors the bitmap is expected to use: New1 for digits, arrows, Ok and
    ''' Help/Menu/Stop/Esc, and New2 for the function row. Evidenzia repaints only pixels that match
    ''' these exactly.
    ''' </summary>
    Dim colFondoKeyNew1 As Color = Color.FromArgb(24, 52, 123)
    Dim colFondoKeyNew2 As Color = Color.FromArgb(57, 52, 57)

    Private WithEvents picKeypad As PictureBox
    ''' <summary>
    ''' Created in the LAYOUT state. Assigning it to this WithEvents variable hooks tmrKeypad_Tick
    ''' to it.
    ''' </summary>
    Private WithEvents tmrKeypad As Timer
    ''' <summary>
    ''' Floating label shown just above the pressed key with its name, and hidden again by the timer
    ''' Tick.
    ''' </summary>
    Dim lblKey As clsLblMobile
    Dim bmpKeypad As Bitmap
    ''' <summary>
    ''' Last key code received in free input mode, set to -1 at layout. It is what makes Esc need
    ''' two presses in a row.
    ''' </summary>
    Dim intKeyApp As Integer
    ''' <summary>
    ''' Current step of the production test, 0 to 23, used as the index into aProdTestKeyPad.
    ''' </summary>
    Dim intKeyProdTest As Integer
    ''' <summary>
    ''' Order of the production test: entry n is the uKey index of the key expected at step n.
    ''' </summary>
    Dim aProdTestKeyPad(KEYPAD.last - 1) As Integer

    ''' <summary>
    ''' Entry point for the rest of the application. It first applies intMode; a plain call with 0
    ''' changes nothing and just runs the current state. It then loops through states while a state
    ''' sets blnNext, so several states can run in one call and the loop stops in a state that waits
    ''' for a key. intParam is the new state for MODE.sts and the key code for MODE.key.
    ''' </summary>
    Sub uKeypad_Automa(Optional intMode As Integer = 0, Optional intParam As Integer = -1, Optional intOption As Integer = -1)
        ' Last state written to the debug log. It starts at -2 and is reset to -2 in done, so the
        ' first state of the next run is logged again.
        Static intOldSts As Integer = -2
        Dim blnNext As Boolean
        Dim c As Integer
        Dim pgnext As PAG = PAG.init
        Dim k As Integer = -1
        Dim msg As IOMSG = -1
        Dim msgOpt As Integer = -1

        'GESTIONE PARAMETRI INGRESSO
        '---------------------------------------------------------------------
        If (intMode = MODE.init) Then
            intSts = STS.init
        End If

        If (intMode = MODE.sts) Then
            intSts = intParam
        End If

        If (intMode = MODE.key) Then
            k = intParam
        End If
        If (intMode = MODE.msg) Then
            msg = intParam
            msgOpt = intOption
        End If

        '---------------------------------------------------------------------
        '              A U T O M A   S T A T I
        '---------------------------------------------------------------------
        Do
            blnNext = False
            ' Lets pending window messages run between passes, so repaints and timer ticks are not
            ' held up while states chain.
            Application.DoEvents()
            If (intSts <> intOldSts) Then
                intOldSts = intSts
                io_DebugString("   #app STS: " + intSts.ToString, False)
            End If
            Select Case intSts
                'PAGINA IBRIDA
                Case STS.init

                    ' init does not wait: it sets blnNext, so LAYOUT runs in the same call. LAYOUT
                    ' leaves blnNext False, so the call then returns ready for keys.
                    app_TogliControlli(fMain, False)

                    blnNext = True
                    intSts = STS.LAYOUT
                    'Ingresso uscite / caricamento layout pulsanti
                Case STS.LAYOUT
                    ' CtlSetup creates picKeypad and lblKey and loads bmpKeypad, and SetKeypad
                    ' fills uKey. Both are ready before any key reaches an input state.
                    CtlSetup()
                    SetKeypad()

                    gblnOnChangePag = False

                    ' Production-test mode is chosen when gintProductionTest is 0 or more, or the
                    ' previous page is the production menu; otherwise the page is a free key test.
                    If gintProductionTest >= 0 Or gPagp = PAG.MENUPRODUCTION Then    'test di produzione attivato
                        Init_ProdTest()
                        ' The test restarts at step 0. Because LAYOUT leaves blnNext False, the
                        ' prompt for the first key appears only on the next call into the
                        ' automaton.
                        intKeyProdTest = 0
                        intSts = STS.USERPRODTEST
                    Else
                        intSts = STS.USERINPUT
                    End If
                    intKeyApp = -1
                    ' A new timer is made on each layout and disposed in done.
                    tmrKeypad = New Timer
                Case STS.USERPRODTEST 'INIT PER TEST DI PRODUZIONE SELEZIONABILE DA ENGINEERING PASSWORD
                    ' Prompts for the key at the current step; at step 3, for example,
                    ' aProdTestKeyPad(3) is 19, so the prompt names uKey(19).des, "Up". The state
                    ' then moves straight on, but k is cleared at the loop end. A key that arrived
                    ' with this call is therefore not checked; the next key press is.
                    app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.Press) + " '" + uKey(aProdTestKeyPad(intKeyProdTest)).des + "' " + lng_Gets(IDS.key) + vbLf + lng_Gets(IDS.on_KeyPad), -1, False, "")
                    blnNext = True
                    intSts = STS.USERINPUT_PRODTEST

                Case STS.USERINPUT
                    ' Without the bitmap nothing can be drawn, so an alarm is shown and the page
                    ' moves to done in the same call. k is cleared so the key is not processed.
                    If (IsNothing(bmpKeypad)) Then
                        app_MsgBox(True, MSGBOXTYP.ALARM, lng_Gets(IDS.Dati_errati_keypad_picture_not_found), 2000, False, "")
                        blnNext = True
                        intSts = STS.done
                        pgnext = app_GotoPag(gPagp)
                        k = -1
                    End If
                    If k > -1 Then
                        ' Finds the entry with this key code, toggles its status (False to True
                        ' once a Tick has reset it) and flashes it. A code that matches no entry
                        ' skips the flash but is still stored in intKeyApp below.
                        For c = 0 To 23
                            If uKey(c).key = k Then
                                uKey(c).status = Not uKey(c).status
                                'Se premuto scrivi carattere nella label collegata al picturbox ed esci 
                                lblKey.Width = IIf(uKey(c).des.Length = 1, 2, uKey(c).des.Length) * 10    'aggiusta larghezza
                                ' The label is 10 px per character, with a minimum of 20: "1"
                                ' gives 20 and "Help" gives 40. It sits 25 px above the key
                                ' center, centered on intCx. For K1 (cx 20, cy 14), its left is
                                ' the picture's left + 10 and its top is the picture's top - 11.
                                lblKey.Top = picKeypad.Top + uKey(c).intCy - 25                           'aggiusta posizione
                                lblKey.Left = picKeypad.Left + (uKey(c).intCx) - (lblKey.Width / 2)       'aggiusta posizione
                                lblKey.Text = uKey(c).des
                                lblKey.Visible = True
                                lblKey.BringToFront()

                                ' Evidenzia repaints the key area inside bmpKeypad itself.
                                ' Reassigning Image and calling Refresh shows the change at once,
                                ' and the Tick 200 ms later restores it.
                                Evidenzia(uKey(c).status, c)
                                picKeypad.Image = bmpKeypad
                                picKeypad.Refresh()
                                tmrKeypad.Interval = 200
                                tmrKeypad.Enabled = True
                                Exit For
                            End If
                        Next
                        Select Case k
                            ' Esc leaves only if the previous key was also Esc. The first press
                            ' flashes and is stored in intKeyApp, and a second press straight
                            ' after moves to done. Any other key in between breaks the pair.
                            Case 27 'ESC USCITA SUBITO
                                If intKeyApp = k Then
                                    blnNext = True
                                    intSts = STS.done
                                    pgnext = app_GotoPag(gPagp)
                                End If

                        End Select
                        intKeyApp = k
                    End If
                Case STS.USERINPUT_PRODTEST
                    ' Same missing-bitmap exit as free mode, but here the test is also marked
                    ' FAILED.
                    If (IsNothing(bmpKeypad)) Then
                        app_MsgBox(True, MSGBOXTYP.ALARM, lng_Gets(IDS.Dati_errati) + vbLf + "keypad picture not found", 2000, False, "")
                        blnNext = True
                        intSts = STS.done
                        pgnext = app_GotoPag(gPagp)
                        k = -1
                        gintProductionTestStatus = TEST_STATUS.FAILED
                    End If

                    If k > -1 Then
                        ' Only the expected key of the current step advances the test. It is
                        ' checked before the Esc and F7 cases, so at step 18, where Esc is
                        ' expected, Esc passes the step instead of skipping the test.
                        If uKey(aProdTestKeyPad(intKeyProdTest)).key = k Then 'TASTO GIUSTO DA PREMERE
                            For c = 0 To 23
                                If uKey(c).key = k Then
                                    uKey(c).status = Not uKey(c).status
                                    'Se premuto scrivi carattere nella label collegata al picturbox ed esci 
                                    lblKey.Width = IIf(uKey(c).des.Length = 1, 2, uKey(c).des.Length) * 10    'aggiusta larghezza
                                    lblKey.Top = picKeypad.Top + uKey(c).intCy - 25                           'aggiusta posizione
                                    lblKey.Left = picKeypad.Left + (uKey(c).intCx) - (lblKey.Width / 2)       'aggiusta posizione
                                    lblKey.Text = uKey(c).des
                                    lblKey.Visible = True
                                    lblKey.BringToFront()

                                    Evidenzia(uKey(c).status, c)
                                    picKeypad.Image = bmpKeypad
                                    picKeypad.Refresh()
                                    tmrKeypad.Interval = 200
                                    tmrKeypad.Enabled = True
                                    Exit For
                                End If
                            Next
                            ' Step 23 is the last of the 24, so passing it ends the page with
                            ' PASSED. Every other step goes back to USERPRODTEST in the same call
                            ' to prompt for the next key.
                            If intKeyProdTest = 23 Then
                                blnNext = True
                                intSts = STS.done
                                pgnext = app_GotoPag(gPagp)
                                gintProductionTestStatus = TEST_STATUS.PASSED
                            Else 'PROSSIMO TASTO DA PREMRE
                                intKeyProdTest += 1
                                blnNext = True
                                intSts = STS.USERPRODTEST
                            End If

                            intKeyApp = k
                        Else
                            'se premtuo tasto sbagliato, esci?
                            Select Case k
                                ' A wrong key is ignored and the step stays the same. The
                                ' exceptions are Esc, which ends the test as SKIPPED, and F7
                                ' below.
                                Case 27 'ESC USCITA SUBITO  e stato skipped
                                    blnNext = True
                                    intSts = STS.done
                                    pgnext = app_GotoPag(gPagp)
                                    gintProductionTestStatus = TEST_STATUS.SKIPPED
                                ' F7 is the Menu key. It ends the test as SKIPPED and sets
                                ' gblnExitProductionTest, so done keeps gblnAbortUser set instead
                                ' of clearing it.
                                Case Keys.F7 'Mi permetto di uscire perchè non possono equivocare ABORT con menu, avendo un tasto a parte
                                    gblnAbortUser = True
                                    gblnExitProductionTest = True
                                    blnNext = True
                                    intSts = STS.done
                                    pgnext = app_GotoPag(gPagp)
                                    gintProductionTestStatus = TEST_STATUS.SKIPPED

                            End Select
                        End If
                    End If
                    'AZIONI DA STATO
                Case STS.done
                    ' done always ends the loop. The picture box, label, timer and bitmap created
                    ' for this page are removed and disposed here, so a new run must pass through
                    ' LAYOUT again.
                    blnNext = False

                    fMain.Controls.Remove(lblKey)
                    fMain.Controls.Remove(picKeypad)
                    tmrKeypad.Enabled = False
                    tmrKeypad.Dispose()
                    lblKey.Dispose()
                    picKeypad.Dispose()
                    ' bmpKeypad is Nothing when the file was not loaded. Setting it back to
                    ' Nothing means later IsNothing checks see no bitmap.
                    If Not IsNothing(bmpKeypad) Then
                        bmpKeypad.Dispose()
                        bmpKeypad = Nothing
                    End If

                    ' The abort flags are cleared unless gblnExitProductionTest is set, as the F7
                    ' exit does, so that exit's request carries into the next page.
                    If Not gblnExitProductionTest Then
                        gblnAbortUser = False
                        gblnAbortProc = False
                    End If

                    ' Closes any message box still shown, such as the production-test prompt, and
                    ' any progress bar.
                    If gblnMsgBoxView Then
                        app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")
                    End If
                    If gblnPrgBarView Then
                        app_ProgressBar(False, PROGRESSTYP.SETUP, 0, 100)
                    End If

                    ' -1 matches no state, so calls that arrive after teardown do nothing until
                    ' MODE.init or MODE.sts sets a state again.
                    intSts = -1

                    intOldSts = -2

                    ' Starts the next page with the value that app_GotoPag returned for gPagp in
                    ' the state that chose to exit.
                    app_StartPag(gPag, -1, pgnext)

            End Select
            If Not blnNext Then
                Exit Do
            End If
            ' The key has been consumed; later passes in this call act as if no key was given.
            k = -1
        Loop

    End Sub
    ''' <summary>
    ''' Builds the page. It sets up the title and Esc button through the shared gCtl layout helpers,
    ''' then the picture box holding keypad2.bmp from the application folder and the hidden floating
    ''' label. All of these are added to fMain in one suspended layout pass.
    ''' </summary>
    Private Function CtlSetup() As Integer
        Dim num As Integer
        Dim x As Integer

        'Configura i controlli per il canale 0
        '---------------------------------------------------------------------------------
        app_InitCtls(CTL.last - 1)

        x = CTL.LBLTITLE
        gCtl.Ctl(x).Text = lng_Gets(IDS.Keypad_test)
        app_LayoutAndSetCtl(x, CTLLAYOUTTYPE.MSG, 10, 38, -1, 35, BTNHORMAP.last, CODCOLOR.BLUE, -1, "", ContentAlignment.TopRight)

        x = CTL.BTNESC
        gCtl.Ctl(x).Text = lng_Gets(IDS.Esc)
        app_LayoutAndSetCtl(x, CTLLAYOUTTYPE.BTNH, -1, -1, -1, -1, BTNHORMAP.ESC, CODCOLOR.BLACK, -1, "", ContentAlignment.TopRight)

        ''---------------------------------------- keypad ------------------------------------------
        picKeypad = New PictureBox
        ' If the file cannot be loaded, bmpKeypad stays Nothing. The picture box is still added
        ' with default settings, and the input states then leave with an alarm.
        bmpKeypad = ce_GetBitmapFromFile(App.strPath + "keypad2.bmp")

        If Not IsNothing(bmpKeypad) Then
            picKeypad.Image = bmpKeypad
            ' Centers the bitmap across 320 px, 60 px from the top; a 200 px wide bitmap lands at
            ' x = 60. The box is sized to the bitmap, so mouse and key coordinates are bitmap
            ' pixels.
            picKeypad.Location = New Point((320 - bmpKeypad.Width) / 2, 60)
            picKeypad.Name = "picKeypad"
            picKeypad.Size = New Size(bmpKeypad.Width, bmpKeypad.Height)
            picKeypad.Tag = ""
        End If

        ' Green 18 px label with centered white text, hidden until a key is pressed.
        lblKey = New clsLblMobile
        lblKey.Height = 18
        lblKey.BackColor = Color.Green
        lblKey.FrameColor = Color.Green
        lblKey.Frame3D = False
        lblKey.TextAlignHor = StringAlignment.Center
        lblKey.TextAlignVer = StringAlignment.Center
        lblKey.ForeColor = Color.White
        lblKey.Visible = False

        'AGGIUNGI CONTROLLO ALLA FORM
        '---------------------------------------------------------------------------------
        fMain.SuspendLayout()

        ' The adds happen between SuspendLayout and ResumeLayout(False), so the form does not lay
        ' out after each one. The label is added last and brought to front each time it is shown
        ' over the picture.
        fMain.Controls.Add(picKeypad)

        ' CTL.last - 1 is 1, so the title and Esc button, indices 0 and 1, are both made visible
        ' and added.
        For num = 0 To CTL.last - 1
            gCtl.Ctl(num).ctl.Visible = True
            fMain.Controls.Add(gCtl.Ctl(num).ctl)
        Next

        fMain.Controls.Add(lblKey)  'aggiunge la label

        fMain.ResumeLayout(False)

    End Function
    ''' <summary>
    ''' Ends the flash. Every key still highlighted, including several flashed before a single Tick,
    ''' is toggled back and repainted in its face color. Then the timer stops and the label hides.
    ''' </summary>
    Private Sub tmrKeypad_Tick(sender As Object, e As EventArgs) Handles tmrKeypad.Tick
        For c As Integer = 0 To 23
            If uKey(c).status Then
                uKey(c).status = Not uKey(c).status
                Evidenzia(uKey(c).status, c)
                picKeypad.Image = bmpKeypad
                picKeypad.Refresh()
            End If
        Next
        tmrKeypad.Enabled = False
        lblKey.Visible = False
    End Sub
    ''' <summary>
    ''' Fills all 24 entries of uKey. Coordinates must match keypad2.bmp: digits sit in columns at x
    ''' 20, 57 and 95 and rows at y 14, 41, 69 and 96. The function row is at y 122 with a smaller
    ''' rectangle, and the arrows and Ok form a cross around (157, 39). Digits use ASCII codes from
    ''' Asc and the other keys use Keys values; these are the codes uKeypad_Automa compares against.
    ''' </summary>
    Private Sub SetKeypad()
        Dim k As KEYPAD

        k = KEYPAD.K1
        uKey(k).des = "1"                               'spea testuale carattere
        uKey(k).key = Asc("1")
        uKey(k).colOrgR = colFondoKeyNew1.R             'colore originale area
        uKey(k).colOrgG = colFondoKeyNew1.G
        uKey(k).colOrgB = colFondoKeyNew1.B
        uKey(k).colHiR = colHiKey.R                     'colore stampa evidenziata
        uKey(k).colHiG = colHiKey.G
        uKey(k).colHiB = colHiKey.B
        uKey(k).intCx = 20                              'posizione del click
        uKey(k).intCy = 14
        uKey(k).intW = 17                               'semicoinvolgimento lungo l'asse x
        uKey(k).intH = 10                               'semicoinvolgimento lungo l'asse y

        k = KEYPAD.K2
        uKey(k).des = "2"                               'spea testuale carattere
        uKey(k).key = Asc("2")
        uKey(k).colOrgR = colFondoKeyNew1.R             'colore originale area
        uKey(k).colOrgG = colFondoKeyNew1.G
        uKey(k).colOrgB = colFondoKeyNew1.B
        uKey(k).colHiR = colHiKey.R                     'colore stampa evidenziata
        uKey(k).colHiG = colHiKey.G
        uKey(k).colHiB = colHiKey.B
        uKey(k).intCx = 57                              'posizione del click
        uKey(k).intCy = 14
        uKey(k).intW = 17                               'semicoinvolgimento lungo l'asse x
        uKey(k).intH = 10                               'semicoinvolgimento lungo l'asse y

        k = KEYPAD.K3
        uKey(k).des = "3"                               'spea testuale carattere
        uKey(k).key = Asc("3")
        uKey(k).colOrgR = colFondoKeyNew1.R             'colore originale area
        uKey(k).colOrgG = colFondoKeyNew1.G
        uKey(k).colOrgB = colFondoKeyNew1.B
        uKey(k).colHiR = colHiKey.R                     'colore stampa evidenziata
        uKey(k).colHiG = colHiKey.G
        uKey(k).colHiB = colHiKey.B
        uKey(k).intCx = 95                              'posizione del click
        uKey(k).intCy = 14
        uKey(k).intW = 17                               'semicoinvolgimento lungo l'asse x
        uKey(k).intH = 10                               'semicoinvolgimento lungo l'asse y

        k = KEYPAD.K4
        uKey(k).des = "4"                               'spea testuale carattere
        uKey(k).key = Asc("4")
        uKey(k).colOrgR = colFondoKeyNew1.R             'colore originale area
        uKey(k).colOrgG = colFondoKeyNew1.G
        uKey(k).colOrgB = colFondoKeyNew1.B
        uKey(k).colHiR = colHiKey.R                     'colore stampa evidenziata
        uKey(k).colHiG = colHiKey.G
        uKey(k).colHiB = colHiKey.B
        uKey(k).intCx = 20                              'posizione del click
        uKey(k).intCy = 41
        uKey(k).intW = 17                               'semicoinvolgimento lungo l'asse x
        uKey(k).intH = 10                               'semicoinvolgimento lungo l'asse y

        k = KEYPAD.K5
        uKey(k).des = "5"                               'spea testuale carattere
        uKey(k).key = Asc("5")
        uKey(k).colOrgR = colFondoKeyNew1.R             'colore originale area
        uKey(k).colOrgG = colFondoKeyNew1.G
        uKey(k).colOrgB = colFondoKeyNew1.B
        uKey(k).colHiR = colHiKey.R                     'colore stampa evidenziata
        uKey(k).colHiG = colHiKey.G
        uKey(k).colHiB = colHiKey.B
        uKey(k).intCx = 57                              'posizione del click
        uKey(k).intCy = 41
        uKey(k).intW = 17                               'semicoinvolgimento lungo l'asse x
        uKey(k).intH = 10                               'semicoinvolgimento lungo l'asse y

        k = KEYPAD.K6
        uKey(k).des = "6"                               'spea testuale carattere
        uKey(k).key = Asc("6")
        uKey(k).colOrgR = colFondoKeyNew1.R             'colore originale area
        uKey(k).colOrgG = colFondoKeyNew1.G
        uKey(k).colOrgB = colFondoKeyNew1.B
        uKey(k).colHiR = colHiKey.R                     'colore stampa evidenziata
        uKey(k).colHiG = colHiKey.G
        uKey(k).colHiB = colHiKey.B
        uKey(k).intCx = 95                              'posizione del click
        uKey(k).intCy = 41
        uKey(k).intW = 17                               'semicoinvolgimento lungo l'asse x
        uKey(k).intH = 10                               'semicoinvolgimento lungo l'asse y

        k = KEYPAD.K7
        uKey(k).des = "7"                               'spea testuale carattere
        uKey(k).key = Asc("7")
        uKey(k).colOrgR = colFondoKeyNew1.R             'colore originale area
        uKey(k).colOrgG = colFondoKeyNew1.G
        uKey(k).colOrgB = colFondoKeyNew1.B
        uKey(k).colHiR = colHiKey.R                     'colore stampa evidenziata
        uKey(k).colHiG = colHiKey.G
        uKey(k).colHiB = colHiKey.B
        uKey(k).intCx = 20                              'posizione del click
        uKey(k).intCy = 69
        uKey(k).intW = 17                               'semicoinvolgimento lungo l'asse x
        uKey(k).intH = 10                               'semicoinvolgimento lungo l'asse y

        k = KEYPAD.K8
        uKey(k).des = "8"                               'spea testuale carattere
        uKey(k).key = Asc("8")
        uKey(k).colOrgR = colFondoKeyNew1.R             'colore originale area
        uKey(k).colOrgG = colFondoKeyNew1.G
        uKey(k).colOrgB = colFondoKeyNew1.B
        uKey(k).colHiR = colHiKey.R                     'colore stampa evidenziata
        uKey(k).colHiG = colHiKey.G
        uKey(k).colHiB = colHiKey.B
        uKey(k).intCx = 57                              'posizione del click
        uKey(k).intCy = 69
        uKey(k).intW = 17                               'semicoinvolgimento lungo l'asse x
        uKey(k).intH = 10                               'semicoinvolgimento lungo l'asse y

        k = KEYPAD.K9
        uKey(k).des = "9"                               'spea testuale carattere
        uKey(k).key = Asc("9")
        uKey(k).colOrgR = colFondoKeyNew1.R             'colore originale area
        uKey(k).colOrgG = colFondoKeyNew1.G
        uKey(k).colOrgB = colFondoKeyNew1.B
        uKey(k).colHiR = colHiKey.R                     'colore stampa evidenziata
        uKey(k).colHiG = colHiKey.G
        uKey(k).colHiB = colHiKey.B
        uKey(k).intCx = 95                              'posizione del click
        uKey(k).intCy = 69
        uKey(k).intW = 17                               'semicoinvolgimento lungo l'asse x
        uKey(k).intH = 10                               'semicoinvolgimento lungo l'asse y

        k = KEYPAD.KHELP
        uKey(k).des = "Help"                            'help   come tastiera
        ' Help, Menu and Stop answer to F6, F7 and F8.
        uKey(k).key = Keys.F6
        uKey(k).colOrgR = colFondoKeyNew1.R             'colore originale area
        uKey(k).colOrgG = colFondoKeyNew1.G
        uKey(k).colOrgB = colFondoKeyNew1.B
        uKey(k).colHiR = colHiKey.R                     'colore stampa evidenziata
        uKey(k).colHiG = colHiKey.G
        uKey(k).colHiB = colHiKey.B
        uKey(k).intCx = 20                              'posizione del click
        uKey(k).intCy = 96
        uKey(k).intW = 17                               'semicoinvolgimento lungo l'asse x
        uKey(k).intH = 10                               'semicoinvolgimento lungo l'asse y

        k = KEYPAD.K0
        uKey(k).des = "0"                               'spea testuale carattere
        uKey(k).key = Asc("0")
        uKey(k).colOrgR = colFondoKeyNew1.R             'colore originale area
        uKey(k).colOrgG = colFondoKeyNew1.G
        uKey(k).colOrgB = colFondoKeyNew1.B
        uKey(k).colHiR = colHiKey.R                     'colore stampa evidenziata
        uKey(k).colHiG = colHiKey.G
        uKey(k).colHiB = colHiKey.B
        uKey(k).intCx = 57                              'posizione del click
        uKey(k).intCy = 96
        uKey(k).intW = 17                               'semicoinvolgimento lungo l'asse x
        uKey(k).intH = 10                               'semicoinvolgimento lungo l'asse y

        k = KEYPAD.KMENU
        uKey(k).des = "Menu"
        ' F7 is also treated as an abort by the production test when pressed out of turn.
        uKey(k).key = Keys.F7
        uKey(k).colOrgR = colFondoKeyNew1.R             'colore originale area
        uKey(k).colOrgG = colFondoKeyNew1.G
        uKey(k).colOrgB = colFondoKeyNew1.B
        uKey(k).colHiR = colHiKey.R                     'colore stampa evidenziata
        uKey(k).colHiG = colHiKey.G
        uKey(k).colHiB = colHiKey.B
        uKey(k).intCx = 94                              'posizione del click
        uKey(k).intCy = 96
        uKey(k).intW = 17                               'semicoinvolgimento lungo l'asse x
        uKey(k).intH = 10                               'semicoinvolgimento lungo l'asse y

        k = KEYPAD.KSTOP
        uKey(k).des = "Stop"
        uKey(k).key = Keys.F8
        uKey(k).colOrgR = colFondoKeyNew1.R             'colore originale area
        uKey(k).colOrgG = colFondoKeyNew1.G
        uKey(k).colOrgB = colFondoKeyNew1.B
        ' Stop is highlighted in yellow rather than colHiKey.
        uKey(k).colHiR = Color.Yellow.R                 'colore stampa evidenziata
        uKey(k).colHiG = Color.Yellow.G
        uKey(k).colHiB = Color.Yellow.B
        uKey(k).intCx = 135                             'posizione del click
        uKey(k).intCy = 92
        uKey(k).intW = 17                               'semicoinvolgimento lungo l'asse x
        uKey(k).intH = 10                               'semicoinvolgimento lungo l'asse y

        k = KEYPAD.KESC
        uKey(k).des = "Esc"
        ' Keys.Escape is 27, the code the automaton treats as Esc.
        uKey(k).key = Keys.Escape
        uKey(k).colOrgR = colFondoKeyNew1.R            'colore originale area
        uKey(k).colOrgG = colFondoKeyNew1.G
        uKey(k).colOrgB = colFondoKeyNew1.B
        uKey(k).colHiR = colHiKey.R                     'colore stampa evidenziata
        uKey(k).colHiG = colHiKey.G
        uKey(k).colHiB = colHiKey.B
        uKey(k).intCx = 174                              'posizione del click
        uKey(k).intCy = 92
        uKey(k).intW = 17                               'semicoinvolgimento lungo l'asse x
        uKey(k).intH = 10                               'semicoinvolgimento lungo l'asse y

        k = KEYPAD.KDATABASE
        ' Function-row labels come from the language table, so the width of lblKey for these keys
        ' varies with the language.
        uKey(k).des = lng_Gets(IDS.Database)       'Database
        uKey(k).key = Keys.F1
        ' Function-row keys use the second face color, so Evidenzia repaints only pixels of that
        ' color in their rectangle.
        uKey(k).colOrgR = colFondoKeyNew2.R             'colore originale area
        uKey(k).colOrgG = colFondoKeyNew2.G
        uKey(k).colOrgB = colFondoKeyNew2.B
        uKey(k).colHiR = colHiKey.R                     'colore stampa evidenziata
        uKey(k).colHiG = colHiKey.G
        uKey(k).colHiB = colHiKey.B
        uKey(k).intCx = 22                              'posizione del click
        uKey(k).intCy = 122
        uKey(k).intW = 15                               'semicoinvolgimento lungo l'asse x
        uKey(k).intH = 8                                'semicoinvolgimento lungo l'asse y

        k = KEYPAD.KAUTOMATICA
        uKey(k).des = lng_Gets(IDS.Automatica)       'Automatica
        uKey(k).key = Keys.F2
        uKey(k).colOrgR = colFondoKeyNew2.R             'colore originale area
        uKey(k).colOrgG = colFondoKeyNew2.G
        uKey(k).colOrgB = colFondoKeyNew2.B
        uKey(k).colHiR = colHiKey.R                     'colore stampa evidenziata
        uKey(k).colHiG = colHiKey.G
        uKey(k).colHiB = colHiKey.B
        uKey(k).intCx = 60                              'posizione del click
        uKey(k).intCy = 122
        uKey(k).intW = 15                               'semicoinvolgimento lungo l'asse x
        uKey(k).intH = 8                                'semicoinvolgimento lungo l'asse y

        k = KEYPAD.KRECUPERO
        uKey(k).des = lng_Gets(IDS.Recupero)       'Recupero
        uKey(k).key = Keys.F3
        uKey(k).colOrgR = colFondoKeyNew2.R             'colore originale area
        uKey(k).colOrgG = colFondoKeyNew2.G
        uKey(k).colOrgB = colFondoKeyNew2.B
        uKey(k).colHiR = colHiKey.R                     'colore stampa evidenziata
        uKey(k).colHiG = colHiKey.G
        uKey(k).colHiB = colHiKey.B
        uKey(k).intCx = 98                              'posizione del click
        uKey(k).intCy = 122
        uKey(k).intW = 15                               'semicoinvolgimento lungo l'asse x
        uKey(k).intH = 8                                'semicoinvolgimento lungo l'asse y

        k = KEYPAD.KVUOTO
        uKey(k).des = lng_Gets(IDS.Vuoto)       'Vuoto 
        uKey(k).key = Keys.F4
        uKey(k).colOrgR = colFondoKeyNew2.R             'colore originale area
        uKey(k).colOrgG = colFondoKeyNew2.G
        uKey(k).colOrgB = colFondoKeyNew2.B
        uKey(k).colHiR = colHiKey.R                     'colore stampa evidenziata
        uKey(k).colHiG = colHiKey.G
        uKey(k).colHiB = colHiKey.B
        uKey(k).intCx = 136                              'posizione del click
        uKey(k).intCy = 122
        uKey(k).intW = 15                               'semicoinvolgimento lungo l'asse x
        uKey(k).intH = 8                                'semicoinvolgimento lungo l'asse y

        k = KEYPAD.KCARICA
        uKey(k).des = lng_Gets(IDS.Carica)       'Carica 
        uKey(k).key = Keys.F5
        uKey(k).colOrgR = colFondoKeyNew2.R             'colore originale area
        uKey(k).colOrgG = colFondoKeyNew2.G
        uKey(k).colOrgB = colFondoKeyNew2.B
        uKey(k).colHiR = colHiKey.R                     'colore stampa evidenziata
        uKey(k).colHiG = colHiKey.G
        uKey(k).colHiB = colHiKey.B
        uKey(k).intCx = 174                              'posizione del click
        uKey(k).intCy = 122
        uKey(k).intW = 15                               'semicoinvolgimento lungo l'asse x
        uKey(k).intH = 8                                'semicoinvolgimento lungo l'asse y

        k = KEYPAD.KUP
        uKey(k).des = "Up"
        uKey(k).key = Keys.Up
        uKey(k).colOrgR = colFondoKeyNew1.R             'colore originale area
        uKey(k).colOrgG = colFondoKeyNew1.G
        uKey(k).colOrgB = colFondoKeyNew1.B
        uKey(k).colHiR = colHiKey.R                     'colore stampa evidenziata
        uKey(k).colHiG = colHiKey.G
        uKey(k).colHiB = colHiKey.B
        uKey(k).intCx = 157                              'posizione del click
        uKey(k).intCy = 13
        uKey(k).intW = 15                               'semicoinvolgimento lungo l'asse x
        uKey(k).intH = 12                               'semicoinvolgimento lungo l'asse y

        k = KEYPAD.KRIGHT
        uKey(k).des = "Right"
        uKey(k).key = Keys.Right
        uKey(k).colOrgR = colFondoKeyNew1.R             'colore originale area
        uKey(k).colOrgG = colFondoKeyNew1.G
        uKey(k).colOrgB = colFondoKeyNew1.B
        uKey(k).colHiR = colHiKey.R                     'colore stampa evidenziata
        uKey(k).colHiG = colHiKey.G
        uKey(k).colHiB = colHiKey.B
        uKey(k).intCx = 184                              'posizione del click
        uKey(k).intCy = 39
        uKey(k).intW = 14                               'semicoinvolgimento lungo l'asse x
        uKey(k).intH = 12                               'semicoinvolgimento lungo l'asse y

        k = KEYPAD.KDOWN
        uKey(k).des = "Down"
        uKey(k).key = Keys.Down
        uKey(k).colOrgR = colFondoKeyNew1.R             'colore originale area
        uKey(k).colOrgG = colFondoKeyNew1.G
        uKey(k).colOrgB = colFondoKeyNew1.B
        uKey(k).colHiR = colHiKey.R                     'colore stampa evidenziata
        uKey(k).colHiG = colHiKey.G
        uKey(k).colHiB = colHiKey.B
        uKey(k).intCx = 157                              'posizione del click
        uKey(k).intCy = 67
        uKey(k).intW = 15                               'semicoinvolgimento lungo l'asse x
        uKey(k).intH = 12                               'semicoinvolgimento lungo l'asse y

        k = KEYPAD.KLEFT
        uKey(k).des = "Left"
        uKey(k).key = Keys.Left
        uKey(k).colOrgR = colFondoKeyNew1.R             'colore originale area
        uKey(k).colOrgG = colFondoKeyNew1.G
        uKey(k).colOrgB = colFondoKeyNew1.B
        uKey(k).colHiR = colHiKey.R                     'colore stampa evidenziata
        uKey(k).colHiG = colHiKey.G
        uKey(k).colHiB = colHiKey.B
        uKey(k).intCx = 130                              'posizione del click
        uKey(k).intCy = 39
        uKey(k).intW = 14                               'semicoinvolgimento lungo l'asse x
        uKey(k).intH = 12                               'semicoinvolgimento lungo l'asse y

        k = KEYPAD.KOK
        uKey(k).des = "Ok"
        ' Ok answers to Return. With intH 15 its rectangle is 31 px high, the tallest in the
        ' table.
        uKey(k).key = Keys.Return
        uKey(k).colOrgR = colFondoKeyNew1.R             'colore originale area
        uKey(k).colOrgG = colFondoKeyNew1.G
        uKey(k).colOrgB = colFondoKeyNew1.B
        uKey(k).colHiR = Color.Yellow.R                 'colore stampa evidenziata
        uKey(k).colHiG = Color.Yellow.G
        uKey(k).colHiB = Color.Yellow.B
        uKey(k).intCx = 159                             'posizione del click
        uKey(k).intCy = 39
        uKey(k).intW = 15                               'semicoinvolgimento lungo l'asse x
        uKey(k).intH = 15                               'semicoinvolgimento lungo l'asse y

    End Sub
    ''' <summary>
    ''' Highlights (come True) or restores (come False) key quale. It scans the rectangle intCx ±
    ''' intW by intCy ± intH and swaps one exact color for the other in bmpKeypad. For K1 that is x
    ''' 3 to 37 and y 4 to 24, or 735 pixels. Pixels of any other color are left as they are. The
    ''' change is made in the bitmap, so the caller must reassign and refresh the picture box.
    ''' </summary>
    Private Sub Evidenzia(come As Boolean, quale As Integer)
        Dim x As Integer
        Dim y As Integer
        Dim r, g, b As Byte
        Dim colNew As Color

        If come Then
            colNew = Color.FromArgb(uKey(quale).colHiR, uKey(quale).colHiG, uKey(quale).colHiB)
        Else
            colNew = Color.FromArgb(uKey(quale).colOrgR, uKey(quale).colOrgG, uKey(quale).colOrgB)
        End If

        For x = uKey(quale).intCx - uKey(quale).intW To uKey(quale).intCx + uKey(quale).intW
            For y = uKey(quale).intCy - uKey(quale).intH To uKey(quale).intCy + uKey(quale).intH
                ' Pixels outside the bitmap are skipped, along with row 0 and column 0. A
                ' rectangle reaching past an edge is clipped instead of making GetPixel throw.
                If (x > 0 And y > 0 And x < bmpKeypad.Width And y < bmpKeypad.Height) Then
                    ' Only the red, green and blue parts are compared; alpha plays no part.
                    r = bmpKeypad.GetPixel(x, y).R
                    g = bmpKeypad.GetPixel(x, y).G
                    b = bmpKeypad.GetPixel(x, y).B

                    If come Then
                        ' Highlighting replaces only pixels in the key's face color.
                        If r = uKey(quale).colOrgR AndAlso g = uKey(quale).colOrgG AndAlso b = uKey(quale).colOrgB Then   'stesso colore
                            bmpKeypad.SetPixel(x, y, colNew)
                        End If

                    Else
                        ' Restoring replaces only pixels in the highlight color, so every pixel of
                        ' that color inside the rectangle turns to the face color.
                        If r = uKey(quale).colHiR AndAlso g = uKey(quale).colHiG AndAlso b = uKey(quale).colHiB Then   'stesso colore
                            bmpKeypad.SetPixel(x, y, colNew)
                        End If

                    End If
                End If
            Next
        Next

    End Sub
    ''' <summary>
    ''' Returns at once when no bitmap is loaded. Otherwise it reads the pixel under the pointer;
    ''' e.X and e.Y are valid bitmap coordinates because the picture box has the bitmap's size.
    ''' </summary>
    Private Sub picKeypad_MouseDown(sender As Object, e As MouseEventArgs) Handles picKeypad.MouseDown
        'ricerca previsuale
        If IsNothing(bmpKeypad) Then Exit Sub
        Dim colPicturebox As Drawing.Color = bmpKeypad.GetPixel(e.X, e.Y)
    End Sub

    ''' <summary>
    ''' Sets the test order by uKey index: 1-2-3, Up, 4-5-6, Left, Ok, Right, 7-8-9, Down, then
    ''' Help, 0, Menu, Stop, Esc, and the function row last. Each index from 0 to 23 appears once,
    ''' so a passed test has touched every key.
    ''' </summary>
    Private Sub Init_ProdTest()
        aProdTestKeyPad(0) = 0  '1
        aProdTestKeyPad(1) = 1  '2
        aProdTestKeyPad(2) = 2  '3
        aProdTestKeyPad(3) = 19 'UP
        aProdTestKeyPad(4) = 3  '4
        aProdTestKeyPad(5) = 4  '5
        aProdTestKeyPad(6) = 5  '6
        aProdTestKeyPad(7) = 22 'LEFT
        aProdTestKeyPad(8) = 23 'OK
        aProdTestKeyPad(9) = 20 'RIGHT
        aProdTestKeyPad(10) = 6 '7
        aProdTestKeyPad(11) = 7 '8
        aProdTestKeyPad(12) = 8 '9
        aProdTestKeyPad(13) = 21 'DOWN
        aProdTestKeyPad(14) = 9 'HELP
        aProdTestKeyPad(15) = 10 '0
        aProdTestKeyPad(16) = 11 'MENU
        aProdTestKeyPad(17) = 12 'STOP
        aProdTestKeyPad(18) = 13 'ESC
        aProdTestKeyPad(19) = 14 'DATABASE
        aProdTestKeyPad(20) = 15 'AUTOMATICA
        aProdTestKeyPad(21) = 16 'RECUPERO
        aProdTestKeyPad(22) = 17 'VUOTO
        aProdTestKeyPad(23) = 18 'CARICA

    End Sub

End Module

' Shows a page that lists 25 production tests with each one's status, lets the operator pick one
' with OK, and records it as the current test. wProductionTestList_Automa is a state machine
' driven by repeated calls. An init call runs init and then LAYOUT in the same pass: CtlSetup
' builds the title, the ESC and OK buttons and the list, and Setup_ProductionTestList fills the
' rows. That call then returns, and later calls bring a key or an IO message into USERINPUT. ESC,
' OK or PROCEDURECOMPLETE moves to done, which frees the list and starts the page chosen by
' app_GotoPag. The module-level intSts, lstM, aulstMdata and idProdTest carry state between these
' calls.
Option Explicit On
Option Infer Off

Module wProductionTestList

#Region " DICHIARAZIONI "

    ''' <summary>
    ''' Kept between calls to wProductionTestList_Automa; done sets it to -1, which matches no Case,
    ''' so later calls do nothing until an init or forceStatus call.
    ''' </summary>
    Private intSts As STS                           'stato della macchina 
    ''' <summary>
    ''' Created anew by each CtlSetup and disposed in done, so it is only usable between LAYOUT and
    ''' done.
    ''' </summary>
    Private lstM As clsLstMobile                    'lista mobile
    ''' <summary>
    ''' Row model for lstM with one entry per test, indexed by test number; intdat holds the 0/1
    ''' mark that OK flips.
    ''' </summary>
    Private aulstMdata() As UDT_LSTCOLITEM          'lista da caricare nel clsLstMobile

    'CONTROLLI
    Private Enum CTL As Integer
        LBLTITLE = 0
        BTNESC
        BTNOK
        last
    End Enum

    ' Keys as app_OnKey hands them on: the buttons on the ESC and OK slots.
    Private Enum CMD As Integer
        ESCAPE = CTL.BTNESC
        OK = CTL.BTNOK
    End Enum

    'STATUS MACCHINA
    Private Enum STS As Integer
        init = 0
        LAYOUT = 1
        USERINPUT = 2
        done = 3
    End Enum

    'MODO DI CHIAMATA
    Private Enum eMODE As Integer
        setNothing = 0
        init = 1
        forceStatus = 2
        inputCmd = 3
        inputIo = 4
    End Enum

    'COSTANTI
    Private Const LAY_SPUNTAW = 20                  'spunta width
    Private Const LAY_SPUNTAX = 10
    Private Const LAY_MENUYBASE = 60                'margine alto
    Private Const LAY_MENUYBOTTOM = 210             'margine basso 
    Private Const LAY_MENUNUMxCOL = 5               'n.margini  
    Private Const LAY_MENUHCTL = 20                 'altezza controllo 
    Private Const LAY_MENUWCTL = 50                 'estensione controllo 
    Private Const LAY_MENUXCTL = 30                 'default ascissa menu  
    Private Const LAY_MENUXPIC = 5                  'spostamento pictures rispetto a x ctl 
    Private Const LAY_MENUHPIC = 20                 'altezza e larghezza pictures 
    Private Const LAY_MENUWPIC = 20


    ''' <summary>
    ''' Scratch layout values filled by CtlSetup from the LAY_MENU constants.
    ''' </summary>
    Private y0 As Integer
    Private y1 As Integer
    Private h0 As Integer
    Private h1 As Integer
    Private w As Integer
    Private l0 As Integer
    Private t0 As Integer
    Private w0 As Integer

    ''' <summary>
    ''' Index of the test row to select; Setup_ProductionTestList writes it back through its ByRef
    ''' argument, and OK overwrites it with the list selection.
    ''' </summary>
    Private idProdTest As PRODUCTION_TESTS

    Private idIoAdcBitMask As Short

#End Region

#Region " SETUP LAYOUT DEI CONTROLLI "

    '------------------------------------------------------------------
    '   SETUP LAYOUT DEI CONTROLLI 
    '------------------------------------------------------------------
    Private Function CtlSetup() As Integer

        y0 = LAY_MENUYBASE
        y1 = LAY_MENUYBOTTOM
        ' Splits the band between the top and bottom margins into equal rows: (210 - 60) \ 5 = 30.
        h1 = (y1 - y0) \ LAY_MENUNUMxCOL
        h0 = LAY_MENUHCTL
        w = LAY_MENUWCTL
        w0 = 0

        'LAYOUT CONTROLLI
        '-----------------------------
        app_InitCtls(CTL.last - 1)

        'TITLE
        '-----------------------------
        With gCtl.Ctl(CTL.LBLTITLE)
            .Text = lng_Gets(IDS.Production_test_results_prn)
        End With
        ' Passes the LAY_SPUNTAX left margin, y 35, height 25 and blue, with no horizontal button
        ' slot.
        app_LayoutAndSetCtl(CTL.LBLTITLE, CTLLAYOUTTYPE.TITLE, LAY_SPUNTAX, 35, -1, 25, BTNHORMAP.last, CODCOLOR.BLUE)

        'ESC-OK  (x,y,w,h)
        '-----------------------------     
        With gCtl.Ctl(CTL.BTNESC)
            .Text = lng_Gets(IDS.Esc)
        End With
        ' The empty arguments leave position and size to the BTNH layout, and only the ESC slot is
        ' given.
        app_LayoutAndSetCtl(CTL.BTNESC, CTLLAYOUTTYPE.BTNH, , , , , BTNHORMAP.ESC)

        With gCtl.Ctl(CTL.BTNOK)
            .Text = lng_Gets(IDS.Ok)
        End With
        app_LayoutAndSetCtl(CTL.BTNOK, CTLLAYOUTTYPE.BTNH, , , , , BTNHORMAP.OK)

        'LISTA TEST DI PRODUZIONE
        '--------------------------------
        lstM = New clsLstMobile

        With lstM
            .Triplo = False
            .BackColor = System.Drawing.Color.White
            .ColFrame = System.Drawing.Color.Black
            .Font = New System.Drawing.Font(gstrFontUsed, 8.0!, System.Drawing.FontStyle.Bold)
            .FontMini = New System.Drawing.Font(gstrFontUsed, 8.0!, System.Drawing.FontStyle.Regular)
            .Grid = True
            .HeightItem = 26
            .LeftTextItem = 1
            ' The list spans y 65 to 205, so it sits between LAY_MENUYBASE (60) and
            ' LAY_MENUYBOTTOM (210).
            .Location = New System.Drawing.Point(5, 65)
            .Name = "lstM"
            .ScrollVerticalVisible = True
            .SelectedIndex = -1
            .Size = New System.Drawing.Size(310, 140)
            .Text = ""
            .TopTextItem = 0
            .TriploWidth1 = LAY_MENUYBOTTOM
            .TriploWidth2 = LAY_MENUYBASE

            .TriploBackcolor2 = System.Drawing.Color.White
            .ForeColor = System.Drawing.Color.Blue
            .TriploForecolor2 = System.Drawing.Color.Blue
            .TriploFont2 = New System.Drawing.Font(gstrFontUsed, 8.0!, System.Drawing.FontStyle.Bold)
            .TriploFont3 = New System.Drawing.Font(gstrFontUsed, 8.0!, System.Drawing.FontStyle.Regular)
            .StandardTextAlignHor = StringAlignment.Near

            ' Hidden here so that it appears only after LAYOUT has filled it.
            .Visible = False
        End With

        'SUBMIT 
        '-----------------------------
        fMain.SuspendLayout()

        'lstM

        fMain.Controls.Add(lstM)

        ' CTL.last is 3, so indices 0 to 2 cover the title and both buttons, the same count passed
        ' to app_InitCtls as CTL.last - 1.
        For i As Integer = 0 To CTL.last - 1
            gCtl.Ctl(i).ctl.Visible = True
            fMain.Controls.Add(gCtl.Ctl(i).ctl)
        Next

        ' Passing False applies the pending layout without forcing an immediate re-layout, after
        ' all the controls are added.
        fMain.ResumeLayout(False)

    End Function

#End Region

    'IMPOSTO STATO PRINCIPALE
    '-----------------------------
    Public Sub wProductionTestList_Automa(Optional ByVal intMode As Integer = eMODE.setNothing,
                                          Optional ByVal intParam As Integer = -1,
                                          Optional ByVal intOption As Integer = -1)

        'dichiarazioni
        '------------------------------------------------------------------------------------
        Static sts As Integer = -2                      'stato della macchina 
        ' Set to True by any state that must run the next state in the same call; when it stays
        ' False, the call returns and waits for further input.
        Dim go As Boolean                               'riavvia macchina stati
        Dim i As Integer

        Dim pagback As Integer = PAG.init
        Dim actCmd As Integer = -1
        Dim actIo As IOMSG = -1
        Dim actApp As Integer = -1

        'set stato 
        '------------------------------------------------------------------------------------
        If intMode = eMODE.init Then intSts = wProductionTestList.STS.init
        ' Any other mode leaves the state as it is, so the call just runs the current state once
        ' with the input it carries.
        If intMode = eMODE.forceStatus Then intSts = intParam

        'bp command
        '------------------------------------------------------------------------------------
        If intMode = eMODE.inputCmd Then actCmd = intParam

        'bp io
        '------------------------------------------------------------------------------------
        If intMode = eMODE.inputIo Then actIo = intParam : actApp = intOption

        'mainloop
        '------------------------------------------------------------------------------------
        Do
            go = False
            ' Pumps pending window messages on each pass so the form stays responsive while the
            ' loop runs.
            Application.DoEvents()

            'debug
            '------------------------------------------------------------------------------------
            If intSts <> sts Then sts = intSts : io_DebugString("   #app STS: " & CType(intSts, STS).ToString, False)

            Select Case intSts

                '-----------------------
                ' init
                '-----------------------
                Case wProductionTestList.STS.init

                    app_TogliControlli(fMain, False)

                    ' Goes straight on to LAYOUT within this same init call.
                    go = True
                    intSts = wProductionTestList.STS.LAYOUT

                Case wProductionTestList.STS.LAYOUT
                    '------------------------------------------------------------------------------------
                    'layots controlli 
                    '------------------------------------------------------------------------------------
                    CtlSetup()
                    gblnOnChangePag = False
                    idIoAdcBitMask = 0 '0=no adc analog input action is taken (user input goes on)

                    ' The state is advanced before loading, and go stays False, so this call ends
                    ' after the list is shown and the next call handles input.
                    intSts = wProductionTestList.STS.USERINPUT

                    ' Reloads every row from the current test statuses and sets idProdTest to 0
                    ' through the ByRef argument.
                    Setup_ProductionTestList(idProdTest)

                    ' Because of the reload just above, this selects the first row.
                    lstM.SelectedIndex = CInt(idProdTest)

                    lstM.ItemVisible(lstM.SelectedIndex)

                    ' Shown and focused only after the rows and the selection are set.
                    lstM.Visible = True
                    lstM.Focus()

                Case wProductionTestList.STS.USERINPUT

                    '-gestione input ritornati dalla macchina a stati seriale via app=seriale
                    '-se pagback=pag="pagina" torna oppure vai alla pagina
                    '---------------------------------
                    If actCmd > -1 Then
                        Select Case actCmd
                            Case CMD.ESCAPE
                                ' pagback gets the result of app_GotoPag for the previous page;
                                ' done passes it on to app_StartPag.
                                gblnProductionTestListExited = True 'indico all'esterno che la lista e' stata abbandonata senza modificare nulla
                                go = True
                                intSts = wProductionTestList.STS.done
                                pagback = app_GotoPag(gPagp)

                            Case CMD.OK 'da seriale strcmd lettura da tasto
                                gblnProductionTestListExited = False 'indico all'esterno che la lista e' stata confermata e quindi modificata
                                idProdTest = lstM.SelectedIndex 'PRODUCTION_TESTS  0-24
                                ' 1 - intdat flips the mark between 0 and 1, e.g. 0 becomes 1,
                                ' which picks STANDARD_SUPPLEMENTARE; 1 becomes 0, which picks
                                ' NOACTIVE_SUPPLEMENTARE.
                                aulstMdata(idProdTest).intdat = 1 - aulstMdata(idProdTest).intdat
                                aulstMdata(idProdTest).itemtype = IIf(aulstMdata(idProdTest).intdat = 1, LSTITEM.STANDARD_SUPPLEMENTARE, LSTITEM.NOACTIVE_SUPPLEMENTARE)

                                lstM.ItemTriploModify(idProdTest, aulstMdata(idProdTest).dat, aulstMdata(idProdTest).itemtype, "", "")


                                ' The chosen test becomes the current one with its status reset,
                                ' and it is stored as text in the PROD ini entry and written out
                                ' at once.
                                gintProductionTest = idProdTest 'PRODUCTION_TESTS   0-24
                                gintProductionTestStatus = TEST_STATUS.NOT_PERFOMED
                                gauIni(INI.PROD).Val = CStr(gintProductionTest)
                                app_IniWriteVal(INI.PROD)

                                'NOT_PERFOMED di tutti i test successivi A PARTE quelli in cui e' stato effettuato un test ma non e' andato a buon fine
                                '------------------------------------------------------------------------------------
                                For i = gintProductionTest To aEmeaProductionTestsSequence.Length - 1
                                    If aProdTests(aEmeaProductionTestsSequence(i)) <> TEST_STATUS.PASSED Then
                                        aProdTests(aEmeaProductionTestsSequence(i)) = TEST_STATUS.NOT_PERFOMED
                                    End If
                                Next

                                '------------------------------------------------------------------------------------
                                go = True
                                intSts = wProductionTestList.STS.done
                                pagback = app_GotoPag(gPagp)

                        End Select
                    End If

                    '-gestione input ritornati dalla macchina a stati seriale via app=io
                    '-se pagback=pag="pagina" torna oppure vai alla pagina
                    '---------------------------------
                    If actIo > -1 Then
                        Select Case actIo

                            '-set valADC
                            '-gestione stati da readkeys
                            '---------------------------------
                            Case IOMSG.PROCEDURECOMPLETE
                                ' Only when actApp is 2 or more and the user has not aborted does
                                ' it flag a procedure abort and keep actApp as its id; the page
                                ' exits either way.
                                If actApp >= 2 And Not gblnAbortUser Then gblnAbortProc = True : gblnAbortProcId = actApp
                                pagback = app_GotoPag(gPagp)
                                intSts = wProductionTestList.STS.done
                                go = True

                        End Select
                    End If

                Case wProductionTestList.STS.done
                    '------------------------------------
                    ' libera risorse e ritorna pagh
                    '------------------------------------
                    fMain.Controls.Remove(lstM)
                    lstM.Dispose()

                    go = False
                    ' Closes any message box or progress bar that is still open before the page is
                    ' left.
                    If gblnMsgBoxView Then app_MsgBox(False, MSGBOXTYP.INFO)
                    If gblnPrgBarView Then app_ProgressBar(False, PROGRESSTYP.SETUP)


                    ' Leaves the machine idle until the next init call, and resets sts so that
                    ' state is logged again.
                    intSts = -1
                    sts = -2

                    app_StartPag(gPag, -1, pagback)
            End Select

            'uscita dal loop
            '------------------------------------------------------------------------------------
            If Not go Then Exit Do
            ' Clears the key so a second pass in the same call does not act on it again.
            actCmd = -1

        Loop

        'uscita da livello
        '------------------------------------------------------------------------------------
        Exit Sub
    End Sub

    ''' <summary>
    ''' Rebuilds aulstMdata and lstM from the test tables and returns True; idselect is set to -1
    ''' while loading and to 0 at the end.
    ''' </summary>
    Private Function Setup_ProductionTestList(ByRef idselect As Integer) As Boolean
        Dim i As Integer

        Dim procID As PRODUCTION_TESTS

        Dim ret As Boolean = False 'default ritorno : questa funzione non da tale errore

        'carica
        '-------------------------------------------------------------
        lstM.ItemsClear()
        idselect = -1
        ret = True

        '1) carico lista test
        '---------------------------------------------------------
        i = 0
        ' The list always has 25 rows, test numbers 0 to 24, matching the range OK stores in
        ' gintProductionTest.
        For i = 0 To 24
            procID = i
            ' Grows the array by one slot each time and keeps the rows already set, so it ends
            ' with 25 entries.
            ReDim Preserve aulstMdata(i)
            With aulstMdata(i)
                .des = lng_Gets(aProdTestNames4Printer(procID))
                .itemtype = LSTITEM.STANDARD
                .intdat = 0
                .app = ""
                ' Status text comes from each test's current entry in aProdTests, so the list
                ' shows what the tests last reached.
                .dat = lng_Gets(aProdTestStatus4Printer(aProdTests(i)))

            End With
        Next


        ' Passed back to the caller through ByRef, which makes the first row the selection.
        idselect = 0

        '2)
        '---------------------------------------------------------
        lstM.ItemsAdd(aulstMdata)

        Return ret
    End Function

End Module

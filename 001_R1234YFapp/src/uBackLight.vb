''' <summary>
''' Screen state machine that is entered again on each key or timer call instead of blocking. The
''' state is kept in intSts between calls.
''' </summary>
Module uBackLight

#Region "DECLARE"
    Private intSts As STS
    ''' <summary>
    ''' Stays at -1 until the LAYOUT state loads it from the ini. After that it is kept within
    ''' 0..100.
    ''' </summary>
    Private intValBacklight As Integer = -1
    Private intValBacklightOrig As Integer = -1
    Private Enum STS
        init
        LAYOUT
        USERINPUT
        done
    End Enum
    Private Enum CTL
        LBLTITLE
        BTNESC
        BTNOK
        BTNARROWS
        last
    End Enum
#End Region

#Region "LAYOUT CTLs"
    Private Function CtlSetup() As Integer
        Dim ret As Integer

INIT:
        ' CTL.last - 1 is the index of the last control, BTNARROWS.
        app_InitCtls(CTL.last - 1)
        Dim k As Integer

WRITE:
        k = CTL.LBLTITLE
        gCtl.Ctl(k).Text = lng_Gets(IDS.Retroilluminazione)
        app_LayoutAndSetCtl(k, CTLLAYOUTTYPE.MSG, 10, 38, -1, 35, BTNHORMAP.last, CODCOLOR.BLUE)

        k = CTL.BTNESC
        gCtl.Ctl(k).Text = lng_Gets(IDS.Esc)
        app_LayoutAndSetCtl(k, CTLLAYOUTTYPE.BTNH, -1, -1, -1, -1, BTNHORMAP.ESC, CODCOLOR.BLACK)

        k = CTL.BTNOK
        gCtl.Ctl(k).Text = lng_Gets(IDS.Ok)
        app_LayoutAndSetCtl(k, CTLLAYOUTTYPE.BTNH, -1, -1, -1, -1, BTNHORMAP.OK, CODCOLOR.BLACK)

        k = CTL.BTNARROWS
        gCtl.Ctl(k).Text = "<>"
        app_LayoutAndSetCtl(k, CTLLAYOUTTYPE.BTN, New Point(71, 217), New Size(61, 23), Color.Black, gColBackButton, True, False, Color.Green, StringAlignment.Center, StringAlignment.Center, 14, False, BTNHORMAP.H1)
        gCtl.Ctl(k).ctl.Visible = True


        Call fMain.SuspendLayout()
        For k = CTL.LBLTITLE To CTL.BTNARROWS
            gCtl.Ctl(k).ctl.Visible = True
            fMain.Controls.Add(gCtl.Ctl(k).ctl)
        Next
        Call fMain.ResumeLayout(False)

RESULT:
        Return ret

ERRORS:
    End Function
#End Region

#Region "AUTOMATIC"
    ' ciclo semipermanente che serve per controllare gli eventi a seconda di quello che seleziona lo 
    ' utente, lo stato della macchina o eventi esterni
    ' (non classico ciclo permanente che blocca programma in quanto riserva che rientra tramite Timer)
    Public Sub wBackLight_Automa(Optional ByVal intMode As Integer = 0, Optional ByVal intParam As Integer = -1, Optional ByVal intOption As Integer = -1)
        ' Starts at -2 so it differs from every state, including the -1 parked state. The first
        ' state seen is therefore always logged.
        Static intStsOld As Integer = -2
        Dim Rpag As PAG = PAG.init
        Dim blnRefresh As Boolean
        Dim intKeyBrd As Integer = -1
        Dim ioMessage As IOMSG = -1 : Dim IOopt As Integer = -1

        If intMode = AUTOMAIN_MODE.RESET Then intSts = STS.init
        If intMode = AUTOMAIN_MODE.FORCE Then intSts = intParam
        If intMode = AUTOMAIN_MODE.WKEY Then intKeyBrd = intParam
        If intMode = AUTOMAIN_MODE.WMSG Then ioMessage = intParam : IOopt = intOption

BOF:
        blnRefresh = False
        ' giro di programma per intercettare tutte le modifiche delle label ecc..
        Call Application.DoEvents()

        ' se e accordi sullo stato
        If intSts <> intStsOld Then
            intStsOld = intSts
            io_DebugString("   #app STS: " & intSts.ToString)
        End If

        Select Case intSts

            Case STS.init
                app_TogliControlli(fMain)
                blnRefresh = True
                intSts = STS.LAYOUT

            Case STS.LAYOUT

                Call CtlSetup()
                gblnOnChangePag = False

                ' leggo valore disponibile
                If app_IsNumericString(gauIni(GINIKEY.Backlight).Val) Then
                    intValBacklight = gauIni(GINIKEY.Backlight).Val
                Else
                    intValBacklight = gauIni(GINIKEY.Backlight).ValDef
                    ' This only sets the in-memory value; the file is written on the first key
                    ' press.
                    gauIni(GINIKEY.Backlight).Val = gauIni(GINIKEY.Backlight).ValDef
                End If

                intValBacklightOrig = intValBacklight

                ' visualizzo la barra sopra il bar inferiore in quando qui non ho
                ' bisogno di usare la progressbar per il bar inferiore
                fMain.pgb.Top = fMain.pgb.Top - 30
                ' The bar is raised 30 px here. The done state lowers it by the same 30, so every
                ' exit must pass through done.
                Call app_ProgressBar(True, PROGRESSTYP.SETUP, 0, 100)
                Threading.Thread.Sleep(50)
                Call Application.DoEvents()
                ' Shows the stored level on a 0..100 scale, as set up just above.
                Call app_ProgressBar(True, PROGRESSTYP.VALUE, intValBacklight)

                intSts = STS.USERINPUT

            Case STS.USERINPUT

                If intKeyBrd > -1 Then

                    ' map front arrow to back tastiera
                    If intKeyBrd = Keys.Left Then intKeyBrd = BTNHCODMAP.LEFT
                    If intKeyBrd = Keys.Right Then intKeyBrd = BTNHCODMAP.RIGHT

                    Select Case intKeyBrd

                        Case BTNHCODMAP.ESC
                            ' esce senza accettare eventuali modif
                            intValBacklight = intValBacklightOrig
                            blnRefresh = True
                            intSts = STS.done : Rpag = app_GotoPag(gPagp)

                        Case BTNHCODMAP.OK
                            ' esce accettando eventuali modif
                            blnRefresh = True
                            intSts = STS.done : Rpag = app_GotoPag(gPagp)

                        Case BTNHCODMAP.LEFT
                            ' Steps of 10, clamped at 0. For example, 5 becomes 0.
                            intValBacklight = intValBacklight - 10
                            If intValBacklight < 0 Then intValBacklight = 0
                            Call app_ProgressBar(True, PROGRESSTYP.VALUE, intValBacklight)

                        Case BTNHCODMAP.RIGHT
                            intValBacklight = intValBacklight + 10
                            ' Clamped at 100. For example, 95 becomes 100.
                            If intValBacklight > 100 Then intValBacklight = 100
                            Call app_ProgressBar(True, PROGRESSTYP.VALUE, intValBacklight)

                    End Select

                    ' con provatastiera funziona cosi
                    ' in mc router va cosi e poi le modifiche si salvano con BTNHCODMAP.MENU
                    Call io_IoUtility(IOUTILITY.BS_BACKLIGHT, "", intValBacklight)

                    ' scrive ini
                    gauIni(GINIKEY.Backlight).Val = intValBacklight
                    Call app_IniWriteVal(GINIKEY.Backlight)

                End If

            Case STS.done
                blnRefresh = False
                fMain.pgb.Top = fMain.pgb.Top + 30
                If gblnMsgBoxView Then Call app_MsgBox(False)
                If gblnPrgBarView Then Call app_ProgressBar(False, PROGRESSTYP.SETUP)
                ' -1 matches no case, so later calls do nothing until a RESET. Resetting intStsOld
                ' makes the next state get logged.
                intSts = -1 : intStsOld = -2
                Call app_StartPag(gPag, -1, Rpag) ' passo tutti i parametri per usare la sola riga gotopag, anche PROGRAM

        End Select

        ' Runs the next state straight away. The key is cleared first so it is not handled a
        ' second time.
        If blnRefresh Then intKeyBrd = -1 : GoTo BOF
    End Sub
#End Region

End Module

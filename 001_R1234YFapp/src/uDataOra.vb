' Runs the date and time setup screen as a state machine that keeps its state in module fields
' between calls. uDataOra_Automa moves through init, LAYOUT, one of two input states, and done.
' CtlSetup builds the controls and fills dtApp, the hour and minute offsets and the formatted
' strings that both input states read. In normal mode the arrow keys shift dtApp, and OK sets the
' system clock and saves the offsets through eepromSetTimeSpan. In production mode the user types
' a date and time, which is parsed and written to the clock, and the offsets are reset to zero.
Imports System.globalization

Module uDataOra

#Region " ENUM UTENTE (INIZIO) "
    ''' <summary>
    ''' Indexes into gCtl.Ctl, with last used as a count. A chkey equal to the BTNESC or BTNOK index
    ''' is handled as that button, and these small values do not clash with the arrow Keys codes.
    ''' </summary>
    Private Enum CTL
        LBLTITLE
        LBLMSG
        LBLDATAORAAPPDES
        LBLDATAORAAPP
        BTNESC
        BTNOK
        last
    End Enum

    ''' <summary>
    ''' After done, intSts is set to -1, which matches no Case, so calls that do not use mode 1 do
    ''' nothing until the screen is restarted.
    ''' </summary>
    Private Enum STS
        init
        LAYOUT
        USERINPUT
        USERINPUT_PROD
        done
    End Enum
#End Region   ' ENUM UTENTE (FINE)

#Region " COSTANTI UTENTE (INIZIO) "
    ' costanti generali per il layout
    Private Const LAY_YBASE As Integer = 110
    ''' <summary>
    ''' LAY_CTLDX is the left x of the title and description labels; LAY_CTLX is the x where the
    ''' value column starts.
    ''' </summary>
    Private Const LAY_CTLDX As Integer = 10
    Private Const LAY_CTLX As Integer = 150

#End Region   ' COSTANTI UTENTE (FINE)

#Region " VARIABILI UTENTE (INIZIO) "
    ' struttura data ora applicazione e sistema
    Private appSysTime As modIo.SYSTEMTIME

    ' variabili per indicizzare i controlli, cicli etc
    Private i, j, v As Integer
    ' variabili per visualizzare i messaggi
    Private str As String
    ' variabile per la gestione degli stati
    Private intSts As STS
    ' variabile per la gestione del timer
    Private bln As Boolean
    ' determinazione dello step pagina successiva
    Private blnDataOk As Boolean
    ''' <summary>
    ''' Built by DammiDataOraProduction from the EEPROM factory time in appSysTime.
    ''' </summary>
    Private strDateProd As String = Nothing
    Private strTimeProd As String = Nothing
    Private blnProduction As Boolean = False
#End Region   ' VARIABILI UTENTE (FINE)

#Region "Data Teorica"
    Private strData As String
    Private strOra As String
#End Region

#Region "Data RTC"
    Private strDataRtc As String
    Private strOraRtc As String
#End Region

#Region "Variabili comuni"
    Private dtRtc As DateTime
    ''' <summary>
    ''' dtApp is the clock read when the screen opened, plus every arrow-key shift; a production
    ''' entry that fails after the clock was changed also sets the clock back to this value.
    ''' </summary>
    Private dtApp As DateTime

    ''' <summary>
    ''' Running hour and minute offsets, loaded from gOreSpan and gMinutiSpan in CtlSetup. Each
    ''' arrow press changes one of them by one, and OK writes them back. Hours stay within -48..48;
    ''' minutes have no limit.
    ''' </summary>
    Private intHHspan As Integer
    Private intMMspan As Integer

#End Region


#Region " PROCEDURE UTENTE (INIZIO) "

    ''' <summary>
    ''' Must run after init has set blnProduction, because the title, the message text and the kind
    ''' of value control all depend on it.
    ''' </summary>
    Private Function CtlSetup() As Integer
        Dim chRet As Integer
        Dim idx As Integer
        ' Sizes the control table to CTL.last - 1, the index of the last real control, matching
        ' the 0 to CTL.last - 1 loop that shows the controls.
        app_InitCtls(CTL.last - 1)
        'LBLTITLE
        idx = CTL.LBLTITLE
        If blnProduction Then
            gCtl.Ctl(idx).Text = lng_Gets(IDS.Impostare_data_e_ora)
        Else
            gCtl.Ctl(idx).Text = lng_Gets(IDS.Time_setup)
        End If
        app_LayoutAndSetCtl(idx, CTLLAYOUTTYPE.TITLE, LAY_CTLDX, 38,,,,,, "")
        'LBLMSG: istruzioni data/orario
        idx = CTL.LBLMSG
        ' In normal mode the message explains the arrow keys. In production mode it shows the
        ' expected date order for the language, which is the same order USERINPUT_PROD uses when
        ' it slices the typed text.
        If Not blnProduction Then
            gCtl.Ctl(idx).Text = lng_Gets(IDS.Down_Up_COLON) & lng_Gets(IDS.ore) & vbCrLf & lng_Gets(IDS.Left_Right_COLON) & lng_Gets(IDS.minuti)
            app_LayoutAndSetCtl(idx, CTLLAYOUTTYPE.MSG, LAY_CTLDX, 75,, 50,,,, "")
            gCtl.Ctl(idx).ctl.Font = gFntCN10
            gCtl.Ctl(idx).ctl.ForeColor = Color.Blue
            CType(gCtl.Ctl(idx).ctl, Label).TextAlign = ContentAlignment.TopLeft
        Else
            If gidLngg = LNGG.US Then
                gCtl.Ctl(idx).Text = lng_Gets(IDS.Date_format_MM_DD_YYYY)
            Else
                gCtl.Ctl(idx).Text = lng_Gets(IDS.Date_format_DD_MM_YYYY)
            End If
            app_LayoutAndSetCtl(idx, CTLLAYOUTTYPE.MSG, 40, 108,,,,,, "")
            gCtl.Ctl(idx).ctl.Font = gFntCN10
            gCtl.Ctl(idx).ctl.ForeColor = Color.Blue
            CType(gCtl.Ctl(idx).ctl, Label).TextAlign = ContentAlignment.TopLeft
        End If
        ' Offsets start from the stored values, so shifts add to them: with 2 stored, three Up
        ' presses give 5.
        intHHspan = gOreSpan
        intMMspan = gMinutiSpan

        ' estraggo la data-ora di sistema
        dtApp = Now

        ' Formats dtApp, which has just been set to Now, into strData and strOra so the value
        ' label starts at the current time.
        DammiDataOra()
        ' On failure appSysTime is not used and an alarm shows for 1500 ms; the production strings
        ' are filled only on success.
        If Not modIo.eepromGetFactoryTime(appSysTime) Then
            app_MsgBox(True, MSGBOXTYP.ALARM, "EEPROM : " & lng_Gets(IDS.Errore), 1500)
        Else
            DammiDataOraProduction()
        End If
        Dim dy As Integer = 130

        'LBLDATAORA
        idx = CTL.LBLDATAORAAPPDES
        gCtl.Ctl(idx).Text = lng_Gets(IDS.Data_Ora)
        app_LayoutAndSetCtl(idx, CTLLAYOUTTYPE.DESMINI, LAY_CTLDX, dy, 130,,,,, "")

        'LBLVALORIACQ
        idx = CTL.LBLDATAORAAPP
        ' Non-US example: "05-03-2024" & " " & "14:07" gives 16 characters, with day at 1-2, month
        ' at 4-5, year at 7-10, hour at 12-13 and minutes last.
        gCtl.Ctl(idx).Text = strData & " " & strOra
        If Not blnProduction Then
            app_LayoutAndSetCtl(idx, CTLLAYOUTTYPE.VALMINI, LAY_CTLX, dy, 160,,,,, "")
            gCtl.Ctl(idx).ctl.ForeColor = Color.White
        Else
            ' The last argument has the same 16-character layout as the label text, with
            ' separators at 3, 6 and 11, matching the Mid, Left and Right offsets used on OK.
            app_LayoutAndSetCtl(idx, CTLLAYOUTTYPE.INPUTUSER, LAY_CTLX, dy, 160, , , , , "00/00/0000-00:00")
            CType(gCtl.Ctl(idx).ctl, clsEditMobile).Numeric = True
        End If

        'BTNESC
        idx = CTL.BTNESC
        gCtl.Ctl(idx).Text = lng_Gets(IDS.Esc)
        app_LayoutAndSetCtl(idx, CTLLAYOUTTYPE.BTNH,,,,, BTNHORMAP.ESC)
        'BTNOK
        idx = CTL.BTNOK
        gCtl.Ctl(idx).Text = lng_Gets(IDS.Ok)
        app_LayoutAndSetCtl(idx, CTLLAYOUTTYPE.BTNH,,,,, BTNHORMAP.OK)

        ' SuspendLayout and ResumeLayout(False) wrap the adds so fMain is not laid out again after
        ' each control is added.
        With fMain
            .SuspendLayout()
            For idx = 0 To CTL.last - 1
                gCtl.Ctl(idx).ctl.Visible = True
                .Controls.Add(gCtl.Ctl(idx).ctl)
            Next idx
            .ResumeLayout(False)
        End With

    End Function

    ''' <summary>
    ''' intMode 1 resets to init, 2 forces the state intParam, 3 delivers a key or button code in
    ''' intParam, and 4 delivers an IO message with intOption as its command. The loop runs again
    ''' within the same call only when a state sets fExit, so a mode 1 call runs init and LAYOUT and
    ''' then returns waiting for input. The static x holds the last logged state, and -2 means none.
    ''' </summary>
    Public Sub uDataOra_Automa(Optional ByVal intMode As Integer = 0, Optional ByVal intParam As Integer = -1, Optional ByVal intOption As Integer = -1)
        Static x As Integer = -2
        ' modalità esecuzione richieste continue
        ' definizione stati
        Dim fExit As Boolean
        ' definizione messaggi
        Dim chkey As Integer
        Dim ioMsg As modIo.IOMSG
        Dim chCmd As Integer
        Dim pagNext As PAG = PAG.init
        chkey = -1
        ioMsg = -1
        chCmd = -1

        ' inizializzo lo stato
        If intMode = 1 Then intSts = STS.init
        ' prendo il comando passato come parametro
        If intMode = 2 Then intSts = CType(intParam, STS)
        ' prendo il tasto premuto passato come parametro
        If intMode = 3 Then chkey = intParam
        ' prendo il messaggio passato come parametro
        If intMode = 4 Then
            ioMsg = CType(intParam, modIo.IOMSG)
            chCmd = intOption
        End If

        ' ciclo principale
        Do
            fExit = False
            ' Lets pending form events run on each pass of the loop.
            Application.DoEvents()
            ' visualizza stato se diverso dal precedente
            If intSts <> x Then
                ' Logs the state name only when it changes.
                x = intSts
                modIo.io_DebugString("   #app STS: " & CType(intSts, STS).ToString, False)
            End If

            Select Case intSts

                Case STS.init
                    ' Removes the previous page's controls. Production mode applies when a
                    ' production test is running (gintProductionTest >= 0) or when the screen was
                    ' entered from MENUPRODUCTION.
                    modAppLayout.app_TogliControlli(fMain, False)

                    fExit = True
                    If gintProductionTest >= 0 Or gPagp = PAG.MENUPRODUCTION Then
                        blnProduction = True
                    Else
                        blnProduction = False
                    End If
                    intSts = STS.LAYOUT
                Case STS.LAYOUT
                    CtlSetup()
                    ' In production mode focus goes to the edit box so typing reaches it straight
                    ' away.
                    gblnOnChangePag = False
                    If (blnProduction) Then
                        intSts = STS.USERINPUT_PROD
                        gCtl.Ctl(CTL.LBLMSG).ctl.Visible = True
                        gCtl.Ctl(CTL.LBLDATAORAAPP).ctl.Focus()
                    Else
                        intSts = STS.USERINPUT
                    End If

                Case STS.USERINPUT

                    ' -1 means no key. The loop clears chkey before running another pass, so a key
                    ' is handled only once even when the state continues in the same call.
                    If chkey >= 0 Then
                        Select Case chkey
                            Case Keys.Up
                                ' With intHHspan at 48, Up is ignored and neither dtApp nor the
                                ' label changes; Down has the same limit at -48.
                                If intHHspan < 48 Then
                                    intHHspan = intHHspan + 1
                                    dtApp = dtApp.AddHours(1)
                                    DammiDataOra()
                                    gCtl.Ctl(CTL.LBLDATAORAAPP).ctl.Text = strData & " " & strOra
                                End If
                            Case Keys.Down
                                If intHHspan > -48 Then
                                    intHHspan = intHHspan - 1
                                    dtApp = dtApp.AddHours(-1)
                                    DammiDataOra()
                                    gCtl.Ctl(CTL.LBLDATAORAAPP).ctl.Text = strData & " " & strOra
                                End If
                            Case Keys.Left
                                ' Minutes have no limit: 60 Right presses add one hour to dtApp
                                ' and leave intMMspan at 60, which is saved as it is.
                                intMMspan = intMMspan - 1
                                dtApp = dtApp.AddMinutes(-1)
                                DammiDataOra()
                                gCtl.Ctl(CTL.LBLDATAORAAPP).ctl.Text = strData & " " & strOra
                            Case Keys.Right
                                intMMspan = intMMspan + 1
                                dtApp = dtApp.AddMinutes(1)
                                DammiDataOra()
                                gCtl.Ctl(CTL.LBLDATAORAAPP).ctl.Text = strData & " " & strOra
                            ' Esc returns to the previous page gPagp and leaves the clock and
                            ' offsets unchanged.
                            Case CTL.BTNESC
                                ' non imposto la data/ora
                                fExit = True
                                intSts = STS.done
                                pagNext = app_GotoPag(gPagp)
                            ' Setting the Visual Basic TimeOfDay and Today properties changes the
                            ' system clock. If the EEPROM write fails, only an alarm is shown and
                            ' the clock change is kept.
                            Case CTL.BTNOK
                                ' salvo l'orario e passo a pagina 1
                                Dim dttmp As DateTime
                                Dim sysSpan As modIo.SYSTEMTIME
                                dttmp = dtApp
                                If gidLngg = LNGG.US Then
                                    strData = String.Format("{0:00}/{1:00}/{2:00}", dttmp.Month, dttmp.Day, dttmp.Year)
                                Else
                                    strData = String.Format("{0:00}-{1:00}-{2:00}", dttmp.Day, dttmp.Month, dttmp.Year)
                                End If
                                strOra = String.Format("{0:00}:{1:00}", dttmp.Hour, dttmp.Minute)
                                TimeOfDay = dttmp
                                Today = dttmp.Date
                                gOreSpan = intHHspan
                                gMinutiSpan = intMMspan
                                sysSpan.Hour = gOreSpan
                                sysSpan.Minute = gMinutiSpan
                                If Not modIo.eepromSetTimeSpan(sysSpan) Then
                                    app_MsgBox(True, MSGBOXTYP.ALARM, "EEPROM : " & lng_Gets(IDS.Errore), 1500)
                                End If
                                str = lng_Gets(IDS.Data_Ora_impostata) & vbLf & strData & vbLf & strOra
                                app_MsgBox(True, MSGBOXTYP.INFO, str, 3000)
                                fExit = True
                                intSts = STS.done
                                pagNext = app_GotoPag(gPagp)

                        End Select
                    End If
                Case STS.USERINPUT_PROD
                    If chkey >= 0 Then
                        Select Case chkey
                            Case CTL.BTNESC
                                ' non imposto la data/ora
                                fExit = True
                                intSts = STS.done
                                pagNext = app_GotoPag(gPagp)
                                gintProductionTestStatus = TEST_STATUS.SKIPPED

                            Case CTL.BTNOK
                                ' salvo l'orario e passo a pagina 1

                                Dim giorno As Integer
                                Dim mese As Integer
                                Dim anno As Integer
                                Dim ore As Integer
                                Dim minuti As Integer
                                Dim sysSpan As modIo.SYSTEMTIME

                                If gidLngg = LNGG.US Then
                                    ' US text is month first: "03/05/2024-14:07" gives mese 3,
                                    ' giorno 5, anno 2024, ore 14, minuti 7. Each substring is
                                    ' converted to Integer implicitly.
                                    giorno = Mid(gCtl.Ctl(CTL.LBLDATAORAAPP).ctl.Text, 4, 2)
                                    mese = Left(gCtl.Ctl(CTL.LBLDATAORAAPP).ctl.Text, 2)
                                Else
                                    giorno = Left(gCtl.Ctl(CTL.LBLDATAORAAPP).ctl.Text, 2)
                                    mese = Mid(gCtl.Ctl(CTL.LBLDATAORAAPP).ctl.Text, 4, 2)
                                End If
                                anno = Mid(gCtl.Ctl(CTL.LBLDATAORAAPP).ctl.Text, 7, 4)
                                ore = Mid(gCtl.Ctl(CTL.LBLDATAORAAPP).ctl.Text, 12, 2)
                                minuti = Right(gCtl.Ctl(CTL.LBLDATAORAAPP).ctl.Text, 2)

                                ' New DateTime throws for impossible values, such as day 31 in
                                ' month 4, before the clock is touched. The flag is set only after
                                ' Today has changed, so the Catch restores the clock only when it
                                ' was actually altered.
                                Dim blnClockSet As Boolean = False
                                Try
                                    Dim newDate As DateTime = New DateTime(anno, mese, giorno, ore, minuti, 0)

                                    Today = newDate.Date
                                    blnClockSet = True
                                    TimeOfDay = newDate

                                    ' A typed value is an absolute time, so the offsets are
                                    ' cleared and saved as zero.
                                    gOreSpan = 0
                                    gMinutiSpan = 0


                                    sysSpan.Hour = gOreSpan
                                    sysSpan.Minute = gMinutiSpan
                                    If Not modIo.eepromSetTimeSpan(sysSpan) Then
                                        app_MsgBox(True, MSGBOXTYP.ALARM, "EEPROM : " & lng_Gets(IDS.Errore), 1500)
                                    End If
                                    str = lng_Gets(IDS.Data_Ora_impostata) & vbLf & gCtl.Ctl(CTL.LBLDATAORAAPP).ctl.Text
                                    app_MsgBox(True, MSGBOXTYP.INFO, str, 3000)
                                    fExit = True
                                    intSts = STS.done
                                    pagNext = app_GotoPag(gPagp)
                                    ' The production test result is PASSED here; Esc records
                                    ' SKIPPED instead.
                                    gintProductionTestStatus = TEST_STATUS.PASSED
                                Catch ex As Exception
                                    If blnClockSet Then
                                        Today = dtApp.Date
                                        TimeOfDay = dtApp
                                    End If
                                    ' The state stays USERINPUT_PROD, so the edit box is refilled
                                    ' with dtApp and the user can enter the value again.
                                    If gidLngg = LNGG.US Then
                                        strData = String.Format("{0:00}/{1:00}/{2:00}", dtApp.Month, dtApp.Day, dtApp.Year)
                                    Else
                                        strData = String.Format("{0:00}-{1:00}-{2:00}", dtApp.Day, dtApp.Month, dtApp.Year)
                                    End If
                                    strOra = String.Format("{0:00}:{1:00}", dtApp.Hour, dtApp.Minute)
                                    i = CTL.LBLDATAORAAPP
                                    gCtl.Ctl(i).ctl.Text = strData & " " & strOra
                                    str = lng_Gets(IDS.Data_Ora) & " : " & lng_Gets(IDS.Errore)
                                    app_MsgBox(True, MSGBOXTYP.ALARM, str, 3000)
                                End Try

                        End Select
                    End If
                Case STS.done
                    ' Ends the loop after this pass. It hides any open message box or progress
                    ' bar, resets x so the next init is logged, and hands pagNext to app_StartPag.
                    fExit = False
                    If gblnMsgBoxView Then app_MsgBox(False)
                    If gblnPrgBarView Then app_ProgressBar(False)
                    intSts = -1
                    x = -2
                    app_StartPag(gPag, -1, pagNext)

            End Select
            ' esce dal ciclo
            If Not fExit Then Exit Do
            ' azzera richieste comandi
            chkey = -1
        Loop
        Return
    End Sub

    ''' <summary>
    ''' The format {2:00} only pads the year to at least two digits, so 2024 stays 2024. For 5 March
    ''' 2024 at 14:07 the result is "03/05/2024" in US and "05-03-2024" otherwise, with "14:07" as
    ''' the time.
    ''' </summary>
    Private Sub DammiDataOra()

        If gidLngg = LNGG.US Then
            strData = String.Format("{0:00}/{1:00}/{2:00}", dtApp.Month, dtApp.Day, dtApp.Year)
        Else
            strData = String.Format("{0:00}-{1:00}-{2:00}", dtApp.Day, dtApp.Month, dtApp.Year)
        End If
        strOra = String.Format("{0:00}:{1:00}", dtApp.Hour, dtApp.Minute)
    End Sub
    ''' <summary>
    ''' Builds "dd-MM-yyyy" from appSysTime. For US it parses that string with the invariant culture
    ''' and rewrites it as "MM/dd/yyyy".
    ''' </summary>
    Private Sub DammiDataOraProduction()

        Dim strDayProd As String = CType((appSysTime.Day), String).PadLeft(2, "0")
        Dim strMonthProd As String = CType((appSysTime.Month), String).PadLeft(2, "0")
        Dim strYearProd As String = CType((appSysTime.Year), String).PadLeft(4, "0")
        Dim strHourProd As String = CType((appSysTime.Hour), String).PadLeft(2, "0")
        Dim strMinProd As String = CType((appSysTime.Minute), String).PadLeft(2, "0")

        strDateProd = strDayProd & "-" & strMonthProd & "-" & strYearProd
        strTimeProd = strHourProd & ":" & strMinProd
        Try
            If gidLngg = LNGG.US Then
                strDateProd = Format(Date.ParseExact(strDateProd, "dd-MM-yyyy", Globalization.CultureInfo.InvariantCulture), "MM/dd/yyyy")
            End If

        Catch ex As Exception
            If gidLngg = LNGG.US Then
                strDateProd = String.Format("{0:00}/{1:00}/{2:00}", dtApp.Month, dtApp.Day, dtApp.Year)
            End If
        End Try
    End Sub


#End Region   ' PROCEDURE UTENTE (FINE)

End Module

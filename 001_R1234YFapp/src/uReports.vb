' Shows a read-only list of saved reports and leaves again when the user presses ESC.
' uReports_Automa is a state machine driven by repeated calls: INIT clears the form, LAYOUT builds
' the controls through CtlSetup and fills the list through GetReports, USERINPUT waits for a
' button index, and done tears the page down and starts the next page. Within one call the machine
' keeps running through states while bRefresh is set, and returns when a state needs user input.
' The only state kept between calls is intSts, the list box, and the static last-logged state.
Option Explicit On

Module uReports
    Private Enum STS
        init = 0
        LAYOUT = 1
        USERINPUT = 2
        done = 3
    End Enum
    Private Enum CTL
        LBLTITLE = 0
        BTNESC = 1
        last = 2
    End Enum
    ''' <summary>
    ''' Current state of the machine, kept between calls so that a later call resumes where the
    ''' previous one stopped; it is set to -1 after done.
    ''' </summary>
    Private intSts As STS
    ''' <summary>
    ''' The report list is created and disposed here rather than through gCtl, so CtlSetup and the
    ''' done state must stay paired.
    ''' </summary>
    Friend WithEvents lstReports As ListBox
    Private Function CtlSetup() As Integer
        Dim i As Integer
        '
        app_InitCtls(CTL.last - 1)
        '
        i = CTL.LBLTITLE
        gCtl.Ctl(i).Text = lng_Gets(IDS.Reports)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.MSG, 10, 38, , 35, BTNHORMAP.last, CODCOLOR.BLUE, , , ContentAlignment.TopRight)
        '
        i = CTL.BTNESC
        gCtl.Ctl(i).Text = lng_Gets(IDS.Esc)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.BTNH, , , , , BTNHORMAP.ESC, CODCOLOR.BLACK, , , ContentAlignment.TopRight)
        '
        lstReports = New ListBox
        With lstReports
            .Font = gFntCN10
            .ForeColor = Color.FromArgb(0, 100, 0)
            .BackColor = SystemColors.Window ' CE's list default; Mono's would take the form's black
            .Location = New Point(2, 65)
            .Name = "lstReports"
            .Size = New Size(316, 140)
            .TabIndex = 0
            ' The list stays hidden until GetReports succeeds, so an empty page never shows a
            ' blank list.
            .Visible = False
        End With
        '
        '
        With fMain
            .SuspendLayout()
            .Controls.Add(lstReports)
            ' Adds only LBLTITLE and BTNESC, the entries below CTL.last, and makes each visible.
            For i = 0 To CTL.last - 1
                gCtl.Ctl(i).ctl.Visible = True
                .Controls.Add(gCtl.Ctl(i).ctl)
            Next
            .ResumeLayout(False)
        End With
        '
    End Function
    ''' <summary>
    ''' intMode selects what the call does before the loop: iINIT restarts at init, iSETSTS forces
    ''' the state given in intParam, and iMSGBOX passes a pressed control index in intParam; iNormal
    ''' just runs the current state.
    ''' </summary>
    Public Sub uReports_Automa(Optional intMode As Integer = uAutoma.AUTOMAMODE.iNormal, Optional intParam As Integer = -1, Optional intOption As Integer = -1)
        ' Starts at -2, which no state uses, so the first state of every entry is logged; done
        ' resets it for the same reason.
        Static sintSTSold As Integer = -2
        Dim intMSGBOX As Integer = -1
        Dim sintMSGBOX As IOMSG = -1
        Dim sintMSGBOXOPTION As Integer = -1
        Dim sPag As PAG = PAG.init
        Dim bRefresh As Boolean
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
        ' E' stato chiamato da UIN (pagina Reports)
        ' Reports vengono caricati
            '
            '**** INIT
            '
            Case STS.init '12
                ' bRefresh makes the same call continue straight into LAYOUT.
                app_TogliControlli(fMain, False)
                '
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
                ' On success the call ends here in USERINPUT with bRefresh False, waiting for the
                ' next call that carries a button index.
                If GetReports() = True Then
                    lstReports.Visible = True
                    lstReports.Focus()
                    intSts = STS.USERINPUT
                Else
                    ' When there are no reports, the page goes straight to done and returns to
                    ' gPagp.
                    app_MsgBox(True, MSGBOXTYP.ALARM, lng_Gets(IDS.Nessun_report_disponibile), 2000)
                    bRefresh = True
                    intSts = STS.done
                    '
                    sPag = app_GotoPag(gPagp)
                End If
                '
                '
                '**** USER INPUT
                '
            Case STS.USERINPUT '12
                If intMSGBOX > -1 Then  '13
                    ' When a message box is showing, the first press only closes it and the input
                    ' is consumed.
                    If gblnMsgBoxView Then app_MsgBox(False, MSGBOXTYP.INFO, "", -1) : Exit Sub
                    'calcolo messaggio
                    Select Case intMSGBOX
                        '
                        '***** ESC
                        '
                        Case CTL.BTNESC '14
                            bRefresh = True
                            intSts = STS.done
                            sPag = app_GotoPag(gPagp)
                    End Select
                End If
                '
                '**** DONE
                '
            Case STS.done '12
                ' lstReports is not part of gCtl, so it is removed and disposed here on its own.
                fMain.Controls.Remove(lstReports)
                ' After Dispose the field must be created again by CtlSetup before it is used.
                lstReports.Dispose()
                bRefresh = False
                If gblnMsgBoxView Then app_MsgBox(False, MSGBOXTYP.INFO, "", -1)        'pulisco eventuali msgbox che non sono stati visibili
                If gblnPrgBarView Then app_ProgressBar(False, PROGRESSTYP.SETUP, 0, 100) 'pulisco eventuali progress bar che non sono stati visibili
                intSts = -1

                ' The state is cleared before app_StartPag, so this page is left finished even if
                ' the next page calls back in.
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
            ' The index is cleared before looping so the next state does not act on the same press
            ' again.
            intMSGBOX = -1
            GoTo NextStep
        End If
    End Sub
    Private Function GetReports() As Boolean
        '
        ' Carica Elenco Reports
        '
        Dim astrLine() As String = Nothing
        Dim lngNumRecord As Integer
        '
        Dim strDate As String = ""
        Dim strLine As String = ""
        Dim strLineWeight As String = ""
        '
        GetReports = False

        lstReports.Items.Clear()
        ' Returns True whenever the file has any line, even if no line yields an entry.
        lngNumRecord = app_ReadTextFileInLines(App.strPath & "R1234YFreports.csv", astrLine)
        If lngNumRecord > 0 Then
            GetReports = True

            For i As Integer = 0 To astrLine.Length - 1
                strLine = ""
                strLineWeight = ""

                Dim values() As String = astrLine(i).Split(";")
                ' Field 1 is expected to have three slash-separated parts, and each line needs at
                ' least nine fields. With field 1 "A/B/C" and field 2 "T", the entry shows "C/B/A
                ' T", or "B/C/A T" in English.
                Dim dates() As String = values(1).Split("/")
                strDate = dates(2) & "/" & dates(1) & "/" & dates(0) & " " & values(2)
                If gidLngg = LNGG.EN Then strDate = dates(1) & "/" & dates(2) & "/" & dates(0) & " " & values(2)

                ' Field 7 fills the IDS.Recuperati line and field 8 fills the IDS.Caricati line,
                ' each label padded with dots to 20 characters before the value and its unit.
                If values(7) <> "" Then
                    strLineWeight = lng_Gets(IDS.Recuperati).PadRight(20, ".") & app_ValVideo(DIMENSION.PESOK, values(7)) & " " & app_GetsUdm(DIMENSION.PESOK)
                End If

                If values(8) <> "" Then
                    strLine = lng_Gets(IDS.Caricati).PadRight(20, ".") & app_ValVideo(DIMENSION.PESOK, values(8)) & " " & app_GetsUdm(DIMENSION.PESOK)
                End If

                ' A line with neither weight is skipped entirely, date included.
                If strLineWeight <> "" Or strLine <> "" Then
                    lstReports.Items.Add(strDate)
                    ' Field 16 (VIN) and field 15 (operator) are shown only in the PSA
                    ' configuration, and only when the line has at least 17 fields.
                    If gUnitConfiguration = UNITCONFIGRATION.PSA And values.Length >= 17 Then
                        lstReports.Items.Add(lng_Gets(IDS.VIN) & "..." & values(16))
                    End If
                    If strLine <> "" Then lstReports.Items.Add(strLine)
                    If strLineWeight <> "" Then lstReports.Items.Add(strLineWeight)
                    If gUnitConfiguration = UNITCONFIGRATION.PSA And values.Length >= 17 Then
                        lstReports.Items.Add(lng_Gets(IDS.Unit_Operator) & "..." & values(15))
                    End If
                    ' A blank item separates one report's group of lines from the next.
                    lstReports.Items.Add(" ")
                End If
            Next
        End If

    End Function


End Module

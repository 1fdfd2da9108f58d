' Edits the six garage detail strings held in gastrGarage, then either saves them or prints a
' header page. LAYOUT builds label/text pairs with CtlSetup and copies gastrGarage into
' astrGarageApp, and USERINPUT reacts to idle io messages and to button or key codes.
' OnChangeValues refreshes astrGarageApp from the text boxes and reports whether any slot differs.
' That result decides whether OK saves, writing each changed slot to gastrGarage and to ini
' entries 12 to 17, or prints through Stampa. While a print runs, the three buttons stay disabled
' until tmrAnag fires after two seconds.
#Region " Imports "

Imports System.Threading
Imports System.Exception


#End Region ' Imports

#Region " Custom Types "

#End Region ' Custom Types

Module uAnagrafica

#Region " Declarations "

    ''' <summary>
    ''' Labels and text boxes alternate: slot n has its label at 2n and its text box at 2n+1. The
    ''' layout loop, the slot arrays and the ini mapping all rely on this order ending at BTNESC
    ''' (12).
    ''' </summary>
    Private Enum CTL
        LBLGARAGEDES
        TXTGARAGE
        LBLINDIRIZZODES
        TXTINDIRIZZO
        LBLCITTADES
        TXTCITTA
        LBLTELDES
        TXTTEL
        LBLFAXDES
        TXTFAX
        LBLWEBDES
        TXTWEB
        BTNESC
        BTNOK
        BTNRES
        last
    End Enum

    Private Enum STS
        init
        LAYOUT
        USERINPUT
        done
    End Enum
    ''' <summary>
    ''' Slots of gastrGarage, in the order of the fields.
    ''' </summary>
    Private Enum CFGCLIENT
        garage = 0
        indirizzo = 1
        citta = 2
        tel = 3
        fax = 4
        web = 5
    End Enum
    ''' <summary>
    ''' Line format for prn_AddLine: a dashed line, repeated as many times as the text says.
    ''' </summary>
    Private Enum PRN_CODE
        TRATTEGGIATO = &H100
    End Enum
    Private intSts As STS

    ''' <summary>
    ''' True while the text boxes differ from gastrGarage; it switches the OK button between saving
    ''' and printing.
    ''' </summary>
    Private blnOnChangeValues As Boolean = False
    ''' <summary>
    ''' Set while the F7 input mode is on; idSIP holds the index of the control the mode was opened
    ''' on.
    ''' </summary>
    Private blnSIP As Boolean = False
    Private idSIP As Integer = 0

    ''' <summary>
    ''' A new timer is created for each print; WithEvents lets tmrAnag_Tick handle whichever
    ''' instance is assigned.
    ''' </summary>
    Private WithEvents tmrAnag As System.Windows.Forms.Timer
    Private str As String

    ''' <summary>
    ''' Layout grid: rows start at y 45 and split the band up to 205 into six rows of (205-45)\6 =
    ''' 26 pixels; labels sit at x 3 and text boxes at x 130.
    ''' </summary>
    Private Const LAY_YBASE As Integer = 45
    Private Const LAY_YBOTTOM As Integer = 205
    Private Const LAY_NUMxCOL As Integer = 6
    Private Const LAY_CTLDX As Integer = 3
    Private Const LAY_CTLX As Integer = 130

    ''' <summary>
    ''' Working copy of the slots: BTNESC \ 2 - 1 = 5, so it has indices 0 to 5, one per label/text
    ''' pair.
    ''' </summary>
    Private astrGarageApp(CTL.BTNESC \ 2 - 1) As String

#End Region ' Declarations


#Region "Ctl"
    ''' <summary>
    ''' Fills each text box from gastrGarage, lays the pairs out in the grid, adds the OK, ESC and
    ''' reset buttons, and shows all fifteen controls.
    ''' </summary>
    Private Function CtlSetup() As Integer
        Dim i As Integer
        Dim id As Integer
        Dim x, y, h As Integer
        Dim iCol As Integer

        y = LAY_YBASE
        h = (LAY_YBOTTOM - y) \ LAY_NUMxCOL

        ' inizializza controls
        app_InitCtls(CTL.last - 1)

        id = CTL.TXTGARAGE
        gCtl.Ctl(id).Text = gastrGarage(CFGCLIENT.garage)
        id = CTL.LBLGARAGEDES
        gCtl.Ctl(id).Text = lng_Gets(lng.IDS.Officina)

        id = CTL.TXTINDIRIZZO
        gCtl.Ctl(id).Text = gastrGarage(CFGCLIENT.indirizzo)
        id = CTL.LBLINDIRIZZODES
        gCtl.Ctl(id).Text = lng_Gets(lng.IDS.Indirizzo)

        id = CTL.TXTCITTA
        gCtl.Ctl(id).Text = gastrGarage(CFGCLIENT.citta)
        id = CTL.LBLCITTADES
        gCtl.Ctl(id).Text = lng_Gets(lng.IDS.Citta)

        id = CTL.TXTTEL
        gCtl.Ctl(id).Text = gastrGarage(CFGCLIENT.tel)
        id = CTL.LBLTELDES
        gCtl.Ctl(id).Text = lng_Gets(lng.IDS.Tel)

        id = CTL.TXTFAX
        gCtl.Ctl(id).Text = gastrGarage(CFGCLIENT.fax)
        id = CTL.LBLFAXDES
        gCtl.Ctl(id).Text = lng_Gets(lng.IDS.Fax)

        id = CTL.TXTWEB
        gCtl.Ctl(id).Text = gastrGarage(CFGCLIENT.web)
        id = CTL.LBLWEBDES
        gCtl.Ctl(id).Text = lng_Gets(lng.IDS.E_Mail)


        For i = 0 To CTL.BTNESC - 1
            ' The row is i \ 2, so a label and its text box share a row; for example i = 7
            ' (TXTTEL) gives row 3 and y = 45 + 3*26 = 123.
            y = LAY_YBASE + ((i \ 2) Mod LAY_NUMxCOL) * h
            Select Case (i Mod 2)
                Case 0 ' lbl
                    app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.DES, _
                                      LAY_CTLDX, y, 120, -1, _
                                      BTNHORMAP.last, CODCOLOR.BLACK)
                Case 1 ' edit text
                    ' Text boxes use the INPUTIME layout type when the language is LNGG.KO and
                    ' INPUTUSER otherwise; labels are 120 wide and boxes 170 by 20.
                    If gidLngg = LNGG.KO Then
                        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.INPUTIME, _
                                  LAY_CTLX, y, 170, 20, _
                                  BTNHORMAP.last, CODCOLOR.BLACK)
                    Else
                        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.INPUTUSER, _
                                  LAY_CTLX, y, 170, 20, _
                                  BTNHORMAP.last, CODCOLOR.BLACK)
                    End If

            End Select
        Next

        id = CTL.BTNOK
        ' OK starts with the Ok_Print caption because nothing has changed yet; it switches to Ok
        ' once an edit is detected.
        gCtl.Ctl(id).Text = lng_Gets(lng.IDS.Ok_Print)
        app_LayoutAndSetCtl(id, CTLLAYOUTTYPE.BTNH, _
                          -1, -1, -1, -1, _
                          BTNHORMAP.OK, CODCOLOR.BLACK)

        id = CTL.BTNESC
        gCtl.Ctl(id).Text = lng_Gets(lng.IDS.Esc)
        app_LayoutAndSetCtl(id, CTLLAYOUTTYPE.BTNH, _
                          -1, -1, -1, -1, _
                          BTNHORMAP.ESC, CODCOLOR.BLACK)

        id = CTL.BTNRES
        gCtl.Ctl(id).Text = "help=reset"
        app_LayoutAndSetCtl(id, CTLLAYOUTTYPE.BTNH, _
                          -1, -1, -1, -1, _
                          BTNHORMAP.H1, CODCOLOR.BLACK)


        fMain.SuspendLayout()
        For i = 0 To CTL.last - 1
            gCtl.Ctl(i).ctl.Visible = True
            fMain.Controls.Add(gCtl.Ctl(i).ctl)
        Next
        fMain.ResumeLayout(False)

    End Function
#End Region ' Ctl

#Region " Automa "

    ''' <summary>
    ''' Same calling contract as the other automata: mode 1 starts, mode 2 forces a state, mode 3
    ''' passes a control index or key code, and mode 4 passes an io message plus a tag.
    ''' </summary>
    Sub uAnagrafica_Automa(Optional ByVal intMode As Integer = 0, _
 Optional ByVal intParam As Integer = -1, Optional ByVal intOption As Integer = -1)

        Const enableDebug As Boolean = True
        Static intStsOld As Integer = -2
        Dim blnLoop As Boolean
        Dim i As Integer
        Dim j As Integer
        Dim val As Boolean
        Dim valL As Integer

        Dim appPagP As PAG = PAG.init
        Dim appMsg As Integer = -1
        Dim ioMsg As IOMSG = -1
        Dim appTag As Integer = -1

        Select Case intMode
            'start
            Case 1
                intSts = STS.init
            Case 2
                intSts = intParam
            Case 3
                appMsg = intParam
            Case 4
                ioMsg = intParam
                appTag = intOption
        End Select

        Do

            blnLoop = False
            Application.DoEvents()

            If enableDebug Then
                If intSts <> intStsOld Then
                    intStsOld = intSts
                    io_DebugString("   #app STS: " & intSts.ToString)
                End If
            End If
            Select Case intSts
                Case STS.init
                    app_TogliControlli(fMain)
                    blnLoop = True
                    intSts = STS.LAYOUT

                Case STS.LAYOUT

                    CtlSetup()

                    gblnOnChangePag = False

                    ' Copies gastrGarage into the working array so that the first comparison
                    ' reports no change.
                    For i = 0 To gastrGarage.Length - 1
                        astrGarageApp(i) = gastrGarage(i)
                    Next
                    blnOnChangeValues = False

                    gMultiEdit = True

                    gCtl.Ctl(CTL.TXTGARAGE).ctl.Focus()
                    intSts = STS.USERINPUT

                Case STS.USERINPUT

                    'OK -- on change _________________________________________
                    If ioMsg = IOMSG.IDLE Then
                        ' Fields are compared again on each idle message. Only the step from
                        ' unchanged to changed restores the large Ok caption and hides reset;
                        ' going back to unchanged leaves the buttons as they are.
                        val = OnChangeValues()
                        If val <> blnOnChangeValues Then
                            If val Then
                                gCtl.Ctl(CTL.BTNOK).ctl.Font = New Font(gstrFontUsed, 14, FontStyle.Bold)
                                gCtl.Ctl(CTL.BTNOK).ctl.Text = lng_Gets(lng.IDS.Ok)
                                gCtl.Ctl(CTL.BTNRES).ctl.Visible = False
                            End If
                        End If
                        blnOnChangeValues = val
                    End If

                    If (appMsg > -1) Then
                        Select Case appMsg
                            Case CTL.BTNESC
                                ' ESC is ignored while it is disabled during a print. The previous
                                ' page is taken here, and done, reached in this same call, passes
                                ' it to app_StartPag.
                                If gCtl.Ctl(CTL.BTNESC).ctl.Enabled Then
                                    blnLoop = True
                                    intSts = STS.done
                                    appPagP = app_GotoPag(gPagp)

                                End If

                            ' Code 117 clears all six fields and marks the screen as changed;
                            ' nothing is saved until OK is pressed.
                            Case 117

                                If gCtl.Ctl(CTL.BTNRES).ctl.Enabled Then

                                    gCtl.Ctl(CTL.TXTGARAGE).ctl.Text = ""
                                    gCtl.Ctl(CTL.TXTINDIRIZZO).ctl.Text = ""
                                    gCtl.Ctl(CTL.TXTCITTA).ctl.Text = ""
                                    gCtl.Ctl(CTL.TXTTEL).ctl.Text = ""
                                    gCtl.Ctl(CTL.TXTFAX).ctl.Text = ""
                                    gCtl.Ctl(CTL.TXTWEB).ctl.Text = ""

                                    gCtl.Ctl(CTL.BTNOK).ctl.Font = New Font(gstrFontUsed, 14, FontStyle.Bold)
                                    gCtl.Ctl(CTL.BTNOK).ctl.Text = lng_Gets(lng.IDS.Ok)
                                    gCtl.Ctl(CTL.BTNRES).ctl.Visible = False

                                    blnOnChangeValues = True

                                End If

                            Case CTL.BTNOK
                                ' OK is ignored while the F7 input mode is active.
                                If blnSIP Then Exit Sub

                                ' This also refreshes astrGarageApp, which the save loop below
                                ' reads.
                                blnOnChangeValues = OnChangeValues()
                                If blnOnChangeValues Then

                                    For i = 0 To astrGarageApp.Length - 1
                                        If astrGarageApp(i) <> gastrGarage(i) Then

                                            gastrGarage(i) = astrGarageApp(i)
                                            Select Case i
                                                ' Slot i comes from the text box index \ 2, so
                                                ' garage (1\2 = 0) maps to ini entry 12 and web
                                                ' (11\2 = 5) to 17; j is always 12 + i.
                                                Case CTL.TXTGARAGE \ 2
                                                    j = 12
                                                Case CTL.TXTINDIRIZZO \ 2
                                                    j = 13
                                                Case CTL.TXTCITTA \ 2
                                                    j = 14
                                                Case CTL.TXTTEL \ 2
                                                    j = 15
                                                Case CTL.TXTFAX \ 2
                                                    j = 16
                                                Case CTL.TXTWEB \ 2
                                                    j = 17
                                            End Select
                                            gauIni(j).Val = gastrGarage(i)
                                            app_IniWriteVal(j)

                                        End If
                                    Next
                                    app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(lng.IDS.Valori_memorizzati), 2500)

                                    ' After saving, the screen returns to print mode: the small
                                    ' Ok_Print caption, with reset shown and enabled.
                                    gCtl.Ctl(CTL.BTNOK).ctl.Font = New Font(gstrFontUsed, 10, FontStyle.Bold)
                                    gCtl.Ctl(CTL.BTNOK).ctl.Text = lng_Gets(lng.IDS.Ok_Print)
                                    blnOnChangeValues = False
                                    gCtl.Ctl(CTL.BTNRES).ctl.Enabled = True
                                    gCtl.Ctl(CTL.BTNRES).ctl.Visible = True

                                ElseIf gCtl.Ctl(CTL.BTNOK).ctl.Enabled Then
                                    ' With no changes, OK prints; the three buttons stay disabled
                                    ' until the timer tick, so a second press cannot start another
                                    ' print.
                                    gCtl.Ctl(CTL.BTNOK).ctl.Enabled = False
                                    gCtl.Ctl(CTL.BTNESC).ctl.Enabled = False
                                    gCtl.Ctl(CTL.BTNRES).ctl.Enabled = False
                                    Application.DoEvents()
                                    Stampa()
                                    tmrAnag = New System.Windows.Forms.Timer()
                                    tmrAnag.Interval = 2000
                                    tmrAnag.Enabled = True
                                End If

                            Case Keys.F7

                                If Not blnSIP Then
                                    blnSIP = True
                                    ' Looks for the focused clsEditMobile. If none is found, the
                                    ' loop ends with idSIP equal to CTL.last (15) and the mode is
                                    ' cancelled; a second F7 turns the mode off.
                                    For idSIP = 0 To CTL.last - 1 Step 1
                                        If gCtl.Ctl(idSIP).ctl.Focused AndAlso TypeOf gCtl.Ctl(idSIP).ctl Is clsEditMobile Then
                                            CType(gCtl.Ctl(idSIP).ctl, clsEditMobile).SIP = True
                                            Exit For
                                        End If
                                    Next

                                    If idSIP < CTL.last Then
                                        app_SipMobile(True, gCtl.Ctl(idSIP).ctl)
                                    Else
                                        blnSIP = False
                                    End If
                                Else
                                    blnSIP = False
                                    app_SipMobile(False)
                                End If
                        End Select

                    End If

                ' Leaves the F7 input mode and closes any message box or progress bar before
                ' starting the page; if done is reached through mode 2, appPagP is still PAG.init.
                Case STS.done
                    ' program exit
                    blnLoop = False
                    blnSIP = False
                    app_SipMobile(False)
                    If gblnMsgBoxView Then
                        app_MsgBox(False, MSGBOXTYP.INFO)
                    End If
                    If gblnPrgBarView Then
                        app_ProgressBar(False)
                    End If
                    intSts = -1
                    intStsOld = -2
                    app_StartPag(gPag, , appPagP)

            End Select
            If Not blnLoop Then Exit Do

            appMsg = -1

        Loop

    End Sub

#End Region ' Automa

#Region "func"

    ''' <summary>
    ''' Reads the six text boxes into astrGarageApp with trailing spaces removed and returns True at
    ''' the first slot that differs from gastrGarage. Leading spaces still count as a change, and
    ''' the refreshed array is what the OK save copies back.
    ''' </summary>
    Private Function OnChangeValues() As Boolean
        Dim i As Integer
        Dim blnOnChangeValues As Boolean = False

        astrGarageApp(0) = gCtl.Ctl(CTL.TXTGARAGE).ctl.Text.TrimEnd(" ")
        astrGarageApp(1) = gCtl.Ctl(CTL.TXTINDIRIZZO).ctl.Text.TrimEnd(" ")
        astrGarageApp(2) = gCtl.Ctl(CTL.TXTCITTA).ctl.Text.TrimEnd(" ")
        astrGarageApp(3) = gCtl.Ctl(CTL.TXTTEL).ctl.Text.TrimEnd(" ")
        astrGarageApp(4) = gCtl.Ctl(CTL.TXTFAX).ctl.Text.TrimEnd(" ")
        astrGarageApp(5) = gCtl.Ctl(CTL.TXTWEB).ctl.Text.TrimEnd(" ")


        For i = 0 To astrGarageApp.Length - 1
            If astrGarageApp(i) <> gastrGarage(i) Then
                blnOnChangeValues = True
                Exit For
            End If
        Next

        Return blnOnChangeValues
    End Function

#End Region ' func

#Region "Stampa"
    ''' <summary>
    ''' Prints the header and the title between two single dashed lines, then a second batch holding
    ''' only the dashed line with count 2.
    ''' </summary>
    Private Sub Stampa()

        prn_Intestazione(True)

        prn_AddLine(PRN_CODE.TRATTEGGIATO, "1")
        prn_AddLine(9, lng_Gets(lng.IDS.Anagrafica))
        prn_AddLine(PRN_CODE.TRATTEGGIATO, "1")

        prn_Print()

        prn_AddLine(PRN_CODE.TRATTEGGIATO, "2")

        prn_Print()

    End Sub
#End Region ' Stampa

#Region "timer"
    ''' <summary>
    ''' Fires only once, because it disables itself first; it then re-enables the three buttons that
    ''' were disabled before Stampa.
    ''' </summary>
    Private Sub tmrAnag_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tmrAnag.Tick
        tmrAnag.Enabled = False

        gCtl.Ctl(CTL.BTNOK).ctl.Enabled = True
        gCtl.Ctl(CTL.BTNESC).ctl.Enabled = True
        gCtl.Ctl(CTL.BTNRES).ctl.Enabled = True

        Application.DoEvents()
    End Sub
#End Region ' timer


End Module

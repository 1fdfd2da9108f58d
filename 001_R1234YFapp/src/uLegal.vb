' Shows the contents of legal.txt from the application folder in a scrolling, read-only textbox,
' with a title and an Esc button. uLegal_Automa is a state machine that each caller re-enters:
' init clears the form, LAYOUT fills the descriptions, builds the controls and loads the file,
' USERINPUT waits for Esc, and done starts the previous page. txtLegal is created once and reused
' on later visits.
Imports System.IO

Module uLegal

    ''' <summary>
    ''' Index of controls used by this form
    ''' </summary>
    ''' <remarks></remarks>
    Private Enum CTL

        LBLTITLE
        BTNESC
        last
    End Enum

    ''' <summary>
    ''' Enum for internal state machine
    ''' </summary>
    ''' <remarks></remarks>
    Private Enum STS

        init
        LAYOUT
        USERINPUT
        done

    End Enum

    Private intSts As STS
    ''' <summary>
    ''' Created on first layout and kept across visits; CtlSetup resets its properties and adds it
    ''' to fMain each time.
    ''' </summary>
    Private txtLegal As TextBox

    ''' <summary>
    ''' Two slots, so GMETRICA.EU and GMETRICA.EN must be 0 or 1.
    ''' </summary>
    Private astrMetricaDes(1) As String

    ''' <summary>
    ''' Lista per layout pagina
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub SetupPage()


        ' Descrizione per layout
        astrMetricaDes(GMETRICA.EU) = lng_Gets(modLingue.IDS.Metrica)
        astrMetricaDes(GMETRICA.EN) = lng_Gets(modLingue.IDS.Inglese)


        Exit Sub

    End Sub

#Region " Layout "
    '------------------------------------------------------------------------------------
    ' Nome.................: Private Function CtlSetup() As Integer 
    ' Riceve...............: -
    ' Restituisce..........: -
    ' Descrizione..........: -
    ' Note.................: 
    '------------------------------------------------------------------------------------
    Private Function CtlSetup() As Integer
        Dim n As Integer

        ' Two gCtl entries: 0 is the title text and 1 is Esc, and these literals match
        ' CTL.LBLTITLE and CTL.BTNESC.
        Call app_InitCtls(1)


        ' Testo legal
        n = 0
        gCtl.Ctl(n).Text = lng_Gets(modLingue.IDS.Legal)
        Call app_LayoutAndSetCtl(n, CTLLAYOUTTYPE.MSG, 10, 38, -1, 35, , CODCOLOR.BLUE)

        ' Bottoni
        n = 1
        gCtl.Ctl(n).Text = lng_Gets(modLingue.IDS.Esc)
        Call app_LayoutAndSetCtl(n, CTLLAYOUTTYPE.BTNH, , , , , BTNHORMAP.ESC)
        ' textbox legal

        fMain.SuspendLayout()
        ' Reuses the textbox from an earlier visit rather than making a new one.
        If IsNothing(txtLegal) Then txtLegal = New TextBox
        txtLegal.BackColor = Color.White
        txtLegal.ForeColor = Color.Black
        txtLegal.Font = New Font("Arial", 8, FontStyle.Regular)
        txtLegal.Location = New Point(23, 41)
        txtLegal.Multiline = True
        txtLegal.Name = "txtLegal"
        txtLegal.ScrollBars = ScrollBars.Vertical
        txtLegal.Size = New System.Drawing.Size(274, 150)
        txtLegal.TabIndex = 0

        ' This placeholder stays hidden until LAYOUT replaces it with the file text and shows the
        ' box.
        txtLegal.Text = "(help)"
        txtLegal.Visible = False
        fMain.Controls.Add(txtLegal)

        ' Visualizza e aggiunti controlli

        For n = 0 To CTL.last - 1
            gCtl.Ctl(n).ctl.Visible = True
            fMain.Controls.Add(gCtl.Ctl(n).ctl)
        Next n
        fMain.ResumeLayout(False)

    End Function
#End Region

    ''' <summary>
    ''' Automa a stati finiti: pagina di comando virtuale
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub uLegal_Automa(Optional ByVal intMode As Int32 = 0, _
                                                     Optional ByVal intParam As Int32 = -1, _
                                                     Optional ByVal intOption As Int32 = -1)

        ' Starts at -2 so the first pass logs the state; done resets it to -2 for the next visit.
        Static intLastSts As Integer = -2

        Dim blnLoop As Boolean
        Dim n As Integer
        Dim intNext As PAG = PAG.init
        Dim intIdc As Integer = -1
        Dim intMsg As IOMSG = CType(-1, IOMSG)
        Dim intPrm As Integer = -1

        ' Mode 1 restarts the page, mode 2 forces state intParam, mode 3 delivers control index
        ' intParam as a press, and mode 4 delivers an IO message.
        If intMode = 1 Then intSts = STS.init
        If intMode = 2 Then intSts = intParam
        If intMode = 3 Then intIdc = intParam
        If intMode = 4 Then intMsg = intParam : intPrm = intOption

AUTOMA:
        blnLoop = False
        Application.DoEvents()

        If intSts <> intLastSts Then
            intLastSts = intSts
            io_DebugString("   #app STS: " & intSts.ToString)
        End If


        Select Case intSts

            Case STS.init
                Call app_TogliControlli(fMain)
                blnLoop = True
                ' 1 is STS.LAYOUT, reached on the looped pass of this same call.
                intSts = 1

            Case STS.LAYOUT
                Call SetupPage()

                Call CtlSetup()

                gblnOnChangePag = False
                Dim strTmp As String = Nothing
                ' If legal.txt is missing, strTmp stays Nothing and the textbox shows empty.
                If File.Exists(App.strPath & "legal.txt") Then
                    strTmp = app_ReadTextFile(App.strPath & "legal.txt", True)
                End If

                ' Read-only, so the text can be scrolled but not edited.
                txtLegal.ReadOnly = True

                txtLegal.Text = strTmp
                txtLegal.Visible = True
                txtLegal.Focus()

                ' Loops straight into USERINPUT, which does nothing because intIdc has been
                ' cleared, and waits for a press.
                blnLoop = True
                intSts = STS.USERINPUT

            Case STS.USERINPUT

                If intIdc > -1 Then
                    ' While a message box is open, a press only closes it, and the call ends
                    ' without acting on the press.
                    If gblnMsgBoxView Then Call app_MsgBox(False) : Exit Sub

                    Select Case intIdc
                        ' 1 is BTNESC, which returns to gPagp.
                        Case 1
                                blnLoop = True
                                intSts = STS.done
                                intNext = app_GotoPag(gPagp)

                    End Select

                End If

            Case STS.done
                blnLoop = False
                If gblnMsgBoxView Then Call app_MsgBox(False)
                If gblnPrgBarView Then Call app_ProgressBar(False)
                ' -1 matches no STS case, so later mode 0 calls do nothing until the page is
                ' restarted.
                intSts = -1 : intLastSts = -2

                ' uscita
                Call app_StartPag(gPag, , intNext)

        End Select

USCITA:

        ' Clearing intIdc means the press is not handled again on the looped pass.
        If blnLoop Then intIdc = -1 : GoTo AUTOMA

    End Sub

End Module

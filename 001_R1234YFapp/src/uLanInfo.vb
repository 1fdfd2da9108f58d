''' <summary>
''' Shows the current IP address, subnet mask and default gateway read-only, on the same layout as
''' the configuration page. uLanInfo_Automa is a state machine that each caller re-enters: init
''' clears the form, LAYOUT builds the controls through CtlSetup and disables the textboxes,
''' USERINPUT reacts only to Esc and OK, and done starts the next page. The values come from
''' gstrLanConfig as it already stands. Neither button writes anything.
''' </summary>
Module uLanInfo

    ''' <summary>
    ''' Index of controls used by this form
    ''' </summary>
    ''' <remarks></remarks>
    Private Enum CTL
        ''' <summary>
        ''' Indices 0 to 5 alternate label and textbox, and the CtlSetup loop lays out even indices
        ''' as captions and odd ones as inputs, two per row.
        ''' </summary>
        LBLIPADDRESS
        TXTIPADDRESS
        LBLSUBNET
        TXTSUBNET
        LBLGATEWAY
        TXTGATEWAY
        BTNESC
        BTNOK
        LBLTITLE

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

    ''' <summary>
    ''' Persists between calls; done sets it to -1, which matches no case until a mode 1 or mode 2
    ''' call.
    ''' </summary>
    Private intSts As STS
    Private Const LAY_YBASE As Integer = 75
    Private Const LAY_YBOTTOM As Integer = 205

    ''' <summary>
    ''' With six row slots, (205 - 75) \ 6 = 21 by integer division, so the rows sit at Y 75, 96 and
    ''' 117.
    ''' </summary>
    Private Const LAY_NUMxCOL As Integer = 6
    Private Const LAY_CTLDX = 3
    Private Const LAY_CTLX = 160
    Private str As String
    Private astrLanConfig(3) As String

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
        Dim intCol As Integer
        Dim intRiga As Integer
        Dim intY As Integer
        Dim X As Integer
        Dim ytmp As Integer
        Dim Ytmp2 As Integer
        Dim dY As Integer

        intY = LAY_YBASE
        dY = (LAY_YBOTTOM - intY) \ LAY_NUMxCOL

        Call app_InitCtls(CTL.last - 1)

        ' Etichette
        n = CTL.LBLIPADDRESS
        gCtl.Ctl(n).Text = lng_Gets(modLingue.IDS.Ip_Address)
        n = CTL.TXTIPADDRESS
        ' Filled from gstrLanConfig as it stands, because this page does not reload the settings
        ' before layout.
        gCtl.Ctl(n).Text = gstrLanConfig(1)
        n = CTL.LBLSUBNET
        gCtl.Ctl(n).Text = lng_Gets(modLingue.IDS.Subnet_Mask)
        n = CTL.TXTSUBNET
        gCtl.Ctl(n).Text = gstrLanConfig(2)
        n = CTL.LBLGATEWAY
        gCtl.Ctl(n).Text = lng_Gets(modLingue.IDS.Default_Gateway)
        n = CTL.TXTGATEWAY
        gCtl.Ctl(n).Text = gstrLanConfig(3)


        For n = 0 To 5

            ' Two controls per row, so n = 4,5 fall on row 2; the Mod keeps the row index below
            ' LAY_NUMxCOL.
            intRiga = (n \ 2) Mod LAY_NUMxCOL
            Ytmp2 = intY + intRiga * dY
            intCol = n Mod 2
            Select Case intCol
                Case 0
                    ' caption
                    ' caption can be on the left, above and on the right of control with alignement
                    Call app_LayoutAndSetCtl(n, CTLLAYOUTTYPE.DES, LAY_CTLDX, Ytmp2 + LAY_CTLDX, 150)

                    gCtl.Ctl(n).ctl.Font = New Font(gstrFontUsed, 11, FontStyle.Bold)

                Case 1
                    ' textbox
                    Call app_LayoutAndSetCtl(n, CTLLAYOUTTYPE.INPUTUSER, LAY_CTLX, Ytmp2, 140, 23)
            End Select
        Next n
        ' Bottoni
        n = CTL.LBLTITLE
        gCtl.Ctl(n).Text = lng_Gets(modLingue.IDS.Ethernet_Configuration)
        Call app_LayoutAndSetCtl(n, CTLLAYOUTTYPE.TITLE, 10, 35, , 25, , CODCOLOR.BLUE)

        n = CTL.BTNOK
        gCtl.Ctl(n).Text = lng_Gets(modLingue.IDS.Ok)
        Call app_LayoutAndSetCtl(n, CTLLAYOUTTYPE.BTNH, , , , , BTNHORMAP.OK)

        n = CTL.BTNESC
        gCtl.Ctl(n).Text = lng_Gets(modLingue.IDS.Esc)
        Call app_LayoutAndSetCtl(n, CTLLAYOUTTYPE.BTNH, , , , , BTNHORMAP.ESC)

        ' Visualizza e aggiunti controlli
        fMain.SuspendLayout()
        ' The controls are added inside SuspendLayout/ResumeLayout so the form lays out once.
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
    Public Sub uLanInfo_Automa(Optional ByVal intMode As Int32 = 0, _
                                                     Optional ByVal intParam As Int32 = -1, _
                                                     Optional ByVal intOption As Int32 = -1)

        Static intLastSts As Integer = -2

        Dim blnLoop As Boolean
        Dim n As Integer
        Dim intNext As PAG = PAG.init
        Dim intIdc As Integer = -1
        Dim intMsg As IOMSG = CType(-1, IOMSG)
        Dim intPrm As Integer = -1

        ' Mode 1 restarts the page, mode 2 forces state intParam, mode 3 delivers control index
        ' intParam as a press, and mode 4 delivers IO message intParam.
        If intMode = 1 Then intSts = STS.init
        If intMode = 2 Then intSts = intParam
        If intMode = 3 Then intIdc = intParam
        If intMode = 4 Then intMsg = intParam : intPrm = intOption

AUTOMA:
        blnLoop = False
        Application.DoEvents()


        Select Case intSts

            Case STS.init
                Call app_TogliControlli(fMain)
                blnLoop = True
                ' 1 is STS.LAYOUT, so blnLoop carries this same call into layout.
                intSts = 1

            Case STS.LAYOUT


                Call CtlSetup()
                gblnOnChangePag = False

                ' Copies gstrLanConfig into the four-slot astrLanConfig, which assumes no more
                ' than four entries.
                For n = 0 To gstrLanConfig.Length - 1
                    astrLanConfig(n) = gstrLanConfig(n)
                Next


                ' The textboxes are disabled, so the values are shown but cannot be edited.
                gCtl.Ctl(CTL.TXTGATEWAY).ctl.Enabled = False
                gCtl.Ctl(CTL.TXTIPADDRESS).ctl.Enabled = False
                gCtl.Ctl(CTL.TXTSUBNET).ctl.Enabled = False

                intSts = STS.USERINPUT

                io_GoProcedure(IOPROC.IDLE, 1000)

            Case STS.USERINPUT
                ' IDLE messages are accepted here but cause no work on this page.
                If intMsg = IOMSG.IDLE Then

                End If

                If intIdc > -1 Then

                    Select Case intIdc

                        Case CTL.BTNESC
                            ' Each button acts only while enabled; Esc goes back to gPagp.
                            If gCtl.Ctl(CTL.BTNESC).ctl.Enabled Then
                                blnLoop = True
                                intSts = STS.done
                                intNext = app_GotoPag(gPagp)
                            End If

                        Case CTL.BTNOK
                            ' OK saves nothing here and only moves to the setup menu.
                            If gCtl.Ctl(CTL.BTNOK).ctl.Enabled Then

                                blnLoop = True
                                intSts = STS.done
                                intNext = app_GotoPag(PAG.MENUSETUP)

                            End If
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
                Call io_GoProcedure(IOPROC.IDLE)
                Call app_StartPag(gPag, , intNext)

        End Select

USCITA:
        ' Clearing intIdc stops the same press from being handled again on the looped pass.
        If blnLoop Then intIdc = -1 : GoTo AUTOMA

    End Sub


End Module

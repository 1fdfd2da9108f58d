''' <summary>
''' Drives the page where the user edits the static IP address, subnet mask and default gateway, and
''' saves any changes to the network configuration file. uLanConfig_Automa is a state machine that
''' each caller re-enters: init clears the form, LAYOUT loads the current settings and builds the
''' controls through CtlSetup, USERINPUT handles IDLE messages and button presses, and done tears
''' the page down and starts the next one. The state lives in intSts between calls. gstrLanConfig
''' holds the settings as loaded, and astrLanConfig holds the values typed by the user.
''' OnChangeValues copies the textboxes into astrLanConfig, and OK writes only the slots that differ
''' from gstrLanConfig.
''' </summary>
Module uLanConfig

    ''' <summary>
    ''' Index of controls used by this form
    ''' </summary>
    ''' <remarks></remarks>
    Private Enum CTL
        ''' <summary>
        ''' Indices 0 to 5 alternate label and textbox, and the CtlSetup layout loop depends on
        ''' this: an even index gets caption layout, an odd index gets input layout, and each pair
        ''' shares a row.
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

        ''' <summary>
        ''' last counts the controls before it, so CTL.last = 9 and the display loop adds indices 0
        ''' to 8.
        ''' </summary>
        last
    End Enum
    ''' <summary>
    ''' Enum for internal state machine
    ''' </summary>
    ''' <remarks></remarks>
    Private Enum STS
        ''' <summary>
        ''' init is 0 and LAYOUT is 1, and the init branch sets intSts = 1 by number, so this order
        ''' must be kept.
        ''' </summary>
        init
        LAYOUT
        USERINPUT
        done

    End Enum

    ''' <summary>
    ''' Module-level state that persists between calls of uLanConfig_Automa; done sets it to -1,
    ''' which matches no case until a mode 1 or mode 2 call sets it again.
    ''' </summary>
    Private intSts As STS
    Private Const LAY_YBASE As Integer = 75
    Private Const LAY_YBOTTOM As Integer = 205

    Private Const LAY_NUMxCOL As Integer = 5
    Private Const LAY_CTLDX = 3
    Private Const LAY_CTLX = 160
    Private str As String
    ''' <summary>
    ''' Four slots in the same layout as gstrLanConfig: 1 is the IP, 2 the subnet, 3 the gateway,
    ''' and OnChangeValues sets 0 to Static.
    ''' </summary>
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
        ' Integer row pitch: (205 - 75) \ 5 = 26.
        dY = (LAY_YBOTTOM - intY) \ LAY_NUMxCOL

        Call app_InitCtls(CTL.last - 1)

        ' Etichette
        n = CTL.LBLIPADDRESS
        gCtl.Ctl(n).Text = lng_Gets(modLingue.IDS.Ip_Address)
        n = CTL.TXTIPADDRESS
        ' The textboxes take gstrLanConfig slots 1 to 3, which LAYOUT has just refreshed through
        ' app_LoadNetworkSetting.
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

            ' Two controls per row: n = 0,1 go on row 0 (Y 75), n = 2,3 on row 1 (Y 101), and n =
            ' 4,5 on row 2 (Y 127); captions sit LAY_CTLDX (3) lower.
            intRiga = (n \ 2) Mod LAY_NUMxCOL
            Ytmp2 = intY + intRiga * dY
            intCol = n Mod 2
            Select Case intCol
                Case 0
                    ' caption
                    ' caption can be on the left, above and on the right of control with alignement
                    Call app_LayoutAndSetCtl(n, CTLLAYOUTTYPE.DES, LAY_CTLDX, Ytmp2 + LAY_CTLDX, 150)

                    ' This runs after the layout call, so this bold font is the one left on the
                    ' caption.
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
        ' Adding inside SuspendLayout/ResumeLayout keeps the form from laying out again after each
        ' Add.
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
    Public Sub uLanConfig_Automa(Optional ByVal intMode As Int32 = 0, _
                                                     Optional ByVal intParam As Int32 = -1, _
                                                     Optional ByVal intOption As Int32 = -1)

        ' Starts at -2, which no state equals, so the first pass logs the state; done resets it to
        ' -2 so the next visit logs again.
        Static intLastSts As Integer = -2

        Dim blnChanged As Boolean
        Dim blnLoop As Boolean
        Dim n As Integer
        Dim intNext As PAG = PAG.init
        Dim intIdc As Integer = -1
        Dim intMsg As IOMSG = CType(-1, IOMSG)
        Dim intPrm As Integer = -1

        ' Mode 1 restarts the page, mode 2 forces state intParam, mode 3 delivers control index
        ' intParam as a press, and mode 4 delivers IO message intParam with intOption; mode 0 just
        ' reruns the current state.
        If intMode = 1 Then intSts = STS.init
        If intMode = 2 Then intSts = intParam
        If intMode = 3 Then intIdc = intParam
        If intMode = 4 Then intMsg = intParam : intPrm = intOption

AUTOMA:
        blnLoop = False
        ' Lets pending UI events run on every pass through the loop.
        Application.DoEvents()

        If intSts <> intLastSts Then
            intLastSts = intSts
            io_DebugString("   #app STS: " & intSts.ToString)
        End If


        Select Case intSts

            Case STS.init
                Call app_TogliControlli(fMain)
                blnLoop = True
                ' 1 is STS.LAYOUT, and blnLoop makes the same call go on into layout.
                intSts = 1

            Case STS.LAYOUT

                ' This must come before CtlSetup, because the textboxes are filled from
                ' gstrLanConfig.
                Call app_LoadNetworkSetting()

                Call CtlSetup()
                gblnOnChangePag = False


                ' Snapshot, so astrLanConfig starts equal to gstrLanConfig; it assumes
                ' gstrLanConfig has no more than four entries.
                For n = 0 To gstrLanConfig.Length - 1
                    astrLanConfig(n) = gstrLanConfig(n)
                Next


                gMultiEdit = True
                gCtl.Ctl(CTL.TXTIPADDRESS).ctl.Focus()
                intSts = STS.USERINPUT

                ' IDLE messages then arrive through intMode 4 and make USERINPUT re-read the
                ' textboxes.
                io_GoProcedure(IOPROC.IDLE, 1000)

            Case STS.USERINPUT
                If intMsg = IOMSG.IDLE Then

                    blnChanged = OnChangeValues()


                End If

                If intIdc > -1 Then

                    Select Case intIdc

                        ' Each button acts only while enabled; Esc returns to gPagp and writes
                        ' nothing.
                        Case CTL.BTNESC
                            If gCtl.Ctl(CTL.BTNESC).ctl.Enabled Then
                                blnLoop = True
                                intSts = STS.done
                                intNext = app_GotoPag(gPagp)
                            End If

                        Case CTL.BTNOK
                            If gCtl.Ctl(CTL.BTNOK).ctl.Enabled Then
                                ' Re-reading here makes the written values match the screen even
                                ' if no IDLE message came after the last edit.
                                OnChangeValues()
                                ' AddressType is always written as Static, and each field below is
                                ' written only when it differs from gstrLanConfig; for example,
                                ' editing only the gateway writes just the Gateway key.
                                Call app_IniWriteGeneral2("\NANDFlash\ac\FEC1.cfg", "TYPE", "AddressType", "Static")
                                If astrLanConfig(1) <> gstrLanConfig(1) Then
                                    Call app_IniWriteGeneral2("\NANDFlash\ac\FEC1.cfg", "IPInformation", "Ip", astrLanConfig(1))
                                End If
                                If astrLanConfig(2) <> gstrLanConfig(2) Then
                                    Call app_IniWriteGeneral2("\NANDFlash\ac\FEC1.cfg", "IPInformation", "Subnet", astrLanConfig(2))

                                End If

                                If astrLanConfig(3) <> gstrLanConfig(3) Then
                                    Call app_IniWriteGeneral2("\NANDFlash\ac\FEC1.cfg", "IPInformation", "Gateway", astrLanConfig(3))
                                End If

                                ' This runs only after all the changed keys have been written.
                                Call app_ChangeNetworkSetting()

                                Call app_MsgBox(True, MSGBOXTYP.INFO, modLingue.lng_Gets(modLingue.IDS.Static_IP_set_correctly), 2500)
                                blnLoop = True
                                intSts = STS.done
                                intNext = app_GotoPag(PAG.MENUSETUP)

                            End If
                    End Select

                End If

            Case STS.done
                blnLoop = False
                ' Closes any open message box or progress bar before the page is left.
                If gblnMsgBoxView Then Call app_MsgBox(False)
                If gblnPrgBarView Then Call app_ProgressBar(False)
                ' -1 matches no STS case, so later mode 0 calls do nothing until a mode 1 or mode
                ' 2 call.
                intSts = -1 : intLastSts = -2

                ' uscita
                Call io_GoProcedure(IOPROC.IDLE)
                Call app_StartPag(gPag, , intNext)

        End Select

USCITA:
        ' Clearing intIdc means a press is handled once, even though the loop runs the state
        ' machine again.
        If blnLoop Then intIdc = -1 : GoTo AUTOMA

    End Sub


    ''' <summary>
    ''' Dati cambiati: gestione abilitazione pulsante per untente
    ''' </summary>
    ''' <remarks></remarks>
    Private Function OnChangeValues() As Boolean
        Dim n As Integer
        Dim blnChage As Boolean = False

        ' in origine
        astrLanConfig(0) = "Static"
        astrLanConfig(1) = gCtl.Ctl(CTL.TXTIPADDRESS).ctl.Text.TrimEnd(" "c)
        astrLanConfig(2) = gCtl.Ctl(CTL.TXTSUBNET).ctl.Text.TrimEnd(" "c)
        astrLanConfig(3) = gCtl.Ctl(CTL.TXTGATEWAY).ctl.Text.TrimEnd(" "c)

        ' Cambiato?
        For n = 0 To astrLanConfig.Length - 1
            ' Stops at the first differing slot; slot 0 compares "Static" with gstrLanConfig(0).
            If astrLanConfig(n) <> gstrLanConfig(n) Then blnChage = True : Exit For
        Next n

        Return blnChage

    End Function

End Module

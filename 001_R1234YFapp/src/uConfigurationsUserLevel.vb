' Runs a settings screen as a state machine: it shows four on/off rows (external refrigerant
' identifier, WIFI menu, CORE menu, Asanetwork service) and flips the selected row when OK is
' pressed. The caller drives uConfigurationsUserLevel_Automa, first with UI.MODE.INIT and then
' with button results. The init state clears the form. LAYOUT builds the controls through CtlSetup
' and fills the list through Setup_Configurations, USERINPUT handles Esc and OK, and done tears
' the list down and starts the next page. The module fields intSts, lstM and aulstMdata carry
' state between calls, and CtlSetup must run before Setup_Configurations because it creates lstM.
Imports Microsoft.VisualBasic.DateAndTime
Imports System.Runtime.InteropServices

Imports Microsoft.VisualBasic
Imports System
Imports System.IO
Imports System.Windows.Forms
Imports System.Math
Imports System.Drawing

Module uConfigurationsUserLevel


#Region " Declarations "

    ''' <summary>
    ''' States of the automa, stepped in the order init, LAYOUT, USERINPUT, done; the current one
    ''' lives in intSts between calls.
    ''' </summary>
    Private Enum STS
        init
        LAYOUT
        USERINPUT
        done
    End Enum

    ''' <summary>
    ''' Indices into gCtl.Ctl for this screen's fixed controls; last is one past the final index, so
    ''' the CtlSetup loop covers 0 through last - 1.
    ''' </summary>
    Private Enum CTL
        LBLTITLE
        BTNESC
        BTNOK
        last
    End Enum

    ''' <summary>
    ''' Row indices of the settings list; each row's index equals its value here, and the same value
    ''' is stored in intdat to choose the save branch on OK. last sizes aulstMdata.
    ''' </summary>
    Private Enum IDSTATION
        External_Refrigerant
        WIFI
        CORE
        ASANET
        last
    End Enum

    ''' <summary>
    ''' intMode of the automa, as UI.MODE.
    ''' </summary>
    Private NotInheritable Class UI
        ''' <summary>
        ''' INIT forces the init state, OPEN jumps to the state given in intParam, INPUTRESULT
        ''' passes a button index in intParam, and KEYCODE passes a key code plus an option.
        ''' </summary>
        Public Enum MODE
            INIT = 1
            OPEN = 2
            INPUTRESULT = 3
            KEYCODE = 4
        End Enum
    End Class

    ''' <summary>
    ''' Control index passed with UI.MODE.INPUTRESULT: the Esc and OK buttons.
    ''' </summary>
    Private Enum MSG
        ''' <summary>
        ''' The values equal the CTL indices, so a button index arriving as intParam compares
        ''' directly against these.
        ''' </summary>
        USRBTN01 = CTL.BTNESC
        USRBTN02 = CTL.BTNOK
    End Enum

    ''' <summary>
    ''' Refrigerant identifier setting: no bit, or bit D2 for the external analyser.
    ''' </summary>
    Private Enum BITMASK
        ALL_OFF = 0
        D2_ON = &H4
    End Enum


    ''' <summary>
    ''' Kept at module level so the automa resumes in the same state on its next call; done sets it
    ''' to -1, which matches no Case.
    ''' </summary>
    Private intSts As STS
    ''' <summary>
    ''' Created fresh by CtlSetup on each LAYOUT and removed and disposed in done.
    ''' </summary>
    Private lstM As clsLstMobile

    ''' <summary>
    ''' One entry per IDSTATION row in the same order as the list items, so lstM.SelectedIndex
    ''' indexes it directly.
    ''' </summary>
    Private aulstMdata() As UDT_LSTCOLITEM

    Const LAY_SPUNTAW As Integer = 20
    Const LAY_SPUNTAX As Integer = 10
    Const LAY_MENUYBASE As Integer = 60
    Const LAY_MENUYBOTTOM As Integer = 210
    Const LAY_MENUNUMxCOL As Integer = 5
    Const LAY_MENUHCTL As Integer = 20
    Const LAY_MENUWCTL As Integer = 50
    Const LAY_MENUXCTL As Integer = 30
    Const LAY_MENUXPIC As Integer = 5
    Const LAY_MENUHPIC As Integer = 20
    Const LAY_MENUWPIC As Integer = 20

    ''' <summary>
    ''' Layout scratch values written by CtlSetup.
    ''' </summary>
    Dim y0 As Integer, y1 As Integer
    Dim h0 As Integer, h1 As Integer
    Dim w As Integer
    Dim l0 As Integer
    Dim t0 As Integer
    Dim w0 As Integer
    Dim str As String

#End Region

#Region " App Routines "

    '*******************************************************
    '
    ' Routine....: CtlSetup
    ' Return.....: Integer
    ' Parameters.:
    '
    '
    ' Note...... : 
    '
    '*******************************************************
    Private Function CtlSetup() As Integer
        ' Builds the title, Esc and OK controls in gCtl and a new settings list, then adds them
        ' all to fMain; it always returns 0.
        Dim i As Integer

        y0 = LAY_MENUYBASE
        y1 = LAY_MENUYBOTTOM

        ' Row height from the menu band, e.g. (210 - 60) \ 5 = 30 pixels with integer division.
        h1 = (y1 - y0) \ LAY_MENUNUMxCOL
        h0 = LAY_MENUHCTL
        w = LAY_MENUWCTL
        w0 = 0

        app_InitCtls(CTL.last - 1)

        i = CTL.LBLTITLE
        gCtl.Ctl(i).Text = lng_Gets(IDS.Configurations)
        ' The title takes explicit position and size; the two buttons below pass -1 and take their
        ' place from the BTNHORMAP slot.
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.TITLE, LAY_SPUNTAX, 35, -1, 25, BTNHORMAP.last, CODCOLOR.BLUE, -1, "", ContentAlignment.TopRight)

        i = CTL.BTNESC
        gCtl.Ctl(i).Text = lng_Gets(IDS.Esc)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.BTNH, -1, -1, -1, -1, BTNHORMAP.ESC, CODCOLOR.BLACK, -1, "", ContentAlignment.TopRight)

        i = CTL.BTNOK
        gCtl.Ctl(i).Text = lng_Gets(IDS.Ok)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.BTNH, -1, -1, -1, -1, BTNHORMAP.OK, CODCOLOR.BLACK, -1, "", ContentAlignment.TopRight)

        ' The list starts hidden; the LAYOUT state shows it only after Setup_Configurations
        ' reports rows to show.
        lstM = New clsLstMobile()

        lstM.Triplo = True
        lstM.BackColor = Color.White
        lstM.ColFrame = gColForeColor
        lstM.Font = New System.Drawing.Font(gstrFontUsed, 10, FontStyle.Bold)
        lstM.FontMini = New System.Drawing.Font(gstrFontUsed, 8, FontStyle.Regular)
        lstM.ForeColor = Color.Black
        lstM.ForecolorMini = Color.Blue
        lstM.Grid = True
        lstM.HeightItem = 26
        lstM.LeftTextItem = 1
        lstM.Location = New System.Drawing.Point(5, 65)
        lstM.Name = "lstM"
        lstM.ScrollVerticalVisible = True
        lstM.SelectedIndex = -1
        lstM.Size = New System.Drawing.Size(310, 140)
        lstM.Text = ""
        lstM.TopTextItem = 0
        lstM.TriploWidth1 = 260
        ' Relies on Size having been set above, so Width is 310 and the second column is 310 - 260
        ' = 50 pixels wide.
        lstM.TriploWidth2 = lstM.Width - lstM.TriploWidth1
        lstM.TriploBackcolor2 = Color.White
        lstM.ForeColor = Color.Black
        lstM.TriploForecolor2 = Color.Blue
        lstM.TriploFont2 = New System.Drawing.Font(gstrFontUsed, 8, FontStyle.Bold)
        lstM.StandardTextAlignHor = StringAlignment.Near
        lstM.Visible = False

        ' Layout is suspended while the list and all three controls are added, then resumed once.
        fMain.SuspendLayout()
        fMain.Controls.Add(lstM)

        For i = 0 To CTL.last - 1
            gCtl.Ctl(i).ctl.Visible = True
            fMain.Controls.Add(gCtl.Ctl(i).ctl)
        Next

        fMain.ResumeLayout(False)

        Return 0
    End Function

    ''' <summary>
    ''' Entry point called for each event. intMode says what happened, and intParam and intOption
    ''' carry its data (state, button index or key code). It loops over the state machine until a
    ''' state leaves blnExit False.
    ''' </summary>
    Sub uConfigurationsUserLevel_Automa(Optional ByVal intMode As Integer = 0, Optional ByVal intParam As Integer = -1, Optional ByVal intOption As Integer = -1)

        ' Static so it survives between calls; a state is logged only when it differs from the
        ' last one seen, and done resets it to -2 so the next entry logs again.
        Static intStsOld As Integer = -2
        Dim i As Integer = 0
        Dim intOptionS As Integer

        Dim blnKeyCode As IOMSG
        Dim blnInput As Boolean
        Dim blnExit As Boolean

        Dim res As Integer
        Dim pagesel As PAG
        Dim txtdata As Single

        Dim idMsg As Integer

        ' Defaults for this call: no page chosen, no key and no button message; only the branch
        ' matching intMode overrides one of them.
        pagesel = PAG.init
        blnKeyCode = -1
        intOptionS = -1
        idMsg = -1
        blnInput = False

        If intMode = UI.MODE.INIT Then
            intSts = STS.init
        End If
        If intMode = UI.MODE.OPEN Then
            intSts = CType(intParam, STS)
        End If
        If intMode = UI.MODE.INPUTRESULT Then
            idMsg = intParam
        End If
        If intMode = UI.MODE.KEYCODE Then
            blnKeyCode = intParam
            intOptionS = intOption
        End If

        ' A state that sets blnExit True makes the loop run again at once. That is how init falls
        ' straight into LAYOUT and Esc reaches done within the same call.
        Do
            blnExit = False
            System.Windows.Forms.Application.DoEvents()

            If intSts <> intStsOld Then
                intStsOld = intSts
                io_DebugString("   #app STS: " & intSts.ToString, False)
            End If

            Select Case intSts

                ' Clears the form's existing controls before the layout is built.
                Case STS.init
                    app_TogliControlli(fMain, False)
                    blnExit = True
                    intSts = STS.LAYOUT

                Case STS.LAYOUT
                    CtlSetup()
                    gblnOnChangePag = False
                    intSts = STS.USERINPUT
                    ' i is passed ByRef and comes back as the row to select, 0 after the list is
                    ' filled.
                    blnInput = Setup_Configurations(i)
                    lstM.SelectedIndex = i
                    lstM.ItemVisible(lstM.SelectedIndex)
                    If blnInput Then
                        lstM.Visible = True
                        lstM.Focus()
                    Else
                        ' The message box is shown for 3000, the page from gPagp is chosen, and
                        ' the loop goes on to done.
                        app_MsgBox(True, MSGBOXTYP.INFO, "Nothing to configure", 3000, False, "")
                        blnExit = True
                        intSts = STS.done
                        pagesel = app_GotoPag(gPagp)
                    End If

                Case STS.USERINPUT

                    ' idMsg is set only by INPUTRESULT and is cleared on each extra pass of the
                    ' loop, so a button acts once.
                    If idMsg > -1 Then

                        Select Case idMsg
                            Case MSG.USRBTN01   'esc
                                blnExit = True
                                intSts = STS.done
                                pagesel = app_GotoPag(gPagp)

                            Case MSG.USRBTN02   'ok
                                ' OK toggles the highlighted row; rows of type NOACTIVE_RADIO are
                                ' left as they are.
                                i = lstM.SelectedIndex
                                If aulstMdata(i).itemtype <> LSTITEM.NOACTIVE_RADIO Then
                                    'invert 
                                    aulstMdata(i).dat = IIf(aulstMdata(i).dat = "0", "1", "0")
                                    lstM.ItemTriploModify(i, aulstMdata(i).dat, aulstMdata(i).itemtype, "", "")

                                    ' intdat holds the row's IDSTATION, which picks the setting to
                                    ' save.
                                    Select Case CType(aulstMdata(i).intdat, IDSTATION)

                                        Case IDSTATION.External_Refrigerant

                                            ' Check_RI_setting gives -1 when the internal analyser
                                            ' is off. With both analysers off the row shows "0";
                                            ' OK makes it "1" and both flags are written as on. A
                                            ' second OK sees D2_ON and writes both as off.
                                            res = Check_RI_setting()
                                            ' With the internal analyser on and the external one
                                            ' off, the check gives ALL_OFF; turning the row on
                                            ' still writes both flags and the file.
                                            If res <> BITMASK.ALL_OFF OrElse aulstMdata(i).dat = "1" Then
                                                If aulstMdata(i).dat = "1" Then
                                                    Ref_Id_Ext(True)
                                                Else
                                                    Ref_Id_Ext(False)
                                                End If
                                            End If

                                        Case IDSTATION.WIFI
                                            'save in ini file  
                                            If aulstMdata(i).dat = "1" Then
                                                txtdata = 1
                                                gblnWIFIMenu = True
                                            Else
                                                txtdata = 0
                                                gblnWIFIMenu = False
                                            End If
                                            ' The ini value is the flag with two decimals, e.g. 1
                                            ' gives "1.00" in a culture with a dot separator.
                                            Dim valstr As String = String.Format("{0:F2}", txtdata)
                                            Dim idsval As IOSETUPVAL = IOSETUPVAL.bWIFIMenu
                                            ' The same value goes to io_SetData and to the ini key
                                            ' named after the enum member, which keeps both in
                                            ' step, as each branch below does.
                                            io_SetData(modIo.TYPEDATA.VALUE, idsval, txtdata, -1)
                                            io_IniWriteValueString("R1234YF_values.ini", Nothing, idsval.ToString, valstr)

                                        Case IDSTATION.CORE
                                            'save in ini file  
                                            If aulstMdata(i).dat = "1" Then
                                                txtdata = 1
                                                gblnCOREMenu = True
                                            Else
                                                txtdata = 0
                                                gblnCOREMenu = False
                                            End If
                                            Dim valstr As String = String.Format("{0:F2}", txtdata)
                                            Dim idsval As IOSETUPVAL = IOSETUPVAL.bCOREMenu
                                            io_SetData(modIo.TYPEDATA.VALUE, idsval, txtdata, -1)
                                            io_IniWriteValueString("R1234YF_values.ini", Nothing, idsval.ToString, valstr)

                                        Case IDSTATION.ASANET
                                            'save in ini file  
                                            If aulstMdata(i).dat = "1" Then
                                                txtdata = 1
                                                gblnAsanetwork = True
                                            Else
                                                txtdata = 0
                                                gblnAsanetwork = False
                                            End If

                                            Dim valstr As String = String.Format("{0:F2}", txtdata)
                                            Dim idsval As IOSETUPVAL = IOSETUPVAL.bAsanetFile
                                            io_SetData(modIo.TYPEDATA.VALUE, idsval, txtdata, -1)
                                            io_IniWriteValueString("R1234YF_values.ini", Nothing, idsval.ToString, valstr)
                                    End Select
                                    ' Runs after every saved toggle.
                                    gblnDbOnLine = db_GetDBList()
                                End If
                        End Select
                    End If

                ' Removes and disposes the list, closes any open message box or progress bar, and
                ' starts the chosen page.
                Case STS.done
                    fMain.Controls.Remove(lstM)
                    lstM.Dispose()
                    blnExit = False
                    If gblnMsgBoxView = True Then app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")
                    If gblnPrgBarView = True Then app_ProgressBar(False, PROGRESSTYP.SETUP, 0, 100)
                    ' -1 matches no state, so a later call without INIT or OPEN does nothing.
                    intSts = -1
                    intStsOld = -2
                    app_StartPag(gPag, -1, pagesel)

            End Select

            ' A pass that leaves blnExit False ends this call; otherwise the next pass runs with
            ' the button message cleared.
            If blnExit = False Then Exit Do
            idMsg = -1
        Loop


    End Sub

    ''' <summary>
    ''' Rebuilds aulstMdata from the current settings and loads it into lstM. It sets idselect to 0
    ''' for the first row and returns True once the rows are added.
    ''' </summary>
    Private Function Setup_Configurations(ByRef idselect As Integer) As Boolean

        Dim i As Integer
        Dim RI As Integer = -1
        Dim stationId As IDSTATION
        Dim res As Boolean

        lstM.ItemsClear()
        idselect = -1
        res = False

        i = 0
        ' ReDim without Preserve drops the rows of the previous layout, giving one empty entry per
        ' IDSTATION.
        ReDim aulstMdata(IDSTATION.last - 1)

        RI = Check_RI_setting()

        stationId = IDSTATION.External_Refrigerant
        i = stationId
        aulstMdata(i).des = lng_Gets(IDS.External_Refrigerant_Identifier)
        ' Only D2_ON shows the row as on; ALL_OFF and the -1 from an internal analyser that is off
        ' both show it as off.
        If RI = BITMASK.D2_ON Then
            aulstMdata(i).dat = "1"
        ElseIf RI = BITMASK.ALL_OFF Then
            aulstMdata(i).dat = "0"
        Else
            aulstMdata(i).dat = "0"
        End If
        aulstMdata(i).itemtype = LSTITEM.STANDARD_RADIO
        aulstMdata(i).intdat = stationId

        stationId = IDSTATION.WIFI
        i = stationId
        aulstMdata(i).des = lng_Gets(IDS.WIFI_wifi_configurations)
        ' The other rows mirror their global flags, which the OK branches keep in step with the
        ' saved values.
        aulstMdata(i).dat = IIf(gblnWIFIMenu = True, "1", "0")
        aulstMdata(i).itemtype = LSTITEM.STANDARD_RADIO
        aulstMdata(i).intdat = stationId


        stationId = IDSTATION.CORE
        i = stationId
        aulstMdata(i).des = lng_Gets(IDS.CoRe_Configuration)
        aulstMdata(i).dat = IIf(gblnCOREMenu = True, "1", "0")
        aulstMdata(i).itemtype = LSTITEM.STANDARD_RADIO
        aulstMdata(i).intdat = stationId


        stationId = IDSTATION.ASANET
        i = stationId
        aulstMdata(i).des = lng_Gets(IDS.Asanetwork_Service)
        aulstMdata(i).dat = IIf(gblnAsanetwork = True, "1", "0")
        aulstMdata(i).itemtype = LSTITEM.STANDARD_RADIO
        aulstMdata(i).intdat = stationId


        idselect = 0
        lstM.ItemsAdd(aulstMdata)

        res = True
        Return res

    End Function

    ''' <summary>
    ''' Reads the internal and external analyser settings, treating any value above zero as on. It
    ''' returns ALL_OFF (0) when only the internal one is on and D2_ON (4) when both are on. It
    ''' returns -1 when the internal one is off, whatever the external one is.
    ''' </summary>
    Private Function Check_RI_setting() As Integer

        Dim IntGA As Boolean
        Dim IntExternalGA As Boolean
        Dim RI As Integer = -1
        Dim i As Integer = 0
        Dim ioId As Integer = IOSETUPVAL.bGasAnalyser
        Dim d As Single
        Dim ival As Integer

        io_GetData(i, ioId, d, ival)
        IntGA = IIf(d > 0, True, False)

        ioId = IOSETUPVAL.bGasAnalyserExternal
        io_GetData(i, ioId, d, ival)
        IntExternalGA = IIf(d > 0, True, False)

        If IntGA And Not IntExternalGA Then RI = BITMASK.ALL_OFF
        If IntGA And IntExternalGA Then RI = BITMASK.D2_ON

        Return RI

    End Function

    ''' <summary>
    ''' Sets gblnGasAnalyser and writes only the bGasAnalyser key, as 1.00 or 0.00.
    ''' </summary>
    Private Sub Ref_Id_Int(ByVal enable As Boolean)
        'Save Ref identification Internal in ini file and set Data var
        Dim valstr As String
        Dim textduratxt As Single

        If enable Then
            textduratxt = 1
            gblnGasAnalyser = True
        Else
            textduratxt = 0
            gblnGasAnalyser = False
        End If

        valstr = String.Format("{0:F2}", textduratxt)
        Dim idval As IOSETUPVAL = IOSETUPVAL.bGasAnalyser
        io_SetData(modIo.TYPEDATA.VALUE, idval, textduratxt, -1)
        io_IniWriteValueString("R1234YF_values.ini", Nothing, idval.ToString, valstr)

    End Sub

    ''' <summary>
    ''' Both flags and both keys always get the same value, so switching the external identifier off
    ''' also switches the internal analyser off. For example, enable False writes 0.00 to
    ''' bGasAnalyser and to bGasAnalyserExternal.
    ''' </summary>
    Private Sub Ref_Id_Ext(ByVal enable As Boolean)
        'Save Ref identification External in ini file and set Data var
        Dim valstr As String
        Dim textduratxt As Single

        If enable Then
            textduratxt = 1
            gblnGasAnalyser = True
            gblnGasAnalyserExternal = True
        Else
            textduratxt = 0
            gblnGasAnalyser = False
            gblnGasAnalyserExternal = False
        End If

        valstr = String.Format("{0:F2}", textduratxt)
        Dim idval As IOSETUPVAL = IOSETUPVAL.bGasAnalyser
        io_SetData(modIo.TYPEDATA.VALUE, idval, textduratxt, -1)
        io_IniWriteValueString("R1234YF_values.ini", Nothing, idval.ToString, valstr)

        valstr = String.Format("{0:F2}", textduratxt)
        idval = IOSETUPVAL.bGasAnalyserExternal
        io_SetData(modIo.TYPEDATA.VALUE, idval, textduratxt, -1)
        io_IniWriteValueString("R1234YF_values.ini", Nothing, idval.ToString, valstr)

    End Sub

    ''' <summary>
    ''' Writes bEnableTUVPressureDecayTest as 1.00 or 0.00; unlike VDA_Pre_Charge it sets no global
    ''' flag.
    ''' </summary>
    Private Sub Periodic_Leak_Check(ByVal enable As Boolean)
        'Save tuv check in ini file and set Tuv Data var
        Dim valstr As String
        Dim textduratxt As Single

        If enable Then
            textduratxt = 1
        Else
            textduratxt = 0
        End If

        valstr = String.Format("{0:F2}", textduratxt)
        Dim idval As IOSETUPVAL = IOSETUPVAL.bEnableTUVPressureDecayTest
        io_SetData(modIo.TYPEDATA.VALUE, idval, textduratxt, -1)
        io_IniWriteValueString("R1234YF_values.ini", Nothing, idval.ToString, valstr)

    End Sub

    ''' <summary>
    ''' Sets gblnVDAChargeTest and writes bEnablePreCharge with the same value.
    ''' </summary>
    Private Sub VDA_Pre_Charge(ByVal enable As Boolean)
        'Save VDA pre-charge check in ini file and set Data var
        Dim valstr As String
        Dim textduratxt As Single

        If enable Then
            textduratxt = 1
            gblnVDAChargeTest = True
        Else
            textduratxt = 0
            gblnVDAChargeTest = False
        End If

        valstr = String.Format("{0:F2}", textduratxt)
        Dim idval As IOSETUPVAL = IOSETUPVAL.bEnablePreCharge
        io_SetData(modIo.TYPEDATA.VALUE, idval, textduratxt, -1)
        io_IniWriteValueString("R1234YF_values.ini", Nothing, idval.ToString, valstr)

    End Sub

    ''' <summary>
    ''' Writes bRecoveryPressureRiseTestEnable as 1.00 or 0.00 through io_SetData and the ini file.
    ''' </summary>
    Private Sub Recovery_Pressure_Rise_Test(ByVal enable As Boolean)
        'Save Recovery Pressure Rise check in ini file and set Data var
        Dim valstr As String
        Dim textduratxt As Single

        If enable Then
            textduratxt = 1
        Else
            textduratxt = 0
        End If

        valstr = String.Format("{0:F2}", textduratxt)
        Dim idval As IOSETUPVAL = IOSETUPVAL.bRecoveryPressureRiseTestEnable
        io_SetData(modIo.TYPEDATA.VALUE, idval, textduratxt, -1)
        io_IniWriteValueString("R1234YF_values.ini", Nothing, idval.ToString, valstr)

    End Sub

    ''' <summary>
    ''' Writes bAirFlowEnable as 1.00 or 0.00 through io_SetData and the ini file.
    ''' </summary>
    Private Sub Air_Flow(ByVal enable As Boolean)
        'Save Air flow in ini file and set Data var
        Dim valstr As String
        Dim textduratxt As Single

        If enable Then
            textduratxt = 1
        Else
            textduratxt = 0
        End If

        valstr = String.Format("{0:F2}", textduratxt)
        Dim idval As IOSETUPVAL = IOSETUPVAL.bAirFlowEnable
        io_SetData(modIo.TYPEDATA.VALUE, idval, textduratxt, -1)
        io_IniWriteValueString("R1234YF_values.ini", Nothing, idval.ToString, valstr)

    End Sub

    ''' <summary>
    ''' Builds the release text in gstrRelApp and writes it to FullPackageVers.txt in the
    ''' application path. The title loses "_REF_ID" and has its underscores turned into hyphens. For
    ''' example, "AB_REF_ID_C" with version 2 and release 5 gives "AB-C 2.5".
    ''' </summary>
    Private Sub Set_StandBy_Title(ByVal strTitle As String)
        Dim ver As Integer, rel As Integer
        Dim w1 As StreamWriter

        strTitle = strTitle.Replace("_REF_ID", "")
        strTitle = strTitle.Replace("_", "-")

        gstrRelApp = app_GetProductVersion(ver, rel)
        ' When either version part is negative, only the cleaned title is kept.
        If ver > -1 And rel > -1 Then
            gstrRelApp = strTitle & " " & ver & "." & rel
        Else
            gstrRelApp = strTitle
        End If
        If File.Exists(App.strPath & "FullPackageVers.txt") = True Then
            File.Delete(App.strPath & "FullPackageVers.txt")
        End If
        ' The file is recreated on each call and holds only gstrRelApp.
        w1 = File.CreateText(App.strPath & "FullPackageVers.txt")
        w1.Write(gstrRelApp)
        w1.Close()

    End Sub

#End Region

End Module

' Runs the configuration page: a small state machine builds a title, Esc and Ok buttons and a
' three-column list of on/off options, then toggles the selected option each time Ok is pressed.
' uConfigurations_Automa is the single entry point; callers reset it with mode 1, and later calls
' deliver a button index that the current state consumes. Setup_Configurations fills the
' module-level array aulstMdata from globals and IO values, and the Ok handler edits that same
' array, redraws the matching row and persists each change through io_SetData plus a write to
' R1234YF_values.ini. The Ref_Id and other setter helpers share that persist pattern.
Imports StoreDataModule

Module uConfigurations
#Region "VERSION"
'#Version 1.00.00
'---------------------
'DATA Ver. 1.00.00 01/02/2010
'RELEASE: 0.0.10.27
'METER FOR CHECK
'
#End Region
    'STATUS
    Private Enum STS
        ''' <summary>
        ''' init clears the form and falls through to LAYOUT in the same call; LAYOUT builds and
        ''' shows the page, then waits; USERINPUT handles button presses; done tears the page down
        ''' and starts the next page.
        ''' </summary>
        init = 0                    'inizializzo gli oggetti
        LAYOUT = 1
        USERINPUT = 2
        done = 3
    End Enum
    ''' <summary>
    ''' Kept between calls; done sets it to -1, which matches no case, so later calls do nothing
    ''' until mode 1 or 2 sets a real state.
    ''' </summary>
    Private intSts As STS
    'CONTROLS
    Private lstM As clsLstMobile
    ''' <summary>
    ''' One entry per IDSTATION, with the array index equal to the enum value; dat holds "1" or "0"
    ''' as the checked state and intdat repeats the IDSTATION so the Ok handler can dispatch on it.
    ''' </summary>
    Private aulstMdata() As UDT_LSTCOLITEM
    ''' <summary>
    ''' The order here is the row order in the list, and the Ok handler hardcodes rows 0 and 1 for
    ''' the two refrigerant identifiers, so reordering breaks their mutual exclusion; last sizes the
    ''' array at 6 entries.
    ''' </summary>
    Private Enum IDSTATION
        Internal_Refrigerant = 0
        External_Refrigerant = 1
        DYE = 2
        Warranty_Code = 3
        Charge_Max_15_Bar = 4
        view_separator = 5
        last = 6
    End Enum
    ''' <summary>
    ''' Values are indexes into gCtl.Ctl and are what mode 3 passes as intParam; last is the count,
    ''' 3.
    ''' </summary>
    Private Enum CTL
        LBLTITLE = 0
        BTNESC = 1
        BTNOK = 2
        last = 3
    End Enum
    Private Const LAY_SPUNTAW = 20                      'SPUNTA BOTTONI
    Private Const LAY_SPUNTAX = 10
    Private Const LAY_MENUYBASE = 60
    Private Const LAY_MENUYBOTTOM = 210
    Private Const LAY_MENUNUMxCOL = 5
    Private Const LAY_MENUHCTL = 20
    Private Const LAY_MENUWCTL = 50
    Private Const LAY_MENUXCTL = 30
    Private Const LAY_MENUXPIC = 5                      'POSIZIONE PICTURE RISPETTO BTN
    Private Const LAY_MENUHPIC = 20
    Private Const LAY_MENUWPIC = 20
    Private y0 As Integer                     'y lavoro
    Private y1 As Integer                     'y riferimento
    Private h0 As Integer
    Private h1 As Integer
    Private w As Integer
    Private l0 As Integer
    Private t0 As Integer
    Private w0 As Integer
    Private str As String
    Private Function CtlSetup() As Integer
        Dim i As Integer
        Dim k As Integer
        y0 = LAY_MENUYBASE
        y1 = LAY_MENUYBOTTOM
        ' Integer division: (210 - 60) \ 5 = 30.
        h1 = (y1 - y0) \ LAY_MENUNUMxCOL
        h0 = LAY_MENUHCTL
        w = LAY_MENUWCTL
        w0 = 0
        ' Receives the highest index, CTL.last - 1 = 2, so the indexes 0 to 2 used below stay in
        ' range.
        app_InitCtls(CTL.last - 1)
        'LBL titolo
        i = CTL.LBLTITLE
        gCtl.Ctl(i).Text = lng_Gets(IDS.Configurations)
        ' The title sits at LAY_SPUNTAX = 10 and LAY_SPUNTAX + 25 = 35, with a height of 25.
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.TITLE, _
                            LAY_SPUNTAX, LAY_SPUNTAX + 25, _
                            -1, 25, _
                            BTNHORMAP.last, _
                            CODCOLOR.BLUE, -1, "", ContentAlignment.TopRight)
        'BTN ESC
        i = CTL.BTNESC
        gCtl.Ctl(i).Text = lng_Gets(IDS.Esc)
        ' Esc and Ok are placed by their BTNHORMAP slot, with no explicit coordinates.
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.BTNH, -1, -1, -1, -1, BTNHORMAP.ESC, CODCOLOR.BLACK, -1, "", ContentAlignment.TopRight)
        'BTN OK
        i = CTL.BTNOK
        gCtl.Ctl(i).Text = lng_Gets(IDS.Ok)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.BTNH, -1, -1, -1, -1, BTNHORMAP.OK, CODCOLOR.BLACK, -1, "", ContentAlignment.TopRight)
        'LISTMENU

        'Set a list with three colomn
        lstM = New clsLstMobile
        ' Triplo switches the list to a three-column row layout; the second column's width and
        ' colours are set below.
        lstM.Triplo = True
        lstM.BackColor = Color.White
        lstM.ColFrame = gColForeColor
        lstM.Font = New Drawing.Font(gstrFontUsed, 10, FontStyle.Bold)
        lstM.FontMini = New Drawing.Font(gstrFontUsed, 8, FontStyle.Regular)
        lstM.ForeColor = Color.Black
        lstM.ForecolorMini = Color.Blue
        lstM.Grid = True
        lstM.HeightItem = 26
        lstM.LeftTextItem = 1
        ' Top edge is 25 + 20 + 20 = 65, below the title.
        lstM.Location = New System.Drawing.Point(5, 25 + LAY_SPUNTAW + 20)
        lstM.Name = "lstM"
        lstM.ScrollVerticalVisible = True
        lstM.SelectedIndex = -1
        lstM.Size = New System.Drawing.Size(310, 140)
        lstM.Text = ""
        lstM.TopTextItem = 0
        lstM.TriploWidth1 = 260
        ' Read after Size was set, so Width is 310 and the second column gets 310 - 260 = 50;
        ' moving this above the Size line would use the control's earlier width.
        lstM.TriploWidth2 = lstM.Width - lstM.TriploWidth1
        lstM.TriploBackcolor2 = Color.White
        lstM.ForeColor = Color.Black
        lstM.TriploForecolor2 = Color.Blue
        lstM.TriploFont2 = New Drawing.Font(gstrFontUsed, 8, FontStyle.Bold)
        lstM.StandardTextAlignHor = StringAlignment.Near
        ' Stays hidden until LAYOUT has loaded the items and selected a row.
        lstM.Visible = False
        ' Layout is suspended so the list and the three controls are added in one batch.
        fMain.SuspendLayout()
        fMain.Controls.Add(lstM)
        ' Adds CTL indexes 0 to 2 to the form and makes each visible.
        For k = 0 To CTL.last - 1
            gCtl.Ctl(k).ctl.Visible = True
            fMain.Controls.Add(gCtl.Ctl(k).ctl)
        Next
        fMain.ResumeLayout(False)
    End Function

    ''' <summary>
    ''' intMode 1 resets to init, 2 forces the state to intParam, 3 passes a CTL index as intParam,
    ''' and 4 stores intParam and intOption as an IO message and its data; mode 0 just runs the
    ''' current state.
    ''' </summary>
    Public Sub uConfigurations_Automa(Optional ByVal intMode As Integer = 0, _
                                        Optional ByVal intParam As Integer = -1, _
                                        Optional ByVal intOption As Integer = -1)
        ' Static, so it survives between calls; it serves only to log state changes, and -2 makes
        ' sure the first state is logged.
        Static intStsOld As Integer = -2
        Dim blnNext As Boolean
        Dim intUserSel As Integer
        Dim intCtlIndex As Integer
        Dim intAction As modIo.IOMSG
        Dim intData As Integer
        Dim pagnext As modApp.PAG
        Dim strValue As String

        ' Defaults so that a mode which does not supply a value leaves -1, which the states treat
        ' as "nothing pressed".
        pagnext = PAG.init
        intCtlIndex = -1
        intAction = CType(-1, modIo.IOMSG)
        intData = -1
        If intMode = 1 Then
            intSts = STS.init
        End If
        If intMode = 2 Then
            ' intParam is assigned to the state without a range check.
            intSts = intParam
        End If
        If intMode = 3 Then
            intCtlIndex = intParam
        End If
        If intMode = 4 Then
            intAction = intParam
            intData = intOption
        End If
        ' Each pass runs one state; the loop repeats only when that state sets blnNext, as with
        ' init→LAYOUT or Esc→done within a single call.
        Do
            blnNext = False
            'gestione fast dei sts
            Application.DoEvents()
            If intSts <> intStsOld Then
                intStsOld = intSts
                io_DebugString("   #app STS: " & intSts.ToString, False)
            End If
            Select Case intSts
                Case STS.init
                    ' Clears the form's existing controls before the page builds its own.
                    app_TogliControlli(fMain, False)
                    blnNext = True
                    intSts = STS.LAYOUT
                Case STS.LAYOUT
                    CtlSetup()
                    gblnOnChangePag = False
                    intSts = STS.USERINPUT
                    ' Must follow CtlSetup, which creates lstM; it returns the row to select, 0.
                    Setup_Configurations(intUserSel)
                    lstM.SelectedIndex = intUserSel
                    lstM.ItemVisible(lstM.SelectedIndex)
                    lstM.Visible = True
                    lstM.Focus()
                Case STS.USERINPUT
                    ' Only a button index from mode 3 is acted on; otherwise the state simply
                    ' waits for the next call.
                    If intCtlIndex > -1 Then
                        Select Case intCtlIndex
                            Case CTL.BTNESC
                                blnNext = True
                                intSts = STS.done
                                ' The target page is computed here and used by done on the next
                                ' pass of this same call.
                                pagnext = app_GotoPag(gPagp)
                            Case CTL.BTNOK
                                intUserSel = lstM.SelectedIndex
                                If aulstMdata(intUserSel).itemtype <> LSTITEM.NOACTIVE_RADIO Then
                                    ' Flips "0" to "1" or "1" to "0", then redraws the row so the
                                    ' list matches the array.
                                    aulstMdata(intUserSel).dat = IIf(aulstMdata(intUserSel).dat = "0", "1", "0")
                                    lstM.ItemTriploModify(intUserSel, aulstMdata(intUserSel).dat, aulstMdata(intUserSel).itemtype, "", "")
                                    Select Case aulstMdata(intUserSel).intdat
                                        Case IDSTATION.Internal_Refrigerant
                                            If aulstMdata(intUserSel).dat = "1" Then
                                                ' Order matters: Ref_Id_Ext(False) also clears
                                                ' gblnGasAnalyser and bGasAnalyser, so
                                                ' Ref_Id_Int(True) must run afterwards to set them
                                                ' again.
                                                Ref_Id_Ext(False)
                                                Ref_Id_Int(True)
                                                ' Keeps the two refrigerant rows mutually exclusive
                                                ' by unchecking the External row, index 1.
                                                aulstMdata(1).dat = "0"
                                                lstM.ItemTriploModify(1, aulstMdata(1).dat, aulstMdata(1).itemtype, "", "")
                                            Else
                                                Ref_Id_Int(False)
                                            End If
                                        Case IDSTATION.External_Refrigerant
                                            If aulstMdata(intUserSel).dat = "1" Then
                                                Ref_Id_Ext(True)
                                                ' Unchecks the Internal row, index 0, for the same
                                                ' exclusion.
                                                aulstMdata(0).dat = "0"
                                                lstM.ItemTriploModify(0, aulstMdata(0).dat, aulstMdata(0).itemtype, "", "")
                                            Else
                                                Ref_Id_Ext(False)
                                            End If
                                        Case IDSTATION.DYE
                                            'Dye LCS
                                            Dim sngdata As Single
                                            Dim idioIOSETUPVAL As IOSETUPVAL
                                            If aulstMdata(intUserSel).dat = "1" Then
                                                ' Inverted: a checked dye row writes 0 to
                                                ' bNoLoadCellDye, and an unchecked row writes 1.
                                                sngdata = 0
                                                gblnDyeEnabled = True
                                            Else
                                                sngdata = 1
                                                gblnDyeEnabled = False
                                            End If
                                            ' The two-decimal format gives "1.00" or "0.00", using
                                            ' the current culture's decimal separator.
                                            strValue = String.Format("{0:F2}", sngdata)
                                            io_SetData(modIo.TYPEDATA.VALUE, IOSETUPVAL.bNoLoadCellDye, sngdata)
                                            io_IniWriteValueString("R1234YF_values.ini", Nothing, IOSETUPVAL.bNoLoadCellDye.ToString, strValue)
                                        Case IDSTATION.Charge_Max_15_Bar
                                            Dim sngdata As Single
                                            Dim idioIOSETUPVAL As IOSETUPVAL
                                            If aulstMdata(intUserSel).dat = "1" Then
                                                sngdata = 1
                                                gblnChargeMax15Bar = True
                                            Else
                                                sngdata = 0
                                                gblnChargeMax15Bar = False
                                            End If
                                            strValue = String.Format("{0:F2}", sngdata)
                                            io_SetData(modIo.TYPEDATA.VALUE, IOSETUPVAL.bChargeMax15Bar, sngdata)
                                            io_IniWriteValueString("R1234YF_values.ini", Nothing, IOSETUPVAL.bChargeMax15Bar.ToString, strValue)
                                        Case IDSTATION.view_separator
                                            'View separator
                                            Dim sngdata As Single
                                            Dim idioIOSETUPVAL As IOSETUPVAL
                                            If aulstMdata(intUserSel).dat = "1" Then
                                                sngdata = 1
                                                gblnViewSeparator = True
                                            Else
                                                sngdata = 0
                                                gblnViewSeparator = False
                                            End If
                                            strValue = String.Format("{0:F2}", sngdata)
                                            idioIOSETUPVAL = IOSETUPVAL.bViewSeparator
                                            io_SetData(modIo.TYPEDATA.VALUE, idioIOSETUPVAL, sngdata)
                                            io_IniWriteValueString("R1234YF_values.ini", Nothing, idioIOSETUPVAL.ToString, strValue)
                                        Case IDSTATION.Warranty_Code
                                            Dim sngdata As Single
                                            Dim idioIOSETUPVAL As IOSETUPVAL
                                            If aulstMdata(intUserSel).dat = "1" Then
                                                sngdata = 1
                                                DataStoreAccess.WarrantyCodeEnabled = True
                                            Else
                                                sngdata = 0
                                                DataStoreAccess.WarrantyCodeEnabled = False
                                            End If
                                            strValue = String.Format("{0:F2}", sngdata)
                                            io_SetData(modIo.TYPEDATA.VALUE, IOSETUPVAL.bWarrantyCodeEnable, sngdata)
                                            io_IniWriteValueString("R1234YF_values.ini", Nothing, IOSETUPVAL.bWarrantyCodeEnable.ToString, strValue)
                                            ' Enabling the warranty code also enables data storage
                                            ' and the VIN module; disabling it clears only the VIN
                                            ' module and leaves the data-store setting as it was.
                                            If (DataStoreAccess.WarrantyCodeEnabled) Then
                                                io_SetData(modIo.TYPEDATA.VALUE, IOSETUPVAL.bStoreDataEnable, sngdata)
                                                io_IniWriteValueString("R1234YF_values.ini", Nothing, IOSETUPVAL.bStoreDataEnable.ToString, strValue)
                                                DataStoreAccess.DataStoreEnabled = True
                                                io_SetData(modIo.TYPEDATA.VALUE, IOSETUPVAL.bVinModuleEnable, sngdata)
                                                io_IniWriteValueString("R1234YF_values.ini", Nothing, IOSETUPVAL.bVinModuleEnable.ToString, strValue)
                                                gblnVinModuleEnable = True
                                            Else
                                                io_SetData(modIo.TYPEDATA.VALUE, IOSETUPVAL.bVinModuleEnable, sngdata)
                                                io_IniWriteValueString("R1234YF_values.ini", Nothing, IOSETUPVAL.bVinModuleEnable.ToString, strValue)
                                                gblnVinModuleEnable = False
                                            End If
                                    End Select
                                    ' Runs after every accepted toggle, whichever row changed, and
                                    ' stores the result in gblnDbOnLine.
                                    gblnDbOnLine = db_GetDBList()
                                End If
                        End Select
                    End If
                Case STS.done
                    ' lstM is created anew in each LAYOUT, so it is removed and disposed here.
                    fMain.Controls.Remove(lstM)
                    lstM.Dispose()
                    'RELEASE ALL CONTROLS
                    blnNext = False
                    If gblnMsgBoxView Then
                        app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")
                    End If
                    If gblnPrgBarView Then
                        app_ProgressBar(False, PROGRESSTYP.SETUP, 0, 100)
                    End If
                    ' -1 parks the machine in no state; resetting intStsOld makes the next state
                    ' change get logged.
                    intSts = -1
                    intStsOld = -2
                    ' Hands control to the next page, using the pagnext set by the Esc handler.
                    app_StartPag(gPag, -1, pagnext)
            End Select
            If blnNext = False Then
                Exit Do
            Else
                ' Clears the button index so the next pass does not replay the same click.
                intCtlIndex = -1
            End If
        Loop
        Return
    End Sub
    'SETUP LIST ITEM
    Private Function Setup_Configurations(ByRef idselect As Integer) As Boolean
        ' Rebuilds the list from current settings: each row gets its caption, its "1"/"0" state,
        ' the radio item type and its own IDSTATION in intdat, then the whole array goes to the
        ' list in a single ItemsAdd call.
        Dim actuallstmdata As Integer
        Dim actid As IDSTATION
        Dim id_ref As Integer = -1
        Setup_Configurations = True
        lstM.ItemsClear()
        idselect = -1
        Setup_Configurations = True
        actuallstmdata = 0
        ' Reallocates the array to 6 entries, dropping any previous row data.
        ReDim aulstMdata(IDSTATION.last - 1)
        ' Returns 0 or 1 to check the Internal or External row; -1 leaves both rows unchecked.
        id_ref = Check_RI_setting()
        actid = IDSTATION.Internal_Refrigerant
        actuallstmdata = actid
        aulstMdata(actuallstmdata).des = lng_Gets(IDS.Internal_Refrigerant_Identifier)
        ' For example, id_ref = 0 checks this row and leaves the External row at "0".
        If id_ref = actuallstmdata Then
            aulstMdata(actuallstmdata).dat = "1"
        Else
            aulstMdata(actuallstmdata).dat = "0"
        End If
        aulstMdata(actuallstmdata).itemtype = LSTITEM.STANDARD_RADIO
        aulstMdata(actuallstmdata).intdat = actid
        actid = IDSTATION.External_Refrigerant
        actuallstmdata = actid
        aulstMdata(actuallstmdata).des = lng_Gets(IDS.External_Refrigerant_Identifier)
        If id_ref = actuallstmdata Then
            aulstMdata(actuallstmdata).dat = "1"
        Else
            aulstMdata(actuallstmdata).dat = "0"
        End If
        aulstMdata(actuallstmdata).itemtype = LSTITEM.STANDARD_RADIO
        aulstMdata(actuallstmdata).intdat = actid
        actid = IDSTATION.DYE
        actuallstmdata = actid
        aulstMdata(actuallstmdata).des = lng_Gets(IDS.Cella_Tracciante)
        aulstMdata(actuallstmdata).dat = IIf(gblnDyeEnabled, "1", "0")
        aulstMdata(actuallstmdata).itemtype = LSTITEM.STANDARD_RADIO
        aulstMdata(actuallstmdata).intdat = actid
        actid = IDSTATION.Warranty_Code
        actuallstmdata = actid
        aulstMdata(actuallstmdata).des = lng_Gets(IDS.WCode_WarrantyCode_Enable)
        aulstMdata(actuallstmdata).dat = IIf(DataStoreAccess.WarrantyCodeEnabled, "1", "0")
        aulstMdata(actuallstmdata).itemtype = LSTITEM.STANDARD_RADIO
        aulstMdata(actuallstmdata).intdat = actid
        actid = IDSTATION.Charge_Max_15_Bar
        actuallstmdata = actid
        ' This caption is a literal, not taken from lng_Gets.
        aulstMdata(actuallstmdata).des = "Charge Max 15 Bar"
        aulstMdata(actuallstmdata).dat = IIf(gblnChargeMax15Bar, "1", "0")
        aulstMdata(actuallstmdata).itemtype = LSTITEM.STANDARD_RADIO
        aulstMdata(actuallstmdata).intdat = actid
        'AGGIUNGO PRESSIONE NEL SEPARATORE
        actid = IDSTATION.view_separator
        actuallstmdata = actid
        aulstMdata(actuallstmdata).des = lng_Gets(IDS.Pressione_Separatore)
        aulstMdata(actuallstmdata).dat = IIf(gblnViewSeparator, "1", "0")
        aulstMdata(actuallstmdata).itemtype = LSTITEM.STANDARD_RADIO
        aulstMdata(actuallstmdata).intdat = actid
        ' Selects the first row when the page opens.
        idselect = 0
        lstM.ItemsAdd(aulstMdata)
    End Function
    ''' <summary>
    ''' Reads two IO values and turns them into a row index: first &gt; 0 and second not &gt; 0
    ''' gives 0, both &gt; 0 gives 1, and any other case gives -1, for example first 0 and second 1.
    ''' </summary>
    Private Function Check_RI_setting() As Integer
        Dim bin_ext As Boolean
        Dim bin_int As Boolean
        Dim intdata As Integer
        Dim data As Single
        Dim default_data As Single
        Const VAL_INTFREON = 45
        ' Equals LAY_MENUWCTL, so changing that layout constant also changes which IO value is
        ' read here.
        Const VAL_EXTFREON = LAY_MENUWCTL
        Check_RI_setting = -1
        ' intdata is 0 here, so 0 is passed as the default value.
        default_data = intdata
        io_GetData(0, VAL_INTFREON, data, default_data)
        intdata = default_data
        bin_ext = IIf(data > 0, True, False)
        default_data = intdata
        io_GetData(0, VAL_EXTFREON, data, default_data)
        intdata = default_data
        bin_int = IIf(data > 0, True, False)
        ' Comparison binds tighter than And, so this reads as bin_ext And (bin_int = False).
        If bin_ext And bin_int = False Then
            Check_RI_setting = 0
        End If
        If bin_ext And bin_int Then
            Check_RI_setting = 1
        End If
    End Function
    ''' <summary>
    ''' Sets gblnGasAnalyser and persists bGasAnalyser as 1 or 0, both in memory through io_SetData
    ''' and in the INI file under the key's enum name.
    ''' </summary>
    Private Sub Ref_Id_Int(ByVal enable As Boolean)
        Dim sngdata As Single
        If enable Then
            sngdata = 1
            gblnGasAnalyser = True
        Else
            sngdata = 0
            gblnGasAnalyser = False
        End If
        Dim strValue = String.Format("{0:F2}", sngdata)
        Dim idioIOSETUPVAL = IOSETUPVAL.bGasAnalyser
        io_SetData(modIo.TYPEDATA.VALUE, idioIOSETUPVAL, sngdata)
        io_IniWriteValueString("R1234YF_values.ini", Nothing, idioIOSETUPVAL.ToString, strValue)
    End Sub
    ''' <summary>
    ''' Sets or clears both gas-analyser flags and persists bGasAnalyser and bGasAnalyserExternal.
    ''' Disabling here also clears the shared gblnGasAnalyser, which is why the Internal handler
    ''' calls this first.
    ''' </summary>
    Private Sub Ref_Id_Ext(ByVal enable As Boolean)
        Dim sngdata As Single
        If enable Then
            sngdata = 1
            gblnGasAnalyser = True
            gblnGasAnalyserExternal = True
        Else
            sngdata = 0
            gblnGasAnalyser = False
            gblnGasAnalyserExternal = False
        End If
        Dim strValue = String.Format("{0:F2}", sngdata)
        Dim idioIOSETUPVAL = IOSETUPVAL.bGasAnalyser
        io_SetData(modIo.TYPEDATA.VALUE, idioIOSETUPVAL, sngdata)
        io_IniWriteValueString("R1234YF_values.ini", Nothing, idioIOSETUPVAL.ToString, strValue)
        strValue = String.Format("{0:F2}", sngdata)
        idioIOSETUPVAL = IOSETUPVAL.bGasAnalyserExternal
        io_SetData(modIo.TYPEDATA.VALUE, idioIOSETUPVAL, sngdata)
        io_IniWriteValueString("R1234YF_values.ini", Nothing, idioIOSETUPVAL.ToString, strValue)
    End Sub
    ''' <summary>
    ''' Persists bEnableTUVPressureDecayTest as 1 or 0 in memory and in the INI file, without
    ''' changing any global flag.
    ''' </summary>
    Private Sub Periodic_Leak_Check(ByVal enable As Boolean)
        Dim sngdata As Single
        If enable Then
            sngdata = 1
        Else
            sngdata = 0
        End If
        Dim strValue = String.Format("{0:F2}", sngdata)
        Dim idioIOSETUPVAL = IOSETUPVAL.bEnableTUVPressureDecayTest
        io_SetData(modIo.TYPEDATA.VALUE, idioIOSETUPVAL, sngdata)
        io_IniWriteValueString("R1234YF_values.ini", Nothing, idioIOSETUPVAL.ToString, strValue)
    End Sub
    ''' <summary>
    ''' Same persist pattern for bEnablePreCharge, and also keeps gblnVDAChargeTest in step.
    ''' </summary>
    Private Sub VDA_Pre_Charge(ByVal enable As Boolean)
        Dim sngdata As Single
        If enable Then
            sngdata = 1
            gblnVDAChargeTest = True
        Else
            gblnVDAChargeTest = False
            sngdata = 0
        End If
        Dim strValue = String.Format("{0:F2}", sngdata)
        Dim idioIOSETUPVAL = IOSETUPVAL.bEnablePreCharge
        io_SetData(modIo.TYPEDATA.VALUE, idioIOSETUPVAL, sngdata)
        io_IniWriteValueString("R1234YF_values.ini", Nothing, idioIOSETUPVAL.ToString, strValue)
    End Sub
    ''' <summary>
    ''' Persists bRecoveryPressureRiseTestEnable as 1 or 0.
    ''' </summary>
    Private Sub Recovery_Pressure_Rise_Test(ByVal enable As Boolean)
        Dim sngdata As Single
        If enable Then
            sngdata = 1
        Else
            sngdata = 0
        End If
        Dim strValue = String.Format("{0:F2}", sngdata)
        Dim idioIOSETUPVAL = IOSETUPVAL.bRecoveryPressureRiseTestEnable
        io_SetData(modIo.TYPEDATA.VALUE, idioIOSETUPVAL, sngdata)
        io_IniWriteValueString("R1234YF_values.ini", Nothing, idioIOSETUPVAL.ToString, strValue)
    End Sub
    ''' <summary>
    ''' Persists bAirFlowEnable as 1 or 0.
    ''' </summary>
    Private Sub Air_Flow(ByVal enable As Boolean)
        Dim sngdata As Single
        If enable Then
            sngdata = 1
        Else
            sngdata = 0
        End If
        Dim strValue = String.Format("{0:F2}", sngdata)
        Dim idioIOSETUPVAL = IOSETUPVAL.bAirFlowEnable
        io_SetData(modIo.TYPEDATA.VALUE, idioIOSETUPVAL, sngdata)
        io_IniWriteValueString("R1234YF_values.ini", Nothing, idioIOSETUPVAL.ToString, strValue)
    End Sub
    ''' <summary>
    ''' Builds gstrRelApp from the title and the product version and writes it to
    ''' FullPackageVers.txt; for example "A_B_REF_ID" with version 2 and 5 becomes "A-B 2.5".
    ''' </summary>
    Private Sub Set_StandBy_Title(ByVal strTitle As String)
        strTitle = strTitle.Replace("_REF_ID", "")
        strTitle = strTitle.Replace("_", "-")
        Dim file As IO.StreamWriter
        Dim maj As Integer
        Dim min As Integer
        ' This return value is always replaced below; the call matters for the maj and min it
        ' fills.
        gstrRelApp = app_GetProductVersion(maj, min)
        ' A negative major or minor number means no usable version, so the title is used alone.
        If (maj > -1) And (min > -1) Then
            gstrRelApp = strTitle & " " & maj & "." & min
        Else
            gstrRelApp = strTitle
        End If
        ' App.strPath is joined with no separator, so it must already end with one.
        If IO.File.Exists(App.strPath & "FullPackageVers.txt") Then
            IO.File.Delete(App.strPath & "FullPackageVers.txt")
        End If
        ' The file is recreated on each call and holds only the latest gstrRelApp; Close flushes
        ' the text to disk.
        file = IO.File.CreateText(App.strPath & "FullPackageVers.txt")
        file.Write(gstrRelApp)
        file.Close()
    End Sub
End Module

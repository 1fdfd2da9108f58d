' Shows a page of feature switches as a checkable list and saves each change as soon as the
' operator toggles a row. The page framework calls uAbilitazioni_Automa again and again, and each
' call advances a small state machine held in intSts: init, then LAYOUT, then USERINPUT, then
' done. CtlSetup builds the title, the two buttons and the list, and Setup_Abilitazioni fills
' aulstMdata from global flags and io_GetData values. Command 2 flips the selected row, updates
' the matching global or DataStoreAccess property, passes the new value to io_SetData and
' R1234YF_values.ini, and keeps linked rows consistent. Command 1 moves to done, which disposes
' the list and starts the page taken from gPagp.
Option Strict Off
Option Explicit On
Imports StoreDataModule

Module uAbilitazioni
	''' <summary>
	''' Current state of the page machine, kept between calls so each call to uAbilitazioni_Automa
	''' resumes where the last one stopped. Mode 1 resets it to init and mode 2 overwrites it. After
	''' done it is left at -1, which no Case handles, so the page stays idle until mode 1 is used
	''' again.
	''' </summary>
	Private intSts As STS
	
    ''' <summary>
    ''' List control created in CtlSetup and disposed in the done state. It exists only between
    ''' LAYOUT and done, so USERINPUT and Setup_Abilitazioni both rely on LAYOUT having run first.
    ''' </summary>
    Private lstM As clsLstMobile
    ''' <summary>
    ''' Backing data for the list rows, indexed by IDFLAG value. Row 19 is therefore VDA_MODE, row
    ''' 20 SAE and so on, and the toggle code relies on this when it writes to a partner row by enum
    ''' value instead of by search.
    ''' </summary>
    Private aulstMdata() As UDT_LSTCOLITEM

	''' <summary>
	''' Indexes of the fixed controls in gCtl.Ctl. The value of last is 3, so CtlSetup asks
	''' app_InitCtls for upper bound 2 and its add loop runs over indexes 0, 1 and 2: title, Esc and
	''' Ok.
	''' </summary>
	Private Enum CTL
		LBLTITLE = 0
		BTNESC
		BTNOK
		last
	End Enum
	
    Private Const LAY_SPUNTAW As Integer = 20
	''' <summary>
	''' Left offset passed to app_LayoutAndSetCtl for the title label in CtlSetup.
	''' </summary>
	Private Const LAY_SPUNTAX As Integer = 10
	
	''' <summary>
	''' CtlSetup splits the band from LAY_MENUYBASE to LAY_MENUYBOTTOM into LAY_MENUNUMxCOL equal
	''' rows using integer division: (210 - 60) \ 5 = 30 pixels per row, stored in h1.
	''' </summary>
	Private Const LAY_MENUYBASE As Integer = 60
    Private Const LAY_MENUYBOTTOM As Integer = 210
    Private Const LAY_MENUNUMxCOL As Integer = 5
    ''' <summary>
    ''' LAY_MENUHCTL and LAY_MENUWCTL are copied into h0 and w by CtlSetup.
    ''' </summary>
    Private Const LAY_MENUHCTL As Integer = 20
    Private Const LAY_MENUWCTL As Integer = 50
    Private Const LAY_MENUXCTL As Integer = 30
	Private Const LAY_MENUXPIC As Integer = 5
	Private Const LAY_MENUHPIC As Integer = 20
	Private Const LAY_MENUWPIC As Integer = 20
	
	''' <summary>
	''' Module-level geometry values assigned by CtlSetup. They are recomputed every time the page
	''' is laid out, so they carry no state between visits.
	''' </summary>
	Private y0, y1, h0, h1, w As Integer
	Private l0, t0, w0 As Integer
	Private str As String
	
	''' <summary>
	''' Each value is both the array index in aulstMdata and the row position in the list, because
	''' Setup_Abilitazioni uses the enum value as the index (i = id). Adding or reordering members
	''' changes which row the toggle code reaches through IDFLAG.SAE, IDFLAG.VDA_MODE,
	''' IDFLAG.REFRIGERANT_134A, IDFLAG.STORE_DATA_ENABLE and the others it addresses directly.
	''' </summary>
	Private Enum IDFLAG
		''' <summary>
		''' The four cell flags are stored inverted: a checked row writes 0 and an unchecked row
		''' writes 1 to the bNoLoadCell keys.
		''' </summary>
		CELL_OILOUT = 0
		CELL_OILIN
		CELL_OILIN2
        CELL_DYE
        MANUAL_OILDYE
		''' <summary>
		''' REFRIGERANT_1234YF and REFRIGERANT_134A are two views of the single gblnRefrigerantType
		''' flag. Toggling either one rewrites the other so they always show opposite states.
		''' </summary>
		REFRIGERANT_1234YF
		REFRIGERANT_134A
		PRECHARGEPRESSURE
		PRESSUREDECAYENABLE
		VDACHARGETEST
        PRESSURE_RISE_TEST_ENABLE
        AIRFLOW_ENABLE
		AIRPURGEENABLE
		EXITAIRPURGERECOVERY
		GASANALYSER
		GASANALYSEREXTERNAL
		VACUUMSENSORPRESENT
		HP_TRANSDUCER
        VIEW_SEPARATOR
		''' <summary>
		''' VDA_MODE and SAE both map to gblnSAE and the bSAE key, with VDA_MODE shown as the
		''' inverse. Toggling either one resets the other row.
		''' </summary>
		VDA_MODE
        SAE
		TUVMODE
		DEBUGMODEPROC
		LANCONFIG
		BT
		WIFI
		VIN_ENABLE
		''' <summary>
		''' WARRANTY_CODE_ENABLE and STORE_DATA_ENABLE are coupled. Turning warranty on forces store
		''' data on, and turning store data off forces warranty off.
		''' </summary>
		WARRANTY_CODE_ENABLE
		STORE_DATA_ENABLE
		CHARGE_FINISH_ENABLE
		SAE_REF_IDENTIFIER
		CORE
		ASANETWORK
		''' <summary>
		''' Count of flags, 33. Setup_Abilitazioni uses last - 1 as the ReDim upper bound, which
		''' gives exactly one slot per member from 0 to 32.
		''' </summary>
		last
	End Enum
	
    ''' <summary>
    ''' Entry point for the page. Mode 0 just runs the current state, mode 1 restarts at init, mode
    ''' 2 forces the state given in intParam, mode 3 passes command intParam to USERINPUT, and mode
    ''' 4 passes an I/O message and key. Within one call the loop keeps running states for as long
    ''' as a state sets bRedraw, so init flows straight into LAYOUT, and command 1 flows straight
    ''' into done.
    ''' </summary>
    Public Sub uAbilitazioni_Automa(Optional ByVal intMode As Integer = 0, Optional ByVal intParam As Integer = -1, Optional ByVal intOption As Integer = -1)
        ' Last state written to the debug log. It is static so the log gets one line per state
        ' change instead of one per call. The done state resets it to -2 so the next visit logs
        ' init again.
        Static cs As Integer = -2
        Dim bRedraw As Boolean

        Dim lngTitleColor As Integer
        ' Target page for done. It is local, so it holds the app_GotoPag result only when done is
        ' reached in the same call as command 1; reaching done through mode 2 leaves it at
        ' PAG.init.
        Dim intPagNext As PAG = PAG.init

        ' -1 means no command. The loop resets it after each pass, so a command is handled once
        ' even when the loop runs again.
        Dim cmd As Integer = -1
        Dim iomsg As IOMSG = -1
        Dim ioKey As Integer = -1

        Dim i As Integer

        ' Mode 1 restarts the page from scratch, which rebuilds the controls and reloads every
        ' flag.
        If intMode = 1 Then
            intSts = STS.init
        End If

        ' Mode 2 sets the state directly. With Option Strict Off the integer converts to STS
        ' without a cast.
        If intMode = 2 Then
            intSts = intParam
        End If

        ' Mode 3 delivers a command. Only 1 and 2 have effect, and only while in USERINPUT.
        If intMode = 3 Then
            cmd = intParam
        End If
        ' Mode 4 stores an I/O message and key. No state below reads them.
        If intMode = 4 Then
            iomsg = intParam
            ioKey = intOption
        End If

        ' Each pass handles one state. The loop repeats only when that state asked for a redraw,
        ' so a state that waits for input ends the call.
        Do
            bRedraw = False
            ' Lets pending UI messages be processed before each state step, which matters because
            ' several states can run inside one call.
            Application.DoEvents()

            ' Logs the state number only when it differs from the last one logged.
            If intSts <> cs Then
                cs = intSts
                io_DebugString("   #app STS: " & intSts.ToString, False)
            End If

            Select Case intSts
                ' Calls app_TogliControlli on fMain and requests another pass, so LAYOUT runs in
                ' this same call.
                Case STS.init
                    app_TogliControlli(fMain)
                    bRedraw = True
                    intSts = STS.LAYOUT

                ' CtlSetup must run before Setup_Abilitazioni because it creates lstM, which
                ' Setup_Abilitazioni clears and fills. LAYOUT does not set bRedraw, so the call
                ' ends here and later calls sit in USERINPUT.
                Case STS.LAYOUT
                    CtlSetup()
                    gblnOnChangePag = False
                    intSts = STS.USERINPUT

                    ' Setup_Abilitazioni returns 0 through i, so the first row is selected and
                    ' scrolled into view.
                    Setup_Abilitazioni(i)
                    lstM.SelectedIndex = i
                    lstM.ItemVisible(lstM.SelectedIndex)

                    ' The list was created hidden in CtlSetup and is shown only after it has been
                    ' filled.
                    lstM.Visible = True
                    lstM.Focus()

                ' Waits for commands. A call with no command (cmd = -1) passes through without
                ' change.
                Case STS.USERINPUT
                    Dim lisel As Integer

                    If cmd > -1 Then
                        Select Case cmd
                            ' Command 1 leaves the page. Setting bRedraw makes the loop run done
                            ' in this same call, using the page app_GotoPag computed from gPagp.
                            Case 1
                                bRedraw = True
                                intSts = STS.done
                                intPagNext = app_GotoPag(gPagp)

                            ' Command 2 toggles the selected row, then applies the new value to
                            ' the running program and to storage.
                            Case 2
                                lisel = lstM.SelectedIndex
                                ' Rows of type NOACTIVE_RADIO ignore the toggle.
                                ' Setup_Abilitazioni sets every row to STANDARD_RADIO, so every
                                ' row can be toggled.
                                If aulstMdata(lisel).itemtype <> LSTITEM.NOACTIVE_RADIO Then
                                    ' Flips "0" to "1" and any other value to "0". Every branch
                                    ' below reads this new value, not the old one.
                                    aulstMdata(lisel).dat = CStr(IIf(aulstMdata(lisel).dat = "0", "1", "0"))
                                    ' Redraws the toggled row with its new check state before the
                                    ' side effects run.
                                    lstM.ItemTriploModify(lisel, aulstMdata(lisel).dat, aulstMdata(lisel).itemtype, "", "")
                                    Dim intvalue As Single
                                    Dim strvalue As String
                                    Dim e As IOSETUPVAL
                                    ' intdat holds the row's IDFLAG, set in Setup_Abilitazioni, so
                                    ' the branch follows the flag rather than the display
                                    ' position.
                                    Select Case CType(aulstMdata(lisel).intdat, IDFLAG)
                                        ' The common pattern: map the check state to 1 or 0,
                                        ' update the global, then send the same number to
                                        ' io_SetData and to R1234YF_values.ini under the key named
                                        ' by the IOSETUPVAL member (e.ToString).
                                        Case IDFLAG.VIEW_SEPARATOR
                                            If aulstMdata(lisel).dat = "1" Then
                                                intvalue = 1
                                                gblnViewSeparator = True
                                            Else
                                                intvalue = 0
                                                gblnViewSeparator = False
                                            End If
                                            ' Two-decimal format, so 1 becomes 1.00 and 0 becomes
                                            ' 0.00. The decimal separator follows the current
                                            ' culture.
                                            strvalue = String.Format("{0:F2}", intvalue)
                                            e = IOSETUPVAL.bViewSeparator
                                            io_SetData(TYPEDATA.VALUE, e, intvalue)
                                            io_IniWriteValueString("R1234YF_values.ini", Nothing, e.ToString, strvalue)

                                        Case IDFLAG.MANUAL_OILDYE
                                            If aulstMdata(lisel).dat = "1" Then
                                                intvalue = 1
                                                gblnManualOilDye = True
                                            Else
                                                intvalue = 0
                                                gblnManualOilDye = False
                                            End If
                                            strvalue = String.Format("{0:F2}", intvalue)
                                            e = IOSETUPVAL.bManualOilDye
                                            io_SetData(TYPEDATA.VALUE, e, intvalue)
                                            io_IniWriteValueString("R1234YF_values.ini", Nothing, e.ToString, strvalue)

                                        ' The four cell rows share one branch. The global follows
                                        ' the check state, but the stored number is inverted:
                                        ' checked gives intvalue 0, unchecked gives 1.
                                        Case IDFLAG.CELL_OILOUT, IDFLAG.CELL_OILIN, IDFLAG.CELL_OILIN2, IDFLAG.CELL_DYE
                                            If aulstMdata(lisel).dat = "1" Then
                                                intvalue = 0
                                                Select Case CType(aulstMdata(lisel).intdat, IDFLAG)
                                                    Case IDFLAG.CELL_DYE
                                                        gblnDyeEnabled = True
                                                    Case IDFLAG.CELL_OILIN
                                                        gblnOilInEnable = True
                                                    Case IDFLAG.CELL_OILIN2
                                                        gblnOilIn2Enable = True
                                                    Case IDFLAG.CELL_OILOUT
                                                        gblnOilOutEnable = True
                                                End Select
                                            Else
                                                intvalue = 1
                                                Select Case CType(aulstMdata(lisel).intdat, IDFLAG)
                                                    Case IDFLAG.CELL_DYE
                                                        gblnDyeEnabled = False
                                                    Case IDFLAG.CELL_OILIN
                                                        gblnOilInEnable = False
                                                    Case IDFLAG.CELL_OILIN2
                                                        gblnOilIn2Enable = False
                                                    Case IDFLAG.CELL_OILOUT
                                                        gblnOilOutEnable = False
                                                End Select
                                            End If
                                            ' One inner Select picks the key for the row. Each of
                                            ' the four cell flags gets its own bNoLoadCell key.
                                            strvalue = String.Format("{0:F2}", intvalue)
                                            Select Case CType(aulstMdata(lisel).intdat, IDFLAG)
                                                Case IDFLAG.CELL_DYE
                                                    e = IOSETUPVAL.bNoLoadCellDye

                                                Case IDFLAG.CELL_OILIN
                                                    e = IOSETUPVAL.bNoLoadCellOilIn

                                                Case IDFLAG.CELL_OILIN2
                                                    e = IOSETUPVAL.bNoLoadCellOilIn2

                                                Case IDFLAG.CELL_OILOUT
                                                    e = IOSETUPVAL.bNoLoadCellOilOut

                                            End Select
                                            io_SetData(TYPEDATA.VALUE, e, intvalue)
                                            io_IniWriteValueString("R1234YF_values.ini", Nothing, e.ToString, strvalue)

                                        ' SAE checked sets gblnSAE and stores 1.
                                        Case IDFLAG.SAE
                                            If aulstMdata(lisel).dat = "1" Then
                                                intvalue = 1
                                                gblnSAE = True
                                            Else
                                                intvalue = 0
                                                gblnSAE = False
                                            End If
                                            strvalue = String.Format("{0:F2}", intvalue)
                                            e = IOSETUPVAL.bSAE
                                            io_SetData(TYPEDATA.VALUE, e, intvalue)
                                            io_IniWriteValueString("R1234YF_values.ini", Nothing, e.ToString, strvalue)
                                            ' Mirrors the change into the VDA_MODE row as the
                                            ' inverse. For example, SAE going to "1" sets VDA_MODE
                                            ' to "0" and redraws that row by its enum index, 19.
                                            aulstMdata(IDFLAG.VDA_MODE).dat = CStr(IIf(gblnSAE = True, "0", "1"))
                                            lstM.ItemTriploModify(IDFLAG.VDA_MODE, aulstMdata(IDFLAG.VDA_MODE).dat, aulstMdata(IDFLAG.VDA_MODE).itemtype, "", "")
                                            ' Runs after both the SAE and VDA_MODE toggles with
                                            ' the final gblnSAE value.
                                            app_SetTaraturaLP(gblnSAE)

                                        ' VDA_MODE is the inverse view of gblnSAE: checking it
                                        ' stores 0 under bSAE.
                                        Case IDFLAG.VDA_MODE
                                            If aulstMdata(lisel).dat = "1" Then
                                                intvalue = 0
                                                gblnSAE = False
                                            Else
                                                intvalue = 1
                                                gblnSAE = True
                                            End If
                                            strvalue = String.Format("{0:F2}", intvalue)
                                            e = IOSETUPVAL.bSAE
                                            io_SetData(TYPEDATA.VALUE, e, intvalue)
                                            io_IniWriteValueString("R1234YF_values.ini", Nothing, e.ToString, strvalue)
                                            ' Writes the SAE row back as the direct value of
                                            ' gblnSAE, so the two rows never show the same state.
                                            aulstMdata(IDFLAG.SAE).dat = CStr(IIf(gblnSAE = True, "1", "0"))
                                            lstM.ItemTriploModify(IDFLAG.SAE, aulstMdata(IDFLAG.SAE).dat, aulstMdata(IDFLAG.SAE).itemtype, "", "")
                                            app_SetTaraturaLP(gblnSAE)

                                        ' Checked means gblnRefrigerantType True, which is stored
                                        ' as 1 under bRefrigerantType.
                                        Case IDFLAG.REFRIGERANT_1234YF
                                            If aulstMdata(lisel).dat = "1" Then
                                                intvalue = 1
                                                gblnRefrigerantType = True '1234YF
                                            Else
                                                intvalue = 0
                                                gblnRefrigerantType = False '134A
                                            End If
                                            strvalue = String.Format("{0:F2}", intvalue)
                                            e = IOSETUPVAL.bRefrigerantType
                                            io_SetData(TYPEDATA.VALUE, e, intvalue)
                                            io_IniWriteValueString("R1234YF_values.ini", Nothing, e.ToString, strvalue)
                                            ' Sets the R-134a row to the opposite of the new flag
                                            ' and redraws it.
                                            aulstMdata(IDFLAG.REFRIGERANT_134A).dat = CStr(IIf(gblnRefrigerantType = True, "0", "1"))
                                            lstM.ItemTriploModify(IDFLAG.REFRIGERANT_134A, aulstMdata(IDFLAG.REFRIGERANT_134A).dat, aulstMdata(IDFLAG.REFRIGERANT_134A).itemtype, "", "")

                                        ' Inverse view of the same flag: checking R-134a stores 0.
                                        Case IDFLAG.REFRIGERANT_134A
                                            If aulstMdata(lisel).dat = "1" Then
                                                intvalue = 0
                                                gblnRefrigerantType = False
                                            Else
                                                intvalue = 1
                                                gblnRefrigerantType = True
                                            End If
                                            strvalue = String.Format("{0:F2}", intvalue)
                                            e = IOSETUPVAL.bRefrigerantType
                                            io_SetData(TYPEDATA.VALUE, e, intvalue)
                                            io_IniWriteValueString("R1234YF_values.ini", Nothing, e.ToString, strvalue)
                                            ' Writes the 1234yf row back as the direct value of
                                            ' the flag.
                                            aulstMdata(IDFLAG.REFRIGERANT_1234YF).dat = CStr(IIf(gblnRefrigerantType = True, "1", "0"))
                                            lstM.ItemTriploModify(IDFLAG.REFRIGERANT_1234YF, aulstMdata(IDFLAG.REFRIGERANT_1234YF).dat, aulstMdata(IDFLAG.REFRIGERANT_1234YF).itemtype, "", "")

                                        Case IDFLAG.DEBUGMODEPROC
                                            If aulstMdata(lisel).dat = "1" Then
                                                intvalue = 1
                                                gblnDebugModeProc = True
                                            Else
                                                intvalue = 0
                                                gblnDebugModeProc = False
                                            End If
                                            strvalue = String.Format("{0:F2}", intvalue)
                                            e = IOSETUPVAL.bDebugModeProc
                                            io_SetData(TYPEDATA.VALUE, e, intvalue)
                                            io_IniWriteValueString("R1234YF_values.ini", Nothing, e.ToString, strvalue)

                                        ' Some flags, such as this one, have no module global
                                        ' here. They only reach storage through io_SetData and the
                                        ' ini file, and Setup_Abilitazioni reads them back through
                                        ' io_GetData.
                                        Case IDFLAG.AIRPURGEENABLE
                                            If aulstMdata(lisel).dat = "1" Then
                                                intvalue = 1
                                            Else
                                                intvalue = 0
                                            End If
                                            strvalue = String.Format("{0:F2}", intvalue)
                                            e = IOSETUPVAL.bAirPurgeEnable
                                            io_SetData(TYPEDATA.VALUE, e, intvalue)
                                            io_IniWriteValueString("R1234YF_values.ini", Nothing, e.ToString, strvalue)

                                        ' Any TUV mode toggle, on or off, also clears gintTUVflag
                                        ' and writes 0 to the fTUVflag key, both through
                                        ' io_SetData and as "0.00" in the ini file.
                                        Case IDFLAG.TUVMODE
                                            If aulstMdata(lisel).dat = "1" Then
                                                intvalue = 1
                                                gblnTUVmode = True
                                            Else
                                                intvalue = 0
                                                gblnTUVmode = False
                                            End If
                                            strvalue = String.Format("{0:F2}", intvalue)
                                            e = IOSETUPVAL.bTUVmode
                                            io_SetData(TYPEDATA.VALUE, e, intvalue)
                                            io_IniWriteValueString("R1234YF_values.ini", Nothing, e.ToString, strvalue)
                                            gintTUVflag = 0
                                            e = IOSETUPVAL.fTUVflag
                                            io_SetData(TYPEDATA.VALUE, e, 0)
                                            io_IniWriteValueString("R1234YF_values.ini", Nothing, e.ToString, "0.00")

                                        ' Stored only through io_SetData and the ini file.
                                        ' Setup_Abilitazioni shows the row as checked when
                                        ' io_GetData returns more than 0.1.
                                        Case IDFLAG.PRECHARGEPRESSURE
                                            If aulstMdata(lisel).dat = "1" Then
                                                intvalue = 1
                                            Else
                                                intvalue = 0
                                            End If
                                            strvalue = String.Format("{0:F2}", intvalue)
                                            e = IOSETUPVAL.bEnablePreCharge
                                            io_SetData(TYPEDATA.VALUE, e, intvalue)
                                            io_IniWriteValueString("R1234YF_values.ini", Nothing, e.ToString, strvalue)

                                        Case IDFLAG.GASANALYSER
                                            If aulstMdata(lisel).dat = "1" Then
                                                intvalue = 1
                                                gblnGasAnalyser = True
                                            Else
                                                intvalue = 0
                                                gblnGasAnalyser = False
                                            End If
                                            strvalue = String.Format("{0:F2}", intvalue)
                                            e = IOSETUPVAL.bGasAnalyser
                                            io_SetData(TYPEDATA.VALUE, e, intvalue)
                                            io_IniWriteValueString("R1234YF_values.ini", Nothing, e.ToString, strvalue)

                                        Case IDFLAG.GASANALYSEREXTERNAL
                                            If aulstMdata(lisel).dat = "1" Then
                                                intvalue = 1
                                                gblnGasAnalyserExternal = True
                                            Else
                                                intvalue = 0
                                                gblnGasAnalyserExternal = False
                                            End If
                                            strvalue = String.Format("{0:F2}", intvalue)
                                            e = IOSETUPVAL.bGasAnalyserExternal
                                            io_SetData(TYPEDATA.VALUE, e, intvalue)
                                            io_IniWriteValueString("R1234YF_values.ini", Nothing, e.ToString, strvalue)

                                        Case IDFLAG.EXITAIRPURGERECOVERY
                                            If aulstMdata(lisel).dat = "1" Then
                                                intvalue = 1
                                            Else
                                                intvalue = 0
                                            End If
                                            strvalue = String.Format("{0:F2}", intvalue)
                                            e = IOSETUPVAL.bExitAirPurgeRecovery
                                            io_SetData(TYPEDATA.VALUE, e, intvalue)
                                            io_IniWriteValueString("R1234YF_values.ini", Nothing, e.ToString, strvalue)

                                        Case IDFLAG.VACUUMSENSORPRESENT
                                            If aulstMdata(lisel).dat = "1" Then
                                                intvalue = 1
                                            Else
                                                intvalue = 0
                                            End If
                                            strvalue = String.Format("{0:F2}", intvalue)
                                            e = IOSETUPVAL.bVacuumSensorPresent
                                            io_SetData(TYPEDATA.VALUE, e, intvalue)
                                            io_IniWriteValueString("R1234YF_values.ini", Nothing, e.ToString, strvalue)

                                        ' The row is labelled as a pressure decay check but is
                                        ' stored under the bEnableTUVPressureDecayTest key.
                                        Case IDFLAG.PRESSUREDECAYENABLE
                                            If aulstMdata(lisel).dat = "1" Then
                                                intvalue = 1
                                            Else
                                                intvalue = 0
                                            End If
                                            strvalue = String.Format("{0:F2}", intvalue)
                                            e = IOSETUPVAL.bEnableTUVPressureDecayTest
                                            io_SetData(TYPEDATA.VALUE, e, intvalue)
                                            io_IniWriteValueString("R1234YF_values.ini", Nothing, e.ToString, strvalue)

                                        ' Updates gblnVDAChargeTest as well as the
                                        ' bEnableVDAChargeTest key.
                                        Case IDFLAG.VDACHARGETEST
                                            If aulstMdata(lisel).dat = "1" Then
                                                intvalue = 1
                                                gblnVDAChargeTest = True
                                            Else
                                                gblnVDAChargeTest = False
                                                intvalue = 0
                                            End If
                                            strvalue = String.Format("{0:F2}", intvalue)
                                            e = IOSETUPVAL.bEnableVDAChargeTest
                                            io_SetData(TYPEDATA.VALUE, e, intvalue)
                                            io_IniWriteValueString("R1234YF_values.ini", Nothing, e.ToString, strvalue)

                                        Case IDFLAG.HP_TRANSDUCER
                                            If aulstMdata(lisel).dat = "1" Then
                                                intvalue = 1
                                            Else
                                                intvalue = 0
                                            End If
                                            strvalue = String.Format("{0:F2}", intvalue)
                                            e = IOSETUPVAL.bHPTransducer
                                            io_SetData(TYPEDATA.VALUE, e, intvalue)
                                            io_IniWriteValueString("R1234YF_values.ini", Nothing, e.ToString, strvalue)

                                        Case IDFLAG.AIRFLOW_ENABLE
                                            If aulstMdata(lisel).dat = "1" Then
                                                intvalue = 1
                                            Else
                                                intvalue = 0
                                            End If
                                            strvalue = String.Format("{0:F2}", intvalue)
                                            e = IOSETUPVAL.bAirFlowEnable
                                            io_SetData(TYPEDATA.VALUE, e, intvalue)
                                            io_IniWriteValueString("R1234YF_values.ini", Nothing, e.ToString, strvalue)

                                        Case IDFLAG.PRESSURE_RISE_TEST_ENABLE
                                            If aulstMdata(lisel).dat = "1" Then
                                                intvalue = 1
                                            Else
                                                intvalue = 0
                                            End If
                                            strvalue = String.Format("{0:F2}", intvalue)
                                            e = IOSETUPVAL.bRecoveryPressureRiseTestEnable
                                            io_SetData(TYPEDATA.VALUE, e, intvalue)
                                            io_IniWriteValueString("R1234YF_values.ini", Nothing, e.ToString, strvalue)

                                        Case IDFLAG.LANCONFIG
                                            If aulstMdata(lisel).dat = "1" Then
                                                intvalue = 1
                                                gblnLanConfigEnable = True
                                            Else
                                                intvalue = 0
                                                gblnLanConfigEnable = False
                                            End If
                                            strvalue = String.Format("{0:F2}", intvalue)
                                            e = IOSETUPVAL.bLANConfigEnable
                                            io_SetData(TYPEDATA.VALUE, e, intvalue)
                                            io_IniWriteValueString("R1234YF_values.ini", Nothing, e.ToString, strvalue)

                                        Case IDFLAG.ASANETWORK
                                            If aulstMdata(lisel).dat = "1" Then
                                                intvalue = 1
                                                gblnAsanetwork = True
                                            Else
                                                intvalue = 0
                                                gblnAsanetwork = False
                                            End If
                                            strvalue = String.Format("{0:F2}", intvalue)
                                            e = IOSETUPVAL.bAsanetFile
                                            io_SetData(TYPEDATA.VALUE, e, intvalue)
                                            io_IniWriteValueString("R1234YF_values.ini", Nothing, e.ToString, strvalue)

                                        ' The Bluetooth toggle, in either direction, also makes
                                        ' sure the Btaddress entry under APPLICATION in
                                        ' R1234YFapp.ini is set.
                                        Case IDFLAG.BT
                                            If aulstMdata(lisel).dat = "1" Then
                                                intvalue = 1
                                                gblnBTmenu = True
                                            Else
                                                intvalue = 0
                                                gblnBTmenu = False
                                            End If
                                            strvalue = String.Format("{0:F2}", intvalue)
                                            e = IOSETUPVAL.bBTmenu
                                            io_SetData(TYPEDATA.VALUE, e, intvalue)
                                            io_IniWriteValueString("R1234YF_values.ini", Nothing, e.ToString, strvalue)

                                            Dim strAddress As String

                                            'read BTaddress
                                            strAddress = Nothing
                                            ' Reads the current address so an existing value is
                                            ' kept.
                                            strAddress = io_IniGetValueString("R1234YFapp.ini", "APPLICATION", "Btaddress")

                                            ' With Option Strict Off, a comparison with Nothing is
                                            ' a string comparison with the empty string, so a
                                            ' blank or whitespace-only entry is replaced with "0".
                                            If strAddress.Trim = Nothing Then
                                                io_IniWriteValueString("R1234YFapp.ini", "APPLICATION", "Btaddress", "0") ' init bt address
                                            End If

                                        Case IDFLAG.WIFI
                                            If aulstMdata(lisel).dat = "1" Then
                                                intvalue = 1
                                                gblnWIFIMenu = True
                                            Else
                                                intvalue = 0
                                                gblnWIFIMenu = False
                                            End If
                                            strvalue = String.Format("{0:F2}", intvalue)
                                            e = IOSETUPVAL.bWIFIMenu
                                            io_SetData(TYPEDATA.VALUE, e, intvalue)
                                            io_IniWriteValueString("R1234YF_values.ini", Nothing, e.ToString, strvalue)

                                        Case IDFLAG.CORE
                                            If aulstMdata(lisel).dat = "1" Then
                                                intvalue = 1
                                                gblnCOREMenu = True
                                            Else
                                                intvalue = 0
                                                gblnCOREMenu = False
                                            End If
                                            strvalue = String.Format("{0:F2}", intvalue)
                                            e = IOSETUPVAL.bCOREMenu
                                            io_SetData(TYPEDATA.VALUE, e, intvalue)
                                            io_IniWriteValueString("R1234YF_values.ini", Nothing, e.ToString, strvalue)

                                        Case IDFLAG.VIN_ENABLE
                                            If aulstMdata(lisel).dat = "1" Then
                                                intvalue = 1
                                                gblnVinModuleEnable = True
                                            Else
                                                intvalue = 0
                                                gblnVinModuleEnable = False
                                            End If
                                            strvalue = String.Format("{0:F2}", intvalue)
                                            e = IOSETUPVAL.bVinModuleEnable
                                            io_SetData(TYPEDATA.VALUE, e, intvalue)
                                            io_IniWriteValueString("R1234YF_values.ini", Nothing, e.ToString, strvalue)

                                        ' The warranty setting lives on DataStoreAccess rather
                                        ' than on a module global.
                                        Case IDFLAG.WARRANTY_CODE_ENABLE
                                            If aulstMdata(lisel).dat = "1" Then
                                                intvalue = 1
                                                DataStoreAccess.WarrantyCodeEnabled = True
                                            Else
                                                intvalue = 0
                                                DataStoreAccess.WarrantyCodeEnabled = False
                                            End If
                                            strvalue = String.Format("{0:F2}", intvalue)
                                            e = IOSETUPVAL.bWarrantyCodeEnable
                                            io_SetData(TYPEDATA.VALUE, e, intvalue)
                                            io_IniWriteValueString("R1234YF_values.ini", Nothing, e.ToString, strvalue)

                                            ' Enabling warranty forces store data on: the
                                            ' property, io_SetData with 1, the literal "1.00" in
                                            ' the ini file, and a redraw of row 28. Disabling
                                            ' warranty leaves store data as it is.
                                            If (DataStoreAccess.WarrantyCodeEnabled) Then
                                                DataStoreAccess.DataStoreEnabled = True
                                                e = IOSETUPVAL.bStoreDataEnable
                                                io_SetData(TYPEDATA.VALUE, e, 1)
                                                io_IniWriteValueString("R1234YF_values.ini", Nothing, e.ToString, "1.00")
                                                aulstMdata(IDFLAG.STORE_DATA_ENABLE).dat = "1"
                                                lstM.ItemTriploModify(IDFLAG.STORE_DATA_ENABLE, aulstMdata(IDFLAG.STORE_DATA_ENABLE).dat, aulstMdata(IDFLAG.STORE_DATA_ENABLE).itemtype, "", "")
                                            End If

                                        ' The store data toggle updates
                                        ' DataStoreAccess.DataStoreEnabled and the
                                        ' bStoreDataEnable key.
                                        Case IDFLAG.STORE_DATA_ENABLE
                                            If aulstMdata(lisel).dat = "1" Then
                                                intvalue = 1
                                                DataStoreAccess.DataStoreEnabled = True

                                            Else
                                                intvalue = 0
                                                DataStoreAccess.DataStoreEnabled = False
                                            End If
                                            strvalue = String.Format("{0:F2}", intvalue)
                                            e = IOSETUPVAL.bStoreDataEnable
                                            io_SetData(TYPEDATA.VALUE, e, intvalue)
                                            io_IniWriteValueString("R1234YF_values.ini", Nothing, e.ToString, strvalue)

                                            ' Turning store data off forces warranty off in the
                                            ' same four places. Turning it on leaves warranty
                                            ' unchanged, which keeps the rule that warranty is
                                            ' never on while store data is off.
                                            If (DataStoreAccess.DataStoreEnabled = False) Then
                                                DataStoreAccess.WarrantyCodeEnabled = False
                                                e = IOSETUPVAL.bWarrantyCodeEnable
                                                io_SetData(TYPEDATA.VALUE, e, 0)
                                                io_IniWriteValueString("R1234YF_values.ini", Nothing, e.ToString, "0.00")
                                                aulstMdata(IDFLAG.WARRANTY_CODE_ENABLE).dat = "0"
                                                lstM.ItemTriploModify(IDFLAG.WARRANTY_CODE_ENABLE, aulstMdata(IDFLAG.WARRANTY_CODE_ENABLE).dat, aulstMdata(IDFLAG.WARRANTY_CODE_ENABLE).itemtype, "", "")
                                            End If

                                        Case IDFLAG.CHARGE_FINISH_ENABLE
                                            If aulstMdata(lisel).dat = "1" Then
                                                intvalue = 1
                                                gblnChargeFinishEnable = True
                                            Else
                                                intvalue = 0
                                                gblnChargeFinishEnable = False
                                            End If
                                            strvalue = String.Format("{0:F2}", intvalue)
                                            e = IOSETUPVAL.bChargeFinishEnable
                                            io_SetData(TYPEDATA.VALUE, e, intvalue)
                                            io_IniWriteValueString("R1234YF_values.ini", Nothing, e.ToString, strvalue)

                                        ' The global is spelled gblnSAERefrigerantIndentifier,
                                        ' while the key is bSAERefrigerantIdentifier.
                                        Case IDFLAG.SAE_REF_IDENTIFIER
                                            If aulstMdata(lisel).dat = "1" Then
                                                intvalue = 1
                                                gblnSAERefrigerantIndentifier = True
                                            Else
                                                intvalue = 0
                                                gblnSAERefrigerantIndentifier = False
                                            End If
                                            strvalue = String.Format("{0:F2}", intvalue)
                                            e = IOSETUPVAL.bSAERefrigerantIdentifier
                                            io_SetData(TYPEDATA.VALUE, e, intvalue)
                                            io_IniWriteValueString("R1234YF_values.ini", Nothing, e.ToString, strvalue)

                                    End Select

                                    ' Runs after every accepted toggle, whichever flag changed,
                                    ' and stores its result in gblnDbOnLine.
                                    gblnDbOnLine = db_GetDBList()
                                End If
                        End Select
                    End If

                ' Teardown. The list is removed from fMain and disposed, so lstM must not be used
                ' again until LAYOUT creates a new one.
                Case STS.done
                    fMain.Controls.Remove(lstM)
                    lstM.Dispose()

                    bRedraw = False

                    ' Closes the message box and the progress bar if either one is still shown, so
                    ' neither stays over the next page.
                    If gblnMsgBoxView = True Then
                        app_MsgBox(False)
                    End If

                    If gblnPrgBarView = True Then
                        app_ProgressBar(False)
                    End If

                    ' Setting the state to -1 parks the machine, because no Case handles it.
                    ' Resetting cs to -2 makes the next visit log its first state.
                    intSts = -1
                    cs = -2
                    ' Passes the page chosen by command 1, or PAG.init when done was reached some
                    ' other way.
                    app_StartPag(gPag, -1, intPagNext)
            End Select

            ' Stop unless the state just run asked to continue, such as init going on to LAYOUT or
            ' command 1 going on to done.
            If bRedraw = False Then
                Exit Do
            End If

            ' Clears the command so a continuing pass does not handle it a second time.
            cmd = -1
        Loop

    End Sub
	
    ''' <summary>
    ''' Builds the page controls. It sets the title and button texts through lng_Gets and places
    ''' them with app_LayoutAndSetCtl, then creates the list with fixed geometry and adds it and the
    ''' three gCtl controls to fMain inside a SuspendLayout/ResumeLayout pair. The list starts
    ''' hidden and empty; LAYOUT fills it and shows it afterwards.
    ''' </summary>
    Private Function CtlSetup() As Integer

        ' definizione dei pixel disponibili per il processo (sizeH)
        y0 = LAY_MENUYBASE
        y1 = LAY_MENUYBOTTOM

        ' Row height of the band: (210 - 60) \ 5 = 30. Integer division drops any remainder.
        h1 = (y1 - y0) \ LAY_MENUNUMxCOL
        h0 = LAY_MENUHCTL

        w = LAY_MENUWCTL
        w0 = 0

        ' inizializza le var di gestione controlli
        app_InitCtls(CTL.last - 1)

        ' inizializza i controlli (fissi)
        ' init titolo
        With gCtl.Ctl(CTL.LBLTITLE)
            ' Title text comes from the language table through lng_Gets, like the button texts
            ' below.
            .Text = lng_Gets(IDS.Abilitazioni)
        End With
        ' The title is placed at the LAY_SPUNTAX offset with the numeric position and size
        ' arguments shown and CODCOLOR.BLUE. Esc and Ok leave those arguments out and are placed
        ' by their BTNHORMAP slot instead.
        app_LayoutAndSetCtl(CTL.LBLTITLE, CTLLAYOUTTYPE.TITLE, LAY_SPUNTAX, 35, -1, 25, BTNHORMAP.last, CODCOLOR.BLUE)

        ' init btn Esc
        With gCtl.Ctl(CTL.BTNESC)
            .Text = lng_Gets(IDS.Esc)
        End With
        app_LayoutAndSetCtl(CTL.BTNESC, CTLLAYOUTTYPE.BTNH, , , , , BTNHORMAP.ESC)

        ' init btn Ok
        With gCtl.Ctl(CTL.BTNOK)
            .Text = lng_Gets(IDS.Ok)
        End With
        app_LayoutAndSetCtl(CTL.BTNOK, CTLLAYOUTTYPE.BTNH, , , , , BTNHORMAP.OK)

        'inizializzazione lista
        lstM = New clsLstMobile
        ' Triplo mode shows a second column. Its width, colour and font are set by the Triplo
        ' properties below, and ItemTriploModify later rewrites it per row.
        lstM.Triplo = True
        lstM.BackColor = Color.White

        lstM.ColFrame = gColForeColor

        lstM.Font = New Font(gstrFontUsed, 12, FontStyle.Bold)
        lstM.FontMini = New Font(gstrFontUsed, 8, FontStyle.Regular)
        lstM.ForeColor = Color.Black
        lstM.ForecolorMini = Color.Blue
        lstM.Grid = True
        ' Each row is 26 pixels high, so the 140-pixel-high list shows about five rows at a time;
        ' ScrollVerticalVisible allows reaching the other rows.
        lstM.HeightItem = 26
        lstM.LeftTextItem = 1
        ' Fixed position and size (5, 65, 310 x 140) that do not depend on the y0/h1 values
        ' computed above.
        lstM.Location = New Point(5, 65)
        lstM.Name = "lstM"

        lstM.ScrollVerticalVisible = True
        ' No selection until LAYOUT sets index 0 after filling.
        lstM.SelectedIndex = -1
        lstM.Size = New Size(310, 140)
        lstM.Text = ""
        lstM.TopTextItem = 0
        lstM.TriploWidth1 = 260
        ' The second column gets whatever width is left after the 260-pixel first column; at 310
        ' wide that is 50.
        lstM.TriploWidth2 = lstM.Width - lstM.TriploWidth1
        lstM.TriploBackcolor2 = Color.White
        lstM.ForeColor = Color.Black
        lstM.TriploForecolor2 = Color.Blue
        lstM.TriploFont2 = New Font(gstrFontUsed, 8, FontStyle.Bold)
        lstM.StandardTextAlignHor = StringAlignment.Near
        ' Kept hidden so the empty list is not shown before Setup_Abilitazioni fills it.
        lstM.Visible = False

        ' aggiunta dei controlli alla form
        fMain.SuspendLayout()

        ' aggiunta della lista alla form
        fMain.Controls.Add(lstM)

        ' gestione controlli (aggiunta alla form)
        For i As Integer = 0 To CTL.last - 1
            ' Each fixed control is made visible and added to fMain, and the loop covers CTL
            ' values 0 through last - 1.
            gCtl.Ctl(i).ctl.Visible = True

            fMain.Controls.Add(gCtl.Ctl(i).ctl)
        Next

        ' Resumes layout without forcing an immediate pass, since the list is still hidden and
        ' LAYOUT shows it afterwards.
        fMain.ResumeLayout(False)

    End Function

    ''' <summary>
    ''' Rebuilds aulstMdata from the current program state and loads it into lstM. Rows come from
    ''' two sources: module globals or DataStoreAccess properties, and io_GetData values tested
    ''' against 0.1. Through idselect it returns the row to select, which is 0 once filling is
    ''' complete. It always returns True.
    ''' </summary>
    Private Function Setup_Abilitazioni(ByRef idselect As Integer) As Boolean
        Dim bRet As Boolean = True
        Dim i As Integer
        Dim id As IDFLAG

        ' Clears any earlier rows so a second call does not append duplicates.
        lstM.ItemsClear()
        ' Reports no selection in case the caller reads idselect before the fill finishes.
        idselect = -1

        i = 0

        ' Allocates indexes 0 to 32, one per IDFLAG member. The blocks below fill every index,
        ' though not in enum order, because each one writes at its own enum value.
        ReDim aulstMdata(IDFLAG.last - 1)

        id = IDFLAG.CELL_OILOUT
        ' Using the enum value as the index keeps each row at its IDFLAG position whatever order
        ' these blocks appear in.
        i = id
        aulstMdata(i).des = lng_Gets(IDS.Olio_usato)
        aulstMdata(i).dat = CStr(IIf(gblnOilOutEnable = True, "1", "0"))
        aulstMdata(i).itemtype = LSTITEM.STANDARD_RADIO
        aulstMdata(i).intdat = id

        id = IDFLAG.CELL_OILIN
        i = id
        aulstMdata(i).des = lng_Gets(IDS.Olio_nuovo)
        aulstMdata(i).dat = CStr(IIf(gblnOilInEnable = True, "1", "0"))
        aulstMdata(i).itemtype = LSTITEM.STANDARD_RADIO
        aulstMdata(i).intdat = id

        '*** Cell In2 ***
        id = IDFLAG.CELL_OILIN2
        i = id
        aulstMdata(i).des = lng_Gets(IDS.Cella_OilIn2)
        aulstMdata(i).dat = CStr(IIf(gblnOilIn2Enable = True, "1", "0"))
        aulstMdata(i).itemtype = LSTITEM.STANDARD_RADIO
        aulstMdata(i).intdat = id

        id = IDFLAG.CELL_DYE
        i = id
        aulstMdata(i).des = lng_Gets(IDS.Cella_Tracciante)
        aulstMdata(i).dat = CStr(IIf(gblnDyeEnabled = True, "1", "0"))
        aulstMdata(i).itemtype = LSTITEM.STANDARD_RADIO
        aulstMdata(i).intdat = id

        ' *** Manual Oil dye ***
        id = IDFLAG.MANUAL_OILDYE
        i = id
        aulstMdata(i).des = lng_Gets(IDS.Olio_Tracciante_Manuale)
        aulstMdata(i).dat = CStr(IIf(gblnManualOilDye = True, "1", "0"))
        aulstMdata(i).itemtype = LSTITEM.STANDARD_RADIO
        aulstMdata(i).intdat = id

        id = IDFLAG.SAE
        i = id
        aulstMdata(i).des = lng_Gets(IDS.SAE)
        ' SAE shows gblnSAE directly, and VDA_MODE below shows its inverse. The pair therefore
        ' opens with exactly one row checked, matching the toggle code.
        aulstMdata(i).dat = CStr(IIf(gblnSAE = True, "1", "0"))
        aulstMdata(i).itemtype = LSTITEM.STANDARD_RADIO
        aulstMdata(i).intdat = id

        id = IDFLAG.VDA_MODE
        i = id
        aulstMdata(i).des = lng_Gets(IDS.VDA_mode)
        aulstMdata(i).dat = CStr(IIf(gblnSAE = True, "0", "1"))
        aulstMdata(i).itemtype = LSTITEM.STANDARD_RADIO
        aulstMdata(i).intdat = id

        '*** Select refrigerant type ***
        id = IDFLAG.REFRIGERANT_1234YF
        i = id
        aulstMdata(i).des = lng_Gets(IDS.Refrigerante) & " HFO-1234yf"
        ' The refrigerant pair also opens with exactly one row checked: 1234yf shows
        ' gblnRefrigerantType and R-134a its inverse.
        aulstMdata(i).dat = CStr(IIf(gblnRefrigerantType = True, "1", "0"))
        aulstMdata(i).itemtype = LSTITEM.STANDARD_RADIO
        aulstMdata(i).intdat = id

        id = IDFLAG.REFRIGERANT_134A
        i = id
        aulstMdata(i).des = lng_Gets(IDS.Refrigerante) & " R-134a"
        aulstMdata(i).dat = CStr(IIf(gblnRefrigerantType = True, "0", "1"))
        aulstMdata(i).itemtype = LSTITEM.STANDARD_RADIO
        aulstMdata(i).intdat = id

        '*** Precharge Pressure Decay ***
        id = IDFLAG.PRECHARGEPRESSURE
        i = id
        aulstMdata(i).des = lng_Gets(IDS.PreCharge_Pressure_Decay)
        Dim Value1 As Single
        Dim Value2 As Single
        ' Reads the stored value into Value1; Value2 is not used. The 0.1 threshold maps a stored
        ' 1.00 to "1" and 0.00 to "0" without an exact float comparison.
        io_GetData(TYPEDATA.VALUE, IOSETUPVAL.bEnablePreCharge, Value1, Value2)
        aulstMdata(i).dat = CStr(IIf(Value1 > 0.1, "1", "0"))
        aulstMdata(i).itemtype = LSTITEM.STANDARD_RADIO
        aulstMdata(i).intdat = id

        '*** Pressure Decay Leak Check ***
        id = IDFLAG.PRESSUREDECAYENABLE
        i = id
        aulstMdata(i).des = lng_Gets(IDS.Pressure_Decay_Leak_Check)
        io_GetData(TYPEDATA.VALUE, IOSETUPVAL.bEnableTUVPressureDecayTest, Value1, Value2)
        aulstMdata(i).dat = CStr(IIf(Value1 > 0.1, "1", "0"))
        aulstMdata(i).itemtype = LSTITEM.STANDARD_RADIO
        aulstMdata(i).intdat = id

        '*** VDA Charge Test ***
        id = IDFLAG.VDACHARGETEST
        i = id
        aulstMdata(i).des = lng_Gets(IDS.VDA_Charge_Test)
        io_GetData(TYPEDATA.VALUE, IOSETUPVAL.bEnableVDAChargeTest, Value1, Value2)
        aulstMdata(i).dat = CStr(IIf(Value1 > 0.1, "1", "0"))
        aulstMdata(i).itemtype = LSTITEM.STANDARD_RADIO
        aulstMdata(i).intdat = id

        '*** Pressure Rise Test Enable ***
        id = IDFLAG.PRESSURE_RISE_TEST_ENABLE
        i = id
        aulstMdata(i).des = lng_Gets(IDS.Pressure_rise_test_enable)
        io_GetData(TYPEDATA.VALUE, IOSETUPVAL.bRecoveryPressureRiseTestEnable, Value1, Value2)
        aulstMdata(i).dat = CStr(IIf(Value1 > 0.1, "1", "0"))
        aulstMdata(i).itemtype = LSTITEM.STANDARD_RADIO
        aulstMdata(i).intdat = id

        '*** Airflow enable ***
        id = IDFLAG.AIRFLOW_ENABLE
        i = id
        aulstMdata(i).des = lng_Gets(IDS.Air_Flow_enable)
        io_GetData(TYPEDATA.VALUE, IOSETUPVAL.bAirFlowEnable, Value1, Value2)
        aulstMdata(i).dat = CStr(IIf(Value1 > 0.1, "1", "0"))
        aulstMdata(i).itemtype = LSTITEM.STANDARD_RADIO
        aulstMdata(i).intdat = id

        '*** Gas Analyser ***
        id = IDFLAG.GASANALYSER
        i = id
        aulstMdata(i).des = lng_Gets(IDS.Gas_Analyser)
        ' Flags that have a module global are shown from the global instead of from io_GetData.
        ' The toggle code keeps the two in step.
        aulstMdata(i).dat = CStr(IIf(gblnGasAnalyser = True, "1", "0"))
        aulstMdata(i).itemtype = LSTITEM.STANDARD_RADIO
        aulstMdata(i).intdat = id

        '*** Gas External Analyser ***
        id = IDFLAG.GASANALYSEREXTERNAL
        i = id
        aulstMdata(i).des = lng_Gets(IDS.Gas_Analyser_esterno)
        aulstMdata(i).dat = CStr(IIf(gblnGasAnalyserExternal = True, "1", "0"))
        aulstMdata(i).itemtype = LSTITEM.STANDARD_RADIO
        aulstMdata(i).intdat = id

        '*** Air Purge Enable ***
        id = IDFLAG.AIRPURGEENABLE
        i = id
        aulstMdata(i).des = lng_Gets(IDS.Air_purge_enable)
        io_GetData(TYPEDATA.VALUE, IOSETUPVAL.bAirPurgeEnable, Value1, Value2)
        aulstMdata(i).dat = CStr(IIf(Value1 > 0.1, "1", "0"))
        aulstMdata(i).itemtype = LSTITEM.STANDARD_RADIO
        aulstMdata(i).intdat = id

        '*** Air Purge Recovery ***
        id = IDFLAG.EXITAIRPURGERECOVERY
        i = id
        aulstMdata(i).des = lng_Gets(IDS.Exit_Air_Purge_Recovery)
        io_GetData(TYPEDATA.VALUE, IOSETUPVAL.bExitAirPurgeRecovery, Value1, Value2)
        aulstMdata(i).dat = CStr(IIf(Value1 > 0.1, "1", "0"))
        aulstMdata(i).itemtype = LSTITEM.STANDARD_RADIO
        aulstMdata(i).intdat = id

        '*** HP Transducer ***
        id = IDFLAG.HP_TRANSDUCER
        i = id
        aulstMdata(i).des = lng_Gets(IDS.HP_transducer)
        io_GetData(TYPEDATA.VALUE, IOSETUPVAL.bHPTransducer, Value1, Value2)
        aulstMdata(i).dat = CStr(IIf(Value1 > 0.1, "1", "0"))
        aulstMdata(i).itemtype = LSTITEM.STANDARD_RADIO
        aulstMdata(i).intdat = id

        '*** Vacuum sensor present ***
        id = IDFLAG.VACUUMSENSORPRESENT
        i = id
        aulstMdata(i).des = lng_Gets(IDS.Vacuum_sensor_present)
        io_GetData(TYPEDATA.VALUE, IOSETUPVAL.bVacuumSensorPresent, Value1, Value2)
        aulstMdata(i).dat = CStr(IIf(Value1 > 0.1, "1", "0"))
        aulstMdata(i).itemtype = LSTITEM.STANDARD_RADIO
        aulstMdata(i).intdat = id

        '*** tedeschi ***
        id = IDFLAG.TUVMODE
        i = id
        aulstMdata(i).des = lng_Gets(IDS.TUV_Flag)
        aulstMdata(i).dat = CStr(IIf(gblnTUVmode = True, "1", "0"))
        aulstMdata(i).itemtype = LSTITEM.STANDARD_RADIO
        aulstMdata(i).intdat = id


        id = IDFLAG.VIEW_SEPARATOR
        i = id
        aulstMdata(i).des = lng_Gets(IDS.Pressione_Separatore)
        aulstMdata(i).dat = CStr(IIf(gblnViewSeparator = True, "1", "0"))
        aulstMdata(i).itemtype = LSTITEM.STANDARD_RADIO
        aulstMdata(i).intdat = id

        ' *** Debug Mode Procedura ***
        id = IDFLAG.DEBUGMODEPROC
        i = id
        aulstMdata(i).des = lng_Gets(IDS.Debug_Mode_Procedure)
        aulstMdata(i).dat = CStr(IIf(gblnDebugModeProc = True, "1", "0"))
        aulstMdata(i).itemtype = LSTITEM.STANDARD_RADIO
        aulstMdata(i).intdat = id

        '*** Lan Config Enable ***
        id = IDFLAG.LANCONFIG
        i = id
        aulstMdata(i).des = lng_Gets(IDS.Ethernet_Configuration)
        aulstMdata(i).dat = CStr(IIf(gblnLanConfigEnable = True, "1", "0"))
        aulstMdata(i).itemtype = LSTITEM.STANDARD_RADIO
        aulstMdata(i).intdat = id

        '*** BT Enable ***
        id = IDFLAG.BT
        i = id
        aulstMdata(i).des = lng_Gets(IDS.Bluetooth)
        aulstMdata(i).dat = CStr(IIf(gblnBTmenu = True, "1", "0"))
        aulstMdata(i).itemtype = LSTITEM.STANDARD_RADIO
        aulstMdata(i).intdat = id

        '*** WIFI Enable ***
        id = IDFLAG.WIFI
        i = id
        aulstMdata(i).des = lng_Gets(IDS.WIFI_wifi_configurations)
        aulstMdata(i).dat = CStr(IIf(gblnWIFIMenu = True, "1", "0"))
        aulstMdata(i).itemtype = LSTITEM.STANDARD_RADIO
        aulstMdata(i).intdat = id

        '*** VIN Entry Enable ***
        id = IDFLAG.VIN_ENABLE
        i = id
        aulstMdata(i).des = lng_Gets(IDS.WCode_VIN_Entry_Enable)
        aulstMdata(i).dat = CStr(IIf(gblnVinModuleEnable = True, "1", "0"))
        aulstMdata(i).itemtype = LSTITEM.STANDARD_RADIO
        aulstMdata(i).intdat = id

        '*** WARRANTY CODE ENABLE ***
        id = IDFLAG.WARRANTY_CODE_ENABLE
        i = id
        aulstMdata(i).des = lng_Gets(IDS.WCode_WarrantyCode_Enable)
        ' The warranty and store data rows read from DataStoreAccess, the same properties the
        ' coupled toggle code sets.
        aulstMdata(i).dat = CStr(IIf(DataStoreAccess.WarrantyCodeEnabled = True, "1", "0"))
        aulstMdata(i).itemtype = LSTITEM.STANDARD_RADIO
        aulstMdata(i).intdat = id

        '*** STORE DATA ENABLE ***
        id = IDFLAG.STORE_DATA_ENABLE
        i = id
        aulstMdata(i).des = lng_Gets(IDS.SData_StoreData_Enable)
        aulstMdata(i).dat = CStr(IIf(DataStoreAccess.DataStoreEnabled = True, "1", "0"))
        aulstMdata(i).itemtype = LSTITEM.STANDARD_RADIO
        aulstMdata(i).intdat = id

        '*** CHARGE_FINISH_ENABLE ***
        id = IDFLAG.CHARGE_FINISH_ENABLE
        i = id
        aulstMdata(i).des = lng_Gets(IDS.Vehicle_Assist_Charging)
        aulstMdata(i).dat = CStr(IIf(gblnChargeFinishEnable = True, "1", "0"))
        aulstMdata(i).itemtype = LSTITEM.STANDARD_RADIO
        aulstMdata(i).intdat = id

        id = IDFLAG.SAE_REF_IDENTIFIER
        i = id
        aulstMdata(i).des = lng_Gets(IDS.SAE_Refrigerant_Identifier)
        aulstMdata(i).dat = CStr(IIf(gblnSAERefrigerantIndentifier = True, "1", "0"))
        aulstMdata(i).itemtype = LSTITEM.STANDARD_RADIO
        aulstMdata(i).intdat = id

        id = IDFLAG.CORE
        i = id
        aulstMdata(i).des = lng_Gets(IDS.CoRe_Configuration)
        aulstMdata(i).dat = CStr(IIf(gblnCOREMenu = True, "1", "0"))
        aulstMdata(i).itemtype = LSTITEM.STANDARD_RADIO
        aulstMdata(i).intdat = id

        '*** ASANETWORK ***
        id = IDFLAG.ASANETWORK
        i = id
        aulstMdata(i).des = lng_Gets(IDS.Asanetwork_Service)
        aulstMdata(i).dat = CStr(IIf(gblnAsanetwork = True, "1", "0"))
        aulstMdata(i).itemtype = LSTITEM.STANDARD_RADIO
        aulstMdata(i).intdat = id

        ' Every row is filled, so the first row is offered as the selection.
        idselect = 0

        ' inserimento nella lista
        lstM.ItemsAdd(aulstMdata)
        ' No path sets bRet to False, so the result is always True and the LAYOUT caller ignores
        ' it.
        Return bRet
    End Function
	
	''' <summary>
	''' States of the page machine. uAbilitazioni_Automa moves from init to LAYOUT to USERINPUT, and
	''' command 1 moves it to done.
	''' </summary>
	Private Enum STS
		init = 0
		LAYOUT
		USERINPUT
		done
	End Enum
End Module

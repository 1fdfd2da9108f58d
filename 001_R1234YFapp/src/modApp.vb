' Holds the unit application's shared state in one module: Windows CE native entry points from
' coredll and the device library, file and folder names for configuration, fonts, media and
' storage, and many global flags that pages and procedures read and set. The production-test
' tables line up index by index, so one position selects a test's status slot, page, trial mode,
' name and EMEA sequence entry. Page changes go through SetPag, which keeps the current and
' previous page. app_StartPag resets the abort flags, moves to a page and then starts the
' automaton, toward standby or from its init state. app_GotoPag only raises the page-change flag
' and hands back the page it received.
Option Strict Off
Option Explicit On

Imports System.Math
Imports System.IO
Imports System.Runtime.InteropServices
Imports R1234YFapp.modLingue
Imports R1234YFapp.ClsPDF.CmdBar
Imports R1234YFapp.modCute
Imports R1234YFapp.ClsASANET
Imports R1234YFapp.ClsASANET.ACTIONS
Imports R1234YFapp.ClsASANET.WORKFLOW1
Imports R1234YFapp.ClsASANET.WORKFLOW2
Imports R1234YFapp.ModDatabase
Imports R1234YFapp.ClsWiFi
Imports R1234YFapp.modNetwork
Imports R1234YFapp.ModStartupCheck
Imports R1234YFapp.ClsACOilExchangeProcedure
Imports R1234YFapp.ClsACOilExchangeProcedure.DB
Imports R1234YFapp.ModSQLserver

Partial Module modApp

    ''' <summary>
    ''' Number of the standard Windows settings-change broadcast message (0x1A), public so other
    ''' code can post or compare it.
    ''' </summary>
    Public Const WM_SETTINGCHANGE As Long = 26
    ''' <summary>
    ''' Standard Win32 wait-forever timeout and the process access right for synchronisation, as
    ''' used with the wait and process calls declared further down.
    ''' </summary>
    Private Const INFINITE As Integer = -1
    Private Const SYNCHRONIZE As Integer = &H100000
    ''' <summary>
    ''' Entry point in coredll, the Windows CE core library; it synthesises a key press or release
    ''' from a virtual-key code.
    ''' </summary>
    <DllImport("coredll.dll")>
    Private Sub keybd_event(ByVal bVk As Byte, ByVal bScan As Byte, ByVal dwFlags As Integer, ByVal dwExtraInfo As Integer)
    End Sub

    ''' <summary>
    ''' Standard Win32 access flags and creation disposition for CreateFile; the hex literal for
    ''' GENERIC_READ has its high bit set, so as an Integer it is negative.
    ''' </summary>
    Private Const GENERIC_READ As Integer = &H80000000
    Private Const GENERIC_WRITE As Integer = &H40000000
    Private Const OPEN_EXISTING As Integer = 3
    ''' <summary>
    ''' Kept as UInt32, but the value fits in Integer range, so it converts without overflow when
    ''' passed as dwIoControlCode.
    ''' </summary>
    Private Const IOCTL_NDIS_REBIND_ADAPTER As UInt32 = 1507374
    ''' <summary>
    ''' The handle comes back as Integer, and the security-attributes and template-handle parameters
    ''' are Integer too, so callers pass 0 for them.
    ''' </summary>
    Public Declare Function CreateFile Lib "coredll" Alias "CreateFile" (ByVal lpFileName As String, ByVal dwDesiredAccess As Integer, ByVal dwShareMode As Integer, ByVal lpSecurityAttributes As Integer, ByVal dwCreationDisposition As Integer, ByVal dwFLagsAndAttributes As Integer, ByVal hTemplateFile As Integer) As Integer
    ''' <summary>
    ''' The input goes in as a string and the output into a byte array; lpBytesReturned is ByRef and
    ''' receives the count written, and a nonzero result means success under the Win32 convention.
    ''' </summary>
    <DllImport("coredll.dll")>
    Private Function DeviceIoControl(ByVal hDevice As Integer, ByVal dwIoControlCode As Integer, ByVal lpInBuffer As String, ByVal nInBufferSize As Integer, ByVal lpOutBuffer As Byte(), ByVal nOutBufferSize As Integer, ByRef lpBytesReturned As Integer, ByVal lpOverlapped As Integer) As Integer
    End Function
    Public Declare Function CloseHandle Lib "Coredll" Alias "CloseHandle" (ByVal hObject As IntPtr) As IntPtr
    ''' <summary>
    ''' className is an IntPtr, so passing IntPtr.Zero matches any window class and the search goes
    ''' by window title alone.
    ''' </summary>
    Public Declare Function FindWindow Lib "Coredll" Alias "FindWindow" (ByVal className As IntPtr, ByVal windowName As String) As IntPtr


    ''' <summary>
    ''' Names without a folder are relative and get a directory prefixed by the caller, while those
    ''' that begin with \Windows\ or \NANDFlash\ are absolute device paths.
    ''' </summary>
    Public Const NF_INI As String = "R1234YFapp.ini"
    Public Const NF_INIGZ As String = "R1234YF_gz.ini"
    Public Const NF_INIVALUES As String = "R1234YF_values.ini"
    Public Const NF_INIGZ_FS As String = "R1234YF_gz.fs"
    Public Const NF_INIVALUES_FS As String = "R1234YF_values.fs"
    Public Const NF_LIB As String = "1234YFlib.dll"
    ''' <summary>
    ''' The concatenation is a constant expression, so it is resolved at compile time to
    ''' \Windows\1234YF_io.dll.
    ''' </summary>
    Public Const NF_LIBGPIO As String = "\Windows\" & "1234YF_io.dll"
    Public Const NF_LIBPRN As String = "\Windows\" & "1234YF_MiniPlus.dll"
    Public Const NF_LIBWF As String = "1234WFlib.dll"
    Public Const NP_WINDOWS As String = "\Windows\"
    Public Const NF_PLAYER As String = "player.exe"
    Public Const NF_PRODUCTVERSION As String = "FullPackageVers.txt"
    Public Const NF_ASANET_SERVICES As String = "AsanetServices.txt"
    Public Const NF_HCIWIFIPROFILE As String = "HciWifiProfile.txt"
    Public Const NF_AHMWIFIPROFILE As String = "AhmWifiProfile.txt"
    Public Const NF_OSTIMESTAMP As String = "\Windows\osversion"
    Public Const NF_LAUNCH As String = "\Windows\launch.exe"
    Public Const NF_REPORTS As String = "R1234YFreports.csv"
    Public Const NF_DBPERSONAL As String = "R1234YFdbp.csv"
    Public Const NF_LISTOPERATOR As String = "Operator.csv"
    Public Const NP_SDMEMORY As String = "\SDMemory\"
    Public Const NP_USBDISK As String = "\USBDisk\"
    Public Const NP_NANDFLASH As String = "\NANDFlash\"
    Public Const NF_INSTALLER As String = "updR1234YF.exe"
    Public Const NF_COWO As String = "\NANDFlash\ac\COWO.cfg"
    Public Const NF_NETWORK As String = "\NANDFlash\ac\FEC1.cfg"

    ' Styles
    Public Const NF_FONT_CJK As String = "\NANDFlash\ac\ARIALUNI.TTF" 'in KAL ENG CRH sempre; in AUS sia ARI che CJK
    ''' <summary>
    ''' Korean and Chinese font files stored beside the Unicode Arial file on NAND flash.
    ''' </summary>
    Public Const NF_FONT_BIG_KO As String = "\NANDFlash\ac\gulim_1_60.ttc"
    Public Const NF_FONT_SMALL_KO As String = "\NANDFlash\ac\gulim_1_40.ttc"
    Public Const NF_FONT_SIMSUN_CN As String = "\NANDFlash\ac\simsun.ttc"
    ''' <summary>
    ''' Font family names; FONT_CJK is the family inside the ARIALUNI.TTF file, and FONT_KO and
    ''' FONT_CN match the Gulim and SimSun files.
    ''' </summary>
    Public Const FONT_DEFAULT As String = "Arial"
    Public Const FONT_CJK As String = "Arial Unicode MS"
    Public Const FONT_KO As String = "Gulim"
    Public Const FONT_CN As String = "SimSun"

    ' ID CONSTANTS: price nothing on id
    Public Const MSG_AC_EU_VALUE As String = "MSG_AC_EU_VALUE"
    ''' <summary>
    ''' These string keys have matching UInteger fields, guiIdMsg_Ac_Eu_Value, _Keyb and _Logic,
    ''' declared further down.
    ''' </summary>
    Public Const MSG_AC_EU_KEYB As String = "MSG_AC_EU_KEYB"
    Public Const MSG_AC_EU_LOGIC As String = "MSG_AC_EU_LOGIC"
    ''' <summary>
    ''' Consecutive integer codes 95 to 99, one per procedure kind.
    ''' </summary>
    Public Const MSG_IXTEVIO_AUTOMATIC As Integer = 95
    Public Const MSG_IXTEVIO_RECOVERY As Integer = 96
    Public Const MSG_IXTEVIO_CHARGE As Integer = 97
    Public Const MSG_IXTEVIO_FLUSH As Integer = 98
    Public Const MSG_IXTEVIO_VACUUM As Integer = 99
    Public Const STRPWD_SERVICE As String = "43506347"
    Public Const STRPWD_PRODUCTION As String = "29631347"
    Public Const STRPWD_REFRIGERANTMANAGEMENT As String = "8635"

    Public Const NF_PROD_TEST As String = "R1234YF_prod.ini"

    'for production and ixtevio service
    Public IXTEVIORunningService As IXTEVIOServiceRunning = New IXTEVIOServiceRunning

    ''' <summary>
    ''' A single byte, so it can hold only values from 0 to 255.
    ''' </summary>
    Public gCodePage As Byte

    ''' <summary>
    ''' Pump capacity by market; the EMEA 300 variant equals the USA value, while the default EMEA
    ''' value is twice that.
    ''' </summary>
    Public Const GK_USA_PUMPCAPACITY As Single = 300
    Public Const GK_EMEA_PUMPCAPACITY As Single = 600

    Public Const GK_EMEA_PUMPCAPACITY300 As Single = 300

    ''' <summary>
    ''' The leak-test time for SAE is half of the non-SAE value.
    ''' </summary>
    Public Const GK_SAE_LEAKTESTTIME As Single = 5
    Public Const GK_NOSAE_LEAKTESTTIME As Single = 10

    ''' <summary>
    ''' The VDA vacuum time is bounded from 5 to 180 and its leak-test time from 1 to 120, in the
    ''' same unit as the values being checked.
    ''' </summary>
    Public Const GK_VDA_VACUMM_MIN_TIME As Integer = 5         'VDA min time
    Public Const GK_VDA_VACUMM_MAX_TIME As Integer = 180       'VDA max time
    Public Const GK_VDA_VACUMM_LEAK_TEST_MIN_TIME As Integer = 1     'VDA leak test min time
    Public Const GK_VDA_VACUMM_LEAK_TEST_MAX_TIME As Integer = 120     'VDA leak test max time

    Public gstrNfIni As String

    ''' <summary>
    ''' Hold the numeric IDs paired with the MSG_AC_EU_* string keys above; they stay 0 until
    ''' assigned.
    ''' </summary>
    Public guiIdMsg_Ac_Eu_Value As UInteger
    Public guiIdMsg_Ac_Eu_Keyb As UInteger
    Public guiIdMsg_Ac_Eu_Logic As UInteger

    Public gblnIde As Boolean
    Public gblnModeLayout As Boolean '1=Visual studio

    ' gestione pagine
    Public gMultiEdit As Boolean = False

    ''' <summary>
    ''' Raised by app_GotoPag whenever a page change is requested.
    ''' </summary>
    Public gblnOnChangePag As Boolean = False
    ''' <summary>
    ''' The user and procedure abort flags are cleared by app_StartPag when the source page number
    ''' is 0 or 122.
    ''' </summary>
    Public gblnAbortUser As Boolean = False
    Public gblnAbortProc As Boolean = False
    ''' <summary>
    ''' Integer despite its Boolean-style prefix.
    ''' </summary>
    Public gblnAbortProcId As Integer
    Public gblnChangeFilterRequest As Boolean = False
    Public gblnRequestVacumm As Boolean = False
    Public gblnRequestVacuumBeforeAirPurge As Boolean = False
    Public gblnRequestChangeOil As Boolean = False
    Public gblnRequestChangeOilFromStdby As Boolean = False
    Public gblnBrowseDbRequest As Boolean = False
    '

    Public gPagReturn As PAG = PAG.init          'pagina di ritorno

    Public gstrRelDll As String                'versione della libreria
    Public gstrRelApp As String                'versione della applicazione
    Public gstrSerialNumber As String
    Public gUnitConfiguration As UNITCONFIGRATION

    ''' <summary>
    ''' Single-precision value, starting at 0 until set.
    ''' </summary>
    Public gTankDeadSpace As Single

    Public gstrData As String = ""
    Public gstrOra As String = ""
    ''' <summary>
    ''' Hour and minute spans start at zero, alongside the empty date and time strings above.
    ''' </summary>
    Public gOreSpan As Integer = 0
    Public gMinutiSpan As Integer = 0
    Public gblnShipMode As Boolean = False
    Public gblnChecksumError As Boolean = False
    Public gblnSNError As Boolean = False
    Public gblnEulaRequired As Boolean = False
    Public gblnOnInitMain As Boolean = False
    Public gblnSubscriptionOk As Boolean = True
    Public gblnProductionTestOnBoot As Boolean = False
    ''' <summary>
    ''' Starts at -1, outside the index range 0 to 25 used by the production-test tables.
    ''' </summary>
    Public gintProductionTest As Integer = -1
    Public gintProductionTestStatus As TEST_STATUS
    Public gblnProductionTestResumed As Boolean = False
    Public gblnProductionTestListExited As Boolean = False

    Public gstrOperatore As String = ""
    Public gstrMsgAlarm As String = ""
    Public gstrDateAlarm As String = ""

    Public gblnBTEnabled As Boolean
    Public gblnBTConnectionInProgress As Boolean
    Public gBTCounter As Integer

    Public gblnIXTEVIOTask As Boolean = False
    Public gblnHoseFlushPerformed As Boolean = False
    'OTT2022 Flag to check when automatically perform Hose FLush after Warm up
    Public gblnWarmUpJustPerformed As Boolean = False
    'OTT2022 Flag was added to notify multiple Sounds in MAIN activity
    Public ProcEndBeepJustPerformed As Boolean = False
    ''' <summary>
    ''' The upper bound 25 gives 26 status slots, indices 0 to 25, the same length as the page,
    ''' trial-mode, name and EMEA sequence arrays below.
    ''' </summary>
    Public aProdTests(25) As TEST_STATUS
    ''' <summary>
    ''' Page shown for each production test, by the same index; for example, index 12
    ''' (OUTPUT_STEP_TEST) maps to PAG.CF0 here and to OUTPUT_TEST in the trial-mode array.
    ''' </summary>
    Public aProdTestPages() As PAG = {PAG.I70, PAG.I20, PAG.KEYPAD, PAG.T80, PAG.T10, PAG.UL0, PAG.T20, PAG.T70, PAG.T40, PAG.T30, PAG.SERVICEDISPLAY, PAG.TT0, PAG.CF0, PAG.VDAPRESSURETEST, PAG.S50, PAG.SERVICEDISPLAY, PAG.HT0, PAG.R00, _
                                    PAG.CF0, PAG.MANUALAIRPURGE, PAG.V00, PAG.OILINJECTTEST, PAG.CF0, PAG.VU0, PAG.CF0, PAG.CF0}
    ''' <summary>
    ''' Every trial mode is IDLE except at index 12 (output test), 18 (oil drain), 22 (charge), 24
    ''' (high voltage) and 25 (high-voltage response), each of which pairs with PAG.CF0 in the page
    ''' array.
    ''' </summary>
    Public aProdTestTrialModes() As wCollaudi.GIDTRIAL = {wCollaudi.GIDTRIAL.IDLE, wCollaudi.GIDTRIAL.IDLE, wCollaudi.GIDTRIAL.IDLE, wCollaudi.GIDTRIAL.IDLE, wCollaudi.GIDTRIAL.IDLE, wCollaudi.GIDTRIAL.IDLE, wCollaudi.GIDTRIAL.IDLE, wCollaudi.GIDTRIAL.IDLE, wCollaudi.GIDTRIAL.IDLE, wCollaudi.GIDTRIAL.IDLE, wCollaudi.GIDTRIAL.IDLE, wCollaudi.GIDTRIAL.IDLE, _
                                                    wCollaudi.GIDTRIAL.OUTPUT_TEST, wCollaudi.GIDTRIAL.IDLE, wCollaudi.GIDTRIAL.IDLE, wCollaudi.GIDTRIAL.IDLE, wCollaudi.GIDTRIAL.IDLE, wCollaudi.GIDTRIAL.IDLE, wCollaudi.GIDTRIAL.DRAIN_OIL_FROM_PROD_TEST, wCollaudi.GIDTRIAL.IDLE, wCollaudi.GIDTRIAL.IDLE, wCollaudi.GIDTRIAL.IDLE, _
                                                    wCollaudi.GIDTRIAL.CHARGE_FROM_PROD_TEST, wCollaudi.GIDTRIAL.IDLE, wCollaudi.GIDTRIAL.HIGH_VOLTAGE_TEST, wCollaudi.GIDTRIAL.HIGH_VOLTAGE_TEST_RESPONSE}
    ''' <summary>
    ''' Text names in the same order as the PRODUCTION_TESTS members listed in
    ''' aEmeaProductionTestsSequence.
    ''' </summary>
    Public aProdTestNames() As String = {"SET_SERIAL_NUMBER", "SET_DATE_AND_TIME", "KEYPAD_TEST", "AIRFLOW_CALIBRATION", "TANK_CALIBRATION", "SET_UL", "OIL_INJECT_1_CALIBRATION",
                                        "OIL_INJECT_2_CALIBRATION", "DYE_INJECT_CALIBRATION", "OIL_DRAIN_CALIBRATION", "LOADCELLS_VERIFICATION", "SET_TANK_TARE", "OUTPUT_STEP_TEST", "VDA_PRESSURE_TEST", "HELIUM_TEST", "PRESSURES_VERIFICATION",
                                        "HP_TEST", "RECOVERY_TEST", "OIL_DRAIN_TEST", "AIR_PURGE_TEST", "VACUUM_TEST", "OIL_INJECT_TEST", "CHARGE_TEST", "VENT_UNIT", "HIGH_VOLTAGE_TEST", "HIGH_VOLTAGE_TEST_RESPONSE"}
    ''' <summary>
    ''' Five status labels; position n pairs with position n of aProdTestStatus4Printer.
    ''' </summary>
    Public aProdTestStatus() As String = {"NOT_PROGRAMMED", "NOT_PERFOMED", "SKIPPED", "FAILED", "PASSED"}

    ''' <summary>
    ''' Covers all 26 tests in the same order as the index-based tables above.
    ''' </summary>
    Public aEmeaProductionTestsSequence() As PRODUCTION_TESTS = {
                                                                 PRODUCTION_TESTS.SET_SERIAL_NUMBER,
                                                                 PRODUCTION_TESTS.SET_DATE_AND_TIME,
                                                                 PRODUCTION_TESTS.KEYPAD_TEST,
                                                                 PRODUCTION_TESTS.AIRFLOW_CALIBRATION,
                                                                 PRODUCTION_TESTS.TANK_CALIBRATION,
                                                                 PRODUCTION_TESTS.SET_UL,
                                                                 PRODUCTION_TESTS.OIL_INJECT_1_CALIBRATION,
                                                                 PRODUCTION_TESTS.OIL_INJECT_2_CALIBRATION,
                                                                 PRODUCTION_TESTS.DYE_INJECT_CALIBRATION,
                                                                 PRODUCTION_TESTS.OIL_DRAIN_CALIBRATION,
                                                                 PRODUCTION_TESTS.LOADCELLS_VERIFICATION,
                                                                 PRODUCTION_TESTS.SET_TANK_TARE,
                                                                 PRODUCTION_TESTS.OUTPUT_STEP_TEST,
                                                                 PRODUCTION_TESTS.VDA_PRESSURE_TEST,
                                                                 PRODUCTION_TESTS.HELIUM_TEST,
                                                                 PRODUCTION_TESTS.PRESSURES_VERIFICATION,
                                                                 PRODUCTION_TESTS.HP_TEST,
                                                                 PRODUCTION_TESTS.RECOVERY_TEST,
                                                                 PRODUCTION_TESTS.OIL_DRAIN_TEST,
                                                                 PRODUCTION_TESTS.AIR_PURGE_TEST,
                                                                 PRODUCTION_TESTS.VACUUM_TEST,
                                                                 PRODUCTION_TESTS.OIL_INJECT_TEST,
                                                                 PRODUCTION_TESTS.CHARGE_TEST,
                                                                 PRODUCTION_TESTS.VENT_UNIT,
                                                                 PRODUCTION_TESTS.HIGH_VOLTAGE_TEST,
                                                                 PRODUCTION_TESTS.HIGH_VOLTAGE_TEST_RESPONSE
                                                                }

    ''' <summary>
    ''' Holds 25 printable names for indices 0 to 24 and has no entry for the high-voltage response
    ''' test.
    ''' </summary>
    Public aProdTestNames4Printer() As modLingue.IDS = {
                                                    modLingue.IDS.Set_serial_number_prn,
                                                     modLingue.IDS.Set_date_and_time_prn,
                                                     modLingue.IDS.Keypad_test_prn,
                                                     modLingue.IDS.Airflow_calibration_prn,
                                                     modLingue.IDS.Tank_calibration_prn,
                                                     modLingue.IDS.Set_UL_prn,
                                                     modLingue.IDS.Oil_inject_1_calibration_prn,
                                                     modLingue.IDS.Oil_inject_2_calibration_prn,
                                                     modLingue.IDS.Dye_inject_calibration_prn,
                                                     modLingue.IDS.Oil_drain_calibration_prn,
                                                     modLingue.IDS.Loadcells_verification_prn,
                                                     modLingue.IDS.Set_tank_tare_prn,
                                                     modLingue.IDS.Output_step_test_prn,
                                                     modLingue.IDS.VDA_pressure_test_prn,
                                                     modLingue.IDS.Helium_test_prn,
                                                     modLingue.IDS.Pressures_verification_prn,
                                                     modLingue.IDS.HP_test_prn,
                                                     modLingue.IDS.Recovery_test_prn,
                                                     modLingue.IDS.Oil_drain_test_prn,
                                                     modLingue.IDS.Air_purge_test_prn,
                                                     modLingue.IDS.Vacuum_test_prn,
                                                     modLingue.IDS.Oil_inject_test_prn,
                                                     modLingue.IDS.Charge_test_prn,
                                                     modLingue.IDS.Vent_unit_prn,
                                                     modLingue.IDS.High_voltage_test_prn
                                                    }

    ''' <summary>
    ''' Printable counterparts of aProdTestStatus, in the same order.
    ''' </summary>
    Public aProdTestStatus4Printer() As modLingue.IDS = {modLingue.IDS.not_programmed_prn, modLingue.IDS.not_performed_prn, modLingue.IDS.Skipped_prn, modLingue.IDS.failed_prn, modLingue.IDS.passed_prn}


    Public gblnAutomaticSkipToVacuum As Boolean = False 'variable used to flag when automatically skip to vacuum if REC fails
    Public gblnUserAirPurge As Boolean = False 'variable used to flag when automatically go to ready if air purge after REC is performed by the user
    Public gParamChargeProcedure As modIo.PARAMCHARGE = modIo.PARAMCHARGE.PARAM_CHARGE_MENU 'variable to store the reason for which the Automatic/Charge procedure was launched: Automatic -> RECOVERY, or Menu -> PARAM CHARGE
    Public gblnAutomaticGoHoseFlush As Boolean = False 'variable used to flag when automatically go to hose flush
    Public gblnChargeGoToRecovery As Boolean = False 'variable used to flag when automatically go to recovery
    ''' <summary>
    ''' Starts False, like the other procedure flags in this group.
    ''' </summary>
    Public gblnTUVShutdown As Boolean = False
    Public gblnTuvPressureDecay As Boolean = False 'flag used to perform recovery before performing air purge during TUV
    Public gblnWriteLOGVB As Boolean = False

    ''' <summary>
    ''' Day limit, expressed as a whole number of days.
    ''' </summary>
    Public Const MAX_DAYS_WITHOUT_ACTIVATION As Integer = 30

#Region " ABILITATION "
    ''' <summary>flag per abilitazione con codice riseved</summary>
    Public gblnUnitACActivated As Boolean = False
    ''' <summary>
    ''' Raised to leave the production-test flow; starts False.
    ''' </summary>
    Public gblnExitProductionTest As Boolean = False
    ''' <summary>c-code ok</summary>
    Public gblncCodeOk As Boolean = False
    ''' <summary>
    ''' Together with gblncCodeOk and glbnWrongCcode, these start False until the activation checks
    ''' set them.
    ''' </summary>
    Public gblnAbilitation_Ok As Boolean = False
    Public glbnWrongCcode As Boolean = False

#End Region
#Region " PRODEDURA/IXTEVIO-SERVICE "
    ''' <summary>
    ''' procedura/IXTEVIO-service in corso
    ''' </summary>
    Public gstrProcedureInProgress As String = ""
    ''' <summary>
    ''' Title, phase and message text of the running procedure, all starting empty.
    ''' </summary>
    Public gstrTitleProcedure As String = ""
    Public gstrPhaseProcedure As String = ""
    Public gstrMsgProcedure As String = ""
    ''' <summary>
    ''' Starts False.
    ''' </summary>
    Public gblnDrawRemote As Boolean = False
#End Region

#Region " ASANET "
    Public gblnAsanetProcedure As Boolean = False   'ASATEST
#End Region

#Region " COWO "
    Public gblnCoWoProcedureDb As Boolean = False          'flag procedura da db
    Public gblnCoWoAnalisiDb As Boolean = False            'flag analisi da db
    Public gblnCoWoProcedurePDF As Boolean = False         'flag procedura da pdf con istruzioni da pagina web
    Public gblnCoWoIntroProc As Boolean = False            'flag introduzione veicolo da cowo nel menù manca

    Public gblnTecDocTypeFound As Boolean = False
    ''' <summary>
    ''' Nothing until a CoWoServer instance is assigned, so any use before then needs a null check.
    ''' </summary>
    Public gCowo As CoWoServer
    Public gCowoConnected As Boolean = False
    Public gstrTecDocType As String = ""
    ''' <summary>
    ''' One inner list of strings per entry, used together with gblnMoreTecDocType and the
    ''' gQuantiTecDoc count.
    ''' </summary>
    Public glstMoreTecDocTypeData As List(Of List(Of String))
    Public gblnMoreTecDocType As Boolean = False
    Public gQuantiTecDoc As Integer = 0
    Public gmeasuresProcedure As List(Of CoWoReport.Measure)
    Public gvehicleData As CoWoReport.Vehicle
    Public ggarageData As CoWoWorkshop = Nothing
    Public gblnCoWoProcedureCompleted As Boolean = False         'flag
    Public gblnCoWoProcedureCanceled As Boolean = False         'flag
    Public gCoWoSelectedTask As CoWoTask
#End Region

#Region " SUBSCRIPTION "
#End Region

#Region " SISTEMA "
    ''' <summary>
    ''' Shutdown state, left at the enum default until set.
    ''' </summary>
    Public gShutDown As SHUTDOWN
    ''' <summary>
    ''' The unit status starts in INITFIRST, and the digital potentiometer status starts at none.
    ''' </summary>
    Public gUS As GUNITSTATUS = GUNITSTATUS.INITFIRST
    Public gDigitalPot As GDPSTATUS = GDPSTATUS.none        ''' <summary>stato unità</summary>
    Public astr() As String
    ''' <summary>
    ''' Starts at -1, before the first index of astr.
    ''' </summary>
    Public ias As Integer = -1
    Public gstrMsgFromDll As String
    Public gstrTTime As String
#End Region

#Region " UI "
    Public gPag As PAG                                          ''' <summary>pagina corrente</summary>
    Public gPagp As PAG                                         ''' <summary>pagina precedente</summary>
    ''' <summary>
    ''' Byte array with no size until it is assigned.
    ''' </summary>
    Public aKeySelected() As Byte
    Public gblnKeyboardDisabled As Boolean = False
#End Region

    ''' <summary>
    ''' Starting metric, market and sub-brand values, before anything else sets them.
    ''' </summary>
    Public gidMetrica As GMETRICA = GMETRICA.EU
    Public gidMarket As GMARKET = GMARKET.USA
    Public gidSubBrand As GSUBBRAND = GSUBBRAND.DALRODEX_VALROFEN

#Region " NETWORK "
    ''' <summary>
    ''' VB arrays are declared by upper bound, so these hold 6, 4, 5 and 2 strings respectively.
    ''' </summary>
    Public gastrGarage(5) As String
    Public gstrLanConfig(3) As String
    Public gstrCoWoConfig(4) As String
    Public gstrCoWoDb(1) As String

#End Region

#Region " 1234YFlib "

#Region " costanti "
#Region " enum "
#End Region
#End Region

#Region " udt "
#End Region

#Region " variabili "

    ''' <summary>
    ''' Undimensioned array of INI records, filled later.
    ''' </summary>
    Public gauIni() As UDT_INI

#End Region

#End Region


#Region " UDT "


    ''' <summary>
    ''' Application-wide record, plus the log list record.
    ''' </summary>
    Public App As UDT_APP
    Public uLstLog As UDT_LST

#End Region

    ''' <summary>
    ''' Returns an empty string when the file is missing; otherwise it reads from the start of the
    ''' file into a four-byte buffer.
    ''' </summary>
    Private Function app_ReadBynary(ByVal strF As String, ByVal strS As String, ByVal strK As String) As String

        Dim bF(3) As Byte
        Dim strV As String = ""
        Dim iSte As Stream

        ' The existence check comes first because File.OpenRead throws on a missing path.
        If File.Exists(strF) = False Then
            Return ""
        End If

        ' The stream is closed straight after the read so the file is not left open.
        iSte = File.OpenRead(strF)
        iSte.Read(bF, 0, 4)
        iSte.Close()

        Return strV

    End Function

    ''' <summary>
    ''' Private Win32 window and process calls, all declared with IntPtr parameters and results.
    ''' </summary>
    Private Declare Function WaitForSingleObject Lib "Coredll" Alias "WaitForSingleObject" (ByVal hHandle As IntPtr, ByVal dwMilliseconds As IntPtr) As IntPtr
    Private Declare Function PostMessage Lib "Coredll" Alias "PostMessage" (ByVal hwnd As IntPtr, ByVal wMsg As IntPtr, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As IntPtr
    Private Declare Function IsWindow Lib "Coredll" Alias "IsWindow" (ByVal hwnd As IntPtr) As IntPtr
    Private Declare Function OpenProcess Lib "Coredll" Alias "OpenProcess" (ByVal dwDesiredAccess As IntPtr, ByVal bInheritHandle As IntPtr, ByVal dwProcessId As IntPtr) As IntPtr
    Private Declare Function GetWindowThreadProcessId Lib "Coredll" Alias "GetWindowThreadProcessId" (ByVal hwnd As IntPtr, ByVal lpdwProcessId As IntPtr) As IntPtr
    Private Declare Function TerminateProcess Lib "Coredll" Alias "TerminateProcess" (ByVal Process As IntPtr, ByVal ExitCode As IntPtr) As IntPtr

    ''' <summary>
    ''' Imported from the same library file named by NF_LIB; it takes a language enum value and
    ''' returns an Integer result code.
    ''' </summary>
    <DllImport("1234YFlib.dll")>
    Public Function selectIME(ByVal language_id As LNGG) As Integer
    End Function

    ''' <summary>
    ''' The old current page is saved as the previous page before it is overwritten; for example,
    ''' going from STBY to T10 leaves gPagp = STBY and gPag = T10, then calls app_PageSign("T10").
    ''' </summary>
    Public Sub SetPag(ByVal pag As PAG)
        gPagp = gPag
        gPag = pag

        ' Negative page values, such as the -1 default passed from app_StartPag, still update gPag
        ' but skip app_PageSign.
        If pag >= 0 Then
            app_PageSign(pag.ToString())
        End If


    End Sub

    ''' <summary>
    ''' It has no declared return type, so under Option Strict Off it returns the page as an Object;
    ''' it only raises gblnOnChangePag and does not switch the page itself.
    ''' </summary>
    Public Function app_GotoPag(ByVal pag As PAG)
        gblnOnChangePag = True
        Return pag
    End Function

    ''' <summary>
    ''' Only mode -1 is handled, so calls with any other mode do nothing; intparam is the target
    ''' page and is converted implicitly from Integer to PAG.
    ''' </summary>
    Public Sub app_StartPag(ByVal dapag As Integer, Optional ByVal mode As Integer = -1, Optional ByVal intparam As Integer = -1)

        Select Case mode

            ' Default mode: clear the abort flags for the two source pages, set the page, then
            ' launch the automaton.
            Case -1
                Select Case dapag
                    ' Source pages 0 and 122 are the only ones that clear both abort flags.
                    Case 0, 122
                        gblnAbortUser = False
                        gblnAbortProc = False
                End Select

                ' Multi-edit mode is always switched off before the page changes.
                gMultiEdit = False
                ' When intparam is left at -1, gPag becomes -1 and app_PageSign is skipped.
                SetPag(intparam)

                ' Reaching standby sends the automaton to GOTOSTS with the argument 15.
                If (gPag = PAG.STBY) Then

                    app_LanciaAutoma(modApp.AUTOMA.GOTOSTS, 15, -1)

                Else
                    ' Any other page, including -1, restarts the automaton from INIT with both
                    ' arguments set to -1.
                    app_LanciaAutoma(AUTOMA.INIT, -1, -1)

                End If

        End Select


    End Sub


End Module

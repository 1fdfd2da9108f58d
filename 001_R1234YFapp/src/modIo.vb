' Connects the application to its native process library and to the power-board, EEPROM and WiFi
' libraries. It declares their entry points, the shared reading buffers, and the enums whose
' numeric values are the ids passed across. io_Init pins gauAdc, gauDat and
' gauRefrigerantDataValues before the io_SetMemory* wrappers hand out element addresses. After
' that the library keeps writing readings into those arrays, and the formatting functions read the
' .s values back out. Each io_* wrapper calls one entry point inside a Try; on a managed exception
' it logs, shows a message box and returns Err.Number instead of the library's code. WF_Callback
' turns the WiFi library's stream of messages into the gaudtWIFI* and gaudtTCPInfo lists, keeping
' its place in static counters between calls.
Imports System.Runtime.InteropServices

Module modIo

#Region "Variables IO"
    ''' <summary>
    ''' io_Init writes this into the integer field of every gauAdc slot before any reading arrives,
    ''' while the Single field starts at 0.
    ''' </summary>
    Public Const GIOVAL_INIT As Integer = -9999
    Public GRPM_TIME As Integer = 5
    Public gblnIoOk As Boolean
    ''' <summary>
    ''' A Windows Forms timer, so its Tick runs on the UI message loop and only fires while that
    ''' loop is pumping. io_AlarmBeep starts it and TimerEventBeep stops it at the end of its
    ''' pattern.
    ''' </summary>
    Private tmrBeep As New System.Windows.Forms.Timer()
    Public gintVerMajor As Integer
    Public gintVerMinor As Integer
    ''' <summary>
    ''' Every wrapper overwrites this with the text of the exception it just caught, so it only ever
    ''' holds the latest failure.
    ''' </summary>
    Public gstrDbgLog As String

    ''' <summary>
    ''' These are declared as Single so they can be handed straight to io_SetValue as its val. OK
    ''' (1) and ESC (2) carry the same numbers as ADCVAL.UTENTE_OK and UTENTE_ESC.
    ''' </summary>
    Public Const AD_USER_none As Single = 0
    Public Const AD_USER_OK As Single = 1
    Public Const AD_USER_ESC As Single = 2
    Public Const AD_USER_VUOTO As Single = 3
    Public Const AD_USER_KEYUP As Single = 4
    Public Const AD_USER_KEYDOWN As Single = 5
    Public Const AD_USER_KEY_1 As Single = 6
    Public Const AD_USER_KEY_2 As Single = 7
    Public Const AD_USER_KEY_3 As Single = 8
    Public Const AD_USER_READY As Single = 9

    Public gblnDyeEnabled As Boolean
    Public gblnOilInEnable As Boolean
    Public gblnOilOutEnable As Boolean
    Public gblnOilIn2Enable As Boolean
    Public gblnViewSeparator As Boolean
    Public gblnManualOilDye As Boolean
    Public gblnSAE As Boolean
    Public gblnRefrigerantType As Boolean
    Public gblnDebugModeProc As Boolean
    Public gblnTUVmode As Boolean
    Public gintTUVflag As Integer = -1
    Public gblnGasAnalyser As Boolean
    Public gblnGasAnalyserExternal As Boolean
    Public gblnOilType As Boolean
    Public gblnViewRecoverWeight As Boolean
    Public gblnVDAChargeTest As Boolean
    Public gblnStartupHoseClearing As Boolean
    Public gblnDisableLPButton As Boolean
    Public gblnLanConfigEnable As Boolean
    Public gblnBTFunctionEnable As Boolean
    Public gblnBTmenu As Boolean
    Public gblnWIFIMenu As Boolean
    Public gblnCOREMenu As Boolean
    Public gblnVinModuleEnable As Boolean
    Public gblnWIFIDllPresent As Boolean
    Public gblnChargeFinishEnable As Boolean
    Public gblnSAERefrigerantIndentifier As Boolean
    Public gblnChargeMax15Bar As Boolean
    Public gcRefID As Integer
    Public gblnAsanetFile As Boolean
    Public gblnAsanetwork As Boolean
    Public gblnModeRecupero As LAUCHTESTPAGE = LAUCHTESTPAGE.NORMAL
    Public gblnModeVacuum As LAUCHTESTPAGEVACUUM = LAUCHTESTPAGEVACUUM.NORMAL
    ''' <summary>
    ''' Five elements, 0 to 4, one per GAU_TARE member. ADCVAL ids 0 to 3 equal the first four
    ''' GAU_TARE values, so Io_strConvert indexes this directly by channel id for those. B5_OLIOIN2
    ''' is channel 12, past the end, so it must be indexed through GAU_TARE.TARE_B5_OLIOIN2.
    ''' </summary>
    Public gauTare(4) As UDT_TARE
    ''' <summary>
    ''' ADCVAL.last is 13, so this holds slots 0 to 12, one per channel. The aliases declared after
    ''' last do not add slots.
    ''' </summary>
    Public gauAdc(ADCVAL.last - 1) As UDT_IOVAL
    ''' <summary>
    ''' This has the same value as ADCVAL.last, the id for which io_AdcUdmGets returns a frequency
    ''' unit. It is one past the end of gauAdc, so it must not be used as an index into it.
    ''' </summary>
    Public Const IDIO_RPM As Integer = 13
    ''' <summary>
    ''' DATVAL.last is 11, so this holds slots 0 to 10 (VALORE1 to VALORE11). The system ids from
    ''' FLAGDYE (12) up are item numbers for io_GetData, not indexes here. ShowMessageError writes
    ''' slot 6, which is VALORE7 and DAT.serialn.
    ''' </summary>
    Public gauDat(DATVAL.last - 1) As UDT_IOVAL
    ''' <summary>
    ''' RefrigerantDataItemIndices.last is 6, so this holds one slot for each of the six gas
    ''' categories, R1234YF to Air.
    ''' </summary>
    Public gauRefrigerantDataValues(RefrigerantDataItemIndices.last - 1) As UDT_IOVAL

    ''' <summary>
    ''' These are result codes for the RI calls. 0 means no error, 1 to 4 are command outcomes, and
    ''' 5 to 11 are connection and port failures.
    ''' </summary>
    Public Const RILIB_COMMAND_NO_ERROR As Integer = 0
    Public Const RILIB_COMMAND_BAD_COMMAND As Integer = 1
    Public Const RILIB_COMMAND_TIMEOUT As Integer = 2
    Public Const RILIB_COMMAND_ABORTED As Integer = 3
    Public Const RILIB_COMMAND_FAILURE As Integer = 4
    Public Const RILIB_CONNECTION_FAILURE As Integer = 5
    Public Const RILIB_CONNECTION_READFILE_ERROR As Integer = 6
    Public Const RILIB_CONNECTION_READFILE_DATA_ERROR As Integer = 7
    Public Const RILIB_CONNECTION_WAITEVENT_ERROR As Integer = 8
    Public Const RILIB_CONNECTION_WRITEFILE_ERROR As Integer = 9
    Public Const RILIB_CONNECTION_WRITEFILE_DATA_ERROR As Integer = 10
    Public Const RILIB_CONNECTION_PORT_OPENING_ERROR As Integer = 11

    Public gaudtWIFIAvailable() As UDT_WIFISSID
    Public gaudtWIFIPreferred() As UDT_WIFISSID
    Public gstrWFCardName As String            ' name of the card connected
    Public gstrWFSSIDConnected As String       ' name of SSID Connected(or in connection)
    Public gblnWFIsConnected As Boolean = False ' indicate if a ssid is connected
    ''' <summary>
    ''' WiFi_GetConnectedSSID overwrites this with the library's status. A negative value means no
    ''' card was reported, 0 means a card with no SSID, and above 0 means an SSID is connected. 9999
    ''' only marks that the query has not run yet.
    ''' </summary>
    Public gintWFStatus As Integer = 9999
    ''' <summary>
    ''' WF_Callback clears this at the start of a discovery and sets it again on the end message or
    ''' on an error message.
    ''' </summary>
    Public gblnWFListReady As Boolean = False
    Public gintCounterAppoggio As Integer = 0
    Public gstrWifiTcpIp As String = "0.0.0.0"
    Public gstrWiFiMacAddress As String = "00:00:00:00:00:00"
    ''' <summary>
    ''' These two hold the parameter and text of the most recent WF_Callback message, whatever its
    ''' code.
    ''' </summary>
    Public gintWFParam As Integer
    Public gstrWF As String
    Public gaudtTCPInfo() As UDT_TCPINFO
    Public gastrWFAuthenticationMode() As String = {"Ndis802.11 AuthModeOpen", _
                                                    "Ndis802.11 AuthModeShared", _
                                                    "Ndis802.11 AuthModeAutoSwitch", _
                                                    "Ndis802.11 AuthModeWPA", _
                                                    "Ndis802.11 AuthModeWPAPSK", _
                                                    "Ndis802.11 AuthModeWPANone", _
                                                    "Ndis802.11 AuthModeWPA2", _
                                                    "Ndis802.11 AuthModeWPA2PSK"}
    Public gastrWFPrivacyMode() As String = {"Ndis802.11 WEPEnabled", _
                                             "Ndis802.11 WEPDisabled", _
                                             "Ndis802.11 WEPKeyAbsent", _
                                             "Ndis802.11 WEPNotSupported", _
                                             "Ndis802.11 Encryption2Enabled", _
                                             "Ndis802.11 Encryption2KeyAbsent", _
                                             "Ndis802.11 Encryption3Enabled", _
                                             "Ndis802.11 Encryption3KeyAbsent"}
#End Region

#Region "Declaration Program IO"

    ''' <summary>
    ''' Entry points of the native process library. All of them except SoftwareProtection are
    ''' Private and are reached only through the io_* wrappers below, which catch the exceptions a
    ''' missing library or entry point would raise.
    ''' </summary>
    Private Declare Function eac_InitLibrary Lib "1234YFlib.dll" (ByVal mode As Integer, ByRef verMajor As Integer, ByRef verMinor As Integer) As IntPtr
    Private Declare Function eac_InitThreadIO Lib "1234YFlib.dll" (ByVal mode As Integer) As Integer
    Private Declare Function eac_ReadConfiguration Lib "1234YFlib.dll" Alias "eac_ReadConfiguration" (ByVal mode As Integer) As Integer
    Private Declare Function eac_SetupMainThread Lib "1234YFlib.dll" (ByVal mode As Integer) As Integer
    Private Declare Function eac_EndThread Lib "1234YFlib.dll" () As Integer
    Private Declare Function eac_Notify Lib "1234YFlib.dll" (ByVal cosa As Integer, ByVal param1 As Integer, ByVal param2 As Integer, ByVal param3 As Integer) As Integer
    ''' <summary>
    ''' ByRef passes the address of the given UDT_IOVAL. That address is what the library keeps for
    ''' later writes, so the element handed over must belong to an array pinned by io_Init.
    ''' </summary>
    Private Declare Function eac_SetMemoryAdcVal Lib "1234YFlib.dll" (ByRef p As UDT_IOVAL, ByVal id As Integer) As Integer
    Private Declare Function eac_SetMemoryDatVal Lib "1234YFlib.dll" (ByRef p As UDT_IOVAL, ByVal id As Integer) As Integer
    Private Declare Function eac_SetMemoryRefrigerantValues Lib "1234YFlib.dll" (ByRef p As UDT_IOVAL, ByVal id As Integer) As Integer
    Private Declare Function eac_PilotaThread Lib "1234YFlib.dll" (ByVal come As Integer) As Integer
    Private Declare Function eac_GoProcedure Lib "1234YFlib.dll" (ByVal come As Integer, ByVal param As Integer) As Integer
    Private Declare Function eac_GetData Lib "1234YFlib.dll" (ByVal type As Integer, ByVal quale As Integer, ByRef f0 As Single, ByRef f1 As Single) As Integer
    Private Declare Function eac_SetData Lib "1234YFlib.dll" (ByVal type As Integer, ByVal quale As Integer, ByVal f0 As Single, ByVal f1 As Single) As Integer
    Private Declare Function eac_SetValue Lib "1234YFlib.dll" (ByVal quale As Integer, ByVal val As Single) As Integer
    ''' <summary>
    ''' io_GetString passes a 251-character buffer here and reads back what the library leaves in
    ''' it, so the library must not write more than that.
    ''' </summary>
    Private Declare Function eac_GetString Lib "1234YFlib.dll" (ByVal quale As Integer, ByVal s As String) As Integer
    ''' <summary>
    ''' All four value slots are ByRef, so the library can answer through any of them. When
    ''' io_IoUtility passes a literal, the answer is dropped. When it passes a variable of another
    ''' type, VB converts it into a temporary and converts back afterwards, which throws if the
    ''' value does not fit.
    ''' </summary>
    Private Declare Function eac_IoUtility Lib "1234YFlib.dll" (ByVal quale As Integer, ByRef p0 As Byte, ByRef p1 As UInt16, ByRef p2 As UInt16, ByRef p3 As UInt16) As Integer
    Private Declare Function eac_IniGetValueString Lib "1234YFlib.dll" (ByVal strFile As String, ByVal strSection As String, ByVal strKey As String, ByVal strValue As String) As Boolean
    Private Declare Function eac_IniWriteValueString Lib "1234YFlib.dll" (ByVal strFile As String, ByVal strSection As String, ByVal strKey As String, ByVal strValue As String) As Boolean
    Declare Function SoftwareProtection Lib "1234YFlib.dll" (ByVal pCode As String, ByVal Mode As Byte, ByVal Id As UInteger, ByVal dbVersion As UInteger) As Byte


    ''' <summary>
    ''' The library reads and writes this through raw addresses. The field order, an Integer then a
    ''' Single, is therefore the layout it expects, and fields must not be reordered or added. The
    ''' formatting functions read s as the value; ShowMessageError uses a on gauDat as a 0/1 flag.
    ''' </summary>
    Structure UDT_IOVAL
        Dim a As Integer
        Dim s As Single
    End Structure

    ''' <summary>
    ''' One tare per GAU_TARE slot. Io_strConvert subtracts it from a weight reading when asked to
    ''' show the net value.
    ''' </summary>
    Structure UDT_TARE
        Dim sngTara As Single
    End Structure
    ''' <summary>
    ''' The numbers of these members are the channel ids the library uses and the indexes into
    ''' gauAdc. B4_TRACCIANTE comes before B3_OLIOOUT here and in GAU_TARE, so the first four
    ''' channel ids double as tare indexes.
    ''' </summary>
    Public Enum ADCVAL
        B1_REFRIGERANTE
        B2_OLIOIN
        B4_TRACCIANTE
        B3_OLIOOUT
        P3_BOMBOLA
        P2_SEPARATORE
        P4_HP
        P1_LP
        T1_AMBIENT
        H_HUMIDITY
        T3_BOMBOLA
        P5_VACUUM
        B5_OLIOIN2
        ''' <summary>
        ''' last is 13, the channel count that sizes gauAdc. Everything declared after it only
        ''' renames a channel or an operator answer.
        ''' </summary>
        last
        ' Other names of the channels above; none is "no channel".
        none = -1
        HUMIDITY = H_HUMIDITY
        TEMPERATURE = T1_AMBIENT
        P203_PRESS_BP = P1_LP
        UDM_ref = P2_SEPARATORE
        MONITOR_ENVTEMP = B5_OLIOIN2
        ' Operator answers sent with io_SetValue(IOTODLL.AD_USER, ...): 1 OK, 2 ESC.
        UTENTE_OK = 1
        UTENTE_ESC = 2
    End Enum
    ''' <summary>
    ''' VALORE1 to VALORE11 are 0 to 10 and index gauDat. The system ids restart explicitly at 12
    ''' and climb by one, so inserting a member among them shifts every later id the library
    ''' receives.
    ''' </summary>
    Public Enum DATVAL
        VALORE1
        VALORE2
        VALORE3
        VALORE4
        VALORE5
        VALORE6
        VALORE7
        VALORE8
        VALORE9
        VALORE10
        VALORE11
        last
        ' gauDat slots as the procedure pages name them.
        REC_FREON = VALORE1
        REC_TIMEVUOTO = VALORE2
        PRESSIONE = VALORE3
        ''' <summary>
        ''' PESOCARICATO and PESORICARICA share slot 0 with REC_FREON, and PSA_JOULE shares slot 1
        ''' with REC_TIMEVUOTO. Different procedures reuse the same gauDat slots, so a value is
        ''' meaningful only while its own procedure runs.
        ''' </summary>
        PESOCARICATO = VALORE1
        PSA_JOULE = VALORE2
        PESORICARICA = VALORE1
        ' System items, read with io_GetData(TYPEDATA.SYSTEM, ...).
        FLAGDYE = 12
        FLAGOILINJECTION
        FLAGOILOUT
        FLAGOILIN2
        FLAGMANUAL_MODE
        FLAGSEPARATOR
        FLAGREFRIGERANTTYPE
        FLAGSAEENABLE
        DEBUG_MODE_PROC
        FLAGTUVMODE
        FLAGTUVPARAM
        FLAGGAS_ANALYSER
        FLAGEXTERNALGASANALISYS
        FLAGOIL_TYPE
        FLAGVDACHARGETEST
        FLAGVINMODULEENABLE
        SOFTWARE_MODULE_ENABLE
        WARRANTYCODE
        FLAGLANCONFIG
        FLAGUSAFEATURES
        FLAGBTFUNCTIONENABLE
        FLAGBTMENÙENABLE
        FLAGWIFIMENÙENABLE
        FLAGCOREFUNCTION
        CODE_REFERENCEID
        FLAGCHARGEMAX15BAR
        FLAGTANKDEAD_SPACE
        FLAGUNITCONFIGURATION
        FLAGCHARGEFINISHENABLE
        FLAGSAEREFRIGERANTINDENTIFIER
        PIN_COUNTER
        NOT_USED_TARAINT
        STSFEAL_TARA0
        SHF_REF_TARA
        DIGITAL_TARA_DT
    End Enum
    ''' <summary>
    ''' These are 0 to 4 and size gauTare. The first four match the ADCVAL ids of the same scales.
    ''' </summary>
    Enum GAU_TARE
        TARE_B1_REFRIGERANTE
        TARE_B2_OLIOIN
        TARE_B4_TRACCIANTE
        TARE_B3_OLIOOUT
        TARE_B5_OLIOIN2
    End Enum
    ''' <summary>
    ''' The 24 outputs run 0 to 23. io_Notify turns one of these numbers into a bit mask when p1 is
    ''' 0, so the position of each member is its bit number.
    ''' </summary>
    Public Enum IODIG
        EV01
        EV02
        EV03
        EV04
        EV05
        EV06
        EV07
        EV08
        EV09
        EV10
        EV11
        EV12
        EV13
        EV14
        EV15
        EV16
        EV17
        EV18
        EV19
        EV20
        COMP
        PUMP
        AUX1
        AUX2
        last
    End Enum
    ''' <summary>
    ''' AD_USER to AD_FLOATVALUE4 are 0 to 4, the quale numbers io_SetValue sends. ADJ_FILTER is
    ''' pinned at 7, and LIFE_STOREPURGE follows as 8.
    ''' </summary>
    Public Enum IOTODLL
        AD_USER
        AD_FLOATVALUE1
        AD_FLOATVALUE2
        AD_FLOATVALUE3
        AD_FLOATVALUE4
        last
        ' read with io_GetData(TYPEDATA.VALUE): the vacuum sensor setting, as wVacuum reads it (DAT.Pressure_UDM)
        AD_LP = IOSETUPVAL.bVacuumSensorPresent
        ADJ_FILTER = 7
        LIFE_STOREPURGE
    End Enum
    ''' <summary>
    ''' Each member's number is the quale the library receives. BUZZEROFF to RI_SETTYPE run 0 to 26,
    ''' and ADC_READ restates 27 so the rest continue from there. Reordering any member changes what
    ''' is sent.
    ''' </summary>
    Enum IOUTILITY
        BUZZEROFF
        LIGHTNOTIFOFF
        BUZZERON
        LIGHTNOTIFON
        LCDOFF
        LCDON
        GETDATE
        GETTIME
        SETDATE
        SETTIME
        ADCCALIBRATION
        OUTIODIG
        GETALLIODIG
        GETVERSION
        KEYBUZZER
        BACKLIGHTSET
        BACKLIGHTGET
        READEEPROM_DP
        WRITEEEPROM_DP
        PROGRAM_POWER_BOARD_START
        PROGRAM_POWER_BOARD_LOOP
        RI_CONNECT
        RI_DISCONNECT
        RI_COMMAND
        RI_GETRIERROR
        READADC
        RI_SETTYPE
        ' 70 to 73 are the updater's (003 modIo).
        ADC_READ = 27
        APRI_TERMINALI
        RESETTERMINALI
        [SET]
        COMMAND
        CPUMODE
        DEVICEVERSION
        DIGITAL_POT
        TARATURA_DIGITAL_POT
        KEYPAD_SHOW
        KEYPAD_HIDE
        LIGHT_ON
        LIGHT_OFF
        LCD_BACKLIGHT_SETUP
        BS_BACKLIGHT
        RI_DPN
        RI_MISC
        RI_QUANTITY
        RI_SYSTEM
        TOGGLE_CTL
        VALVE_CLOSE
        VALVOLA_H
        VALVOLA_L
        alarmBeep
        alarmReset
        alarmStart
        doWriteDig
        IOSETDIGOUT
        MEM_MSGBOXALARM
        Print_Kill
        UserEnd
        shutdown
        CHANGE_POWER_BOARD
        DISABLE_FILTER
    End Enum
    ''' <summary>
    ''' VALUE, ADCVAL and VALUEDEF are 0 to 2 and last is 3. SYSTEM, USERDEFINITED and UNIT follow
    ''' it as 4 to 6.
    ''' </summary>
    Enum TYPEDATA
        VALUE
        ADCVAL
        VALUEDEF
        last
        SYSTEM
        USERDEFINITED
        UNIT
        ' wReplaceFilter reads the filter's life (IOSETUPVAL.fFilterWeight) under this name.
        P00 = VALUE
    End Enum

    Enum NMWRITEFILE
        SETUP
        IOPARAM
        last
    End Enum

    ''' <summary>
    ''' ONE (0) is the p1 value for which io_Notify treats p2 as an output number and turns it into
    ''' a mask. With MASK (1), p2 goes to the library unchanged.
    ''' </summary>
    Enum NMIODIG
        ONE
        MASK
        last
    End Enum

    Enum PARAMCHARGE
        PARAM_CHARGE_MENU
        PARAM_CHARGE_PROCEDURE
    End Enum

    Enum PARAMSTBY
        PARAM_STBY_USA
        PARAM_STBY_EMEA
        PARAM_EXITPROC
    End Enum

    ''' <summary>
    ''' These are the completion codes ShowMessageError switches on. NONE, OK and ABORT have no case
    ''' of their own and take its generic user-or-program message.
    ''' </summary>
    Enum PCID
        NONE
        OK
        ABORT
        ABORT_HP
        ABORT_TANK_FULL
        ABORT_AIR_FLOW
        ABORT_SCALE_ERROR
        ABORT_ADC_ERROR
        ABORT_POWER_BOARD_ERROR
        ABORT_RI_ERROR
        ABORT_SN_ERROR
        ABORT_TUVPRESSURELEAK_ERROR
        last
    End Enum

    ''' <summary>
    ''' The command codes start at -1 for no command, so the real commands are 0 to 9 and
    ''' _1234YFRI_LAST_COMMAND is 10.
    ''' </summary>
    Enum RICommands
        _1234YFRI_NO_COMMAND = -1
        _1234YFRI_SYSTEM_CHECK_COMMAND
        _1234YFRI_FILTER_WAS_REPLACED_COMMAND
        _1234YFRI_CALIBRATE_NOW_COMMAND
        _1234YFRI_ANALYZE_SAMPLE_COMMAND
        _1234YFRI_REQUEST_LAST_5_TESTS_COMMAND
        _1234YFRI_GET_DEVICE_NAME_COMMAND
        _1234YFRI_GET_SW_REVISION_COMMAND
        _1234YFRI_GET_SERIAL_NUMBER_COMMAND
        _1234YFRI_ACK_O2_SENSOR_WARNING
        _1234YFRI_LAST_COMMAND
    End Enum

    Enum RICommandsResponse
        _1234YFRI_ERROR_RESPONSE = -1
        _1234YFRI_UNKNOWN_RESPONSE
        _1234YFRI_SYSTEM_OK_RESPONSE
        _1234YFRI_REQUEST_CALIBRATION_RESPONSE
        _1234YFRI_IN_TANK_PURGE_MODE_RESPONSE
        _1234YFRI_REPLACE_FILTER_RESPONSE
        _1234YFRI_RESET_THE_FILTER_RESPONSE
        _1234YFRI_CALIBRATION_RESPONSE
        _1234YFRI_SAMPLE_ANALISYS_RESPONSE
        _1234YFRI_STATUS_AND_TEST_NUMBER_RESPONSE
        _1234YFRI_ACKNOWLEDGE_RESPONSE
        _1234YFRI_NOT_ACKNOWLEDGE_RESPONSE
        _1234YFRI_LAST_5_TESTS_RESPONSE
        _1234YFRI_DEVICE_NAME_RESPONSE
        _1234YFRI_SOFTWARE_VERSION_RESPONSE
        _1234YFRI_SERIAL_NUMBER_RESPONSE
        _1234YFRI_REPLACE_O2SENSOR_RESPONSE
    End Enum

    ''' <summary>
    ''' These six categories, 0 to 5, are the indexes into gauRefrigerantDataValues. last (6) sizes
    ''' it.
    ''' </summary>
    Enum RefrigerantDataItemIndices
        R1234YF
        R134a
        R152a_HC
        R22
        Other
        Air
        last
    End Enum

    ''' <summary>
    ''' These are the procedure numbers io_GoProcedure passes to the library. They come from
    ''' position, so a new procedure must go just before last to keep the existing numbers.
    ''' </summary>
    Enum IOPROC
        IDLE
        SERVICE
        STANDBY
        RECUPERO
        TARATURE
        SCARICOOLIO
        AIRPURGE
        VACUUM
        CHARGE
        REPLACEFILTER
        TANKREFILL
        FLUSH
        TARATUREVELOCI
        CHANGEVACUUMOIL
        TESTPRESSIONI
        SCARICOOLIOMANUALE
        TESTELIO
        AUTOMATIC
        TARATURETEMPERATURA
        TESTIN
        COLLAUDO
        TANKFILL
        SETTANK_TARE
        CAL_UL
        PRECAHRGEVACUUM
        PRECAHRGEPRESSURE
        VENT_UNIT
        HP_PRESSURE_TEST
        CALIBRATION_CHECK
        SERVICE_VACUUM
        SERVICE_LEAK_TEST
        TESTELIOUSA
        HOSEFLUSH
        TARATURARPM
        TUVPOWERONLEAKTEST
        TUVFILTERLEAKCHECK
        TUVPRESSUREDECAYLEAKCHECK
        VDAPRESSURETEST
        OILINJECTTEST
        STARTUPHOSECLEARING
        INTROCHECK
        last
    End Enum

    ''' <summary>
    ''' last sits before the REPLACEF_REMOVE_FILTER group, so those later members take numbers above
    ''' last. Any count or array sized by last leaves them out.
    ''' </summary>
    Public Enum FSID
        none
        RECUPERO_CHKFILTER
        RECUPERO_CHKFILTER_FLUSH
        RECUPERO_CHKPRESSURE
        RECUPERO_CALL_VACUUM
        RECUPERO_CLEARING
        RECUPERO
        RECUPERO_VUOTO
        RECUPERO_CLEARING_PAUSE
        RECUPERO_PAUSE
        RECUPERO_ABORT_CLEARING
        RECUPERO_FINAL_CLEARING
        RECUPERO_FINAL_CLEARING_CLEAR_FILTER
        RECUPERO_CHKPRESSURE_CLEAR_FILTER
        RECUPERO_CLEARING_CLEAR_FILTER
        RECUPERO_CLEAR_FILTER
        RECUPERO_VUOTO_CLEAR_FILTER
        RECUPERO_VDA_TEST
        DRAIN_OIL
        DRAIN_OIL_CHKBOTT
        AIRPURGE_DELAY
        AIRPURGE
        AIRPURGE_LOOP
        AIRPURGE_DELAYFINAL
        VUOTO_CHANGE_OIL_INIT
        VUOTO_OILCLEARUNIT
        VUOTO_DRAINOLDOIL
        VUOTO_DRAINOLDOIL_ORSTOP
        VUOTO_CHECKOIL
        VUOTO_CHECK_PRESSURE
        VUOTO_TIME_REQUESTE
        VUOTO_LEAK_START
        VUOTO_LEAK_START1
        VUOTO_LEAK_START2
        VUOTO_LEAK_START3
        VUOTO_START
        VUOTO_START2
        VUOTO_START_VACUUM
        VUOTO_START_VACUUM_WAIT
        VUOTO_END
        VUOTO_ABORT
        VUOTO_PAUSE
        VACUUM_CALL_CHANGEOIL
        CARICA_START_IN_KG
        CARICA_START_OLIO
        CARICA_START_OLIO_CHARGE
        CARICA_START_OLIO_CHARGE_MANUAL
        CARICA_START_TRACCIANTE
        CARICA_START_TRACCIANTE_CHARGE
        CARICA_START_TRACCIANTE_CHARGE_MANUAL
        CARICA_START_REFRIGERANTE
        PRECARICA_START_REFRIGERANTE
        CARICA_AIRPURGE_START
        CARICA_ISV_CONDITION
        CARICA_HOSE_COMP
        CARICA_HOSE_EQUAL
        CARICA_HOSE_CLEAR
        CARICA_PAUSE
        CARICA_PRESSURE_CHECK
        CARICA_GO_HOSEFLUSH
        CARICA_INIT_RESSURE_CHECK
        CARICA_AFTRE_SLOW_CHARGE_RETRY
        CARICA_AFTRE_SLOW_CHARGE_VEHICLE
        REPLACEF_CLEAR
        REPLACEF_ENTER_SERIAL
        TREFILL_INPUT
        TREFILL_RUN
        TREFILL_CLEARING
        TREFILL_TEST_PRESSURE
        FLUSH_START_HELP
        FLUSH_START_CHECK_PRESSURE
        CHANGEVACUUMOIL_TIME
        CHANGEVACUUMOIL_START
        CHANGEVACUUMOIL_CLEARING
        CHANGEVACUUMOIL_DRAIN
        CHANGEVACUUMOIL_FILLPUMP
        TESTPRESSIONI_MSG1
        TESTPRESSIONI_MSG2
        TESTPRESSIONI_MSG3
        TESTPRESSIONI
        TESTELIO_MSG1
        TESTELIO
        TESTELIO_HP
        SCARICO_OLIO_MANUALE
        AUTOMATIC_ENTER_VALUE
        AUTOMATIC_PROCEDURE_START
        AUTOMATIC_SKIP_TO_VACUUM
        AUTOMATIC_GO_HOSEFLUSH
        TEST_VUOTO_ENTER
        TEST_VUOTO
        TEST_VUOTO_LEAK
        TEST_VUOTO_LEAK1
        TEST_VUOTO_LEAK2
        TEST_VUOTO_LEAK3
        TEST_CIRCUITO
        TEST_CARICA
        TEST_OUTPUT_TEST
        TEST_DRAINOIL
        SET_TANK_TARE_START
        SET_TANK_TARE_INPUT
        CAL_UL_START
        CAL_UL_PROCEDURE
        VENT_UNIT_START
        VENT_UNIT_PROCEDURE
        HP_PRESSSURE_TEST_START
        CALIBRATION_CHECK_START
        CALIBRATION_CHECK_PROCEDURE
        PRECHARGE_VACUUM_START
        PRECHARGE_VACUUM_PULLING
        PRECHARGE_VACUUM_LEAK_TEST
        SERVICE_VACUUM_START
        SERVICE_VACUUM_PROCEDURE
        SERVICE_LEAK_TEST_START
        SERVICE_LEAK_TEST_PROCEDURE
        TESTELIOUSA_EVACUATE_UNIT
        TESTELIOUSA_CHECK_PRESSURE
        TESTELIOUSA_CIRCULATE_UNIT
        TESTELIOUSA_VENT_UNIT
        TESTELIOUSA_HP
        HOSEFLUSH_FLUSHING_HOSES
        HOSEFLUSH_FLUSHING_HOSES_TIME
        TARATURARPM_CALIBRATION
        TUVPOWERONLEAKTEST
        TUVPOWERONLEAKTEST_IN_PROGRESS
        TUVPOWERONLEAKTEST_IN_PROGRESS2
        TUVFILTERLEAKCHECK
        TUVFILTERLEAKCHECK_TIMER
        TUVFILTERLEAKCHECK_PRESSURING
        RECUPERO_IDENTIFY_GAS
        RECUPERO_IDENTIFY_GAS_CLEAR_HOSES
        TUVPRESSUREDECAY_INIT
        TUVPRESSUREDECAY_CLEARING
        TUVPRESSUREDECAY_PRESSURIZING
        TUVPRESSUREDECAY_LEAKINPROGRESS
        VDAPRESSURETEST_START
        VDAPRESSURETEST_VENT
        OILINJECTTEST_START
        OILINJECTTEST_CHECK_PRESS
        last
        REPLACEF_REMOVE_FILTER
        REPLACEF_REMOVE_FILTER_ALT
        REPLACEF_ENTER_SERIAL_ERR
        CHECK_lAST_REPLACE_FILTER_ALT
        EWID_PROCEDURE_COMPLETED
        EWID_PROCEDURE_COMPLETED_STOP_MOTOR
        EWID_PROCEDURE_REACHED_FILTER_END
    End Enum

    Public Enum IOPRM
        SERVICE_SERVICE
        SERVICE_INSTALL
        SERVICE_STARTUP
        SERVICE_AIRPURGE
        SERVICE_TESTOUT
    End Enum

    ''' <summary>
    ''' These are message ids, numbered by position from none (0). last is 210, so every code stays
    ''' below the button bits of EWIDButton.
    ''' </summary>
    Public Enum EWID
        none
        RECUPERO_REPLACE_FILTER
        RECUPERO_LOW_PRESSURE
        RECUPERO_LOW_PRESSURE2
        DRAINOIL_OUTOIL
        DRAINOIL
        TEST_VACUUM_WAIT_MESSAGE
        TEST_VACUUM_OK
        VACUUM_CHANGEOIL
        VACUUM_DRAINOIL
        VACUUM_HIGHPRESSURE
        VACUUM_INIT_LEAK
        VACUUM_LEAKREQUEST
        VACUUM_LEAKFAIL
        VACUUM_LEAKFAIL_END
        VACUUM_END_MSG
        VACUUM_INSERT_TIME_LEAK_TEST
        VACUUM_LEAK_OK
        CHARGE_INIT_HIGH_PRESSURE
        CHARGE_REFRIG_LOW
        CHARGE_OIL_HI_PRESSURE
        CHARGE_OIL_LOW
        CHARGE_DYE_HI_PRESSURE
        CHARGE_DYE_LOW
        CHARGE_AIR_PURGE_NOT_WORKING
        CHARGE_ERROR_SLOW_CHARGE
        CHARGE_ERROR_SLOW_CHARGE2
        CHARGE_ERROR_SLOW_CHARGE_CLOSE_HP
        CHARGE_ERROR_SLOW_CHARGE_VEHICLE
        CHARGE_ERROR_SLOW_CHARGE_CLOSE_LP
        CHARGE_ERROR_SLOW_CHARGE_STOP_VEHICLE
        CHARGE_ERROR_PRESSURE_HIGH
        CHARGE_HOSE_SELECT
        CHARGE_HOSE_HS
        CHARGE_HOSE_LS
        CHARGE_HOSE_LS_HS
        CONNECT_HOSES_OPEN_VALVES
        INJECT_OIL_MSG
        INJECT_DYE_MSG
        FLUSH_NO_FLUSH
        FLUSH_NO_REFRIG
        REPLACEF_USER
        REPLACEF_USER_CONFIRM
        REPLACEF_USER_CONFIRM_VDA
        REPLACEF_ERROR_FILTER
        INSTALL_PRESSURE_TOO_HIGH
        STARTUP_P3_BOMBOLA_LO
        STARTUP_P3_BOMBOLA_HI
        STARTUP_P1_LP_LO
        STARTUP_P1_LP_HI
        STARTUP_P2_SEP_LO
        STARTUP_P2_SEP_HI
        STARTUP_T3_OUT_OF_RANGE
        STARTUP_HOSE_CLEARING_NEEDED
        SETTANKTARE_MANUAL_AUTO
        SETTANKTARE_WARN_AUTO
        SETTANKTARE_WAIT
        SETTANKTARE_CLOSEWAIT
        SETULCAL_NO_FUNCTION
        SETULCAL_PLACE_WEIGHT
        SETULCAL_ERROR_SETPOT
        SETULCAL_CONFIRM
        SETULCAL_ERROR_WRONG_WEIGHT
        SETULCAL_WAIT
        SETULCAL_CLOSEWAIT
        TANKFULL
        TANKEMPTY
        TANK_REFILL_VDA_MSG
        TANKREFILL_INSUFF_PRESSURE
        AIRPURGETIMEOUT
        TANKNOPRESSURE
        PRECAHRGE_VACUUM_HI_PRESSURE
        PRECHARGE_PRESSURE_LEAK_TEST_FAIL
        PRECHARGE_PRESSURE_LEAK_TEST_FAIL_DEBUGMODE
        PRECHARGE_PRESSURE_LEAK_TEST_FAIL_ABORT
        PRECHARGE_VACUUM_LEAK_TEST_FAIL
        PRECHARGE_VACUUM_LEAK_TEST_FAIL_EXIT
        PRECHARGE_VACUUM_DECAY_ERROR_DEBUGMODE
        PRECHARGE_VACUUM_DECAY_ERROR_ABORT
        PRECHARGE_VACUUM_PRESSURE_TOO_HIGH
        PRECHARGE_PRESSURE_LEAK_TEST_ERROR
        PRECHARGE_PRESSURE_LEAK_TEST_ERROR_EXIT
        VENTUNIT_BEGIN
        VENTUNIT_START
        VENTUNIT_END
        HPPRESSURETEST_BEGIN
        HPPRESSURETEST_OPEN
        HP_PRESSSURE_TEST_PRESSURIZE
        HP_PRESSSURE_TEST_VENT_UNIT
        CALIBRATION_CHECK_BEGIN
        CALIBRATION_CHECK_ERROR
        CALIBRATION_CHECK_APPROVED
        CALIBRATION_CHECK_REJECTED
        SERVICE_VACUUM_PRESSURE_HI
        SERVICE_LEAK_TEST_BEGIN
        SERVICE_LEAK_TEST_START
        SERVICE_LEAK_LOW_ISV
        TESTELIOUSA_PRESS_OK_TO_CONTINUE
        TESTELIOUSA_APPLY_LOW_PRESSURE
        TESTELIOUSA_APPLY_HIGH_PRESSURE
        TESTELIOUSA_SEP_PRESSURE_ERROR
        TESTELIOUSA_LP_PRESSURE_ERROR
        TESTELIOUSA_TANK_PRESSURE_ERROR
        HOSEFLUSH_CONNECT_HOSES
        HOSEFLUSH_SEP_PRESSURE_ERROR
        HOSEFLUSH_OK
        HOSEFLUSH_CONNECT_HS_LS_TO_VEHICLE
        CHARGING_HYBRID_SYSTEM
        TARATURARPM_RPM_ERROR
        TARATURARPM_INIT
        TARATURARPM_SET_VALUE
        TARATURARPM_SELF_CHECK
        TARATURARPM_SELF_CHECK_END_MSG
        CONNECT_HOSES_SOURCE_TANK
        CONNECT_HOSES_SOURCE_TANK_LOW_SIDE
        CONNECT_EXT_IDENTIFIER
        TANK_LEVEL_OK
        TUVPOWERONLEAKTEST_ERROR
        TUVFILTERLEAKCHECK_EXIT
        TUVFILTERLEAKCHECK_EXIT2
        TUVFILTERLEAKCHECK_ENDING
        VDA_EXIT_ERROR
        GAS_IDENTIFY_FILTER_EXTERNAL
        GAS_IDENTIFY_FILTER_INTERNAL
        GAS_IDENTIFY_END_MSG
        GAS_IDENTIFY_END_MSG2
        GAS_IDENTIFY_WARM_UP
        GAS_IDENTIFY_ERROR
        GAS_IDENTIFY_PROBLEM
        GAS_IDENTIFY_WRONG_DATA
        GAS_IDENTIFY_WRONG_PROGRESSIVE_TEST
        GAS_IDENTIFY_CALIBRATION
        GAS_IDENTIFY_ANALYZE
        GAS_IDENTIFY_ANALYZE_PROCESS
        GAS_IDENTIFY_REPEATING_ANALYZE_PROCESS
        GAS_IDENTIFY_LAST_ANALYZE_PROCESS
        GAS_IDENTIFY_ANALYZE_EXTERNAL
        GAS_IDENTIFY_ANALYZE_TEST_PASSED
        GAS_IDENTIFY_GAS_ANALYZE_FINAL_MSG_EXTERNAL
        GAS_IDENTIFY_ANALYZE_TEST_FAILED
        GAS_IDENTIFY_ANALYZE_TEST_FAILED1
        GAS_IDENTIFY_ANALYZE_TEST_FAILED2
        GAS_IDENTIFY_ANALYZE_TEST_FAILED3
        GAS_IDENTIFY_ANALYZE_TEST_FAILED4
        GAS_IDENTIFY_ANALYZE_TEST_NOT_PASSED_MSG
        GAS_IDENTIFY_TEST1_DAIMLER_FAILED
        GAS_IDENTIFY_TEST2_DAIMLER_FAILED
        GAS_IDENTIFY_TEST_DAIMLER_RECOVERY_REFR
        GAS_IDENTIFY_TEST_DAIMLER_RECOVERY_REFR_EXT
        GAS_IDENTIFY_TEST2_DAIMLER_RECOVERY_REFR
        GAS_IDENTIFY_TEST2_DAIMLER_RECOVERY_REFR_EXT
        GAS_IDENTIFY_TEST_DAIMLER_RECOVERY_REFR_FROM_VEHICLE
        GAS_IDENTIFY_TEST_DAIMLER_RECOVERY_REFR_FROM_VEHICLE_RI_EXT
        GAS_IDENTIFY_TEST_DAIMLER_VERIFY_TANK_TANKFILL
        GAS_IDENTIFY_TEST_DAIMLER_VERIFY_TANK_RECOVERY
        GAS_IDENTIFY_TEST2_DAIMLER_OK
        GAS_IDENTIFY_TEST2_DAIMLER_OK_EXT
        GAS_IDENTIFY_TEST2_RECOVERY_REFR_FROM_VEHICLE
        GAS_IDENTIFY_DAIMLER_PRINTOUT
        GAS_IDENTIFY_CONNECT_EXT_IDENTIFIER_TO_TANK
        GAS_IDENTIFY_CHECK_RI_COUPLER_IS_OPEN
        GAS_IDENTIFY_CHECK_REFRIGERANT_PRESENCE_IN_THE_VEHICLE
        GAS_IDENTIFY_NOT_ENOUGH_REFRIGERANT_FOR_THE_ANALYSIS
        RECUPERO_FILTER_FLUSH1
        RECUPERO_FILTER_FLUSH2
        RECUPERO_REPLACE_FILTER1_VDA
        RECUPERO_REPLACE_FILTER2_VDA
        RECUPERO_REPLACE_FILTER3_VDA
        RECUPERO_REPLACE_FILTER4_VDA
        TUVPRESSUREDECAY_ERROR
        TUVPRESSUREDECAY_ERROR_TEMP
        TUVPRESSUREDECAY_ERROR_PRESSURE
        TUVPRESSUREDECAY_COMPLETED
        TARATURE_WAIT
        TARATURE_CLOSEWAIT
        TARATURE_APPROVED
        TARATURE_REJECTED
        SAE_PRECHARGE_MSG_INIT
        SAE_PRECHARGE_MSG_LEAK
        SAE_PRECHARGE_MSG_EVAP
        SAE_PRECHARGE_MSG_EVAP2
        SAE_PRECHARGE_MSG_ERROR_LEAK
        TEST_RECOVERY_ERROR
        TEST_RECOVERY_ERROR2
        TEST_RECOVERY_OK
        TEST_RECOVERY_WAIT_MESSAGE
        TEST_CARICA_WAIT_MESSAGE
        TEST_CARICA_OK
        TEST_DRAIN_OIL_MSG_INIT
        TEST_DRAIN_OIL_MSG_PRESSURIZING
        TEST_DRAIN_OIL_TANK_PRESSURE_TOO_HIGH
        TEST_DRAIN_OIL_MSG_VENTING
        TEST_DRAIN_OIL_COMPLETE
        TEST_OUTPUT_INIT
        TEST_OUTPUT_COMLETED
        VDAPRESSURETEST_BEGIN
        VDAPRESSURETEST_APPLY_PRESS
        OILINJECTTEST_BEGIN
        OILINJECTTEST_PRESS_ERROR
        OILINJECTTEST_VERIFY_ALL
        OILINJECTTEST_VERIFY_OIL1
        OILINJECTTEST_VERIFY_OIL2
        OILINJECTTEST_VERIFY_DYE
        STARTUPHOSECLEARING_DISCONNECT_HOSES
        STARTUPHOSECLEARING_RI_EXTERNAL
        STARTUPHOSECLEARING_DISCONNECT_CONTAMINATION_RI_EXT
        TANK_LEVEL_LOW
        AMBIENT_TEMP_LOW
        HP
        PAUSE
        last
    End Enum
    ''' <summary>
    ''' The button flags sit in bits 16 to 19 (OK is 65536, or 1 shifted left by 16). That keeps
    ''' them clear of every EWID code, which is at most 210.
    ''' </summary>
    Enum EWIDButton
        EWID_BUTTON_OK = &H10000
        EWID_BUTTON_ESC = &H20000
        EWID_BUTTON_TIME = &H40000
        EWID_BUTTON_PRINT = &H80000
    End Enum
    ''' <summary>
    ''' Values the procedure pages read: gauDat slots, and settings read or written with
    ''' io_GetData/io_SetData(TYPEDATA.VALUE, ...).
    ''' </summary>
    Enum DAT
        TUV_TEMPO_FILTERLEAK = DATVAL.VALORE1
        _P0 = DATVAL.VALORE1
        serialn = DATVAL.VALORE7
        Pressure_UDM = IOSETUPVAL.bVacuumSensorPresent
        Oil_timeLeft = IOSETUPVAL.fVacuumOilTime
        fLeakTimeTest = IOSETUPVAL.fTimeLeakTest_VDA
    End Enum
    ''' <summary>
    ''' The same button bits as EWIDButton, as the production test pages name them.
    ''' </summary>
    Enum ERRFIELDCOMANDBIT
        b16_OK = EWIDButton.EWID_BUTTON_OK
        b17_ESC = EWIDButton.EWID_BUTTON_ESC
    End Enum
    ' EWID codes of the production test (wCollaudi), as that page names them.
    Public Const ERR_PRESSOSTAT_PROTECTION As Integer = EWID.VACUUM_HIGHPRESSURE
    Public Const ERR_ASKEVAC As Integer = EWID.VACUUM_LEAKFAIL_END
    Public Const INFO_ASKEVAC As Integer = EWID.VACUUM_LEAK_OK
    Public Const ERR_VACUUM_NOT_OK As Integer = EWID.VACUUM_LEAKFAIL
    Public Const WAItOK_VACUUM_EXIT As Integer = EWID.VACUUM_END_MSG
    Public Const ERR_PRESS_TOO_HIGH As Integer = EWID.TEST_DRAIN_OIL_TANK_PRESSURE_TOO_HIGH
    Public Const WRN_CHARGE_DOIT As Integer = EWID.TEST_CARICA_WAIT_MESSAGE
    Public Const WRN_CHARGE_COMPLETED As Integer = EWID.TEST_CARICA_OK
    Public Const WRN_DRAINOIL_DOIT As Integer = EWID.TEST_DRAIN_OIL_MSG_INIT
    Public Const WRN_DRAINOIL_IN_OIL_PRESS As Integer = EWID.TEST_DRAIN_OIL_MSG_PRESSURIZING
    Public Const WRN_DRAINOIL_IN_VENTING As Integer = EWID.TEST_DRAIN_OIL_MSG_VENTING
    Public Const WRN_DRAINOIL_COMPLETED As Integer = EWID.TEST_DRAIN_OIL_COMPLETE
    Public Const WRN_OUTPUT_DOIT As Integer = EWID.TEST_OUTPUT_INIT
    Public Const WRN_OUTPUT_COMPLETED As Integer = EWID.TEST_OUTPUT_COMLETED
    ''' <summary>
    ''' These ids select setup values read and written with io_GetData and io_SetData. They come
    ''' from position, so new items belong just before last, or every later id sent to the library
    ''' moves.
    ''' </summary>
    Enum IOSETUPVAL
        fCompressorRunTime
        fVacuumRunTime
        fVacuumOilTime
        fFilterWeight
        fTankTare
        fOilInTare
        fOilOutTare
        fDyeTare
        fChargedOil
        fChargedRefr
        fChargedDye
        fTimeVacuum
        fTimeMaxOil
        fTimeLeakTest
        fDrainOil_OilOut_min
        fDrainOil_OilOut_max
        fCharge_OilIn_min
        fCharge_Dye_min
        fFlush_Charge_Refr
        fAdjustFill
        fPumpCapacity
        fTankCapacity
        cHoseCompValue
        cHoseCompValue2
        bNoLoadCellOilOut
        bNoLoadCellDye
        bNoLoadCellOilIn
        bNoLoadCellOilIn2
        fRefrigerant_Recovered
        fRefrigerant_Filtered
        fRefrigerant_Charged
        fRefrigerant_Replenished
        bEnablePreCharge
        fMinRpmAirFlow
        bViewSeparator
        bManualOilDye
        bSAE
        bRefrigerantType
        fPreChargePercent
        bDebugModeProc
        bAirPurgeEnable
        fOffsetRPMAirFlow
        bTUVmode
        fTUVflag
        fPercSaturatedPress
        bGasAnalyser
        fOffsetPressISV
        fTankFillAmount
        bOilType
        fOilIn2Tare
        bGasAnalyserExternal
        fTimeLeakTest_VDA
        fTimeVacuum_VDA
        fMinRpmAirFlow_VDA
        fAdjustFill_VDA
        fTimeMaxOil_VDA
        fOffsetInjectOil
        bExitAirPurgeRecovery
        fChargeLimitAccumPressure
        bVacuumSensorPresent
        cHoseCompValue3
        fVDAExitAirPurgeRecoveryThreshold
        fMinChargePulse
        fTUVDecayFailPressure
        fTUVDateDecayTestPressure
        fChargeAmountRefrigerantPulse
        bEnableTUVPressureDecayTest
        fTUVTankPressDecayTestPressure
        fTimeMSPulseEndCharge
        outlierthreshold
        maximumoutliers
        fChargePulseSamplingTime
        bEnableHoseCompensationCurve
        fChargeAmountRefrigerantPulse900
        fLastPulseWeightValue
        cHoseCompValue4
        cHoseCompValue5
        fFastChargeSamplingTime
        fTUVDecayTestPressureWeightLimit
        bEnableVDAChargeTest
        bEnableVDATestBottle
        fCalibrationSamplingTime
        bSDMemoryLOGDLLCharge
        bSDMemoryLOGDLLRecovery
        bSDMemoryLOGDLLCalibration
        bSDMemoryLOGDLLFAN
        bSDMemoryLOGDLLADC
        bSDMemoryLOGDLLSampling
        bSDMemoryLOGVB
        fVacuumMinutesAfterVDAPreCharge
        bHPTransducer
        bSkipTUVPressureDecayLeakTest
        fTUVPressDecayTestMsOpenTankLiquid
        fTUVPressDecayTestLPMinPressLevel
        fTUVPressDecayTestTimeCheckSep
        fTUVPressDecayClearingPressureThreshold
        fTUVChargePulseSamplingTime
        bAirFlowEnable
        bRecoveryPressureRiseTestEnable
        fUlCalibrationWeight
        bEnableLeakTest_VDA
        cHoseCompValue6
        cHoseCompValue7
        fFlushVacuumTime_VDA
        bLANConfigEnable
        fUnitConfiguration
        fPrechargeTimeStep
        fIsvConditioningTimeStep
        fVacuumCountdownStartValue
        fAmountRefrigerantPrecharge_VDA
        fAmountRefrigerantPrechargeFlush_VDA
        fVacuumTimeMinFlush
        fVacuumTimeoutCountdown
        fTimeLeakTestDefault
        bBTEnable
        bBTmenu
        cHoseCompValue8
        cHoseCompValue9
        cHScompslope1
        cBScompslope2
        fAnalyzerTimeAnalize
        fAnalyzerTimeAnalizeTimeout
        fTankDeadSpace
        bVinModuleEnable
        bStoreDataEnable
        bWarrantyCodeEnable
        bWIFIMenu
        bChargeFinishEnable
        bSAERefrigerantIdentifier
        bEndOfChargeWithHoseEqualize
        bChargeMax15Bar
        bCOREMenu
        cRefId
        bAsanetFile

        last
    End Enum

    ''' <summary>
    ''' The members up to _WARNING are 0 to 10 and last is 11. FASE_STOP restarts explicitly at 12,
    ''' and the numbers from 92 upward are fixed values.
    ''' </summary>
    Enum IOMSG
        none                    'VB6 wParam= 0     lParam = 0
        ADCVALUECHANGED         'VB6 wParam= 1     lParam = 0
        DATVALUECHANGED         'VB6 wParam= 2     lParam = 0
        IDLE                    'VB6 wParam= 3     lParam = ID.ADCVAL
        ORARIO1SEC
        INTERVALTIME
        PROCEDURESTART
        FASE_START
        PROCEDURECOMPLETE       '             wParam = PCID message
        _ERROR
        _WARNING
        last
        _NONE = none
        FASE_STOP = 12
        EXITPAG_SCAN
        SCANCHANGED
        ' Asanet messages sent by the server program (MSG_AC_EU_LOGIC): the client took the order
        ' (SELECT_ITEM_OK), the order list is written (SERVICES).
        MARPOSS_START = 92
        MARPOSS_STOP = 93
        ' Job starts sent by the server program (MSG_AC_EU_LOGIC).
        DXPSERVICE = 95     ' automatic
        DXPRECOVERY = 96
        DXPEVAC = 97        ' charge
        DXPFLUSHING = 98
        DXPEMPTY = 99       ' vacuum
    End Enum
    ''' <summary>
    ''' Notification kinds start at 1, so 0 is never a valid cosa for io_Notify. IODIG is 2, USER 3
    ''' and WRITEFILE 4.
    ''' </summary>
    Enum IONOTIFY
        KEYB = 1
        IODIG
        USER
        WRITEFILE
        last
    End Enum
#End Region


#Region "WINCE functions"
    ''' <summary>
    ''' This has the same eight 16-bit fields, in the same order, as the Win32 SYSTEMTIME structure.
    ''' The eeprom time calls fill or read it by reference.
    ''' </summary>
    Public Structure SYSTEMTIME
        Dim Year As Short
        Dim Month As Short
        Dim DayOfWeek As Short
        Dim Day As Short
        Dim Hour As Short
        Dim Minute As Short
        Dim Second As Short
        Dim Milliseconds As Short
    End Structure

    ''' <summary>
    ''' These entry points load the board library by its full path under \Windows. Most are Public
    ''' and are called directly without a Try; ShowMessageError calls eepromGetSerialNumber that
    ''' way.
    ''' </summary>
    Private Declare Function getPowerBoardVersion Lib "\Windows\1234YF_io.dll" (ByVal version_string() As Byte) As Boolean
    Private Declare Function updatePowerBoard Lib "\Windows\1234YF_io.dll" (ByRef tot As Int32, ByRef val As Int32) As Boolean
    Private Declare Function getPwrBrdLastErrorNo Lib "\Windows\1234YF_io.dll" () As Int32
    Declare Function _1234yfOpenIoLib Lib "\Windows\1234YF_io.dll" (ByVal mode As tag_1234yfIoLibMode, ByVal modules_pattern As Int32) As Boolean

    Enum tag_1234yfIoLibMode
        _1234YFIOLIB_LOGGER_DISABLED = 0
        _1234YFIOLIB_RS232_LOGGER_ENABLED = 1
        _1234YFIOLIB_SD_LOGGER_ENABLED = 2
        _1234YFIOLIB_NDIS_LOGGER_ENABLED = 3
    End Enum

    Declare Function _1234yfCloseIoLib Lib "\Windows\1234YF_io.dll" () As Boolean
    Declare Function eepromGetSerialNumber Lib "\Windows\1234YF_io.dll" (ByVal serial_number() As Byte) As Boolean
    Declare Function eepromSetSerialNumber Lib "\Windows\1234YF_io.dll" (ByVal serial_number() As Byte) As Boolean
    Declare Function eepromGetFactoryTime Lib "\Windows\1234YF_io.dll" (ByRef time As SYSTEMTIME) As Boolean
    Declare Function eepromSetFactoryTime Lib "\Windows\1234YF_io.dll" (ByRef time As SYSTEMTIME) As Boolean
    Declare Function eepromGetTimeSpan Lib "\Windows\1234YF_io.dll" (ByRef time As SYSTEMTIME) As Boolean
    Declare Function eepromSetTimeSpan Lib "\Windows\1234YF_io.dll" (ByRef time As SYSTEMTIME) As Boolean
    Declare Function eepromIsProductRegistered Lib "\Windows\1234YF_io.dll" (ByRef status As Boolean) As Boolean
    Declare Function eepromSetProductRegistration Lib "\Windows\1234YF_io.dll" (ByVal status As Boolean) As Boolean
    Declare Function eepromIsSerialNumberObsolete Lib "\Windows\1234YF_io.dll" (ByRef status As Boolean) As Boolean
    Declare Function eepromGetPersonalCode Lib "\Windows\1234YF_io.dll" (ByVal personal_code() As Byte) As Boolean
    Declare Function eepromIsRacValid Lib "\Windows\1234YF_io.dll" (ByVal RAC As String, ByRef status As Boolean) As Boolean
    Declare Function eepromGetLastErrorNumber Lib "\Windows\1234YF_io.dll" () As Integer
    Declare Function eepromGetVersion Lib "\Windows\1234YF_io.dll" (ByRef version As UInt16) As Boolean
    Declare Function eepromSetDBRegistration Lib "\Windows\1234YF_io.dll" (ByVal status As Boolean) As Boolean
    Declare Function eepromIsDBRegistered Lib "\Windows\1234YF_io.dll" (ByRef status As Boolean) As Boolean
    Declare Function eepromGetDbVersion Lib "\Windows\1234YF_io.dll" (ByRef version As UInt16) As Boolean
    Declare Function eepromSetDbVersion Lib "\Windows\1234YF_io.dll" (ByVal version As UInt16) As Boolean
    Declare Function eepromGetDbSwId Lib "\Windows\1234YF_io.dll" (ByRef serial_number As Byte) As Boolean
    Declare Function eepromSetDbSwId Lib "\Windows\1234YF_io.dll" (ByVal serial_number As Byte) As Boolean

    Declare Function _1234yfUpdateBootLoaderLogo Lib "\Windows\1234YF_io.dll" (ByVal FileName As String) As Boolean
    Declare Function _1234yfUpdateOS Lib "\Windows\1234YF_io.dll" (ByVal FileName As String, ByVal bSafe As Boolean) As Boolean
#End Region


#Region "WiFi DLL"
    ''' <summary>
    ''' WF_Callback matches on these numbers, so their order must follow the codes the WiFi library
    ''' sends, starting with WF_ERROR at 0.
    ''' </summary>
    Enum WF_MSGCODE
        WF_ERROR                            ' Wparametro=Errror code
        WF_DISCOVERY_START
        WF_DISCOVERY_FOUNDITEM_AVAILABLE    ' Wparametro=intSignal LParam=szSSID
        WF_DISCOVERY_FOUNDITEM_PREFERRED    ' Wparametro=intSignal LParam=szSSID
        WF_DISCOVERY_AUTHENTICATIONMODE
        WF_DISCOVERY_PRIVACY
        WF_DISCOVERY_END
        WF_TCPIPINFO_START
        WF_TCPIPINFO_FOUNDITEM_AVAILABLE    ' Wparametro=intSignal LParam=szSSID
        WF_TCPIPINFO_DESCRIPTION
        WF_TCPIPINFO_TYPE
        WF_TCPIPINFO_IP
        WF_TCPIPINFO_SUBNETMASK
        WF_TCPIPINFO_GATEWAY
        WF_TCPIPINFO_DHCPENABLE
        WF_TCPIPINFO_MAC_ADDRESS
        WF_TCPIPINFO_END
    End Enum

    ''' <summary>
    ''' The library keeps the function pointer made from this delegate. The delegate must therefore
    ''' stay referenced by managed code for as long as the library may call back.
    ''' </summary>
    Public Declare Function WF_SetCallBack Lib "1234WFlib.dll" (ByVal pf As WF_READVALUES) As Integer
    ''' <summary>
    ''' WF_Callback has this signature, with its last two parameters optional, so it can be bound to
    ''' this delegate.
    ''' </summary>
    Public Delegate Sub WF_READVALUES(ByVal intVal As Integer, ByVal intParam As Integer, ByVal str As String)

    Public Declare Function WF_Init Lib "1234WFlib.dll" (ByRef blnConnected As Boolean, ByVal s As String) As Integer
    Public Declare Sub WF_DiscoverySSID Lib "1234WFlib.dll" ()
    Public Declare Function WF_ConnectToSSID Lib "1234WFlib.dll" (ByVal szSSID As String, ByVal szKey As String, ByVal intAuthentication As Integer, ByVal intPrivacy As Integer) As Integer
    Public Declare Function WF_Done Lib "1234WFlib.dll" () As Boolean
    Public Declare Function WF_GetCardConnectedSSID Lib "1234WFlib.dll" (ByVal szWiFiCard As String, ByVal szSSID As String) As Integer

    Public Declare Function WF_ScanSSID Lib "1234WFlib.dll" () As Integer
    Public Declare Function WF_ConnectSSID Lib "1234WFlib.dll" (ByVal szSSID As String, ByVal szKey As String, ByVal intAuthentication As Integer, ByVal intPrivacy As Integer) As Integer
    Public Declare Function WF_RefreshWzc Lib "1234WFlib.dll" () As Integer
    Public Declare Sub WF_Disconnect Lib "1234WFlib.dll" ()
    Public Declare Function WF_GetSSIDInfo Lib "1234WFlib.dll" (ByVal szSSID As String, ByRef Rssi As Integer, ByRef Authentication As Integer, ByRef Privacy As Integer) As Integer
    Public Declare Function WF_GetInfoTcpIp Lib "1234WFlib.dll" () As Integer

    ''' <summary>
    ''' WF_Callback fills one entry per discovered network. Authentication mode and privacy arrive
    ''' as separate messages that update the newest available entry.
    ''' </summary>
    Public Structure UDT_WIFISSID
        Dim strName As String
        Dim intSignal As Integer
        Dim blnPreferred As Boolean
        Dim blnOutOfRange As Boolean
        Dim intAutenticationMode As Integer
        Dim intPrivacy As Integer
    End Structure

    Public Structure UDT_TCPINFO
        Dim strName As String
        Dim strDescription As String
        Dim strType As String
        Dim strIP As String
        Dim strSubnetMask As String
        Dim strGateway As String
        Dim blnDhcpEnabled As Boolean
        Dim strMacAddress As String
    End Structure
#End Region


#Region "Perform IO"

    ''' <summary>
    ''' This picks the display dimension for each channel and hands the raw reading gauAdc(id).s to
    ''' app_ValVideo, together with the tare flag and the channel id. gauAdc is indexed only inside
    ''' a Case, so an id outside the list, such as none or last, returns "-.--" without touching the
    ''' array.
    ''' </summary>
    Public Function io_AdcValGets(ByVal id As ADCVAL, Optional ByVal blntara As Boolean = False) As String
        Dim strRet As String = "-.--"
        Select Case id
            Case ADCVAL.B1_REFRIGERANTE
                strRet = app_ValVideo(DIMENSION.PESOK, gauAdc(id).s, blntara, id, 0, -1)
            Case ADCVAL.B2_OLIOIN
                strRet = app_ValVideo(DIMENSION.CAPACITA, gauAdc(id).s, blntara, id, 0, -1)
            Case ADCVAL.B3_OLIOOUT
                strRet = app_ValVideo(DIMENSION.CAPACITA, gauAdc(id).s, blntara, id, 0, -1)
            Case ADCVAL.B4_TRACCIANTE
                strRet = app_ValVideo(DIMENSION.CAPACITA, gauAdc(id).s, blntara, id, 0, -1)
            Case ADCVAL.P1_LP
                strRet = app_ValVideo(DIMENSION.PRESSIONE, gauAdc(id).s, blntara, id, 3, -1)
            Case ADCVAL.P2_SEPARATORE
                strRet = app_ValVideo(DIMENSION.PRESSIONE, gauAdc(id).s, blntara, id, 1, -1)
            Case ADCVAL.P3_BOMBOLA
                strRet = app_ValVideo(DIMENSION.PRESSIONE, gauAdc(id).s, blntara, id, 0, -1)
            Case ADCVAL.P4_HP
                strRet = app_ValVideo(DIMENSION.PRESSIONE, gauAdc(id).s, blntara, id, 2, -1)
            Case ADCVAL.H_HUMIDITY
                strRet = app_ValVideo(DIMENSION.PERCENTUALE, gauAdc(id).s, blntara, id, 0, -1)
            Case ADCVAL.T1_AMBIENT
                strRet = app_ValVideo(DIMENSION.TEMPERATURA, gauAdc(id).s, blntara, id, 0, -1)
            Case ADCVAL.P5_VACUUM
                strRet = app_ValVideo(DIMENSION.PRESSIONE_VUOTO, gauAdc(id).s, blntara, id, 4, -1)
            Case ADCVAL.B5_OLIOIN2
                strRet = app_ValVideo(DIMENSION.CAPACITA, gauAdc(id).s, blntara, id, 0, -1)
            Case ADCVAL.T3_BOMBOLA
                strRet = app_ValVideo(DIMENSION.TEMPERATURA, gauAdc(id).s, blntara, id, 0, -1)
        End Select
        Return strRet
    End Function

    ''' <summary>
    ''' This returns the unit text for a channel, using the same dimension io_AdcValGets uses for
    ''' it. ADCVAL.last, the value of IDIO_RPM, gets the frequency unit; any other unlisted id gets
    ''' "-".
    ''' </summary>
    Public Function io_AdcUdmGets(ByVal id As ADCVAL) As String
        Dim strRet As String = "-"
        Select Case id
            Case ADCVAL.B1_REFRIGERANTE
                strRet = app_GetsUdm(DIMENSION.PESOK)
            Case ADCVAL.B2_OLIOIN
                strRet = app_GetsUdm(DIMENSION.CAPACITA)
            Case ADCVAL.B3_OLIOOUT
                strRet = app_GetsUdm(DIMENSION.CAPACITA)
            Case ADCVAL.B4_TRACCIANTE
                strRet = app_GetsUdm(DIMENSION.CAPACITA)
            Case ADCVAL.P1_LP
                strRet = app_GetsUdm(DIMENSION.PRESSIONE)
            Case ADCVAL.P2_SEPARATORE
                strRet = app_GetsUdm(DIMENSION.PRESSIONE)
            Case ADCVAL.P3_BOMBOLA
                strRet = app_GetsUdm(DIMENSION.PRESSIONE)
            Case ADCVAL.P4_HP
                strRet = app_GetsUdm(DIMENSION.PRESSIONE)
            Case ADCVAL.H_HUMIDITY
                strRet = app_GetsUdm(DIMENSION.PERCENTUALE)
            Case ADCVAL.T1_AMBIENT
                strRet = app_GetsUdm(DIMENSION.TEMPERATURA)
            Case ADCVAL.P5_VACUUM
                strRet = app_GetsUdm(DIMENSION.PRESSIONE_VUOTO)
            Case ADCVAL.B5_OLIOIN2
                strRet = app_GetsUdm(DIMENSION.CAPACITA)
            Case ADCVAL.T3_BOMBOLA
                strRet = app_GetsUdm(DIMENSION.TEMPERATURA)
            Case ADCVAL.last
                strRet = app_GetsUdm(DIMENSION.FREQUENZA)
        End Select
        Return strRet
    End Function

    ''' <summary>
    ''' These are fixed English labels that do not go through lng_Gets. The letter in brackets
    ''' groups channels by kind: (C) for the B channels, (P) for pressures, (T) for temperatures,
    ''' (%) for humidity.
    ''' </summary>
    Public Function io_AdcNameGets(ByVal id As ADCVAL) As String
        Dim strRet As String = "-"
        Select Case id
            Case ADCVAL.B1_REFRIGERANTE
                strRet = "(C)Refrigerant"
            Case ADCVAL.B2_OLIOIN
                strRet = "(C)InOil"
            Case ADCVAL.B3_OLIOOUT
                strRet = "(C)OutOil"
            Case ADCVAL.B4_TRACCIANTE
                strRet = "(C)Dye"
            Case ADCVAL.P1_LP
                strRet = "(P)Lp"
            Case ADCVAL.P2_SEPARATORE
                strRet = "(P)Accumulator"
            Case ADCVAL.P3_BOMBOLA
                strRet = "(P)Tank"
            Case ADCVAL.P4_HP
                strRet = "(P)Hp"
            Case ADCVAL.H_HUMIDITY
                strRet = "(%)Humidity"
            Case ADCVAL.T1_AMBIENT
                strRet = "(T)Ambient"
            Case ADCVAL.P5_VACUUM
                strRet = "(P)Vacuum"
            Case ADCVAL.B5_OLIOIN2
                strRet = "(C)InOil2"
            Case ADCVAL.T3_BOMBOLA
                strRet = "(T)Tank"
        End Select
        Return strRet
    End Function

    ''' <summary>
    ''' These are fixed English labels for the 24 outputs. AUX1 is shown as the fan, and any value
    ''' outside the enum, last included, gives "-".
    ''' </summary>
    Public Function io_DigNameGets(ByVal id As IODIG) As String
        Dim strRet As String = "-"
        Select Case id
            Case IODIG.EV01
                strRet = "Normal discharge solenoid"
            Case IODIG.EV02
                strRet = "Hs Discharge solenoid"
            Case IODIG.EV03
                strRet = "Oil inject solenoid"
            Case IODIG.EV04
                strRet = "Deep recover solenoid"
            Case IODIG.EV05
                strRet = "High-side charge solenoid"
            Case IODIG.EV06
                strRet = "Low-side charge solenoid"
            Case IODIG.EV07
                strRet = "High-side inlet solenoid"
            Case IODIG.EV08
                strRet = "Vacuum solenoid"
            Case IODIG.EV09
                strRet = "Low-side inlet solenoid"
            Case IODIG.EV10
                strRet = "Recover solenoid"
            Case IODIG.EV11
                strRet = "Tank fill solenoid"
            Case IODIG.EV12
                strRet = "Power charge solenoid"
            Case IODIG.EV13
                strRet = "Oil return solenoid"
            Case IODIG.EV14
                strRet = "Oil drain solenoid"
            Case IODIG.EV15
                strRet = "Air purge solenoid"
            Case IODIG.EV16
                strRet = "Dye solenoid"
            Case IODIG.EV17
                strRet = "Vacuum Sensor Solenoid"
            Case IODIG.EV18
                strRet = "Identifier Refrigerant solenoid"
            Case IODIG.EV19
                strRet = "Oil inject 2 solenoid"
            Case IODIG.EV20
                strRet = "New tank liquid solenoid"
            Case IODIG.COMP
                strRet = "Compressor"
            Case IODIG.PUMP
                strRet = "Vacuum pump"
            Case IODIG.AUX1
                strRet = "Fan"
            Case IODIG.AUX2
                strRet = "not used"
        End Select
        Return strRet
    End Function

    ''' <summary>
    ''' Passing s replaces the stored reading, and -999999 means "use gauAdc". That exact value can
    ''' never be formatted as itself. gauAdc(id) is read before s is checked, so id must be 0 to 12
    ''' even when s is supplied, or the indexing throws.
    ''' </summary>
    Public Function Io_strConvert(ByVal id As ADCVAL, Optional ByVal s As Single = -999999, Optional ByVal blnUsaTara As Boolean = False) As String
        Dim intDigit As Integer
        Dim strRet As String
        Dim lngVal As Long
        Dim f As Single = gauAdc(id).s
        If s <> -999999 Then
            f = s
        End If
        Select Case id
            Case ADCVAL.B1_REFRIGERANTE
                If blnUsaTara Then
                    ' Channel ids 0 to 3 equal their GAU_TARE values, so id indexes gauTare
                    ' directly here. A net weight below zero is clamped to 0.
                    f -= gauTare(id).sngTara
                    If f < 0 Then
                        f = 0
                    End If
                End If
                ' The refrigerant weight is shown with its first two decimals plus a third digit
                ' that is only ever 0 or 5, taken from the thousandths of f. For f = 1.2347,
                ' lngVal is 1235 and the digit is 5, giving "1.23" & "5" = "1.235". For f =
                ' 1.2342, lngVal is 1234, giving "1.230". A negative f keeps its sign through Mod,
                ' so it always gets "0".
                lngVal = CLng(f * 1000)
                intDigit = CInt(lngVal Mod 10)
                strRet = String.Format("{0:F2}", (lngVal \ 10) / 100.0) & IIf(intDigit < 5, "0", "5")
            Case ADCVAL.B2_OLIOIN
                If blnUsaTara Then
                    f -= gauTare(id).sngTara
                    If f < 0 Then
                        f = 0
                    End If
                End If
                ' The oil and dye readings are rounded to whole units. For example, 250.6 with a
                ' tare of 20 gives 230.6 and shows as "231", and without blnUsaTara it shows as
                ' "251". The format follows the current culture.
                strRet = String.Format("{0:F0}", f)
            Case ADCVAL.B3_OLIOOUT
                If blnUsaTara Then
                    f -= gauTare(id).sngTara
                    If f < 0 Then
                        f = 0
                    End If
                End If
                strRet = String.Format("{0:F0}", f)
            Case ADCVAL.B5_OLIOIN2
                If blnUsaTara Then
                    ' B5_OLIOIN2 is channel 12, past the end of gauTare, so its tare is taken from
                    ' the GAU_TARE slot 4 instead.
                    f -= gauTare(GAU_TARE.TARE_B5_OLIOIN2).sngTara
                    If f < 0 Then
                        f = 0
                    End If
                End If
                strRet = String.Format("{0:F0}", f)
            Case ADCVAL.B4_TRACCIANTE
                If blnUsaTara Then
                    f -= gauTare(id).sngTara
                    If f < 0 Then
                        f = 0
                    End If
                End If
                strRet = String.Format("{0:F0}", f)
            Case ADCVAL.P3_BOMBOLA
                strRet = String.Format("{0:F2}", f)
            ' Pressures, temperatures, humidity and vacuum are shown with two decimals and are
            ' never tared, whatever blnUsaTara says.
            Case ADCVAL.P2_SEPARATORE, ADCVAL.P1_LP, ADCVAL.T1_AMBIENT, ADCVAL.H_HUMIDITY, ADCVAL.T3_BOMBOLA, ADCVAL.P5_VACUUM
                strRet = String.Format("{0:F2}", f)
            ' Among the 13 channels, only P4_HP has no case of its own and reaches here, getting
            ' the same two-decimal form.
            Case Else
                strRet = String.Format("{0:F2}", f)
        End Select
        Return strRet
    End Function

    Public Sub io_Init()
        ' The library keeps the addresses of these buffers (io_SetMemory*), so they must not move.
        System.Runtime.InteropServices.GCHandle.Alloc(gauAdc, System.Runtime.InteropServices.GCHandleType.Pinned)
        System.Runtime.InteropServices.GCHandle.Alloc(gauDat, System.Runtime.InteropServices.GCHandleType.Pinned)
        System.Runtime.InteropServices.GCHandle.Alloc(gauRefrigerantDataValues, System.Runtime.InteropServices.GCHandleType.Pinned)
        ' Only gauAdc is preset. gauDat and gauRefrigerantDataValues keep their default zeros
        ' until the library writes them.
        For intI As Integer = 0 To ADCVAL.last - 1
            gauAdc(intI).a = GIOVAL_INIT
            gauAdc(intI).s = 0
        Next
    End Sub

    ''' <summary>
    ''' On a managed exception this returns a pointer with the value 1, not an error number, after
    ''' logging and showing the message.
    ''' </summary>
    Public Function io_InitLibrary(ByVal mode As Integer, ByRef intVerMaj As Integer, ByRef intVerMin As Integer) As IntPtr
        Dim ret As IntPtr
        Try
            ret = eac_InitLibrary(mode, intVerMaj, intVerMin)
        Catch ex As Exception
            ret = New IntPtr(1)
            gstrDbgLog = "EX! eac_InitLibrary() Error " & Err.Number & vbCrLf & Err.Description
            io_DebugString(gstrDbgLog, True)
            MessageBox.Show(gstrDbgLog)
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' This follows the same wrapper shape as the rest of the region. A managed exception from the
    ''' call is logged through io_DebugString and shown in a message box, and Err.Number becomes the
    ''' result in place of the library's own return code.
    ''' </summary>
    Public Function io_InitThreadIO(ByVal mode As Integer) As Integer
        Dim ret As Integer
        Try
            ret = eac_InitThreadIO(0)
        Catch ex As Exception
            ret = Err.Number
            gstrDbgLog = "EX! eac_InitThreadIO() Error " & Err.Number & vbCrLf & Err.Description
            io_DebugString(gstrDbgLog, True)
            MessageBox.Show(gstrDbgLog)
        End Try
        Return ret
    End Function

    Public Function io_Readconfiguration(ByVal mode As Integer) As Integer
        Dim ret As Integer
        Try
            ret = eac_ReadConfiguration(0)
        Catch ex As Exception
            ret = Err.Number
            gstrDbgLog = "EX! eac_ReadConfiguration() Error " & Err.Number & vbCrLf & Err.Description
            io_DebugString(gstrDbgLog, True)
            MessageBox.Show(gstrDbgLog)
        End Try
        Return ret
    End Function

    Public Function io_SetupMainThread(ByVal mode As Integer) As Integer
        Dim ret As Integer
        Try
            ret = eac_SetupMainThread(0)
        Catch ex As Exception
            ret = Err.Number
            gstrDbgLog = "EX! eac_SetupMainThread() Error " & Err.Number & vbCrLf & Err.Description
            io_DebugString(gstrDbgLog, True)
            MessageBox.Show(gstrDbgLog)
        End Try
        Return ret
    End Function

    Public Function io_SetMemoryAdcVal(ByRef umsg As UDT_IOVAL, ByVal id As Integer) As Integer
        Dim ret As Integer
        Try
            ret = eac_SetMemoryAdcVal(umsg, id)
        Catch ex As Exception
            ret = Err.Number
            gstrDbgLog = "EX! eac_SetMemoryAdcVal() Error " & Err.Number & vbCrLf & Err.Description
            io_DebugString(gstrDbgLog, True)
            MessageBox.Show(gstrDbgLog)
        End Try
        Return ret
    End Function

    Public Function io_SetMemoryDatVal(ByRef umsg As UDT_IOVAL, ByVal id As Integer) As Integer
        Dim ret As Integer
        Try
            ret = eac_SetMemoryDatVal(umsg, id)
        Catch ex As Exception
            ret = Err.Number
            gstrDbgLog = "EX! eac_SetMemoryDatVal() Error " & Err.Number & vbCrLf & Err.Description
            io_DebugString(gstrDbgLog, True)
            MessageBox.Show(gstrDbgLog)
        End Try
        Return ret
    End Function

    Public Function io_SetMemoryRefrigerantValues(ByRef umsg As UDT_IOVAL, ByVal id As Integer) As Integer
        Dim ret As Integer
        Try
            ret = eac_SetMemoryRefrigerantValues(umsg, id)
        Catch ex As Exception
            ret = Err.Number
            gstrDbgLog = "EX! eac_SetMemoryDatVal() Error " & Err.Number & vbCrLf & Err.Description
            io_DebugString(gstrDbgLog, True)
            MessageBox.Show(gstrDbgLog)
        End Try
        Return ret
    End Function

    Public Function io_EndThreadDll() As Integer
        Dim ret As Integer
        Try
            ret = eac_EndThread()
        Catch ex As Exception
            ret = Err.Number
            gstrDbgLog = "EX! eac_EndThread() Error " & Err.Number & vbCrLf & Err.Description
            io_DebugString(gstrDbgLog, True)
            MessageBox.Show(gstrDbgLog)
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' The Boolean is sent as 1 for True and 0 for False.
    ''' </summary>
    Public Function io_VaiThread(ByVal come As Boolean) As Integer
        Dim ret As Integer
        Try
            If come Then
                ret = eac_PilotaThread(1)
            Else
                ret = eac_PilotaThread(0)
            End If
        Catch ex As Exception
            ret = Err.Number
            gstrDbgLog = "EX! eac_PilotaThread() Error " & Err.Number & vbCrLf & Err.Description
            io_DebugString(gstrDbgLog, True)
            MessageBox.Show(gstrDbgLog)
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' quale is the IOPROC number of the procedure to start. param defaults to 0 when the procedure
    ''' needs no argument.
    ''' </summary>
    Public Function io_GoProcedure(ByVal quale As IOPROC, Optional ByVal param As Integer = 0) As Integer
        Dim ret As Integer
        Try
            ret = eac_GoProcedure(quale, param)
        Catch ex As Exception
            ret = Err.Number
            gstrDbgLog = "EX! eac_GoProcedure() Error " & Err.Number & vbCrLf & Err.Description
            io_DebugString(gstrDbgLog, True)
            MessageBox.Show(gstrDbgLog)
        End Try
        Return ret
    End Function

    Public Function io_Notify(ByVal cosa As IONOTIFY, ByVal p1 As Integer, ByVal p2 As Integer, ByVal p3 As Integer) As Integer
        ' For output notifications with p1 = 0 (NMIODIG.ONE), p2 arrives as an output number and
        ' leaves as its bit mask. For example, IODIG.EV05 (4) becomes 16 and IODIG.COMP (20)
        ' becomes 1048576. This runs before the Try, so p2 must stay within 0 to 30, or CInt
        ' overflows and the exception reaches the caller.
        If cosa = IONOTIFY.IODIG AndAlso p1 = 0 Then
            p2 = CInt(2 ^ p2)
        End If
        Dim ret As Integer
        Try
            ret = eac_Notify(cosa, p1, p2, p3)
        Catch ex As Exception
            ret = Err.Number
            gstrDbgLog = "EX! eac_Notify() Error " & Err.Number & vbCrLf & Err.Description
            io_DebugString(gstrDbgLog, True)
            MessageBox.Show(gstrDbgLog)
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' The library writes its answer into s0 and s1 by reference. When s1 is omitted, VB passes a
    ''' temporary, so the second value is dropped. quale is read according to type, for example an
    ''' IOSETUPVAL id for VALUE or a system id for SYSTEM.
    ''' </summary>
    Public Function io_GetData(ByVal type As TYPEDATA, ByVal quale As Integer, ByRef s0 As Single, Optional ByRef s1 As Single = 0) As Integer
        Dim ret As Integer
        Try
            ret = eac_GetData(type, quale, s0, s1)
        Catch ex As Exception
            ret = Err.Number
            gstrDbgLog = "EX! eac_GetData() Error " & Err.Number & vbCrLf & Err.Description
            io_DebugString(gstrDbgLog, True)
            MessageBox.Show(gstrDbgLog)
        End Try
        Return ret
    End Function

    Public Function io_SetData(ByVal type As TYPEDATA, ByVal quale As Integer, ByVal s0 As Single, Optional ByVal s1 As Single = 0) As Integer
        Dim ret As Integer
        Try
            ret = eac_SetData(type, quale, s0, s1)
        Catch ex As Exception
            ret = Err.Number
            gstrDbgLog = "EX! eac_SetData() Error " & Err.Number & vbCrLf & Err.Description
            io_DebugString(gstrDbgLog, True)
            MessageBox.Show(gstrDbgLog)
        End Try
        Return ret
    End Function

    Public Function io_SetValue(ByVal quale As IOTODLL, ByVal val As Single) As Integer
        Dim ret As Integer
        Try
            ret = eac_SetValue(quale, val)
        Catch ex As Exception
            ret = Err.Number
            gstrDbgLog = "EX! eac_SetValue() Error " & Err.Number & vbCrLf & Err.Description
            io_DebugString(gstrDbgLog, True)
            MessageBox.Show(gstrDbgLog)
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' The library writes into a 251-space buffer. Only trailing NUL characters are trimmed, so
    ''' callers that need clean text trim spaces too, as io_IoUtility does. If the call throws, s
    ''' comes back as the untouched buffer of 251 spaces. The same text is both stored in s and
    ''' returned.
    ''' </summary>
    Public Function io_GetString(ByVal quale As Integer, ByRef s As String) As String
        Dim ret As Integer
        Dim strBuffer As String = New String(" "c, 251)
        Try
            ret = eac_GetString(quale, strBuffer)
        Catch ex As Exception
            ret = Err.Number
            gstrDbgLog = "EX! eac_GetString() Error " & Err.Number & vbCrLf & Err.Description
            io_DebugString(gstrDbgLog, True)
            MessageBox.Show(gstrDbgLog)
        End Try
        s = strBuffer.TrimEnd(ControlChars.NullChar)
        Return s
    End Function

    ''' <summary>
    ''' This adapts each utility id to the library's single five-slot call: a byte slot followed by
    ''' three 16-bit slots. Each group of ids fills them differently. A quale value outside the enum
    ''' matches no case and returns 0 without calling the library.
    ''' </summary>
    Public Function io_IoUtility(ByVal quale As IOUTILITY, Optional ByRef s As String = "", Optional ByRef i1 As Integer = -1, Optional ByRef i2 As Integer = -1, Optional ByRef i3 As Integer = -1) As Integer
        Dim intRet As Integer = 0
        Dim uVal1 As UInt16
        Dim uVal2 As UInt16
        Dim uVal3 As UInt16
        Dim uAdc2 As UInt16
        Dim uAdc3 As UInt16
        Dim bytChannel As Byte
        Dim uOut1 As UInt16
        Dim uOut2 As UInt16
        Dim bytVersion As Byte
        Dim bytLoop As Byte
        Dim intLoop As Integer
        Dim bytBuffer() As Byte

        Select Case quale
            ' These ids take no data: every slot gets the literal 1, so any answer the library
            ' writes into them is dropped.
            Case IOUTILITY.BUZZEROFF, IOUTILITY.LIGHTNOTIFOFF, IOUTILITY.BUZZERON, IOUTILITY.LIGHTNOTIFON, IOUTILITY.LCDOFF, IOUTILITY.LCDON, IOUTILITY.KEYBUZZER, _
                 IOUTILITY.VALVE_CLOSE, IOUTILITY.alarmBeep, IOUTILITY.alarmReset, IOUTILITY.alarmStart, IOUTILITY.MEM_MSGBOXALARM, IOUTILITY.KEYPAD_SHOW, IOUTILITY.KEYPAD_HIDE, _
                 IOUTILITY.LIGHT_ON, IOUTILITY.LIGHT_OFF, IOUTILITY.UserEnd, IOUTILITY.CPUMODE, IOUTILITY.shutdown, IOUTILITY.Print_Kill, _
                 IOUTILITY.VALVOLA_H, IOUTILITY.VALVOLA_L, IOUTILITY.APRI_TERMINALI, IOUTILITY.RESETTERMINALI
                Try
                    intRet = eac_IoUtility(quale, 1, 1, 1, 1)
                Catch ex As Exception
                    intRet = Err.Number
                    gstrDbgLog = "EX! eac_IoUtility(" & quale.ToString() & ") Error " & Err.Number & vbCrLf & Err.Description
                    io_DebugString(gstrDbgLog, True)
                    MessageBox.Show(gstrDbgLog)
                End Try
            ' i1 goes into the byte slot. For BACKLIGHTGET the library's answer comes back into i1
            ' through the ByRef conversion. A value outside 0 to 255, including the default -1,
            ' throws inside the Try and becomes the error result.
            Case IOUTILITY.BACKLIGHTSET, IOUTILITY.BACKLIGHTGET
                Try
                    intRet = eac_IoUtility(quale, i1, 1, 1, 1)
                Catch ex As Exception
                    intRet = Err.Number
                    gstrDbgLog = "EX! eac_IoUtility(" & quale.ToString() & ") Error " & Err.Number & vbCrLf & Err.Description
                    io_DebugString(gstrDbgLog, True)
                    MessageBox.Show(gstrDbgLog)
                End Try
            Case IOUTILITY.DEVICEVERSION, IOUTILITY.COMMAND
                Try
                    ' The text the library answers is read back into s.
                    intRet = eac_IoUtility(quale, 1, 1, 1, 1)
                    ' The utility number itself is reused as the string id for eac_GetString.
                    s = io_GetString(quale, s).Trim()
                Catch ex As Exception
                    intRet = Err.Number
                    gstrDbgLog = "EX! eac_IoUtility(" & quale.ToString() & ") Error " & Err.Number & vbCrLf & Err.Description
                    io_DebugString(gstrDbgLog, True)
                    MessageBox.Show(gstrDbgLog)
                End Try
            Case IOUTILITY.ADC_READ, IOUTILITY.SET, IOUTILITY.DIGITAL_POT, IOUTILITY.TARATURA_DIGITAL_POT, IOUTILITY.CHANGE_POWER_BOARD, _
                 IOUTILITY.LCD_BACKLIGHT_SETUP, IOUTILITY.BS_BACKLIGHT, IOUTILITY.TOGGLE_CTL, IOUTILITY.doWriteDig, IOUTILITY.IOSETDIGOUT, _
                 IOUTILITY.RI_DPN, IOUTILITY.RI_MISC, IOUTILITY.RI_QUANTITY, IOUTILITY.RI_SYSTEM, IOUTILITY.DISABLE_FILTER
                Try
                    ' i1 to i3 go in through the three 16-bit slots; those given (0 or more) are
                    ' copied back, so the library answers through them.
                    uVal1 = i1 And &HFFFF
                    uVal2 = i2 And &HFFFF
                    uVal3 = i3 And &HFFFF
                    intRet = eac_IoUtility(quale, 1, uVal1, uVal2, uVal3)
                    If i1 >= 0 Then i1 = uVal1
                    If i2 >= 0 Then i2 = uVal2
                    If i3 >= 0 Then i3 = uVal3
                Catch ex As Exception
                    intRet = Err.Number
                    gstrDbgLog = "EX! eac_IoUtility(" & quale.ToString() & ") Error " & Err.Number & vbCrLf & Err.Description
                    io_DebugString(gstrDbgLog, True)
                    MessageBox.Show(gstrDbgLog)
                End Try
            Case IOUTILITY.GETDATE, IOUTILITY.GETTIME
                Try
                    ' The three slots start at 0 and are all copied back, so the caller always
                    ' gets the library's three values in i1 to i3.
                    intRet = eac_IoUtility(quale, 1, uVal1, uVal2, uVal3)
                    i1 = uVal1
                    i2 = uVal2
                    i3 = uVal3
                Catch ex As Exception
                    intRet = Err.Number
                    gstrDbgLog = "EX! eac_IoUtility(" & quale.ToString() & ") Error " & Err.Number & vbCrLf & Err.Description
                    io_DebugString(gstrDbgLog, True)
                    MessageBox.Show(gstrDbgLog)
                End Try
            Case IOUTILITY.SETDATE, IOUTILITY.SETTIME
                Try
                    ' CUShort throws for any value outside 0 to 65535. An omitted argument (-1)
                    ' therefore ends in the Catch, and the date or time is not sent.
                    uVal1 = CUShort(i1)
                    uVal2 = CUShort(i2)
                    uVal3 = CUShort(i3)
                    intRet = eac_IoUtility(quale, 1, uVal1, uVal2, uVal3)
                Catch ex As Exception
                    intRet = Err.Number
                    gstrDbgLog = "EX! eac_IoUtility(" & quale.ToString() & ") Error " & Err.Number & vbCrLf & Err.Description
                    io_DebugString(gstrDbgLog, True)
                    MessageBox.Show(gstrDbgLog)
                End Try
            Case IOUTILITY.ADCCALIBRATION
                ' s carries the channel number as text, for example "3". The conversion runs
                ' before the Try, so text that is not a number from 0 to 255 throws straight to
                ' the caller.
                bytChannel = CByte(CInt(s))
                Try
                    ' i1 goes through the first 16-bit slot by reference. The two other slots
                    ' start at 0 and come back in i2 and i3.
                    intRet = eac_IoUtility(quale, bytChannel, i1, uAdc2, uAdc3)
                    i2 = uAdc2
                    i3 = uAdc3
                Catch ex As Exception
                    intRet = Err.Number
                    gstrDbgLog = "EX! eac_IoUtility(" & quale.ToString() & ") Error " & Err.Number & vbCrLf & Err.Description
                    io_DebugString(gstrDbgLog, True)
                    MessageBox.Show(gstrDbgLog)
                End Try
            Case IOUTILITY.OUTIODIG
                ' Both conversions run before the Try, so i1 and i2 must be 0 to 65535. The
                ' default -1 throws to the caller.
                uOut1 = CUShort(i1)
                uOut2 = CUShort(i2)
                Try
                    intRet = eac_IoUtility(quale, 1, uOut1, uOut2, 1)
                Catch ex As Exception
                    intRet = Err.Number
                    gstrDbgLog = "EX! eac_IoUtility(" & quale.ToString() & ") Error " & Err.Number & vbCrLf & Err.Description
                    io_DebugString(gstrDbgLog, True)
                    MessageBox.Show(gstrDbgLog)
                End Try
            Case IOUTILITY.GETALLIODIG
                Try
                    intRet = eac_IoUtility(quale, 1, 1, 1, 1)
                Catch ex As Exception
                    intRet = Err.Number
                    gstrDbgLog = "EX! eac_IoUtility(" & quale.ToString() & ") Error " & Err.Number & vbCrLf & Err.Description
                    io_DebugString(gstrDbgLog, True)
                    MessageBox.Show(gstrDbgLog)
                End Try
            Case IOUTILITY.GETVERSION
                Try
                    s = ""
                    ' The library fills the byte slot, and s gets its decimal text; for example,
                    ' 12 becomes "12".
                    intRet = eac_IoUtility(quale, bytVersion, 1, 1, 1)
                    s = CStr(bytVersion)
                Catch ex As Exception
                    intRet = Err.Number
                    gstrDbgLog = "EX! eac_IoUtility(" & quale.ToString() & ") Error " & Err.Number & vbCrLf & Err.Description
                    io_DebugString(gstrDbgLog, True)
                    MessageBox.Show(gstrDbgLog)
                End Try
            Case IOUTILITY.WRITEEEPROM_DP
                Try
                    ' i1 and i2 go by reference through the 16-bit slots, so they must fit 0 to
                    ' 65535. Anything the library writes back reaches the caller.
                    intRet = eac_IoUtility(quale, 1, i1, i2, 1)
                Catch ex As Exception
                    intRet = Err.Number
                    gstrDbgLog = "EX! eac_IoUtility(" & quale.ToString() & ") Error " & Err.Number & vbCrLf & Err.Description
                    io_DebugString(gstrDbgLog, True)
                    MessageBox.Show(gstrDbgLog)
                End Try
            Case IOUTILITY.READEEPROM_DP
                Try
                    intRet = eac_IoUtility(quale, 1, i1, i2, 1)
                Catch ex As Exception
                    intRet = Err.Number
                    gstrDbgLog = "EX! eac_IoUtility(" & quale.ToString() & ") Error " & Err.Number & vbCrLf & Err.Description
                    io_DebugString(gstrDbgLog, True)
                    MessageBox.Show(gstrDbgLog)
                End Try
            Case IOUTILITY.PROGRAM_POWER_BOARD_START
                Try
                    intRet = eac_IoUtility(quale, 1, i1, i2, 1)
                Catch ex As Exception
                    intRet = Err.Number
                    gstrDbgLog = "EX! eac_IoUtility(" & quale.ToString() & ") Error " & Err.Number & vbCrLf & Err.Description
                    io_DebugString(gstrDbgLog, True)
                    MessageBox.Show(gstrDbgLog)
                End Try
            Case IOUTILITY.PROGRAM_POWER_BOARD_LOOP
                Try
                    s = ""
                    ' The byte slot comes back as an ASCII digit that is turned into its number;
                    ' for example, byte 55, the character "7", gives i3 = 7. A non-digit byte
                    ' makes CInt throw, which lands in the Catch. intLoop comes back through the
                    ' last slot and is returned as text in s.
                    intRet = eac_IoUtility(quale, bytLoop, i1, i2, intLoop)
                    i3 = CInt(Chr(bytLoop).ToString())
                    s = intLoop.ToString()
                Catch ex As Exception
                    intRet = Err.Number
                    gstrDbgLog = "EX! eac_IoUtility(" & quale.ToString() & ") Error " & Err.Number & vbCrLf & Err.Description
                    io_DebugString(gstrDbgLog, True)
                    MessageBox.Show(gstrDbgLog)
                End Try
            Case IOUTILITY.RI_CONNECT
                Try
                    ' Only i1 carries a caller value. The other slots get the literal 1.
                    eac_IoUtility(quale, 1, i1, 1, 1)
                Catch ex As Exception
                    intRet = Err.Number
                    gstrDbgLog = "EX! eac_IoUtility(" & quale.ToString() & ") Error " & Err.Number & vbCrLf & Err.Description
                    io_DebugString(gstrDbgLog, True)
                    MessageBox.Show(gstrDbgLog)
                End Try
            Case IOUTILITY.RI_DISCONNECT
                Try
                    intRet = eac_IoUtility(quale, 1, 1, 1, 1)
                Catch ex As Exception
                    intRet = Err.Number
                    gstrDbgLog = "EX! eac_IoUtility(" & quale.ToString() & ") Error " & Err.Number & vbCrLf & Err.Description
                    io_DebugString(gstrDbgLog, True)
                    MessageBox.Show(gstrDbgLog)
                End Try
            Case IOUTILITY.RI_COMMAND
                ' The buffer holds 101 bytes, from index 0 to 100. bytBuffer(0) goes by reference,
                ' so the library writes the reply starting there.
                ReDim bytBuffer(100)
                Try
                    eac_IoUtility(quale, bytBuffer(0), i1, i2, i3)
                    ' i3 comes back from the library as the length to decode. A count above 101
                    ' makes GetString throw, which is handled by the Catch.
                    s = System.Text.Encoding.ASCII.GetString(bytBuffer, 0, i3)
                Catch ex As Exception
                    intRet = Err.Number
                    gstrDbgLog = "EX! eac_IoUtility(" & quale.ToString() & ") Error " & Err.Number & vbCrLf & Err.Description
                    io_DebugString(gstrDbgLog, True)
                    MessageBox.Show(gstrDbgLog)
                End Try
            Case IOUTILITY.RI_GETRIERROR
                Try
                    ' i1 is the only slot tied to a caller variable, so it is where the library's
                    ' answer reaches the caller.
                    intRet = eac_IoUtility(quale, 1, i1, 1, 1)
                Catch ex As Exception
                    intRet = Err.Number
                    gstrDbgLog = "EX! eac_IoUtility(" & quale.ToString() & ") Error " & Err.Number & vbCrLf & Err.Description
                    io_DebugString(gstrDbgLog, True)
                    MessageBox.Show(gstrDbgLog)
                End Try
            Case IOUTILITY.READADC
                Try
                    intRet = eac_IoUtility(quale, 1, i1, 1, 1)
                Catch ex As Exception
                    intRet = Err.Number
                    gstrDbgLog = "EX! eac_IoUtility(" & quale.ToString() & ") Error " & Err.Number & vbCrLf & Err.Description
                    io_DebugString(gstrDbgLog, True)
                    MessageBox.Show(gstrDbgLog)
                End Try
            Case IOUTILITY.RI_SETTYPE
                Try
                    intRet = eac_IoUtility(quale, 1, i1, i2, 1)
                Catch ex As Exception
                    intRet = Err.Number
                    gstrDbgLog = "EX! eac_IoUtility(" & quale.ToString() & ") Error " & Err.Number & vbCrLf & Err.Description
                    io_DebugString(gstrDbgLog, True)
                    MessageBox.Show(gstrDbgLog)
                End Try
        End Select
        Return intRet
    End Function

    Public Sub io_DebugString(ByVal str As String, Optional ByVal blnWriteDisk As Boolean = False)
        ' Nothing is written unless gblnWriteLOGVB is set. The message box the wrappers show
        ' appears either way.
        If gblnWriteLOGVB Then
            DbgWriteLog(str)
        End If
    End Sub

    Private Function DbgWriteLog(ByVal strS As String) As Integer
        Dim intRet As Integer
        Dim sw As System.IO.StreamWriter
        Dim strPath As String = Nothing
        Try
            ' The log goes to the SD card when its folder exists, otherwise to the USB disk. When
            ' neither folder exists, nothing is written and the result stays 0.
            If System.IO.Directory.Exists("\SDMemory\") Then
                strPath = "\SDMemory\"
            Else
                strPath = "\USBDisk\"
            End If
            If System.IO.Directory.Exists(strPath) Then
                ' The file is opened, appended to and closed for each line, so every message is on
                ' disk as soon as this returns.
                sw = System.IO.File.AppendText(strPath & "logApp.txt")
                Try
                    sw.WriteLine(strS)
                Finally
                    sw.Close()
                End Try
                intRet = 0
            End If
        Catch ex As Exception
            intRet = Err.Number
            ' This failure is reported only by a message box, not through io_DebugString, so a
            ' failing write cannot call itself again.
            MessageBox.Show("DbgWriteLog() Error " & Err.Number & vbCrLf & Err.Description)
        End Try
        Return intRet
    End Function

    Private Sub TimerEventBeep(ByVal myObject As Object, ByVal myEventArgs As EventArgs)
        ' The step persists between ticks. At 200 ms per tick, the pattern is on 200 ms, off 400
        ' ms, on 200 ms, off 200 ms, on 200 ms, then off, and the timer stops.
        Static bytStep As Byte = 0
        Select Case bytStep
            Case 0
                io_IoUtility(IOUTILITY.BUZZERON)
            Case 1, 2
                io_IoUtility(IOUTILITY.BUZZEROFF)
            Case 3
                io_IoUtility(IOUTILITY.BUZZERON)
            Case 4
                io_IoUtility(IOUTILITY.BUZZEROFF)
            Case 5
                io_IoUtility(IOUTILITY.BUZZERON)
            Case Else
                io_IoUtility(IOUTILITY.BUZZEROFF)
                ' After the timer stops, the check below resets the step to 0, so the next alarm
                ' starts again with the buzzer on.
                bytStep = 255
                tmrBeep.Enabled = False
        End Select
        If bytStep > 5 Then
            bytStep = 0
        Else
            bytStep = CByte(bytStep + 1)
        End If
    End Sub

    Public Sub io_AlarmBeep()
        ' The Tick handler is attached only on the first call, so repeated alarms never stack
        ' handlers.
        Static blnFirstTime As Boolean = True
        If blnFirstTime Then
            blnFirstTime = False
            AddHandler tmrBeep.Tick, AddressOf TimerEventBeep
        End If
        ' A call while the pattern is already running is ignored rather than restarting it.
        If Not tmrBeep.Enabled Then
            tmrBeep.Interval = 200
            tmrBeep.Enabled = True
        End If
    End Sub

    Public Function io_IniWriteValueString(ByVal strFile As String, Optional ByVal strSection As String = "", Optional ByVal strKey As String = "", Optional ByVal strValue As String = "") As Boolean
        Dim blnRet As Boolean = True
        Dim intErr As Integer
        ' The marshaller cannot pass Nothing for a String; the library reads "" as no section.
        If strSection Is Nothing Then strSection = ""
        Try
            ' This returns the library's Boolean, or False when the call throws.
            blnRet = eac_IniWriteValueString(strFile, strSection, strKey, strValue)
        Catch ex As Exception
            intErr = Err.Number
            gstrDbgLog = "EX! eac_IniWriteValueString() Error " & Err.Number & vbCrLf & Err.Description
            io_DebugString(gstrDbgLog, True)
            MessageBox.Show(gstrDbgLog)
            blnRet = False
        End Try
        Return blnRet
    End Function

    Public Function io_IniGetValueString(ByVal strFile As String, ByVal strSection As String, ByVal strKey As String) As String
        Dim blnRet As Boolean
        Dim intErr As Integer
        Dim strValue As String = New String(" "c, 251)
        ' Only the section is protected from Nothing. The file, key and buffer are passed as
        ' given.
        If strSection Is Nothing Then strSection = ""
        Try
            blnRet = eac_IniGetValueString(strFile, strSection, strKey, strValue)
        Catch ex As Exception
            intErr = Err.Number
            gstrDbgLog = "EX! eac_IniGetValueString() Error " & Err.Number & vbCrLf & Err.Description
            io_DebugString(gstrDbgLog, True)
            MessageBox.Show(gstrDbgLog)
        End Try
        ' The value is trimmed of NULs and then spaces, so trailing spaces of a stored value are
        ' lost. If the call throws, the untouched buffer trims down to an empty string.
        strValue = strValue.TrimEnd(ControlChars.NullChar)
        strValue = strValue.TrimEnd(" "c)
        Return strValue
    End Function

    ''' <summary>
    ''' This builds an alarm from the procedure's name and a text chosen by the completion code,
    ''' then shows it through app_MsgBox. The serial-number case shows nothing when the number turns
    ''' out to be present.
    ''' </summary>
    Public Sub ShowMessageError(ByVal IdError As Integer, ByVal TypeAbort As Integer, ByVal IDSProcName As IDS)
        Dim strMsg As String
        Select Case IdError
            Case PCID.ABORT_HP
                strMsg = lng_Gets(IDSProcName) & vbLf & lng_Gets(IDS.Errore_Alta_Pressione)
            Case PCID.ABORT_TANK_FULL
                strMsg = lng_Gets(IDSProcName) & vbLf & lng_Gets(IDS.Errore_Bombola_Piena)
            Case PCID.ABORT_AIR_FLOW
                strMsg = lng_Gets(IDSProcName) & vbLf & lng_Gets(IDS.Errore_Air_Flow)
            Case PCID.ABORT_SCALE_ERROR
                strMsg = lng_Gets(IDSProcName) & vbLf & lng_Gets(IDS.Scale_Error)
            Case PCID.ABORT_ADC_ERROR
                strMsg = lng_Gets(IDSProcName) & vbLf & lng_Gets(IDS.ADC_Error)
            Case PCID.ABORT_POWER_BOARD_ERROR
                strMsg = lng_Gets(IDSProcName) & vbLf & lng_Gets(IDS.Errore_settaggio_rele)
            Case PCID.ABORT_RI_ERROR
                strMsg = lng_Gets(IDSProcName) & vbLf & lng_Gets(IDS.Errore_comunicazione_Analysis_Gas) & vbLf
            Case PCID.ABORT_SN_ERROR
                ' The buffer holds 14 bytes, and only the first 13 are decoded. NULs are removed
                ' afterwards, so a shorter number does not keep padding characters.
                Dim bytSerial(13) As Byte
                gstrSerialNumber = Space(13)
                If eepromGetSerialNumber(bytSerial) Then
                    gstrSerialNumber = System.Text.Encoding.ASCII.GetString(bytSerial, 0, 13)
                    gstrSerialNumber = gstrSerialNumber.Replace(vbNullChar, "")
                End If
                ' When the EEPROM read fails, the serial stays 13 spaces, starts with a space and
                ' counts as missing. In that case gauDat slot 6, DAT.serialn, is set to 1 together
                ' with gblnSNError.
                If gstrSerialNumber = "" Or gstrSerialNumber.StartsWith(" ") Then
                    gauDat(6).a = 1
                    gblnSNError = True
                    strMsg = lng_Gets(IDSProcName) & vbLf & lng_Gets(IDS.Errore_Serial_Number)
                Else
                    gauDat(6).a = 0
                    gblnSNError = False
                    ' With a valid serial, both flags are cleared and the method returns without
                    ' any message box.
                    Exit Sub
                End If
            Case PCID.ABORT_TUVPRESSURELEAK_ERROR
                strMsg = lng_Gets(IDSProcName) & vbLf & lng_Gets(IDS.Pressure_Decay_Leak_Check) & " " & lng_Gets(IDS.Errore)
            Case Else
                ' A nonzero TypeAbort names the user as the cause of the abort, and zero names the
                ' program.
                strMsg = lng_Gets(IDSProcName) & vbLf & "(" & IIf(TypeAbort <> 0, lng_Gets(IDS.Utente), lng_Gets(IDS.Programma)) & ")"
        End Select
        app_MsgBox(True, MSGBOXTYP.ALARM, strMsg, -1, False, "")
    End Sub

    Public Function io_getVersionPowerBoard() As String
        Dim bytVersion(4) As Byte
        Dim strRet As String = "0"
        Dim strVer As String
        Try
            If getPowerBoardVersion(bytVersion) Then
                strVer = System.Text.Encoding.ASCII.GetString(bytVersion, 0, 4)
                If IsNumeric(strVer) Then
                    strRet = Mid(strVer, 1, 1) & "." & Mid(strVer, 2, 1) & "." & Mid(strVer, 3, 1) & "." & Mid(strVer, 4, 1)
                End If
            End If
        Catch ex As Exception
            strRet = "0.0"
        End Try
        Return strRet
    End Function

    Public Sub io_ProcEndBeep()
        ' The flag is set before any sound. The whole sequence blocks the calling thread for about
        ' 3.2 seconds: two 300 ms beeps with 600 ms gaps, then a 1.4 s beep. The notification
        ' light is switched on and left on.
        ProcEndBeepJustPerformed = True
        ' DoEvents before and after the sleeps lets pending UI work run, since nothing is
        ' processed while the thread sleeps.
        Application.DoEvents()
        io_IoUtility(IOUTILITY.LIGHTNOTIFON)
        io_IoUtility(IOUTILITY.BUZZERON)
        System.Threading.Thread.Sleep(300)
        io_IoUtility(IOUTILITY.BUZZEROFF)
        System.Threading.Thread.Sleep(600)
        io_IoUtility(IOUTILITY.BUZZERON)
        System.Threading.Thread.Sleep(300)
        io_IoUtility(IOUTILITY.BUZZEROFF)
        System.Threading.Thread.Sleep(600)
        io_IoUtility(IOUTILITY.BUZZERON)
        System.Threading.Thread.Sleep(1400)
        io_IoUtility(IOUTILITY.BUZZEROFF)
        Application.DoEvents()
    End Sub

    Public Sub io_DisconnectHosesBeep()
        ' This sounds only in the PSA unit configuration: two 500 ms beeps 600 ms apart, blocking
        ' for about 2.2 seconds.
        If gUnitConfiguration = UNITCONFIGRATION.PSA Then
            Application.DoEvents()
            io_IoUtility(IOUTILITY.BUZZERON)
            System.Threading.Thread.Sleep(500)
            io_IoUtility(IOUTILITY.BUZZEROFF)
            System.Threading.Thread.Sleep(600)
            io_IoUtility(IOUTILITY.BUZZERON)
            System.Threading.Thread.Sleep(500)
            io_IoUtility(IOUTILITY.BUZZEROFF)
            System.Threading.Thread.Sleep(600)
            Application.DoEvents()
        End If
    End Sub

#End Region


#Region "Perform WiFi"

    Public Sub WF_Callback(ByVal intVal As Integer, Optional ByVal intParam As Integer = 0, Optional ByVal str As String = "")
        ' These counters keep the index of the newest entry in each list across calls. They start
        ' at -1, so the first found item takes index 0.
        Static intCountAvail As Integer = -1
        Static intCountPref As Integer = -1
        Static intCountTcpInfo As Integer = -1
        gstrWF = str
        gintWFParam = intParam
        Select Case intVal
            Case WF_MSGCODE.WF_DISCOVERY_START
                gblnWFListReady = False
                intCountAvail = -1
                intCountPref = -1
                ' Erase leaves both lists as Nothing until the first found item arrives. A
                ' discovery that finds nothing therefore ends with no arrays at all.
                Erase gaudtWIFIAvailable
                Erase gaudtWIFIPreferred
            Case WF_MSGCODE.WF_DISCOVERY_FOUNDITEM_AVAILABLE
                intCountAvail += 1
                ReDim Preserve gaudtWIFIAvailable(intCountAvail)
                gaudtWIFIAvailable(intCountAvail).strName = str
                gaudtWIFIAvailable(intCountAvail).intSignal = gintWFParam
                gaudtWIFIAvailable(intCountAvail).blnOutOfRange = False
                gaudtWIFIAvailable(intCountAvail).blnPreferred = False
            Case WF_MSGCODE.WF_DISCOVERY_FOUNDITEM_PREFERRED
                intCountPref += 1
                ReDim Preserve gaudtWIFIPreferred(intCountPref)
                gaudtWIFIPreferred(intCountPref).strName = str
                gaudtWIFIPreferred(intCountPref).intSignal = gintWFParam
                ' Preferred networks start marked as out of range.
                gaudtWIFIPreferred(intCountPref).blnOutOfRange = True
                gaudtWIFIPreferred(intCountPref).blnPreferred = True
            Case WF_MSGCODE.WF_DISCOVERY_AUTHENTICATIONMODE
                ' This updates the most recent available entry. These messages must come after at
                ' least one WF_DISCOVERY_FOUNDITEM_AVAILABLE since the start, or index -1 is used.
                gaudtWIFIAvailable(intCountAvail).intAutenticationMode = gintWFParam
            Case WF_MSGCODE.WF_DISCOVERY_PRIVACY
                gaudtWIFIAvailable(intCountAvail).intPrivacy = gintWFParam
            Case WF_MSGCODE.WF_DISCOVERY_END
                gblnWFListReady = True
            Case WF_MSGCODE.WF_ERROR
                ' An error also marks the list ready, so a wait on gblnWFListReady ends on failure
                ' as well as on completion.
                gblnWFListReady = True
            Case WF_MSGCODE.WF_TCPIPINFO_START
                intCountTcpInfo = -1
                Erase gaudtTCPInfo
            Case WF_MSGCODE.WF_TCPIPINFO_FOUNDITEM_AVAILABLE
                intCountTcpInfo += 1
                ReDim Preserve gaudtTCPInfo(intCountTcpInfo)
                gaudtTCPInfo(intCountTcpInfo).strName = str
            Case WF_MSGCODE.WF_TCPIPINFO_DESCRIPTION
                ' Like the other TCP/IP detail messages, this fills the newest entry, so each one
                ' has to follow its own FOUNDITEM message.
                gaudtTCPInfo(intCountTcpInfo).strDescription = str
            Case WF_MSGCODE.WF_TCPIPINFO_IP
                gaudtTCPInfo(intCountTcpInfo).strIP = str
            Case WF_MSGCODE.WF_TCPIPINFO_GATEWAY
                gaudtTCPInfo(intCountTcpInfo).strGateway = str
            Case WF_MSGCODE.WF_TCPIPINFO_SUBNETMASK
                gaudtTCPInfo(intCountTcpInfo).strSubnetMask = str
            Case WF_MSGCODE.WF_TCPIPINFO_TYPE
                gaudtTCPInfo(intCountTcpInfo).strType = str
            Case WF_MSGCODE.WF_TCPIPINFO_DHCPENABLE
                ' Any nonzero parameter counts as DHCP enabled.
                gaudtTCPInfo(intCountTcpInfo).blnDhcpEnabled = IIf(gintWFParam, True, False)
            Case WF_MSGCODE.WF_TCPIPINFO_MAC_ADDRESS
                gaudtTCPInfo(intCountTcpInfo).strMacAddress = str
            Case WF_MSGCODE.WF_TCPIPINFO_END
        End Select
    End Sub

    Public Sub WiFi_GetConnectedSSID()
        Dim intStr As Integer
        Dim szWiFiCard As String = Nothing
        Dim szSSID As String = Nothing
        ' Both buffers hold 256 NULs. The library must leave a NUL after the text it writes,
        ' because IndexOf returning -1 would make Substring throw.
        szWiFiCard = New String(ChrW(0), 256)
        szSSID = New String(ChrW(0), 256)
        gintWFStatus = WF_GetCardConnectedSSID(szWiFiCard, szSSID)
        ' The "(none)" defaults are set after the call, so they stand whenever the status is
        ' negative. A status of 0 fills only the card name; a status above 0 also fills the SSID
        ' and marks it connected.
        gstrWFCardName = "(none)"
        gstrWFSSIDConnected = "(none)"
        gblnWFIsConnected = False
        If gintWFStatus >= 0 Then
            intStr = szWiFiCard.IndexOf(ControlChars.NullChar)
            gstrWFCardName = szWiFiCard.Substring(0, intStr)
            If gintWFStatus > 0 Then
                intStr = szSSID.IndexOf(ControlChars.NullChar)
                gstrWFSSIDConnected = szSSID.Substring(0, intStr)
                gblnWFIsConnected = True
            End If
        End If
    End Sub

#End Region

End Module

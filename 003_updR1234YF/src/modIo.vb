' Wraps two native I/O libraries for a unit that handles refrigerant, oil and dye. It defines the
' integer codes and memory layouts exchanged with those libraries, the shared arrays of analog
' readings and tares, and a guarded wrapper for each library entry point. Most eac_ calls go
' through a function that returns the library's result. If the call throws, the wrapper returns
' the VB Err number instead, stores a message in gstrDbgLog, hands it to io_DebugString and shows
' it in a modal message box. io_IoUtility drives many commands through one native entry point by
' packing inputs into a byte and three 16-bit slots and copying chosen slots back into its ByRef
' arguments. Formatting helpers read gauAdc and gauTare, and the beep routines drive the buzzer
' through io_IoUtility, either from a 200 ms form timer or by blocking the calling thread.
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Threading

Module modIo
    ''' <summary>
    ''' io_Init writes this value into every gauAdc raw count, so a channel whose raw value is still
    ''' -9999 has not been overwritten since that reset.
    ''' </summary>
    Public Const GIOVAL_INIT As Integer = -9999
    Public gblnIoOk As Boolean
    Public gintVerMajor As Integer
    Public gintVerMinor As Integer
    ''' <summary>
    ''' Each wrapper's Catch overwrites this rather than appending to it. It holds only the most
    ''' recent exception text, as "EX! name() Error &lt;number&gt;", a line break, then the
    ''' description.
    ''' </summary>
    Public gstrDbgLog As String
    ''' <summary>
    ''' These are declared Single, the type io_SetValue takes for its value, so they can be passed
    ''' there without conversion. They are numbered 0 to 9 consecutively.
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

    ''' <summary>
    ''' Message identifiers: none is 0, the listed messages run from 1 to 209 and last is 210. Every
    ''' value is written out, so a new entry needs its own number and inserting one does not
    ''' renumber the rest.
    ''' </summary>
    Public Enum EWID
        none = 0                               ' needed for first index

        ' ERROR CODES
        RECUPERO_REPLACE_FILTER = 1
        RECUPERO_LOW_PRESSURE = 2
        RECUPERO_LOW_PRESSURE2 = 3
        DRAINOIL_OUTOIL = 4
        DRAINOIL = 5
        TEST_VACUUM_WAIT_MESSAGE = 6
        TEST_VACUUM_OK = 7
        VACUUM_CHANGEOIL = 8
        VACUUM_DRAINOIL = 9
        VACUUM_HIGHPRESSURE = 10
        VACUUM_INIT_LEAK = 11
        VACUUM_LEAKREQUEST = 12
        VACUUM_LEAKFAIL = 13
        VACUUM_LEAKFAIL_END = 14
        VACUUM_END_MSG = 15
        VACUUM_INSERT_TIME_LEAK_TEST = 16
        VACUUM_LEAK_OK = 17
        CHARGE_INIT_HIGH_PRESSURE = 18
        CHARGE_REFRIG_LOW = 19
        CHARGE_OIL_HI_PRESSURE = 20
        CHARGE_OIL_LOW = 21
        CHARGE_DYE_HI_PRESSURE = 22
        CHARGE_DYE_LOW = 23
        CHARGE_AIR_PURGE_NOT_WORKING = 24
        CHARGE_ERROR_SLOW_CHARGE = 25
        CHARGE_ERROR_SLOW_CHARGE2 = 26
        CHARGE_ERROR_SLOW_CHARGE_CLOSE_HP = 27
        CHARGE_ERROR_SLOW_CHARGE_VEHICLE = 28
        CHARGE_ERROR_SLOW_CHARGE_CLOSE_LP = 29
        CHARGE_ERROR_SLOW_CHARGE_STOP_VEHICLE = 30
        CHARGE_ERROR_PRESSURE_HIGH = 31
        CHARGE_HOSE_SELECT = 32
        CHARGE_HOSE_HS = 33
        CHARGE_HOSE_LS = 34
        CHARGE_HOSE_LS_HS = 35
        CONNECT_HOSES_OPEN_VALVES = 36
        INJECT_OIL_MSG = 37
        INJECT_DYE_MSG = 38
        FLUSH_NO_FLUSH = 39
        FLUSH_NO_REFRIG = 40
        REPLACEF_USER = 41
        REPLACEF_USER_CONFIRM = 42
        REPLACEF_USER_CONFIRM_VDA = 43
        REPLACEF_ERROR_FILTER = 44
        INSTALL_PRESSURE_TOO_HIGH = 45
        STARTUP_P3_BOMBOLA_LO = 46
        STARTUP_P3_BOMBOLA_HI = 47
        STARTUP_P1_LP_LO = 48
        STARTUP_P1_LP_HI = 49
        STARTUP_P2_SEP_LO = 50
        STARTUP_P2_SEP_HI = 51
        STARTUP_T3_OUT_OF_RANGE = 52
        STARTUP_HOSE_CLEARING_NEEDED = 53
        SETTANKTARE_MANUAL_AUTO = 54
        SETTANKTARE_WARN_AUTO = 55
        SETTANKTARE_WAIT = 56
        SETTANKTARE_CLOSEWAIT = 57
        SETULCAL_NO_FUNCTION = 58
        SETULCAL_PLACE_WEIGHT = 59
        SETULCAL_ERROR_SETPOT = 60
        SETULCAL_CONFIRM = 61
        SETULCAL_ERROR_WRONG_WEIGHT = 62
        SETULCAL_WAIT = 63
        SETULCAL_CLOSEWAIT = 64
        TANKFULL = 65
        TANKEMPTY = 66
        TANK_REFILL_VDA_MSG = 67
        TANKREFILL_INSUFF_PRESSURE = 68
        AIRPURGETIMEOUT = 69
        TANKNOPRESSURE = 70
        PRECAHRGE_VACUUM_HI_PRESSURE = 71
        PRECHARGE_PRESSURE_LEAK_TEST_FAIL = 72
        PRECHARGE_PRESSURE_LEAK_TEST_FAIL_DEBUGMODE = 73
        PRECHARGE_PRESSURE_LEAK_TEST_FAIL_ABORT = 74
        PRECHARGE_VACUUM_LEAK_TEST_FAIL = 75
        PRECHARGE_VACUUM_LEAK_TEST_FAIL_EXIT = 76
        PRECHARGE_VACUUM_DECAY_ERROR_DEBUGMODE = 77
        PRECHARGE_VACUUM_DECAY_ERROR_ABORT = 78
        PRECHARGE_VACUUM_PRESSURE_TOO_HIGH = 79
        PRECHARGE_PRESSURE_LEAK_TEST_ERROR = 80
        PRECHARGE_PRESSURE_LEAK_TEST_ERROR_EXIT = 81
        VENTUNIT_BEGIN = 82
        VENTUNIT_START = 83
        VENTUNIT_END = 84
        HPPRESSURETEST_BEGIN = 85
        HPPRESSURETEST_OPEN = 86
        HP_PRESSSURE_TEST_PRESSURIZE = 87
        HP_PRESSSURE_TEST_VENT_UNIT = 88
        CALIBRATION_CHECK_BEGIN = 89
        CALIBRATION_CHECK_ERROR = 90
        CALIBRATION_CHECK_APPROVED = 91
        CALIBRATION_CHECK_REJECTED = 92
        SERVICE_VACUUM_PRESSURE_HI = 93
        SERVICE_LEAK_TEST_BEGIN = 94
        SERVICE_LEAK_TEST_START = 95
        SERVICE_LEAK_LOW_ISV = 96
        TESTELIOUSA_PRESS_OK_TO_CONTINUE = 97
        TESTELIOUSA_APPLY_LOW_PRESSURE = 98
        TESTELIOUSA_APPLY_HIGH_PRESSURE = 99
        TESTELIOUSA_SEP_PRESSURE_ERROR = 100
        TESTELIOUSA_LP_PRESSURE_ERROR = 101
        TESTELIOUSA_TANK_PRESSURE_ERROR = 102
        HOSEFLUSH_CONNECT_HOSES = 103
        HOSEFLUSH_SEP_PRESSURE_ERROR = 104
        HOSEFLUSH_OK = 105
        HOSEFLUSH_CONNECT_HS_LS_TO_VEHICLE = 106
        CHARGING_HYBRID_SYSTEM = 107
        TARATURARPM_RPM_ERROR = 108
        TARATURARPM_INIT = 109
        TARATURARPM_SET_VALUE = 110
        TARATURARPM_SELF_CHECK = 111
        TARATURARPM_SELF_CHECK_END_MSG = 112
        CONNECT_HOSES_SOURCE_TANK = 113
        CONNECT_HOSES_SOURCE_TANK_LOW_SIDE = 114
        CONNECT_EXT_IDENTIFIER = 115
        TANK_LEVEL_OK = 116
        TUVPOWERONLEAKTEST_ERROR = 117
        TUVFILTERLEAKCHECK_EXIT = 118
        TUVFILTERLEAKCHECK_EXIT2 = 119
        TUVFILTERLEAKCHECK_ENDING = 120
        VDA_EXIT_ERROR = 121
        GAS_IDENTIFY_FILTER_EXTERNAL = 122
        GAS_IDENTIFY_FILTER_INTERNAL = 123
        GAS_IDENTIFY_END_MSG = 124
        GAS_IDENTIFY_END_MSG2 = 125
        GAS_IDENTIFY_WARM_UP = 126
        GAS_IDENTIFY_ERROR = 127
        GAS_IDENTIFY_PROBLEM = 128
        GAS_IDENTIFY_WRONG_DATA = 129
        GAS_IDENTIFY_WRONG_PROGRESSIVE_TEST = 130
        GAS_IDENTIFY_CALIBRATION = 131
        GAS_IDENTIFY_ANALYZE = 132
        GAS_IDENTIFY_ANALYZE_PROCESS = 133
        GAS_IDENTIFY_REPEATING_ANALYZE_PROCESS = 134
        GAS_IDENTIFY_LAST_ANALYZE_PROCESS = 135
        GAS_IDENTIFY_ANALYZE_EXTERNAL = 136
        GAS_IDENTIFY_ANALYZE_TEST_PASSED = 137
        GAS_IDENTIFY_GAS_ANALYZE_FINAL_MSG_EXTERNAL = 138
        GAS_IDENTIFY_ANALYZE_TEST_FAILED = 139
        GAS_IDENTIFY_ANALYZE_TEST_FAILED1 = 140
        GAS_IDENTIFY_ANALYZE_TEST_FAILED2 = 141
        GAS_IDENTIFY_ANALYZE_TEST_FAILED3 = 142
        GAS_IDENTIFY_ANALYZE_TEST_FAILED4 = 143
        GAS_IDENTIFY_ANALYZE_TEST_NOT_PASSED_MSG = 144
        GAS_IDENTIFY_TEST1_DAIMLER_FAILED = 145
        GAS_IDENTIFY_TEST2_DAIMLER_FAILED = 146
        GAS_IDENTIFY_TEST_DAIMLER_RECOVERY_REFR = 147
        GAS_IDENTIFY_TEST_DAIMLER_RECOVERY_REFR_EXT = 148
        GAS_IDENTIFY_TEST2_DAIMLER_RECOVERY_REFR = 149
        GAS_IDENTIFY_TEST2_DAIMLER_RECOVERY_REFR_EXT = 150
        GAS_IDENTIFY_TEST_DAIMLER_RECOVERY_REFR_FROM_VEHICLE = 151
        GAS_IDENTIFY_TEST_DAIMLER_RECOVERY_REFR_FROM_VEHICLE_RI_EXT = 152
        GAS_IDENTIFY_TEST_DAIMLER_VERIFY_TANK_TANKFILL = 153
        GAS_IDENTIFY_TEST_DAIMLER_VERIFY_TANK_RECOVERY = 154
        GAS_IDENTIFY_TEST2_DAIMLER_OK = 155
        GAS_IDENTIFY_TEST2_DAIMLER_OK_EXT = 156
        GAS_IDENTIFY_TEST2_RECOVERY_REFR_FROM_VEHICLE = 157
        GAS_IDENTIFY_DAIMLER_PRINTOUT = 158
        GAS_IDENTIFY_CONNECT_EXT_IDENTIFIER_TO_TANK = 159
        GAS_IDENTIFY_CHECK_RI_COUPLER_IS_OPEN = 160
        GAS_IDENTIFY_CHECK_REFRIGERANT_PRESENCE_IN_THE_VEHICLE = 161
        GAS_IDENTIFY_NOT_ENOUGH_REFRIGERANT_FOR_THE_ANALYSIS = 162
        RECUPERO_FILTER_FLUSH1 = 163
        RECUPERO_FILTER_FLUSH2 = 164
        RECUPERO_REPLACE_FILTER1_VDA = 165
        RECUPERO_REPLACE_FILTER2_VDA = 166
        RECUPERO_REPLACE_FILTER3_VDA = 167
        RECUPERO_REPLACE_FILTER4_VDA = 168
        TUVPRESSUREDECAY_ERROR = 169
        TUVPRESSUREDECAY_ERROR_TEMP = 170
        TUVPRESSUREDECAY_ERROR_PRESSURE = 171
        TUVPRESSUREDECAY_COMPLETED = 172
        TARATURE_WAIT = 173
        TARATURE_CLOSEWAIT = 174
        TARATURE_APPROVED = 175
        TARATURE_REJECTED = 176
        SAE_PRECHARGE_MSG_INIT = 177
        SAE_PRECHARGE_MSG_LEAK = 178
        SAE_PRECHARGE_MSG_EVAP = 179
        SAE_PRECHARGE_MSG_EVAP2 = 180
        SAE_PRECHARGE_MSG_ERROR_LEAK = 181
        TEST_RECOVERY_ERROR = 182
        TEST_RECOVERY_ERROR2 = 183
        TEST_RECOVERY_OK = 184
        TEST_RECOVERY_WAIT_MESSAGE = 185
        TEST_CARICA_WAIT_MESSAGE = 186
        TEST_CARICA_OK = 187
        TEST_DRAIN_OIL_MSG_INIT = 188
        TEST_DRAIN_OIL_MSG_PRESSURIZING = 189
        TEST_DRAIN_OIL_TANK_PRESSURE_TOO_HIGH = 190
        TEST_DRAIN_OIL_MSG_VENTING = 191
        TEST_DRAIN_OIL_COMPLETE = 192
        TEST_OUTPUT_INIT = 193
        TEST_OUTPUT_COMLETED = 194
        VDAPRESSURETEST_BEGIN = 195
        VDAPRESSURETEST_APPLY_PRESS = 196
        OILINJECTTEST_BEGIN = 197
        OILINJECTTEST_PRESS_ERROR = 198
        OILINJECTTEST_VERIFY_ALL = 199
        OILINJECTTEST_VERIFY_OIL1 = 200
        OILINJECTTEST_VERIFY_OIL2 = 201
        OILINJECTTEST_VERIFY_DYE = 202
        STARTUPHOSECLEARING_DISCONNECT_HOSES = 203
        STARTUPHOSECLEARING_RI_EXTERNAL = 204
        STARTUPHOSECLEARING_DISCONNECT_CONTAMINATION_RI_EXT = 205
        TANK_LEVEL_LOW = 206
        AMBIENT_TEMP_LOW = 207
        HP = 208
        PAUSE = 209

        last
    End Enum

    ''' <summary>
    ''' Each button flag is one bit, from bit 16 to bit 19, which is above every EWID value (all
    ''' below &amp;H10000). An EWID and any mix of these flags can therefore share one Integer
    ''' without overlap; for example, TANKFULL (65) Or EWID_BUTTON_OK gives &amp;H10041.
    ''' </summary>
    Public Enum EWIDButton
        EWID_BUTTON_OK = &H10000                 ' Ok
        EWID_BUTTON_ESC = &H20000                ' Back
        EWID_BUTTON_TIME = &H40000
        EWID_BUTTON_PRINT = &H80000
    End Enum

    ''' <summary>
    ''' Implicit values from none = 0: ADCVALUECHANGED is 1, _WARNING is 10 and last is 11.
    ''' Inserting a member renumbers everything after it.
    ''' </summary>
    Public Enum IOMSG
        none = 0
        ADCVALUECHANGED
        DATVALUECHANGED
        IDLE
        ORARIO1SEC
        INTERVALTIME
        PROCEDURESTART
        FASE_START
        PROCEDURECOMPLETE
        _ERROR
        _WARNING
        last
    End Enum

    ''' <summary>
    ''' Outcome codes: OK is 1, ABORT is 2, the specific abort reasons run from 3 to 11, and last is
    ''' 12.
    ''' </summary>
    Public Enum PCID
        NONE = 0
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
    ''' Phase identifiers are numbered implicitly from none = 0 in declaration order, so each value
    ''' depends on its position. Adding a phase anywhere except just before last changes the value
    ''' of every later phase.
    ''' </summary>
    Public Enum FSID
        none = 0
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
    End Enum

    ''' <summary>
    ''' The 24 outputs take 0 to 23: EV01 to EV20 are 0 to 19, then COMP 20, PUMP 21, AUX1 22 and
    ''' AUX2 23, with last at 24. io_DigNameGets gives a label for each of them.
    ''' </summary>
    Public Enum IODIG
        EV01 = 0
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
    ''' Indexes gauAdc, which is sized from last (13), so each member is one slot. B4_TRACCIANTE (2)
    ''' comes before B3_OLIOOUT (3), and GAU_TARE repeats that order so Io_strConvert can use the
    ''' channel number directly as the tare index for the first four channels.
    ''' </summary>
    Public Enum ADCVAL
        B1_REFRIGERANTE = 0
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
        last
    End Enum

    ''' <summary>
    ''' VALORE1 to VALORE11 take 0 to 10, and last (11) sizes gauDat to eleven entries.
    ''' </summary>
    Public Enum DATVAL
        VALORE1 = 0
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
    End Enum

    Public Enum NMIODIG
        ONE = 0
        MASK
        last
    End Enum

    ''' <summary>
    ''' io_GoProcedure passes these unchanged as integers, so their implicit order from IDLE = 0 is
    ''' part of the contract with the library. VACUUM is 7, INTROCHECK is 40 and last is 41.
    ''' </summary>
    Public Enum IOPROC
        IDLE = 0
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

    Public Enum IOPRM
        SERVICE_SERVICE = 0        ' per IOPROC.SERVICE
        SERVICE_INSTALL
        SERVICE_STARTUP
        SERVICE_AIRPURGE
        SERVICE_TESTOUT
    End Enum

    Public Enum PARAMCHARGE
        PARAM_CHARGE_MENU = 0
        PARAM_CHARGE_PROCEDURE
    End Enum

    Public Enum PARAMSTBY
        PARAM_STBY_USA = 0
        PARAM_STBY_EMEA
        PARAM_EXITPROC
    End Enum

    Public Enum NMWRITEFILE
        SETUP
        IOPARAM
        last
    End Enum

    ''' <summary>
    ''' Because KEYB is set to 1, IODIG is 2, USER is 3, WRITEFILE is 4 and last is 5. io_Notify
    ''' checks for IODIG to turn a bit position into a mask.
    ''' </summary>
    Public Enum IONOTIFY
        KEYB = 1  ' notifica wparam = VK_???	lparam=evento(0=up, 1=down)	Ritorno = 0 keypress non processato
        IODIG	  ' notifica wparam = canale lparam=evento (0=on, 1=off)	Ritorno = 0 evento non processato
        USER   '	notifica wparam = occorrenza	lparam= 0	Ritorno = 0 evento non processato
        WRITEFILE   '	notifica wparam = 	lparam= 0	Ritorno = 0
        last
    End Enum
    Public Enum TYPEDATA
        VALUE = 0   ' valore semplice (usato per cambio setting, viene memorizzato in EEPROM)
        ADCVAL  ' valore letto da convertitore A/D (espandibile a piacere, x adesso non usato)
        VALUEDEF ' valore default usato x resettare un settaggio usato da valore
        last
    End Enum

    ''' <summary>
    ''' Selectors for io_SetValue: AD_USER is 0, the four float slots are 1 to 4, and last is 5.
    ''' </summary>
    Public Enum IOTODLL
        AD_USER = 0
        AD_FLOATVALUE1
        AD_FLOATVALUE2
        AD_FLOATVALUE3
        AD_FLOATVALUE4
        last
    End Enum

    ''' <summary>
    ''' io_IoUtility passes these commands to the library as integers. BUZZEROFF through RI_SETTYPE
    ''' are 0 to 26, REQ_SND_BLINK is fixed at 70, and the three entries after it become 71, 72 and
    ''' 73. A member inserted before REQ_SND_BLINK shifts only the values up to it.
    ''' </summary>
    Public Enum IOUTILITY
        BUZZEROFF = 0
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
        REQ_SND_BLINK = 70
        HSTSsReadRtcDay
        HSTSsReadRtcTime
        HSTSsReadDevice
    End Enum

    ''' <summary>
    ''' NO_COMMAND is -1, so real commands start at SYSTEM_CHECK = 0 and end at
    ''' ACK_O2_SENSOR_WARNING = 8, with LAST_COMMAND at 9.
    ''' </summary>
    Public Enum RICommands
        _1234YFRI_NO_COMMAND = -1
        _1234YFRI_SYSTEM_CHECK_COMMAND = 0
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

    ''' <summary>
    ''' ERROR is -1 and UNKNOWN is 0, so the recognised responses run from SYSTEM_OK = 1 to
    ''' REPLACE_O2SENSOR = 15.
    ''' </summary>
    Public Enum RICommandsResponse
        _1234YFRI_ERROR_RESPONSE = -1
        _1234YFRI_UNKNOWN_RESPONSE = 0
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
    ''' Six entries, 0 to 5, which size and index gauRefrigerantDataValues.
    ''' </summary>
    Public Enum RefrigerantDataItemIndices
        R1234YF = 0
        R134a
        R152a_HC
        R22
        Other
        Air
        last
    End Enum

    ''' <summary>
    ''' No member has an explicit value, so fCompressorRunTime is 0 and each later setting equals
    ''' its position. bAsanetFile is 133 and last is 134, and a new setting must go just before last
    ''' to keep existing indices stable.
    ''' </summary>
    Public Enum IOSETUPVAL    ' enumerativo dei setting in EEPROM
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
        fCharge_Dye_min                   ' giuste.. vediamo enum nuovi..
        fFlush_Charge_Refr                'And change a fFlush_Charge_Refr for the UST factory mode (R22)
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
    ''' Laid out in sequence as a 32-bit integer followed by a 32-bit float, 8 bytes in all. It is
    ''' passed by reference to the eac_SetMemory functions, so its field order and types must not
    ''' change.
    ''' </summary>
    Public Structure UDT_IOVAL  ' modificato 020606 (a inizio)
        Public a As Integer   ' valore grezzo (in counts)
        Public s As Single    ' valore elborato (in engineering units)
    End Structure

    ''' <summary>
    ''' Holds one tare value, which Io_strConvert subtracts from a load reading before formatting
    ''' it.
    ''' </summary>
    Public Structure UDT_TARE
        Public sngTara As Single

    End Structure

    ''' <summary>
    ''' Eight 16-bit fields in the same order as the Win32 SYSTEMTIME structure, passed by reference
    ''' to the eeprom time functions. Reordering them would shift every date and time field the
    ''' library reads or writes.
    ''' </summary>
    Public Structure SYSTEMTIME
        Public Year As Short
        Public Month As Short
        Public DayOfWeek As Short
        Public Day As Short
        Public Hour As Short
        Public Minute As Short
        Public Second As Short
        Public Milliseconds As Short
    End Structure

    ''' <summary>
    ''' An upper bound of 4 gives five entries, one for each GAU_TARE member.
    ''' </summary>
    Public gauTare(4) As UDT_TARE

    ''' <summary>
    ''' Values 0 to 4. The first four equal the ADCVAL numbers of the same load channels, but
    ''' TARE_B5_OLIOIN2 is 4 while ADCVAL.B5_OLIOIN2 is 12.
    ''' </summary>
    Public Enum GAU_TARE
        TARE_B1_REFRIGERANTE
        TARE_B2_OLIOIN
        TARE_B4_TRACCIANTE
        TARE_B3_OLIOOUT
        TARE_B5_OLIOIN2

    End Enum


    ''' <summary>
    ''' ADCVAL.last - 1 is the upper bound, so the array has exactly one element per channel, 0 to
    ''' 12. The next two arrays are sized the same way from their own enums: 11 data values and 6
    ''' refrigerant values.
    ''' </summary>
    Public gauAdc(ADCVAL.last - 1) As UDT_IOVAL   ' modificato 020606
    Public gauDat(DATVAL.last - 1) As UDT_IOVAL   ' modificato 020606
    Public gauRefrigerantDataValues(RefrigerantDataItemIndices.last - 1) As UDT_IOVAL
    Public gblnDyeEnabled, gblnOilInEnable, gblnOilOutEnable, gblnOilIn2Enable As Boolean
    Public gblnViewSeparator, gblnManualOilDye, gblnSAE, gblnRefrigerantType, gblnDebugModeProc, gblnTUVmode, gblnGasAnalyser, gblnGasAnalyserExternal, gblnOilType As Boolean
    Public gblnViewRecoverWeight, gblnVDAChargeTest As Boolean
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

    Public Const IDIO_RPM As Integer = 13
    ''' <summary>
    ''' Result codes 0 to 11, of which only RILIB_COMMAND_NO_ERROR is zero.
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

    Public GRPM_TIME As Integer = 5

    ''' <summary>
    ''' Returns a pointer-sized value and writes the library version into the two ByRef integers.
    ''' io_InitLibrary wraps it.
    ''' </summary>
    <DllImport("1234YFlib.dll")>
    Private Function eac_InitLibrary(ByVal mode As Integer, ByRef verMajor As Integer, ByRef verMinor As Integer) As IntPtr
    End Function

    <DllImport("1234YFlib.dll")>
    Private Function eac_InitThreadIO(ByVal mode As Integer) As Integer
    End Function

    <DllImport("1234YFlib.dll")>
    Private Function eac_ReadConfiguration(ByVal mode As Integer) As Integer
    End Function

    <DllImport("1234YFlib.dll")>
    Private Function eac_SetupMainThread(ByVal mode As Integer) As Integer
    End Function

    <DllImport("1234YFlib.dll")>
    Private Function eac_EndThread() As Integer
    End Function

    ''' <summary>
    ''' Takes four integers, the first being an IONOTIFY code. io_Notify may rewrite the third
    ''' argument before calling.
    ''' </summary>
    <DllImport("1234YFlib.dll")>
    Private Function eac_Notify(ByVal cosa As Integer, ByVal param1 As Integer, ByVal param2 As Integer, ByVal param3 As Integer) As Integer
    End Function

    ''' <summary>
    ''' UDT_IOVAL holds only an Integer and a Single, so passing it ByRef gives the library the
    ''' address of the caller's variable rather than a converted copy. The two sibling imports below
    ''' take the same struct the same way.
    ''' </summary>
    <DllImport("1234YFlib.dll")>
    Private Function eac_SetMemoryAdcVal(ByRef p As UDT_IOVAL, id As Integer) As Integer
    End Function

    <DllImport("1234YFlib.dll")>
    Private Function eac_SetMemoryDatVal(ByRef p As UDT_IOVAL, id As Integer) As Integer
    End Function

    <DllImport("1234YFlib.dll")>
    Private Function eac_SetMemoryRefrigerantValues(ByRef p As UDT_IOVAL, id As Integer) As Integer
    End Function

    <DllImport("1234YFlib.dll")>
    Private Function eac_PilotaThread(ByVal come As Integer) As Integer
    End Function

    <DllImport("1234YFlib.dll")>
    Private Function eac_GoProcedure(ByVal come As Integer, ByVal param As Integer) As Integer
    End Function

    ''' <summary>
    ''' Returns two floats through the ByRef arguments; io_GetData passes its own ByRef arguments
    ''' straight through.
    ''' </summary>
    <DllImport("1234YFlib.dll")>
    Private Function eac_GetData(ByVal type As Integer, ByVal quale As Integer, ByRef f0 As Single, ByRef f1 As Single) As Integer
    End Function

    <DllImport("1234YFlib.dll")>
    Private Function eac_SetData(ByVal type As Integer, ByVal quale As Integer, ByVal f0 As Single, ByVal f1 As Single) As Integer
    End Function

    <DllImport("1234YFlib.dll")>
    Private Function eac_SetValue(ByVal quale As Integer, ByVal val As Single) As Integer
    End Function

    ''' <summary>
    ''' The library writes into s, so callers must pass a string already long enough, as
    ''' io_GetString does. It goes by reference so that what the library writes comes back, as on
    ''' the unit, where the library wrote into the string's own buffer.
    ''' </summary>
    <DllImport("1234YFlib.dll")>
    Private Function eac_GetString(ByVal quale As Integer, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef s As String) As Integer
    End Function

    ''' <summary>
    ''' One native entry point serves every IOUTILITY command: a byte and three unsigned 16-bit
    ''' values go by reference in both directions. io_IoUtility decides, command by command, which
    ''' of them carry input and which are read back.
    ''' </summary>
    <DllImport("1234YFlib.dll")>
    Private Function eac_IoUtility(ByVal quale As Integer, ByRef p0 As Byte, ByRef p1 As UShort, ByRef p2 As UShort, ByRef p3 As UShort) As Integer
    End Function

    ''' <summary>
    ''' The value buffer is passed ByVal as a String; io_IniGetValueString preallocates 251 spaces
    ''' for it and trims the result.
    ''' </summary>
    <DllImport("1234YFlib.dll")>
    Private Function eac_IniGetValueString(ByVal strFile As String, ByVal strSection As String, ByVal strKey As String, ByVal strValue As String) As Boolean
    End Function

    <DllImport("1234YFlib.dll")>
    Private Function eac_IniWriteValueString(ByVal strFile As String, ByVal strSection As String, ByVal strKey As String, ByVal strValue As String) As Boolean
    End Function

    <DllImport("1234YFlib.dll")>
    Public Function SoftwareProtection(pCode As String, Mode As Byte, Id As UInt32, dbVersion As UInt32) As Byte
    End Function


#Region "PowerBoard private Imports"


    ''' <summary>
    ''' The \Windows\ prefix makes the loader open the DLL from that folder rather than search for
    ''' it. This function fills a caller-supplied byte array, and io_getVersionPowerBoard passes a
    ''' five-byte one.
    ''' </summary>
    <DllImport("\Windows\1234YF_io.dll")>
    Private Function getPowerBoardVersion(version_string() As Byte) As Boolean

    End Function

    <DllImport("\Windows\1234YF_io.dll")>
    Private Function updatePowerBoard(ByRef tot As Integer, ByRef val As Integer) As Boolean

    End Function

    <DllImport("\Windows\1234YF_io.dll")>
    Private Function getPwrBrdLastErrorNo() As Integer

    End Function

    ''' <summary>
    ''' Logger selection for _1234yfOpenIoLib: 0 turns logging off, and 1 to 3 select the logger
    ''' each member names.
    ''' </summary>
    Public Enum tag_1234yfIoLibMode
        _1234YFIOLIB_LOGGER_DISABLED = 0
        _1234YFIOLIB_RS232_LOGGER_ENABLED
        _1234YFIOLIB_SD_LOGGER_ENABLED
        _1234YFIOLIB_NDIS_LOGGER_ENABLED
    End Enum

    <DllImport("\Windows\1234YF_io.dll")>
    Public Function _1234yfOpenIoLib(ByVal mode As tag_1234yfIoLibMode, ByVal modules_pattern As Integer) As Boolean
    End Function

    <DllImport("\Windows\1234YF_io.dll")>
    Public Function _1234yfCloseIoLib() As Boolean
    End Function

#End Region


#Region "Calibration Imports"


    ''' <summary>
    ''' These eeprom functions return a Boolean and move their data through ByRef parameters or
    ''' caller-supplied byte arrays. No wrapper in this module guards them with Try, so a load or
    ''' marshaling exception goes straight to whoever calls them.
    ''' </summary>
    <DllImport("\Windows\1234YF_io.dll")>
    Public Function eepromGetSerialNumber(serial_number() As Byte) As Boolean
    End Function

    <DllImport("\Windows\1234YF_io.dll")>
    Public Function eepromSetSerialNumber(serial_number() As Byte) As Boolean
    End Function

    <DllImport("\Windows\1234YF_io.dll")>
    Public Function eepromGetFactoryTime(ByRef time As SYSTEMTIME) As Boolean
    End Function

    <DllImport("\Windows\1234YF_io.dll")>
    Public Function eepromSetFactoryTime(ByRef time As SYSTEMTIME) As Boolean
    End Function

    <DllImport("\Windows\1234YF_io.dll")>
    Public Function eepromGetTimeSpan(ByRef time As SYSTEMTIME) As Boolean
    End Function

    <DllImport("\Windows\1234YF_io.dll")>
    Public Function eepromSetTimeSpan(ByRef time As SYSTEMTIME) As Boolean
    End Function

    <DllImport("\Windows\1234YF_io.dll")>
    Public Function eepromIsProductRegistered(ByRef status As Boolean) As Boolean
    End Function

    <DllImport("\Windows\1234YF_io.dll")>
    Public Function eepromSetProductRegistration(ByVal status As Boolean) As Boolean
    End Function

    <DllImport("\Windows\1234YF_io.dll")>
    Public Function eepromIsSerialNumberObsolete(ByRef status As Boolean) As Boolean
    End Function

    <DllImport("\Windows\1234YF_io.dll")>
    Public Function eepromGetPersonalCode(personal_code() As Byte) As Boolean
    End Function

    <DllImport("\Windows\1234YF_io.dll")>
    Public Function eepromIsRacValid(RAC As String, ByRef status As Boolean) As Boolean
    End Function

    <DllImport("\Windows\1234YF_io.dll")>
    Public Function eepromGetLastErrorNumber() As Integer
    End Function

    <DllImport("\Windows\1234YF_io.dll")>
    Public Function eepromGetVersion(ByRef version As UInt16) As Boolean
    End Function

    <DllImport("\Windows\1234YF_io.dll")>
    Public Function eepromSetDBRegistration(ByVal status As Boolean) As Boolean
    End Function

    <DllImport("\Windows\1234YF_io.dll")>
    Public Function eepromIsDBRegistered(ByRef status As Boolean) As Boolean
    End Function

    <DllImport("\Windows\1234YF_io.dll")>
    Public Function eepromGetDbVersion(ByRef version As UInt16) As Boolean
    End Function

    <DllImport("\Windows\1234YF_io.dll")>
    Public Function eepromSetDbVersion(ByVal version As UInt16) As Boolean
    End Function

    <DllImport("\Windows\1234YF_io.dll")>
    Public Function eepromGetDbSwId(ByRef serial_number As Byte) As Boolean
    End Function

    <DllImport("\Windows\1234YF_io.dll")>
    Public Function eepromSetDbSwId(ByVal serial_number As Byte) As Boolean
    End Function


#End Region


#Region "Update"


    <DllImport("\Windows\1234YF_io.dll")>
    Public Function _1234yfUpdateBootLoaderLogo(ByVal FileName As String) As Boolean

    End Function

    <DllImport("\Windows\1234YF_io.dll")>
    Public Function _1234yfUpdateOS(ByVal FileName As String, ByVal bSafe As Boolean) As Boolean
    End Function


#End Region


#Region "Functions For Serial Number Validation"


#End Region


    ''' <summary>
    ''' Maps each of the 13 analog channels to a short display label. The bracketed prefix groups
    ''' channels by kind: (C), (P), (%) or (T). Any value the Select does not list, such as
    ''' ADCVAL.last, yields "-".
    ''' </summary>
    Public Function io_AdcNameGets(id As ADCVAL) As String     ' modificato 020606
        Dim strName As String
        strName = "-"
        Select Case id
            Case ADCVAL.B1_REFRIGERANTE
                strName = "(C)Refrigerant"
            Case ADCVAL.B2_OLIOIN
                strName = "(C)InOil"
            Case ADCVAL.B3_OLIOOUT
                strName = "(C)OutOil"
            Case ADCVAL.B4_TRACCIANTE
                strName = "(C)Dye"
            Case ADCVAL.P1_LP
                strName = "(P)Lp"
            Case ADCVAL.P2_SEPARATORE
                strName = "(P)Accumulator"
            Case ADCVAL.P3_BOMBOLA
                strName = "(P)Tank"
            Case ADCVAL.P4_HP
                strName = "(P)Hp"
            Case ADCVAL.H_HUMIDITY
                strName = "(%)Humidity"
            Case ADCVAL.T1_AMBIENT
                strName = "(T)Ambient"       'T2 PROCESSO - T3 BOMBOLA - T4 TEGA - T5 OLIO
            Case ADCVAL.P5_VACUUM
                strName = "(P)Vacuum"
            Case ADCVAL.B5_OLIOIN2
                strName = "(C)InOil2"
            Case ADCVAL.T3_BOMBOLA
                strName = "(T)Tank"

        End Select
        Return strName
    End Function
    ''' <summary>
    ''' Labels all 24 outputs: EV01 to EV20 get solenoid names, COMP, PUMP and AUX1 get compressor,
    ''' vacuum pump and fan, and AUX2 gets "not used". Any other value, including IODIG.last,
    ''' returns "-".
    ''' </summary>
    Public Function io_DigNameGets(id As IODIG) As String   ' modificato 0306 - agg 090606
        Dim strName As String
        strName = "-"
        Select Case id
            Case IODIG.EV01
                strName = "Normal discharge solenoid"
            Case IODIG.EV02
                strName = "Hs Discharge solenoid"
            Case IODIG.EV03
                strName = "Oil inject solenoid"
            Case IODIG.EV04
                strName = "Deep recover solenoid"
            Case IODIG.EV05
                strName = "High-side charge solenoid"
            Case IODIG.EV06
                strName = "Low-side charge solenoid"
            Case IODIG.EV07
                strName = "High-side inlet solenoid"
            Case IODIG.EV08
                strName = "Vacuum solenoid"
            Case IODIG.EV09
                strName = "Low-side inlet solenoid"
            Case IODIG.EV10
                strName = "Recover solenoid"
            Case IODIG.EV11
                strName = "Tank fill solenoid"
            Case IODIG.EV12
                strName = "Power charge solenoid"
            Case IODIG.EV13
                strName = "Oil return solenoid"
            Case IODIG.EV14
                strName = "Oil drain solenoid"
            Case IODIG.EV15
                strName = "Air purge solenoid"
            Case IODIG.EV16
                strName = "Dye solenoid"
            Case IODIG.EV17
                strName = "Vacuum Sensor Solenoid"
            Case IODIG.EV18
                strName = "Identifier Refrigerant solenoid"
            Case IODIG.EV19
                strName = "Oil inject 2 solenoid"
            Case IODIG.EV20
                strName = "New tank liquid solenoid"
            Case IODIG.COMP
                strName = "Compressor"
            Case IODIG.PUMP
                strName = "Vacuum pump"
            Case IODIG.AUX1
                strName = "Fan"
            Case IODIG.AUX2
                strName = "not used"

        End Select
        Return strName
    End Function
    ''' <summary>
    ''' Turns a channel reading into display text. The value starts as gauAdc(id).s and s replaces
    ''' it unless s equals the -999999 sentinel. For the four load channels and B5, blnUsaTara
    ''' subtracts the matching tare and clamps negative results to 0. B1 gets three decimals, the
    ''' last rounded to 0 or 5; the other load channels get none; every remaining channel gets two.
    ''' </summary>
    Public Function Io_strConvert(id As ADCVAL, Optional s As Single = -999999, Optional blnUsaTara As Boolean = False) As String
        Dim iDec As Integer
        Dim strConv As String
        Dim lngVal As Long, sngVal As Single
        ' Read before the override so that a call without s formats the live reading. id must be a
        ' real channel, 0 to 12, because ADCVAL.last would index past the end of gauAdc.
        sngVal = gauAdc(CType(id, Integer)).s
        ' The comparison is exact, so passing -999999 itself counts as passing no value.
        If s <> -999999 Then
            sngVal = s
        End If
        Select Case id
            Case ADCVAL.B1_REFRIGERANTE
                If blnUsaTara Then
                    ' For B1, B2, B3 and B4 the ADCVAL number equals the GAU_TARE number, so id
                    ' can index gauTare directly.
                    sngVal = sngVal - gauTare(CType(id, Integer)).sngTara
                    ' Clamping stops a reading below its tare from showing as a negative amount.
                    If sngVal < 0 Then sngVal = 0
                End If
                ' CType to Long rounds to nearest, with halves going to even. Example: 1.2347
                ' becomes 1234.7, which rounds to 1235; the last digit 5 gives the suffix "5", and
                ' 1235 \ 10 = 123 gives "1.23", so the text is "1.235". For 1.2342 the count is
                ' 1234, the digit is 4, and the text is "1.230".
                lngVal = CType(sngVal * 1000, Long)
                ' Only whether the digit is 0–4 or 5–9 matters, so the third decimal is reduced to
                ' a half-step of 0 or 5. For a negative value with no tare, Mod returns a negative
                ' digit, which takes the "0" branch.
                iDec = lngVal Mod 10
                strConv = String.Format("{0:F2}", (lngVal \ 10) / 100.0) & IIf(iDec < 5, "0", "5")

            Case ADCVAL.B2_OLIOIN
                If blnUsaTara Then
                    sngVal = sngVal - gauTare(CType(id, Integer)).sngTara
                    If sngVal < 0 Then sngVal = 0
                End If
                ' {0:F0} rounds to a whole number, so 12.6 shows as "13". The B3, B5 and B4 cases
                ' below use the same format.
                strConv = String.Format("{0:F0}", sngVal)


            Case ADCVAL.B3_OLIOOUT
                If blnUsaTara Then
                    sngVal = sngVal - gauTare(CType(id, Integer)).sngTara
                    If sngVal < 0 Then sngVal = 0
                End If
                strConv = String.Format("{0:F0}", sngVal)
            Case ADCVAL.B5_OLIOIN2
                If blnUsaTara Then
                    ' B5 is channel 12 but tare slot 4, so this case names the tare index
                    ' explicitly instead of reusing id.
                    sngVal = sngVal - gauTare(CType(GAU_TARE.TARE_B5_OLIOIN2, Integer)).sngTara
                    If sngVal < 0 Then sngVal = 0
                End If
                strConv = String.Format("{0:F0}", sngVal)

            Case ADCVAL.B4_TRACCIANTE
                If blnUsaTara Then
                    sngVal = sngVal - gauTare(CType(id, Integer)).sngTara
                    If sngVal < 0 Then sngVal = 0
                End If
                strConv = String.Format("{0:F0}", sngVal)
            ' P3 and every channel in Case Else share the two-decimal format, so 7.456 shows as
            ' "7.46". No tare is applied to these channels.
            Case ADCVAL.P3_BOMBOLA
                strConv = String.Format("{0:F2}", sngVal)
            Case Else
                strConv = String.Format("{0:F2}", sngVal)

        End Select
        Return strConv

    End Function


    ''' <summary>
    ''' Resets every ADC slot, 0 to ADCVAL.last - 1, to raw GIOVAL_INIT and scaled 0. gauDat,
    ''' gauRefrigerantDataValues and gauTare are left unchanged.
    ''' </summary>
    Public Sub io_Init()
        Dim i As Integer
        For i = 0 To CType(ADCVAL.last, Integer) - 1
            gauAdc(i).a = GIOVAL_INIT
            gauAdc(i).s = 0
        Next
    End Sub

    ''' <summary>
    ''' Returns the library's pointer result and fills the two version arguments. If the call
    ''' throws, for instance because the DLL or entry point cannot be loaded, the result is IntPtr
    ''' 1, which is non-zero. That failure is recorded only in gstrDbgLog, without the debug call
    ''' and message box the later wrappers use.
    ''' </summary>
    Public Function io_InitLibrary(ByVal mode As Integer, ByRef intVerMaj As Integer, ByRef intVerMin As Integer) As IntPtr
        Dim p As IntPtr
        Try
            p = eac_InitLibrary(mode, intVerMaj, intVerMin)
        Catch ex As Exception
            p = New IntPtr(1)
            gstrDbgLog = "EX! eac_InitLibrary() Error " & Err.Number & vbCrLf & Err.Description
        End Try
        Return p
    End Function

    ''' <summary>
    ''' Returns the library's code, or after an exception the VB Err number, once the failure has
    ''' been logged and a message box shown. The wrappers that follow share this pattern, so an
    ''' integer result may come from either source.
    ''' </summary>
    Public Function io_InitThreadIO(ByVal mode As Integer) As Integer
        Dim rc As Integer
        Try
            rc = eac_InitThreadIO(0)
        Catch ex As Exception
            ' Inside a Catch block the VB Err object reflects the caught exception, so Err.Number
            ' and Err.Description describe it without using ex.
            rc = Err.Number()
            gstrDbgLog = "EX! eac_InitThreadIO() Error " & Err.Number & vbCrLf & Err.Description
            io_DebugString(gstrDbgLog, True)
            ' MessageBox.Show is modal and blocks the calling thread until dismissed, so a failing
            ' library call halts the caller at this point.
            MessageBox.Show(gstrDbgLog)
        End Try
        Return rc
    End Function
    ''' <summary>
    ''' Wraps eac_ReadConfiguration with the same logging and message box on failure; otherwise rc
    ''' is the library's own return value.
    ''' </summary>
    Public Function io_Readconfiguration(ByVal mode As Integer) As Integer
        Dim rc As Integer
        Try
            rc = eac_ReadConfiguration(0)
        Catch ex As Exception
            rc = Err.Number()
            gstrDbgLog = "EX! eac_ReadConfiguration() Error " & Err.Number & vbCrLf & Err.Description
            io_DebugString(gstrDbgLog, True)
            MessageBox.Show(gstrDbgLog)
        End Try
        Return rc
    End Function
    ''' <summary>
    ''' Same return convention as io_InitThreadIO: the library code, or the Err number after a modal
    ''' message box.
    ''' </summary>
    Public Function io_SetupMainThread(ByVal mode As Integer) As Integer
        Dim rc As Integer
        Try
            rc = eac_SetupMainThread(0)
        Catch ex As Exception
            rc = Err.Number()
            gstrDbgLog = "EX! eac_SetupMainThread() Error " & Err.Number & vbCrLf & Err.Description
            io_DebugString(gstrDbgLog, True)
            MessageBox.Show(gstrDbgLog)
        End Try
        Return rc
    End Function
    ''' <summary>
    ''' Forwards the caller's UDT_IOVAL by reference, so passing an element such as gauAdc(i) hands
    ''' the library that element's own storage rather than a temporary.
    ''' </summary>
    Public Function io_SetMemoryAdcVal(ByRef umsg As UDT_IOVAL, id As Integer) As Integer
        Dim rc As Integer
        Try
            rc = eac_SetMemoryAdcVal(umsg, id)
        Catch ex As Exception
            rc = Err.Number()
            gstrDbgLog = "EX! eac_SetMemoryAdcVal() Error " & Err.Number & vbCrLf & Err.Description
            io_DebugString(gstrDbgLog, True)
            MessageBox.Show(gstrDbgLog)
        End Try
        Return rc
    End Function

    ''' <summary>
    ''' Same by-reference hand-off as io_SetMemoryAdcVal, here for a gauDat entry or any other
    ''' UDT_IOVAL the caller supplies.
    ''' </summary>
    Public Function io_SetMemoryDatVal(ByRef umsg As UDT_IOVAL, id As Integer) As Integer
        Dim rc As Integer
        Try
            rc = eac_SetMemoryDatVal(umsg, id)
        Catch ex As Exception
            rc = Err.Number()
            gstrDbgLog = "EX! eac_SetMemoryDatVal() Error " & Err.Number & vbCrLf & Err.Description
            io_DebugString(gstrDbgLog, True)
            MessageBox.Show(gstrDbgLog)
        End Try
        Return rc
    End Function
    ''' <summary>
    ''' Same by-reference hand-off, here for a refrigerant-data UDT_IOVAL such as an element of
    ''' gauRefrigerantDataValues.
    ''' </summary>
    Public Function io_SetMemoryRefrigerantValues(ByRef umsg As UDT_IOVAL, id As Integer) As Integer
        Dim rc As Integer
        Try
            rc = eac_SetMemoryRefrigerantValues(umsg, id)
        Catch ex As Exception
            rc = Err.Number()
            gstrDbgLog = "EX! eac_SetMemoryDatVal() Error " & Err.Number & vbCrLf & Err.Description
            io_DebugString(gstrDbgLog, True)
            MessageBox.Show(gstrDbgLog)
        End Try
        Return rc
    End Function
    ''' <summary>
    ''' Wraps eac_EndThread; after an exception it returns the Err number once the message box has
    ''' been dismissed.
    ''' </summary>
    Public Function io_EndThreadDll() As Integer  ' modificato 020706 (era "io_EndApp")
        Dim rc As Integer
        Try
            rc = eac_EndThread()
        Catch ex As Exception
            rc = Err.Number()
            gstrDbgLog = "EX! eac_EndThread() Error " & Err.Number & vbCrLf & Err.Description
            io_DebugString(gstrDbgLog, True)
            MessageBox.Show(gstrDbgLog)
        End Try
        Return rc
    End Function
    ''' <summary>
    ''' Converts the Boolean to the integer eac_PilotaThread expects: 1 for True, 0 for False.
    ''' </summary>
    Public Function io_VaiThread(ByVal come As Boolean) As Integer
        Dim rc As Integer
        Try
            If come Then
                rc = eac_PilotaThread(1)
            Else
                rc = eac_PilotaThread(0)
            End If
        Catch ex As Exception
            rc = Err.Number()
            gstrDbgLog = "EX! eac_PilotaThread() Error " & Err.Number & vbCrLf & Err.Description
            io_DebugString(gstrDbgLog, True)
            MessageBox.Show(gstrDbgLog)
        End Try
        Return rc
    End Function
    ''' <summary>
    ''' The IOPROC value reaches the library as its integer, for example IOPROC.VACUUM as 7, and
    ''' param is passed unchanged.
    ''' </summary>
    Public Function io_GoProcedure(ByVal quale As IOPROC, ByVal param As Integer) As Integer
        Dim rc As Integer
        Try
            rc = eac_GoProcedure(quale, param)
        Catch ex As Exception
            rc = Err.Number()
            gstrDbgLog = "EX! eac_GoProcedure() Error " & Err.Number & vbCrLf & Err.Description
            io_DebugString(gstrDbgLog, True)
            MessageBox.Show(gstrDbgLog)
        End Try
        Return rc
    End Function
    ''' <summary>
    ''' For IODIG notifications with p1 = 0, p2 is treated as a bit position and replaced by 2 ^ p2
    ''' before the call. All other notifications pass p1 to p3 unchanged.
    ''' </summary>
    Public Function io_Notify(ByVal cosa As IONOTIFY, ByVal p1 As Integer, ByVal p2 As Integer, ByVal p3 As Integer) As Integer

        ' Example: p2 = 3 becomes 8 and p2 = 0 becomes 1. 2 ^ p2 is a Double, so p2 of 31 or more
        ' exceeds Integer and CType throws OverflowException; this happens before the Try, so the
        ' exception reaches the caller.
        If cosa = IONOTIFY.IODIG AndAlso p1 = 0 Then
            ' set digital con codice modificato
            ' p2 = 1 --> 2 --> 4 ...  --  p3 = risorsa uiMaschera
            p2 = CType(2 ^ p2, Integer)
        End If
        Dim rc As Integer

        Try
            rc = eac_Notify(cosa, p1, p2, p3)
        Catch ex As Exception
            rc = Err.Number()
            gstrDbgLog = "EX! eac_Notify() Error " & Err.Number & vbCrLf & Err.Description
            io_DebugString(gstrDbgLog, True)
            MessageBox.Show(gstrDbgLog)
        End Try
        Return rc
    End Function

    ''' <summary>
    ''' type selects how quale is interpreted, and the two Singles come back through s0 and s1. If
    ''' the call throws before the library runs, s0 and s1 keep the values the caller passed in.
    ''' </summary>
    Public Function io_GetData(ByVal type As TYPEDATA, ByVal quale As Integer, ByRef s0 As Single, ByRef s1 As Single) As Integer
        Dim rc As Integer
        Try
            rc = eac_GetData(type, quale, s0, s1)
        Catch ex As Exception
            rc = Err.Number()
            gstrDbgLog = "EX! eac_GetData() Error " & Err.Number & vbCrLf & Err.Description
            io_DebugString(gstrDbgLog, True)
            MessageBox.Show(gstrDbgLog)
        End Try
        Return rc
    End Function
    ''' <summary>
    ''' Counterpart of io_GetData that sends s0 and s1 by value, so nothing is returned to the
    ''' caller except rc.
    ''' </summary>
    Public Function io_SetData(ByVal type As TYPEDATA, ByVal quale As Integer, ByVal s0 As Single, ByVal s1 As Single) As Integer
        Dim rc As Integer
        Try
            rc = eac_SetData(type, quale, s0, s1)
        Catch ex As Exception
            rc = Err.Number()
            gstrDbgLog = "EX! eac_SetData() Error " & Err.Number & vbCrLf & Err.Description
            io_DebugString(gstrDbgLog, True)
            MessageBox.Show(gstrDbgLog)
        End Try
        Return rc
    End Function
    ''' <summary>
    ''' Passes an IOTODLL selector together with one Single, the type in which the AD_USER constants
    ''' are declared.
    ''' </summary>
    Public Function io_SetValue(ByVal quale As IOTODLL, ByVal val As Single) As Integer
        Dim rc As Integer
        Try
            rc = eac_SetValue(quale, val)
        Catch ex As Exception
            rc = Err.Number()
            gstrDbgLog = "EX! eac_SetValue() Error " & Err.Number & vbCrLf & Err.Description
            io_DebugString(gstrDbgLog, True)
            MessageBox.Show(gstrDbgLog)
        End Try
        Return rc
    End Function
    ''' <summary>
    ''' Preallocates 251 spaces so the library has a buffer to write into, then strips only trailing
    ''' NUL characters. Trailing spaces stay, which is why the HSTSsReadDevice path trims again. The
    ''' text is both assigned to s and returned; after an exception s still gets the buffer as it
    ''' stands, 251 spaces if the library never wrote to it.
    ''' </summary>
    Public Function io_GetString(ByVal quale As Integer, ByRef s As String) As String
        Dim rc As Integer
        Dim stmp As String = New String(" "c, 251)  ' cerca correttamente ret string
        Try
            rc = eac_GetString(quale, stmp)
        Catch ex As Exception
            rc = Err.Number()
            gstrDbgLog = "EX! eac_GetString() Error " & Err.Number & vbCrLf & Err.Description
            io_DebugString(gstrDbgLog, True)
            MessageBox.Show(gstrDbgLog)
        End Try
        s = stmp.TrimEnd(ControlChars.NullChar)
        Return s
    End Function
    ''' <summary>
    ''' Dispatches one IOUTILITY command to eac_IoUtility, which always takes one byte and three
    ''' unsigned 16-bit slots by reference. Each Case loads its inputs from s or i1 to i3, mostly
    ''' presets unused slots to 1, and copies chosen slots back. The result is the library code, or
    ''' the Err number after an exception.
    ''' </summary>
    Public Function io_IoUtility(ByVal quale As IOUTILITY, Optional ByRef s As String = "", Optional ByRef i1 As Integer = -1, Optional ByRef i2 As Integer = -1, Optional ByRef i3 As Integer = -1) As Integer
        ' rc starts at 0, so a command value that matches no Case makes no library call and
        ' returns 0.
        Dim rc As Integer = 0 ' anziche' ritornare errore !
        io_IoUtility = rc
        ' These three slots are shared by the date/time cases and RI_COMMAND, and start at 0 on
        ' every call because locals are reinitialised each time.
        Dim w1, w2, w3 As UShort
        Select Case quale
            ' These commands carry no data: every slot is 1 and nothing is copied back, so rc is
            ' the only result.
            Case IOUTILITY.BUZZEROFF, IOUTILITY.LIGHTNOTIFOFF, IOUTILITY.BUZZERON, IOUTILITY.LIGHTNOTIFON, IOUTILITY.LCDOFF, IOUTILITY.LCDON, IOUTILITY.KEYBUZZER, IOUTILITY.REQ_SND_BLINK
                Try
                    Dim bb As Byte
                    Dim w4, w5, w6 As UShort
                    bb = 1
                    w4 = 1
                    w5 = 1
                    w6 = 1
                    ' assumo che len e qui sia ritornato con la lunghezza corretta !
                    rc = eac_IoUtility(quale, bb, w4, w5, w6)
                Catch ex As Exception
                    rc = Err.Number()
                    gstrDbgLog = "EX! eac_IoUtility(" & quale.ToString & ") Error " & Err.Number & vbCrLf & Err.Description
                    io_DebugString(gstrDbgLog, True)
                    MessageBox.Show(gstrDbgLog)
                End Try
            ' The level travels in the byte slot. i1 is narrowed to a Byte, so it must be 0 to
            ' 255; the default -1 or any larger value throws inside the Try and comes back as an
            ' Err number. For both commands, i1 receives the byte as the library leaves it.
            Case IOUTILITY.BACKLIGHTSET, IOUTILITY.BACKLIGHTGET
                Try
                    Dim bb As Byte
                    Dim w4, w5, w6 As UShort
                    bb = i1
                    w4 = 1
                    w5 = 1
                    w6 = 1

                    rc = eac_IoUtility(quale, bb, w4, w5, w6)
                    i1 = bb

                Catch ex As Exception
                    rc = Err.Number()
                    gstrDbgLog = "EX! eac_IoUtility(" & quale.ToString & ") Error " & Err.Number & vbCrLf & Err.Description
                    io_DebugString(gstrDbgLog, True)
                    MessageBox.Show(gstrDbgLog)
                End Try

            ' The three slots start at 0 and come back as i1, i2 and i3; the library decides how
            ' the date or time parts are split across them.
            Case IOUTILITY.GETDATE, IOUTILITY.GETTIME, IOUTILITY.HSTSsReadRtcDay, IOUTILITY.HSTSsReadRtcTime
                Try
                    Dim bb As Byte
                    bb = 1
                    rc = eac_IoUtility(quale, bb, w1, w2, w3)
                    i1 = w1
                    i2 = w2
                    i3 = w3
                Catch ex As Exception
                    rc = Err.Number()
                    gstrDbgLog = "EX! eac_IoUtility(" & quale.ToString & ") Error " & Err.Number & vbCrLf & Err.Description
                    io_DebugString(gstrDbgLog, True)
                    MessageBox.Show(gstrDbgLog)
                End Try

            ' i1 to i3 must each fit 0 to 65535, because CType to UShort throws on -1 (the
            ' default) or larger values; that exception is caught below and returned as an Err
            ' number.
            Case IOUTILITY.SETDATE, IOUTILITY.SETTIME
                Try
                    Dim bb As Byte
                    w1 = CType(i1, UShort)
                    w2 = CType(i2, UShort)
                    w3 = CType(i3, UShort)
                    bb = 1
                    rc = eac_IoUtility(quale, bb, w1, w2, w3)
                Catch ex As Exception
                    rc = Err.Number()
                    gstrDbgLog = "EX! eac_IoUtility(" & quale.ToString & ") Error " & Err.Number & vbCrLf & Err.Description
                    io_DebugString(gstrDbgLog, True)
                    MessageBox.Show(gstrDbgLog)
                End Try

            Case IOUTILITY.ADCCALIBRATION
                ' s must be the text of a whole number from 0 to 255: CInt parses it and CByte
                ' narrows it. This conversion is outside the Try, so the blank default s or an
                ' out-of-range value raises an exception to the caller. i1 goes in and out through
                ' w4, while w5 and w6 start at 0 and come back as i2 and i3.
                Dim b As Byte = CByte(CInt(s))
                Try
                    Dim w4, w5, w6 As UShort
                    w4 = CType(i1, UShort)
                    rc = eac_IoUtility(quale, b, w4, w5, w6)
                    i1 = w4
                    i2 = w5
                    i3 = w6
                Catch ex As Exception
                    rc = Err.Number()
                    gstrDbgLog = "EX! eac_IoUtility(" & quale.ToString & ") Error " & Err.Number & vbCrLf & Err.Description
                    io_DebugString(gstrDbgLog, True)
                    MessageBox.Show(gstrDbgLog)
                End Try

            Case IOUTILITY.OUTIODIG
                ' i1 and i2 are converted before the Try, so a value outside 0 to 65535, including
                ' the default -1, throws to the caller. The fourth slot is fixed at 1 and nothing
                ' is copied back.
                Dim u1, u2 As UShort
                u1 = CType(i1, UShort)
                u2 = CType(i2, UShort)
                Try
                    Dim bb As Byte
                    bb = 1
                    Dim w4 As UShort
                    w4 = 1
                    rc = eac_IoUtility(quale, bb, u1, u2, w4)
                Catch ex As Exception
                    rc = Err.Number()
                    gstrDbgLog = "EX! eac_IoUtility(" & quale.ToString & ") Error " & Err.Number & vbCrLf & Err.Description
                    io_DebugString(gstrDbgLog, True)
                    MessageBox.Show(gstrDbgLog)
                End Try

            ' Every slot is preset to 1 and none is read back; the caller gets only rc.
            Case IOUTILITY.GETALLIODIG
                Try
                    Dim bb As Byte
                    Dim w4, w5, w6 As UShort
                    bb = 1
                    w4 = 1
                    w5 = 1
                    w6 = 1
                    rc = eac_IoUtility(quale, bb, w4, w5, w6)
                Catch ex As Exception
                    rc = Err.Number()
                    gstrDbgLog = "EX! eac_IoUtility(" & quale.ToString & ") Error " & Err.Number & vbCrLf & Err.Description
                    io_DebugString(gstrDbgLog, True)
                    MessageBox.Show(gstrDbgLog)
                End Try

            ' bb starts at 0, and the byte the library leaves there comes back as decimal text: a
            ' byte of 7 gives s = "7". i1 to i3 are not touched.
            Case IOUTILITY.GETVERSION
                Try
                    Dim bb As Byte
                    Dim w4, w5, w6 As UShort
                    s = ""
                    w4 = 1
                    w5 = 1
                    w6 = 1
                    rc = eac_IoUtility(quale, bb, w4, w5, w6)
                    s = CType(bb, String)
                Catch ex As Exception
                    rc = Err.Number()
                    gstrDbgLog = "EX! eac_IoUtility(" & quale.ToString & ") Error " & Err.Number & vbCrLf & Err.Description
                    io_DebugString(gstrDbgLog, True)
                    MessageBox.Show(gstrDbgLog)
                End Try
            Case IOUTILITY.HSTSsReadDevice
                Try
                    Dim bb As Byte
                    Dim w4, w5, w6 As UShort
                    bb = 1
                    ' The command number HSTSsReadDevice (73) is also passed to io_GetString as
                    ' its selector, and Trim removes the padding from that call's 251-space buffer
                    ' at both ends.
                    rc = eac_IoUtility(quale, bb, w4, w5, w6)
                    ' The device description is then read back as text.
                    s = io_GetString(quale, s).Trim()
                Catch ex As Exception
                    rc = Err.Number()
                    gstrDbgLog = "EX! eac_IoUtility(" & quale.ToString & ") Error " & Err.Number & vbCrLf & Err.Description
                    io_DebugString(gstrDbgLog, True)
                    MessageBox.Show(gstrDbgLog)
                End Try
            ' i1 and i2 travel in the second and third slots and both are copied back.
            ' READEEPROM_DP and PROGRAM_POWER_BOARD_START use the same packing, so only the
            ' command number differs between them.
            Case IOUTILITY.WRITEEEPROM_DP
                Try
                    Dim bb As Byte
                    Dim w4, w5, w6 As UShort
                    bb = 1
                    w4 = CType(i1, UShort)
                    w5 = CType(i2, UShort)
                    w6 = 1

                    rc = eac_IoUtility(quale, bb, w4, w5, w6)
                    i2 = w5
                    i1 = w4
                Catch ex As Exception
                    rc = Err.Number()
                    gstrDbgLog = "EX! eac_IoUtility(" & quale.ToString & ") Error " & Err.Number & vbCrLf & Err.Description
                    io_DebugString(gstrDbgLog, True)
                    MessageBox.Show(gstrDbgLog)
                End Try
            ' i1 and i2 must fit 0 to 65535. The conversion runs inside the Try, so an
            ' out-of-range value comes back as an Err number and the library is not called.
            Case IOUTILITY.READEEPROM_DP
                Try
                    Dim bb As Byte
                    Dim w4, w5, w6 As UShort
                    bb = 1
                    w4 = CType(i1, UShort)
                    w5 = CType(i2, UShort)
                    w6 = 1

                    rc = eac_IoUtility(quale, bb, w4, w5, w6)
                    i2 = w5
                    i1 = w4
                Catch ex As Exception
                    rc = Err.Number()
                    gstrDbgLog = "EX! eac_IoUtility(" & quale.ToString & ") Error " & Err.Number & vbCrLf & Err.Description
                    io_DebugString(gstrDbgLog, True)
                    MessageBox.Show(gstrDbgLog)
                End Try

            ' Same in/out packing, so the caller sees in i1 and i2 whatever values the library
            ' left in those slots.
            Case IOUTILITY.PROGRAM_POWER_BOARD_START
                Try
                    Dim bb As Byte
                    Dim w4, w5, w6 As UShort
                    bb = 1
                    w4 = CType(i1, UShort)
                    w5 = CType(i2, UShort)
                    w6 = 1

                    rc = eac_IoUtility(quale, bb, w4, w5, w6)
                    i2 = w5
                    i1 = w4
                Catch ex As Exception
                    rc = Err.Number()
                    gstrDbgLog = "EX! eac_IoUtility(" & quale.ToString & ") Error " & Err.Number & vbCrLf & Err.Description
                    io_DebugString(gstrDbgLog, True)
                    MessageBox.Show(gstrDbgLog)
                End Try

            ' Besides i1 and i2 in and out, the byte and fourth slot carry results. bb is read as
            ' a character code and parsed, so a byte of 0x35 (the digit 5) sets i3 to 5, and
            ' uiperc comes back as decimal text in s. A byte that is not a digit character makes
            ' the Integer conversion throw, which the Catch turns into an Err number.
            Case IOUTILITY.PROGRAM_POWER_BOARD_LOOP
                Try
                    Dim bb As Byte
                    Dim w4, w5 As UShort
                    s = ""
                    w4 = CType(i1, UShort)
                    w5 = CType(i2, UShort)
                    Dim uiperc As UShort = 0
                    rc = eac_IoUtility(quale, bb, w4, w5, uiperc)
                    i2 = w5
                    i1 = w4
                    i3 = CType(Chr(bb).ToString, Integer)
                    s = uiperc.ToString
                Catch ex As Exception
                    rc = Err.Number()
                    gstrDbgLog = "EX! eac_IoUtility(" & quale.ToString & ") Error " & Err.Number & vbCrLf & Err.Description
                    io_DebugString(gstrDbgLog, True)
                    MessageBox.Show(gstrDbgLog)
                End Try

            ' i1 goes in the second slot and is copied back after the call; the other slots are
            ' fixed at 1.
            Case IOUTILITY.RI_CONNECT
                Try
                    Dim bb As Byte
                    Dim w4, w5, w6 As UShort
                    bb = 1
                    w4 = CType(i1, UShort)
                    w5 = 1
                    w6 = 1

                    eac_IoUtility(quale, bb, w4, w5, w6)
                    i1 = w4
                Catch ex As Exception
                    rc = Err.Number()
                    gstrDbgLog = "EX! eac_IoUtility(" & quale.ToString & ") Error " & Err.Number & vbCrLf & Err.Description
                    io_DebugString(gstrDbgLog, True)
                    MessageBox.Show(gstrDbgLog)
                End Try

            ' No data moves in either direction; every slot is 1.
            Case IOUTILITY.RI_DISCONNECT
                Try
                    Dim bb As Byte
                    Dim w4, w5, w6 As UShort
                    bb = 1
                    w4 = 1
                    w5 = 1
                    w6 = 1

                    rc = eac_IoUtility(quale, bb, w4, w5, w6)
                Catch ex As Exception
                    rc = Err.Number()
                    gstrDbgLog = "EX! eac_IoUtility(" & quale.ToString & ") Error " & Err.Number & vbCrLf & Err.Description
                    io_DebugString(gstrDbgLog, True)
                    MessageBox.Show(gstrDbgLog)
                End Try

            Case IOUTILITY.RI_COMMAND
                ' mystring has upper bound 100, so it holds 101 bytes, and passing its first
                ' element by reference gives the library the start of that buffer. i1, i2 and i3
                ' go in through w1, w2 and w4 and are copied back from them. Afterwards i3 is the
                ' number of bytes decoded as ASCII: i3 = 12 turns the first 12 bytes into s. An i3
                ' above 101 makes GetString throw, which the Catch handles.
                Dim mystring(100) As Byte
                Try
                    Dim w4 As UShort
                    w1 = CType(i1, UShort)
                    w2 = CType(i2, UShort)
                    w4 = CType(i3, UShort)
                    eac_IoUtility(quale, mystring(0), w1, w2, w4)
                    i3 = w4
                    i2 = w2
                    i1 = w1
                    s = System.Text.Encoding.ASCII.GetString(mystring, 0, i3) 'ok 11.06.2012
                Catch ex As Exception
                    rc = Err.Number()
                    gstrDbgLog = "EX! eac_IoUtility(" & quale.ToString & ") Error " & Err.Number & vbCrLf & Err.Description
                    io_DebugString(gstrDbgLog, True)
                    MessageBox.Show(gstrDbgLog)
                End Try

            ' i1 goes in and out through the second slot; the byte and the other two slots are
            ' fixed at 1.
            Case IOUTILITY.RI_GETRIERROR
                Try
                    Dim bb As Byte
                    Dim w4, w5, w6 As UShort
                    bb = 1
                    w4 = CType(i1, UShort)
                    w5 = 1
                    w6 = 1
                    rc = eac_IoUtility(quale, bb, w4, w5, w6)
                    i1 = w4
                Catch ex As Exception
                    rc = Err.Number()
                    gstrDbgLog = "EX! eac_IoUtility(" & quale.ToString & ") Error " & Err.Number & vbCrLf & Err.Description
                    io_DebugString(gstrDbgLog, True)
                    MessageBox.Show(gstrDbgLog)
                End Try

            ' i1 is sent in the second slot, and whatever the slot holds after the call is
            ' returned in i1.
            Case IOUTILITY.READADC
                Try
                    Dim bb As Byte
                    Dim w4, w5, w6 As UShort
                    bb = 1
                    w4 = CType(i1, UShort)
                    w5 = 1
                    w6 = 1

                    rc = eac_IoUtility(quale, bb, w4, w5, w6)
                    i1 = w4
                Catch ex As Exception
                    rc = Err.Number()
                    gstrDbgLog = "EX! eac_IoUtility(" & quale.ToString & ") Error " & Err.Number & vbCrLf & Err.Description
                    io_DebugString(gstrDbgLog, True)
                    MessageBox.Show(gstrDbgLog)
                End Try

            ' i1 and i2 are sent and read back through the second and third slots, with the fourth
            ' fixed at 1.
            Case IOUTILITY.RI_SETTYPE
                Try
                    Dim bb As Byte
                    Dim w4, w5, w6 As UShort
                    bb = 1
                    w4 = CType(i1, UShort)
                    w5 = CType(i2, UShort)
                    w6 = 1

                    rc = eac_IoUtility(quale, bb, w4, w5, w6)
                    i2 = w5
                    i1 = w4
                Catch ex As Exception
                    rc = Err.Number()
                    gstrDbgLog = "EX! eac_IoUtility(" & quale.ToString & ") Error " & Err.Number & vbCrLf & Err.Description
                    io_DebugString(gstrDbgLog, True)
                    MessageBox.Show(gstrDbgLog)
                End Try

        End Select
        Return rc
    End Function

    ''' <summary>
    ''' Takes a message and a disk flag, but its body is empty, so calling it does nothing. The
    ''' latest wrapper message can only be read from gstrDbgLog.
    ''' </summary>
    Public Sub io_DebugString(ByVal str As String, Optional ByVal blnWriteDisk As Boolean = False)

    End Sub

    ''' <summary>
    ''' Runs on each 200 ms tick of tmrBeep and advances a counter kept between ticks. Ticks 0, 3
    ''' and 5 turn the buzzer on and ticks 1, 2, 4 and 6 turn it off, giving three 200 ms beeps
    ''' separated by gaps of 400 ms and 200 ms. On tick 6, Case Else stops the timer and sets the
    ''' counter to 255.
    ''' </summary>
    Private Sub TimerEventBeep(ByVal myObject As Object, ByVal myEventArgs As EventArgs)
        Static ucount As Byte = 0
        Select Case ucount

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
                ucount = 255
                tmrBeep.Enabled = False
        End Select
        ' At this point a value above 5 can only be the 255 set by Case Else, so the counter
        ' returns to 0 exactly when the sequence ends, ready for the next io_AlarmBeep. Otherwise
        ' it advances by one.
        If ucount > 5 Then
            ucount = 0
        Else
            ucount += 1
        End If
    End Sub


    ''' <summary>
    ''' A Windows Forms timer raises Tick through the message loop of the thread that runs it, so
    ''' TimerEventBeep runs on that UI thread and only while its loop is pumping.
    ''' </summary>
    Private tmrBeep As New System.Windows.Forms.Timer

    ''' <summary>
    ''' Starts the three-beep sequence without blocking the caller. The Tick handler is attached
    ''' only on the first call, because attaching it again would run TimerEventBeep once per
    ''' attachment on every tick. A call made while the timer is running returns without restarting
    ''' the sequence.
    ''' </summary>
    Public Sub io_AlarmBeep()
        Static blnFase1 As Boolean = True

        If blnFase1 Then
            blnFase1 = False
            AddHandler tmrBeep.Tick, AddressOf TimerEventBeep
        End If
        If tmrBeep.Enabled = True Then Exit Sub
        tmrBeep.Interval = 200
        tmrBeep.Enabled = True

    End Sub
    Public gintTUVflag As Integer = -1

    ''' <summary>
    ''' Returns the library's Boolean, or False after an exception, which is also logged and shown
    ''' in a message box.
    ''' </summary>
    Public Function io_IniWriteValueString(strFile As String, strSection As String, strKey As String, strValue As String) As Boolean
        Dim blnRet As Boolean = True
        Try
            blnRet = eac_IniWriteValueString(strFile, strSection, strKey, strValue)
        Catch ex As Exception
            Dim rc As Integer
            rc = Err.Number()
            gstrDbgLog = "EX! eac_IniWriteValueString() Error " & Err.Number & vbCrLf & Err.Description
            io_DebugString(gstrDbgLog, True)
            MessageBox.Show(gstrDbgLog)
            blnRet = False
        End Try
        Return blnRet
    End Function

    ''' <summary>
    ''' The return value is always the trimmed buffer, whatever sret holds. Trailing NULs are
    ''' removed first and then trailing spaces, so a buffer the library never wrote to (251 spaces)
    ''' comes back as an empty string, and so does a lookup that threw.
    ''' </summary>
    Public Function io_IniGetValueString(strFile As String, strSection As String, strKey As String) As String
        Dim sret As Boolean
        Dim strTemp As String = New String(" "c, 251)
        Dim strret As String = ""
        Try
            sret = eac_IniGetValueString(strFile, strSection, strKey, strTemp)
        Catch ex As Exception
            Dim rc As Integer
            rc = Err.Number()
            gstrDbgLog = "EX! eac_IniGetValueString() Error " & Err.Number & vbCrLf & Err.Description
            io_DebugString(gstrDbgLog, True)
            MessageBox.Show(gstrDbgLog)
        End Try
        strTemp = strTemp.TrimEnd(ControlChars.NullChar).TrimEnd(" "c)
        strret = strTemp
        Return strret
    End Function

    Public Function io_getVersionPowerBoard() As String
        Dim strversion As String
        Dim u8version(4) As Byte
        Dim retstring As String = "0"

        Try
            If getPowerBoardVersion(u8version) = True Then
                strversion = System.Text.Encoding.ASCII.GetString(u8version, 0, 4)
                If IsNumeric(strversion) Then
                    retstring = Mid(strversion, 1, 1) & "." & Mid(strversion, 2, 1) & "." & Mid(strversion, 3, 1) & "." & Mid(strversion, 4, 1)
                End If
            End If
        Catch ex As Exception
            retstring = "0.0"
        End Try

        Return retstring
    End Function

    ''' <summary>
    ''' Plays a blocking end-of-procedure signal on the calling thread. The notification light is
    ''' switched on and not switched off here. Then come two 300 ms beeps, each followed by 600 ms
    ''' of silence, and a final 1400 ms beep: 3.2 s of sleeping in total, during which that thread
    ''' handles no window messages.
    ''' </summary>
    Public Sub io_ProcEndBeep()
        ' Set before anything else, so the flag is already True while the beeps play.
        ProcEndBeepJustPerformed = True

        ' Lets pending window messages, such as repaints, run before the thread starts sleeping.
        Application.DoEvents()
        io_IoUtility(IOUTILITY.LIGHTNOTIFON)
        io_IoUtility(IOUTILITY.BUZZERON)
        Thread.Sleep(300)
        io_IoUtility(IOUTILITY.BUZZEROFF)
        Thread.Sleep(600)

        io_IoUtility(IOUTILITY.BUZZERON)
        Thread.Sleep(300)
        io_IoUtility(IOUTILITY.BUZZEROFF)
        Thread.Sleep(600)

        io_IoUtility(IOUTILITY.BUZZERON)
        Thread.Sleep(1400)
        io_IoUtility(IOUTILITY.BUZZEROFF)
        ' Processes the input and paint messages that queued up during the 3.2 s of sleeping.
        Application.DoEvents()
    End Sub

End Module

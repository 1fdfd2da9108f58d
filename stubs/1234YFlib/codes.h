/* Codes that the station's I/O board library (1234YFlib.dll stand-in) exchanges with the programs: the
 * values of the VB enums in 001_R1234YFapp/src/modIo.vb, names kept as <ENUM>_<member> (a leading '_' of
 * the VB name dropped, 'Ù' written 'U'), including the members the VB side added where the first commit
 * lacked them (CODES.md, CODES-screens.md beside this file). */
#ifndef YF_CODES_H
#define YF_CODES_H

/* ---- modIo.vb enums ---- */
enum IOPROC {
    IOPROC_IDLE = 0,
    IOPROC_SERVICE = 1,
    IOPROC_STANDBY = 2,
    IOPROC_RECUPERO = 3,
    IOPROC_TARATURE = 4,
    IOPROC_SCARICOOLIO = 5,
    IOPROC_AIRPURGE = 6,
    IOPROC_VACUUM = 7,
    IOPROC_CHARGE = 8,
    IOPROC_REPLACEFILTER = 9,
    IOPROC_TANKREFILL = 10,
    IOPROC_FLUSH = 11,
    IOPROC_TARATUREVELOCI = 12,
    IOPROC_CHANGEVACUUMOIL = 13,
    IOPROC_TESTPRESSIONI = 14,
    IOPROC_SCARICOOLIOMANUALE = 15,
    IOPROC_TESTELIO = 16,
    IOPROC_AUTOMATIC = 17,
    IOPROC_TARATURETEMPERATURA = 18,
    IOPROC_TESTIN = 19,
    IOPROC_COLLAUDO = 20,
    IOPROC_TANKFILL = 21,
    IOPROC_SETTANK_TARE = 22,
    IOPROC_CAL_UL = 23,
    IOPROC_PRECAHRGEVACUUM = 24,
    IOPROC_PRECAHRGEPRESSURE = 25,
    IOPROC_VENT_UNIT = 26,
    IOPROC_HP_PRESSURE_TEST = 27,
    IOPROC_CALIBRATION_CHECK = 28,
    IOPROC_SERVICE_VACUUM = 29,
    IOPROC_SERVICE_LEAK_TEST = 30,
    IOPROC_TESTELIOUSA = 31,
    IOPROC_HOSEFLUSH = 32,
    IOPROC_TARATURARPM = 33,
    IOPROC_TUVPOWERONLEAKTEST = 34,
    IOPROC_TUVFILTERLEAKCHECK = 35,
    IOPROC_TUVPRESSUREDECAYLEAKCHECK = 36,
    IOPROC_VDAPRESSURETEST = 37,
    IOPROC_OILINJECTTEST = 38,
    IOPROC_STARTUPHOSECLEARING = 39,
    IOPROC_INTROCHECK = 40,
    IOPROC_last = 41,
};
enum IOMSG {
    IOMSG_none = 0,
    IOMSG_ADCVALUECHANGED = 1,
    IOMSG_DATVALUECHANGED = 2,
    IOMSG_IDLE = 3,
    IOMSG_ORARIO1SEC = 4,
    IOMSG_INTERVALTIME = 5,
    IOMSG_PROCEDURESTART = 6,
    IOMSG_FASE_START = 7,
    IOMSG_PROCEDURECOMPLETE = 8,
    IOMSG_ERROR = 9,
    IOMSG_WARNING = 10,
    IOMSG_last = 11,
    IOMSG_NONE = 0,
    IOMSG_FASE_STOP = 12,
    IOMSG_EXITPAG_SCAN = 13,
    IOMSG_SCANCHANGED = 14,
    IOMSG_MARPOSS_START = 92,
    IOMSG_MARPOSS_STOP = 93,
    IOMSG_DXPSERVICE = 95,
    IOMSG_DXPRECOVERY = 96,
    IOMSG_DXPEVAC = 97,
    IOMSG_DXPFLUSHING = 98,
    IOMSG_DXPEMPTY = 99,
};
enum ADCVAL {
    ADCVAL_B1_REFRIGERANTE = 0,
    ADCVAL_B2_OLIOIN = 1,
    ADCVAL_B4_TRACCIANTE = 2,
    ADCVAL_B3_OLIOOUT = 3,
    ADCVAL_P3_BOMBOLA = 4,
    ADCVAL_P2_SEPARATORE = 5,
    ADCVAL_P4_HP = 6,
    ADCVAL_P1_LP = 7,
    ADCVAL_T1_AMBIENT = 8,
    ADCVAL_H_HUMIDITY = 9,
    ADCVAL_T3_BOMBOLA = 10,
    ADCVAL_P5_VACUUM = 11,
    ADCVAL_B5_OLIOIN2 = 12,
    ADCVAL_last = 13,
    ADCVAL_none = -1,
    ADCVAL_HUMIDITY = 9,
    ADCVAL_TEMPERATURE = 8,
    ADCVAL_P203_PRESS_BP = 7,
    ADCVAL_UDM_ref = 5,
    ADCVAL_MONITOR_ENVTEMP = 12,
    ADCVAL_UTENTE_OK = 1,
    ADCVAL_UTENTE_ESC = 2,
};
enum DATVAL {
    DATVAL_VALORE1 = 0,
    DATVAL_VALORE2 = 1,
    DATVAL_VALORE3 = 2,
    DATVAL_VALORE4 = 3,
    DATVAL_VALORE5 = 4,
    DATVAL_VALORE6 = 5,
    DATVAL_VALORE7 = 6,
    DATVAL_VALORE8 = 7,
    DATVAL_VALORE9 = 8,
    DATVAL_VALORE10 = 9,
    DATVAL_VALORE11 = 10,
    DATVAL_last = 11,
    DATVAL_REC_FREON = 0,
    DATVAL_REC_TIMEVUOTO = 1,
    DATVAL_PRESSIONE = 2,
    DATVAL_PESOCARICATO = 0,
    DATVAL_PSA_JOULE = 1,
    DATVAL_PESORICARICA = 0,
    DATVAL_FLAGDYE = 12,
    DATVAL_FLAGOILINJECTION = 13,
    DATVAL_FLAGOILOUT = 14,
    DATVAL_FLAGOILIN2 = 15,
    DATVAL_FLAGMANUAL_MODE = 16,
    DATVAL_FLAGSEPARATOR = 17,
    DATVAL_FLAGREFRIGERANTTYPE = 18,
    DATVAL_FLAGSAEENABLE = 19,
    DATVAL_DEBUG_MODE_PROC = 20,
    DATVAL_FLAGTUVMODE = 21,
    DATVAL_FLAGTUVPARAM = 22,
    DATVAL_FLAGGAS_ANALYSER = 23,
    DATVAL_FLAGEXTERNALGASANALISYS = 24,
    DATVAL_FLAGOIL_TYPE = 25,
    DATVAL_FLAGVDACHARGETEST = 26,
    DATVAL_FLAGVINMODULEENABLE = 27,
    DATVAL_SOFTWARE_MODULE_ENABLE = 28,
    DATVAL_WARRANTYCODE = 29,
    DATVAL_FLAGLANCONFIG = 30,
    DATVAL_FLAGUSAFEATURES = 31,
    DATVAL_FLAGBTFUNCTIONENABLE = 32,
    DATVAL_FLAGBTMENUENABLE = 33,  /* VB: FLAGBTMENÙENABLE */
    DATVAL_FLAGWIFIMENUENABLE = 34,  /* VB: FLAGWIFIMENÙENABLE */
    DATVAL_FLAGCOREFUNCTION = 35,
    DATVAL_CODE_REFERENCEID = 36,
    DATVAL_FLAGCHARGEMAX15BAR = 37,
    DATVAL_FLAGTANKDEAD_SPACE = 38,
    DATVAL_FLAGUNITCONFIGURATION = 39,
    DATVAL_FLAGCHARGEFINISHENABLE = 40,
    DATVAL_FLAGSAEREFRIGERANTINDENTIFIER = 41,
    DATVAL_PIN_COUNTER = 42,
    DATVAL_NOT_USED_TARAINT = 43,
    DATVAL_STSFEAL_TARA0 = 44,
    DATVAL_SHF_REF_TARA = 45,
    DATVAL_DIGITAL_TARA_DT = 46,
};
enum TYPEDATA {
    TYPEDATA_VALUE = 0,
    TYPEDATA_ADCVAL = 1,
    TYPEDATA_VALUEDEF = 2,
    TYPEDATA_last = 3,
    TYPEDATA_SYSTEM = 4,
    TYPEDATA_USERDEFINITED = 5,
    TYPEDATA_UNIT = 6,
    TYPEDATA_P00 = 7,
};
enum IOUTILITY {
    IOUTILITY_BUZZEROFF = 0,
    IOUTILITY_LIGHTNOTIFOFF = 1,
    IOUTILITY_BUZZERON = 2,
    IOUTILITY_LIGHTNOTIFON = 3,
    IOUTILITY_LCDOFF = 4,
    IOUTILITY_LCDON = 5,
    IOUTILITY_GETDATE = 6,
    IOUTILITY_GETTIME = 7,
    IOUTILITY_SETDATE = 8,
    IOUTILITY_SETTIME = 9,
    IOUTILITY_ADCCALIBRATION = 10,
    IOUTILITY_OUTIODIG = 11,
    IOUTILITY_GETALLIODIG = 12,
    IOUTILITY_GETVERSION = 13,
    IOUTILITY_KEYBUZZER = 14,
    IOUTILITY_BACKLIGHTSET = 15,
    IOUTILITY_BACKLIGHTGET = 16,
    IOUTILITY_READEEPROM_DP = 17,
    IOUTILITY_WRITEEEPROM_DP = 18,
    IOUTILITY_PROGRAM_POWER_BOARD_START = 19,
    IOUTILITY_PROGRAM_POWER_BOARD_LOOP = 20,
    IOUTILITY_RI_CONNECT = 21,
    IOUTILITY_RI_DISCONNECT = 22,
    IOUTILITY_RI_COMMAND = 23,
    IOUTILITY_RI_GETRIERROR = 24,
    IOUTILITY_READADC = 25,
    IOUTILITY_RI_SETTYPE = 26,
    IOUTILITY_ADC_READ = 27,
    IOUTILITY_APRI_TERMINALI = 28,
    IOUTILITY_RESETTERMINALI = 29,
    IOUTILITY_SET = 30,
    IOUTILITY_COMMAND = 31,
    IOUTILITY_CPUMODE = 32,
    IOUTILITY_DEVICEVERSION = 33,
    IOUTILITY_DIGITAL_POT = 34,
    IOUTILITY_TARATURA_DIGITAL_POT = 35,
    IOUTILITY_KEYPAD_SHOW = 36,
    IOUTILITY_KEYPAD_HIDE = 37,
    IOUTILITY_LIGHT_ON = 38,
    IOUTILITY_LIGHT_OFF = 39,
    IOUTILITY_LCD_BACKLIGHT_SETUP = 40,
    IOUTILITY_BS_BACKLIGHT = 41,
    IOUTILITY_RI_DPN = 42,
    IOUTILITY_RI_MISC = 43,
    IOUTILITY_RI_QUANTITY = 44,
    IOUTILITY_RI_SYSTEM = 45,
    IOUTILITY_TOGGLE_CTL = 46,
    IOUTILITY_VALVE_CLOSE = 47,
    IOUTILITY_VALVOLA_H = 48,
    IOUTILITY_VALVOLA_L = 49,
    IOUTILITY_alarmBeep = 50,
    IOUTILITY_alarmReset = 51,
    IOUTILITY_alarmStart = 52,
    IOUTILITY_doWriteDig = 53,
    IOUTILITY_IOSETDIGOUT = 54,
    IOUTILITY_MEM_MSGBOXALARM = 55,
    IOUTILITY_Print_Kill = 56,
    IOUTILITY_UserEnd = 57,
    IOUTILITY_shutdown = 58,
    IOUTILITY_CHANGE_POWER_BOARD = 59,
    IOUTILITY_DISABLE_FILTER = 60,
};
enum IONOTIFY {
    IONOTIFY_KEYB = 1,
    IONOTIFY_IODIG = 2,
    IONOTIFY_USER = 3,
    IONOTIFY_WRITEFILE = 4,
    IONOTIFY_last = 5,
};
enum IOTODLL {
    IOTODLL_AD_USER = 0,
    IOTODLL_AD_FLOATVALUE1 = 1,
    IOTODLL_AD_FLOATVALUE2 = 2,
    IOTODLL_AD_FLOATVALUE3 = 3,
    IOTODLL_AD_FLOATVALUE4 = 4,
    IOTODLL_last = 5,
    IOTODLL_AD_LP = 6,
    IOTODLL_ADJ_FILTER = 7,
    IOTODLL_LIFE_STOREPURGE = 8,
};
enum PCID {
    PCID_NONE = 0,
    PCID_OK = 1,
    PCID_ABORT = 2,
    PCID_ABORT_HP = 3,
    PCID_ABORT_TANK_FULL = 4,
    PCID_ABORT_AIR_FLOW = 5,
    PCID_ABORT_SCALE_ERROR = 6,
    PCID_ABORT_ADC_ERROR = 7,
    PCID_ABORT_POWER_BOARD_ERROR = 8,
    PCID_ABORT_RI_ERROR = 9,
    PCID_ABORT_SN_ERROR = 10,
    PCID_ABORT_TUVPRESSURELEAK_ERROR = 11,
    PCID_last = 12,
};
enum IOPRM {
    IOPRM_SERVICE_SERVICE = 0,
    IOPRM_SERVICE_INSTALL = 1,
    IOPRM_SERVICE_STARTUP = 2,
    IOPRM_SERVICE_AIRPURGE = 3,
    IOPRM_SERVICE_TESTOUT = 4,
};
enum RICommands {
    RICommands_1234YFRI_NO_COMMAND = -1,
    RICommands_1234YFRI_SYSTEM_CHECK_COMMAND = 0,
    RICommands_1234YFRI_FILTER_WAS_REPLACED_COMMAND = 1,
    RICommands_1234YFRI_CALIBRATE_NOW_COMMAND = 2,
    RICommands_1234YFRI_ANALYZE_SAMPLE_COMMAND = 3,
    RICommands_1234YFRI_REQUEST_LAST_5_TESTS_COMMAND = 4,
    RICommands_1234YFRI_GET_DEVICE_NAME_COMMAND = 5,
    RICommands_1234YFRI_GET_SW_REVISION_COMMAND = 6,
    RICommands_1234YFRI_GET_SERIAL_NUMBER_COMMAND = 7,
    RICommands_1234YFRI_ACK_O2_SENSOR_WARNING = 8,
    RICommands_1234YFRI_LAST_COMMAND = 9,
};
enum RICommandsResponse {
    RICommandsResponse_1234YFRI_ERROR_RESPONSE = -1,
    RICommandsResponse_1234YFRI_UNKNOWN_RESPONSE = 0,
    RICommandsResponse_1234YFRI_SYSTEM_OK_RESPONSE = 1,
    RICommandsResponse_1234YFRI_REQUEST_CALIBRATION_RESPONSE = 2,
    RICommandsResponse_1234YFRI_IN_TANK_PURGE_MODE_RESPONSE = 3,
    RICommandsResponse_1234YFRI_REPLACE_FILTER_RESPONSE = 4,
    RICommandsResponse_1234YFRI_RESET_THE_FILTER_RESPONSE = 5,
    RICommandsResponse_1234YFRI_CALIBRATION_RESPONSE = 6,
    RICommandsResponse_1234YFRI_SAMPLE_ANALISYS_RESPONSE = 7,
    RICommandsResponse_1234YFRI_STATUS_AND_TEST_NUMBER_RESPONSE = 8,
    RICommandsResponse_1234YFRI_ACKNOWLEDGE_RESPONSE = 9,
    RICommandsResponse_1234YFRI_NOT_ACKNOWLEDGE_RESPONSE = 10,
    RICommandsResponse_1234YFRI_LAST_5_TESTS_RESPONSE = 11,
    RICommandsResponse_1234YFRI_DEVICE_NAME_RESPONSE = 12,
    RICommandsResponse_1234YFRI_SOFTWARE_VERSION_RESPONSE = 13,
    RICommandsResponse_1234YFRI_SERIAL_NUMBER_RESPONSE = 14,
    RICommandsResponse_1234YFRI_REPLACE_O2SENSOR_RESPONSE = 15,
};
enum RefrigerantDataItemIndices {
    RefrigerantDataItemIndices_R1234YF = 0,
    RefrigerantDataItemIndices_R134a = 1,
    RefrigerantDataItemIndices_R152a_HC = 2,
    RefrigerantDataItemIndices_R22 = 3,
    RefrigerantDataItemIndices_Other = 4,
    RefrigerantDataItemIndices_Air = 5,
    RefrigerantDataItemIndices_last = 6,
};
/* IOSETUPVAL member names, in enum order: the keys of R1234YF_values.ini (TYPEDATA.VALUE quale). */
static const char *const IOSETUPVAL_NAMES[] = {
    "fCompressorRunTime", "fVacuumRunTime", "fVacuumOilTime", "fFilterWeight", "fTankTare", "fOilInTare",
    "fOilOutTare", "fDyeTare", "fChargedOil", "fChargedRefr", "fChargedDye", "fTimeVacuum", "fTimeMaxOil",
    "fTimeLeakTest", "fDrainOil_OilOut_min", "fDrainOil_OilOut_max", "fCharge_OilIn_min", "fCharge_Dye_min",
    "fFlush_Charge_Refr", "fAdjustFill", "fPumpCapacity", "fTankCapacity", "cHoseCompValue",
    "cHoseCompValue2", "bNoLoadCellOilOut", "bNoLoadCellDye", "bNoLoadCellOilIn", "bNoLoadCellOilIn2",
    "fRefrigerant_Recovered", "fRefrigerant_Filtered", "fRefrigerant_Charged", "fRefrigerant_Replenished",
    "bEnablePreCharge", "fMinRpmAirFlow", "bViewSeparator", "bManualOilDye", "bSAE", "bRefrigerantType",
    "fPreChargePercent", "bDebugModeProc", "bAirPurgeEnable", "fOffsetRPMAirFlow", "bTUVmode", "fTUVflag",
    "fPercSaturatedPress", "bGasAnalyser", "fOffsetPressISV", "fTankFillAmount", "bOilType", "fOilIn2Tare",
    "bGasAnalyserExternal", "fTimeLeakTest_VDA", "fTimeVacuum_VDA", "fMinRpmAirFlow_VDA", "fAdjustFill_VDA",
    "fTimeMaxOil_VDA", "fOffsetInjectOil", "bExitAirPurgeRecovery", "fChargeLimitAccumPressure",
    "bVacuumSensorPresent", "cHoseCompValue3", "fVDAExitAirPurgeRecoveryThreshold", "fMinChargePulse",
    "fTUVDecayFailPressure", "fTUVDateDecayTestPressure", "fChargeAmountRefrigerantPulse",
    "bEnableTUVPressureDecayTest", "fTUVTankPressDecayTestPressure", "fTimeMSPulseEndCharge",
    "outlierthreshold", "maximumoutliers", "fChargePulseSamplingTime", "bEnableHoseCompensationCurve",
    "fChargeAmountRefrigerantPulse900", "fLastPulseWeightValue", "cHoseCompValue4", "cHoseCompValue5",
    "fFastChargeSamplingTime", "fTUVDecayTestPressureWeightLimit", "bEnableVDAChargeTest",
    "bEnableVDATestBottle", "fCalibrationSamplingTime", "bSDMemoryLOGDLLCharge", "bSDMemoryLOGDLLRecovery",
    "bSDMemoryLOGDLLCalibration", "bSDMemoryLOGDLLFAN", "bSDMemoryLOGDLLADC", "bSDMemoryLOGDLLSampling",
    "bSDMemoryLOGVB", "fVacuumMinutesAfterVDAPreCharge", "bHPTransducer", "bSkipTUVPressureDecayLeakTest",
    "fTUVPressDecayTestMsOpenTankLiquid", "fTUVPressDecayTestLPMinPressLevel",
    "fTUVPressDecayTestTimeCheckSep", "fTUVPressDecayClearingPressureThreshold",
    "fTUVChargePulseSamplingTime", "bAirFlowEnable", "bRecoveryPressureRiseTestEnable",
    "fUlCalibrationWeight", "bEnableLeakTest_VDA", "cHoseCompValue6", "cHoseCompValue7",
    "fFlushVacuumTime_VDA", "bLANConfigEnable", "fUnitConfiguration", "fPrechargeTimeStep",
    "fIsvConditioningTimeStep", "fVacuumCountdownStartValue", "fAmountRefrigerantPrecharge_VDA",
    "fAmountRefrigerantPrechargeFlush_VDA", "fVacuumTimeMinFlush", "fVacuumTimeoutCountdown",
    "fTimeLeakTestDefault", "bBTEnable", "bBTmenu", "cHoseCompValue8", "cHoseCompValue9", "cHScompslope1",
    "cBScompslope2", "fAnalyzerTimeAnalize", "fAnalyzerTimeAnalizeTimeout", "fTankDeadSpace",
    "bVinModuleEnable", "bStoreDataEnable", "bWarrantyCodeEnable", "bWIFIMenu", "bChargeFinishEnable",
    "bSAERefrigerantIdentifier", "bEndOfChargeWithHoseEqualize", "bChargeMax15Bar", "bCOREMenu", "cRefId",
    "bAsanetFile",
};
#define IOSETUPVAL_COUNT 134

/* wMain.vb: parameter of IOPROC.SERVICE for the start-up sensor test, and the warning codes (low 16 bits of
 * IOMSG._WARNING) of that test and of remote (IXTEVIO) tasks. */
#define StartupTest_startup_test 2
enum Errori {
    Errori_err_startup_pb_leak = 0,
    Errori_err_startup_pb_leak_offset = 1,
    Errori_err_startup_pres_leak = 2,
    Errori_err_startup_pres_leak_offset = 3,
    Errori_err_startup_psp_leak = 4,
    Errori_err_startup_psp_leak_offset = 5,
    Errori_err_startup_airpurge = 6,
    Errori_err_startup_cylinderfull = 7,
    Errori_err_IXTEVIO_cylinderempty = 8,
    Errori_err_IXTEVIO_lowlowpressure = 9,
    Errori_err_IXTEVIO_pbvalmalfunct = 10,
    Errori_err_IXTEVIO_airpurge = 11,
};

/* IOUTILITY members that 003's modIo numbers (REQ_SND_BLINK = 70 onwards). */
#define IOUTILITY_REQ_SND_BLINK 70
#define IOUTILITY_HSTSsReadRtcDay 71
#define IOUTILITY_HSTSsReadRtcTime 72
#define IOUTILITY_HSTSsReadDevice 73

/* Window messages registered by name (RegisterWindowMessage) by the programs and by this library. */
#define MSGNAME_VALUE "MSG_AC_EU_VALUE"
#define MSGNAME_KEYB "MSG_AC_EU_KEYB"
#define MSGNAME_LOGIC "MSG_AC_EU_LOGIC"

/* modIo AD_USER values passed with eac_SetValue(IOTODLL_AD_USER, v). */
#define AD_USER_none 0
#define AD_USER_OK 1
#define AD_USER_ESC 2

/* modStampa: printer status bits (eacPrnStatus) and model ids (eacPrnPrinterId); ModePrn line flags. */
#define PRN_STS_IDLE 0
#define PRN_STS_PRINTING 1
#define PRN_STS_NOPAPER 2
#define PRN_STS_ERROR 32
#define STSID_mPLUS2 3
#define PRN_DOUBLE_H 0x1
#define PRN_DOUBLE_W 0x2
#define PRN_IMAGE_PATH 0x40
#define PRN_LF 0x80
#define PRN_DASHED 0x100 /* uAnagrafica PRN_CODE.TRATTEGGIATO (CODES-screens.md) */
#define PRN_RESET 0x8000

/* uDbase/modDb ABILITATION: SoftwareProtection modes. */
#define ABILITATION_READ_PCODE 0
#define ABILITATION_WRITE_PCODE 1
#define ABILITATION_CHECK_CCODE 2
#define ABILITATION_COMPARE_PCODE 3

#endif

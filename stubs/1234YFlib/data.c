/* I/O board library stand-in (1234YFlib.dll; not the real thing): the settings the library keeps.
 * eac_ReadConfiguration loads the unit's setup values, R1234YF_values.ini of the application folder (keys:
 * the modIo IOSETUPVAL names), with the factory values of R1234YF_values.fs as their defaults; eac_GetData
 * and eac_SetData read and change them (TYPEDATA VALUE: quale = IOSETUPVAL; VALUEDEF: the factory value),
 * give the live readings (TYPEDATA ADCVAL) and keep any other (type, quale) pair the programs set. The
 * system flags (TYPEDATA SYSTEM, DATVAL FLAG... codes) are setup values under another code: see
 * system_setup below. */
#include "yf.h"

yf_data yf_table[N_TYPES][N_QUALE];
static float defaults[N_QUALE];

/* Reads one setup file into f0 (values) or into the defaults. */
static int load_file(const char *name, int into_defaults) {
    char path[PATH_MAX], v[256];
    int n = 0;
    uf_map(name, APP_DIR, path, sizeof path);
    if (access(path, R_OK) != 0) return 0;
    for (int i = 0; i < IOSETUPVAL_COUNT && i < N_QUALE; i++) {
        if (!yf_ini_get(path, NULL, IOSETUPVAL_NAMES[i], v, sizeof v) || !v[0]) continue;
        float f = strtof(v, NULL);
        if (into_defaults) defaults[i] = f;
        else {
            yf_table[TYPEDATA_VALUE][i].f0 = f;
            yf_table[TYPEDATA_VALUE][i].set = 1;
        }
        n++;
    }
    return n;
}

int yf_config_load(void) {
    pthread_mutex_lock(&yf_lock);
    memset(defaults, 0, sizeof defaults);
    load_file("R1234YF_values.fs", 1);
    for (int i = 0; i < IOSETUPVAL_COUNT && i < N_QUALE; i++) {
        yf_table[TYPEDATA_VALUE][i].f0 = defaults[i];
        yf_table[TYPEDATA_VALUE][i].f1 = defaults[i];
        yf_table[TYPEDATA_VALUE][i].set = 0;
        yf_table[TYPEDATA_VALUEDEF][i].f0 = defaults[i];
        yf_table[TYPEDATA_VALUEDEF][i].f1 = defaults[i];
    }
    int n = load_file("R1234YF_values.ini", 0);
    yf_config_files();
    pthread_mutex_unlock(&yf_lock);
    return n;
}

/* A setup value (IOSETUPVAL index) as the library holds it. */
float yf_value(int quale, float def) {
    float f = def;
    if (quale < 0 || quale >= N_QUALE) return def;
    pthread_mutex_lock(&yf_lock);
    if (yf_table[TYPEDATA_VALUE][quale].set || defaults[quale] != 0) f = yf_table[TYPEDATA_VALUE][quale].f0;
    pthread_mutex_unlock(&yf_lock);
    return f;
}

static int setup_index(const char *name) {
    for (int i = 0; i < IOSETUPVAL_COUNT; i++)
        if (strcmp(IOSETUPVAL_NAMES[i], name) == 0) return i;
    return -1;
}

/* The setup value behind a system flag (TYPEDATA SYSTEM, quale a DATVAL code), or -1. */
static int system_setup(int quale) {
    static const struct { int datval; const char *setup; } map[] = {
        {DATVAL_FLAGDYE, "bNoLoadCellDye"},              /* set: no dye scale, dye disabled */
        {DATVAL_FLAGOILINJECTION, "bNoLoadCellOilIn"},
        {DATVAL_FLAGOILOUT, "bNoLoadCellOilOut"},
        {DATVAL_FLAGOILIN2, "bNoLoadCellOilIn2"},
        {DATVAL_FLAGMANUAL_MODE, "bManualOilDye"},
        {DATVAL_FLAGSEPARATOR, "bViewSeparator"},
        {DATVAL_FLAGREFRIGERANTTYPE, "bRefrigerantType"},
        {DATVAL_FLAGSAEENABLE, "bSAE"},
        {DATVAL_DEBUG_MODE_PROC, "bDebugModeProc"},
        {DATVAL_FLAGTUVMODE, "bTUVmode"},
        {DATVAL_FLAGTUVPARAM, "fTUVflag"},
        {DATVAL_FLAGGAS_ANALYSER, "bGasAnalyser"},
        {DATVAL_FLAGEXTERNALGASANALISYS, "bGasAnalyserExternal"},
        {DATVAL_FLAGOIL_TYPE, "bOilType"},
        {DATVAL_FLAGVDACHARGETEST, "bEnableVDAChargeTest"},
        {DATVAL_FLAGVINMODULEENABLE, "bVinModuleEnable"},
        {DATVAL_SOFTWARE_MODULE_ENABLE, "bStoreDataEnable"},
        {DATVAL_WARRANTYCODE, "bWarrantyCodeEnable"},
        {DATVAL_FLAGLANCONFIG, "bLANConfigEnable"},
        {DATVAL_FLAGUSAFEATURES, "bAsanetFile"},
        {DATVAL_FLAGBTFUNCTIONENABLE, "bBTEnable"},
        {DATVAL_FLAGBTMENUENABLE, "bBTmenu"},
        {DATVAL_FLAGWIFIMENUENABLE, "bWIFIMenu"},
        {DATVAL_FLAGCOREFUNCTION, "bCOREMenu"},
        {DATVAL_CODE_REFERENCEID, "cRefId"},
        {DATVAL_FLAGCHARGEMAX15BAR, "bChargeMax15Bar"},
        {DATVAL_FLAGTANKDEAD_SPACE, "fTankDeadSpace"},
        {DATVAL_FLAGUNITCONFIGURATION, "fUnitConfiguration"},
        {DATVAL_FLAGCHARGEFINISHENABLE, "bChargeFinishEnable"},
        {DATVAL_FLAGSAEREFRIGERANTINDENTIFIER, "bSAERefrigerantIdentifier"},
        /* the scale tares, read at start-up into gauTare (modMain GBLTARAID) */
        {DATVAL_SHF_REF_TARA, "fTankTare"},
        {DATVAL_STSFEAL_TARA0, "fOilInTare"},
        {DATVAL_NOT_USED_TARAINT, "fOilOutTare"},
        {DATVAL_DIGITAL_TARA_DT, "fDyeTare"},
        {DATVAL_PIN_COUNTER, "fOilIn2Tare"},
    };
    for (size_t i = 0; i < sizeof map / sizeof map[0]; i++)
        if (map[i].datval == quale) return setup_index(map[i].setup);
    return -1;
}

int32_t eac_ReadConfiguration(int32_t mode) {
    yf_config_load();
    return 0;
}

int32_t eac_GetData(int32_t type, int32_t quale, float *f0, float *f1) {
    float a = 0, b = 0;
    if (type < 0 || type >= N_TYPES || quale < 0 || quale >= N_QUALE) return -1;
    if (type == TYPEDATA_ADCVAL) {
        yf_reading r[N_ADC];
        if (quale >= N_ADC) return -1;
        yf_sensors_read(r);
        a = r[quale].value;
        b = (float)r[quale].raw;
    } else {
        int s = type == TYPEDATA_SYSTEM ? system_setup(quale) : -1;
        pthread_mutex_lock(&yf_lock);
        if (s >= 0) {
            a = yf_table[TYPEDATA_VALUE][s].f0;
            b = defaults[s];
        } else {
            a = yf_table[type][quale].f0;
            b = yf_table[type][quale].f1;
        }
        pthread_mutex_unlock(&yf_lock);
    }
    if (f0) *f0 = a;
    if (f1) *f1 = b;
    return 0;
}

/* A setup value (TYPEDATA VALUE, SYSTEM) changes its value only: its default stays the factory one. Other
 * pairs keep both values, except an f1 of -1 ("no second value" in the programs' calls). */
int32_t eac_SetData(int32_t type, int32_t quale, float f0, float f1) {
    if (type < 0 || type >= N_TYPES || quale < 0 || quale >= N_QUALE) return -1;
    if (type == TYPEDATA_SYSTEM) {
        int s = system_setup(quale);
        if (s >= 0) { type = TYPEDATA_VALUE; quale = s; }
    }
    pthread_mutex_lock(&yf_lock);
    yf_table[type][quale].f0 = f0;
    if (type != TYPEDATA_VALUE && f1 != -1.0f) yf_table[type][quale].f1 = f1;
    yf_table[type][quale].set = 1;
    pthread_mutex_unlock(&yf_lock);
    return 0;
}

/* Plain stand-in for the station's I/O board library "1234YFlib.dll" (a device; not the real thing): the
 * library's set-up, the app's memory areas, the board thread's control, key notifications and the values
 * the programs hand to the board. See engine.c (thread, procedures), sensors.c (readings), data.c
 * (settings), ioutility.c (board utilities), ini.c, printer.c, protect.c. */
#include "yf.h"

#define LIB_VER_MAJOR 1
#define LIB_VER_MINOR 100

UDT_IOVAL *yf_adc[N_ADC], *yf_dat[N_DAT], *yf_ref[N_REF];
char yf_phase_text[256] = "IDLE";

/* Returned as the library's handle: anything but 1 means the board answered (modMain of 001 and 003). */
static struct { int mode; } lib_handle;

/* Values the app hands over with eac_SetValue (IOTODLL). */
static float to_dll[16];

intptr_t eac_InitLibrary(int32_t mode, int32_t *verMajor, int32_t *verMinor) {
    yf_reading r[N_ADC];
    if (verMajor) *verMajor = LIB_VER_MAJOR;
    if (verMinor) *verMinor = LIB_VER_MINOR;
    lib_handle.mode = mode;
    yf_sensors_read(r); /* creates the unit's sensors.txt on first use */
    return (intptr_t)&lib_handle;
}

/* Prepares the board thread (the app calls it once the memory areas are set). */
int32_t eac_SetupMainThread(int32_t mode) { return 0; }

/* Starts the board thread; non-zero when it runs (001 modMain tests it with And). */
int32_t eac_InitThreadIO(int32_t mode) { return yf_engine_start() ? 1 : 0; }

/* 1: the thread works (readings, clock, procedures); 0: it holds. */
int32_t eac_PilotaThread(int32_t come) {
    yf_engine_run(come != 0);
    return 0;
}

int32_t eac_EndThread(void) {
    yf_engine_stop();
    return 0;
}

int32_t eac_GoProcedure(int32_t come, int32_t param) { return yf_engine_go(come, param); }

/* The app's arrays: the library keeps the address of element id and writes the board's values there. */
int32_t eac_SetMemoryAdcVal(UDT_IOVAL *p, int32_t id) {
    if (id < 0 || id >= N_ADC) return -1;
    pthread_mutex_lock(&yf_lock);
    yf_adc[id] = p;
    yf_adc_forget(id);
    pthread_mutex_unlock(&yf_lock);
    return 0;
}

int32_t eac_SetMemoryDatVal(UDT_IOVAL *p, int32_t id) {
    if (id < 0 || id >= N_DAT) return -1;
    pthread_mutex_lock(&yf_lock);
    yf_dat[id] = p;
    pthread_mutex_unlock(&yf_lock);
    return 0;
}

int32_t eac_SetMemoryRefrigerantValues(UDT_IOVAL *p, int32_t id) {
    if (id < 0 || id >= N_REF) return -1;
    pthread_mutex_lock(&yf_lock);
    yf_ref[id] = p;
    pthread_mutex_unlock(&yf_lock);
    return 0;
}

/* cosa: IONOTIFY. KEYB: a key of the unit's keypad (param1 = key code) comes back to the app as the
 * MSG_AC_EU_KEYB message; USER: the operator aborts; IODIG: digital outputs (param2 = bit mask, param3 =
 * on/off); WRITEFILE: nothing to write, the app saves its own files. */
static uint32_t outputs;

int32_t eac_Notify(int32_t cosa, int32_t param1, int32_t param2, int32_t param3) {
    switch (cosa) {
    case IONOTIFY_KEYB:
        yf_post_key(param1);
        return 0;
    case IONOTIFY_USER:
        yf_engine_abort();
        return 0;
    case IONOTIFY_IODIG:
        pthread_mutex_lock(&yf_lock);
        if (param3) outputs |= (uint32_t)param2; else outputs &= ~(uint32_t)param2;
        pthread_mutex_unlock(&yf_lock);
        return 0;
    case IONOTIFY_WRITEFILE:
        return 0;
    }
    return -1;
}

uint32_t yf_outputs(void) { return outputs; }
void yf_set_outputs(uint32_t v) { outputs = v; }

int32_t eac_SetData(int32_t type, int32_t quale, float f0, float f1);

/* quale: IOTODLL. AD_USER is the operator's answer to the running procedure; every value is also readable
 * with eac_GetData(TYPEDATA.USERDEFINITED, quale). */
int32_t eac_SetValue(int32_t quale, float val) {
    if (quale < 0 || quale >= (int)(sizeof to_dll / sizeof to_dll[0])) return -1;
    to_dll[quale] = val;
    eac_SetData(TYPEDATA_USERDEFINITED, quale, val, -1.0f);
    yf_engine_value(quale, val);
    return 0;
}

/* quale 0: the current phase's description; IOUTILITY.HSTSsReadDevice: the board's device name
 * (board.txt "device"); IOUTILITY.DEVICEVERSION: the library's version. Written into the caller's string
 * (at most its length). */
int32_t eac_GetString(int32_t quale, char *s) {
    char v[256];
    if (quale == IOUTILITY_HSTSsReadDevice) {
        if (!yf_board_text("device", v, sizeof v)) snprintf(v, sizeof v, "1234YF");
    } else if (quale == IOUTILITY_DEVICEVERSION) {
        snprintf(v, sizeof v, "%d.%d", LIB_VER_MAJOR, LIB_VER_MINOR);
    } else {
        pthread_mutex_lock(&yf_lock);
        snprintf(v, sizeof v, "%s", yf_phase_text);
        pthread_mutex_unlock(&yf_lock);
    }
    uf_fill(s, v, 0);
    return 0;
}

/* I/O board library stand-in (1234YFlib.dll; not the real thing): eac_IoUtility, the board's utilities.
 * quale is a modIo IOUTILITY code; p0 is a byte, p1..p3 16-bit words, each in and out as the code needs.
 *  - buzzer, notification light, LCD, key beep: kept as state (nothing to sound or light here);
 *  - backlight: level kept in board.txt;
 *  - date and time: the board's real-time clock = this machine's clock + an offset (board.txt rtc_offset,
 *    seconds); setting the date or time changes only that offset, never the machine's clock;
 *  - digital-pot EEPROM cells (READ/WRITEEEPROM_DP: p1 = address, p2 = value): board.txt eeprom_dp_<n>;
 *  - GETVERSION: the board's firmware version byte (board.txt version);
 *  - power-board programming: nothing to program here, the loop reports "done" with the board's version;
 *  - digital outputs and ADC reads; the refrigerant identifier (RI_*) answers as a device on the unit's
 *    port (sensors.txt ri_connected, ri_model, ri_status; see ri_command) whose analysis results come from
 *    sensors.txt (ri_<gas>=percent);
 *  - the codes the VB side added (27 onwards, CODES.md) map onto the above: DIGITAL_POT and
 *    TARATURA_DIGITAL_POT are the digital-pot cell read and write, CHANGE_POWER_BOARD the programming start
 *    (power.c),
 *    SET/TOGGLE_CTL/doWriteDig/IOSETDIGOUT set one output (p1 = IODIG number, p2 = on/off), the others are
 *    kept as state. */
#include "yf.h"
#include <sys/syscall.h>
#include <time.h>

static struct { int buzzer, light, lcd, ri_connected, ri_type, ri_error, keypad, alarm, cpumode; } st = {0, 0, 1};

static void set_output(int bit, int on) {
    uint32_t o = yf_outputs();
    if (bit < 0 || bit > 31) return;
    yf_set_outputs(on ? o | 1u << bit : o & ~(1u << bit));
}

/* This machine's clock, read past any clock stand-in preloaded in the process (the board has its own). */
static time_t machine_now(void) {
    struct timespec t;
    if (syscall(SYS_clock_gettime, CLOCK_REALTIME, &t) != 0) return time(NULL);
    return t.tv_sec;
}

static time_t rtc_now(struct tm *tm) {
    time_t t = machine_now() + yf_board_get("rtc_offset", 0);
    localtime_r(&t, tm);
    return t;
}

/* New date (or time) on the board's clock: the offset to this machine's clock is stored. */
static int rtc_set(int is_date, int a, int b, int c) {
    struct tm tm;
    rtc_now(&tm);
    if (is_date) { tm.tm_year = a - 1900; tm.tm_mon = b - 1; tm.tm_mday = c; }
    else { tm.tm_hour = a; tm.tm_min = b; tm.tm_sec = c; }
    tm.tm_isdst = -1;
    time_t target = mktime(&tm);
    if (target == (time_t)-1) return -1;
    return yf_board_set("rtc_offset", (long)(target - machine_now())) ? 0 : -1;
}

static void dp_key(int addr, char *k, size_t n) { snprintf(k, n, "eeprom_dp_%d", addr); }

/* One channel read again into the app's ADC array, announced like the thread's readings. */
static int read_adc(int ch) {
    yf_reading r[N_ADC];
    if (ch < 0 || ch >= N_ADC) return -1;
    yf_sensors_read(r);
    if (!r[ch].valid) return -1;
    pthread_mutex_lock(&yf_lock);
    yf_adc_write(ch, r[ch].raw, r[ch].value);
    pthread_mutex_unlock(&yf_lock);
    yf_post_value(IOMSG_ADCVALUECHANGED, ch);
    return 0;
}

/* Refrigerant identifier: the analysis results (percent per gas) from sensors.txt into the app's
 * refrigerant array (a = 1 when present). */
static void ri_results(void) {
    static const char *keys[N_REF] = {"ri_r1234yf", "ri_r134a", "ri_r152a_hc", "ri_r22", "ri_other", "ri_air"};
    pthread_mutex_lock(&yf_lock);
    for (int i = 0; i < N_REF; i++) {
        float v = 0;
        int have = yf_sensor_extra(keys[i], &v);
        if (yf_ref[i]) { yf_ref[i]->a = have; yf_ref[i]->s = v; }
    }
    pthread_mutex_unlock(&yf_lock);
}

/* The identifier on the unit's port, as sensors.txt has it: ri_connected (1; 0: none), ri_model (REFIDTYPE,
 * 1 neutral VDA), ri_status (1 ready, 4 warming up, 2 asks for a calibration), ri_r1234yf (purity %). */
static float ri_key(const char *key, float def) {
    float v = def;
    yf_sensor_extra(key, &v);
    return v;
}

static int ri_present(void) { return ri_key("ri_connected", 1) != 0; }

/* A command of the identifier and its answer (RICommandsResponse code and reply text): system check,
 * filter replaced, calibration, analysis (status 00000 pass at 98 % R1234yf or more, else 99999, and the
 * test number; the results also go into the app's refrigerant array), the last five analyses, device name,
 * software revision, serial number. */
static int32_t ri_command(int cmd, char *buf, uint16_t *resp, uint16_t *len) {
    static int tests, last[5] = {-1, -1, -1, -1, -1};
    char out[101] = "";
    int r = RICommandsResponse_1234YFRI_NOT_ACKNOWLEDGE_RESPONSE;
    switch (cmd) {
    case RICommands_1234YFRI_SYSTEM_CHECK_COMMAND:
        switch ((int)ri_key("ri_status", 1)) {
        case 4: r = RICommandsResponse_1234YFRI_UNKNOWN_RESPONSE; break; /* still warming up */
        case 2: r = RICommandsResponse_1234YFRI_REQUEST_CALIBRATION_RESPONSE; break;
        default: r = RICommandsResponse_1234YFRI_ACKNOWLEDGE_RESPONSE;
        }
        break;
    case RICommands_1234YFRI_FILTER_WAS_REPLACED_COMMAND: r = RICommandsResponse_1234YFRI_RESET_THE_FILTER_RESPONSE; break;
    case RICommands_1234YFRI_CALIBRATE_NOW_COMMAND: r = RICommandsResponse_1234YFRI_ACKNOWLEDGE_RESPONSE; break;
    case RICommands_1234YFRI_ANALYZE_SAMPLE_COMMAND: {
        int pass = ri_key("ri_r1234yf", 100) >= 98.0f;
        ri_results();
        tests++;
        memmove(last + 1, last, 4 * sizeof last[0]);
        last[0] = pass ? 0 : 99999;
        snprintf(out, sizeof out, "%05d %05d", last[0], tests);
        r = RICommandsResponse_1234YFRI_STATUS_AND_TEST_NUMBER_RESPONSE;
        break;
    }
    case RICommands_1234YFRI_REQUEST_LAST_5_TESTS_COMMAND:
        for (int i = 0; i < 5; i++) {
            char rec[16];
            snprintf(rec, sizeof rec, "%05d %05d;", last[i] < 0 ? 1 : last[i], last[i] < 0 ? 0 : tests - i);
            strcat(out, rec);
        }
        r = RICommandsResponse_1234YFRI_LAST_5_TESTS_RESPONSE;
        break;
    case RICommands_1234YFRI_GET_DEVICE_NAME_COMMAND: snprintf(out, sizeof out, "RI12"); r = RICommandsResponse_1234YFRI_DEVICE_NAME_RESPONSE; break;
    case RICommands_1234YFRI_GET_SW_REVISION_COMMAND: snprintf(out, sizeof out, "0102"); r = RICommandsResponse_1234YFRI_SOFTWARE_VERSION_RESPONSE; break;
    case RICommands_1234YFRI_GET_SERIAL_NUMBER_COMMAND: snprintf(out, sizeof out, "RI00001"); r = RICommandsResponse_1234YFRI_SERIAL_NUMBER_RESPONSE; break;
    }
    if (buf) memcpy(buf, out, strlen(out));
    if (resp) *resp = (uint16_t)r;
    if (len) *len = (uint16_t)strlen(out);
    return 0;
}

int32_t eac_IoUtility(int32_t quale, uint8_t *p0, uint16_t *p1, uint16_t *p2, uint16_t *p3) {
    struct tm tm;
    char k[64];
    switch (quale) {
    case IOUTILITY_BUZZEROFF: st.buzzer = 0; return 0;
    case IOUTILITY_BUZZERON: st.buzzer = 1; return 0;
    case IOUTILITY_LIGHTNOTIFOFF: st.light = 0; return 0;
    case IOUTILITY_LIGHTNOTIFON: st.light = 1; return 0;
    case IOUTILITY_LCDOFF: st.lcd = 0; return 0;
    case IOUTILITY_LCDON: st.lcd = 1; return 0;
    case IOUTILITY_KEYBUZZER:
    case IOUTILITY_REQ_SND_BLINK: return 0;
    case IOUTILITY_LIGHT_ON: st.light = 1; return 0;
    case IOUTILITY_LIGHT_OFF: st.light = 0; return 0;
    case IOUTILITY_KEYPAD_SHOW: st.keypad = 1; return 0;
    case IOUTILITY_KEYPAD_HIDE: st.keypad = 0; return 0;
    case IOUTILITY_alarmStart:
    case IOUTILITY_alarmBeep: st.alarm = 1; return 0;
    case IOUTILITY_alarmReset: st.alarm = 0; st.buzzer = 0; return 0;
    case IOUTILITY_CPUMODE: st.cpumode++; return 0;
    case IOUTILITY_LCD_BACKLIGHT_SETUP:
    case IOUTILITY_BS_BACKLIGHT:
        if (p1) return yf_board_set("backlight", *p1) ? 0 : -1;
        if (p0) return yf_board_set("backlight", *p0) ? 0 : -1;
        return -1;
    case IOUTILITY_SET:
    case IOUTILITY_TOGGLE_CTL:
    case IOUTILITY_doWriteDig:
    case IOUTILITY_IOSETDIGOUT:
        if (!p1 || !p2) return -1;
        set_output(*p1, *p2 != 0);
        /* IOSETDIGOUT answers TRUE once the relay is set (the output test reads it as success) */
        return quale == IOUTILITY_IOSETDIGOUT ? 1 : 0;
    case IOUTILITY_VALVE_CLOSE: /* frmMain's key-beep timer: the key's beep is over (outputs stay as set) */
        st.buzzer = 0;
        return 0;
    case IOUTILITY_RESETTERMINALI:
        yf_set_outputs(0);
        return 0;
    case IOUTILITY_APRI_TERMINALI:
    case IOUTILITY_VALVOLA_H:
    case IOUTILITY_VALVOLA_L:
    case IOUTILITY_COMMAND:
    case IOUTILITY_DEVICEVERSION:
    case IOUTILITY_MEM_MSGBOXALARM:
    case IOUTILITY_Print_Kill:
    case IOUTILITY_UserEnd:
    case IOUTILITY_shutdown:
    case IOUTILITY_DISABLE_FILTER:
        return 0;
    case IOUTILITY_RI_QUANTITY: /* p1: identifiers on the port */
        if (p1) *p1 = (uint16_t)ri_present();
        return 0;
    case IOUTILITY_RI_DPN: /* p1: the identifier's model (REFIDTYPE), p2: the model the unit is set for */
        if (p1) *p1 = (uint16_t)(ri_present() ? ri_key("ri_model", 1) : 0);
        return 0;
    case IOUTILITY_RI_SYSTEM: /* p1: the identifier's state (1 ready, 4 warming up) */
        if (p1) *p1 = (uint16_t)ri_key("ri_status", 1);
        return 0;
    case IOUTILITY_RI_MISC:
        return 0;
    case IOUTILITY_ADC_READ: {
        int n = 0;
        for (int ch = 0; ch < N_ADC; ch++) n += read_adc(ch) == 0;
        return n;
    }
    case IOUTILITY_BACKLIGHTSET:
        if (!p0) return -1;
        return yf_board_set("backlight", *p0) ? 0 : -1;
    case IOUTILITY_BACKLIGHTGET:
        if (p0) *p0 = (uint8_t)yf_board_get("backlight", 100);
        return 0;
    case IOUTILITY_GETDATE:
    case IOUTILITY_HSTSsReadRtcDay:
        rtc_now(&tm);
        if (p1) *p1 = (uint16_t)(tm.tm_year + 1900);
        if (p2) *p2 = (uint16_t)(tm.tm_mon + 1);
        if (p3) *p3 = (uint16_t)tm.tm_mday;
        return 0;
    case IOUTILITY_GETTIME:
    case IOUTILITY_HSTSsReadRtcTime:
        rtc_now(&tm);
        if (p1) *p1 = (uint16_t)tm.tm_hour;
        if (p2) *p2 = (uint16_t)tm.tm_min;
        if (p3) *p3 = (uint16_t)tm.tm_sec;
        return 0;
    case IOUTILITY_SETDATE:
    case IOUTILITY_SETTIME:
        if (!p1 || !p2 || !p3) return -1;
        return rtc_set(quale == IOUTILITY_SETDATE, *p1, *p2, *p3);
    case IOUTILITY_ADCCALIBRATION: {
        /* p0 = channel: its converter counts in p2 and p3 */
        yf_reading r[N_ADC];
        if (!p0 || *p0 >= N_ADC) return -1;
        yf_sensors_read(r);
        if (p2) *p2 = (uint16_t)r[*p0].raw;
        if (p3) *p3 = (uint16_t)r[*p0].raw;
        return 0;
    }
    case IOUTILITY_OUTIODIG:
        /* p1 = outputs 0-15, p2 = outputs 16-31 */
        yf_set_outputs((uint32_t)(p1 ? *p1 : 0) | (uint32_t)(p2 ? *p2 : 0) << 16);
        return 0;
    case IOUTILITY_GETALLIODIG:
        return (int32_t)yf_outputs();
    case IOUTILITY_GETVERSION:
        if (p0) *p0 = (uint8_t)yf_board_get("version", 10);
        return 0;
    case IOUTILITY_READEEPROM_DP:
    case IOUTILITY_DIGITAL_POT:
        if (!p1 || !p2) return -1;
        dp_key(*p1, k, sizeof k);
        *p2 = (uint16_t)yf_board_get(k, 0);
        return 0;
    case IOUTILITY_WRITEEEPROM_DP:
    case IOUTILITY_TARATURA_DIGITAL_POT:
        if (!p1 || !p2) return -1;
        dp_key(*p1, k, sizeof k);
        return yf_board_set(k, *p2) ? 0 : -1;
    case IOUTILITY_PROGRAM_POWER_BOARD_START:
    case IOUTILITY_CHANGE_POWER_BOARD:
        /* the programming of the power board's firmware (power.c): p1 total, p2 done, p3 step */
        return yf_power_change(p1, p2, quale == IOUTILITY_CHANGE_POWER_BOARD ? p3 : NULL);
    case IOUTILITY_PROGRAM_POWER_BOARD_LOOP:
        /* p0 = step as a digit character ('0': done), p1/p2 = total/done, p3 = the version */
        return yf_power_loop(p0, p1, p2, p3);
    case IOUTILITY_READADC:
        return p1 ? read_adc(*p1) : -1;
    case IOUTILITY_RI_CONNECT:
        st.ri_connected = 1;
        st.ri_error = 0;
        if (p1) *p1 = 0; /* RILIB_COMMAND_NO_ERROR */
        return 0;
    case IOUTILITY_RI_DISCONNECT:
        st.ri_connected = 0;
        return 0;
    case IOUTILITY_RI_GETRIERROR:
        if (p1) *p1 = (uint16_t)st.ri_error;
        return 0;
    case IOUTILITY_RI_SETTYPE:
        if (p1) st.ri_type = *p1;
        return 0;
    case IOUTILITY_RI_COMMAND:
        /* p0 = the app's 101-byte reply buffer, p1 = command, p2 = response (out), p3 = reply length (out) */
        if (!st.ri_connected && !ri_present()) {
            st.ri_error = 5;
            if (p2) *p2 = RICommandsResponse_1234YFRI_NOT_ACKNOWLEDGE_RESPONSE;
            if (p3) *p3 = 0;
            return 5; /* RILIB_CONNECTION_FAILURE */
        }
        return ri_command(p1 ? *p1 : -1, (char *)p0, p2, p3);
    }
    return 0;
}

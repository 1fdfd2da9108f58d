/* I/O board library stand-in (1234YFlib.dll; not the real thing): IOPROC.TARATURARPM (wTaraturaRPM, air flow
 * calibration, also step 4 of the production test sequence). _WARNING EWID_TARATURARPM_INIT (OK starts, Esc
 * ends as an abort); FASE_START TARATURARPM_CALIBRATION: the fan's speed (sensors.txt airflow_rpm, 1200) is
 * shown in gauDat(0) (ADCVALUECHANGED 0) every 500 ms; a fan that does not turn (0 rpm) is _ERROR
 * EWID_TARATURARPM_RPM_ERROR (OK looks again, Esc the abort); after a phase (phase_seconds) _WARNING
 * EWID_TARATURARPM_SET_VALUE: the page stores the speed shown, less the offset, as the minimum air flow and
 * answers OK; PCID.OK. */
#include "service.h"

static long long shown;

static int show_rpm(long long now) {
    float rpm = yf_get("airflow_rpm", 1200);
    if (now >= shown) {
        yf_step_dat(0, rpm);
        yf_step_value(IOMSG_ADCVALUECHANGED, 0);
        shown = now + 500;
    }
    return rpm > 0;
}

static int af_run(yf_step *c) {
    static int asked;
    int a;
    if (c->first) { asked = 0; shown = 0; }
    if (asked) {
        if ((a = yf_step_answer()) < 0) return STAY;
        if (a == AD_USER_ESC) { yf_complete(PCID_ABORT); return DONE; }
        asked = 0; /* looks again */
    }
    if (!show_rpm(c->now)) {
        yf_error(EWID_TARATURARPM_RPM_ERROR, BTN_OK | BTN_ESC);
        asked = 1;
        return STAY;
    }
    return yf_wait(yf_phase_ms()) ? NEXT : STAY;
}

/* The speed stays shown until the page has stored it (its OK). */
static int af_set(yf_step *c) {
    int a;
    show_rpm(c->now);
    if ((a = yf_step_answer()) < 0) return STAY;
    if (a == AD_USER_ESC) { yf_complete(PCID_ABORT); return DONE; }
    return NEXT;
}

const step yf_s_airflow[] = {START, SETTLE, ASK(IOMSG_WARNING, BTN_OK | BTN_ESC | EWID_TARATURARPM_INIT),
                             {OP_LOGIC, IOMSG_FASE_START, FSID_TARATURARPM_CALIBRATION, NULL}, CALL(af_run),
                             {OP_LOGIC, IOMSG_WARNING, BTN_OK | EWID_TARATURARPM_SET_VALUE, NULL}, CALL(af_set),
                             COMPLETE(PCID_OK), {OP_IDLE}};

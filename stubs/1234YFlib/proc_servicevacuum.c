/* I/O board library stand-in (1234YFlib.dll; not the real thing): the unit's own service vacuum and leak
 * test (Service > Service vacuum, wServiceVacuum; Service > Service leak test, wServiceLeakTest).
 * - IOPROC.SERVICE_VACUUM: FASE_START SERVICE_VACUUM_START; the unit's circuit must not be under pressure
 *   (sensors.txt low_pressure above 0.5 bar: _ERROR 93 "pressure too high, retry?", OK looks again, Esc
 *   ends as an abort); FASE_START SERVICE_VACUUM_PROCEDURE, then the pump runs sensors.txt
 *   service_vacuum_minutes (2) minutes (one lasting minute_seconds), the seconds so far in gauDat(0)
 *   (DATVALUECHANGED 0); the circuit ends at the vacuum's pressure (low_pressure, high_pressure) and the
 *   procedure completes (PCID.OK).
 * - IOPROC.SERVICE_LEAK_TEST: FASE_START SERVICE_LEAK_TEST_START, _WARNING 94 (hoses off; OK runs, Esc
 *   ends as an abort); the circuit is charged from the tank, which needs at least 1 kg (sensors.txt
 *   tank_weight; else _ERROR 96 "refrigerant insufficient, retry?", OK looks again, Esc ends); FASE_START
 *   SERVICE_LEAK_TEST_PROCEDURE, the test lasts setup value fTimeLeakTest minutes (5), the seconds so far in
 *   gauDat(0); a pressure drop above the limit (sensors.txt service_leak_mbar, 0) ends it as an abort
 *   (PCID.ABORT); else _WARNING 84 (OK) and PCID.OK. */
#include "service.h"

static yf_timer tm;

/* Waits while the condition of the step fails: the error once, then the operator's OK looks again. */
static int guard(int ok, int error) {
    static int said;
    if (ok) { said = 0; return NEXT; }
    if (!said) {
        yf_error(error, BTN_OK | BTN_ESC);
        said = 1;
        return STAY;
    }
    switch (yf_step_answer()) {
    case AD_USER_OK: said = 0; return STAY;
    case AD_USER_ESC: said = 0; yf_complete(PCID_ABORT); return DONE;
    }
    return STAY;
}

static int sv_pressure(yf_step *c) {
    (void)c;
    return guard(yf_get("low_pressure", 0) <= 0.5f, EWID_SERVICE_VACUUM_PRESSURE_HI);
}

static int sv_run(yf_step *c) {
    if (c->first) yf_phase(FSID_SERVICE_VACUUM_PROCEDURE);
    if (!yf_timed_minutes(c, &tm, yf_step_key("service_vacuum_minutes", 2.0f))) return STAY;
    yf_system_pressure(yf_vacuum_bar());
    return NEXT;
}

const step yf_s_service_vacuum[] = {START, SETTLE, {OP_LOGIC, IOMSG_FASE_START, FSID_SERVICE_VACUUM_START},
                                    CALL(sv_pressure), CALL(sv_run), COMPLETE(PCID_OK), {OP_IDLE}};

static int sl_tank(yf_step *c) {
    (void)c;
    return guard(yf_get("tank_weight", 0) >= 1.0f, EWID_SERVICE_LEAK_LOW_ISV);
}

static int sl_run(yf_step *c) {
    if (c->first) yf_phase(FSID_SERVICE_LEAK_TEST_PROCEDURE);
    if (!yf_timed_minutes(c, &tm, yf_setup("fTimeLeakTest", 5.0f))) return STAY;
    if (yf_step_key("service_leak_mbar", 0) > LEAK_LIMIT_MBAR) {
        yf_complete(PCID_ABORT);
        return DONE;
    }
    yf_warning(84, BTN_OK);
    return NEXT;
}

const step yf_s_service_leak[] = {START, SETTLE, {OP_LOGIC, IOMSG_FASE_START, FSID_SERVICE_LEAK_TEST_START},
                                  ASK(IOMSG_WARNING, BTN_OK | BTN_ESC | EWID_SERVICE_LEAK_TEST_BEGIN),
                                  CALL(sl_tank), CALL(sl_run), {OP_WAIT_USER}, COMPLETE(PCID_OK), {OP_IDLE}};

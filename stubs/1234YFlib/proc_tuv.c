/* I/O board library stand-in (1234YFlib.dll; not the real thing): the checks of a unit in TUV mode.
 * - IOPROC.TUVFILTERLEAKCHECK (wTUVFilterLeakCheck, at start-up while fTUVflag is 1): FASE_START
 *   TUVFILTERLEAKCHECK (phase_seconds); the filter holds the pressure for 2 minutes, one lasting
 *   minute_seconds (FASE_START TUVFILTERLEAKCHECK_TIMER, the seconds so far in gauDat(0)): a loss above
 *   0.1 bar (sensors.txt tuv_filter_leak_bar, 0) is _WARNING 0 (filter connection); then the unit is
 *   pressurised for its own leak test (FASE_START TUVFILTERLEAKCHECK_PRESSURING, transfer_seconds): a loss
 *   above 0.1 bar (sensors.txt tuv_unit_leak_bar, 0) is _WARNING 1 (search for leaks). A failure shows no
 *   button: the board stays in the procedure until the unit is turned off. Else PROCEDURECOMPLETE (PCID.OK).
 * - IOPROC.TUVPRESSUREDECAYLEAKCHECK (wTUVPressureDeacyLeakCheck, at start-up every 10 days, Main menu):
 *   FASE_START TUVPRESSUREDECAY_INIT, _WARNING 0 (hoses on the storage ports, coupler valves open; OK, Esc
 *   ends as an abort), FASE_START TUVPRESSUREDECAY_CLEARING (phase_seconds), TUVPRESSUREDECAY_PRESSURIZING
 *   (transfer_seconds), TUVPRESSUREDECAY_LEAKINPROGRESS for 5 minutes (one lasting minute_seconds), the
 *   seconds so far in gauDat(0). A loss (tuv_unit_leak_bar) above fTUVDecayFailPressure (bar, 0.1 when 0)
 *   is _WARNING 1 (OK tests again, Esc ends with PCID.ABORT_TUVPRESSURELEAK_ERROR); else _WARNING 4, passed
 *   (OK), and PCID.OK. gauDat(1) tells the page what the circuit holds: 0 nothing, 1 the test's
 *   refrigerant, 2 passed (and the refrigerant). Above 0 the page has it recovered (R00) and the recovery
 *   page opens this check again, which then only ends (FASE_START TUVPRESSUREDECAY_INIT, PCID.OK, 0). */
#include "service.h"

#define FILTER_HOLD_MINUTES 2.0f
#define DECAY_HOLD_MINUTES 5.0f
#define FILTER_LIMIT_BAR 0.1f

enum { FL_FILTER_ERROR = 0, FL_FILTER_ERROR_PRESSURE = 1 };
enum { DP_CONNECT_HOSES = 0, DP_FAILED = 1, DP_PASSED = 4 };
enum { DP_EMPTY = 0, DP_PRESSURISED = 1, DP_DONE = 2 };

static yf_timer tm;
/* The last decay check left the test's refrigerant in the circuit (the recovery page follows). */
static int purge_pending;

/* The filter check's failures show no button: the unit must be turned off, the board stays. */
static int fl_filter(yf_step *c) {
    static int failed;
    if (c->first) { failed = 0; yf_phase(FSID_TUVFILTERLEAKCHECK_TIMER); }
    if (failed || !yf_timed_minutes(c, &tm, FILTER_HOLD_MINUTES)) return STAY;
    if (yf_get("tuv_filter_leak_bar", 0) > FILTER_LIMIT_BAR) {
        yf_warning(FL_FILTER_ERROR, 0);
        failed = 1;
        return STAY;
    }
    return NEXT;
}

static int fl_unit(yf_step *c) {
    static int failed;
    if (c->first) { failed = 0; yf_phase(FSID_TUVFILTERLEAKCHECK_PRESSURING); }
    if (failed || !yf_wait(yf_transfer_ms())) return STAY;
    if (yf_get("tuv_unit_leak_bar", 0) > FILTER_LIMIT_BAR) {
        yf_warning(FL_FILTER_ERROR_PRESSURE, 0);
        failed = 1;
        return STAY;
    }
    return NEXT;
}

const step yf_s_tuvfilterleakcheck[] = {START, SETTLE, {OP_LOGIC, IOMSG_FASE_START, FSID_TUVFILTERLEAKCHECK},
                                        {OP_WAIT_KEY, 1, 0, "phase_seconds"}, CALL(fl_filter), CALL(fl_unit),
                                        COMPLETE(PCID_OK), {OP_IDLE}};

/* The circuit empty; after the recovery of the test's refrigerant the check only ends. */
static int dp_begin(yf_step *c) {
    if (c->first) {
        yf_step_dat(1, DP_EMPTY);
        yf_phase(FSID_TUVPRESSUREDECAY_INIT);
    }
    if (!purge_pending) return NEXT;
    if (!yf_wait(yf_phase_ms())) return STAY;
    purge_pending = 0;
    yf_complete(PCID_OK);
    return DONE;
}

static int dp_clearing(yf_step *c) {
    if (c->first) yf_phase(FSID_TUVPRESSUREDECAY_CLEARING);
    return yf_wait(yf_phase_ms()) ? NEXT : STAY;
}

static int dp_pressurize(yf_step *c) {
    if (c->first) {
        yf_phase(FSID_TUVPRESSUREDECAY_PRESSURIZING);
        yf_step_dat(1, DP_PRESSURISED);
    }
    return yf_wait(yf_transfer_ms()) ? NEXT : STAY;
}

/* The hold; a failure asks: OK pressurises again (one step back), Esc ends with the circuit pressurised. */
static int dp_hold(yf_step *c) {
    static int asked;
    if (c->first) { asked = 0; yf_phase(FSID_TUVPRESSUREDECAY_LEAKINPROGRESS); }
    if (asked) {
        switch (yf_step_answer()) {
        case AD_USER_OK: return -1;
        case AD_USER_ESC:
            purge_pending = 1;
            yf_complete(PCID_ABORT_TUVPRESSURELEAK_ERROR);
            return DONE;
        }
        return STAY;
    }
    if (!yf_timed_minutes(c, &tm, DECAY_HOLD_MINUTES)) return STAY;
    if (yf_get("tuv_unit_leak_bar", 0) > yf_setup("fTUVDecayFailPressure", 0.1f)) {
        yf_warning(DP_FAILED, BTN_OK | BTN_ESC);
        asked = 1;
        return STAY;
    }
    yf_step_dat(1, DP_DONE);
    return NEXT;
}

static int dp_passed(yf_step *c) {
    purge_pending = 1;
    return NEXT;
}

const step yf_s_tuvpressuredecay[] = {START, SETTLE, CALL(dp_begin),
                                      ASK(IOMSG_WARNING, BTN_OK | BTN_ESC | DP_CONNECT_HOSES),
                                      CALL(dp_clearing), CALL(dp_pressurize), CALL(dp_hold),
                                      ASK(IOMSG_WARNING, BTN_OK | DP_PASSED), CALL(dp_passed),
                                      COMPLETE(PCID_OK), {OP_IDLE}};

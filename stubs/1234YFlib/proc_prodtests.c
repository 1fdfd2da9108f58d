/* I/O board library stand-in (1234YFlib.dll; not the real thing): the production module tests of Production
 * (single tests and steps of the production test sequence). Each question is a _WARNING with its buttons
 * (OK &H10000, Esc &H20000): OK goes on, Esc ends the procedure as an abort (PROCEDURECOMPLETE PCID.ABORT).
 * A working phase lasts sensors.txt phase_seconds (1); an Esc during it ends as an abort too.
 * - IOPROC.TESTELIOUSA (wTestElio, helium test): _WARNING 97; FASE_START TESTELIOUSA_EVACUATE_UNIT,
 *   CHECK_PRESSURE: sensors.txt helium_error (0; 100 accumulator, 101 low side, 102 tank pressure error)
 *   is asked as that _WARNING (OK looks again); CIRCULATE_UNIT, VENT_UNIT; PCID.OK.
 * - IOPROC.HP_PRESSURE_TEST (wHPPressureTest): _WARNING 85; FASE_START HP_PRESSSURE_TEST_START (the page's
 *   question box waits for a key, so the board does not post its 87 while it pressurizes): the high side rises to sensors.txt hp_switch_bar (25); the HP switch must open
 *   (sensors.txt hp_switch, 1; 0: it never opens, the end as PCID.ABORT_HP); _WARNING 86 (switch open);
 *   _WARNING 88 (venting, Esc), the high side back to 0; PCID.OK.
 * - IOPROC.VENT_UNIT (wVentUnit): _WARNING EWID_PROCEDURE_REACHED_FILTER_END; FASE_START VENT_UNIT_PROCEDURE,
 *   both sides vented to 0; _WARNING EWID_PROCEDURE_COMPLETED_STOP_MOTOR (OK); PCID.OK.
 * - IOPROC.VDAPRESSURETEST (wVDAPressureTest): _WARNING VDAPRESSURE_STDBY (OK opens); FASE_START
 *   VDAPRESSURETEST_START; _WARNING VDAPRESSURE_WAITFINALEVENT (OK vents): the low side must have held the
 *   pressure applied (sensors.txt vda_drop_mbar, 0, at most LEAK_LIMIT_MBAR, else PCID.ABORT); FASE_START
 *   VDAPRESSURETEST_VENT; PCID.OK.
 * - IOPROC.OILINJECTTEST (wOilInjectTest): the low side must be at most 0.5 bar (else _ERROR 0, OK looks
 *   again); _WARNING 1 (start), FASE_START OILINJECTTEST_START, _WARNING 2 (gauges at 0), FASE_START
 *   OILINJECTTEST_CHECK_PRESS, then _WARNING 3, 4 (oil 1 and 2 in vacuum) and 5 (dye), each with OK; PCID.OK.
 * - IOPROC.COLLAUDO (wCollaudi), parameter the trial (GIDTRIAL):
 *   OUTPUT_TEST (5): FASE_START TEST_OUTPUT_TEST, _WARNING EWID_TEST_OUTPUT_INIT; the page steps the outputs.
 *   DRAIN_OIL_FROM_MENU/FROM_PROD_TEST (6, 7): FASE_START TEST_DRAINOIL, _WARNING EWID_TEST_DRAIN_OIL_MSG_INIT, then
 *   EWID_TEST_DRAIN_OIL_MSG_PRESSURIZING and EWID_TEST_DRAIN_OIL_MSG_VENTING (Esc ends as an abort): the separator's oil
 *   (sensors.txt separator_oil, 20 g) goes into the drained-oil bottle (oil_out); a bottle that does not
 *   rise ends as PCID.ABORT_SCALE_ERROR; EWID_TEST_DRAIN_OIL_COMPLETE (OK); PCID.OK.
 *   CHARGE_FROM_MENU/FROM_PROD_TEST (3, 4): _WARNING EWID_TEST_CARICA_WAIT_MESSAGE; FASE_START TEST_CARICA, the charge
 *   (sensors.txt test_charge_kg, 0.5) leaves the tank (tank_weight), the kg so far in gauDat(0); less than
 *   that in the tank ends as PCID.ABORT_SCALE_ERROR; EWID_TEST_CARICA_OK (OK); PCID.OK. */
#include "service.h"

/* A phase of phase_seconds: STAY until it is over (NEXT), DONE after an Esc (the end as an abort). */
static int phase_time(void) {
    if (yf_step_answer() == AD_USER_ESC) {
        yf_complete(PCID_ABORT);
        return DONE;
    }
    return yf_wait(yf_phase_ms()) ? NEXT : STAY;
}

static int timed(yf_step *c) {
    (void)c;
    return phase_time();
}

#define PHASE(f) {OP_LOGIC, IOMSG_FASE_START, f, NULL}
#define WARN(code, buttons) {OP_LOGIC, IOMSG_WARNING, (buttons) | (code), NULL}
#define QUESTION(code, buttons) ASK(IOMSG_WARNING, (buttons) | (code))

/* ---- helium test ---- */
static int he_check(yf_step *c) {
    static int asked;
    int e = (int)yf_step_key("helium_error", 0), a;
    if (c->first) asked = 0;
    if (!asked) {
        if (e == 0) return NEXT;
        yf_warning(e, BTN_OK | BTN_ESC);
        asked = 1;
        return STAY;
    }
    if ((a = yf_step_answer()) < 0) return STAY;
    if (a == AD_USER_ESC) { yf_complete(PCID_ABORT); return DONE; }
    asked = 0; /* looks again */
    return STAY;
}

const step yf_s_helium[] = {START, SETTLE, QUESTION(97, BTN_OK | BTN_ESC),
                            PHASE(BTN_ESC | FSID_TESTELIOUSA_EVACUATE_UNIT), CALL(timed),
                            PHASE(FSID_TESTELIOUSA_CHECK_PRESSURE), CALL(timed), CALL(he_check),
                            PHASE(FSID_TESTELIOUSA_CIRCULATE_UNIT), CALL(timed),
                            PHASE(FSID_TESTELIOUSA_VENT_UNIT), CALL(timed),
                            COMPLETE(PCID_OK), {OP_IDLE}};

/* ---- HP switch test ---- */
static int hp_pressurize(yf_step *c) {
    int r;
    (void)c;
    if ((r = phase_time()) != NEXT) return r;
    yf_put("high_pressure", yf_step_key("hp_switch_bar", 25.0f));
    if (yf_step_key("hp_switch", 1) == 0) {
        yf_complete(PCID_ABORT_HP);
        return DONE;
    }
    return NEXT;
}

static int vent(yf_step *c) {
    int r;
    (void)c;
    if ((r = phase_time()) != NEXT) return r;
    yf_system_pressure(0);
    return NEXT;
}

const step yf_s_hp_test[] = {START, SETTLE, QUESTION(85, BTN_OK | BTN_ESC),
                             PHASE(FSID_HP_PRESSSURE_TEST_START), CALL(hp_pressurize),
                             QUESTION(86, BTN_OK | BTN_ESC), WARN(88, BTN_ESC), CALL(vent),
                             COMPLETE(PCID_OK), {OP_IDLE}};

/* ---- vent unit ---- */
const step yf_s_vent_unit[] = {START, SETTLE, PHASE(FSID_VENT_UNIT_START),
                               QUESTION(FSID_EWID_PROCEDURE_REACHED_FILTER_END, BTN_OK | BTN_ESC),
                               PHASE(FSID_VENT_UNIT_PROCEDURE), CALL(vent),
                               QUESTION(FSID_EWID_PROCEDURE_COMPLETED_STOP_MOTOR, BTN_OK),
                               COMPLETE(PCID_OK), {OP_IDLE}};

/* ---- VDA pressure test ---- */
static int vda_held(yf_step *c) {
    (void)c;
    if (yf_step_key("vda_drop_mbar", 0) > LEAK_LIMIT_MBAR) {
        yf_complete(PCID_ABORT);
        return DONE;
    }
    return NEXT;
}

const step yf_s_vda_pressure[] = {START, SETTLE, QUESTION(0, BTN_OK | BTN_ESC),
                                  PHASE(FSID_VDAPRESSURETEST_START), CALL(timed),
                                  QUESTION(1, BTN_OK | BTN_ESC), CALL(vda_held),
                                  PHASE(FSID_VDAPRESSURETEST_VENT), CALL(vent),
                                  COMPLETE(PCID_OK), {OP_IDLE}};

/* ---- oil inject test ---- */
static int oi_pressure(yf_step *c) {
    static int said;
    int a;
    if (c->first) said = 0;
    if (!said) {
        if (yf_get("low_pressure", 0) <= 0.5f) return NEXT;
        yf_error(0, BTN_OK | BTN_ESC);
        said = 1;
        return STAY;
    }
    if ((a = yf_step_answer()) < 0) return STAY;
    if (a == AD_USER_ESC) { yf_complete(PCID_ABORT); return DONE; }
    said = 0;
    return STAY;
}

const step yf_s_oil_inject[] = {START, SETTLE, CALL(oi_pressure), QUESTION(1, BTN_OK | BTN_ESC),
                                PHASE(FSID_OILINJECTTEST_START), QUESTION(2, BTN_OK | BTN_ESC),
                                PHASE(FSID_OILINJECTTEST_CHECK_PRESS), CALL(timed),
                                QUESTION(3, BTN_OK | BTN_ESC), QUESTION(4, BTN_OK | BTN_ESC),
                                QUESTION(5, BTN_OK | BTN_ESC), COMPLETE(PCID_OK), {OP_IDLE}};

/* ---- wCollaudi trials ---- */
static float before;

static int drain(yf_step *c) {
    int r;
    if (c->first) before = yf_get("oil_out", 0);
    if ((r = phase_time()) != NEXT) return r;
    yf_put("oil_out", before + yf_step_key("separator_oil", 20.0f));
    if (yf_get("oil_out", 0) <= before) {
        yf_complete(PCID_ABORT_SCALE_ERROR);
        return DONE;
    }
    return NEXT;
}

static int charge(yf_step *c) {
    static yf_timer tm;
    float kg = yf_step_key("test_charge_kg", 0.5f), f;
    int show;
    if (c->first) {
        before = yf_get("tank_weight", 0);
        if (before < kg) {
            yf_complete(PCID_ABORT_SCALE_ERROR);
            return DONE;
        }
        yf_timer_start(&tm);
    }
    if (yf_step_answer() == AD_USER_ESC) {
        yf_complete(PCID_ABORT);
        return DONE;
    }
    f = yf_timer_progress(&tm, yf_transfer_ms(), &show);
    if (show) {
        yf_show(0, f * kg);
        yf_put("tank_weight", before - f * kg);
    }
    return f >= 1.0f ? NEXT : STAY;
}

static const step s_output[] = {START, SETTLE, PHASE(FSID_TEST_OUTPUT_TEST), WARN(EWID_TEST_OUTPUT_INIT, BTN_OK | BTN_ESC),
                                {OP_END}};
static const step s_drain[] = {START, SETTLE, PHASE(FSID_TEST_DRAINOIL),
                               QUESTION(EWID_TEST_DRAIN_OIL_MSG_INIT, BTN_OK | BTN_ESC),
                               WARN(EWID_TEST_DRAIN_OIL_MSG_PRESSURIZING, BTN_ESC), CALL(timed),
                               WARN(EWID_TEST_DRAIN_OIL_MSG_VENTING, BTN_ESC), CALL(drain),
                               QUESTION(EWID_TEST_DRAIN_OIL_COMPLETE, BTN_OK), COMPLETE(PCID_OK), {OP_END}};
static const step s_charge[] = {START, SETTLE, QUESTION(EWID_TEST_CARICA_WAIT_MESSAGE, BTN_OK | BTN_ESC),
                                PHASE(FSID_TEST_CARICA), CALL(charge),
                                QUESTION(EWID_TEST_CARICA_OK, BTN_OK), COMPLETE(PCID_OK), {OP_END}};
static const step s_collaudo_other[] = {START, {OP_END}};

const step *yf_collaudo(int trial) {
    switch (trial) {
    case 3: case 4: return s_charge;      /* CHARGE_FROM_MENU, CHARGE_FROM_PROD_TEST */
    case 5: return s_output;               /* OUTPUT_TEST */
    case 6: case 7: return s_drain;        /* DRAIN_OIL_FROM_MENU, DRAIN_OIL_FROM_PROD_TEST */
    }
    return s_collaudo_other;
}

/* I/O board library stand-in (1234YFlib.dll; not the real thing): the tank refill from a source bottle,
 * IOPROC.TANKREFILL (wTankRefill, Settings > Tank refill and the last step of the install routine).
 * The board checks the pressures (FASE_START TREFILL_TEST_PRESSURE), asks for the source tank on the fill
 * hose (_WARNING 113), for enough pressure at it (sensors.txt source_pressure, bar, 6 when absent: at 0 or
 * below _WARNING 68, OK looks again), then for the amount (_WARNING 114: the page writes it into setup
 * value fTankFillAmount, 47). Nothing to fill (0 or less) ends the procedure as an abort. It then fills
 * (FASE_START TREFILL_RUN) sensors.txt refill_rate kg a second (0.25), the amount so far in gauDat(0)
 * posted with DATVALUECHANGED, until the amount is in: the refrigerant leaves the source bottle
 * (sensors.txt source_tank, kg, 12 when absent) and goes into the unit's tank (tank_weight). When the
 * source bottle is empty _ERROR 66 asks for a full one (OK: source_tank is read again, Esc aborts); when
 * the unit's tank reaches its capacity (tank_weight - fTankTare at fTankCapacity) _WARNING 116 ends the fill. Then it
 * clears the hoses (FASE_START TREFILL_CLEARING, sensors.txt tankrefill_clearing_seconds, 3), asks for the
 * low-side hose off the source (_WARNING 67), adds the amount to fRefrigerant_Replenished and completes. */
#include "script.h"

static float amount, filled, source_left;
static long long next_tick;

static int source_pressure(yf_step *c) {
    static int warned;
    if (c->first) warned = 0;
    if (!warned) {
        if (yf_step_key("source_pressure", 6.0f) > 0) return NEXT;
        yf_step_logic(IOMSG_WARNING, 0x30000 | EWID_TANKREFILL_INSUFF_PRESSURE);
        warned = 1;
        return STAY;
    }
    switch (yf_step_answer()) {
    case AD_USER_OK: warned = 0; return STAY; /* looks again */
    case AD_USER_ESC: yf_step_logic(IOMSG_PROCEDURECOMPLETE, PCID_ABORT); return DONE;
    }
    return STAY;
}

/* The amount the page wrote (setup value fTankFillAmount). */
static int take_amount(yf_step *c) {
    amount = yf_step_setup(yf_setup_id("fTankFillAmount"));
    if (amount <= 0) {
        yf_step_logic(IOMSG_PROCEDURECOMPLETE, PCID_ABORT);
        return DONE;
    }
    filled = 0;
    source_left = yf_step_key("source_tank", 12.0f);
    yf_step_dat(0, 0);
    yf_step_value(IOMSG_DATVALUECHANGED, 0);
    return NEXT;
}

static int fill(yf_step *c) {
    static int waiting; /* 1: source empty said, 2: tank full said */
    if (c->first) { waiting = 0; next_tick = c->now + 1000; }
    if (waiting) {
        int a = yf_step_answer();
        if (a < 0) return STAY;
        if (waiting == 2) return NEXT;
        if (a == AD_USER_ESC) { yf_step_logic(IOMSG_PROCEDURECOMPLETE, PCID_ABORT); return DONE; }
        waiting = 0;
        source_left = yf_step_key("source_tank", 12.0f); /* the bottle connected now */
        next_tick = c->now + 1000;
    }
    if (c->now < next_tick) return STAY;
    next_tick += 1000;
    float tank = yf_step_reading(ADCVAL_B1_REFRIGERANTE, 0);
    float room = yf_step_setup(yf_setup_id("fTankCapacity")) - (tank - yf_step_setup(yf_setup_id("fTankTare")));
    float step = yf_step_key("refill_rate", 0.25f);
    if (step > amount - filled) step = amount - filled;
    if (step > source_left) step = source_left;
    if (step > room) step = room > 0 ? room : 0;
    filled += step;
    source_left -= step;
    /* the refrigerant goes from the source bottle into the unit's tank */
    yf_sensor_set("tank_weight", tank + step);
    yf_sensor_set("source_tank", source_left);
    yf_step_dat(0, filled);
    yf_step_value(IOMSG_DATVALUECHANGED, 0);
    if (filled >= amount - 0.0005f) return NEXT;
    if (room - step <= 0.0005f) {
        yf_step_logic(IOMSG_WARNING, 0x10000 | EWID_TANK_LEVEL_OK);
        waiting = 2;
    } else if (source_left <= 0.0005f) {
        yf_step_logic(IOMSG_ERROR, 0x30000 | EWID_TANKEMPTY);
        waiting = 1;
    }
    return STAY;
}

static int count(yf_step *c) {
    int id = yf_setup_id("fRefrigerant_Replenished");
    yf_step_setup_set(id, yf_step_setup(id) + filled);
    return NEXT;
}

const step yf_s_tankrefill[] = {START, SETTLE,
                                {OP_LOGIC, IOMSG_FASE_START, FSID_TREFILL_TEST_PRESSURE},
                                ASK(IOMSG_WARNING, 0x30000 | EWID_CONNECT_HOSES_SOURCE_TANK),
                                CALL(source_pressure),
                                ASK(IOMSG_WARNING, 0x30000 | EWID_CONNECT_HOSES_SOURCE_TANK_LOW_SIDE),
                                CALL(take_amount),
                                {OP_LOGIC, IOMSG_FASE_START, FSID_TREFILL_RUN},
                                CALL(fill),
                                {OP_LOGIC, IOMSG_FASE_START, FSID_TREFILL_CLEARING},
                                {OP_WAIT_KEY, 3, 0, "tankrefill_clearing_seconds"},
                                ASK(IOMSG_WARNING, 0x10000 | EWID_TANK_REFILL_VDA_MSG),
                                CALL(count),
                                COMPLETE(PCID_OK),
                                {OP_IDLE}};

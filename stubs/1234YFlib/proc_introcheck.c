/* I/O board library stand-in (1234YFlib.dll; not the real thing): the checks while the operator enters the
 * vehicle data, IOPROC.INTROCHECK (wIntroproc, before a charge, an automatic service or a flushing). The
 * board looks at the ambient temperature (sensors.txt ambient_temperature below min_ambient_temperature,
 * 10 degrees C when absent: _WARNING 207) and at the refrigerant in its tank (tank_weight - fTankTare -
 * fTankDeadSpace below 3.6 kg, the least the page reckons with: _WARNING 206); each warning waits for the
 * operator, OK goes on, Esc ends the procedure as an abort. Then PROCEDURECOMPLETE (PCID.OK). */
#include "script.h"

/* Posts _WARNING code (OK and Esc) when bad, then waits for the answer. */
static int warn_if(yf_step *c, int bad, int code) {
    static int asked;
    if (c->first) {
        asked = 0;
        if (!bad) return NEXT;
        yf_step_answer(); /* an earlier notice of the page (AD_USER 9) is no answer */
        yf_step_logic(IOMSG_WARNING, 0x30000 | code);
        asked = 1;
    }
    switch (yf_step_answer()) {
    case AD_USER_OK: return NEXT;
    case AD_USER_ESC: yf_step_logic(IOMSG_PROCEDURECOMPLETE, PCID_ABORT); return DONE;
    }
    return STAY;
}

static int ambient(yf_step *c) {
    int bad = c->first && yf_step_reading(ADCVAL_T1_AMBIENT, 22.0f) < yf_step_key("min_ambient_temperature", 10.0f);
    return warn_if(c, bad, EWID_AMBIENT_TEMP_LOW);
}

static int tank(yf_step *c) {
    int bad = c->first && yf_step_reading(ADCVAL_B1_REFRIGERANTE, 0) - yf_step_setup(yf_setup_id("fTankTare")) -
                                  yf_step_setup(yf_setup_id("fTankDeadSpace")) < 3.6f;
    return warn_if(c, bad, EWID_TANK_LEVEL_LOW);
}

const step yf_s_introcheck[] = {START, SETTLE, CALL(ambient), CALL(tank), COMPLETE(PCID_OK), {OP_IDLE}};

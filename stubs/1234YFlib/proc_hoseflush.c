/* I/O board library stand-in (1234YFlib.dll; not the real thing): the hose flush, IOPROC.HOSEFLUSH
 * (wHoseFlush: Settings > Hose flush, and inside an automatic service or a charge with POE oil). The board
 * asks for both service hoses on the storage ports (_WARNING 3, OK and Esc), needs room in its tank for the
 * refrigerant it pushes through them (tank_weight - fTankTare at fTankCapacity or more: _ERROR 8, tank full,
 * then the procedure ends as an abort) and pressure in the tank to push it (sensors.txt tank_pressure at 0
 * or below: _WARNING 4, no flow, OK looks again, Esc aborts). Then it flushes (FASE_START
 * HOSEFLUSH_FLUSHING_HOSES, then HOSEFLUSH_FLUSHING_HOSES_TIME with sensors.txt hoseflush_seconds, 30,
 * counted down in gauDat(0)), says the hoses are flushed (_WARNING 0, OK) and completes (PCID.OK). Codes:
 * wHoseFlush's PROCCOMPLETE (CODES-screens.md). */
#include "script.h"

#define HF_RECOVER_END 0
#define HF_FILTER_WARNING 3
#define HF_RECOVER_NO_FLOW 4
#define HF_FILTER_AREADY_COMPLETE 8

static int checks(yf_step *c) {
    static int waiting; /* 1: tank full said, 2: no flow asked */
    if (c->first) waiting = 0;
    if (waiting) {
        int a = yf_step_answer();
        if (a < 0) return STAY;
        if (waiting == 1 || a == AD_USER_ESC) { yf_step_logic(IOMSG_PROCEDURECOMPLETE, PCID_ABORT); return DONE; }
        waiting = 0;
    }
    float capacity = yf_step_setup(yf_setup_id("fTankCapacity"));
    if (capacity > 0 && yf_step_reading(ADCVAL_B1_REFRIGERANTE, 0) - yf_step_setup(yf_setup_id("fTankTare")) >= capacity) {
        yf_step_logic(IOMSG_ERROR, 0x10000 | HF_FILTER_AREADY_COMPLETE);
        waiting = 1;
        return STAY;
    }
    if (yf_step_reading(ADCVAL_P3_BOMBOLA, 0) <= 0) {
        yf_step_logic(IOMSG_WARNING, 0x30000 | HF_RECOVER_NO_FLOW);
        waiting = 2;
        return STAY;
    }
    return NEXT;
}

const step yf_s_hoseflush[] = {START, SETTLE,
                               ASK(IOMSG_WARNING, 0x30000 | HF_FILTER_WARNING),
                               CALL(checks),
                               {OP_LOGIC, IOMSG_FASE_START, FSID_HOSEFLUSH_FLUSHING_HOSES},
                               {OP_WAIT_MS, 1000},
                               {OP_LOGIC, IOMSG_FASE_START, FSID_HOSEFLUSH_FLUSHING_HOSES_TIME},
                               {OP_COUNTDOWN, 0, 30, "hoseflush_seconds"},
                               ASK(IOMSG_WARNING, 0x10000 | HF_RECOVER_END),
                               COMPLETE(PCID_OK),
                               {OP_IDLE}};

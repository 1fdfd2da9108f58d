/* I/O board library stand-in (1234YFlib.dll; not the real thing): the change of the vacuum pump's oil,
 * IOPROC.CHANGEVACUUMOIL (wChangeVacuumOil: Settings > Change vacuum oil; parameter 1 when a vacuum asked for
 * it, 2 from standby). The board shows the oil's life so far (FASE_START CHANGEVACUUMOIL_TIME, OK and Esc:
 * the page reads fVacuumOilTime; Esc ends the procedure as an abort), runs the pump to warm the oil
 * (FASE_START CHANGEVACUUMOIL_START, sensors.txt changeoil_seconds, 10, counted down in gauDat(0)), clears
 * the unit (CHANGEVACUUMOIL_CLEARING, changeoil_clearing_seconds, 3), has the old oil drained and tells how
 * much new oil the pump takes (CHANGEVACUUMOIL_DRAIN, OK: gauDat(1) = fPumpCapacity), has it filled to the
 * level (CHANGEVACUUMOIL_FILLPUMP, OK), then starts the oil's life again (fVacuumOilTime = 0) and completes
 * (PCID.OK). */
#include "script.h"

static int capacity(yf_step *c) {
    yf_step_dat(1, yf_step_setup(yf_setup_id("fPumpCapacity")));
    return NEXT;
}

static int reset(yf_step *c) {
    yf_step_setup_set(yf_setup_id("fVacuumOilTime"), 0);
    return NEXT;
}

const step yf_s_changevacuumoil[] = {START, SETTLE,
                                     ASK(IOMSG_FASE_START, 0x30000 | FSID_CHANGEVACUUMOIL_TIME),
                                     {OP_LOGIC, IOMSG_FASE_START, FSID_CHANGEVACUUMOIL_START},
                                     {OP_COUNTDOWN, 0, 10, "changeoil_seconds"},
                                     {OP_LOGIC, IOMSG_FASE_START, FSID_CHANGEVACUUMOIL_CLEARING},
                                     {OP_WAIT_KEY, 3, 0, "changeoil_clearing_seconds"},
                                     CALL(capacity),
                                     ASK(IOMSG_FASE_START, 0x10000 | FSID_CHANGEVACUUMOIL_DRAIN),
                                     ASK(IOMSG_FASE_START, 0x10000 | FSID_CHANGEVACUUMOIL_FILLPUMP),
                                     CALL(reset),
                                     COMPLETE(PCID_OK),
                                     {OP_IDLE}};

/* I/O board library stand-in (1234YFlib.dll; not the real thing): the calibration check of the scale,
 * IOPROC.CALIBRATION_CHECK (wCalibrationCheck, Settings > Calibration check). The board asks for the reference
 * weight on the scale (_WARNING CALIBRATION_CHECK_PAN_ON_SCALE, OK and Esc shown; Esc ends the procedure),
 * weighs it (CALIBRATION_CHECK_STARTED) and compares what the scale reads with the reference weight: within
 * 1 % it reports CALIBRATION_CHECK_COMPLETE, else the alarm CALIBRATION_CHECK_ERROR; each waits for OK.
 * sensors.txt: calibration_check_reference (kg, 5) is the reference weight, calibration_check_reading (kg, the
 * reference weight) what the scale reads with it on; the check takes them as the procedure starts. */
#include "script.h"

#define FSID_CALIBRATION_CHECK_START 105
enum { CC_ERROR = 0, CC_PAN_ON_SCALE = 0, CC_STARTED = 1, CC_COMPLETE = 2 };
#define OK_ESC 0x30000
#define OK_ONLY 0x10000

static const step s_pass[] = {START,
                              {OP_WAIT_MS, 500},
                              {OP_LOGIC, IOMSG_FASE_START, FSID_CALIBRATION_CHECK_START, NULL},
                              {OP_ASK, IOMSG_WARNING, OK_ESC | CC_PAN_ON_SCALE, NULL},
                              {OP_LOGIC, IOMSG_WARNING, CC_STARTED, NULL},
                              {OP_WAIT_MS, 2000},
                              {OP_LOGIC, IOMSG_WARNING, OK_ONLY | CC_COMPLETE, NULL},
                              {OP_WAIT_USER},
                              COMPLETE(PCID_OK),
                              {OP_IDLE}};
static const step s_fail[] = {START,
                              {OP_WAIT_MS, 500},
                              {OP_LOGIC, IOMSG_FASE_START, FSID_CALIBRATION_CHECK_START, NULL},
                              {OP_ASK, IOMSG_WARNING, OK_ESC | CC_PAN_ON_SCALE, NULL},
                              {OP_LOGIC, IOMSG_WARNING, CC_STARTED, NULL},
                              {OP_WAIT_MS, 2000},
                              {OP_LOGIC, IOMSG_ERROR, OK_ONLY | CC_ERROR, NULL},
                              {OP_WAIT_USER},
                              COMPLETE(PCID_ABORT),
                              {OP_IDLE}};

const step *yf_s_calibrationcheck(void) {
    float ref = 5, reading, d;
    yf_sensor_extra("calibration_check_reference", &ref);
    reading = ref;
    yf_sensor_extra("calibration_check_reading", &reading);
    d = reading > ref ? reading - ref : ref - reading;
    return d <= ref / 100 ? s_pass : s_fail;
}

/* I/O board library stand-in (1234YFlib.dll; not the real thing): the filter replacement,
 * IOPROC.REPLACEFILTER (wReplaceFilter: Settings > Change filter, and inside a recovery). The board tells
 * the filter's life so far and asks whether to replace it (_WARNING 142, OK and Esc: Esc ends the
 * procedure as an abort), clears the filter (FASE_START REPLACEF_CLEAR, sensors.txt
 * replacefilter_clearing_seconds, 5), has the filter replaced (_WARNING 139, OK) and asks for the new
 * filter's serial (FASE_START REPLACEF_ENTER_SERIAL). The page checks that it is 10 hex digits and hands it
 * over as gauDat(0) (the first 4 digits) and gauDat(1) (the last 6) with AD_USER 1. The board takes a
 * serial whose two parts are whole numbers in their range and that is not the serial of the filter being
 * replaced (board.txt filter_serial); otherwise _ERROR 141 (OK), then it asks again. It then records the
 * serial, starts the filter's life again (fFilterWeight = 0) and completes (PCID.OK). */
#include "script.h"

static int serial(yf_step *c) {
    static int phase; /* 0: asked for the serial, 1: said it is wrong */
    if (c->first) {
        phase = 0;
        yf_step_answer();
        yf_step_logic(IOMSG_FASE_START, 0x10000 | FSID_REPLACEF_ENTER_SERIAL);
        return STAY;
    }
    int a = yf_step_answer();
    if (a < 0) return STAY;
    if (a == AD_USER_ESC) { yf_step_logic(IOMSG_PROCEDURECOMPLETE, PCID_ABORT); return DONE; }
    if (phase == 1) {
        phase = 0;
        yf_step_logic(IOMSG_FASE_START, 0x10000 | FSID_REPLACEF_ENTER_SERIAL);
        return STAY;
    }
    float hi = yf_step_dat_get(0), lo = yf_step_dat_get(1);
    long number = ((long)hi << 24) | (long)lo;
    if (hi < 0 || hi > 0xFFFF || lo < 0 || lo > 0xFFFFFF || hi != (float)(long)hi || lo != (float)(long)lo ||
        number == yf_board_get("filter_serial", -1)) {
        phase = 1;
        yf_step_logic(IOMSG_ERROR, 0x10000 | FSID_REPLACEF_ENTER_SERIAL_ERR);
        return STAY;
    }
    yf_board_set("filter_serial", number);
    yf_step_setup_set(yf_setup_id("fFilterWeight"), 0);
    return NEXT;
}

const step yf_s_replacefilter[] = {START, SETTLE,
                                   ASK(IOMSG_WARNING, 0x30000 | FSID_CHECK_lAST_REPLACE_FILTER_ALT),
                                   {OP_LOGIC, IOMSG_FASE_START, FSID_REPLACEF_CLEAR},
                                   {OP_WAIT_KEY, 5, 0, "replacefilter_clearing_seconds"},
                                   ASK(IOMSG_WARNING, 0x10000 | FSID_REPLACEF_REMOVE_FILTER),
                                   CALL(serial),
                                   COMPLETE(PCID_OK),
                                   {OP_IDLE}};

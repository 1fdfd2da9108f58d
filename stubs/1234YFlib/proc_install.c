/* I/O board library stand-in (1234YFlib.dll; not the real thing): the install validation procedure,
 * IOPROC.SERVICE with IOPRM.SERVICE_INSTALL (wInstallValidation, first run and Service > Install routine).
 * The board asks for the service hoses on the storage ports (_WARNING 103, OK and Esc shown), waits for the
 * answer, then clears the unit: sensors.txt install_seconds (10) counted down in gauDat(0). */
#include "script.h"

const step yf_s_install[] = {START,
                             {OP_LOGIC, IOMSG_WARNING, 0x30000 | 103, NULL},
                             {OP_WAIT_USER},
                             {OP_COUNTDOWN, 0, 10, "install_seconds"},
                             COMPLETE(PCID_OK),
                             {OP_IDLE}};

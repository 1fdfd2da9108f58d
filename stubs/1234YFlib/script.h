/* I/O board library stand-in (1234YFlib.dll; not the real thing): the steps of the procedure scripts that
 * the board's thread runs (engine.c). A procedure with a script of its own keeps it in proc_<name>.c. */
#ifndef SCRIPT_H
#define SCRIPT_H
#include "yf.h"

enum op {
    OP_END,       /* the script is over: the board stays in the procedure, idle */
    OP_LOGIC,     /* post MSG_AC_EU_LOGIC (a = IOMSG, b = parameter) */
    OP_WAIT_MS,   /* wait a ms */
    OP_WAIT_KEY,  /* wait sensors.txt key s seconds (a = default seconds) */
    OP_WAIT_USER, /* wait for the operator's answer (eac_SetValue AD_USER) */
    OP_WARNINGS,  /* for each code listed in sensors.txt key s: post _WARNING code, wait for the answer */
    OP_IDLE,      /* the procedure is over: back to IDLE */
    OP_COUNTDOWN, /* count sensors.txt key s seconds (b = default) down to 0: each second the seconds left go
                     into the app's gauDat(a) and MSG_AC_EU_VALUE (IOMSG.DATVALUECHANGED, a) is posted */
    OP_ASK,       /* post MSG_AC_EU_LOGIC (a = IOMSG, b = parameter) and wait for the operator's answer: OK (1)
                     goes on, Esc (2) ends the procedure with PROCEDURECOMPLETE(PCID.ABORT); other values
                     are not answers */
};
typedef struct { enum op op; int a, b; const char *s; } step;

#define START {OP_LOGIC, IOMSG_PROCEDURESTART, 0, NULL}
#define COMPLETE(r) {OP_LOGIC, IOMSG_PROCEDURECOMPLETE, r, NULL}

#pragma GCC visibility push(hidden)
extern const step yf_s_install[];
const step *yf_s_calibrationcheck(void);
#pragma GCC visibility pop
#endif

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
    OP_CALL,      /* fn(s) does the step (board thread, library lock not held), with the yf_script_* helpers
                     below: it returns 0 to be called again at the next pass, 1 when the step is done */
};
typedef struct step { enum op op; int a, b; const char *s; int (*fn)(const struct step *); } step;

#define START {OP_LOGIC, IOMSG_PROCEDURESTART, 0, NULL}
#define COMPLETE(r) {OP_LOGIC, IOMSG_PROCEDURECOMPLETE, r, NULL}

#pragma GCC visibility push(hidden)
/* Helpers of OP_CALL functions. */
void yf_script_post(int logic, int msg, intptr_t lp); /* posted after this pass (logic: MSG_AC_EU_LOGIC) */
int yf_script_first(void);             /* 1 on the first call of the step */
int yf_script_answer(void);            /* the operator's answer not yet taken (then taken), -1: none */
int yf_script_elapsed(long long ms);   /* 1 once ms have passed since the first call after the last 1 */
void yf_script_dat(int slot, float v); /* the app's gauDat(slot).s */
float yf_script_dat_get(int slot);
int yf_script_proc(void);              /* the running procedure (IOPROC) and its parameter */
int yf_script_param(void);

/* service.c: told of each procedure the app starts (library lock held). */
void yf_service_go(int proc, int param);

extern const step yf_s_install[];
extern const step yf_s_vacuum[], yf_s_recovery[], yf_s_draining[], yf_s_automatic[], yf_s_charge[], yf_s_flush[];
#pragma GCC visibility pop
#endif

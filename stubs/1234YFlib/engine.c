/* I/O board library stand-in (1234YFlib.dll; not the real thing): the board's thread and its procedures.
 * One native thread, started by eac_InitThreadIO and driven by eac_PilotaThread, does what the board does
 * for the app while it runs: every 500 ms it takes the sensor readings (sensors.c), writes the changed ones
 * into the app's ADC array (UDT_IOVAL a = counts, s = value) and posts MSG_AC_EU_VALUE
 * (IOMSG.ADCVALUECHANGED, channel); every second, while a procedure runs (not IDLE), it posts MSG_AC_EU_VALUE (IOMSG.ORARIO1SEC); while idle it posts IOMSG.IDLE and IOMSG.none in turn. It also steps
 * the procedure that eac_GoProcedure started: a procedure is a short script of steps (post a message,
 * wait, wait for the operator's answer through eac_SetValue(AD_USER), ...), see the scripts below.
 * The thread never calls into the program: it only posts messages (stub_PostSelf of the coredll stand-in)
 * and writes the values into the arrays the app handed over. */
#include "yf.h"
#include <errno.h>
#include <sys/syscall.h>
#include <time.h>

#define TICK_MS 100
#define ADC_MS 500
#define CLOCK_MS 1000
#define GO_DELAY_MS 500


#include "script.h"

static const step s_standby[] = {START, {OP_END}};
static const step s_airpurge[] = {START, {OP_WAIT_KEY, 10, 0, "airpurge_seconds"}, COMPLETE(PCID_OK), {OP_IDLE}};
/* The start-up test ends a second after its reports: wMain, still taking a report, would otherwise take
 * the end first (its page loop lets the next message in) and pass over the report. */
static const step s_startup[] = {START, {OP_WAIT_KEY, 2, 0, "startup_test_seconds"},
                                 {OP_WARNINGS, 0, 0, "startup_warnings"}, {OP_WAIT_MS, 1000}, COMPLETE(PCID_OK), {OP_IDLE}};
/* The start-up hose clearing (wStartupHoseClearing, after a full cylinder or a high LP offset): the hoses off
 * the vehicle (_WARNING EWID 203, OK), then their refrigerant taken back (FASE_START, phase_seconds). */
static const step s_startuphoseclearing[] = {START, SETTLE, ASK(IOMSG_WARNING, 0x10000 | EWID_STARTUPHOSECLEARING_DISCONNECT_HOSES),
                                             {OP_LOGIC, IOMSG_FASE_START, FSID_RECUPERO_IDENTIFY_GAS_CLEAR_HOSES},
                                             {OP_WAIT_KEY, 1, 0, "phase_seconds"}, COMPLETE(PCID_OK), {OP_IDLE}};
/* Procedures without a script of their own yet: they start, and wait for the page. */
static const step s_generic[] = {START, {OP_END}};

static const step *script_for(int proc, int param) {
    switch (proc) {
    case IOPROC_IDLE: return NULL;
    case IOPROC_STANDBY: return s_standby;
    case IOPROC_AIRPURGE: return s_airpurge;
    case IOPROC_SERVICE: return param == StartupTest_startup_test ? s_startup : param == IOPRM_SERVICE_INSTALL ? yf_s_install : param == IOPRM_SERVICE_AIRPURGE ? yf_s_manualairpurge : param == 0 ? yf_s_monitor : s_generic;
    case IOPROC_STARTUPHOSECLEARING: return s_startuphoseclearing;
    case IOPROC_TANKREFILL: return yf_s_tankrefill;
    case IOPROC_INTROCHECK: return yf_s_introcheck;
    case IOPROC_HOSEFLUSH: return yf_s_hoseflush;
    case IOPROC_REPLACEFILTER: return yf_s_replacefilter;
    case IOPROC_CHANGEVACUUMOIL: return yf_s_changevacuumoil;
    case IOPROC_VACUUM: return yf_s_vacuum;
    case IOPROC_RECUPERO: return yf_s_recovery;
    case IOPROC_SCARICOOLIO: return yf_s_draining;
    case IOPROC_AUTOMATIC: return yf_s_automatic;
    case IOPROC_CHARGE: return yf_s_charge;
    case IOPROC_FLUSH: return yf_s_flush;
    case IOPROC_TARATURE: return yf_s_cal_scale;
    case IOPROC_TARATURETEMPERATURA: return yf_s_cal_temperature;
    case IOPROC_TARATUREVELOCI: return yf_s_cal_autozero;
    case IOPROC_CAL_UL: return yf_s_cal_ul;
    case IOPROC_SETTANK_TARE: return yf_s_settank_tare;
    case IOPROC_SERVICE_VACUUM: return yf_s_service_vacuum;
    case IOPROC_SERVICE_LEAK_TEST: return yf_s_service_leak;
    case IOPROC_CALIBRATION_CHECK: return yf_s_calibrationcheck;
    case IOPROC_TESTELIOUSA: return yf_s_helium;
    case IOPROC_HP_PRESSURE_TEST: return yf_s_hp_test;
    case IOPROC_VENT_UNIT: return yf_s_vent_unit;
    case IOPROC_VDAPRESSURETEST: return yf_s_vda_pressure;
    case IOPROC_OILINJECTTEST: return yf_s_oil_inject;
    case IOPROC_TARATURARPM: return yf_s_airflow;
    case IOPROC_COLLAUDO: return yf_collaudo(param);
    case IOPROC_TUVFILTERLEAKCHECK: return yf_s_tuvfilterleakcheck;
    case IOPROC_TUVPRESSUREDECAYLEAKCHECK: return yf_s_tuvpressuredecay;
    default: return s_generic;
    }
}

pthread_mutex_t yf_lock = PTHREAD_MUTEX_INITIALIZER;
static pthread_cond_t wake = PTHREAD_COND_INITIALIZER;
static pthread_t thread;
static int started, quit, running;
static unsigned msg_value, msg_logic, msg_keyb;

/* Procedure state (under yf_lock). */
static int proc = IOPROC_IDLE, proc_param;
static const step *script;
static int pc;               /* current step */
static long long step_until; /* ms deadline of a waiting step */
static int warn_index;       /* next entry of the OP_WARNINGS list */
static int count_left = -1;  /* seconds left of an OP_COUNTDOWN */
static long long go_until;   /* the procedure asked for starts at this time (ms) */
static int user_answer = -1; /* AD_USER value not yet taken */
static int asked;            /* an OP_ASK question is out */
static int force_adc;        /* post every channel at the next pass */
static float to_dll[IOTODLL_last]; /* other values the program handed over (eac_SetValue), not yet taken */
static int to_dll_new[IOTODLL_last];
static int step_first = 1;   /* the current step has not run yet (OP_CALL) */

static long long now_ms(void) {
    struct timespec t;
    clock_gettime(CLOCK_MONOTONIC, &t);
    return (long long)t.tv_sec * 1000 + t.tv_nsec / 1000000;
}

static void register_msgs(void) {
    if (!msg_value) msg_value = RegisterWindowMessage(MSGNAME_VALUE);
    if (!msg_logic) msg_logic = RegisterWindowMessage(MSGNAME_LOGIC);
    if (!msg_keyb) msg_keyb = RegisterWindowMessage(MSGNAME_KEYB);
}

void yf_post_value(int msg, intptr_t lparam) { register_msgs(); stub_PostSelf(msg_value, msg, lparam); }
void yf_post_logic(int msg, intptr_t lparam) { register_msgs(); stub_PostSelf(msg_logic, msg, lparam); }
void yf_post_key(intptr_t key) { register_msgs(); stub_PostSelf(msg_keyb, key, 0); }

/* Writes a reading into the app's ADC element. The app writes these elements only before it hands them
 * over (io_Init), so an element that no longer holds what the library last wrote there has moved: the
 * runtime's garbage collector moves arrays that are not pinned. The library then stops writing into the
 * app's memory (it would write into memory that is no longer the array) and says so once on stderr. */
static int32_t last_a[N_ADC];
static float last_s[N_ADC];
static int written[N_ADC];

void yf_adc_forget(int ch) { written[ch] = 0; }

void yf_adc_write(int ch, int32_t a, float v) {
    static int warned;
    UDT_IOVAL *p = yf_adc[ch];
    if (!p) return;
    if (written[ch] && (p->a != last_a[ch] || p->s != last_s[ch])) {
        for (int i = 0; i < N_ADC; i++) yf_adc[i] = NULL;
        if (!warned) fprintf(stderr, "1234YFlib stand-in: the app's ADC array has moved (not pinned); "
                                     "readings are no longer written into it\n");
        warned = 1;
        return;
    }
    p->a = last_a[ch] = a;
    p->s = last_s[ch] = v;
    written[ch] = 1;
}

/* The readings into the app's ADC array; changed channels (all when forced) are announced. */
static void adc_pass(int force) {
    static yf_reading last[N_ADC];
    static int have_last;
    yf_reading r[N_ADC];
    int changed[N_ADC];
    yf_sensors_read(r);
    pthread_mutex_lock(&yf_lock);
    for (int i = 0; i < N_ADC; i++) {
        changed[i] = 0;
        if (!r[i].valid) continue;
        if (force || !have_last || last[i].value != r[i].value || last[i].raw != r[i].raw || !last[i].valid) {
            yf_adc_write(i, r[i].raw, r[i].value);
            changed[i] = 1;
        }
    }
    pthread_mutex_unlock(&yf_lock);
    memcpy(last, r, sizeof last);
    have_last = 1;
    for (int i = 0; i < N_ADC; i++)
        if (changed[i]) yf_post_value(IOMSG_ADCVALUECHANGED, i);
}

/* One warning code from a comma-separated list, or -1 past its end. */
static int list_item(const char *key, int index) {
    char v[512], *save = NULL, *tok;
    int i = 0;
    if (!yf_sensor_text(key, v, sizeof v)) return -1;
    for (tok = strtok_r(v, ", ", &save); tok; tok = strtok_r(NULL, ", ", &save), i++)
        if (i == index) return (int)strtol(tok, NULL, 0);
    return -1;
}

/* Runs the script's steps that are due; called by the thread with yf_lock held. Messages are posted after
 * the lock is released (pending list). */
typedef struct { int logic, msg; intptr_t lp; } pending;

static pending *step_out;
static int step_n, step_max;

/* A warning or error asks the operator anew: an answer given before it is not its answer. */
void yf_step_logic(int msg, intptr_t lp) {
    if (msg == IOMSG_WARNING || msg == IOMSG_ERROR) user_answer = -1;
    if (step_n < step_max) step_out[step_n++] = (pending){1, msg, lp};
}
void yf_step_value(int msg, intptr_t lp) { if (step_n < step_max) step_out[step_n++] = (pending){0, msg, lp}; }

/* A value the program handed over with eac_SetValue(quale) (AD_FLOATVALUE1 ...) since it was last taken: 1
 * and the value. */
int yf_step_take_value(int quale, float *v) {
    if (quale <= 0 || quale >= IOTODLL_last || !to_dll_new[quale]) return 0;
    to_dll_new[quale] = 0;
    if (v) *v = to_dll[quale];
    return 1;
}

/* The operator's answer (1 OK, 2 Esc, 3 the recovery page's vacuum button), taken; -1 while there is none. */
int yf_step_answer(void) {
    int a = user_answer;
    if (a != AD_USER_OK && a != AD_USER_ESC && a != 3) return -1;
    user_answer = -1;
    return a;
}

static void go_idle(void) {
    proc = IOPROC_IDLE;
    script = NULL;
    snprintf(yf_phase_text, sizeof yf_phase_text, "IDLE");
}

static int script_pass(pending *out, int max) {
    int n = 0, r;
    long long t = now_ms();
    while (script && n < max) {
        const step *s = &script[pc];
        switch (s->op) {
        case OP_END: return n;
        case OP_LOGIC:
            out[n++] = (pending){1, s->a, s->b};
            pc++;
            break;
        case OP_WAIT_MS:
        case OP_WAIT_KEY:
            if (!step_until) {
                float sec = (float)s->a;
                if (s->op == OP_WAIT_KEY) yf_sensor_extra(s->s, &sec);
                step_until = t + (s->op == OP_WAIT_MS ? s->a : (long long)(sec * 1000));
            }
            if (t < step_until) return n;
            step_until = 0;
            pc++;
            break;
        case OP_COUNTDOWN:
            if (count_left < 0) {
                float sec = (float)s->b;
                yf_sensor_extra(s->s, &sec);
                count_left = (int)sec;
                step_until = t;
            }
            if (t < step_until) return n;
            if (s->a >= 0 && s->a < N_DAT && yf_dat[s->a]) { yf_dat[s->a]->a = count_left; yf_dat[s->a]->s = (float)count_left; }
            out[n++] = (pending){0, IOMSG_DATVALUECHANGED, s->a};
            if (count_left-- > 0) { step_until = t + 1000; return n; }
            count_left = -1;
            step_until = 0;
            pc++;
            break;
        case OP_WAIT_USER:
            if (user_answer < 0) return n;
            user_answer = -1;
            pc++;
            break;
        case OP_WARNINGS: {
            int code = list_item(s->s, warn_index / 2);
            if (code < 0) { warn_index = 0; pc++; break; }
            if (warn_index % 2 == 0) {
                user_answer = -1;
                out[n++] = (pending){1, IOMSG_WARNING, code};
                warn_index++;
                /* a full cylinder is only reported (wMain asks the operator nothing, hose clearing follows) */
                if (code == Errori_err_startup_cylinderfull) warn_index++;
            } else {
                if (user_answer < 0) return n;
                user_answer = -1;
                warn_index++;
            }
            break;
        }
        case OP_IDLE:
            go_idle();
            return n;
        case OP_ASK:
            if (!asked) {
                user_answer = -1;
                out[n++] = (pending){1, s->a, s->b};
                asked = 1;
            }
            if ((r = yf_step_answer()) < 0) return n;
            asked = 0;
            if (r == AD_USER_ESC) {
                out[n++] = (pending){1, IOMSG_PROCEDURECOMPLETE, PCID_ABORT};
                go_idle();
                return n;
            }
            pc++;
            break;
        case OP_CALL: {
            yf_step c = {t, step_first, proc_param};
            step_out = out;
            step_n = n;
            step_max = max;
            step_first = 0;
            r = s->fn(&c);
            n = step_n;
            if (r == STAY) return n;
            step_first = 1;
            if (r == DONE) { go_idle(); return n; }
            pc += r;
            break;
        }
        }
    }
    return n;
}

static void *board_thread(void *arg) {
    long long next_adc = 0, next_clock = now_ms() + CLOCK_MS;
    long long next_idle = 0;
    unsigned idle_ticks = 0;
    pthread_mutex_lock(&yf_lock);
    while (!quit) {
        struct timespec until;
        /* The wait ends by this machine's clock (the unit's clock, moved by the clock stand-in, is not it). */
        syscall(SYS_clock_gettime, CLOCK_REALTIME, &until);
        until.tv_nsec += TICK_MS * 1000000L;
        if (until.tv_nsec >= 1000000000L) { until.tv_sec++; until.tv_nsec -= 1000000000L; }
        pthread_cond_timedwait(&wake, &yf_lock, &until);
        if (quit) break;
        if (!running) continue;
        pending p[32];
        /* While the board is idle it also posts IOMSG.IDLE and IOMSG.none (the board is free, as uWiFi waits for
         * after a connection) in turn, every eac_GoProcedure(IDLE, ms) ms (1 s when 0). */
        int idle = proc == IOPROC_IDLE, tick = idle && proc_param > 0 ? proc_param : CLOCK_MS;
        long long t = now_ms();
        /* A procedure just asked for starts after GO_DELAY_MS, as the board takes a moment: its messages
         * then reach the page once it is laid out, not while it still clears the old one (a page that
         * asks for its procedure first would run again on each message it gets meanwhile). */
        int held = t < go_until;
        int n = held ? 0 : script_pass(p, 32), force = held ? 0 : force_adc;
        if (!held) force_adc = 0;
        int ticking = proc != IOPROC_IDLE; /* the 1 s clock belongs to a running procedure */
        pthread_mutex_unlock(&yf_lock);
        /* After a new procedure the readings go first: a page that has just opened drops its first few
         * messages (app_LanciaAutoma, gblnOnChangePag), and they must not be the procedure's. */
        if (force || t >= next_adc) { adc_pass(force); next_adc = t + ADC_MS; }
        for (int i = 0; i < n; i++) {
            if (p[i].logic) yf_post_logic(p[i].msg, p[i].lp);
            else yf_post_value(p[i].msg, p[i].lp);
        }
        if (t >= next_clock) { if (ticking) yf_post_value(IOMSG_ORARIO1SEC, 0); next_clock += CLOCK_MS; if (next_clock < t) next_clock = t + CLOCK_MS; }
        if (!idle) next_idle = t + tick;
        else if (t >= next_idle) { yf_post_value(idle_ticks++ % 2 ? IOMSG_none : IOMSG_IDLE, 0); next_idle = t + tick; }
        pthread_mutex_lock(&yf_lock);
    }
    pthread_mutex_unlock(&yf_lock);
    return NULL;
}

int yf_engine_start(void) {
    int ok = 1;
    register_msgs();
    pthread_mutex_lock(&yf_lock);
    if (!started) {
        quit = 0;
        ok = pthread_create(&thread, NULL, board_thread, NULL) == 0;
        started = ok;
    }
    pthread_mutex_unlock(&yf_lock);
    return ok;
}

void yf_engine_stop(void) {
    pthread_mutex_lock(&yf_lock);
    int was = started;
    quit = 1;
    running = 0;
    started = 0;
    pthread_cond_broadcast(&wake);
    pthread_mutex_unlock(&yf_lock);
    if (was) pthread_join(thread, NULL);
}

void yf_engine_run(int run) {
    pthread_mutex_lock(&yf_lock);
    if (run && !running) force_adc = 1;
    running = run;
    pthread_cond_broadcast(&wake);
    pthread_mutex_unlock(&yf_lock);
}

int yf_engine_go(int p, int param) {
    if (p < 0 || p >= IOPROC_last) return -1;
    pthread_mutex_lock(&yf_lock);
    proc = p;
    proc_param = param;
    script = script_for(p, param);
    pc = 0;
    step_until = 0;
    warn_index = 0;
    count_left = -1;
    user_answer = -1;
    asked = 0;
    step_first = 1;
    memset(to_dll_new, 0, sizeof to_dll_new);
    /* Not on IDLE: a page that leaves goes IDLE, and a burst of readings then reaches the sequencer
     * (ww*_Automa) that picks the next page, which runs again on each message it gets. */
    force_adc = p != IOPROC_IDLE;
    go_until = now_ms() + GO_DELAY_MS;
    yf_service_go(p, param);
    snprintf(yf_phase_text, sizeof yf_phase_text, "procedure %d (%d)", p, param);
    pthread_cond_broadcast(&wake);
    pthread_mutex_unlock(&yf_lock);
    return 0;
}

void yf_engine_user(int value) {
    pthread_mutex_lock(&yf_lock);
    user_answer = value;
    pthread_cond_broadcast(&wake);
    pthread_mutex_unlock(&yf_lock);
}

/* A value the program hands to the board (eac_SetValue): AD_USER is the operator's answer. */
void yf_engine_value(int quale, float value) {
    if (quale == IOTODLL_AD_USER) { yf_engine_user((int)value); return; }
    if (quale <= 0 || quale >= IOTODLL_last) return;
    pthread_mutex_lock(&yf_lock);
    to_dll[quale] = value;
    to_dll_new[quale] = 1;
    pthread_cond_broadcast(&wake);
    pthread_mutex_unlock(&yf_lock);
}

/* The operator's abort (IONOTIFY.USER): a running procedure ends with PCID.ABORT. */
void yf_engine_abort(void) {
    int post = 0;
    pthread_mutex_lock(&yf_lock);
    if (proc != IOPROC_IDLE && proc != IOPROC_STANDBY && script) {
        proc = IOPROC_IDLE;
        script = NULL;
        post = 1;
    }
    pthread_mutex_unlock(&yf_lock);
    if (post) yf_post_logic(IOMSG_PROCEDURECOMPLETE, PCID_ABORT);
}

/* The program may end without eac_EndThread: the thread is only told to stop. */
__attribute__((destructor)) static void at_unload(void) {
    quit = 1;
    pthread_cond_broadcast(&wake);
}

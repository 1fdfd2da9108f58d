/* I/O board library stand-in (1234YFlib.dll; not the real thing): the unit's ticket printer. Lines added
 * with eacPrnAddLine are printed by eacPrnPrint as one ticket appended to a text file of the unit,
 * <unit root>/printer.txt; each ticket starts with a separator line. ModePrn flags: PRN_LF prints the
 * number of empty lines the text gives, &H100 (uAnagrafica PRN_CODE.TRATTEGGIATO) as many dashed lines,
 * PRN_IMAGE_PATH prints "[image <path>]"; the other size flags
 * have no meaning in a text file. Printer firmware (eacPrnProgram, a file of the unit) and the printer's code
 * page (eacPrnSelectPrinterCodePage) are not sent: what the printer was given is kept in board.txt
 * (printer_firmware, printer_codepage). */
#include "yf.h"
#include <time.h>

#define PRINTER_FILE "printer.txt"
#define MAXLINES 2000

static char *ticket[MAXLINES];
static int nlines, status = PRN_STS_IDLE, codepage = 1252, printer_codepage;
static pthread_mutex_t prn_lock = PTHREAD_MUTEX_INITIALIZER;

static void add(const char *s) {
    if (nlines < MAXLINES) ticket[nlines++] = strdup(s ? s : "");
}

static void clear(void) {
    for (int i = 0; i < nlines; i++) free(ticket[i]);
    nlines = 0;
}

int32_t eacPrnInit(void) {
    pthread_mutex_lock(&prn_lock);
    clear();
    status = PRN_STS_IDLE;
    pthread_mutex_unlock(&prn_lock);
    return 1;
}

int32_t eacPrnClose(void) {
    pthread_mutex_lock(&prn_lock);
    clear();
    pthread_mutex_unlock(&prn_lock);
    return 1;
}

/* 1 when the line is taken (the app treats <= 0 as refused). */
int32_t eacPrnAddLine(uint16_t FormatLine, const char *strLine) {
    char buf[1024];
    pthread_mutex_lock(&prn_lock);
    if (FormatLine & PRN_LF) {
        int n = strLine ? atoi(strLine) : 1;
        for (int i = 0; i < (n > 0 ? n : 1) && i < 50; i++) add("");
    } else if (FormatLine & PRN_DASHED) {
        int n = strLine ? atoi(strLine) : 1;
        for (int i = 0; i < (n > 0 ? n : 1) && i < 50; i++) add("------------------------");
    } else if (FormatLine & PRN_IMAGE_PATH) {
        snprintf(buf, sizeof buf, "[image %s]", strLine ? strLine : "");
        add(buf);
    } else {
        const char *s = strLine ? strLine : "";
        do {
            const char *nl = strchr(s, '\n');
            size_t k = nl ? (size_t)(nl - s) : strlen(s);
            if (k >= sizeof buf) k = sizeof buf - 1;
            memcpy(buf, s, k);
            buf[k] = 0;
            if (k && buf[k - 1] == '\r') buf[k - 1] = 0;
            add(buf);
            s = nl ? nl + 1 : NULL;
        } while (s);
    }
    pthread_mutex_unlock(&prn_lock);
    return 1;
}

int32_t eacPrnPrint(void) {
    char p[PATH_MAX], when[64];
    time_t t = time(NULL);
    struct tm tm;
    FILE *f;
    uf_path(PRINTER_FILE, p, sizeof p);
    localtime_r(&t, &tm);
    strftime(when, sizeof when, "%Y-%m-%d %H:%M:%S", &tm);
    pthread_mutex_lock(&prn_lock);
    f = fopen(p, "a");
    if (!f) { status = PRN_STS_ERROR; pthread_mutex_unlock(&prn_lock); return -1; }
    fprintf(f, "----- ticket %s -----\n", when);
    for (int i = 0; i < nlines; i++) fprintf(f, "%s\n", ticket[i]);
    status = fclose(f) == 0 ? PRN_STS_IDLE : PRN_STS_ERROR;
    clear();
    pthread_mutex_unlock(&prn_lock);
    return status == PRN_STS_IDLE ? 0 : -1;
}

int32_t eacPrnStatus(void) { return status; }

/* The printer model: board.txt printer_id (STSID_mPLUS2 when absent; STSID_MiniPLUS for the model that is
 * programmed with the PLUS_CP*.PSW code-page files). */
int32_t eacPrnPrinterId(void) { return (int32_t)yf_board_get("printer_id", STSID_mPLUS2); }

/* Printer firmware/font file: 0 when the file is there (nothing to send it to). */
int32_t eacPrnProgram(const char *strFileFW) {
    char p[PATH_MAX], b[PATH_MAX];
    uf_map(strFileFW, APP_DIR, p, sizeof p);
    if (access(p, R_OK) != 0) return 2;
    yf_board_file(b, sizeof b);
    uf_set(b, "printer_firmware", strFileFW, BOARD_HEADER);
    return 0;
}

int32_t eacPrnSetCodepage(uint16_t cp) {
    codepage = cp;
    return 0;
}

int32_t eacPrnSelectPrinterCodePage(uint8_t CodePage) {
    printer_codepage = CodePage;
    return yf_board_set("printer_codepage", CodePage) ? 0 : -1;
}

/* I/O board library stand-in (1234YFlib.dll; not the real thing): IOPROC.SERVICE with parameter 0, the
 * board's monitor for the service pages that show live readings (input test, board test, display
 * pressures/scales, transducer test, snapshot). The page names the channels it shows as a bit mask (bit n =
 * ADCVAL n) with eac_SetValue(AD_FLOATVALUE1); the board then reports each of them every 500 ms
 * (MSG_AC_EU_VALUE ADCVALUECHANGED, channel), the readings being in the app's ADC array already. */
#include "script.h"

static int monitor(yf_step *c) {
    static long long next;
    static unsigned mask;
    float v;
    if (c->first) { mask = 0; next = 0; }
    if (yf_step_take_value(IOTODLL_AD_FLOATVALUE1, &v)) mask = (unsigned)(int)v;
    if (c->now < next) return STAY;
    next = c->now + 500;
    for (int ch = 0; ch < N_ADC; ch++)
        if (mask & (1u << ch)) yf_step_value(IOMSG_ADCVALUECHANGED, ch);
    return STAY;
}

const step yf_s_monitor[] = {START, CALL(monitor)};

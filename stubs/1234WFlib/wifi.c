/* Plain stand-in for the Wi-Fi card library "1234WFlib.dll" (not the real thing; it reaches no network).
 * The card and the networks it can see are described in a plain text file of the unit, <unit root>/wifi.txt:
 *     card=WLAN1                      the card's name (no card line, or no file: no card)
 *     mac=00:1A:2B:3C:4D:5E  ip=...  subnet=...  gateway=...  dhcp=1    what WF_GetInfoTcpIp reports
 *     network=<ssid>;<signal dBm>;<authentication 0-7>;<privacy 0-7>;<key>[;preferred][;hidden]
 * A connection is made only to a listed network with the right key; the card keeps it (connected=<ssid> in the
 * file, as the card reconnects to it at the next start) until WF_Disconnect.
 * Results go back through the program's callback (WF_SetCallBack), always called on the calling thread
 * before the function returns; no thread of this library calls into the program. */
#include "../common/unitfile.h"
#include <stdint.h>

#define WIFI_FILE "wifi.txt"
#define MAX_NET 64
/* Every caller passes 255 or 256-character buffers to WF_GetCardConnectedSSID. */
#define CALLER_BUF 255

enum { WF_ERROR, WF_DISCOVERY_START, WF_DISCOVERY_FOUNDITEM_AVAILABLE, WF_DISCOVERY_FOUNDITEM_PREFERRED,
       WF_DISCOVERY_AUTHENTICATIONMODE, WF_DISCOVERY_PRIVACY, WF_DISCOVERY_END, WF_TCPIPINFO_START,
       WF_TCPIPINFO_FOUNDITEM_AVAILABLE, WF_TCPIPINFO_DESCRIPTION, WF_TCPIPINFO_TYPE, WF_TCPIPINFO_IP,
       WF_TCPIPINFO_SUBNETMASK, WF_TCPIPINFO_GATEWAY, WF_TCPIPINFO_DHCPENABLE, WF_TCPIPINFO_MAC_ADDRESS,
       WF_TCPIPINFO_END };

/* Error codes passed with WF_ERROR. */
enum { WFERR_NO_CARD = 1 };

typedef void (*WF_READVALUES)(int32_t intVal, int32_t intParam, const char *str);

typedef struct { char ssid[64], key[128]; int signal, auth, privacy, preferred, hidden; } network;

/* The library's version resource (VS_FIXEDFILEINFO, 1.0.0.0): the app looks for 1234WFlib.dll in its folder and reads
 * its version (ce_GetFileVersion) to know that the unit has Wi-Fi; this file copied there as 1234WFlib.dll is that. */
__attribute__((used)) static const uint32_t version_info[13] = {0xFEEF04BD, 0x00010000, 0x00010000, 0, 0x00010000, 0,
                                                                  0x3F, 0, 0x00050004, 2, 0, 0, 0};

static WF_READVALUES callback;
static char connected[64];

static void wifi_file(char *p, size_t n) { uf_path(WIFI_FILE, p, n); }

/* The network the card is connected to, as the file keeps it. */
static void load_connected(void) {
    char f[PATH_MAX];
    wifi_file(f, sizeof f);
    if (!uf_get(f, "connected", connected, sizeof connected)) connected[0] = 0;
}

static void save_connected(const char *ssid) {
    char f[PATH_MAX];
    snprintf(connected, sizeof connected, "%s", ssid);
    wifi_file(f, sizeof f);
    uf_set(f, "connected", connected, NULL);
}

static int card_name(char *out, size_t n) {
    char f[PATH_MAX];
    wifi_file(f, sizeof f);
    return uf_get(f, "card", out, n) && out[0];
}

static void info(const char *key, const char *def, char *out, size_t n) {
    char f[PATH_MAX];
    wifi_file(f, sizeof f);
    if (!uf_get(f, key, out, n)) snprintf(out, n, "%s", def);
}

static int read_networks(network *nets, int max) {
    char f[PATH_MAX], line[512];
    FILE *in;
    int n = 0;
    wifi_file(f, sizeof f);
    if (!(in = fopen(f, "r"))) return 0;
    while (n < max && fgets(line, sizeof line, in)) {
        char *v, *save = NULL, *tok;
        int field = 0;
        uf_trim(line);
        if (strncasecmp(line, "network=", 8) != 0) continue;
        v = line + 8;
        memset(&nets[n], 0, sizeof nets[n]);
        /* strsep keeps empty fields (an open network has an empty key) */
        while ((tok = strsep(&v, ";")) != NULL) {
            char t[128];
            snprintf(t, sizeof t, "%s", tok);
            uf_trim(t);
            switch (field++) {
            case 0: snprintf(nets[n].ssid, sizeof nets[n].ssid, "%s", t); break;
            case 1: nets[n].signal = atoi(t); break;
            case 2: nets[n].auth = atoi(t); break;
            case 3: nets[n].privacy = atoi(t); break;
            case 4: snprintf(nets[n].key, sizeof nets[n].key, "%s", tok); break;
            default:
                if (strcasecmp(t, "preferred") == 0) nets[n].preferred = 1;
                if (strcasecmp(t, "hidden") == 0) nets[n].hidden = 1;
            }
        }
        (void)save;
        if (nets[n].ssid[0]) n++;
    }
    fclose(in);
    return n;
}

static void call(int32_t code, int32_t param, const char *s) {
    if (callback) callback(code, param, s ? s : "");
}

int32_t WF_SetCallBack(WF_READVALUES pf) {
    callback = pf;
    return 0;
}

int32_t WF_Init(int32_t *blnConnected, char *s) {
    char card[128];
    connected[0] = 0;
    if (blnConnected) *blnConnected = 0;
    if (!card_name(card, sizeof card)) return -1;
    uf_fill(s, card, 0);
    return 0;
}

int32_t WF_Done(void) {
    connected[0] = 0;
    return 1;
}

/* The networks in range: START, then each visible network (AVAILABLE with its signal, then its
 * authentication and privacy modes), then the preferred ones (PREFERRED), then END. No card: WF_ERROR. */
int32_t WF_ScanSSID(void) {
    network nets[MAX_NET];
    char card[128];
    int n, i;
    if (!card_name(card, sizeof card)) { call(WF_ERROR, WFERR_NO_CARD, ""); return -1; }
    n = read_networks(nets, MAX_NET);
    call(WF_DISCOVERY_START, 0, "");
    for (i = 0; i < n; i++) {
        if (nets[i].hidden) continue;
        call(WF_DISCOVERY_FOUNDITEM_AVAILABLE, nets[i].signal, nets[i].ssid);
        call(WF_DISCOVERY_AUTHENTICATIONMODE, nets[i].auth, nets[i].ssid);
        call(WF_DISCOVERY_PRIVACY, nets[i].privacy, nets[i].ssid);
    }
    for (i = 0; i < n; i++)
        if (nets[i].preferred) call(WF_DISCOVERY_FOUNDITEM_PREFERRED, nets[i].signal, nets[i].ssid);
    call(WF_DISCOVERY_END, 0, "");
    return 0;
}

void WF_DiscoverySSID(void) { WF_ScanSSID(); }

/* -2: no card (the pages read it as a hardware fault); 0: the card's list is refreshed. */
int32_t WF_RefreshWzc(void) {
    char card[128];
    return card_name(card, sizeof card) ? 0 : -2;
}

/* 1: connected; 0: not listed or wrong key (the pages read 0 as an invalid passcode). */
int32_t WF_ConnectSSID(const char *szSSID, const char *szKey, int32_t intAuthentication, int32_t intPrivacy) {
    network nets[MAX_NET];
    char card[128];
    int n, i;
    if (!szSSID || !card_name(card, sizeof card)) return 0;
    n = read_networks(nets, MAX_NET);
    for (i = 0; i < n; i++) {
        if (strcmp(nets[i].ssid, szSSID) != 0) continue;
        if (strcmp(nets[i].key, szKey ? szKey : "") != 0) return 0;
        save_connected(nets[i].ssid);
        return 1;
    }
    return 0;
}

int32_t WF_ConnectToSSID(const char *szSSID, const char *szKey, int32_t intAuthentication, int32_t intPrivacy) {
    return WF_ConnectSSID(szSSID, szKey, intAuthentication, intPrivacy);
}

void WF_Disconnect(void) { save_connected(""); }

/* -1: no card; 0: the card's name only; 1: connected, with the network's name. */
int32_t WF_GetCardConnectedSSID(char *szWiFiCard, char *szSSID) {
    char card[128];
    if (!card_name(card, sizeof card)) return -1;
    uf_fill(szWiFiCard, card, CALLER_BUF);
    load_connected();
    if (!connected[0]) { uf_fill(szSSID, "", CALLER_BUF); return 0; }
    uf_fill(szSSID, connected, CALLER_BUF);
    return 1;
}

/* 0 with the network's signal (dBm), authentication and privacy modes; -1 when it is not in range. */
int32_t WF_GetSSIDInfo(const char *szSSID, int32_t *Rssi, int32_t *Authentication, int32_t *Privacy) {
    network nets[MAX_NET];
    int n = read_networks(nets, MAX_NET), i;
    if (!szSSID) return -1;
    for (i = 0; i < n; i++) {
        if (strcmp(nets[i].ssid, szSSID) != 0) continue;
        if (Rssi) *Rssi = nets[i].signal;
        if (Authentication) *Authentication = nets[i].auth;
        if (Privacy) *Privacy = nets[i].privacy;
        return 0;
    }
    return -1;
}

/* The card's TCP/IP settings through the callback; the address is 0.0.0.0 while not connected. */
int32_t WF_GetInfoTcpIp(void) {
    char card[128], v[128];
    if (!card_name(card, sizeof card)) { call(WF_ERROR, WFERR_NO_CARD, ""); return -1; }
    call(WF_TCPIPINFO_START, 0, "");
    call(WF_TCPIPINFO_FOUNDITEM_AVAILABLE, 0, card);
    call(WF_TCPIPINFO_DESCRIPTION, 0, "Wireless network card (stand-in)");
    call(WF_TCPIPINFO_TYPE, 0, "Wireless");
    load_connected();
    if (connected[0]) info("ip", "0.0.0.0", v, sizeof v); else snprintf(v, sizeof v, "0.0.0.0");
    call(WF_TCPIPINFO_IP, 0, v);
    info("subnet", "0.0.0.0", v, sizeof v);
    call(WF_TCPIPINFO_SUBNETMASK, 0, v);
    info("gateway", "0.0.0.0", v, sizeof v);
    call(WF_TCPIPINFO_GATEWAY, 0, v);
    info("dhcp", "1", v, sizeof v);
    call(WF_TCPIPINFO_DHCPENABLE, atoi(v), "");
    info("mac", "00:00:00:00:00:00", v, sizeof v);
    call(WF_TCPIPINFO_MAC_ADDRESS, 0, v);
    call(WF_TCPIPINFO_END, 0, "");
    return 0;
}

/* Stand-in on Linux for the Windows network calls of 007 NorlaFen, reached through Mono dllmaps in NorlaFen.exe.config:
   wininet InternetGetConnectedState, iphlpapi SendARP, dnsapi DnsFlushResolverCache, and the vendor's NDF wrapper
   HPNDFInterface.dll (Windows Network Diagnostics: DiagnoseIncident, GetRootCauseInfo, GetRepairInfo, RepairIncident,
   CloseAndCleanupIncident). Connection state comes from the route table (/proc/net/route, or the file in that layout
   that the run names in IXVEVO_ROUTES) and ARP from /proc/net/arp. The diagnosis checks
   what Linux can: no default gateway (for the interface of the adapter that the WMI stand-in's machine description,
   IXVEVO_WMI, configures without DefaultIPGateway); the host of the URL to test does not resolve; it does not answer
   on its port (80 unless the URL names one).
   NDF repairs cannot run here, so RepairIncident reports failure.
   Build: gcc -shared -fPIC -o libixwin32net.so win32net.c */
#include <stdio.h>
#include <stdlib.h>
#include <stdint.h>
#include <string.h>
#include <uchar.h>
#include <netdb.h>
#include <unistd.h>
#include <arpa/inet.h>
#include <sys/socket.h>
#include <sys/time.h>

typedef struct { uint32_t d1; uint16_t d2, d3; unsigned char d4[8]; } GUID;
typedef struct { int type; void *info; } UiInfo;
typedef struct {
    GUID guid; const char16_t *className, *description; uint32_t sidType, cost, flags; int scope, risk;
    UiInfo ui; int rootCauseIndex;
} RepairInfo;
typedef struct { RepairInfo repair; uint16_t rank; } RepairInfoEx;
typedef struct {
    const char16_t *description; GUID rootCauseID; uint32_t flags; GUID interfaceID; RepairInfoEx *repairs; uint16_t repairCount;
} RootCauseInfo;

/* The causes this stand-in finds (GUID bytes kept below 0x80: Mono marshals Data4 as ANSI chars); the first two GUIDs are mapped to vendor codes in NorlaFen_RCActions.xml. */
static RepairInfoEx renew = { { {0x6C0E21A1, 0x0B54, 0x4D1E, {0x4C,0x1A,0x3F,0x0C,0x2E,0x5B,0x7B,0x10}}, u"Dhcp",
    u"Renew the IP address of the network adapter", 1, 10, 0, 0, 2, {1, 0}, 0 }, 1 };
static RepairInfoEx admin = { { {0x6C0E21A1, 0x0B54, 0x4D1E, {0x4C,0x1A,0x3F,0x0C,0x2E,0x5B,0x7B,0x30}}, u"Http",
    u"Contact the administrator of the web site", 1, 0, 1 << 17, 1, 2, {1, 0}, 2 }, 1 };
static RootCauseInfo known[] = {
    { u"The network adapter has no default gateway", {0x6C0E21A1, 0x0B54, 0x4D1E, {0x4C,0x1A,0x3F,0x0C,0x2E,0x5B,0x7A,0x10}}, 0, {0}, &renew, 1 },
    { u"The name of the remote host cannot be resolved", {0x6C0E21A1, 0x0B54, 0x4D1E, {0x4C,0x1A,0x3F,0x0C,0x2E,0x5B,0x7A,0x20}}, 0, {0}, NULL, 0 },
    { u"The remote host does not answer on port 80", {0x6C0E21A1, 0x0B54, 0x4D1E, {0x4C,0x1A,0x3F,0x0C,0x2E,0x5B,0x7A,0x30}}, 0, {0}, &admin, 1 },
};
static RootCauseInfo found[3];
static int foundCount;

static int HasDefaultGateway(void)
{
    char line[256], iface[64]; unsigned dest, gw, flags; int ok = 0;
    const char *routes = getenv("IXVEVO_ROUTES");
    FILE *f = fopen(routes && *routes ? routes : "/proc/net/route", "r");
    if (!f) return 0;
    while (fgets(line, sizeof line, f))
        if (sscanf(line, "%63s %x %x %x", iface, &dest, &gw, &flags) == 4 && dest == 0 && (flags & 3) == 3) ok = 1;
    fclose(f);
    return ok;
}

/* The GUID of the first Win32_NetworkAdapterConfiguration in IXVEVO_WMI with no DefaultIPGateway; all zero if none. */
static GUID AdapterWithoutGateway(void)
{
    static char xml[65536]; GUID g = {0}; char *obj = xml, *end, *id;
    const char *wmi = getenv("IXVEVO_WMI");
    FILE *f = wmi && *wmi ? fopen(wmi, "r") : NULL;
    if (!f) return g;
    xml[fread(xml, 1, sizeof xml - 1, f)] = 0;
    fclose(f);
    while ((obj = strstr(obj, "\"Win32_NetworkAdapterConfiguration\"")) && (end = strstr(obj, "</object>"))) {
        *end = 0;
        if (!strstr(obj, "\"DefaultIPGateway\"") && (id = strstr(obj, "\"SettingID\">")) &&
            sscanf(id + 12, "{%8x-%4hx-%4hx-%2hhx%2hhx-%2hhx%2hhx%2hhx%2hhx%2hhx%2hhx}", &g.d1, &g.d2, &g.d3, &g.d4[0],
                   &g.d4[1], &g.d4[2], &g.d4[3], &g.d4[4], &g.d4[5], &g.d4[6], &g.d4[7]) == 11) break;
        obj = end + 1;
    }
    return g;
}

int InternetGetConnectedState(int *flags, int reserved)
{
    int ok = HasDefaultGateway();
    if (flags) *flags = ok ? 0x02 /* INTERNET_CONNECTION_LAN */ : 0;
    return ok;
}

int SendARP(uint32_t destIP, uint32_t srcIP, unsigned char *mac, int *len)
{
    char line[256], ip[64], hw[64]; unsigned b[6]; int rc = 31 /* ERROR_GEN_FAILURE */;
    FILE *f = fopen("/proc/net/arp", "r");
    if (!f) return rc;
    while (fgets(line, sizeof line, f))
        if (sscanf(line, "%63s %*s %*s %63s", ip, hw) == 2 && inet_addr(ip) == destIP &&
            sscanf(hw, "%x:%x:%x:%x:%x:%x", &b[0], &b[1], &b[2], &b[3], &b[4], &b[5]) == 6 && *len >= 6) {
            for (int i = 0; i < 6; i++) mac[i] = (unsigned char)b[i];
            *len = 6; rc = 0;
        }
    fclose(f);
    return rc;
}

/* Linux keeps no resolver cache in the system library; a local caching resolver is asked to flush if present. */
int DnsFlushResolverCache(void)
{
    (void)system("resolvectl flush-caches >/dev/null 2>&1");
    return 1;
}

int DiagnoseIncident(int incidentType, const char16_t *additionalInfo, int *rootCauseCount, int createNew)
{
    char url[512] = "", port[8] = "80", *host, *end;
    for (int i = 0; additionalInfo && additionalInfo[i] && i < 511; i++) url[i] = (char)additionalInfo[i], url[i + 1] = 0;
    foundCount = 0;
    if (!HasDefaultGateway()) {
        found[foundCount] = known[0];
        found[foundCount++].interfaceID = AdapterWithoutGateway();
    } else if (url[0]) {
        host = strstr(url, "://") ? strstr(url, "://") + 3 : url;
        if ((end = strpbrk(host, "/:?"))) { if (*end == ':') snprintf(port, sizeof port, "%d", atoi(end + 1)); *end = 0; }
        struct addrinfo hints = {0}, *ai = NULL;
        hints.ai_family = AF_INET; hints.ai_socktype = SOCK_STREAM;
        if (getaddrinfo(host, port, &hints, &ai) != 0) found[foundCount++] = known[1];
        else {
            int s = socket(AF_INET, SOCK_STREAM, 0);
            struct timeval tv = {3, 0};
            setsockopt(s, SOL_SOCKET, SO_SNDTIMEO, &tv, sizeof tv);
            if (connect(s, ai->ai_addr, ai->ai_addrlen) != 0) found[foundCount++] = known[2];
            close(s); freeaddrinfo(ai);
        }
    }
    *rootCauseCount = foundCount;
    return 1;
}

RootCauseInfo *GetRootCauseInfo(int rootCauseId) { return rootCauseId < foundCount ? &found[rootCauseId] : NULL; }

RepairInfoEx *GetRepairInfo(int rootCauseId, int repairId, int *repairRank)
{
    if (rootCauseId >= foundCount || repairId >= found[rootCauseId].repairCount) return NULL;
    if (repairRank) *repairRank = found[rootCauseId].repairs[repairId].rank;
    return &found[rootCauseId].repairs[repairId];
}

int RepairIncident(int rootCauseId, int repairId) { return 0; }

void CloseAndCleanupIncident(void) { foundCount = 0; }

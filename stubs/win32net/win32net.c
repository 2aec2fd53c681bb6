/*
 * STAND-IN for the Windows IP Helper (iphlpapi), WLAN (Wlanapi) and ole32 functions that
 * MMInetInteropDll's Win32Interop calls: GetIpForwardTable, SetIpForwardEntry, GetAdaptersInfo,
 * WlanOpenHandle, WlanEnumInterfaces, WlanFreeMemory, WlanCloseHandle and StringFromGUID2. Mono
 * loads it through the dllmap in MMInetInteropDll.dll.config.
 *
 * The machine's routes, adapters and WLAN interfaces come from a plain text file named by the
 * environment variable WIN32NET_STATE, one per line ('#' starts a comment):
 *   route DEST MASK NEXTHOP IFINDEX METRIC      e.g. route 0.0.0.0 0.0.0.0 192.168.1.1 2 20
 *   adapter INDEX TYPE NAME DESCRIPTION         type 6 Ethernet, 71 IEEE 802.11
 *   wlan {GUID} STATE DESCRIPTION               state 1 connected
 * SetIpForwardEntry writes the new metric of the matching route back to the file.
 */
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <arpa/inet.h>

#define ERROR_SUCCESS 0
#define ERROR_BUFFER_OVERFLOW 111
#define ERROR_INSUFFICIENT_BUFFER 122
#define ERROR_NO_DATA 232
#define ERROR_NOT_FOUND 1168
#define ERROR_FILE_NOT_FOUND 2

typedef struct {
    int32_t Dest, Mask, Policy, NextHop, IfIndex, Type, Proto, Age, NextHopAS;
    int32_t Metric1, Metric2, Metric3, Metric4, Metric5;
} IPFORWARDROW;

typedef struct { void *Next; char IpAddress[16]; char IpMask[16]; int32_t Context; } IP_ADDR_STRING;

typedef struct {
    void *Next;
    int32_t ComboIndex;
    char AdapterName[260];
    char AdapterDescription[132];
    uint32_t AddressLength;
    uint8_t Address[8];
    int32_t Index, Type;
    uint32_t DhcpEnabled;
    void *CurrentIpAddress;
    IP_ADDR_STRING IpAddressList, GatewayList, DhcpServer;
    int32_t HaveWins;
    IP_ADDR_STRING PrimaryWinsServer, SecondaryWinsServer;
    int32_t LeaseObtained, LeaseExpires;
} IP_ADAPTER_INFO;

typedef struct { uint32_t Data1; uint16_t Data2, Data3; uint8_t Data4[8]; } GUID;

#define WLAN_ENTRY_SIZE 532 /* GUID, 256 UTF-16 characters, state */

static FILE *open_state(const char *mode)
{
    const char *path = getenv("WIN32NET_STATE");
    return path ? fopen(path, mode) : NULL;
}

/* Reads every line of one kind ("route", "adapter", "wlan"); calls take() with the rest of it. */
static int each_line(const char *kind, void (*take)(const char *rest, void *ctx), void *ctx)
{
    char line[1024];
    size_t klen = strlen(kind);
    int n = 0;
    FILE *f = open_state("r");
    if (!f) return -1;
    while (fgets(line, sizeof line, f)) {
        line[strcspn(line, "\r\n")] = 0;
        if (strncmp(line, kind, klen) == 0 && line[klen] == ' ') {
            if (take) take(line + klen + 1, ctx);
            n++;
        }
    }
    fclose(f);
    return n;
}

static int parse_route(const char *rest, IPFORWARDROW *row)
{
    char dest[32], mask[32], hop[32];
    struct in_addr a;
    memset(row, 0, sizeof *row);
    if (sscanf(rest, "%31s %31s %31s %d %d", dest, mask, hop, &row->IfIndex, &row->Metric1) != 5) return 0;
    inet_pton(AF_INET, dest, &a); row->Dest = (int32_t)a.s_addr;
    inet_pton(AF_INET, mask, &a); row->Mask = (int32_t)a.s_addr;
    inet_pton(AF_INET, hop, &a); row->NextHop = (int32_t)a.s_addr;
    row->Type = row->NextHop ? 4 : 3;
    row->Proto = 3;
    return 1;
}

static void take_route(const char *rest, void *ctx)
{
    IPFORWARDROW **next = ctx;
    if (parse_route(rest, *next)) (*next)++;
}

int GetIpForwardTable(void *table, int32_t *size, int32_t order)
{
    int n = each_line("route", NULL, NULL);
    int32_t need;
    IPFORWARDROW *next;
    (void)order;
    if (n < 0) return ERROR_FILE_NOT_FOUND;
    need = 4 + n * (int32_t)sizeof(IPFORWARDROW);
    if (!table || *size < need) { *size = need; return ERROR_INSUFFICIENT_BUFFER; }
    next = (IPFORWARDROW *)((char *)table + 4);
    each_line("route", take_route, &next);
    *(uint32_t *)table = (uint32_t)(next - (IPFORWARDROW *)((char *)table + 4));
    return ERROR_SUCCESS;
}

int SetIpForwardEntry(const IPFORWARDROW *route)
{
    const char *path = getenv("WIN32NET_STATE");
    char line[1024], tmp[4096];
    int found = 0;
    FILE *in, *out;
    if (!path || !(in = fopen(path, "r"))) return ERROR_FILE_NOT_FOUND;
    snprintf(tmp, sizeof tmp, "%s.new", path);
    if (!(out = fopen(tmp, "w"))) { fclose(in); return ERROR_FILE_NOT_FOUND; }
    while (fgets(line, sizeof line, in)) {
        IPFORWARDROW row;
        if (!found && strncmp(line, "route ", 6) == 0 && parse_route(line + 6, &row) && row.Dest == route->Dest &&
            row.Mask == route->Mask && row.NextHop == route->NextHop && row.IfIndex == route->IfIndex) {
            char dest[32], mask[32], hop[32];
            sscanf(line + 6, "%31s %31s %31s", dest, mask, hop);
            fprintf(out, "route %s %s %s %d %d\n", dest, mask, hop, route->IfIndex, route->Metric1);
            found = 1;
        } else {
            fputs(line, out);
        }
    }
    fclose(in);
    fclose(out);
    if (!found) { remove(tmp); return ERROR_NOT_FOUND; }
    return rename(tmp, path) == 0 ? ERROR_SUCCESS : ERROR_FILE_NOT_FOUND;
}

static void take_adapter(const char *rest, void *ctx)
{
    IP_ADAPTER_INFO **next = ctx, *a = *next;
    int used = 0;
    memset(a, 0, sizeof *a);
    if (sscanf(rest, "%d %d %259s %n", &a->Index, &a->Type, a->AdapterName, &used) < 3) return;
    strncpy(a->AdapterDescription, rest + used, sizeof a->AdapterDescription - 1);
    a->ComboIndex = a->Index;
    a->Next = a + 1;
    (*next)++;
}

int GetAdaptersInfo(void *info, int64_t *size)
{
    int n = each_line("adapter", NULL, NULL);
    int64_t need;
    IP_ADAPTER_INFO *next;
    if (n < 0) return ERROR_FILE_NOT_FOUND;
    if (n == 0) return ERROR_NO_DATA;
    need = n * (int64_t)sizeof(IP_ADAPTER_INFO);
    if (!info || *size < need) { *size = need; return ERROR_BUFFER_OVERFLOW; }
    next = info;
    each_line("adapter", take_adapter, &next);
    if (next != info) next[-1].Next = NULL;
    return ERROR_SUCCESS;
}

int WlanOpenHandle(int32_t version, void *reserved, int32_t *negotiated, void **handle)
{
    (void)reserved;
    *negotiated = version;
    *handle = (void *)1;
    return ERROR_SUCCESS;
}

static int parse_guid(const char *text, GUID *g)
{
    unsigned int d[11];
    if (sscanf(text, "{%8x-%4x-%4x-%2x%2x-%2x%2x%2x%2x%2x%2x}", &d[0], &d[1], &d[2], &d[3], &d[4], &d[5], &d[6], &d[7],
               &d[8], &d[9], &d[10]) != 11) return 0;
    g->Data1 = d[0]; g->Data2 = (uint16_t)d[1]; g->Data3 = (uint16_t)d[2];
    for (int i = 0; i < 8; i++) g->Data4[i] = (uint8_t)d[3 + i];
    return 1;
}

static void take_wlan(const char *rest, void *ctx)
{
    char **next = ctx, guid[64];
    int32_t state;
    int used = 0;
    uint16_t *desc = (uint16_t *)(*next + 16);
    if (sscanf(rest, "%63s %d %n", guid, &state, &used) < 2 || !parse_guid(guid, (GUID *)*next)) return;
    for (int i = 0; i < 255 && rest[used + i]; i++) desc[i] = (unsigned char)rest[used + i];
    memcpy(*next + 16 + 512, &state, 4);
    *next += WLAN_ENTRY_SIZE;
}

int WlanEnumInterfaces(void *handle, void *reserved, void **list)
{
    int n = each_line("wlan", NULL, NULL);
    char *buf, *next;
    (void)handle; (void)reserved;
    if (n < 0) n = 0;
    buf = calloc(1, 8 + (size_t)n * WLAN_ENTRY_SIZE);
    next = buf + 8;
    if (n > 0) each_line("wlan", take_wlan, &next);
    *(int32_t *)buf = (int32_t)((next - buf - 8) / WLAN_ENTRY_SIZE);
    *list = buf;
    return ERROR_SUCCESS;
}

void WlanFreeMemory(void *memory)
{
    free(memory);
}

int WlanCloseHandle(void *handle, void *reserved)
{
    (void)handle; (void)reserved;
    return ERROR_SUCCESS;
}

int StringFromGUID2(const GUID *g, uint16_t *out, int32_t max)
{
    char text[40];
    int n = snprintf(text, sizeof text, "{%08X-%04X-%04X-%02X%02X-%02X%02X%02X%02X%02X%02X}", g->Data1, g->Data2, g->Data3,
                     g->Data4[0], g->Data4[1], g->Data4[2], g->Data4[3], g->Data4[4], g->Data4[5], g->Data4[6], g->Data4[7]);
    if (max < n + 1) return 0;
    for (int i = 0; i <= n; i++) out[i] = (unsigned char)text[i];
    return n + 1;
}

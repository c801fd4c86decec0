/* Stand-in for the TestEngine library, radio part: HCI, device manager, radio test, HQ reports and SPI lock of
   the simulated boards, linked through a simulated air (the boards this process opens, and the discoverable
   neighbours of the simulated hardware file). */
#define _GNU_SOURCE
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <ctype.h>
#include <math.h>
#include <time.h>
#include <unistd.h>
#include <sys/stat.h>
#include <ftw.h>
#include "te.h"

#define PSK_ONCHIP_HCI_CLIENT 0x03CC
#define GIAC 0x9E8B33
#define AIR_EVENTS 16
#define AIR_RESULTS 32
#define AIR_LINKS 64
#define PATH_LOSS 40.0            /* dB between any two boards of the air */
#define NOISE_DBM (-100.0)

/* HCI error codes given to teGetLastError */
#define ERR_NO_CONNECTION 0x02
#define ERR_PAGE_TIMEOUT 0x04
#define ERR_AUTH_FAILURE 0x05
#define ERR_ACL_EXISTS 0x0B
#define ERR_DISALLOWED 0x0C
#define ERR_INVALID 0x12

enum { EV_LINK_KEY = 1, EV_PIN, EV_CONN, EV_ENC };
enum { RT_OFF, RT_CARRIER, RT_TXDATA, RT_RXSTART, RT_RSSI, RT_RXDATA, RT_BER, RT_LOOPBACK, RT_BERLOOPBACK, RT_PCM };
enum { BLE_OFF, BLE_RX, BLE_TX };

typedef struct {
    int type;
    uint32_t lap; uint8_t uap; uint16_t nap;
    uint16_t conn;
    uint8_t value;                /* status (EV_CONN) or encryption enable (EV_ENC) */
} air_event;

typedef struct air {
    int opened;                   /* a handle of this process has opened the board */
    int lockActive;               /* its SPI lock has taken effect (at power-up or reset) */
    int onchipClient;             /* PSKEY_ONCHIP_HCI_CLIENT at boot: 1 = the on-chip device manager */
    int dmRegistered, autoAccept, auth;
    uint16_t voice;
    uint8_t afh[10];              /* host channel classification */
    air_event ev[AIR_EVENTS];
    int nev;
    int nres;                     /* inquiry results */
    uint32_t resLap[AIR_RESULTS]; uint8_t resUap[AIR_RESULTS]; uint16_t resNap[AIR_RESULTS], resOff[AIR_RESULTS];
    /* ACL reception: 0 nothing, 1 receiving, 3 received, 4 failed */
    int aclState, aclIsFile;
    uint32_t aclTotal;
    double aclStart, aclSecs;
    uint8_t *aclData;
    char aclName[256], aclPath[4096];
    /* radio test */
    int rt, hop;
    uint16_t freq, level, attn, samples;
    double start;
    int reports, status, statusArray;
    uint16_t txRxUs, reportMs, pktType, pktSize, hopSeq[5];
    int16_t txPower;
    int txPowerSet;
    /* Bluetooth low energy radio test */
    int ble, bleChan, bleLen, bleReport;
    double bleStart;
    uint16_t bleCount;
} air;

typedef struct {
    int used, sco, done, auth, enc, sniff, pair;  /* pair: 1 link key asked, 2 PIN asked of master, 3 of slave */
    int acl;                      /* the ACL a SCO link rides on */
    uint16_t conn, pkt, policy;
    te_board *m, *s;              /* master (pager) and slave */
    uint8_t pin[16], pinLen;
} air_link;

typedef struct {
    te_board *b;
    int sec, scan;
    uint32_t lap; uint8_t uap; uint16_t nap;
} air_dev;

static air_link links[AIR_LINKS];
static te_board *known[TE_MAX_BOARDS];
static uint16_t nextConn = 1;

static double now_s(void)
{
    struct timespec ts;
    clock_gettime(CLOCK_MONOTONIC, &ts);
    return ts.tv_sec + ts.tv_nsec / 1e9;
}

/* Waits ms with the library unlocked, then takes handle h again (NULL when it is no longer usable) */
static te_handle *pause_ms(uint32_t h, double ms, int *sec)
{
    if (ms > 0) {
        te_unlock();
        usleep((useconds_t)(ms * 1000));
        te_lock();
    }
    return te_get(h, sec);
}

static const char *str(int sec, const char *key, const char *def)
{
    const char *v = sec < 0 ? NULL : hw_get(sec, key);
    return v ? v : def;
}

static int chip_is(int sec, const char *list)
{
    char buf[256], *p, *save;
    snprintf(buf, sizeof buf, "%s", list);
    for (p = strtok_r(buf, " ", &save); p; p = strtok_r(NULL, " ", &save))
        if (!strcasecmp(str(sec, "chip", ""), p)) return 1;
    return 0;
}

static int dual_pcm(int sec) { return chip_is(sec, "BC5FM BC7FM BC7FMPur"); }

static void defaults(air *a)
{
    a->dmRegistered = a->autoAccept = a->auth = 0;
    a->voice = 0x0060;
    memset(a->afh, 0xFF, sizeof a->afh);
    a->afh[9] = 0x7F;
    a->nev = a->nres = 0;
    a->rt = RT_OFF;
    a->status = a->statusArray = 0;
    a->txRxUs = 1250; a->reportMs = 1000; a->pktType = 4; a->pktSize = 27;
    a->txPowerSet = 0;
    memset(a->hopSeq, 0xFF, sizeof a->hopSeq);
    a->hopSeq[4] = 0x7FFF;
    a->ble = BLE_OFF; a->bleReport = 0;
}

static air *air_of(te_board *b)
{
    int i, sec;
    if (b->air) return b->air;
    b->air = calloc(1, sizeof(air));
    defaults(b->air);
    sec = te_section(b);
    b->air->lockActive = sec >= 0 && hw_int(sec, "spilocked", 0);
    for (i = 0; i < TE_MAX_BOARDS; i++)
        if (!known[i]) { known[i] = b; break; }
    return b->air;
}

static void event(te_board *b, int type, te_board *from, uint16_t conn, uint8_t value)
{
    air *a = air_of(b);
    air_event *e;
    if (!a->opened) return;
    if (a->nev == AIR_EVENTS) memmove(a->ev, a->ev + 1, --a->nev * sizeof(air_event));
    e = &a->ev[a->nev++];
    memset(e, 0, sizeof *e);
    e->type = type;
    if (from) te_bdaddr(from, &e->lap, &e->uap, &e->nap);
    e->conn = conn;
    e->value = value;
}

/* Takes the oldest event of that type, waiting up to a second for it */
static int take(uint32_t h, int type, air_event *out)
{
    int i, tries;
    te_handle *t;
    for (tries = 0; tries < 10; tries++) {
        if (!(t = pause_ms(h, tries ? 100 : 0, NULL))) return 0;
        air *a = air_of(t->board);
        for (i = 0; i < a->nev; i++)
            if (a->ev[i].type == type) {
                *out = a->ev[i];
                memmove(a->ev + i, a->ev + i + 1, (--a->nev - i) * sizeof(air_event));
                return 1;
            }
    }
    if (t) t->lastError = ERR_DISALLOWED;
    return 0;
}

/* The devices in the air: the boards this process has opened and the discoverable neighbours, powered and
   in radio range; scan = their inquiry (1) and page (2) scan */
static int devices(air_dev *d, int max)
{
    int sec, i, n = 0;
    for (sec = 0; sec < hw_count() && n < max; sec++) {
        te_board *b = NULL;
        if (!hw_int(sec, "powered", 1) || !hw_int(sec, "range", 1)) continue;
        for (i = 0; i < TE_MAX_BOARDS && known[i]; i++)
            if (known[i]->air->opened && te_section(known[i]) == sec) b = known[i];
        if (b) d[n].scan = b->scan | (b->dut ? 3 : 0);
        else if (hw_int(sec, "discoverable", 0) && (b = te_board_of(sec)) != NULL) d[n].scan = 3;
        else continue;
        d[n].b = b;
        d[n].sec = sec;
        te_bdaddr(b, &d[n].lap, &d[n].uap, &d[n].nap);
        n++;
    }
    return n;
}

static int find_dev(uint32_t lap, uint8_t uap, uint16_t nap, air_dev *out)
{
    air_dev d[TE_MAX_BOARDS];
    int i, n = devices(d, TE_MAX_BOARDS);
    for (i = 0; i < n; i++)
        if (d[i].lap == (lap & 0xFFFFFF) && d[i].uap == uap && d[i].nap == nap) {
            *out = d[i];
            return 1;
        }
    return 0;
}

static int in_air(te_board *b)
{
    air_dev d[TE_MAX_BOARDS];
    int i, n = devices(d, TE_MAX_BOARDS);
    for (i = 0; i < n; i++)
        if (d[i].b == b) return 1;
    return 0;
}

/* Bits 2-16 of the difference of two boards' native clocks, whose phases follow from their addresses */
static uint16_t clock_offset(te_board *from, te_board *to)
{
    uint32_t l1, l2; uint8_t u1, u2; uint16_t n1, n2;
    te_bdaddr(from, &l1, &u1, &n1);
    te_bdaddr(to, &l2, &u2, &n2);
    return (uint16_t)((((l2 * 2654435761u) ^ n2) - ((l1 * 2654435761u) ^ n1)) >> 2 & 0x7FFF);
}

/* Links */

static void drop_link(int i)
{
    int j;
    air_link *l = &links[i];
    if (!l->sco) {
        for (j = 0; j < AIR_LINKS; j++)
            if (links[j].used && links[j].sco && links[j].acl == i) links[j].used = 0;
        if (l->s->air && l->s->air->aclState == 1) l->s->air->aclState = 4;
        if (l->m->air && l->m->air->aclState == 1) l->m->air->aclState = 4;
    }
    l->used = 0;
}

static void drop_links_of(te_board *b)
{
    int i;
    for (i = 0; i < AIR_LINKS; i++)
        if (links[i].used && !links[i].sco && (links[i].m == b || links[i].s == b)) drop_link(i);
}

static int new_link(te_board *m, te_board *s, int sco, int acl, uint16_t pkt)
{
    int i;
    for (i = 0; i < AIR_LINKS && links[i].used; i++) ;
    if (i == AIR_LINKS) return -1;
    memset(&links[i], 0, sizeof links[i]);
    links[i].used = 1;
    links[i].m = m; links[i].s = s;
    links[i].sco = sco; links[i].acl = acl; links[i].pkt = pkt;
    links[i].policy = 0x0005;
    links[i].conn = nextConn;
    nextConn = nextConn % 0x0EFF + 1;
    return i;
}

/* The link conn of board b (done), or -1 with the error set */
static int link_of(te_handle *t, uint16_t conn, int sco)
{
    int i;
    for (i = 0; i < AIR_LINKS; i++)
        if (links[i].used && links[i].done && links[i].conn == conn && (links[i].m == t->board || links[i].s == t->board)
            && (sco < 0 || links[i].sco == sco)) return i;
    t->lastError = ERR_NO_CONNECTION;
    return -1;
}

static te_board *peer(air_link *l, te_board *b) { return l->m == b ? l->s : l->m; }

/* The ACL between two boards in either role, -1 if none */
static int acl_between(te_board *a, te_board *b)
{
    int i;
    for (i = 0; i < AIR_LINKS; i++)
        if (links[i].used && !links[i].sco && ((links[i].m == a && links[i].s == b) || (links[i].m == b && links[i].s == a)))
            return i;
    return -1;
}

/* ACL throughput in bytes a second with the best packet type the link allows */
static double acl_rate(uint16_t pkt)
{
    static const struct { uint16_t bit; double kbps; } types[] = {
        {0x8000, 723.2}, {0x0800, 585.6}, {0x4000, 477.8}, {0x0400, 387.2}, {0x0010, 172.8}, {0x0008, 108.8}
    };
    size_t i;
    for (i = 0; i < sizeof types / sizeof types[0]; i++)
        if (pkt & types[i].bit) return types[i].kbps * 1000 / 8;
    return 108.8 * 1000 / 8;
}

/* Finishes a reception whose time has come; a file is written to the receiver's folder */
static void acl_update(air *a)
{
    FILE *f;
    if (a->aclState != 1 || now_s() - a->aclStart < a->aclSecs) return;
    a->aclState = 3;
    if (!a->aclIsFile) return;
    f = fopen(a->aclPath, "wb");
    if (!f || fwrite(a->aclData, 1, a->aclTotal, f) != a->aclTotal) a->aclState = 4;
    if (f) fclose(f);
}

static char aclDir[4096];

static int remove_entry(const char *path, const struct stat *st, int flag, struct FTW *ftw)
{
    (void)st; (void)flag; (void)ftw;
    return remove(path);
}

/* The received files are the process's temporary files: they go when it ends */
__attribute__((destructor)) static void acl_cleanup(void)
{
    if (*aclDir) nftw(aclDir, remove_entry, 8, FTW_DEPTH | FTW_PHYS);
}

static void acl_receive(te_board *to, const air_link *l, const uint8_t *data, uint32_t len, const char *name)
{
    air *a = air_of(to);
    free(a->aclData);
    a->aclData = malloc(len ? len : 1);
    memcpy(a->aclData, data, len);
    a->aclTotal = len;
    a->aclStart = now_s();
    a->aclSecs = len / acl_rate(l->pkt);
    a->aclState = 1;
    a->aclIsFile = name != NULL;
    if (name) {
        uint32_t lap; uint8_t uap; uint16_t nap;
        const char *tmp = getenv("TMPDIR");
        te_bdaddr(to, &lap, &uap, &nap);
        snprintf(a->aclName, sizeof a->aclName, "%s", name);
        snprintf(aclDir, sizeof aclDir, "%s/TestEngine-acl-%d", tmp && *tmp ? tmp : "/tmp", (int)getpid());
        mkdir(aclDir, 0777);
        snprintf(a->aclPath, sizeof a->aclPath, "%s", aclDir);
        snprintf(a->aclPath + strlen(a->aclPath), sizeof a->aclPath - strlen(a->aclPath), "/%04x%02x%06x", nap, uap, lap);
        mkdir(a->aclPath, 0777);
        snprintf(a->aclPath + strlen(a->aclPath), sizeof a->aclPath - strlen(a->aclPath), "/%s", name);
    }
}

/* Hooks called by te.c */

static int hexkey(const char *k)
{
    size_t n = k ? strlen(k) : 0, i;
    for (i = 0; i < n; i++)
        if (!isxdigit((unsigned char)k[i])) return 0;
    return n == 16 || n == 32;
}

static int lockable(int sec) { return strcasecmp(str(sec, "spilock", "none"), "none") != 0; }

int air_open(te_handle *t, int keyed, const char *key)
{
    int sec = te_section(t->board);
    air *a = air_of(t->board);
    te_pskey *k;
    if (t->transport == TE_SPI && keyed) {
        /* the key opens a locked chip only, and unlocks it */
        if (!lockable(sec) || !hw_int(sec, "spilocked", 0) || !hexkey(key)
            || strcasecmp(key, str(sec, "spikey", ""))) return 0;
        hw_set(sec, "spilocked", "0");
        a->lockActive = 0;
    } else if (t->transport == TE_SPI && air_blocked(t)) {
        return 0;
    } else if (t->transport != TE_SPI) {
        /* the host link starts with an HCI reset */
        drop_links_of(t->board);
        defaults(a);
        t->board->scan = 0;
    }
    a->opened = 1;
    k = te_ps_find(t->board, PSK_ONCHIP_HCI_CLIENT, 15);
    a->onchipClient = k && k->len ? k->data[0] : 0;
    return 1;
}

int air_blocked(te_handle *t)
{
    int sec = te_section(t->board);
    air *a = air_of(t->board);
    if (sec < 0 || !hw_int(sec, "spilocked", 0) || !lockable(sec)) a->lockActive = 0;
    return t->transport == TE_SPI && a->lockActive;
}

int air_reset(te_handle *t, int cold)
{
    int sec = te_section(t->board);
    air *a = air_of(t->board);
    te_pskey *k;
    drop_links_of(t->board);
    free(a->aclData);
    a->aclData = NULL;
    a->aclState = 0;
    defaults(a);
    /* the on-chip client the firmware starts with (a cold reset forgets the transient store) */
    k = te_ps_find(t->board, PSK_ONCHIP_HCI_CLIENT, cold ? TE_PS_I | TE_PS_F | TE_PS_R : 15);
    a->onchipClient = k && k->len ? k->data[0] : 0;
    if (lockable(sec) && hw_int(sec, "spilocked", 0)) {
        if (!strcasecmp(str(sec, "spilock", ""), "temporary")) {
            hw_set(sec, "spilocked", "0");
        } else {
            /* the lock takes effect: the SPI port shuts as the chip restarts */
            a->lockActive = 1;
            if (t->transport == TE_SPI) return 0;
        }
    }
    return 1;
}

/* Call prologues: the handle t and section sec of h, its air state a */
#define BOARD(h) int sec = -1; te_handle *t; air *a; TE_LOCKED; if (!(t = te_get(h, &sec))) return TE_FAIL; \
    a = air_of(t->board); (void)sec; (void)a
#define UNSUPPORTED_ON_CHIP() do { t->lastError = 1; return TE_FAIL; } while (0)
#define INVALID() do { t->lastError = ERR_INVALID; return TE_FAIL; } while (0)
/* Host HCI: not over SPI, and not while the on-chip device manager owns the link manager */
#define HCI(h) BOARD(h); if (t->transport == TE_SPI) return TE_UNSUPPORTED; \
    if (a->onchipClient == 1) { t->lastError = ERR_DISALLOWED; return TE_FAIL; }
/* The on-chip device manager: PSKEY_ONCHIP_HCI_CLIENT = 1 at boot, and registered */
#define DM(h) BOARD(h); if (t->transport == TE_SPI) return TE_UNSUPPORTED; \
    if (a->onchipClient != 1 || !a->dmRegistered) { t->lastError = ERR_DISALLOWED; return TE_FAIL; }
/* HQ reports: over SPI only from a board that has HQ */
#define NEED_HQ() do { int32_t r_ = without_hq(t, sec); if (r_ >= 0) return r_; } while (0)
#define HQ(h) BOARD(h); NEED_HQ()

/* What a call needing HQ returns on a board without it: 2 over SPI, else 0; -1 when the board has HQ */
static int32_t without_hq(te_handle *t, int sec)
{
    if (hw_int(sec, "hq", 1)) return -1;
    if (t->transport == TE_SPI) return TE_UNSUPPORTED;
    t->lastError = 1;
    return TE_FAIL;
}

/* SPI lock */

EXPORT int32_t bccmdGetSpiLockStatus(uint32_t h, uint16_t *status)
{
    BOARD(h);
    if (!lockable(sec)) UNSUPPORTED_ON_CHIP();
    *status = hw_int(sec, "spilocked", 0) ? TE_SPI_LOCKED_KEY_SET
            : *str(sec, "spikey", "") ? TE_SPI_UNLOCKED_KEY_SET : TE_SPI_UNLOCKED_KEY_UNSET;
    return TE_OK;
}

EXPORT int32_t bccmdSetSpiLockCustomerKey(uint32_t h, const uint32_t *key)
{
    char hex[40];
    BOARD(h);
    if (!lockable(sec)) UNSUPPORTED_ON_CHIP();
    if (hw_int(sec, "spilocked", 0)) { t->lastError = ERR_DISALLOWED; return TE_FAIL; }
    snprintf(hex, sizeof hex, "%08x%08x%08x%08x", key[0], key[1], key[2], key[3]);
    return hw_set(sec, "spikey", hex) == 0 ? TE_OK : TE_FAIL;
}

EXPORT int32_t bccmdSpiLockInitiateLock(uint32_t h)
{
    BOARD(h);
    if (!lockable(sec)) UNSUPPORTED_ON_CHIP();
    if (!*str(sec, "spikey", "")) { t->lastError = ERR_DISALLOWED; return TE_FAIL; }
    return hw_set(sec, "spilocked", "1") == 0 ? TE_OK : TE_FAIL;
}

/* Device manager (on-chip client) */

EXPORT int32_t dmRegisterReq(uint32_t h)
{
    BOARD(h);
    if (t->transport == TE_SPI) return TE_UNSUPPORTED;
    if (a->onchipClient != 1) { t->lastError = ERR_DISALLOWED; return TE_FAIL; }
    a->dmRegistered = 1;
    return TE_OK;
}

static int scan_activity(te_handle *t, uint16_t interval, uint16_t window)
{
    if (interval < 0x12 || interval > 0x1000 || window < 0x11 || window > interval) {
        t->lastError = ERR_INVALID;
        return TE_FAIL;
    }
    return TE_OK;
}

static int scan_enable(te_handle *t, uint16_t enable)
{
    if (enable > 3) {
        t->lastError = ERR_INVALID;
        return TE_FAIL;
    }
    t->board->scan = enable;
    return TE_OK;
}

EXPORT int32_t dmSlave(uint32_t h) { DM(h); t->board->scan = 3; a->autoAccept = 1; return TE_OK; }
EXPORT int32_t dmEnableDeviceUnderTestMode(uint32_t h) { DM(h); t->board->dut = 1; t->board->scan = 3; return TE_OK; }
EXPORT int32_t dmSetEventFilterAutoacceptConnection(uint32_t h) { DM(h); a->autoAccept = 1; return TE_OK; }
EXPORT int32_t dmWriteScanEnable(uint32_t h, uint16_t enable) { DM(h); return scan_enable(t, enable); }
EXPORT int32_t dmWriteInquiryScanActivity(uint32_t h, uint16_t interval, uint16_t window) { DM(h); return scan_activity(t, interval, window); }
EXPORT int32_t dmWritePageScanActivity(uint32_t h, uint16_t interval, uint16_t window) { DM(h); return scan_activity(t, interval, window); }

/* HCI: modes */

EXPORT int32_t hciSlave(uint32_t h) { HCI(h); t->board->scan = 3; a->autoAccept = 1; return TE_OK; }
EXPORT int32_t hciEnableDeviceUnderTestMode(uint32_t h) { HCI(h); t->board->dut = 1; t->board->scan = 3; return TE_OK; }
EXPORT int32_t hciSetEventFilterAutoacceptConnection(uint32_t h) { HCI(h); a->autoAccept = 1; return TE_OK; }
EXPORT int32_t hciWriteScanEnable(uint32_t h, uint16_t enable) { HCI(h); return scan_enable(t, enable); }
EXPORT int32_t hciWriteInquiryScanActivity(uint32_t h, uint16_t interval, uint16_t window) { HCI(h); return scan_activity(t, interval, window); }
EXPORT int32_t hciWritePageScanActivity(uint32_t h, uint16_t interval, uint16_t window) { HCI(h); return scan_activity(t, interval, window); }

EXPORT int32_t hciWriteAuthenticationEnable(uint32_t h, uint8_t enable)
{
    HCI(h);
    if (enable > 1) INVALID();
    a->auth = enable;
    return TE_OK;
}

EXPORT int32_t hciReadVoiceSetting(uint32_t h, uint16_t *voice) { HCI(h); *voice = a->voice; return TE_OK; }

EXPORT int32_t hciWriteVoiceSetting(uint32_t h, uint16_t voice)
{
    HCI(h);
    if (voice & ~0x3FF) INVALID();
    a->voice = voice;
    return TE_OK;
}

EXPORT int32_t hciSetAfhHostChannelClass(uint32_t h, const uint8_t *cls)
{
    int i, n = 0;
    HCI(h);
    if (cls[9] & 0x80) INVALID();
    for (i = 0; i < 79; i++) n += cls[i / 8] >> (i % 8) & 1;
    if (n < 20) INVALID();
    memcpy(a->afh, cls, sizeof a->afh);
    return TE_OK;
}

/* HCI: inquiry and names */

EXPORT int32_t hciInquiry(uint32_t h, uint16_t length, uint16_t responses, uint32_t lap)
{
    air_dev d[TE_MAX_BOARDS];
    int i, n;
    HCI(h);
    if (length < 1 || length > 0x30 || lap < 0x9E8B00 || lap > 0x9E8B3F) INVALID();
    a->nres = 0;
    if (!in_air(t->board)) return TE_OK;
    n = devices(d, TE_MAX_BOARDS);
    for (i = 0; i < n && a->nres < AIR_RESULTS && (!responses || a->nres < responses); i++) {
        if (d[i].b == t->board || !(d[i].scan & 1)) continue;
        a->resLap[a->nres] = d[i].lap;
        a->resUap[a->nres] = d[i].uap;
        a->resNap[a->nres] = d[i].nap;
        a->resOff[a->nres++] = clock_offset(t->board, d[i].b);
    }
    return TE_OK;
}

EXPORT int32_t hciInquiryCancel(uint32_t h) { HCI(h); return TE_OK; }

EXPORT int32_t hciGetInquiryResults(uint32_t h, uint32_t *laps, uint8_t *uaps, uint16_t *naps, uint16_t *offsets,
                                    uint16_t max, uint32_t *count)
{
    int i;
    HCI(h);
    for (i = 0; i < a->nres && i < max; i++) {
        laps[i] = a->resLap[i]; uaps[i] = a->resUap[i]; naps[i] = a->resNap[i]; offsets[i] = a->resOff[i];
    }
    *count = (uint32_t)i;
    return TE_OK;
}

/* The device at that address that answers a page from board b, or 0 with the error set */
static int page(te_handle *t, uint32_t lap, uint8_t uap, uint16_t nap, air_dev *d)
{
    if (!in_air(t->board) || !find_dev(lap, uap, nap, d) || d->b == t->board || !(d->scan & 2)) {
        t->lastError = ERR_PAGE_TIMEOUT;
        return 0;
    }
    return 1;
}

EXPORT int32_t hciReadRemoteNameRequest(uint32_t h, uint32_t lap, uint8_t uap, uint16_t nap, uint8_t psrm,
                                        uint8_t psm, uint16_t clockOffset, char *name)
{
    air_dev d;
    HCI(h);
    (void)psrm; (void)psm; (void)clockOffset;
    if (!page(t, lap, uap, nap, &d)) return TE_FAIL;
    snprintf(name, 128, "%s", str(d.sec, "name", hw_section(d.sec)));
    return TE_OK;
}

/* HCI: connections */

static int32_t page_connect(te_handle *t, air *a, uint32_t lap, uint8_t uap, uint16_t nap, uint16_t pkt, int inquire,
                       int wait, uint16_t *conn)
{
    air_dev d;
    int i;
    if (!(pkt & 0xCC18)) INVALID();
    if (!page(t, lap, uap, nap, &d) || (inquire && !(d.scan & 1))) {
        t->lastError = ERR_PAGE_TIMEOUT;
        return TE_FAIL;
    }
    /* a board's own host must let the connection in; neighbours accept */
    if (d.b->air && d.b->air->opened && !d.b->air->autoAccept && !d.b->dut) {
        t->lastError = ERR_PAGE_TIMEOUT;
        return TE_FAIL;
    }
    if (acl_between(t->board, d.b) >= 0) {
        t->lastError = ERR_ACL_EXISTS;
        return TE_FAIL;
    }
    if ((i = new_link(t->board, d.b, 0, -1, pkt)) < 0) {
        t->lastError = ERR_DISALLOWED;
        return TE_FAIL;
    }
    if (a->auth) {
        /* authentication at setup: the host is asked for a link key first */
        links[i].pair = 1;
        event(t->board, EV_LINK_KEY, d.b, 0, 0);
        if (wait) {
            t->lastError = ERR_AUTH_FAILURE;
            return TE_FAIL;
        }
        return TE_OK;
    }
    links[i].done = 1;
    if (wait) *conn = links[i].conn;
    else event(t->board, EV_CONN, d.b, links[i].conn, 0);
    return TE_OK;
}

EXPORT int32_t hciCreateConnection(uint32_t h, uint32_t lap, uint8_t uap, uint16_t nap, uint16_t pkt, uint16_t *conn)
{
    HCI(h);
    return page_connect(t, a, lap, uap, nap, pkt, 1, 1, conn);
}

EXPORT int32_t hciCreateConnectionNoInquiry(uint32_t h, uint32_t lap, uint8_t uap, uint16_t nap, uint16_t pkt,
                                            uint8_t psrm, uint8_t psm, uint16_t clockOffset, uint8_t roleSwitch,
                                            uint16_t *conn)
{
    HCI(h);
    (void)psrm; (void)psm; (void)clockOffset; (void)roleSwitch;
    return page_connect(t, a, lap, uap, nap, pkt, 0, 1, conn);
}

EXPORT int32_t hciCreateConnectionNoWait(uint32_t h, uint32_t lap, uint8_t uap, uint16_t nap, uint16_t pkt,
                                         uint8_t psrm, uint8_t psm, uint16_t clockOffset, uint8_t roleSwitch)
{
    HCI(h);
    (void)psrm; (void)psm; (void)clockOffset; (void)roleSwitch;
    return page_connect(t, a, lap, uap, nap, pkt, 0, 0, NULL);
}

EXPORT int32_t hciGetConnectionHandle(uint32_t h, uint32_t lap, uint8_t uap, uint16_t nap, uint16_t *conn)
{
    air_dev d;
    int i;
    HCI(h);
    if (!find_dev(lap, uap, nap, &d) || (i = acl_between(t->board, d.b)) < 0 || !links[i].done) {
        t->lastError = ERR_NO_CONNECTION;
        return TE_FAIL;
    }
    *conn = links[i].conn;
    return TE_OK;
}

EXPORT int32_t hciConnectionStatus(uint32_t h, uint16_t conn)
{
    HCI(h);
    return link_of(t, conn, -1) >= 0 && in_air(peer(&links[link_of(t, conn, -1)], t->board)) ? TE_OK : TE_FAIL;
}

EXPORT int32_t hciDisconnect(uint32_t h, uint16_t conn)
{
    int i;
    HCI(h);
    if ((i = link_of(t, conn, -1)) < 0) return TE_FAIL;
    drop_link(i);
    return TE_OK;
}

/* Received power in dBm of what board tx sends, at board rx */
static double tx_dbm(te_board *tx)
{
    air *a = tx->air;
    if (a->txPowerSet && a->txPower >= -60 && a->txPower <= 20) return a->txPower;
    return -20.0 + (a->level & 0xFF) * 24.0 / 63;
}

EXPORT int32_t hciGetLinkQuality(uint32_t h, uint16_t conn, uint8_t *quality)
{
    int i;
    double rx;
    HCI(h);
    if ((i = link_of(t, conn, -1)) < 0) return TE_FAIL;
    air_of(peer(&links[i], t->board));
    rx = tx_dbm(peer(&links[i], t->board)) - PATH_LOSS;
    *quality = (uint8_t)(rx > -70 ? 255 : rx < -95 ? 0 : 255 + (rx + 70) * 10);
    return TE_OK;
}

EXPORT int32_t hciReadRemoteVersionInformation(uint32_t h, uint16_t conn, uint32_t *version)
{
    int i, psec;
    HCI(h);
    if ((i = link_of(t, conn, 0)) < 0) return TE_FAIL;
    psec = te_section(peer(&links[i], t->board));
    version[0] = conn;
    version[1] = chip_is(psec, "BC7MM BC7FM BC7FMPur BC7ROM BC7VUL GEMINI LEO") ? 6
               : chip_is(psec, "BC5MM BC5FM BC6ROM") ? 4 : chip_is(psec, "BC4EXT BC4ROM BC4AudioROM BC4AudioFlash") ? 3 : 2;
    version[2] = 0xFFFF;
    version[3] = (uint32_t)hw_int(psec, "buildid", 1000);
    return TE_OK;
}

EXPORT int32_t hciReadAfhChannelMap(uint32_t h, uint16_t conn, uint8_t *mode, uint8_t *map)
{
    int i, c, n = 0;
    air *m, *s;
    HCI(h);
    if ((i = link_of(t, conn, 0)) < 0) return TE_FAIL;
    m = air_of(links[i].m);
    s = air_of(links[i].s);
    for (c = 0; c < 10; c++) map[c] = m->afh[c] & s->afh[c];
    for (c = 0; c < 79; c++) n += map[c / 8] >> (c % 8) & 1;
    if (n < 20) memcpy(map, m->afh, 10);
    *mode = 1;
    return TE_OK;
}

EXPORT int32_t hciCreateScoConnection(uint32_t h, uint16_t conn, uint16_t pkt, uint16_t *sco)
{
    int i, j, n = 0;
    HCI(h);
    if (!(pkt & 0xE0)) INVALID();
    if ((i = link_of(t, conn, 0)) < 0) return TE_FAIL;
    for (j = 0; j < AIR_LINKS; j++) n += links[j].used && links[j].sco && links[j].acl == i;
    if (n == 3 || (j = new_link(links[i].m, links[i].s, 1, i, pkt)) < 0) {
        t->lastError = ERR_DISALLOWED;
        return TE_FAIL;
    }
    links[j].done = 1;
    *sco = links[j].conn;
    return TE_OK;
}

EXPORT int32_t hciSetupScoConnection(uint32_t h, uint16_t conn, uint32_t txBandwidth, uint32_t rxBandwidth,
                                     uint16_t maxLatency, uint16_t voice, uint8_t retransmission, uint16_t pkt,
                                     uint16_t *sco)
{
    int i, j, n = 0;
    HCI(h);
    if (!(pkt & 0x3F) || txBandwidth != 8000 || rxBandwidth != 8000 || maxLatency < 4 || voice & ~0x3FF
        || (retransmission > 2 && retransmission != 0xFF)) INVALID();
    if ((i = link_of(t, conn, 0)) < 0) return TE_FAIL;
    /* both ends must code the air alike */
    if ((voice & 3) != (air_of(peer(&links[i], t->board))->voice & 3)) {
        t->lastError = 0x1A;
        return TE_FAIL;
    }
    for (j = 0; j < AIR_LINKS; j++) n += links[j].used && links[j].sco && links[j].acl == i;
    if (n == 3 || (j = new_link(links[i].m, links[i].s, 1, i, pkt)) < 0) {
        t->lastError = ERR_DISALLOWED;
        return TE_FAIL;
    }
    links[j].done = 1;
    *sco = links[j].conn;
    return TE_OK;
}

EXPORT int32_t hciWriteLinkPolicySettings(uint32_t h, uint16_t conn, uint16_t settings)
{
    int i;
    HCI(h);
    if (settings > 0xF) INVALID();
    if ((i = link_of(t, conn, 0)) < 0) return TE_FAIL;
    links[i].policy = settings;
    return TE_OK;
}

EXPORT int32_t hciSniffMode(uint32_t h, uint16_t conn, uint16_t maxInterval, uint16_t minInterval, uint16_t attempt,
                            uint16_t timeout)
{
    int i;
    HCI(h);
    (void)timeout;
    if (!minInterval || minInterval > maxInterval || !attempt) INVALID();
    if ((i = link_of(t, conn, 0)) < 0) return TE_FAIL;
    if (!(links[i].policy & 4)) {
        t->lastError = ERR_DISALLOWED;
        return TE_FAIL;
    }
    links[i].sniff = 1;
    return TE_OK;
}

EXPORT int32_t hciExitSniff(uint32_t h, uint16_t conn)
{
    int i;
    HCI(h);
    if ((i = link_of(t, conn, 0)) < 0) return TE_FAIL;
    if (!links[i].sniff) {
        t->lastError = ERR_DISALLOWED;
        return TE_FAIL;
    }
    links[i].sniff = 0;
    return TE_OK;
}

/* HCI: pairing and encryption */

/* The link being set up between board b and the device at that address, at that pairing step */
static int pairing(te_board *b, uint32_t lap, uint8_t uap, uint16_t nap, int step)
{
    int i;
    uint32_t l; uint8_t u; uint16_t n;
    for (i = 0; i < AIR_LINKS; i++) {
        if (!links[i].used || links[i].done || links[i].pair != step || (step == 3 ? links[i].s : links[i].m) != b)
            continue;
        te_bdaddr(peer(&links[i], b), &l, &u, &n);
        if (l == (lap & 0xFFFFFF) && u == uap && n == nap) return i;
    }
    return -1;
}

static int32_t wait_address(uint32_t h, int type, uint32_t *lap, uint8_t *uap, uint16_t *nap)
{
    air_event e;
    TE_LOCKED;
    if (!te_get(h, NULL)) return TE_FAIL;
    if (te_get(h, NULL)->transport == TE_SPI) return TE_UNSUPPORTED;
    if (!take(h, type, &e)) return TE_FAIL;
    *lap = e.lap; *uap = e.uap; *nap = e.nap;
    return TE_OK;
}

EXPORT int32_t hciWaitForLinkKeyRequest(uint32_t h, uint32_t *lap, uint8_t *uap, uint16_t *nap)
{
    return wait_address(h, EV_LINK_KEY, lap, uap, nap);
}

EXPORT int32_t hciWaitForPinCodeRequest(uint32_t h, uint32_t *lap, uint8_t *uap, uint16_t *nap)
{
    return wait_address(h, EV_PIN, lap, uap, nap);
}

EXPORT int32_t hciLinkKeyRequestNegativeReply(uint32_t h, uint32_t lap, uint8_t uap, uint16_t nap)
{
    int i;
    HCI(h);
    if ((i = pairing(t->board, lap, uap, nap, 1)) < 0) {
        t->lastError = ERR_DISALLOWED;
        return TE_FAIL;
    }
    /* no key: pair with a PIN */
    links[i].pair = 2;
    event(t->board, EV_PIN, links[i].s, 0, 0);
    return TE_OK;
}

static void complete(int i, uint8_t status)
{
    event(links[i].m, EV_CONN, links[i].s, links[i].conn, status);
    if (status) links[i].used = 0;
    else links[i].done = links[i].auth = 1;
}

EXPORT int32_t hciPinCodeRequestReply(uint32_t h, uint32_t lap, uint8_t uap, uint16_t nap, uint8_t length, const uint8_t *pin)
{
    int i;
    HCI(h);
    if (length < 1 || length > 16) INVALID();
    if ((i = pairing(t->board, lap, uap, nap, 2)) >= 0) {
        air_link *l = &links[i];
        memcpy(l->pin, pin, length);
        l->pinLen = length;
        if (l->s->air && l->s->air->opened) {
            l->pair = 3;
            event(l->s, EV_PIN, l->m, 0, 0);
        } else {
            /* a neighbour answers with the PIN it is given in the hardware file */
            const char *own = str(te_section(l->s), "pin", "0000");
            complete(i, strlen(own) == length && !memcmp(own, pin, length) ? 0 : ERR_AUTH_FAILURE);
        }
        return TE_OK;
    }
    if ((i = pairing(t->board, lap, uap, nap, 3)) >= 0) {
        complete(i, links[i].pinLen == length && !memcmp(links[i].pin, pin, length) ? 0 : ERR_AUTH_FAILURE);
        return TE_OK;
    }
    t->lastError = ERR_DISALLOWED;
    return TE_FAIL;
}

EXPORT int32_t hciWaitForConnectionComplete(uint32_t h, uint16_t *conn)
{
    air_event e;
    TE_LOCKED;
    if (!te_get(h, NULL)) return TE_FAIL;
    if (te_get(h, NULL)->transport == TE_SPI) return TE_UNSUPPORTED;
    if (!take(h, EV_CONN, &e)) return TE_FAIL;
    if (e.value) {
        te_get(h, NULL)->lastError = e.value;
        return TE_FAIL;
    }
    *conn = e.conn;
    return TE_OK;
}

EXPORT int32_t hciSetConnectionEncryption(uint32_t h, uint16_t conn, uint8_t enable)
{
    int i;
    HCI(h);
    if (enable > 1) INVALID();
    if ((i = link_of(t, conn, 0)) < 0) return TE_FAIL;
    if (enable && !links[i].auth) {
        t->lastError = ERR_AUTH_FAILURE;
        return TE_FAIL;
    }
    links[i].enc = enable;
    event(links[i].m, EV_ENC, NULL, conn, enable);
    event(links[i].s, EV_ENC, NULL, conn, enable);
    return TE_OK;
}

EXPORT int32_t hciWaitForEncryptionChange(uint32_t h, uint8_t *enable)
{
    air_event e;
    TE_LOCKED;
    if (!te_get(h, NULL)) return TE_FAIL;
    if (te_get(h, NULL)->transport == TE_SPI) return TE_UNSUPPORTED;
    if (!take(h, EV_ENC, &e)) return TE_FAIL;
    *enable = e.value;
    return TE_OK;
}

/* HCI: ACL data */

EXPORT int32_t hciSendAclData(uint32_t h, uint16_t conn, const uint8_t *data, uint32_t length)
{
    int i;
    HCI(h);
    if (!length) INVALID();
    if ((i = link_of(t, conn, 0)) < 0) return TE_FAIL;
    acl_receive(peer(&links[i], t->board), &links[i], data, length, NULL);
    return TE_OK;
}

EXPORT int32_t hciSendAclFile(uint32_t h, uint16_t conn, const char *fileName)
{
    char path[4096];
    const char *base;
    uint8_t *data;
    long size;
    FILE *f;
    int i;
    HCI(h);
    if ((i = link_of(t, conn, 0)) < 0) return TE_FAIL;
    if (!fileName) INVALID();
    snprintf(path, sizeof path, "%s", fileName);
    hw_fix_path(path);
    if (!(f = fopen(path, "rb"))) INVALID();
    fseek(f, 0, SEEK_END);
    size = ftell(f);
    rewind(f);
    /* an empty (or unreadable) file is refused */
    if (size <= 0) {
        fclose(f);
        INVALID();
    }
    data = malloc(size);
    size = (long)fread(data, 1, size, f);
    fclose(f);
    base = strrchr(path, '/') ? strrchr(path, '/') + 1 : path;
    if (size > 0) acl_receive(peer(&links[i], t->board), &links[i], data, (uint32_t)size, base);
    free(data);
    return size > 0 ? TE_OK : TE_FAIL;
}

EXPORT int32_t hciResetAclState(uint32_t h)
{
    HCI(h);
    free(a->aclData);
    a->aclData = NULL;
    a->aclState = 0;
    a->aclTotal = 0;
    return TE_OK;
}

EXPORT int32_t hciGetAclState(uint32_t h, int32_t *state)
{
    HCI(h);
    acl_update(a);
    *state = a->aclState;
    return TE_OK;
}

EXPORT int32_t hciGetAclBytesRead(uint32_t h, uint32_t *bytes)
{
    double got;
    HCI(h);
    acl_update(a);
    got = a->aclState == 1 ? (now_s() - a->aclStart) / a->aclSecs * a->aclTotal : a->aclState == 3 ? a->aclTotal : 0;
    *bytes = (uint32_t)(got < a->aclTotal ? got : a->aclTotal);
    return TE_OK;
}

EXPORT int32_t hciGetAclData(uint32_t h, uint8_t *data, uint32_t *length)
{
    HCI(h);
    acl_update(a);
    if (a->aclState != 3 || a->aclIsFile) {
        t->lastError = ERR_DISALLOWED;
        return TE_FAIL;
    }
    memcpy(data, a->aclData, a->aclTotal);
    *length = a->aclTotal;
    return TE_OK;
}

/* The received file's path; when *size is too small, only the size needed (with its NUL) */
EXPORT int32_t hciGetAclFileName(uint32_t h, char *name, uint32_t *size)
{
    uint32_t need;
    HCI(h);
    acl_update(a);
    if (a->aclState != 3 || !a->aclIsFile) {
        t->lastError = ERR_DISALLOWED;
        return TE_FAIL;
    }
    need = (uint32_t)strlen(a->aclPath) + 1;
    if (*size >= need) memcpy(name, a->aclPath, need);
    *size = need;
    return TE_OK;
}

/* Radio test: a board's mode, channel (MHz, or a country code when it hops) and levels; the reports another
   board's HQ gives are computed from what the boards in the air send on its channel. */

static int32_t radio(te_handle *t, air *a, int mode, int hop, uint16_t freq, uint16_t level, uint16_t highSide,
                     uint16_t attn)
{
    if ((hop ? freq > 3 : freq < 2402 || freq > 2480) || (level & 0xFF) > 63 || highSide > 1 || attn > 15) INVALID();
    a->rt = mode;
    a->hop = hop;
    a->freq = freq;
    a->level = level;
    a->attn = attn;
    a->start = now_s();
    a->reports = 0;
    a->ble = BLE_OFF;
    return TE_OK;
}

static int bits(const uint16_t *mask) { int i, n = 0; for (i = 0; i < 79; i++) n += mask[i / 16] >> (i % 16) & 1; return n; }

/* The strongest transmission board b receives on its channel: its level in dBm at b (-999 when none), the
   sender, and the share of its packets that fall on b's channels. echo: only a board looping b's packets back. */
static double heard(te_board *b, int echo, int carrier, te_board **from, double *share)
{
    air_dev d[TE_MAX_BOARDS];
    air *r = b->air;
    double best = -999, dbm;
    int i, n = devices(d, TE_MAX_BOARDS), k;
    *from = NULL;
    *share = 0;
    if (!in_air(b)) return best;
    for (i = 0; i < n; i++) {
        air *s = d[i].b->air;
        uint16_t both[5];
        if (d[i].b == b || !s || s->hop != r->hop || s->freq != r->freq) continue;
        if (echo ? s->rt != RT_LOOPBACK
                 : s->rt != RT_TXDATA && s->rt != RT_BERLOOPBACK && !(carrier && s->rt == RT_CARRIER)) continue;
        for (k = 0; k < 5; k++) both[k] = s->hopSeq[k] & r->hopSeq[k];
        dbm = tx_dbm(d[i].b) - PATH_LOSS - r->attn;
        if (dbm > best) {
            best = dbm;
            *from = d[i].b;
            *share = s->hop ? (double)bits(both) / (bits(s->hopSeq) ? bits(s->hopSeq) : 1) : 1;
        }
    }
    return best;
}

static double ber_at(double dbm) { return dbm >= -70 ? 0 : dbm <= -95 ? 0.5 : fmin(0.5, 1e-3 * pow(10, (-80 - dbm) / 5)); }

static uint16_t rssi_raw(double dbm) { return (uint16_t)(dbm < NOISE_DBM ? 20 : dbm + 120 > 255 ? 255 : dbm + 120); }

static double xtal_ppm(te_board *b) { return ((int)b->anaFtrim - 32) * 0.75; }

/* Packets board b received (and expected) in its report period that just ended */
static double packets(te_board *b, double *expected, double *ber)
{
    air *a = b->air;
    te_board *tx;
    double share, secs = a->reportMs / 1000.0, end = a->start + a->reports * secs, on;
    double dbm = heard(b, a->rt == RT_BERLOOPBACK, 0, &tx, &share);
    *expected = floor(secs * 1e6 / a->txRxUs);
    *ber = 0.5;
    if (!tx || dbm < -95) return 0;
    *ber = ber_at(dbm);
    on = end - fmax(end - secs, tx->air->start);
    if (a->rt == RT_BERLOOPBACK) return fmin(*expected, floor(on * 1e6 / a->txRxUs));
    return fmin(*expected, floor(on * 1e6 / tx->air->txRxUs * share));
}

/* Waits (at most timeout ms) for the next report of a receive mode in modes; 1 when it is there */
static int report_due(uint32_t h, te_handle **tp, int *sec, uint32_t timeout, int modes)
{
    air *a = (*tp)->board->air;
    double period, wait;
    if (!(modes >> a->rt & 1)) {
        *tp = pause_ms(h, timeout, sec);
        return 0;
    }
    period = a->rt == RT_RSSI ? a->samples * a->txRxUs / 1e6 : a->reportMs / 1000.0;
    wait = a->start + (a->reports + 1) * period - now_s();
    if (wait * 1000 > timeout) {
        *tp = pause_ms(h, timeout, sec);
        return 0;
    }
    *tp = pause_ms(h, wait * 1000, sec);
    if (!*tp || !(modes >> (*tp)->board->air->rt & 1)) return 0;
    (*tp)->board->air->reports++;
    return 1;
}

EXPORT int32_t radiotestTxstart(uint32_t h, uint16_t freq, uint16_t level, uint16_t modFreq, uint16_t modLevel)
{
    BOARD(h);
    (void)modFreq; (void)modLevel;
    return radio(t, a, RT_CARRIER, 0, freq, level, 0, 0);
}

EXPORT int32_t radiotestTxdata1(uint32_t h, uint16_t freq, uint16_t level, uint16_t modFreq)
{
    BOARD(h);
    (void)modFreq;
    return radio(t, a, RT_TXDATA, 0, freq, level, 0, 0);
}

EXPORT int32_t radiotestTxdata2(uint32_t h, uint16_t countryCode, uint16_t level, uint16_t modFreq)
{
    BOARD(h);
    (void)modFreq;
    return radio(t, a, RT_TXDATA, 1, countryCode, level, 0, 0);
}

EXPORT int32_t radiotestRxstart1(uint32_t h, uint16_t freq, uint16_t highSide, uint16_t attn)
{
    BOARD(h);
    return radio(t, a, RT_RXSTART, 0, freq, 0, highSide, attn);
}

EXPORT int32_t radiotestRxstart2(uint32_t h, uint16_t freq, uint16_t highSide, uint16_t attn, uint16_t samples)
{
    BOARD(h);
    NEED_HQ();
    if (!samples) INVALID();
    a->samples = samples;
    return radio(t, a, RT_RSSI, 0, freq, 0, highSide, attn);
}

EXPORT int32_t radiotestRxdata1(uint32_t h, uint16_t freq, uint16_t highSide, uint16_t attn)
{
    BOARD(h);
    NEED_HQ();
    return radio(t, a, RT_RXDATA, 0, freq, 0, highSide, attn);
}

EXPORT int32_t radiotestRxdata2(uint32_t h, uint16_t countryCode, uint16_t highSide, uint16_t attn)
{
    BOARD(h);
    NEED_HQ();
    return radio(t, a, RT_RXDATA, 1, countryCode, 0, highSide, attn);
}

EXPORT int32_t radiotestBer1(uint32_t h, uint16_t freq, uint16_t highSide, uint16_t attn, uint32_t sample)
{
    BOARD(h);
    NEED_HQ();
    if (!sample) INVALID();
    return radio(t, a, RT_BER, 0, freq, 0, highSide, attn);
}

EXPORT int32_t radiotestBer2(uint32_t h, uint16_t countryCode, uint16_t highSide, uint16_t attn, uint32_t sample)
{
    BOARD(h);
    NEED_HQ();
    if (!sample) INVALID();
    return radio(t, a, RT_BER, 1, countryCode, 0, highSide, attn);
}

EXPORT int32_t radiotestLoopback(uint32_t h, uint16_t freq, uint16_t level, uint16_t modFreq)
{
    BOARD(h);
    (void)modFreq;
    return radio(t, a, RT_LOOPBACK, 0, freq, level, 0, 0);
}

EXPORT int32_t radiotestBerLoopback(uint32_t h, uint16_t freq, uint16_t level, uint16_t modFreq, uint32_t sample)
{
    BOARD(h);
    (void)modFreq;
    NEED_HQ();
    if (!sample) INVALID();
    return radio(t, a, RT_BERLOOPBACK, 0, freq, level, 0, 0);
}

static int32_t cfg_freq(te_handle *t, air *a, uint16_t txRxUs, uint16_t loopbackUs, uint32_t reportMs)
{
    if (txRxUs < 625 || loopbackUs >= txRxUs || !reportMs || reportMs > 60000) INVALID();
    a->txRxUs = txRxUs;
    a->reportMs = (uint16_t)reportMs;
    return TE_OK;
}

EXPORT int32_t radiotestCfgFreq(uint32_t h, uint16_t txRxUs, uint16_t loopbackUs, uint16_t reportSeconds)
{
    BOARD(h);
    return cfg_freq(t, a, txRxUs, loopbackUs, reportSeconds * 1000u);
}

EXPORT int32_t radiotestCfgFreqMs(uint32_t h, uint16_t txRxUs, uint16_t loopbackUs, uint16_t reportMs)
{
    BOARD(h);
    return cfg_freq(t, a, txRxUs, loopbackUs, reportMs);
}

EXPORT int32_t radiotestCfgPkt(uint32_t h, uint16_t type, uint16_t size)
{
    /* largest payload of each packet type: NULL POLL FHS DM1 DH1 HV1 HV2 HV3 DV AUX1 DM3 DH3 - - DM5 DH5 */
    static const uint16_t payload[16] = {0, 0, 18, 17, 27, 10, 20, 30, 9, 29, 121, 183, 0, 0, 224, 339};
    BOARD(h);
    if (type > 15 || !size || size > payload[type]) INVALID();
    a->pktType = type;
    a->pktSize = size;
    return TE_OK;
}

/* A level in dBm; one the radio cannot make (e.g. -8529) leaves the power to the test's own level */
EXPORT int32_t radiotestCfgTxPower(uint32_t h, int16_t power)
{
    BOARD(h);
    a->txPower = power;
    a->txPowerSet = 1;
    return TE_OK;
}

EXPORT int32_t radiotestCfgHoppingSeq(uint32_t h, const uint16_t *channels)
{
    BOARD(h);
    if (channels[4] & 0x8000 || !bits(channels)) INVALID();
    memcpy(a->hopSeq, channels, sizeof a->hopSeq);
    return TE_OK;
}

EXPORT int32_t radiotestCfgXtalFtrim(uint32_t h, uint16_t trim)
{
    BOARD(h);
    if (trim > 63) INVALID();
    t->board->anaFtrim = trim;
    return TE_OK;
}

EXPORT int32_t radiotestRadioStatus(uint32_t h) { BOARD(h); NEED_HQ(); a->status = 1; return TE_OK; }
EXPORT int32_t radiotestRadioStatusArray(uint32_t h) { BOARD(h); NEED_HQ(); a->statusArray = 1; return TE_OK; }

/* The offset a crystal's frequency error puts on the nominal frequency, in ppm; 0 when out of range */
EXPORT int32_t radiotestCalcXtalOffset(double nominalMhz, double measuredMhz, int16_t *offset)
{
    double ppm;
    if (nominalMhz <= 0 || measuredMhz <= 0) return TE_FAIL;
    ppm = (measuredMhz - nominalMhz) / nominalMhz * 1e6;
    if (fabs(ppm) > 127) return TE_FAIL;
    *offset = (int16_t)lround(ppm);
    return TE_OK;
}

/* Audio radio tests: tones and loopbacks on the PCM interfaces (the second one on dual PCM chips) and the
   stereo codec */
static int32_t pcm(te_handle *t, air *a, int sec, int ok, uint16_t pcmIf)
{
    if (pcmIf > 1 || (pcmIf && !dual_pcm(sec))) INVALID();
    if (!ok) INVALID();
    a->rt = RT_PCM;
    a->start = now_s();
    return TE_OK;
}

EXPORT int32_t radiotestPcmToneStereo(uint32_t h, uint16_t freq, uint16_t ampl, uint16_t dc, uint16_t channel)
{
    BOARD(h);
    (void)freq; (void)dc;
    if (!chip_is(sec, "BC3MM BC5MM BC7MM BC5FM BC7FM BC7FMPur")) UNSUPPORTED_ON_CHIP();
    return pcm(t, a, sec, ampl <= 8 && channel <= 2, 0);
}

EXPORT int32_t radiotestStereoCodecLB(uint32_t h, uint32_t sampleRate, uint16_t reroute)
{
    static const uint32_t rates[] = {8000, 11025, 16000, 22050, 24000, 32000, 44100, 48000};
    size_t i;
    BOARD(h);
    if (!chip_is(sec, "BC3MM BC5MM BC7MM BC5FM")) UNSUPPORTED_ON_CHIP();
    for (i = 0; i < sizeof rates / sizeof rates[0] && rates[i] != sampleRate; i++) ;
    return pcm(t, a, sec, i < sizeof rates / sizeof rates[0] && reroute <= 1, 0);
}

EXPORT int32_t radiotestPcmTone(uint32_t h, uint16_t freq, uint16_t ampl, uint16_t dc)
{
    BOARD(h);
    (void)freq; (void)dc;
    return pcm(t, a, sec, ampl <= 8, 0);
}

EXPORT int32_t radiotestPcmToneIf(uint32_t h, uint16_t freq, uint16_t ampl, uint16_t dc, uint16_t pcmIf)
{
    BOARD(h);
    (void)freq; (void)dc;
    return pcm(t, a, sec, ampl <= 8, pcmIf);
}

EXPORT int32_t radiotestPcmLb(uint32_t h, uint16_t mode) { BOARD(h); return pcm(t, a, sec, mode <= 3, 0); }
EXPORT int32_t radiotestPcmLbIf(uint32_t h, uint16_t mode, uint16_t pcmIf) { BOARD(h); return pcm(t, a, sec, mode <= 3, pcmIf); }
EXPORT int32_t radiotestPcmExtLb(uint32_t h, uint16_t mode) { BOARD(h); return pcm(t, a, sec, mode <= 3, 0); }
EXPORT int32_t radiotestPcmExtLbIf(uint32_t h, uint16_t mode, uint16_t pcmIf) { BOARD(h); return pcm(t, a, sec, mode <= 3, pcmIf); }
EXPORT int32_t radiotestPcmTimingIn(uint32_t h, uint16_t pio, uint16_t mode) { BOARD(h); return pcm(t, a, sec, pio <= 15 && mode <= 3, 0); }

EXPORT int32_t radiotestPcmTimingInIf(uint32_t h, uint16_t pio, uint16_t mode, uint16_t pcmIf)
{
    BOARD(h);
    return pcm(t, a, sec, pio <= 15 && mode <= 3, pcmIf);
}

/* Bluetooth low energy: mode 2 transmits length-octet packets on a channel, 1 receives and counts them, 0 stops
   (a receiver's count is then reported) */
static uint16_t ble_count(te_board *b)
{
    air_dev d[TE_MAX_BOARDS];
    air *r = b->air;
    double count = 0, spacing;
    int i, n = devices(d, TE_MAX_BOARDS);
    if (!in_air(b)) return 0;
    for (i = 0; i < n; i++) {
        air *s = d[i].b->air;
        if (d[i].b == b || !s || s->ble != BLE_TX || s->bleChan != r->bleChan || tx_dbm(d[i].b) - PATH_LOSS < -90) continue;
        spacing = ceil(((s->bleLen + 10) * 8 + 150) / 625.0) * 625e-6;
        count += floor((now_s() - fmax(r->bleStart, s->bleStart)) / spacing);
    }
    return (uint16_t)fmin(count, 65535);
}

EXPORT int32_t radiotestBle(uint32_t h, uint16_t mode, uint16_t channel, uint16_t length, uint16_t pattern)
{
    BOARD(h);
    if (!chip_is(sec, "LEO GEMINI")) UNSUPPORTED_ON_CHIP();
    if (mode > 2 || channel > 39 || length > 37 || pattern > 7) INVALID();
    if (a->ble == BLE_RX) {
        a->bleCount = ble_count(t->board);
        a->bleReport = 1;
    }
    a->ble = mode == 1 ? BLE_RX : mode == 2 ? BLE_TX : BLE_OFF;
    a->bleChan = channel;
    a->bleLen = length;
    a->bleStart = now_s();
    if (mode) a->rt = RT_OFF;
    return TE_OK;
}

/* HQ reports */

EXPORT int32_t hqGetBer(uint32_t h, uint32_t timeout, uint32_t *data)
{
    double expected, ber, got, perPkt;
    HQ(h);
    if (!report_due(h, &t, &sec, timeout, 1 << RT_BER | 1 << RT_BERLOOPBACK)) return TE_FAIL;
    a = t->board->air;
    got = packets(t->board, &expected, &ber);
    perPkt = a->pktSize * 8.0;
    data[0] = (uint32_t)(got * perPkt);
    data[1] = (uint32_t)lround(got * perPkt * ber);
    data[2] = 0;
    data[3] = (uint32_t)got;
    data[4] = (uint32_t)expected;
    data[5] = (uint32_t)lround(got * (1 - pow(1 - ber, 54)));
    data[6] = data[7] = (uint32_t)lround(got * (1 - pow(1 - ber, perPkt)));
    data[8] = (uint32_t)(expected - got);
    data[9] = 0;
    return TE_OK;
}

EXPORT int32_t hqGetRxdata(uint32_t h, uint32_t timeout, uint16_t *data)
{
    double expected, ber, got, share;
    te_board *tx;
    HQ(h);
    if (!report_due(h, &t, &sec, timeout, 1 << RT_RXDATA)) return TE_FAIL;
    got = packets(t->board, &expected, &ber);
    data[0] = (uint16_t)got;
    data[1] = (uint16_t)lround(got * pow(1 - ber, t->board->air->pktSize * 8.0));
    data[2] = 0;
    data[3] = 0;
    data[4] = rssi_raw(heard(t->board, 0, 0, &tx, &share));
    data[5] = got > 0;
    return TE_OK;
}

EXPORT int32_t hqGetRssi(uint32_t h, uint32_t timeout, uint16_t count, uint16_t *data)
{
    double share;
    te_board *tx;
    uint16_t i, raw;
    HQ(h);
    if (!report_due(h, &t, &sec, timeout, 1 << RT_RSSI)) return TE_FAIL;
    raw = rssi_raw(heard(t->board, 0, 1, &tx, &share));
    for (i = 0; i < count && i < t->board->air->samples; i++) data[i] = raw;
    return TE_OK;
}

/* The radio's settings as the status reports give them */
static void radio_status(te_board *b, uint16_t *intPa, uint16_t *extPa, uint16_t *gain, uint16_t *iq)
{
    te_board *tx;
    double share, dbm = heard(b, 0, 1, &tx, &share);
    uint32_t lap; uint8_t uap; uint16_t nap;
    te_bdaddr(b, &lap, &uap, &nap);
    *intPa = b->air->level & 0xFF;
    *extPa = b->air->level >> 8;
    *gain = (uint16_t)(tx ? fmax(0, fmin(15, (-30 - dbm) / 3)) : 15);
    *iq = (uint16_t)(0x100 | ((lap * 2654435761u) >> 24));
}

EXPORT int32_t hqGetRadioStatus(uint32_t h, uint16_t *data, uint32_t timeout)
{
    HQ(h);
    if (!a->status) {
        pause_ms(h, timeout, NULL);
        return TE_FAIL;
    }
    a->status = 0;
    radio_status(t->board, &data[0], &data[1], &data[2], &data[5]);
    data[3] = a->attn;
    data[4] = 8;
    data[6] = 35;
    return TE_OK;
}

EXPORT int32_t hqGetRadioStatusArray(uint32_t h, uint16_t *data, uint32_t timeout)
{
    te_board *tx;
    double share;
    HQ(h);
    if (!a->statusArray) {
        pause_ms(h, timeout, NULL);
        return TE_FAIL;
    }
    a->statusArray = 0;
    radio_status(t->board, &data[0], &data[1], &data[2], &data[4]);
    data[3] = 8;
    data[5] = 35;
    data[6] = a->attn;
    data[7] = 24;
    data[8] = (uint16_t)(int16_t)lround(xtal_ppm(t->board) * 10);
    heard(t->board, 0, 1, &tx, &share);
    data[9] = (uint16_t)(int16_t)lround(tx ? (xtal_ppm(tx) - xtal_ppm(t->board)) * 10 : 0);
    return TE_OK;
}

EXPORT int32_t hqGetSettle(uint32_t h, uint16_t *data)
{
    HQ(h);
    (void)data;
    return TE_FAIL;
}

EXPORT int32_t hqGetBleRxPktCount(uint32_t h, uint32_t timeout, uint16_t *count)
{
    HQ(h);
    if (!a->bleReport) {
        pause_ms(h, timeout, NULL);
        return TE_FAIL;
    }
    a->bleReport = 0;
    *count = a->bleCount;
    return TE_OK;
}

EXPORT int32_t hqGetFaultReports(uint32_t h, uint16_t max, uint16_t *faults, uint32_t *times, uint16_t *repeats,
                                 uint16_t *count, uint32_t timeout)
{
    HQ(h);
    (void)timeout;
    *count = 0;
    if (t->board->fault && max) {
        faults[0] = (uint16_t)t->board->fault;
        times[0] = t->board->faultTime;
        repeats[0] = t->board->faultRepeats;
        t->board->fault = 0;
        *count = 1;
    }
    return TE_OK;
}

/* The frequency offset of the board's carrier, in Hz, that its crystal's error gives */
EXPORT int32_t get_freq_offset(uint32_t h, double *offsetHz, uint16_t samples)
{
    HQ(h);
    if (!samples) INVALID();
    *offsetHz = xtal_ppm(t->board) * (a->freq >= 2402 && !a->hop ? a->freq : 2441);
    return TE_OK;
}

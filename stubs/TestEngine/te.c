/* Stand-in for the TestEngine library (chip test commands over UART/USB/SPI): simulates the boards of the
   simulated hardware file. This part: sessions, BCCMD, persistent store, VM, PIO, memory, FM, reference endpoint. */
#define _GNU_SOURCE
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <ctype.h>
#include <time.h>
#include <unistd.h>
#include "te.h"

/* PS keys the library reads for its own calls (the keys the program names itself keep their numbers) */
#define PSK_HOST_INTERFACE 0x01F9
#define PSK_XTAL_FTRIM 0x01F6
#define PSK_PIO_PROTECT_MASK 0x0202
#define PSK_POWER_TABLE 0x0031
#define PSK_TX_OFFSET_HALF_MHZ 0x0217
#define PSK_FIRST_TRIM_TIME 0x03A2
#define PSK_SUBSEQUENT_TRIM_TIME 0x03A3
#define PSK_LO_LVL_TRIM_ENABLE 0x03A4
#define PSK_MODULE_ID 0x0259
#define PSK_VM_DISABLE 0x025D
#define PSK_USR0 0x028A
#define PSK_XTAL_OFFSET 0x2593
#define PSK_CAP_SENSE_CALIBRATE 0x25B1
#define PSK_CAP_SENSE_PRELOAD 0x25B3

/* What the firmware holds in ROM (store R) before anything is written */
static const uint16_t romDefaults[] = {
    PSK_HOST_INTERFACE, 1, 1,
    PSK_XTAL_FTRIM, 1, 0x0020,
    PSK_XTAL_OFFSET, 1, 0,
    PSK_PIO_PROTECT_MASK, 1, 0,
    PSK_TX_OFFSET_HALF_MHZ, 1, 0,
    PSK_FIRST_TRIM_TIME, 2, 0, 0x0040,
    PSK_SUBSEQUENT_TRIM_TIME, 2, 0, 0x1000,
    PSK_LO_LVL_TRIM_ENABLE, 1, 1,
    PSK_MODULE_ID, 2, 0, 0,
    PSK_VM_DISABLE, 1, 0,
    PSK_POWER_TABLE, 6, 0x20, 0, 0xFFF6, 0x3F, 0, 4,
    0
};

static const struct { const char *name; int major; } chips[] = {
    {"UNKNOWN", 0}, {"BC3MM", 8}, {"BC3ROM", 9}, {"BC3AudioFlash", 10}, {"BC4EXT", 11}, {"BC4ROM", 12},
    {"BC4AudioROM", 14}, {"BC5MM", 17}, {"BC5FM", 18}, {"BC4AudioFlash", 19}, {"BC6ROM", 23}, {"BC7FM", 33},
    {"BC7MM", 40}, {"GEMINI", 41}, {"LEO", 45}, {"BC7FMPur", 48}, {"BC7ROM", 50}, {"BC7VUL", 51}
};

static te_board *boards[TE_MAX_BOARDS];
static te_handle handles[TE_MAX_HANDLES];
static uint32_t nextHandle = 1;
static int lastError;

void te_lock(void) { hw_lock(); }
void te_unlock(void) { hw_unlock(); }
void te_unlock_guard(int *unused) { (void)unused; hw_unlock(); }

static const char *str(int sec, const char *key, const char *def)
{
    const char *v = sec < 0 ? NULL : hw_get(sec, key);
    return v ? v : def;
}

static uint32_t now_ms(void)
{
    struct timespec ts;
    clock_gettime(CLOCK_MONOTONIC, &ts);
    return (uint32_t)(ts.tv_sec * 1000 + ts.tv_nsec / 1000000);
}

/* Up to max numbers of a "a b c" value, any base; the count read */
static int numbers(const char *s, long *out, int max)
{
    int n = 0;
    char *end;
    while (s && n < max) {
        long v = strtol(s, &end, 0);
        if (end == s) break;
        out[n++] = v;
        s = end;
    }
    return n;
}

static int chip_major(int sec)
{
    const char *c = str(sec, "chip", "UNKNOWN");
    size_t i;
    for (i = 0; i < sizeof chips / sizeof chips[0]; i++)
        if (!strcasecmp(c, chips[i].name)) return chips[i].major;
    return atoi(c);
}

static int is_chip(int sec, const char *prefix)
{
    return !strncasecmp(str(sec, "chip", ""), prefix, strlen(prefix));
}

/* A Bluetooth address "nap uap lap" as 12 hex digits (separators allowed); 0 when it is not one */
static int read_bdaddr(const char *s, uint32_t *lap, uint8_t *uap, uint16_t *nap)
{
    char hex[13];
    int n = 0;
    for (; s && *s; s++)
        if (isxdigit((unsigned char)*s)) { if (n == 12) return 0; hex[n++] = *s; }
        else if (*s != ':' && *s != '-' && *s != ' ') return 0;
    if (n != 12) return 0;
    hex[12] = 0;
    *lap = (uint32_t)strtoul(hex + 6, NULL, 16);
    hex[6] = 0; *uap = (uint8_t)strtoul(hex + 4, NULL, 16);
    hex[4] = 0; *nap = (uint16_t)strtoul(hex, NULL, 16);
    return 1;
}

/* The board's factory address "bdaddr"; a board without one gets an address made from its section name */
static void parse_bdaddr(int sec, uint32_t *lap, uint8_t *uap, uint16_t *nap)
{
    const char *p;
    uint32_t l = 0x1000;
    if (read_bdaddr(str(sec, "bdaddr", NULL), lap, uap, nap)) return;
    for (p = hw_section(sec); *p; p++) l = l * 31 + (unsigned char)*p;
    *lap = l & 0xFFFFFF; *uap = 0x5B; *nap = 0x0002;
}

/* Persistent store */

static te_store *store(te_board *b, int bit)
{
    return &b->ps[bit == TE_PS_I ? 0 : bit == TE_PS_F ? 1 : bit == TE_PS_R ? 2 : 3];
}

static te_pskey *find_in(te_store *s, uint16_t key)
{
    int i;
    for (i = 0; i < s->n; i++)
        if (s->keys[i].key == key) return &s->keys[i];
    return NULL;
}

te_pskey *te_ps_find(te_board *b, uint16_t key, int stores)
{
    static const int order[] = {TE_PS_T, TE_PS_I, TE_PS_F, TE_PS_R};
    int i;
    te_pskey *k;
    for (i = 0; i < 4; i++)
        if ((stores & order[i]) && (k = find_in(store(b, order[i]), key))) return k;
    return NULL;
}

static int put(te_store *s, uint16_t key, const uint16_t *data, int len)
{
    te_pskey *k = find_in(s, key);
    if (len < 0 || len > TE_PS_WORDS) return TE_FAIL;
    if (!k) {
        if (s->n == TE_PS_KEYS) return TE_FAIL;
        k = &s->keys[s->n++];
        k->key = key;
    }
    k->len = (uint16_t)len;
    memcpy(k->data, data, len * sizeof(uint16_t));
    return TE_OK;
}

int te_ps_write(te_board *b, uint16_t key, int stores, const uint16_t *data, int len)
{
    int bit, ok = (stores & (TE_PS_I | TE_PS_F | TE_PS_T)) != 0;
    for (bit = 1; bit <= 8; bit <<= 1)
        if ((stores & bit) && bit != TE_PS_R && put(store(b, bit), key, data, len) != TE_OK) ok = 0;
    return ok ? TE_OK : TE_FAIL;
}

void te_ps_clear(te_board *b, uint16_t key, int stores)
{
    int bit;
    te_pskey *k;
    for (bit = 1; bit <= 8; bit <<= 1) {
        te_store *s = store(b, bit);
        if (bit == TE_PS_R || !(stores & bit) || !(k = find_in(s, key))) continue;
        *k = s->keys[--s->n];
    }
}

void te_bdaddr(te_board *b, uint32_t *lap, uint8_t *uap, uint16_t *nap)
{
    te_pskey *k = te_ps_find(b, TE_PSKEY_BDADDR, 15);
    if (!k || k->len < 4) { *lap = 0; *uap = 0; *nap = 0; return; }
    *lap = ((uint32_t)(k->data[0] & 0xFF) << 16) | k->data[1];
    *uap = (uint8_t)k->data[2];
    *nap = k->data[3];
}

static void set_bdaddr(te_board *b, int stores, uint32_t lap, uint8_t uap, uint16_t nap)
{
    uint16_t d[4] = {(uint16_t)((lap >> 16) & 0xFF), (uint16_t)lap, uap, nap};
    te_ps_write(b, TE_PSKEY_BDADDR, stores, d, 4);
}

/* Boards */

int te_section(te_board *b)
{
    int sec;
    for (sec = 0; sec < hw_count(); sec++)
        if (!strcmp(hw_section(sec), b->section) && !strcmp(str(sec, "chip", ""), b->chip)
            && !strcmp(str(sec, "bdaddr", ""), b->bdaddr)) return sec;
    return -1;
}

/* The factory state: ROM defaults, and the factory store as the hardware file gives it
   ("bdaddr = nap:uap:lap", "ps = key word word ...; key word ..."). */
static void factory(te_board *b, int sec)
{
    const uint16_t *d;
    const char *p;
    long v[TE_PS_WORDS + 1];
    uint16_t w[TE_PS_WORDS];
    uint32_t lap; uint8_t uap; uint16_t nap;
    int i, n;
    for (d = romDefaults; *d; d += 2 + d[1]) put(store(b, TE_PS_R), d[0], d + 2, d[1]);
    parse_bdaddr(sec, &lap, &uap, &nap);
    set_bdaddr(b, TE_PS_F, lap, uap, nap);
    for (p = str(sec, "ps", NULL); p && *p; p = strchr(p, ';') ? strchr(p, ';') + 1 : NULL) {
        n = numbers(p, v, TE_PS_WORDS + 1);
        for (i = 1; i < n; i++) w[i - 1] = (uint16_t)v[i];
        if (n > 0) put(store(b, TE_PS_F), (uint16_t)v[0], w, n - 1);
    }
    b->refEp[0] = 2402; b->refEp[1] = 2480; b->refEp[2] = 127; b->refEp[3] = 0.5; b->refEp[4] = -110;
    b->refEp[5] = -30; b->refEp[6] = 10;
}

te_board *te_board_of(int sec)
{
    int i;
    te_board *b;
    for (i = 0; i < TE_MAX_BOARDS && boards[i]; i++)
        if (te_section(boards[i]) == sec) return boards[i];
    if (i == TE_MAX_BOARDS) return NULL;
    b = boards[i] = calloc(1, sizeof *b);
    b->mem = calloc(65536, sizeof(uint16_t));
    snprintf(b->section, sizeof b->section, "%s", hw_section(sec));
    snprintf(b->chip, sizeof b->chip, "%s", str(sec, "chip", ""));
    snprintf(b->bdaddr, sizeof b->bdaddr, "%s", str(sec, "bdaddr", ""));
    factory(b, sec);
    b->cold = 1;
    return b;
}

static void vm_queue(te_board *b, const uint16_t *msg)
{
    if (b->vmCount == TE_VM_QUEUE) return;
    memcpy(b->vmq[(b->vmHead + b->vmCount++) % TE_VM_QUEUE], msg, msg[0] * sizeof(uint16_t));
}

/* The board starts its firmware: after power-up or a cold reset (cold) the transient store is empty; the
   registers come from the PS, cap-sense pads are calibrated into PS when asked to, the VM application runs. */
static void boot(te_board *b, int sec, int cold)
{
    te_pskey *k;
    long pads[6] = {0};
    uint32_t lap; uint8_t uap; uint16_t nap;
    int i;
    if (cold) store(b, TE_PS_T)->n = 0;
    b->cold = 0;
    b->pioMap = b->pioDir = b->pio = 0;
    b->fmPower = b->fmTxPower = 0;
    b->vmCount = b->vmHead = 0;
    b->dut = b->scan = 0;
    b->fault = 0; b->faultRepeats = 0;
    memset(b->led, 0, sizeof b->led);
    memset(b->auxDac, 0, sizeof b->auxDac);
    memset(b->micBias, 0, sizeof b->micBias);
    k = te_ps_find(b, PSK_XTAL_FTRIM, 15);
    b->anaFtrim = k && k->len ? k->data[0] : 0;
    if ((k = te_ps_find(b, PSK_CAP_SENSE_CALIBRATE, 15)) && k->len && k->data[0]) {
        uint16_t cal[6];
        numbers(str(sec, "capsense", NULL), pads, 6);
        for (i = 0; i < 6; i++) cal[i] = (k->data[0] >> i & 1) ? (uint16_t)pads[i] : 0;
        te_ps_write(b, PSK_CAP_SENSE_PRELOAD, TE_PS_I, cal, 6);
    }
    /* The licence check application: exits 2 when the address is not the licensed one, 3 when the feature
       map (USR15 word 3) does not enable the second microphone, else 1. */
    b->vmStatus = b->vmExit = 0;
    if (!strcasecmp(str(sec, "vmapp", ""), "cvc")) {
        uint32_t llap; uint8_t luap; uint16_t lnap;
        te_bdaddr(b, &lap, &uap, &nap);
        k = te_ps_find(b, PSK_USR0 + 15, 15);
        b->vmStatus = 4;
        b->vmExit = !read_bdaddr(str(sec, "licence", NULL), &llap, &luap, &lnap) || llap != lap || luap != uap
                    || lnap != nap ? 2 : (k && k->len > 3 && (k->data[3] & 0x200)) ? 1 : 3;
    }
}

/* Handles */

te_handle *te_get(uint32_t h, int *sec)
{
    int i, s;
    te_handle *t = NULL;
    hw_load();
    for (i = 0; i < TE_MAX_HANDLES; i++)
        if (h && handles[i].id == h) t = &handles[i];
    if (!t) { lastError = 0; return NULL; }
    t->lastError = 0;
    s = te_section(t->board);
    if (s < 0 || !hw_int(s, "powered", 1)) {
        if (s >= 0) t->board->cold = 1;
        return NULL;
    }
    if (t->transport == TE_SPI ? (hw_int(s, "spi", -1) != t->spiPort || !hw_int(s, "spicable", 1))
                               : strcmp(str(s, "host", ""), t->port)) return NULL;
    if (t->transport == TE_SPI && air_blocked && air_blocked(t)) return NULL;
    if (t->board->cold) boot(t->board, s, 1);
    if (sec) *sec = s;
    return t;
}

static uint32_t open_on(int sec, int transport, const char *port, int spiPort, int keyed, const char *key)
{
    int i;
    te_handle *t;
    if (sec < 0 || !hw_get(sec, "chip") || !hw_int(sec, "powered", 1)) return 0;
    if (transport == TE_SPI && !hw_int(sec, "spicable", 1)) return 0;
    for (i = 0; i < TE_MAX_HANDLES && handles[i].id; i++) ;
    if (i == TE_MAX_HANDLES) return 0;
    t = &handles[i];
    memset(t, 0, sizeof *t);
    t->transport = transport;
    t->spiPort = spiPort;
    snprintf(t->port, sizeof t->port, "%s", port ? port : "");
    if (!(t->board = te_board_of(sec))) return 0;
    if (t->board->cold) boot(t->board, sec, 1);
    if (air_open ? !air_open(t, keyed, key) : keyed) {
        t->board = NULL;
        return 0;
    }
    t->id = nextHandle++;
    if (!nextHandle) nextHandle = 1;
    return t->id;
}

EXPORT uint32_t openTestEngine(int32_t transport, const char *port, int32_t rate, int32_t retryTimeout, int32_t usbTimeout)
{
    TE_LOCKED;
    (void)rate; (void)retryTimeout; (void)usbTimeout;
    if (!port || (transport != TE_BCSP && transport != TE_USB && transport != TE_H4 && transport != TE_H4DS
                  && transport != TE_H5) || hw_load() < 0) return 0;
    return open_on(hw_find("host", port), transport, port, -1, 0, NULL);
}

static int spi_board(int port, int position)
{
    int sec;
    for (sec = 0; sec < hw_count(); sec++)
        if (hw_int(sec, "spi", -1) == port && hw_int(sec, "position", 0) == position) return sec;
    return -1;
}

EXPORT uint32_t openTestEngineSpi(int32_t port, int32_t multiSpi, int32_t spiType)
{
    TE_LOCKED;
    (void)spiType;
    if (hw_load() < 0) return 0;
    return open_on(spi_board(port, multiSpi), TE_SPI, NULL, port, 0, NULL);
}

EXPORT uint32_t openTestEngineSpiUnlock(int32_t port, int32_t multiSpi, int32_t spiType, const char *unlockKey)
{
    TE_LOCKED;
    (void)spiType;
    if (hw_load() < 0) return 0;
    return open_on(spi_board(port, multiSpi), TE_SPI, NULL, port, 1, unlockKey);
}

EXPORT int32_t closeTestEngine(uint32_t h)
{
    int i;
    TE_LOCKED;
    if (!h) return TE_OK;
    for (i = 0; i < TE_MAX_HANDLES; i++)
        if (handles[i].id == h) {
            if (air_close) air_close(&handles[i]);
            memset(&handles[i], 0, sizeof handles[i]);
            return TE_OK;
        }
    return TE_FAIL;
}

EXPORT int32_t teGetVersion(char *version)
{
    strcpy(version, "TestEngine stand-in 1.0");
    return TE_OK;
}

EXPORT int32_t teGetAvailableSpiPorts(unsigned short *maxLen, char *ports, char *trans, unsigned short *count)
{
    return hw_spi_ports(maxLen, ports, trans, count) == 0 ? TE_OK : TE_FAIL;
}

EXPORT int32_t teGetLastError(uint32_t h)
{
    int i;
    TE_LOCKED;
    for (i = 0; i < TE_MAX_HANDLES; i++)
        if (h && handles[i].id == h) return handles[i].lastError;
    return lastError;
}

/* Declares the call's handle t (and its section sec), failing when it is not usable */
#define BOARD(h) int sec = -1; te_handle *t; TE_LOCKED; if (!(t = te_get(h, &sec))) return TE_FAIL; (void)sec
/* The chip lacks the command: the error teGetLastError reports as "VARID not supported" */
#define UNSUPPORTED_ON_CHIP() do { t->lastError = 1; return TE_FAIL; } while (0)
/* Commands that go over the host link only */
#define HOST_ONLY() do { if (t->transport == TE_SPI) return TE_UNSUPPORTED; } while (0)

EXPORT int32_t teGetChipDisplayName(uint32_t h, uint32_t maxLen, char *name)
{
    BOARD(h);
    if (!maxLen) return TE_FAIL;
    snprintf(name, maxLen, "%s", str(sec, "display", str(sec, "chip", "")));
    return TE_OK;
}

EXPORT int32_t teSupportsHq(uint32_t h, uint8_t *hq)
{
    BOARD(h);
    *hq = (uint8_t)hw_int(sec, "hq", 1);
    return TE_OK;
}

EXPORT int32_t teGetFaultDesc(uint32_t h, uint16_t fault, char *desc)
{
    BOARD(h);
    snprintf(desc, 128, "Fault 0x%04X raised by the firmware", fault);
    return TE_OK;
}

/* BCCMD: identity */

EXPORT int32_t bccmdGetChipVersion(uint32_t h, uint16_t *version)
{
    BOARD(h);
    *version = (uint16_t)hw_int(sec, "chipver", 9);
    return TE_OK;
}

EXPORT int32_t bccmdGetBuildId(uint32_t h, uint16_t *buildId)
{
    BOARD(h);
    *buildId = (uint16_t)hw_int(sec, "buildid", 1000);
    return TE_OK;
}

EXPORT int32_t bccmdGetChipAnaVer(uint32_t h, uint8_t *major, uint8_t *minor, uint8_t *anaVariant)
{
    BOARD(h);
    *major = (uint8_t)chip_major(sec);
    *minor = 0;
    *anaVariant = 0;
    return TE_OK;
}

EXPORT int32_t bccmdGetChipRevision(uint32_t h, uint16_t *revision)
{
    BOARD(h);
    *revision = (uint16_t)hw_int(sec, "chiprev", 0);
    return TE_OK;
}

EXPORT int32_t bccmdGetFirmwareCheckMask(uint32_t h, uint16_t *mask)
{
    BOARD(h);
    *mask = 0xFFFF;
    return TE_OK;
}

/* A checksum of the firmware: here of its build id */
EXPORT int32_t bccmdGetFirmwareCheck(uint32_t h, uint16_t *check)
{
    BOARD(h);
    *check = (uint16_t)(hw_int(sec, "buildid", 1000) * 40503u);
    return TE_OK;
}

EXPORT int32_t bccmdGetExternalClockPeriod(uint32_t h, uint16_t *period)
{
    BOARD(h);
    *period = (uint16_t)hw_int(sec, "extclock", 0);
    return TE_OK;
}

/* PIO: outputs read back as driven, inputs as the board's "pioin" lines */

static uint32_t pio_read(te_handle *t, int sec)
{
    te_board *b = t->board;
    return (b->pio & b->pioDir) | ((uint32_t)hw_int(sec, "pioin", 0) & ~b->pioDir);
}

EXPORT int32_t bccmdGetPio(uint32_t h, uint16_t *direction, uint16_t *value)
{
    BOARD(h);
    *direction = (uint16_t)t->board->pioDir;
    *value = (uint16_t)pio_read(t, sec);
    return TE_OK;
}

EXPORT int32_t bccmdSetPio(uint32_t h, uint16_t mask, uint16_t value)
{
    BOARD(h);
    t->board->pioDir |= mask;
    t->board->pio = (t->board->pio & ~(uint32_t)mask) | (value & mask);
    return TE_OK;
}

/* Lines 16-28 exist on chips with 32-bit PIO once mapped as PIOs */
static uint32_t pio32_lines(te_handle *t, int sec)
{
    return 0xFFFF | (hw_int(sec, "pio32", 0) ? t->board->pioMap : 0);
}

EXPORT int32_t bccmdMapPio32(uint32_t h, uint32_t mask, uint32_t pios, uint32_t *errLines)
{
    BOARD(h);
    if (!hw_int(sec, "pio32", 0)) UNSUPPORTED_ON_CHIP();
    *errLines = mask & ~0x1FFFFFFFu;
    t->board->pioMap = (t->board->pioMap & ~mask) | (mask & pios & 0x1FFF0000u);
    return TE_OK;
}

EXPORT int32_t bccmdSetPio32(uint32_t h, uint32_t mask, uint32_t direction, uint32_t value, uint32_t *errLines)
{
    uint32_t ok;
    BOARD(h);
    if (!hw_int(sec, "pio32", 0)) UNSUPPORTED_ON_CHIP();
    ok = mask & pio32_lines(t, sec);
    *errLines = mask & ~ok;
    t->board->pioDir = (t->board->pioDir & ~ok) | (direction & ok);
    t->board->pio = (t->board->pio & ~ok) | (value & ok);
    return TE_OK;
}

EXPORT int32_t bccmdGetPio32(uint32_t h, uint32_t *direction, uint32_t *value)
{
    BOARD(h);
    if (!hw_int(sec, "pio32", 0)) UNSUPPORTED_ON_CHIP();
    *direction = t->board->pioDir & pio32_lines(t, sec);
    *value = pio_read(t, sec) & pio32_lines(t, sec);
    return TE_OK;
}

/* Analogue: inputs "aio<n>" in mV, read by an 8-bit converter with a 1.8 V range; Vref "vref" mV */

EXPORT int32_t bccmdGetAio(uint32_t h, uint16_t aio, uint16_t *value, uint8_t *bits)
{
    char key[16];
    BOARD(h);
    snprintf(key, sizeof key, "aio%u", aio);
    *value = (uint16_t)(hw_int(sec, key, 0) * 255 / 1800);
    *bits = 8;
    return TE_OK;
}

EXPORT int32_t bccmdGetAdc(uint32_t h, uint16_t adc, uint16_t *value)
{
    uint8_t bits;
    return bccmdGetAio(h, adc, value, &bits);
}

EXPORT int32_t bccmdGetVrefAdc(uint32_t h, uint16_t *value, uint8_t *bits)
{
    BOARD(h);
    *value = (uint16_t)(hw_int(sec, "vref", 1250) * 1023 / 1800);
    *bits = 10;
    return TE_OK;
}

EXPORT int32_t bccmdGetVrefConstant(uint32_t h, uint16_t *milliVolts)
{
    BOARD(h);
    *milliVolts = (uint16_t)hw_int(sec, "vref", 1250);
    return TE_OK;
}

EXPORT int32_t bccmdBC5MMGetBatteryVoltage(uint32_t h, uint16_t *milliVolts)
{
    BOARD(h);
    if (!is_chip(sec, "BC5MM")) UNSUPPORTED_ON_CHIP();
    *milliVolts = (uint16_t)hw_int(sec, "battery", 3700);
    return TE_OK;
}

EXPORT int32_t bccmdSetAuxDac(uint32_t h, uint16_t enable, uint16_t level)
{
    BOARD(h);
    if (level > 255) return TE_FAIL;
    t->board->auxDac[0] = enable;
    t->board->auxDac[1] = level;
    return TE_OK;
}

/* LEDs: "leds" on the board (default 2) */

static int32_t set_led(uint32_t h, uint16_t led, uint16_t state)
{
    BOARD(h);
    if (led >= hw_int(sec, "leds", 2) || led >= 6) return TE_FAIL;
    t->board->led[led] = state;
    return TE_OK;
}

EXPORT int32_t bccmdLed0(uint32_t h, uint16_t state) { return set_led(h, 0, state); }
EXPORT int32_t bccmdLed1(uint32_t h, uint16_t state) { return set_led(h, 1, state); }
EXPORT int32_t bccmdLedEnable(uint32_t h, uint16_t led, uint16_t enable) { return set_led(h, led, enable); }

/* BC3 power supply commands */

static int32_t bc3(uint32_t h)
{
    BOARD(h);
    if (!is_chip(sec, "BC3")) UNSUPPORTED_ON_CHIP();
    return TE_OK;
}

EXPORT int32_t bccmdBc3PsuTrim(uint32_t h, uint16_t value) { (void)value; return bc3(h); }
EXPORT int32_t bccmdBc3BuckReg(uint32_t h, uint16_t value) { (void)value; return bc3(h); }
EXPORT int32_t bccmdBc3MicEn(uint32_t h, uint16_t value) { (void)value; return bc3(h); }
EXPORT int32_t bccmdBc3Led0(uint32_t h, uint16_t value) { return bc3(h) == TE_OK ? set_led(h, 0, value) : TE_FAIL; }
EXPORT int32_t bccmdBc3Led1(uint32_t h, uint16_t value) { return bc3(h) == TE_OK ? set_led(h, 1, value) : TE_FAIL; }

EXPORT int32_t bccmdDirectChargerPsuTrim(uint32_t h, uint16_t trim)
{
    BOARD(h);
    if (trim > 15) return TE_FAIL;
    t->board->chargerPsuTrim = trim;
    return TE_OK;
}

/* Mic bias: instance 1 only on boards with "micbias = 2" */
static int32_t mic_bias(uint32_t h, int instance, uint16_t enable, uint16_t voltage, uint16_t current, uint16_t lowPower)
{
    BOARD(h);
    if (instance >= hw_int(sec, "micbias", 1) || voltage > 15 || current > 15) return TE_FAIL;
    t->board->micBias[instance][0] = enable;
    t->board->micBias[instance][1] = voltage;
    t->board->micBias[instance][2] = current;
    t->board->micBias[instance][3] = lowPower;
    return TE_OK;
}

EXPORT int32_t bccmdSetMicBias(uint32_t h, uint16_t enable, uint16_t voltage, uint16_t current, uint16_t lowPower)
{
    return mic_bias(h, 0, enable, voltage, current, lowPower);
}

EXPORT int32_t bccmdSetMicBiasIf(uint32_t h, uint8_t instance, uint16_t enable, uint16_t lowPower)
{
    return mic_bias(h, instance, enable, 0, 0, lowPower);
}

EXPORT int32_t bccmdGetChargerTrims(uint32_t h, uint16_t *chgRef, uint16_t *hVref, uint16_t *rTrim, uint16_t *iTrim,
                                    uint16_t *iExt, uint16_t *iTerm, uint16_t *vFast, uint16_t *hyst)
{
    long v[8] = {0};
    BOARD(h);
    if (numbers(str(sec, "chargertrims", NULL), v, 8) != 8) UNSUPPORTED_ON_CHIP();
    *chgRef = (uint16_t)v[0]; *hVref = (uint16_t)v[1]; *rTrim = (uint16_t)v[2]; *iTrim = (uint16_t)v[3];
    *iExt = (uint16_t)v[4]; *iTerm = (uint16_t)v[5]; *vFast = (uint16_t)v[6]; *hyst = (uint16_t)v[7];
    return TE_OK;
}

EXPORT int32_t bccmdCapSenseRead(uint32_t h, uint16_t pads, uint16_t *values)
{
    long v[6] = {0};
    int i;
    BOARD(h);
    if (numbers(str(sec, "capsense", NULL), v, 6) != 6) UNSUPPORTED_ON_CHIP();
    for (i = 0; i < 6; i++) values[i] = (pads >> i & 1) ? (uint16_t)v[i] : 0;
    return TE_OK;
}

/* Modes, faults, clocks */

EXPORT int32_t bccmdEnableDeviceUnderTestMode(uint32_t h)
{
    BOARD(h);
    t->board->dut = 1;
    t->board->scan = 3;
    return TE_OK;
}

EXPORT int32_t bccmdEnableDeviceConnect(uint32_t h)
{
    BOARD(h);
    t->board->scan |= 2;
    return TE_OK;
}

EXPORT int32_t bccmdProvokeFault(uint32_t h, uint16_t fault)
{
    BOARD(h);
    t->board->faultRepeats = t->board->fault == fault ? t->board->faultRepeats + 1 : 1;
    t->board->fault = fault;
    t->board->faultTime = now_ms();
    return TE_OK;
}

EXPORT int32_t bccmdRouteClock(uint32_t h)
{
    BOARD(h);
    if (is_chip(sec, "BC7MM") || is_chip(sec, "GEMINI")) UNSUPPORTED_ON_CHIP();
    return TE_OK;
}

EXPORT int32_t bccmdSetMapScoPcm(uint32_t h, uint16_t enable)
{
    BOARD(h);
    (void)enable;
    return TE_OK;
}

/* Memory */

EXPORT int32_t bccmdMemorySet(uint32_t h, uint16_t address, uint16_t length, const uint16_t *data)
{
    BOARD(h);
    if ((uint32_t)address + length > 65536) return TE_FAIL;
    memcpy(t->board->mem + address, data, length * sizeof(uint16_t));
    return TE_OK;
}

EXPORT int32_t bccmdMemoryGet(uint32_t h, uint16_t address, uint16_t length, uint16_t *data)
{
    BOARD(h);
    if ((uint32_t)address + length > 65536) return TE_FAIL;
    memcpy(data, t->board->mem + address, length * sizeof(uint16_t));
    return TE_OK;
}

/* Crystal trim register (loaded from PS at boot) */

EXPORT int32_t bccmdGetAnaXtalFtrim(uint32_t h, uint16_t *trim)
{
    BOARD(h);
    *trim = t->board->anaFtrim;
    return TE_OK;
}

EXPORT int32_t bccmdSetAnaXtalFtrim(uint32_t h, uint16_t trim)
{
    BOARD(h);
    if (trim > 63) return TE_FAIL;
    t->board->anaFtrim = trim;
    return TE_OK;
}

/* Resets: the link stays open across them; air.c may refuse one (SPI lock) */

static int32_t reset(uint32_t h, int cold)
{
    BOARD(h);
    if (air_reset && !air_reset(t, cold)) return TE_FAIL;
    boot(t->board, sec, cold);
    return TE_OK;
}

EXPORT int32_t bccmdSetWarmReset(uint32_t h, uint32_t timeout) { (void)timeout; return reset(h, 0); }
EXPORT int32_t bccmdSetColdReset(uint32_t h, uint32_t timeout) { (void)timeout; return reset(h, 1); }

/* I2C: the device on the board's bus is "i2c = <7-bit address> <register bytes...>". The first octet written
   sets the register pointer, further ones are written from there; reads continue from the pointer.
   octets = address octet + data octets, 0 when nothing acknowledges the address. */
EXPORT int32_t bccmdI2CTransfer(uint32_t h, uint16_t address, uint16_t txOctets, uint16_t rxOctets, uint8_t restart,
                                uint8_t *data, uint16_t *octets)
{
    long dev[257];
    int n, i;
    BOARD(h);
    (void)restart;
    n = numbers(str(sec, "i2c", NULL), dev, 257);
    *octets = 0;
    if (n < 1 || dev[0] != address >> 1) return TE_OK;
    for (i = 0; i < txOctets; i++) {
        if (i == 0) t->board->i2cPtr = data[0];
        else if (t->board->i2cPtr < n - 1) t->board->i2cPtr++;
    }
    for (i = 0; i < rxOctets; i++)
        data[i] = (uint8_t)(t->board->i2cPtr + 1 + i < n ? dev[t->board->i2cPtr + 1 + i] : 0xFF);
    *octets = (uint16_t)(1 + txOctets + rxOctets);
    return TE_OK;
}

/* FM receiver and transmitter (BC5FM: receiver; BC7FM, BC7FMPur: both). A station on the air is
   "fmstation = <kHz> <RDS PI>". */

static int fm_chip(int sec, int tx)
{
    return is_chip(sec, "BC7FM") || (!tx && is_chip(sec, "BC5FM"));
}

static int fm_station(int sec, uint32_t freq, long *pi)
{
    long v[2] = {0, 0};
    int n = numbers(str(sec, "fmstation", NULL), v, 2);
    if (pi) *pi = v[1];
    return n > 0 && v[0] && labs(v[0] - (long)freq) < 100;
}

EXPORT int32_t bccmdBC5FMGetI2CState(uint32_t h, uint8_t *data, uint8_t *clock)
{
    BOARD(h);
    if (!is_chip(sec, "BC5FM")) UNSUPPORTED_ON_CHIP();
    *data = 1;
    *clock = 1;
    return TE_OK;
}

EXPORT int32_t bccmdFmSwitchPower(uint32_t h, uint16_t power)
{
    BOARD(h);
    if (!fm_chip(sec, 0)) UNSUPPORTED_ON_CHIP();
    t->board->fmPower = power != 0;
    return TE_OK;
}

/* Bit 0: powered, bit 1: tuned to a station */
EXPORT int32_t bccmdFmGetStatus(uint32_t h, uint8_t *status)
{
    BOARD(h);
    if (!fm_chip(sec, 0)) UNSUPPORTED_ON_CHIP();
    *status = (uint8_t)(t->board->fmPower ? 1 | (fm_station(sec, t->board->fmFreq, NULL) ? 8 : 0) : 0);
    return TE_OK;
}

EXPORT int32_t bccmdFmSetFreq(uint32_t h, uint32_t freqKhz)
{
    BOARD(h);
    if (!t->board->fmPower || freqKhz < 76000 || freqKhz > 108000) return TE_FAIL;
    t->board->fmFreq = freqKhz;
    return TE_OK;
}

EXPORT int32_t bccmdFmGetRssi(uint32_t h, int8_t *rssi)
{
    BOARD(h);
    if (!t->board->fmPower) return TE_FAIL;
    *rssi = (int8_t)(fm_station(sec, t->board->fmFreq, NULL) ? -45 : -105);
    return TE_OK;
}

EXPORT int32_t bccmdFmGetSnr(uint32_t h, int16_t *snr)
{
    BOARD(h);
    if (!t->board->fmPower) return TE_FAIL;
    *snr = (int16_t)(fm_station(sec, t->board->fmFreq, NULL) ? 30 : 0);
    return TE_OK;
}

EXPORT int32_t bccmdFmGetIfOffset(uint32_t h, int16_t *offset)
{
    long v = 0;
    BOARD(h);
    if (!t->board->fmPower) return TE_FAIL;
    numbers(str(sec, "fmstation", NULL), &v, 1);
    *offset = (int16_t)(fm_station(sec, t->board->fmFreq, NULL) ? v - (long)t->board->fmFreq : 0);
    return TE_OK;
}

EXPORT int32_t bccmdFmSetupAudio(uint32_t h, uint16_t source, uint16_t gain, uint16_t route)
{
    BOARD(h);
    (void)gain;
    if (!t->board->fmPower || source > 4 || route > 2) return TE_FAIL;
    return TE_OK;
}

EXPORT int32_t bccmdFmVerifyRDSPi(uint32_t h, uint16_t pi, uint32_t timeout, uint8_t *match)
{
    long station = 0;
    BOARD(h);
    (void)timeout;
    if (!t->board->fmPower) return TE_FAIL;
    *match = fm_station(sec, t->board->fmFreq, &station) && station == pi;
    return TE_OK;
}

EXPORT int32_t bccmdFmTxSwitchPower(uint32_t h, uint16_t power)
{
    BOARD(h);
    if (!fm_chip(sec, 1)) UNSUPPORTED_ON_CHIP();
    t->board->fmTxPower = power != 0;
    return TE_OK;
}

EXPORT int32_t bccmdFmTxSetFreq(uint32_t h, uint32_t freqKhz)
{
    BOARD(h);
    if (!t->board->fmTxPower || freqKhz < 76000 || freqKhz > 108000) return TE_FAIL;
    t->board->fmTxFreq = freqKhz;
    return TE_OK;
}

EXPORT int32_t bccmdFmTxSetPowerLevel(uint32_t h, int16_t level)
{
    BOARD(h);
    if (!t->board->fmTxPower || level < -30 || level > 10) return TE_FAIL;
    return TE_OK;
}

EXPORT int32_t bccmdFmTxSetupAudio(uint32_t h, uint16_t source, uint16_t gain)
{
    BOARD(h);
    (void)gain;
    if (!t->board->fmTxPower || source > 4) return TE_FAIL;
    return TE_OK;
}

EXPORT int32_t bccmdDisconnectAudio(uint32_t h)
{
    BOARD(h);
    return TE_OK;
}

/* Persistent store calls */

EXPORT int32_t psRead(uint32_t h, uint32_t key, uint16_t stores, uint16_t maxLen, uint16_t *data, uint16_t *length)
{
    te_pskey *k;
    BOARD(h);
    if (!(k = te_ps_find(t->board, (uint16_t)key, stores))) return TE_FAIL;
    memcpy(data, k->data, (k->len < maxLen ? k->len : maxLen) * sizeof(uint16_t));
    *length = k->len;
    return TE_OK;
}

EXPORT int32_t psWrite(uint32_t h, uint32_t key, uint16_t stores, uint16_t length, const uint16_t *data)
{
    BOARD(h);
    return te_ps_write(t->board, (uint16_t)key, stores, data, length);
}

EXPORT int32_t psWriteVerify(uint32_t h, uint32_t key, uint16_t stores, uint16_t length, const uint16_t *data)
{
    te_pskey *k;
    BOARD(h);
    if (te_ps_write(t->board, (uint16_t)key, stores, data, length) != TE_OK) return TE_FAIL;
    k = te_ps_find(t->board, (uint16_t)key, stores);
    return k && k->len == length && !memcmp(k->data, data, length * sizeof(uint16_t)) ? TE_OK : TE_FAIL;
}

EXPORT int32_t psClear(uint32_t h, uint32_t key, uint16_t stores)
{
    BOARD(h);
    te_ps_clear(t->board, (uint16_t)key, stores);
    return TE_OK;
}

EXPORT int32_t psClearAll(uint32_t h, uint16_t stores)
{
    int bit;
    BOARD(h);
    for (bit = 1; bit <= 8; bit <<= 1)
        if ((stores & bit) && bit != TE_PS_R) store(t->board, bit)->n = 0;
    return TE_OK;
}

/* The implementation store's keys become the factory settings */
EXPORT int32_t psFactorySet(uint32_t h)
{
    te_store *i;
    int n;
    BOARD(h);
    i = store(t->board, TE_PS_I);
    for (n = 0; n < i->n; n++) put(store(t->board, TE_PS_F), i->keys[n].key, i->keys[n].data, i->keys[n].len);
    i->n = 0;
    return TE_OK;
}

EXPORT int32_t psSize(uint32_t h, uint32_t key, uint16_t stores, uint16_t *size)
{
    te_pskey *k;
    BOARD(h);
    if (!(k = te_ps_find(t->board, (uint16_t)key, stores))) return TE_FAIL;
    *size = k->len;
    return TE_OK;
}

/* A .psr file: lines "&<hex key> = <hex word> ..." ("&<key> =" with no words deletes the key), blank lines and
   "#" comments. It is merged into the implementation store; a file with any other line is refused whole. */
EXPORT int32_t psMergeFromFile(uint32_t h, const char *fileName)
{
    char path[4096], line[1024], *p, *end;
    uint16_t keys[TE_PS_KEYS], lens[TE_PS_KEYS], words[TE_PS_KEYS][TE_PS_WORDS];
    int n = 0, i;
    FILE *f;
    BOARD(h);
    if (!fileName) return TE_FAIL;
    snprintf(path, sizeof path, "%s", fileName);
    hw_fix_path(path);
    if (!(f = fopen(path, "r"))) return TE_FAIL;
    while (fgets(line, sizeof line, f)) {
        for (p = line; isspace((unsigned char)*p); p++) ;
        if (!*p || *p == '#') continue;
        if (*p != '&' || n == TE_PS_KEYS) break;
        keys[n] = (uint16_t)strtoul(p + 1, &end, 16);
        for (p = end; isspace((unsigned char)*p); p++) ;
        if (end == line + 1 || *p++ != '=') break;
        for (lens[n] = 0; lens[n] < TE_PS_WORDS; lens[n]++) {
            unsigned long w = strtoul(p, &end, 16);
            if (end == p || w > 0xFFFF) break;
            words[n][lens[n]] = (uint16_t)w;
            p = end;
        }
        while (isspace((unsigned char)*p)) p++;
        if (*p) break;
        n++;
    }
    i = !feof(f);
    fclose(f);
    if (i) return TE_FAIL;
    for (i = 0; i < n; i++) {
        if (lens[i]) te_ps_write(t->board, keys[i], TE_PS_I, words[i], lens[i]);
        else te_ps_clear(t->board, keys[i], TE_PS_I);
    }
    return TE_OK;
}

EXPORT int32_t psReadBdAddr(uint32_t h, uint32_t *lap, uint8_t *uap, uint16_t *nap)
{
    BOARD(h);
    if (!te_ps_find(t->board, TE_PSKEY_BDADDR, 15)) return TE_FAIL;
    te_bdaddr(t->board, lap, uap, nap);
    return TE_OK;
}

EXPORT int32_t psWriteBdAddr(uint32_t h, uint32_t lap, uint8_t uap, uint16_t nap)
{
    BOARD(h);
    if (lap > 0xFFFFFF) return TE_FAIL;
    set_bdaddr(t->board, TE_PS_I, lap, uap, nap);
    return TE_OK;
}

/* One-word keys through the store precedence */
static int32_t read_word(uint32_t h, uint16_t key, uint16_t *value)
{
    te_pskey *k;
    BOARD(h);
    if (!(k = te_ps_find(t->board, key, 15)) || !k->len) return TE_FAIL;
    *value = k->data[0];
    return TE_OK;
}

static int32_t read_long(uint32_t h, uint16_t key, uint32_t *value)
{
    te_pskey *k;
    BOARD(h);
    if (!(k = te_ps_find(t->board, key, 15)) || k->len < 2) return TE_FAIL;
    *value = (uint32_t)k->data[0] << 16 | k->data[1];
    return TE_OK;
}

static int32_t write_word(uint32_t h, uint16_t key, uint16_t value)
{
    BOARD(h);
    return te_ps_write(t->board, key, TE_PS_I, &value, 1);
}

EXPORT int32_t psReadXtalFtrim(uint32_t h, uint16_t *trim) { return read_word(h, PSK_XTAL_FTRIM, trim); }
EXPORT int32_t psWriteXtalFtrim(uint32_t h, uint16_t trim) { return trim > 63 ? TE_FAIL : write_word(h, PSK_XTAL_FTRIM, trim); }
EXPORT int32_t psReadXtalOffset(uint32_t h, int16_t *offset) { return read_word(h, PSK_XTAL_OFFSET, (uint16_t *)offset); }
EXPORT int32_t psWriteXtalOffset(uint32_t h, int16_t offset) { return write_word(h, PSK_XTAL_OFFSET, (uint16_t)offset); }
EXPORT int32_t psReadHostInterface(uint32_t h, uint16_t *hostInterface) { return read_word(h, PSK_HOST_INTERFACE, hostInterface); }
EXPORT int32_t psReadPioProtectMask(uint32_t h, uint16_t *mask) { return read_word(h, PSK_PIO_PROTECT_MASK, mask); }
EXPORT int32_t psReadTxOffsetHalfMhz(uint32_t h, int16_t *offset) { return read_word(h, PSK_TX_OFFSET_HALF_MHZ, (uint16_t *)offset); }
EXPORT int32_t psReadRadiotestLoLvlTrimEnable(uint32_t h, uint16_t *enable) { return read_word(h, PSK_LO_LVL_TRIM_ENABLE, enable); }
EXPORT int32_t psReadModuleId(uint32_t h, uint32_t *moduleId) { return read_long(h, PSK_MODULE_ID, moduleId); }
EXPORT int32_t psReadRadiotestFirstTrimTime(uint32_t h, uint32_t *time) { return read_long(h, PSK_FIRST_TRIM_TIME, time); }
EXPORT int32_t psReadRadiotestSubsequentTrimTime(uint32_t h, uint32_t *time) { return read_long(h, PSK_SUBSEQUENT_TRIM_TIME, time); }

EXPORT int32_t psReadVmDisable(uint32_t h, uint8_t *disable)
{
    uint16_t v;
    int32_t r = read_word(h, PSK_VM_DISABLE, &v);
    if (r == TE_OK) *disable = (uint8_t)v;
    return r;
}

/* Power table: entries of three words (internal PA, external PA, power in dBm) */
EXPORT int32_t psReadPowerTable(uint32_t h, uint16_t maxEntries, int32_t *entries, uint8_t *intPa, uint8_t *extPa, int32_t *power)
{
    te_pskey *k;
    int i;
    BOARD(h);
    if (!(k = te_ps_find(t->board, PSK_POWER_TABLE, 15))) return TE_FAIL;
    for (i = 0; i < k->len / 3 && i < maxEntries; i++) {
        intPa[i] = (uint8_t)k->data[3 * i];
        extPa[i] = (uint8_t)k->data[3 * i + 1];
        power[i] = (int16_t)k->data[3 * i + 2];
    }
    *entries = i;
    return TE_OK;
}

/* User keys: USR<n> is key USR0 + n */
EXPORT int32_t psWriteUsrValue(uint32_t h, uint16_t index, uint16_t length, const uint16_t *data)
{
    BOARD(h);
    if (index > 49) return TE_FAIL;
    return te_ps_write(t->board, (uint16_t)(PSK_USR0 + index), TE_PS_I, data, length);
}

EXPORT int32_t psReadUsrValue(uint32_t h, uint16_t index, uint16_t maxLen, uint16_t *length, uint16_t *data)
{
    te_pskey *k;
    BOARD(h);
    if (index > 49 || !(k = te_ps_find(t->board, (uint16_t)(PSK_USR0 + index), 15))) return TE_FAIL;
    *length = k->len < maxLen ? k->len : maxLen;
    memcpy(data, k->data, *length * sizeof(uint16_t));
    return TE_OK;
}

/* VM: the board's application ("vmapp") receives the messages written: "loopback" sends each one back, "print"
   prints one line per word after the length, "var<n> = <value>"; others take them silently. Messages read
   are one character per word after the length word. */

EXPORT int32_t vmWrite(uint32_t h, const uint16_t *data)
{
    const char *app;
    uint16_t msg[TE_VM_WORDS + 1];
    char text[64];
    int i, n;
    BOARD(h);
    HOST_ONLY();
    if (!data[0] || data[0] > TE_VM_WORDS) return TE_FAIL;
    app = str(sec, "vmapp", "");
    if (!strcasecmp(app, "loopback")) vm_queue(t->board, data);
    else if (!strcasecmp(app, "print"))
        for (i = 1; i < data[0]; i++) {
            snprintf(text, sizeof text, "var%d = %u", i, data[i]);
            for (n = 0; text[n]; n++) msg[n + 1] = (uint8_t)text[n];
            msg[0] = (uint16_t)(n + 1);
            vm_queue(t->board, msg);
        }
    return TE_OK;
}

/* data[0] is the buffer's size on entry, the message's size on return; a message that does not fit stays */
EXPORT int32_t vmRead(uint32_t h, uint16_t *data, uint32_t timeout)
{
    uint16_t *msg;
    uint32_t start = now_ms();
    BOARD(h);
    HOST_ONLY();
    while (!t->board->vmCount) {
        if (now_ms() - start >= timeout) return TE_FAIL;
        te_unlock();
        usleep(20000);
        te_lock();
        if (!(t = te_get(h, NULL))) return TE_FAIL;
    }
    msg = t->board->vmq[t->board->vmHead];
    if (msg[0] <= data[0]) {
        memcpy(data, msg, msg[0] * sizeof(uint16_t));
        t->board->vmHead = (t->board->vmHead + 1) % TE_VM_QUEUE;
        t->board->vmCount--;
    }
    data[0] = msg[0];
    return TE_OK;
}

EXPORT int32_t bccmdGetVmStatus(uint32_t h, uint16_t *status, uint16_t *exitCode)
{
    BOARD(h);
    *status = t->board->vmStatus;
    *exitCode = t->board->vmExit;
    return TE_OK;
}

/* Reference endpoint ("refep = 1"): RSSI dBm = raw * gain + offset for raw 0..max within the calibrated
   frequencies; the PA level maps the calibrated power range onto levels 0..63. The calibration file holds
   "freq = lo hi", "rssi = max gain offset" and "pa = lo hi". */

static int refep(uint32_t h, te_handle **tp)
{
    int sec = -1;
    *tp = te_get(h, &sec);
    return *tp && hw_int(sec, "refep", 0);
}

EXPORT int32_t refEpLoadCalDataFile(uint32_t h, const char *fileName)
{
    char path[4096], line[256];
    double v[7];
    int got = 0;
    FILE *f;
    te_handle *t;
    TE_LOCKED;
    if (!refep(h, &t) || !fileName) return TE_FAIL;
    snprintf(path, sizeof path, "%s", fileName);
    hw_fix_path(path);
    if (!(f = fopen(path, "r"))) return TE_FAIL;
    while (fgets(line, sizeof line, f)) {
        if (sscanf(line, " freq = %lf %lf", &v[0], &v[1]) == 2) got |= 1;
        else if (sscanf(line, " rssi = %lf %lf %lf", &v[2], &v[3], &v[4]) == 3) got |= 2;
        else if (sscanf(line, " pa = %lf %lf", &v[5], &v[6]) == 2) got |= 4;
    }
    fclose(f);
    if (got != 7 || v[0] >= v[1] || v[5] >= v[6]) return TE_FAIL;
    memcpy(t->board->refEp, v, sizeof v);
    return TE_OK;
}

EXPORT int32_t refEpWriteCalDataFile(uint32_t h, const char *fileName)
{
    char path[4096];
    double *c;
    FILE *f;
    te_handle *t;
    TE_LOCKED;
    if (!refep(h, &t) || !fileName) return TE_FAIL;
    snprintf(path, sizeof path, "%s", fileName);
    hw_fix_path(path);
    if (!(f = fopen(path, "w"))) return TE_FAIL;
    c = t->board->refEp;
    fprintf(f, "freq = %g %g\nrssi = %g %g %g\npa = %g %g\n", c[0], c[1], c[2], c[3], c[4], c[5], c[6]);
    return fclose(f) ? TE_FAIL : TE_OK;
}

EXPORT int32_t refEpGetRssiDbm(uint32_t h, uint16_t freq, double raw, double *dBm)
{
    double *c;
    te_handle *t;
    TE_LOCKED;
    if (!refep(h, &t)) return TE_FAIL;
    c = t->board->refEp;
    if (freq < c[0] || freq > c[1] || raw < 0 || raw > c[2]) return TE_FAIL;
    *dBm = raw * c[3] + c[4];
    return TE_OK;
}

EXPORT int32_t refEpGetPaLevel(uint32_t h, uint16_t freq, double powerIn, uint16_t *intPa, double *powerOut)
{
    double *c;
    te_handle *t;
    TE_LOCKED;
    if (!refep(h, &t)) return TE_FAIL;
    c = t->board->refEp;
    if (freq < c[0] || freq > c[1] || powerIn < c[5] || powerIn > c[6]) return TE_FAIL;
    *intPa = (uint16_t)((powerIn - c[5]) * 63 / (c[6] - c[5]) + 0.5);
    *powerOut = c[5] + *intPa * (c[6] - c[5]) / 63;
    return TE_OK;
}

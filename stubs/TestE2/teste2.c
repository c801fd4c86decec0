/* Stand-in for the TestE2 library (EEPROM programming over SPI): simulates the I2C EEPROMs behind the boards of the
   simulated hardware file, one per SPI port and multi-SPI position; their words live while the process does. */
#include <pthread.h>
#include <stdarg.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include "../common/hw.h"

#define MAX_POSITIONS 16
#define MAX_STORES 64
#define PIO_DEFAULT 0xFF

enum { OP_FILL, OP_PROGRAM, OP_VERIFY, OP_DUMP };

/* The words of one board's EEPROM, found by the board's section name. */
typedef struct {
    char name[128];
    long kbit;
    unsigned short *words;
} eeprom;

typedef struct {
    int op;
    unsigned short value, mask;
    char file[4096];
} job;

static eeprom stores[MAX_STORES];
static int nstores;
static int opened, spiType, spiPort, spiPos;
static int pioSda = PIO_DEFAULT, pioScl = PIO_DEFAULT, pioWp = PIO_DEFAULT;
static unsigned short detected, failed;
static volatile int busy;
static int result;
static pthread_t worker;
static int started;
static job pending;
static char lastError[512] = "No error";

static int fail(int code, const char *format, ...)
{
    va_list args;
    va_start(args, format);
    vsnprintf(lastError, sizeof lastError, format, args);
    va_end(args);
    return code;
}

/* The section of the board at a multi-SPI position of the open port, or -1 when none answers there. */
static int board(int pos)
{
    int i;
    hw_load();
    for (i = 0; i < hw_count(); i++)
        if (hw_int(i, spiType == 1 ? "lpt" : "spi", -1) == spiPort && hw_int(i, "position", 0) == pos &&
            hw_int(i, "powered", 1) && hw_int(i, "spicable", 1))
            return i;
    return -1;
}

/* The EEPROM of board sec as reached over the selected I2C PIOs: 0, or the error code. */
static int reach(int sec, int write, eeprom **e)
{
    long kbit = hw_int(sec, "eeprom", 0), sda = hw_int(sec, "sda", 7), scl = hw_int(sec, "scl", 6);
    int i;
    if (sec < 0) return fail(-1, "No device answers at this multi-SPI position");
    if (kbit <= 0) return fail(10, "No EEPROM acknowledged on the I2C bus");
    if ((pioSda != PIO_DEFAULT && pioSda != sda) || (pioScl != PIO_DEFAULT && pioScl != scl))
        return fail(10, "No acknowledge from the EEPROM: it is wired to SDA PIO %ld, SCL PIO %ld", sda, scl);
    if (write && pioWp != PIO_DEFAULT && pioWp != hw_int(sec, "wp", 8))
        return fail(11, "EEPROM write protected: its WP line is not on PIO %d", pioWp);
    for (i = 0; i < nstores && strcmp(stores[i].name, hw_section(sec)) != 0; i++) ;
    if (i == MAX_STORES) return fail(10, "Too many EEPROMs");
    if (i == nstores) snprintf(stores[nstores++].name, sizeof stores[i].name, "%s", hw_section(sec));
    if (stores[i].kbit != kbit) {
        /* A new or exchanged part: erased. */
        free(stores[i].words);
        stores[i].words = malloc(kbit * 64 * sizeof(unsigned short));
        memset(stores[i].words, 0xFF, kbit * 64 * sizeof(unsigned short));
        stores[i].kbit = kbit;
    }
    *e = &stores[i];
    return 0;
}

/* Reads the (address, word) records of an .xpv file: "address word" lines, or "@address" followed by lines of
   consecutive words (the older format), all hex. Returns the count; -1 when the file cannot be read, -2 when it
   holds something else. */
static long records(const char *name, unsigned long **addrs, unsigned short **words)
{
    char path[4096], line[1024], *tok, *end;
    long n = 0, cap = 0;
    unsigned long at = 0, value, addr = 0;
    int block = 0, haveAddr = 0;
    FILE *f;
    *addrs = NULL;
    *words = NULL;
    snprintf(path, sizeof path, "%s", name);
    hw_fix_path(path);
    if ((f = fopen(path, "r")) == NULL) return -1;
    while (fgets(line, sizeof line, f)) {
        if ((tok = strchr(line, '#')) != NULL) *tok = 0;
        for (tok = strtok(line, " \t\r\n"); tok; tok = strtok(NULL, " \t\r\n")) {
            value = strtoul(*tok == '@' ? tok + 1 : tok, &end, 16);
            if (*end) {
                n = -2;
                break;
            }
            if (*tok == '@') {
                at = value;
                block = 1;
            } else if (!block && !haveAddr) {
                addr = value;
                haveAddr = 1;
            } else {
                if (n == cap) {
                    cap = cap ? cap * 2 : 256;
                    *addrs = realloc(*addrs, cap * sizeof **addrs);
                    *words = realloc(*words, cap * sizeof **words);
                }
                (*addrs)[n] = block ? at++ : addr;
                (*words)[n++] = (unsigned short)value;
                haveAddr = 0;
            }
        }
        if (n < 0) break;
        haveAddr = 0;
    }
    fclose(f);
    return n;
}

static int run(eeprom *e, const job *j)
{
    unsigned long *addrs, size = e->kbit * 64, a;
    unsigned short *words;
    long n, i;
    char path[4096];
    FILE *f;
    int code = 0;

    if (j->op == OP_FILL) {
        for (a = 0; a < size; a++) e->words[a] = j->value;
        return 0;
    }
    if (j->op == OP_DUMP) {
        snprintf(path, sizeof path, "%s", j->file);
        hw_fix_path(path);
        if ((f = fopen(path, "w")) == NULL) return fail(13, "Cannot write %s", path);
        for (a = 0; a < size; a++) fprintf(f, "%04lX %04X\n", a, e->words[a]);
        fclose(f);
        return 0;
    }
    if ((n = records(j->file, &addrs, &words)) < 0)
        code = fail(13, n == -1 ? "Cannot read %s" : "Not a word file: %s", j->file);
    for (i = 0; i < n && !code; i++) {
        if (addrs[i] >= size)
            code = fail(12, "Address 0x%04lX is beyond the %ld kbit EEPROM", addrs[i], e->kbit);
        else if (j->op == OP_PROGRAM)
            e->words[addrs[i]] = words[i];
        else if (e->words[addrs[i]] != words[i])
            code = fail(16, "Verify failed at 0x%04lX: read 0x%04X, file 0x%04X", addrs[i], e->words[addrs[i]], words[i]);
    }
    free(addrs);
    free(words);
    return code;
}

/* One operation on the open position, or on every position of the broadcast mask (0: those that answer). */
static int perform(const job *j, int broadcast)
{
    eeprom *e;
    int code, pos, first = 0;
    hw_lock();
    if (!broadcast) {
        code = reach(board(spiPos), j->op != OP_VERIFY && j->op != OP_DUMP, &e);
        if (!code) code = run(e, j);
        hw_unlock();
        return code;
    }
    detected = failed = 0;
    for (pos = 0; pos < MAX_POSITIONS; pos++)
        if (board(pos) >= 0) detected |= 1 << pos;
    for (pos = 0; pos < MAX_POSITIONS; pos++) {
        if (!(((j->mask ? j->mask : detected) >> pos) & 1)) continue;
        code = reach(board(pos), 1, &e);
        if (!code) code = run(e, j);
        if (code) {
            failed |= 1 << pos;
            if (!first) first = code;
        }
    }
    hw_unlock();
    if (!detected && !j->mask) return fail(-1, "No devices detected on the multi-SPI");
    if (failed)
        return fail(0x12, "Broadcast failed on devices 0x%04X (first error %d)", failed, first);
    return 0;
}

static void *background(void *arg)
{
    result = perform(&pending, arg != NULL);
    busy = 0;
    return NULL;
}

static void wait_idle(void)
{
    if (started) pthread_join(worker, NULL);
    started = 0;
}

/* Runs the job now (blocking), or starts it and returns 0 at once; te2IsBusy and te2GetResult then tell. */
static int start(int op, unsigned short value, unsigned short mask, const char *file, int blocking, int broadcast)
{
    job j;
    if (!opened) return fail(-1, "TestE2 is not open: call te2Open or te2OpenTrans first");
    if (busy) return fail(14, "Busy with a non-blocking operation");
    wait_idle();
    j.op = op;
    j.value = value;
    j.mask = mask;
    snprintf(j.file, sizeof j.file, "%s", file ? file : "");
    if (blocking) return perform(&j, broadcast);
    pending = j;
    busy = started = 1;
    pthread_create(&worker, NULL, background, broadcast ? (void *)1 : NULL);
    return 0;
}

int te2GetVersion(char *version)
{
    strcpy(version, "TestE2 stand-in 1.0");
    return 0;
}

int te2GetAvailableSpiPorts(unsigned short *maxLen, char *ports, char *trans, unsigned short *count)
{
    return hw_spi_ports(maxLen, ports, trans, count) == 0 ? 0 : -1;
}

int te2Close(void)
{
    wait_idle();
    opened = 0;
    pioSda = pioScl = pioWp = PIO_DEFAULT;
    return 0;
}

/* Opens the port; a position with no device opens too (nothing is probed), but a locked chip needs its key. */
static int open_port(int devType, int port, int devPos, const char *key, int keyed)
{
    int sec, code = 0;
    char number[16];
    const char *lock;
    te2Close();
    if (devPos < -1 || devPos >= MAX_POSITIONS) return fail(-1, "No multi-SPI position %d", devPos);
    hw_lock();
    spiType = devType;
    spiPort = port;
    spiPos = devPos < 0 ? 0 : devPos;
    sec = board(spiPos);
    lock = sec >= 0 ? hw_get(sec, "spikey") : NULL;
    sprintf(number, "%d", port);
    if (hw_find(devType == 1 ? "lpt" : "spi", number) < 0)
        code = fail(-1, "No %s SPI port %d", devType == 1 ? "LPT" : "USB", port);
    else if (keyed && (!key || strlen(key) < 16 || strlen(key) > 32 || strspn(key, "0123456789abcdefABCDEF") != strlen(key)))
        code = fail(-1, key ? "An SPI unlock key is 16 to 32 hex digits" : "No SPI unlock key given");
    else if (keyed && !lock)
        code = fail(-1, "The device at position %d is not SPI lockable", spiPos);
    else if (keyed && strcasecmp(key, lock) != 0)
        code = fail(-1, "Wrong SPI unlock key");
    else if (!keyed && sec >= 0 && hw_int(sec, "spilocked", 0))
        code = fail(-1, "The device is SPI locked: open it with its unlock key");
    hw_unlock();
    opened = code == 0;
    return code;
}

int te2Open(int devType, int port, short devPos)
{
    return open_port(devType, port, devPos, NULL, 0);
}

int te2OpenSpiUnlock(int devType, int port, short devPos, const char *key)
{
    return open_port(devType, port, devPos, key, 1);
}

/* Transport strings read "SPITRANS=USB SPIPORT=<n>" (or LPT). */
static int open_trans(const char *trans, const char *key, int keyed)
{
    const char *p = trans ? strstr(trans, "SPIPORT=") : NULL;
    if (!p || !strstr(trans, "SPITRANS=")) return fail(-1, "Not an SPI transport: %s", trans ? trans : "(null)");
    return open_port(strstr(trans, "SPITRANS=LPT") ? 1 : 2, atoi(p + 8), 0, key, keyed);
}

int te2OpenTrans(const char *trans)
{
    return open_trans(trans, NULL, 0);
}

int te2OpenSpiUnlockTrans(const char *trans, const char *key)
{
    return open_trans(trans, key, 1);
}

int te2Fill(unsigned short value, int blocking)
{
    return start(OP_FILL, value, 0, NULL, blocking, 0);
}

int te2FillBroad(unsigned short value, unsigned short mask, int blocking)
{
    return start(OP_FILL, value, mask, NULL, blocking, 1);
}

int te2Program(const char *file, int blocking)
{
    return start(OP_PROGRAM, 0, 0, file, blocking, 0);
}

int te2ProgramBroad(const char *file, unsigned short mask, int blocking)
{
    return start(OP_PROGRAM, 0, mask, file, blocking, 1);
}

int te2Verify(const char *file, int blocking)
{
    return start(OP_VERIFY, 0, 0, file, blocking, 0);
}

int te2Dump(const char *file, int blocking)
{
    return start(OP_DUMP, 0, 0, file, blocking, 0);
}

int te2IsBusy(void)
{
    return busy;
}

int te2GetResult(void)
{
    return result;
}

int te2GetDetectedDevices(unsigned short *mask)
{
    *mask = detected;
    return 0;
}

int te2GetFailedDevices(unsigned short *mask)
{
    *mask = failed;
    return 0;
}

/* Header words 0-3: "BC", size in kbit, address bytes, and a check word that makes the four sum to 0. */
int te2WriteBcHeader(void)
{
    eeprom *e;
    const char *family;
    int code, sec;
    if (!opened) return fail(-1, "TestE2 is not open: call te2Open or te2OpenTrans first");
    if (busy) return fail(14, "Busy with a non-blocking operation");
    hw_lock();
    sec = board(spiPos);
    family = sec >= 0 ? hw_get(sec, "family") : NULL;
    code = reach(sec, 1, &e);
    if (!code && family && strcasecmp(family, "BlueCore") != 0)
        code = fail(19, "A BlueCore header cannot be written for a %s chip", family);
    if (!code) {
        e->words[0] = 0x4243;
        e->words[1] = (unsigned short)e->kbit;
        e->words[2] = e->kbit > 16 ? 2 : 1;
        e->words[3] = (unsigned short)(0 - e->words[0] - e->words[1] - e->words[2]);
    }
    hw_unlock();
    return code;
}

int te2GetSize(unsigned short *size)
{
    eeprom *e;
    int code;
    if (!opened) return fail(-1, "TestE2 is not open: call te2Open or te2OpenTrans first");
    hw_lock();
    code = reach(board(spiPos), 0, &e);
    if (!code) *size = (unsigned short)e->kbit;
    hw_unlock();
    return code;
}

/* Parts up to 16 kbit take one address byte and put the block number in the device select bits. */
int te2GetInfo(unsigned short *devSelect, unsigned short *busWidth)
{
    unsigned short kbit = 0;
    int code = te2GetSize(&kbit);
    if (code) return code;
    *busWidth = kbit > 16 ? 2 : 1;
    *devSelect = kbit > 16 ? 0 : (unsigned short)(((kbit * 128 / 256) - 1) << 1);
    return 0;
}

const char *te2GetLastError(void)
{
    return lastError;
}

/* The PIOs the EEPROM's SDA, SCL and WP lines are driven on; 0xFF keeps the chip's own (the board's wiring). */
int te2SetI2cPios(unsigned char sda, unsigned char scl, unsigned char wp)
{
    pioSda = sda;
    pioScl = scl;
    pioWp = wp;
    return 0;
}

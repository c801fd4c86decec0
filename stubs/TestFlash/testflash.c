/* Stand-in for the TestFlash library (flash programming over SPI): simulates the flash (paged, SPI, SQIF) and the
   PS store of the boards of the simulated hardware file, one at a time (fl*), per device (flm*) or on a gang. */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <ctype.h>
#include <pthread.h>
#include <unistd.h>
#include <time.h>
#include <sys/stat.h>
#include "../common/hw.h"

/* Error codes: FLASH_ERROR_* per device, 4097.. for calls (flmGetLastError) */
#define E_DOWNLOAD 1
#define E_VERIFY 2
#define E_READBACK 5
#define E_STOP_XAP 7
#define E_ERASE 9
#define E_XAP 10
#define E_OPEN 4097
#define E_ALREADY_OPEN 4098
#define E_NOT_OPEN 4099
#define E_BUSY 4100
#define E_ARGUMENT 4101
#define E_NO_FILE 4102

#define MAX_OPEN 16
#define STEPS 20    /* a program takes STEPS x 50 ms */
#define MAX_WORDS (1 << 20)

static const char *kinds[3] = {"paged", "spi", "sqif"};
/* geometry of each flash kind: sectors, Mbits, manufacturer id, device id */
static const unsigned geometry[3][4] = {{16, 8, 0x0001, 0x22DA}, {256, 8, 0x00EF, 0x4014}, {512, 16, 0x00C2, 0x2015}};

typedef struct {
    unsigned short *w;
    int n;
    unsigned loader, stack;
    char lname[64], sname[64], family[32];
} image_t;

typedef struct {
    int sec;
    char name[128], family[32];
    int err;     /* 0 reachable, else the FLASH_ERROR it gives */
    int flash;   /* bit k: has flash kind k */
    int locked;
    char key[40];
} board_t;

typedef struct {
    int open, port, type, busy, progress, error, abort; /* busy: 1 blocking, 2 spawned */
    unsigned time;
} mdev_t;

typedef struct {
    int dev, port, pos, kind, err, done;
    int *progress;
    volatile int *abort;
} unit_t;

typedef struct {
    int n, legacy;
    unit_t u[32];
    image_t img;
} job_t;

static pthread_mutex_t mx;
static pthread_cond_t cv = PTHREAD_COND_INITIALIZER;
static pthread_mutex_t flash_mx = PTHREAD_MUTEX_INITIALIZER;
static pthread_once_t once = PTHREAD_ONCE_INIT;
static image_t loaded;             /* the program file last read, shared by fl* and flm* */
static mdev_t dev[32];
static int nopen, bits;
static __thread int mlast;
static struct {
    int open, port, type, busy, progress, err, abort, detected;
    unsigned time;
    unsigned short bits;
} leg;

static void init(void)
{
    pthread_mutexattr_t a;
    pthread_mutexattr_init(&a);
    pthread_mutexattr_settype(&a, PTHREAD_MUTEX_RECURSIVE);
    pthread_mutex_init(&mx, &a);
}

static void lock(void) { pthread_once(&once, init); pthread_mutex_lock(&mx); }
static void unlock(void) { pthread_mutex_unlock(&mx); }

static void sleep_ms(int ms)
{
    struct timespec t = {ms / 1000, (ms % 1000) * 1000000L};
    nanosleep(&t, NULL);
}

static unsigned now_ms(void)
{
    struct timespec t;
    clock_gettime(CLOCK_MONOTONIC, &t);
    return (unsigned)(t.tv_sec * 1000 + t.tv_nsec / 1000000);
}

/* ---- images: "key = value" header lines, "@address" (hex) lines and lines of 16-bit hex words ---- */

static void image_free(image_t *m)
{
    free(m->w);
    memset(m, 0, sizeof *m);
}

static void image_copy(image_t *to, const image_t *from)
{
    *to = *from;
    to->w = malloc(sizeof(unsigned short) * (from->n + 1));
    memcpy(to->w, from->w, sizeof(unsigned short) * from->n);
}

static void set_name(char *to, size_t size, const char *s, unsigned *id)
{
    char *end;
    unsigned long v = strtoul(s, &end, 0);
    if (id) *id = (unsigned)v;
    while (isspace((unsigned char)*end)) end++;
    snprintf(to, size, "%s", end);
}

static int image_read(const char *file, image_t *m)
{
    char line[1024], *s, *eq, *end;
    long addr = 0, cap = 0;
    FILE *f = fopen(file, "r");
    struct stat st;
    memset(m, 0, sizeof *m);
    if (!f || stat(file, &st) != 0 || !S_ISREG(st.st_mode)) {
        if (f) fclose(f);
        return -1;
    }
    while (fgets(line, sizeof line, f)) {
        if ((s = strchr(line, '#')) != NULL) *s = 0;
        for (s = line; isspace((unsigned char)*s); s++) ;
        if ((eq = strchr(s, '=')) != NULL) {
            char *v = eq + 1;
            while (eq > s && isspace((unsigned char)eq[-1])) eq--;
            *eq = 0;
            while (isspace((unsigned char)*v)) v++;
            v[strcspn(v, "\r\n")] = 0;
            if (!strcasecmp(s, "family")) set_name(m->family, sizeof m->family, v, NULL);
            else if (!strcasecmp(s, "loader")) set_name(m->lname, sizeof m->lname, v, &m->loader);
            else if (!strcasecmp(s, "stack")) set_name(m->sname, sizeof m->sname, v, &m->stack);
            continue;
        }
        if (*s == '@') {
            addr = strtol(s + 1, NULL, 16);
            continue;
        }
        for (;;) {
            unsigned long v = strtoul(s, &end, 16);
            if (end == s || addr < 0 || addr >= MAX_WORDS) break;
            if (addr >= cap) {
                long old = cap;
                cap = addr * 2 + 256;
                m->w = realloc(m->w, sizeof(unsigned short) * cap);
                while (old < cap) m->w[old++] = 0xFFFF;
            }
            m->w[addr++] = (unsigned short)v;
            if (addr > m->n) m->n = (int)addr;
            s = end;
        }
    }
    fclose(f);
    return 0;
}

static void image_write(const char *file, const image_t *m)
{
    int i;
    FILE *f = fopen(file, "w");
    if (!f) return;
    fprintf(f, "# flash contents\nfamily = %s\nloader = %u %s\nstack = %u %s\n@0\n", m->family, m->loader, m->lname,
            m->stack, m->sname);
    for (i = 0; i < m->n; i++) fprintf(f, "%04x%s", m->w[i], i % 16 == 15 || i == m->n - 1 ? "\n" : " ");
    fclose(f);
}

/* ---- the chips' flash, kept beside the hardware file in <file>.flash/<board>.<kind> ---- */

typedef struct {
    char key[4200];
    image_t img;
} chipflash_t;

static chipflash_t *chips;
static int nchips;

static void flash_file(char *out, size_t size, const char *board, int kind)
{
    char name[128];
    int i;
    for (i = 0; board[i] && i < 127; i++) name[i] = isalnum((unsigned char)board[i]) ? board[i] : '_';
    name[i] = 0;
    hw_lock();
    snprintf(out, size, "%s.flash/%s.%s", hw_path(), name, kinds[kind]);
    hw_unlock();
}

/* The flash of a chip; call with flash_mx held. */
static image_t *flash_of(const char *board, int kind)
{
    char key[4200];
    int i;
    flash_file(key, sizeof key, board, kind);
    for (i = 0; i < nchips; i++)
        if (!strcmp(chips[i].key, key)) return &chips[i].img;
    chips = realloc(chips, sizeof(chipflash_t) * (nchips + 1));
    strcpy(chips[nchips].key, key);
    if (image_read(key, &chips[nchips].img) != 0) memset(&chips[nchips].img, 0, sizeof(image_t));
    return &chips[nchips++].img;
}

static void flash_save(const char *board, int kind)
{
    char file[4200];
    flash_file(file, sizeof file, board, kind);
    *strrchr(file, '/') = 0;
    mkdir(file, 0777);
    flash_file(file, sizeof file, board, kind);
    image_write(file, flash_of(board, kind));
}

static void flash_erase(const char *board, int kind)
{
    pthread_mutex_lock(&flash_mx);
    image_free(flash_of(board, kind));
    flash_save(board, kind);
    pthread_mutex_unlock(&flash_mx);
}

/* 0 when the chip's flash holds the image */
static int flash_verify(const char *board, int kind, const image_t *img)
{
    int i, bad = 0;
    image_t *f;
    pthread_mutex_lock(&flash_mx);
    f = flash_of(board, kind);
    for (i = 0; i < img->n && !bad; i++) bad = (i < f->n ? f->w[i] : 0xFFFF) != img->w[i];
    pthread_mutex_unlock(&flash_mx);
    return bad ? E_VERIFY : 0;
}

/* ---- boards ---- */

/* The board at SPI port and gang position: the one whose "spi" is port, or whose "babel" range (a-b) holds the
   port (a babel map aliasing ports onto its USB-SPI device). -1 when there is none. */
static int board_at(int port, int pos, board_t *b)
{
    int i, found = -1;
    char want[16];
    const char *v;
    memset(b, 0, sizeof *b);
    if (port < 0) return -1;
    snprintf(want, sizeof want, "%d", port);
    hw_lock();
    hw_load();
    for (i = 0; i < hw_count() && found < 0; i++) {
        const char *babel = hw_get(i, "babel");
        int lo = -1, hi = -1;
        if (hw_int(i, "position", 0) != pos) continue;
        if (hw_get(i, "spi") && hw_int(i, "spi", -1) == port) found = i;
        else if (babel && sscanf(babel, "%d-%d", &lo, &hi) == 2 && port >= lo && port <= hi) found = i;
    }
    if (found >= 0) {
        b->sec = found;
        snprintf(b->name, sizeof b->name, "%s", hw_section(found));
        v = hw_get(found, "family");
        snprintf(b->family, sizeof b->family, "%s", v ? v : "BlueCore");
        v = hw_get(found, "flash");
        for (i = 0; i < 3 && v; i++)
            if (strstr(v, kinds[i])) b->flash |= 1 << i;
        b->err = !hw_int(found, "powered", 1) ? E_XAP : !hw_int(found, "spicable", 1) ? E_STOP_XAP : 0;
        b->locked = (int)hw_int(found, "spilocked", 0);
        v = hw_get(found, "spikey");
        snprintf(b->key, sizeof b->key, "%s", v ? v : "");
    }
    hw_unlock();
    return found < 0 ? -1 : 0;
}

static int default_type(const board_t *b)
{
    int k;
    for (k = 0; k < 3; k++)
        if (b->flash & (1 << k)) return k;
    return 0;
}

/* A key is well formed when it is 16 to 32 hex digits. */
static int key_ok(const char *key)
{
    int i;
    if (!key || strlen(key) < 16 || strlen(key) > 32) return 0;
    for (i = 0; key[i]; i++)
        if (!isxdigit((unsigned char)key[i])) return 0;
    return 1;
}

/* Whether the chip lets itself be opened: plainly when not locked, with a key when the key is its own. */
static int opens(const board_t *b, const char *key)
{
    if (b->err) return 0;
    if (!key) return !b->locked;
    return *b->key && !strcasecmp(b->key, key);
}

/* 0 or the FLASH_ERROR of an operation on flash kind (-1: on the processor) of the board at port/pos */
static int reach(int port, int pos, int kind, board_t *b)
{
    if (board_at(port, pos, b) != 0) return E_XAP;
    if (b->err) return b->err;
    return kind < 0 || b->flash & (1 << kind) ? 0 : E_READBACK;
}

static int parse_trans(const char *trans)
{
    const char *p;
    if (!trans || !strstr(trans, "SPITRANS=USB") || !(p = strstr(trans, "SPIPORT="))) return -1;
    return isdigit((unsigned char)p[8]) ? atoi(p + 8) : -1;
}

/* ---- programming: every 50 ms a slice of the image goes into each unit's chip; the hardware is re-read on
   every slice, so a board unplugged meanwhile fails ---- */

static void run_job(job_t *j)
{
    int s, i, done = 0;
    board_t b;
    for (i = 0; i < j->n; i++) {
        unit_t *u = &j->u[i];
        u->err = reach(u->port, u->pos, u->kind, &b);
        if (!u->err && *j->img.family && strcasecmp(j->img.family, b.family)) u->err = E_DOWNLOAD;
        if (!u->err && j->img.n > (int)geometry[u->kind][1] * 65536) u->err = E_DOWNLOAD;
        if (!u->err) {
            pthread_mutex_lock(&flash_mx);
            image_t *f = flash_of(b.name, u->kind);
            image_free(f);
            f->w = malloc(sizeof(unsigned short) * (j->img.n + 1));
            for (s = 0; s < j->img.n; s++) f->w[s] = 0xFFFF;
            f->n = j->img.n;
            pthread_mutex_unlock(&flash_mx);
        }
        u->done = u->err != 0;
        done += u->done;
    }
    for (s = 1; s <= STEPS && done < j->n; s++) {
        sleep_ms(50);
        for (i = 0; i < j->n; i++) {
            unit_t *u = &j->u[i];
            int from = j->img.n * (s - 1) / STEPS, to = j->img.n * s / STEPS;
            if (u->done) continue;
            if (*u->abort) u->err = E_DOWNLOAD;
            else if ((u->err = reach(u->port, u->pos, u->kind, &b)) == 0) {
                pthread_mutex_lock(&flash_mx);
                image_t *f = flash_of(b.name, u->kind);
                if (f->n >= to) memcpy(f->w + from, j->img.w + from, sizeof(unsigned short) * (to - from));
                if (s == STEPS) {
                    f->loader = j->img.loader;
                    f->stack = j->img.stack;
                    strcpy(f->lname, j->img.lname);
                    strcpy(f->sname, j->img.sname);
                    strcpy(f->family, j->img.family);
                }
                pthread_mutex_unlock(&flash_mx);
                *u->progress = s == STEPS ? 99 : s * 100 / STEPS;
            }
            if (u->err || s == STEPS) {
                u->done = 1;
                done++;
                if (board_at(u->port, u->pos, &b) == 0) {
                    pthread_mutex_lock(&flash_mx);
                    flash_save(b.name, u->kind);
                    pthread_mutex_unlock(&flash_mx);
                }
            }
        }
    }
}

/* Records the outcome of a job; returns 0 when every unit succeeded. */
static int finish_job(job_t *j, unsigned start)
{
    int i, failed = 0;
    lock();
    for (i = 0; i < j->n; i++) {
        unit_t *u = &j->u[i];
        failed |= u->err != 0;
        if (j->legacy) {
            leg.bits = (unsigned short)(u->err ? leg.bits | (1 << u->pos) : leg.bits & ~(1 << u->pos));
            if (u->err) leg.err = u->err;
        } else {
            mdev_t *d = &dev[u->dev];
            d->error = u->err;
            bits = u->err ? bits | (1u << u->dev) : bits & ~(1u << u->dev);
            d->time = now_ms() - start;
            d->busy = 0;
            d->abort = 0;
        }
        *u->progress = 100;
    }
    if (j->legacy) {
        if (!failed) leg.err = 0;
        leg.time = now_ms() - start;
        leg.busy = 0;
        leg.abort = 0;
    }
    pthread_cond_broadcast(&cv);
    unlock();
    image_free(&j->img);
    return failed;
}

static void *spawned(void *p)
{
    unsigned start = now_ms();
    run_job(p);
    finish_job(p, start);
    free(p);
    return NULL;
}

static int start_job(job_t *j, int spawn)
{
    pthread_t t;
    unsigned start = now_ms();
    image_copy(&j->img, &loaded);
    if (spawn) {
        job_t *c = malloc(sizeof *c);
        *c = *j;
        pthread_create(&t, NULL, spawned, c);
        pthread_detach(t);
        return 0;
    }
    unlock();
    run_job(j);
    return finish_job(j, start);
}

/* ---- version, ports, files ---- */

int flGetVersion(char *version)
{
    strcpy(version, "TestFlash stand-in 1.0");
    return 0;
}

int flGetAvailableSpiPorts(unsigned short *maxLen, char *ports, char *trans, unsigned short *count)
{
    return hw_spi_ports(maxLen, ports, trans, count) == 0 ? 0 : -1;
}

/* Reads a program file; a bare name is looked for with .xpv, then .xuv. */
static int read_program(const char *file)
{
    char path[4096];
    const char *ext[3] = {"", ".xpv", ".xuv"};
    image_t m;
    int i;
    if (!file || !*file) return -1;
    for (i = 0; i < 3; i++) {
        snprintf(path, sizeof path - 8, "%s", file);
        hw_fix_path(path);
        if (i && strrchr(path, '.') > strrchr(path, '/')) break;
        strcat(path, ext[i]);
        if (image_read(path, &m) == 0 && m.n > 0) {
            lock();
            image_free(&loaded);
            loaded = m;
            unlock();
            return 0;
        }
        image_free(&m);
    }
    return -1;
}

static int copy_ids(const image_t *m, unsigned *lid, char *lname, unsigned *sid, char *sname, unsigned short max)
{
    if (!lid || !sid || !lname || !sname || !max) return -1;
    *lid = m->loader;
    *sid = m->stack;
    snprintf(lname, max, "%s", m->lname);
    snprintf(sname, max, "%s", m->sname);
    return 0;
}

static int chip_ids(int port, int pos, int kind, unsigned *lid, char *lname, unsigned *sid, char *sname,
                    unsigned short max)
{
    board_t b;
    int r;
    if (reach(port, pos, kind, &b)) return -1;
    pthread_mutex_lock(&flash_mx);
    r = copy_ids(flash_of(b.name, kind), lid, lname, sid, sname, max);
    pthread_mutex_unlock(&flash_mx);
    return r;
}

static int chip_info(int port, int pos, int kind, unsigned short *sectors, unsigned short *mbits, unsigned *man,
                     unsigned *id)
{
    board_t b;
    if (reach(port, pos, kind, &b)) return -1;
    *sectors = (unsigned short)geometry[kind][0];
    *mbits = (unsigned short)geometry[kind][1];
    *man = geometry[kind][2];
    *id = geometry[kind][3];
    return 0;
}

/* ---- the legacy API: one SPI port, every board detected on it (gang positions 0..15) ---- */

static int detect(int port)
{
    board_t b;
    int p, mask = 0;
    for (p = 0; p < 16; p++)
        if (board_at(port, p, &b) == 0 && !b.err) mask |= 1 << p;
    return mask;
}

static int leg_open(int port, int transport, const char *key, int unlocking)
{
    board_t b;
    int p, mask, ok = 1, type = 0;
    lock();
    if (leg.open) {
        leg.err = E_ALREADY_OPEN;
        unlock();
        return -1;
    }
    mask = transport == 2 ? detect(port) : 0;
    if (unlocking && !key_ok(key)) ok = 0;
    for (p = 15; p >= 0; p--)
        if (mask & (1 << p)) {
            board_at(port, p, &b);
            ok &= opens(&b, key);
            type = default_type(&b);
        }
    leg.err = ok && mask ? 0 : E_OPEN;
    if (!leg.err) {
        leg.open = 1;
        leg.port = port;
        leg.type = type;
    }
    unlock();
    return leg.err ? -1 : 0;
}

int flInit(int port, int xtal, int delays, int transport)
{
    return leg_open(port, transport, NULL, 0);
}

int flInitSpiUnlock(int port, int xtal, int delays, int transport, const char *key)
{
    return leg_open(port, transport, key, 1);
}

int flInitTrans(const char *trans, int xtal, int delays)
{
    return leg_open(parse_trans(trans), 2, NULL, 0);
}

int flInitSpiUnlockTrans(const char *trans, int xtal, int delays, const char *key)
{
    return leg_open(parse_trans(trans), 2, key, 1);
}

void flClose(void)
{
    lock();
    if (leg.busy) leg.abort = 1;
    while (leg.busy) pthread_cond_wait(&cv, &mx);
    leg.open = 0;
    unlock();
}

/* With the lock held: 0 when a legacy I/O call may go on. */
static int leg_ready(void)
{
    leg.err = !leg.open ? E_NOT_OPEN : leg.busy ? E_BUSY : 0;
    return leg.err ? -1 : 0;
}

/* Runs op on every detected position: 0, or the error of the last position that failed. */
static int leg_each(int op)
{
    board_t b;
    int p, e, err = 0, mask;
    if (leg_ready()) return -1;
    mask = leg.detected = detect(leg.port);
    if (!mask) err = E_XAP;
    for (p = 0; p < 16; p++) {
        if (!(mask & (1 << p))) continue;
        e = reach(leg.port, p, op == 'x' ? -1 : leg.type, &b);
        if (!e && op == 'e') flash_erase(b.name, leg.type);
        if (!e && op == 'v') e = flash_verify(b.name, leg.type, &loaded);
        if (e) err = e;
        leg.bits = (unsigned short)(e ? leg.bits | (1 << p) : leg.bits & ~(1 << p));
    }
    return leg.err = err;
}

int flErase(void)
{
    int r;
    lock();
    r = leg_each('e');
    unlock();
    return r ? -1 : 0;
}

int flSetFlashType(unsigned char type)
{
    int r;
    lock();
    r = leg_ready();
    if (!r && type > 2) leg.err = E_ARGUMENT, r = -1;
    if (!r) leg.type = type;
    unlock();
    return r;
}

int flReadProgramFiles(const char *file)
{
    int r = read_program(file);
    lock();
    leg.err = r ? E_NO_FILE : 0;
    unlock();
    return r;
}

static int leg_program(unsigned short mask, int spawn)
{
    job_t j;
    int p;
    memset(&j, 0, sizeof j);
    lock();
    if (leg_ready() || (!loaded.n && (leg.err = E_NO_FILE))) {
        unlock();
        return -1;
    }
    leg.detected = detect(leg.port);
    if (!mask) mask = (unsigned short)leg.detected;
    j.legacy = 1;
    for (p = 0; p < 16; p++)
        if (mask & (1 << p)) {
            unit_t *u = &j.u[j.n++];
            u->port = leg.port;
            u->pos = p;
            u->kind = leg.type;
            u->progress = &leg.progress;
            u->abort = &leg.abort;
        }
    if (!j.n) {
        leg.err = E_XAP;
        unlock();
        return -1;
    }
    leg.busy = 1;
    leg.progress = 0;
    if (start_job(&j, spawn) && !spawn) return -1;
    if (spawn) unlock();
    return 0;
}

int flProgramBlock(void) { return leg_program(0, 0); }
int flProgramSpawn(void) { return leg_program(0, 1); }
int flGangProgramBlock(unsigned short mask, int a, int b, int c) { return leg_program(mask, 0); }
int flGangProgramSpawn(unsigned short mask, int a, int b, int c) { return leg_program(mask, 1); }

int flGetProgress(void)
{
    int r;
    lock();
    r = leg.busy ? leg.progress : 100;
    unlock();
    return r;
}

int flGetLastError(void) { return leg.err; }
unsigned flGetDownloadTime(void) { return leg.time; }
unsigned short flGetBitErrorField(void) { return leg.bits; }
unsigned short flGetDetectedDevices(void) { return (unsigned short)leg.detected; }

int flVerify(void)
{
    int r;
    lock();
    r = !loaded.n ? (leg.err = E_NO_FILE, -1) : leg_each('v');
    unlock();
    return r;
}

static int leg_processor(void)
{
    int r;
    lock();
    r = leg_each('x');
    unlock();
    return r ? -1 : 0;
}

int flResetAndStart(void) { return leg_processor(); }
int flStopProcessor(void) { return leg_processor(); }

static int lowest(int mask)
{
    int p = 0;
    while (p < 15 && !(mask & (1 << p))) p++;
    return p;
}

int flGetFirmwareIds(unsigned char source, unsigned *lid, char *lname, unsigned *sid, char *sname, unsigned short max)
{
    int r;
    lock();
    r = leg_ready();
    if (!r && source) r = loaded.n ? copy_ids(&loaded, lid, lname, sid, sname, max) : -1;
    else if (!r) r = chip_ids(leg.port, lowest(detect(leg.port)), leg.type, lid, lname, sid, sname, max);
    unlock();
    return r;
}

int flGetFlashInfo(unsigned short *sectors, unsigned short *mbits, unsigned *man, unsigned *id)
{
    int r;
    lock();
    r = leg_ready();
    if (!r) r = chip_info(leg.port, lowest(detect(leg.port)), leg.type, sectors, mbits, man, id);
    unlock();
    return r;
}

/* ---- the multi-device API: device n is SPI port n (position 0), at most 16 open at once ---- */

static int fail(int code)
{
    mlast = code;
    return -1;
}

static int mopen(unsigned mask, int port, int transport, const char *key, int unlocking)
{
    board_t b;
    int n, r = 0;
    lock();
    mlast = 0;
    if (!mask || (unlocking && !key_ok(key))) r = fail(E_ARGUMENT);
    for (n = 0; n < 32 && !r; n++)
        if ((mask & (1u << n)) && dev[n].open) r = fail(E_ALREADY_OPEN);
    for (n = 0; n < 32 && !r; n++) {
        int p = port < 0 ? n : port;
        if (!(mask & (1u << n)) || r) continue;
        if (nopen < MAX_OPEN && transport == 2 && board_at(p, 0, &b) == 0 && opens(&b, key)) {
            memset(&dev[n], 0, sizeof(mdev_t));
            dev[n].open = 1;
            dev[n].port = p;
            dev[n].type = default_type(&b);
            nopen++;
            bits &= ~(1u << n);
        } else {
            dev[n].error = E_OPEN;
            bits |= 1u << n;
        }
    }
    for (n = 0; n < 32 && !r; n++)
        if ((mask & (1u << n)) && !dev[n].open) r = -2;
    unlock();
    return r;
}

int flmOpen(unsigned mask, int xtal, int transport) { return mopen(mask, -1, transport, NULL, 0); }

int flmOpenSpiUnlock(unsigned mask, int xtal, int transport, const char *key)
{
    return mopen(mask, -1, transport, key, 1);
}

int flmOpenTrans(unsigned mask, const char *trans, int xtal)
{
    return parse_trans(trans) < 0 ? fail(E_ARGUMENT) : mopen(mask, parse_trans(trans), 2, NULL, 0);
}

int flmOpenSpiUnlockTrans(unsigned mask, const char *trans, int xtal, const char *key)
{
    return parse_trans(trans) < 0 ? fail(E_ARGUMENT) : mopen(mask, parse_trans(trans), 2, key, 1);
}

/* The device form of a transport string (no longer than it) and its device number */
int flmConvertSpiPort(const char *trans, char *out, unsigned *devno)
{
    int port = parse_trans(trans);
    if (port < 0 || port > 31) return fail(E_ARGUMENT);
    sprintf(out, "SPITRANS=USB SPIPORT=%d", port);
    *devno = (unsigned)port;
    return mlast = 0;
}

void flmClose(unsigned mask)
{
    int n;
    lock();
    for (n = 0; n < 32; n++) {
        if (!(mask & (1u << n)) || !dev[n].open) continue;
        if (dev[n].busy == 2) dev[n].abort = 1;
        while (dev[n].busy) pthread_cond_wait(&cv, &mx);
        if (dev[n].open) nopen--;
        dev[n].open = 0;
    }
    unlock();
}

/* With the lock held: 0 when every device of the mask is open and free, waiting out blocking programs. */
static int ready(unsigned mask, int spawn)
{
    int n, again = 1;
    mlast = 0;
    if (!mask) return fail(E_ARGUMENT);
    while (again) {
        again = 0;
        for (n = 0; n < 32; n++) {
            if (!(mask & (1u << n))) continue;
            if (!dev[n].open) return fail(E_NOT_OPEN);
            if (dev[n].busy == 2 || (spawn && dev[n].busy)) return fail(E_BUSY);
            again |= dev[n].busy;
        }
        if (again) pthread_cond_wait(&cv, &mx);
    }
    return 0;
}

/* Runs a short operation on each device of the mask: -2 when one fails (its device error). */
static int each(unsigned mask, int op)
{
    board_t b;
    int n, e, r;
    lock();
    r = ready(mask, 0);
    if (!r && op == 'v' && !loaded.n) r = fail(E_NO_FILE);
    for (n = 0; n < 32 && !r; n++) {
        if (!(mask & (1u << n))) continue;
        e = reach(dev[n].port, 0, op == 'x' ? -1 : dev[n].type, &b);
        if (!e && op == 'e') flash_erase(b.name, dev[n].type);
        if (!e && op == 'v') e = flash_verify(b.name, dev[n].type, &loaded);
        dev[n].error = e;
        bits = e ? bits | (1u << n) : bits & ~(1u << n);
    }
    for (n = 0; n < 32 && !r; n++)
        if ((mask & (1u << n)) && dev[n].error) r = -2;
    unlock();
    return r;
}

int flmEraseBlock(unsigned mask) { return each(mask, 'e'); }
int flmVerifyBlock(unsigned mask, int a) { return each(mask, 'v'); }
int flmResetAndStart(unsigned mask) { return each(mask, 'x'); }
int flmStopProcessor(unsigned mask) { return each(mask, 'x'); }

int flmSetFlashType(unsigned mask, unsigned char type)
{
    int n, r;
    lock();
    r = ready(mask, 0);
    if (!r && type > 2) r = fail(E_ARGUMENT);
    for (n = 0; n < 32 && !r; n++)
        if (mask & (1u << n)) dev[n].type = type;
    unlock();
    return r;
}

int flmReadProgramFiles(const char *file)
{
    return read_program(file) ? fail(E_NO_FILE) : (mlast = 0);
}

static int mprogram(unsigned mask, int spawn)
{
    job_t j;
    int n;
    memset(&j, 0, sizeof j);
    lock();
    if (ready(mask, spawn) || (!loaded.n && fail(E_NO_FILE))) {
        unlock();
        return -1;
    }
    for (n = 0; n < 32; n++)
        if (mask & (1u << n)) {
            unit_t *u = &j.u[j.n++];
            u->dev = n;
            dev[n].busy = spawn ? 2 : 1;
            dev[n].progress = 0;
            u->port = dev[n].port;
            u->kind = dev[n].type;
            u->progress = &dev[n].progress;
            u->abort = &dev[n].abort;
        }
    if (start_job(&j, spawn) && !spawn) return -2;
    if (spawn) unlock();
    return 0;
}

int flmProgramBlock(unsigned mask, int a, int b, int c) { return mprogram(mask, 0); }
int flmProgramSpawn(unsigned mask, int a, int b, int c) { return mprogram(mask, 1); }

int flmGetLastError(void) { return mlast; }
int flmGetBitErrorField(void) { return bits; }

int flmGetDeviceError(int n) { return n >= 0 && n < 32 ? dev[n].error : -1; }

int flmGetDeviceProgress(int n)
{
    int r;
    lock();
    r = n < 0 || n > 31 || !dev[n].busy ? 100 : dev[n].progress;
    unlock();
    return r;
}

unsigned flmGetDeviceDownloadTime(int n) { return n >= 0 && n < 32 ? dev[n].time : 0; }

int flmGetDeviceFirmwareIds(int n, unsigned *lid, char *lname, unsigned *sid, char *sname, unsigned short max)
{
    int r;
    lock();
    r = n < 0 || n > 31 ? fail(E_ARGUMENT) : ready(1u << n, 0);
    if (!r && chip_ids(dev[n].port, 0, dev[n].type, lid, lname, sid, sname, max)) r = -2;
    unlock();
    return r;
}

int flmGetFileFirmwareIds(unsigned *lid, char *lname, unsigned *sid, char *sname, unsigned short max)
{
    int r;
    lock();
    r = loaded.n ? copy_ids(&loaded, lid, lname, sid, sname, max) : fail(E_NO_FILE);
    unlock();
    return r;
}

int flmGetDeviceFlashInfo(int n, unsigned short *sectors, unsigned short *mbits, unsigned *man, unsigned *id)
{
    int r;
    lock();
    r = n < 0 || n > 31 ? fail(E_ARGUMENT) : ready(1u << n, 0);
    if (!r && chip_info(dev[n].port, 0, dev[n].type, sectors, mbits, man, id)) r = -2;
    unlock();
    return r;
}

/* ---- the PS store of a BlueCore chip: stores I, F, R, T (bits 1, 2, 4, 8), searched in that order. F holds
   the board's "bdaddr" (12 hex digits) at first; keys outside the board's "pskeys" list are refused ---- */

typedef struct {
    char board[128];
    int store;
    unsigned short key, len, w[64];
} pskey_t;

static pskey_t *ps;
static int nps, ps_port = -1;
static unsigned short stores = 0xF;

static pskey_t *ps_find(const char *board, int store, unsigned short key, int create)
{
    int i;
    for (i = 0; i < nps; i++)
        if (ps[i].store == store && ps[i].key == key && !strcmp(ps[i].board, board)) return &ps[i];
    if (!create) return NULL;
    ps = realloc(ps, sizeof(pskey_t) * (nps + 1));
    memset(&ps[nps], 0, sizeof(pskey_t));
    snprintf(ps[nps].board, sizeof ps[nps].board, "%s", board);
    ps[nps].store = store;
    ps[nps].key = key;
    return &ps[nps++];
}

/* The chip on the PS port when it answers, with its factory BDADDR in place; also whether it knows key. */
static int ps_chip(board_t *b, unsigned short key, int *known)
{
    const char *v;
    if (ps_port < 0 || board_at(ps_port, 0, b) || b->err || strcasecmp(b->family, "BlueCore")) return -1;
    hw_lock();
    v = hw_get(b->sec, "bdaddr");
    if (v && strlen(v) == 12 && !ps_find(b->name, 2, 1, 0)) {
        pskey_t *k = ps_find(b->name, 2, 1, 1);
        unsigned long long a = strtoull(v, NULL, 16);
        k->len = 4;
        k->w[0] = (unsigned short)((a >> 16) & 0xFF);   /* LAP high, LAP low, UAP, NAP */
        k->w[1] = (unsigned short)(a & 0xFFFF);
        k->w[2] = (unsigned short)((a >> 24) & 0xFF);
        k->w[3] = (unsigned short)(a >> 32);
    }
    if (known && (v = hw_get(b->sec, "pskeys")) != NULL) {
        char *end;
        for (*known = 0; *v; v = end) {
            unsigned long k = strtoul(v, &end, 0);
            if (end == v) end++;
            else if (k == key) *known = 1;
        }
    } else if (known) {
        *known = 1;
    }
    hw_unlock();
    return 0;
}

int open_ps(int port, int mode)
{
    board_t b;
    int r;
    lock();
    ps_port = port;
    r = ps_chip(&b, 0, NULL) == 0;
    if (!r) ps_port = -1;
    unlock();
    return r;
}

int close_ps(void)
{
    int r;
    lock();
    r = ps_port >= 0;
    ps_port = -1;
    unlock();
    return r;
}

void set_stores(unsigned short s)
{
    lock();
    stores = s ? s : 0xF;
    unlock();
}

int read_ps(unsigned short key, unsigned short *data, unsigned short max, unsigned short *len)
{
    board_t b;
    pskey_t *k = NULL;
    int s, r = 0;
    lock();
    if (ps_chip(&b, key, NULL) == 0)
        for (s = 1; s <= 8 && !k; s <<= 1)
            if (stores & s) k = ps_find(b.name, s, key, 0);
    if (k) {
        *len = k->len < max ? k->len : max;
        memcpy(data, k->w, sizeof(unsigned short) * *len);
        r = 1;
    }
    unlock();
    return r;
}

int write_ps(unsigned short key, unsigned short *data, unsigned short len)
{
    board_t b;
    int s, known, r = 0;
    lock();
    if (len <= 64 && ps_chip(&b, key, &known) == 0 && known)
        for (s = 1; s <= 8; s <<= 1)
            if ((stores & s) && s != 4) {
                pskey_t *k = ps_find(b.name, s, key, 1);
                k->len = len;
                memcpy(k->w, data, sizeof(unsigned short) * len);
                r = 1;
            }
    unlock();
    return r;
}

int write_ps_verify(unsigned short key, unsigned short *data, unsigned short len)
{
    unsigned short back[64], n = 0;
    return write_ps(key, data, len) && read_ps(key, back, 64, &n) && n == len &&
           !memcmp(back, data, sizeof(unsigned short) * len);
}

int clear_ps(unsigned short key)
{
    board_t b;
    int s, i, r;
    lock();
    r = ps_chip(&b, key, NULL) == 0;
    for (s = 1; s <= 8 && r; s <<= 1) {
        pskey_t *k = (stores & s) && s != 4 ? ps_find(b.name, s, key, 0) : NULL;
        if (k) {
            i = (int)(k - ps);
            ps[i] = ps[--nps];
        }
    }
    unlock();
    return r;
}

/* The firmware id of the chip's paged flash, and its stack name as words. */
int get_firmware_id(int *id, unsigned short *table, unsigned version)
{
    board_t b;
    image_t *f;
    int i, r;
    lock();
    r = ps_chip(&b, 0, NULL) == 0;
    if (r) {
        pthread_mutex_lock(&flash_mx);
        f = flash_of(b.name, 0);
        *id = (int)f->stack;
        for (i = 0; i < 32 && f->sname[i]; i++) table[i] = (unsigned char)f->sname[i];
        table[i] = 0;
        pthread_mutex_unlock(&flash_mx);
    }
    unlock();
    return r;
}

/* Stand-in for the TestEngine library: the simulated boards and open handles shared by te.c (sessions, bccmd,
   PS, VM, PIO, memory, ...) and air.c (hci, dm, radiotest, hq, SPI lock). */
#ifndef TE_H
#define TE_H

#include <stdint.h>
#include "../common/hw.h"

#define EXPORT __attribute__((visibility("default")))

/* Results the program expects */
#define TE_OK 1
#define TE_FAIL 0
#define TE_UNSUPPORTED 2          /* unsupported over SPI */

/* Open transports (openTestEngine's first argument); TE_SPI marks an openTestEngineSpi* handle */
#define TE_BCSP 1
#define TE_USB 2
#define TE_H4 4
#define TE_H4DS 8
#define TE_H5 16
#define TE_SPI 0x100

/* SPI lock states written by bccmdGetSpiLockStatus (the program's SPI_* constants) */
#define TE_SPI_UNLOCKED_KEY_UNSET 0
#define TE_SPI_UNLOCKED_KEY_SET 1
#define TE_SPI_LOCKED_KEY_SET 2

/* PS stores: index 0..3 = bit 0..3 of a store mask: I (implementation), F (factory), R (ROM), T (transient) */
#define TE_PS_I 1
#define TE_PS_F 2
#define TE_PS_R 4
#define TE_PS_T 8
#define TE_PS_KEYS 256            /* keys per store */
#define TE_PS_WORDS 64            /* words per key */
#define TE_PSKEY_BDADDR 0x0001    /* 4 words: LAP bits 16-23, LAP bits 0-15, UAP, NAP */

#define TE_MAX_BOARDS 64
#define TE_MAX_HANDLES 64
#define TE_VM_QUEUE 16            /* VM messages waiting to be read */
#define TE_VM_WORDS 1024

typedef struct {
    uint16_t key, len;
    uint16_t data[TE_PS_WORDS];
} te_pskey;

typedef struct {
    int n;
    te_pskey keys[TE_PS_KEYS];
} te_store;

/* One simulated board: a section of the hardware file. Its identity (chip, firmware, name, ...) is read from
   the file whenever it is needed; what plans write lives here for the life of the process. A board is known
   by its section name, chip and bdaddr: change one of these and it is another board with fresh state. */
typedef struct te_board {
    char section[128];
    char chip[32];
    char bdaddr[40];
    int cold;                     /* set until the first reset/open: PS defaults from the file not yet loaded */
    te_store ps[4];               /* I, F, R, T */
    uint16_t *mem;                /* 64K words of memory (bccmdMemory*) */
    uint32_t pioMap, pioDir, pio; /* PIO lines (bccmdGetPio/SetPio use bits 0-15); bits 16-28 once mapped */
    uint16_t anaFtrim;            /* analogue crystal trim register */
    int fault;                    /* last provoked fault code, 0 none */
    uint32_t faultTime;
    uint16_t faultRepeats;
    int fmPower, fmTxPower;
    uint32_t fmFreq, fmTxFreq;
    uint16_t vmq[TE_VM_QUEUE][TE_VM_WORDS + 1]; /* VM messages from the board, word 0 = size incl. itself */
    int vmHead, vmCount;
    uint16_t vmStatus, vmExit;
    int dut;                      /* device under test mode enabled */
    uint16_t led[6], auxDac[2], micBias[2][4], chargerPsuTrim, i2cPtr;
    double refEp[7];              /* reference endpoint calibration: freq lo/hi, raw max, gain, offset, PA lo/hi */
    /* air.c state (hci, dm, radiotest, hq, SPI lock) follows; air.c adds its fields here */
    int scan;                     /* inquiry/page scan enable bits (1 inquiry, 2 page) */
    struct air *air;              /* the rest of air.c's state, created when a handle first opens the board */
} te_board;

typedef struct te_handle {
    uint32_t id;                  /* handle given to the program, 0 = slot free */
    int transport;                /* TE_BCSP..TE_H5 or TE_SPI */
    int spiPort;                  /* SPI port number for TE_SPI handles */
    char port[128];               /* host port for the others */
    te_board *board;
    int lastError;                /* teGetLastError */
} te_handle;

/* All calls run under one recursive lock: TE_LOCKED at the top of an export takes it until the export returns. */
void te_lock(void);
void te_unlock(void);
void te_unlock_guard(int *unused);
#define TE_LOCKED te_lock(); int te_guard_ __attribute__((cleanup(te_unlock_guard), unused)) = 0

/* The open handle h, or NULL (h unknown, or its board is gone, unpowered, or - over SPI - its cable is out).
   It re-reads the hardware file; *sec (may be NULL) gets the board's section. */
te_handle *te_get(uint32_t h, int *sec);

/* The board state of a hardware-file section (created on first use) */
te_board *te_board_of(int sec);

/* The section of a board after hw_load, -1 when it is gone */
int te_section(te_board *b);

/* PS access with store precedence T, I, F, R for reads; a write goes to every store in the mask */
te_pskey *te_ps_find(te_board *b, uint16_t key, int stores);
int te_ps_write(te_board *b, uint16_t key, int stores, const uint16_t *data, int len);
void te_ps_clear(te_board *b, uint16_t key, int stores);

/* Bluetooth address of a board, from PS key 1 */
void te_bdaddr(te_board *b, uint32_t *lap, uint8_t *uap, uint16_t *nap);

/* Hooks air.c may define (weak): called on open (keyed: openTestEngineSpiUnlock with key, which may be NULL;
   return 0 to refuse the open) and on reset (return 0 to make the reset fail). */
int air_open(te_handle *t, int keyed, const char *key) __attribute__((weak));
int air_reset(te_handle *t, int cold) __attribute__((weak));
void air_close(te_handle *t) __attribute__((weak));
/* Nonzero when an SPI lock that has taken effect shuts the SPI port of t's board: te_get refuses TE_SPI handles then */
int air_blocked(te_handle *t) __attribute__((weak));

#endif

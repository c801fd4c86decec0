/* Stand-in for the HidDfu library (USB HID firmware upgrade): simulates the USB HID board of the simulated
   hardware file. */
#include <pthread.h>
#include <stdarg.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <unistd.h>
#include <sys/stat.h>
#include "../common/hw.h"

#define HD_OK 0
#define HD_ERROR -1
#define HD_NOT_FOUND -2
#define HD_FILE_ERROR -3
#define HD_BAD_PARAM -11
#define HD_BUSY -14

#define MAX_IMAGE 480   /* the image is kept as hex in one line of the hardware file */
#define STEPS 25        /* a backup or upgrade takes STEPS * STEP_MS */
#define STEP_MS 200

static pthread_mutex_t mutex = PTHREAD_MUTEX_INITIALIZER;
static char last_error[512] = "No error";
static int connected, stale;
static unsigned conn_vid, conn_pid, conn_usage, conn_page;
static volatile int busy, progress = 100, result;

typedef struct {
    int upgrade;
    char file[4096];
} job_t;

static int fail(int code, const char *fmt, ...)
{
    va_list ap;
    pthread_mutex_lock(&mutex);
    va_start(ap, fmt);
    vsnprintf(last_error, sizeof last_error, fmt, ap);
    va_end(ap);
    pthread_mutex_unlock(&mutex);
    return code;
}

static int is_dfu(int sec)
{
    const char *mode = hw_get(sec, "hid_mode");
    return mode && strcasecmp(mode, "dfu") == 0;
}

/* The powered board answering these IDs now; usage and page 0, 0 match any collection. Call with hw_lock held. */
static int find_board(unsigned vid, unsigned pid, unsigned usage, unsigned page)
{
    int i;
    hw_load();
    for (i = 0; i < hw_count(); i++) {
        if (!hw_get(i, "hid_vid") || !hw_int(i, "powered", 1) || hw_int(i, "hid_vid", -1) != (long)vid) continue;
        if (hw_int(i, is_dfu(i) ? "hid_pid_dfu" : "hid_pid_app", -1) != (long)pid) continue;
        if ((usage || page) && (hw_int(i, "hid_usage", -1) != (long)usage || hw_int(i, "hid_usage_page", -1) != (long)page))
            continue;
        return i;
    }
    return -1;
}

/* The connected board, or -1 when the handle is closed or no longer reaches it. Call with hw_lock held. */
static int board(void)
{
    return connected && !stale ? find_board(conn_vid, conn_pid, conn_usage, conn_page) : -1;
}

static int read_image(int sec, unsigned char *image)
{
    const char *hex = hw_get(sec, "hid_firmware");
    unsigned v;
    int n = 0;
    while (hex && n < MAX_IMAGE && hex[2 * n] && hex[2 * n + 1] && sscanf(hex + 2 * n, "%2x", &v) == 1) image[n++] = (unsigned char)v;
    return n;
}

static void finish(int code)
{
    pthread_mutex_lock(&mutex);
    result = code;
    progress = 100;
    busy = 0;
    pthread_mutex_unlock(&mutex);
}

/* Moves the image between board and file in steps; the board must stay present throughout. */
static void *run_job(void *arg)
{
    job_t *job = arg;
    unsigned char image[MAX_IMAGE + 1];
    int n = 0, step, sec, code = HD_OK;
    FILE *f = NULL;
    struct stat st;

    if (job->upgrade) {
        if ((f = fopen(job->file, "rb")) != NULL) {
            n = (int)fread(image, 1, sizeof image, f);
            fclose(f);
            f = NULL;
        } else
            code = fail(HD_FILE_ERROR, "Cannot read file %s", job->file);
        if (code == HD_OK && n > MAX_IMAGE) code = fail(HD_FILE_ERROR, "File %s is larger than the device's %d bytes", job->file, MAX_IMAGE);
    } else {
        hw_lock();
        n = read_image(board(), image);
        hw_unlock();
        /* The read-only attribute is checked itself: root may open any file for writing. */
        if (stat(job->file, &st) == 0 && !(st.st_mode & (S_IWUSR | S_IWGRP | S_IWOTH)))
            code = fail(HD_FILE_ERROR, "File %s is read-only", job->file);
        else if (!(f = fopen(job->file, "wb")))
            code = fail(HD_FILE_ERROR, "Cannot create file %s", job->file);
    }
    for (step = 0; code == HD_OK && step < STEPS; step++) {
        hw_lock();
        sec = board();
        hw_unlock();
        if (sec < 0) {
            code = fail(HD_ERROR, "Device lost during %s", job->upgrade ? "upgrade" : "backup");
            break;
        }
        if (!job->upgrade) fwrite(image + n * step / STEPS, 1, n * (step + 1) / STEPS - n * step / STEPS, f);
        pthread_mutex_lock(&mutex);
        progress = 100 * step / STEPS;
        pthread_mutex_unlock(&mutex);
        usleep(STEP_MS * 1000);
    }
    if (f && fclose(f) != 0 && code == HD_OK)
        code = fail(HD_FILE_ERROR, "Cannot write file %s", job->file);
    if (job->upgrade && code == HD_OK) {
        char hex[2 * MAX_IMAGE + 1] = "";
        for (step = 0; step < n; step++) sprintf(hex + 2 * step, "%02X", image[step]);
        hw_lock();
        if ((sec = board()) < 0 || hw_set(sec, "hid_firmware", hex) != 0)
            code = fail(HD_ERROR, "Device lost while storing the image");
        hw_unlock();
    }
    free(job);
    finish(code);
    return NULL;
}

/* Checks shared by backup and upgrade, then starts the job in the background. */
static int start(int upgrade, const char *file)
{
    pthread_t thread;
    job_t *job;
    int sec, dfu;

    if (!file || !*file) return fail(HD_BAD_PARAM, "Invalid file name");
    if (busy) return fail(HD_BUSY, "An operation is in progress");
    hw_lock();
    sec = board();
    dfu = sec >= 0 && is_dfu(sec);
    hw_unlock();
    if (sec < 0) return fail(HD_ERROR, "Device not connected, or gone since (reset or unplugged)");
    if (!dfu) return fail(HD_ERROR, "Device is not in DFU mode");
    job = calloc(1, sizeof *job);
    job->upgrade = upgrade;
    snprintf(job->file, sizeof job->file, "%s", file);
    hw_fix_path(job->file);
    pthread_mutex_lock(&mutex);
    busy = 1;
    progress = 0;
    pthread_mutex_unlock(&mutex);
    pthread_create(&thread, NULL, run_job, job);
    pthread_detach(thread);
    return HD_OK;
}

int hidDfuGetVersion(unsigned short *major, unsigned short *minor, unsigned short *release, unsigned short *build)
{
    *major = 1;
    *minor = 0;
    *release = 0;
    *build = 1;
    return 0;
}

int hidDfuConnect(unsigned short vid, unsigned short pid, unsigned short usage, unsigned short usagePage)
{
    int sec;
    if (connected) return fail(HD_NOT_FOUND, "Already connected");
    hw_lock();
    sec = find_board(vid, pid, usage, usagePage);
    hw_unlock();
    if (sec < 0) return fail(HD_NOT_FOUND, "No device with VID 0x%04X PID 0x%04X usage 0x%X page 0x%X", vid, pid, usage, usagePage);
    connected = 1;
    stale = 0;
    conn_vid = vid;
    conn_pid = pid;
    conn_usage = usage;
    conn_page = usagePage;
    return HD_OK;
}

int hidDfuDisconnect(void)
{
    if (busy) return fail(HD_BUSY, "An operation is in progress");
    connected = 0;
    return HD_OK;
}

int hidDfuBackup(const char *file) { return start(0, file); }

int hidDfuUpgrade(const char *file) { return start(1, file); }

/* The board restarts into its application: it leaves DFU mode and the open handle no longer reaches it. */
int hidDfuResetDevice(void)
{
    int sec;
    if (busy) return fail(HD_BUSY, "An operation is in progress");
    hw_lock();
    sec = board();
    if (sec >= 0) hw_set(sec, "hid_mode", "app");
    hw_unlock();
    if (sec < 0) return fail(HD_ERROR, "Device not connected, or gone since (reset or unplugged)");
    stale = 1;
    return HD_OK;
}

unsigned char hidDfuGetProgress(void) { return (unsigned char)progress; }

int hidDfuGetResult(void) { return result; }

const char *hidDfuGetLastError(void) { return last_error; }

/* data[0] is the report ID (0), data[1] the LED number, data[2] the opcode: 1 on, 2 off. */
int hidDfuSendCommand(const unsigned char *data, int length)
{
    char key[16];
    int sec, dfu;
    if (!data || length < 3 || data[0] != 0) return fail(HD_BAD_PARAM, "Invalid command");
    if (busy) return fail(HD_BUSY, "An operation is in progress");
    hw_lock();
    sec = board();
    dfu = sec >= 0 && is_dfu(sec);
    snprintf(key, sizeof key, "led%d", data[1]);
    if (sec >= 0 && !dfu && (data[2] == 1 || data[2] == 2)) hw_set(sec, key, data[2] == 1 ? "on" : "off");
    hw_unlock();
    if (sec < 0) return fail(HD_ERROR, "Device not connected, or gone since (reset or unplugged)");
    if (dfu || (data[2] != 1 && data[2] != 2)) return fail(HD_ERROR, "Command %d not supported by the device", data[2]);
    return HD_OK;
}

/* Reader of the simulated hardware file, shared by the native stand-ins of the four libraries.
   The file is SIMULATED_HARDWARE, or hardware.txt beside the library that reads it. */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <pthread.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <ctype.h>
#include "hw.h"

#define HW_MAX_SECTIONS 128
#define HW_MAX_KEYS 64

typedef struct {
    char *name;
    int nkeys;
    char *keys[HW_MAX_KEYS];
    char *values[HW_MAX_KEYS];
} hw_sec;

static hw_sec sections[HW_MAX_SECTIONS];
static int nsections;
static char path[4096];
static pthread_mutex_t lock;
static pthread_once_t once = PTHREAD_ONCE_INIT;

static void init_lock(void)
{
    pthread_mutexattr_t a;
    pthread_mutexattr_init(&a);
    pthread_mutexattr_settype(&a, PTHREAD_MUTEX_RECURSIVE);
    pthread_mutex_init(&lock, &a);
}

void hw_lock(void) { pthread_once(&once, init_lock); pthread_mutex_lock(&lock); }
void hw_unlock(void) { pthread_mutex_unlock(&lock); }

const char *hw_path(void)
{
    const char *env = getenv("SIMULATED_HARDWARE");
    Dl_info info;
    if (env && *env) {
        snprintf(path, sizeof path, "%s", env);
    } else if (dladdr((void *)hw_path, &info) && info.dli_fname && strrchr(info.dli_fname, '/')) {
        snprintf(path, sizeof path, "%.*s/hardware.txt",
                 (int)(strrchr(info.dli_fname, '/') - info.dli_fname), info.dli_fname);
    } else {
        snprintf(path, sizeof path, "hardware.txt");
    }
    return path;
}

static char *trim(char *s)
{
    char *e;
    while (isspace((unsigned char)*s)) s++;
    e = s + strlen(s);
    while (e > s && isspace((unsigned char)e[-1])) *--e = 0;
    return s;
}

static void clear(void)
{
    int i, k;
    for (i = 0; i < nsections; i++) {
        free(sections[i].name);
        for (k = 0; k < sections[i].nkeys; k++) {
            free(sections[i].keys[k]);
            free(sections[i].values[k]);
        }
    }
    nsections = 0;
}

int hw_load(void)
{
    char line[1024], *s, *eq;
    FILE *f;
    hw_lock();
    clear();
    f = fopen(hw_path(), "r");
    if (!f) {
        hw_unlock();
        return -1;
    }
    while (fgets(line, sizeof line, f)) {
        if ((s = strchr(line, '#')) != NULL) *s = 0;
        s = trim(line);
        if (*s == '[' && strchr(s, ']') && nsections < HW_MAX_SECTIONS) {
            *strchr(s, ']') = 0;
            memset(&sections[nsections], 0, sizeof(hw_sec));
            sections[nsections++].name = strdup(trim(s + 1));
        } else if ((eq = strchr(s, '=')) != NULL && nsections > 0) {
            hw_sec *sec = &sections[nsections - 1];
            if (sec->nkeys == HW_MAX_KEYS) continue;
            *eq = 0;
            sec->keys[sec->nkeys] = strdup(trim(s));
            sec->values[sec->nkeys++] = strdup(trim(eq + 1));
        }
    }
    fclose(f);
    hw_unlock();
    return nsections;
}

int hw_count(void) { return nsections; }

const char *hw_section(int sec)
{
    return sec >= 0 && sec < nsections ? sections[sec].name : NULL;
}

const char *hw_get(int sec, const char *key)
{
    int k;
    if (sec < 0 || sec >= nsections) return NULL;
    for (k = 0; k < sections[sec].nkeys; k++)
        if (strcasecmp(sections[sec].keys[k], key) == 0) return sections[sec].values[k];
    return NULL;
}

long hw_int(int sec, const char *key, long def)
{
    const char *v = hw_get(sec, key);
    return v && *v ? strtol(v, NULL, 0) : def;
}

int hw_find2(const char *k1, const char *v1, const char *k2, const char *v2)
{
    int i;
    for (i = 0; i < nsections; i++) {
        const char *a = hw_get(i, k1), *b = k2 ? hw_get(i, k2) : NULL;
        if (a && strcasecmp(a, v1) == 0 && (!k2 || (b && strcasecmp(b, v2) == 0))) return i;
    }
    return -1;
}

int hw_find(const char *key, const char *value) { return hw_find2(key, value, NULL, NULL); }

/* Rewrites "key = value" in section sec of the file, adding the line at the end of the section when absent. */
int hw_set(int sec, const char *key, const char *value)
{
    FILE *f;
    char *text, *out, *p, *next;
    long size;
    int cur = -1, done = 0;
    size_t used = 0;

    hw_lock();
    f = fopen(hw_path(), "r");
    if (!f || sec < 0) {
        if (f) fclose(f);
        hw_unlock();
        return -1;
    }
    fseek(f, 0, SEEK_END);
    size = ftell(f);
    rewind(f);
    text = calloc(1, size + 2);
    out = calloc(1, size + strlen(key) + strlen(value) + 16);
    size = (long)fread(text, 1, size, f);
    fclose(f);
    if (size > 0 && text[size - 1] != '\n') text[size] = '\n';

    for (p = text; *p; p = next) {
        char line[1024], *s, *eq;
        size_t len;
        next = strchr(p, '\n');
        next = next ? next + 1 : p + strlen(p);
        len = (size_t)(next - p) < sizeof line ? (size_t)(next - p) : sizeof line - 1;
        memcpy(line, p, len);
        line[len] = 0;
        if ((s = strchr(line, '#')) != NULL) *s = 0;
        s = trim(line);
        if (*s == '[') {
            if (cur == sec && !done) {
                used += sprintf(out + used, "%s = %s\n", key, value);
                done = 1;
            }
            cur++;
        } else if (cur == sec && !done && (eq = strchr(s, '=')) != NULL) {
            *eq = 0;
            if (strcasecmp(trim(s), key) == 0) {
                used += sprintf(out + used, "%s = %s\n", key, value);
                done = 1;
                continue;
            }
        }
        memcpy(out + used, p, next - p);
        used += next - p;
    }
    if (cur == sec && !done) {
        used += sprintf(out + used, "%s = %s\n", key, value);
        done = 1;
    }
    f = done ? fopen(hw_path(), "w") : NULL;
    if (f) {
        fwrite(out, 1, used, f);
        fclose(f);
    }
    free(text);
    free(out);
    if (f) hw_load();
    hw_unlock();
    return f ? 0 : -1;
}

/* The SPI ports are the distinct "spi" values of the boards, in rising order. */
int hw_spi_ports(unsigned short *maxLen, char *ports, char *trans, unsigned short *count)
{
    char p[4096] = "", t[4096] = "";
    long last = -1, port;
    int i, n = 0;
    size_t need;

    hw_lock();
    hw_load();
    for (;;) {
        port = -1;
        for (i = 0; i < nsections; i++) {
            long v = hw_int(i, "spi", -1);
            if (v > last && (port < 0 || v < port)) port = v;
        }
        if (port < 0) break;
        snprintf(p + strlen(p), sizeof p - strlen(p), "%sUSB SPI %ld", n ? "," : "", port);
        snprintf(t + strlen(t), sizeof t - strlen(t), "%sSPITRANS=USB SPIPORT=%ld", n ? "," : "", port);
        last = port;
        n++;
    }
    hw_unlock();
    need = (strlen(t) > strlen(p) ? strlen(t) : strlen(p)) + 1;
    if (need > *maxLen) {
        *maxLen = (unsigned short)need;
        *count = 0;
        return 1;
    }
    strcpy(ports, p);
    strcpy(trans, t);
    *count = (unsigned short)n;
    return 0;
}

void hw_fix_path(char *p)
{
    char *r = p, *w = p;
    if (isalpha((unsigned char)p[0]) && p[1] == ':') r += 2;
    for (; *r; r++) {
        char c = *r == '\\' ? '/' : *r;
        if (c == '/' && w > p && w[-1] == '/') continue;
        *w++ = c;
    }
    *w = 0;
}

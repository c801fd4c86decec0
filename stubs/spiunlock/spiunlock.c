/* Stand-in for spiunlock.exe, the outside tool that unlocks a chip's SPI port with the customer key held in a
   key file: it unlocks the simulated board of the simulated hardware file. Usage: [-usb <port>] unlock <keyfile> */
#include <ctype.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include "../common/hw.h"

/* Reads the key file's hex digits into key (lower case); 0 when it holds none. */
static int read_key(const char *file, char *key, size_t size)
{
    char path[4096];
    size_t n = 0;
    int c;
    FILE *f;
    snprintf(path, sizeof path, "%s", file);
    hw_fix_path(path);
    if ((f = fopen(path, "r")) == NULL) return 0;
    while ((c = fgetc(f)) != EOF && n + 1 < size)
        if (isxdigit(c)) key[n++] = (char)tolower(c);
        else if (!isspace(c)) n = size;
    fclose(f);
    if (n >= size) return 0;
    key[n] = 0;
    return n > 0;
}

int main(int argc, char **argv)
{
    char port[16] = "0", key[80];
    const char *file = NULL, *lock, *custkey;
    int i, sec;

    for (i = 1; i < argc; i++) {
        if (strcmp(argv[i], "-usb") == 0 && i + 1 < argc) snprintf(port, sizeof port, "%s", argv[++i]);
        else if (strcmp(argv[i], "unlock") == 0 && i + 1 < argc) file = argv[++i];
        else file = NULL, i = argc;
    }
    if (!file) {
        fprintf(stderr, "usage: spiunlock [-usb <port>] unlock <keyfile>\n");
        return 2;
    }
    if (!read_key(file, key, sizeof key)) {
        fprintf(stderr, "spiunlock: cannot read a key from %s\n", file);
        return 3;
    }
    if (hw_load() < 0 || (sec = hw_find2("spi", port, "position", "0")) < 0) sec = hw_find("spi", port);
    if (sec < 0 || !hw_int(sec, "powered", 1) || !hw_int(sec, "spicable", 1)) {
        fprintf(stderr, "spiunlock: no chip answers on USB SPI port %s\n", port);
        return 4;
    }
    lock = hw_get(sec, "spilock");
    custkey = hw_get(sec, "spikey");
    if (!lock || strcasecmp(lock, "none") == 0) {
        fprintf(stderr, "spiunlock: the chip on USB SPI port %s cannot be locked\n", port);
        return 5;
    }
    if (!custkey || strcasecmp(custkey, key) != 0) {
        fprintf(stderr, "spiunlock: the key does not unlock the chip\n");
        return 6;
    }
    if (hw_int(sec, "spilocked", 0) && hw_set(sec, "spilocked", "0") != 0) {
        fprintf(stderr, "spiunlock: cannot write %s\n", hw_path());
        return 7;
    }
    printf("SPI port unlocked\n");
    return 0;
}

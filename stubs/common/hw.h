/* Reader of the simulated hardware file, shared by the native stand-ins of the four libraries.
   The file is plain text: "[section]" lines start a board, "key = value" lines describe it, '#' starts a comment. */
#ifndef HW_H
#define HW_H

int hw_load(void);
int hw_count(void);
const char *hw_section(int sec);
const char *hw_get(int sec, const char *key);
long hw_int(int sec, const char *key, long def);
int hw_find(const char *key, const char *value);
int hw_find2(const char *k1, const char *v1, const char *k2, const char *v2);
int hw_set(int sec, const char *key, const char *value);
void hw_lock(void);
void hw_unlock(void);
int hw_spi_ports(unsigned short *maxLen, char *ports, char *trans, unsigned short *count);
void hw_fix_path(char *path);
const char *hw_path(void);

#endif

/*
 * Stand-in for the headset chip's native library TestEngine.dll, for machines without the
 * headset bench. Mono's DllImport finds it as libTestEngine.so for "TestEngine.dll".
 *
 * The devices are those of the bench folder named by DRANEBEX_BENCH (see the README):
 * "\\.\dranebexN" opens line number N among the lines of devices.txt whose DeviceID starts with
 * USB\VID_0A12&PID_0001. The persistent store of the device on line L of devices.txt is L.psr,
 * one key a line, "&KKKK = WWWW WWWW ...", read at each call and written back at each change.
 * Status 1 = success, 0 = failure.
 */
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>

#define MAX_HANDLES 64
#define MAX_KEYS 1024
#define MAX_WORDS 512
#define PID_0001 "USB\\VID_0A12&PID_0001"

typedef struct {
    uint16_t key, length;
    uint16_t words[MAX_WORDS];
} ps_key;

static ps_key store[MAX_KEYS];
static int store_count;
/* The line of devices.txt that each open handle stands for, plus 1; 0 = free. */
static int handle_line[MAX_HANDLES];

static FILE *bench_open(const char *name, const char *mode)
{
    char path[4096];
    const char *bench = getenv("DRANEBEX_BENCH");
    if (bench == NULL || *bench == 0)
        return NULL;
    snprintf(path, sizeof path, "%s/%s", bench, name);
    return fopen(path, mode);
}

/* The line of devices.txt of handle h, -1 for an unknown handle. */
static int handle_to_line(uint32_t h)
{
    if (h == 0 || h > MAX_HANDLES || handle_line[h - 1] == 0)
        return -1;
    return handle_line[h - 1] - 1;
}

/* Finds the line of devices.txt that is the number-th PID_0001 line (number >= 0) or has the
 * index wanted; copies its chip name into chip. The line's index, -1 when there is none. */
static int find_device(int number, int wanted, char *chip, size_t chip_size)
{
    char line[1024];
    int index = 0, found = -1;
    FILE *f = bench_open("devices.txt", "r");
    if (f == NULL)
        return -1;
    while (found < 0 && fgets(line, sizeof line, f) != NULL) {
        if (number >= 0 ? strncasecmp(line, PID_0001, strlen(PID_0001)) == 0 && number-- == 0 : index == wanted) {
            char *name = strchr(line, ' ');
            name = name ? strchr(name + 1, ' ') : NULL;
            found = index;
            if (chip != NULL) {
                snprintf(chip, chip_size, "%s", name ? name + 1 : "");
                chip[strcspn(chip, "\r\n")] = 0;
            }
        }
        index++;
    }
    fclose(f);
    return found;
}

static ps_key *find_key(uint16_t key)
{
    for (int i = 0; i < store_count; i++)
        if (store[i].key == key)
            return &store[i];
    return NULL;
}

static void set_key(uint16_t key, uint16_t length, const uint16_t *words)
{
    ps_key *k = find_key(key);
    if (k == NULL && store_count < MAX_KEYS) {
        k = &store[store_count++];
        k->key = key;
    }
    if (k == NULL)
        return;
    k->length = length > MAX_WORDS ? MAX_WORDS : length;
    memcpy(k->words, words, k->length * sizeof(uint16_t));
}

/* Merges the keys of a .psr text file into the store; 0 when it can't be read. */
static int merge_file(FILE *f)
{
    char line[8192];
    if (f == NULL)
        return 0;
    while (fgets(line, sizeof line, f) != NULL) {
        uint16_t words[MAX_WORDS], length = 0;
        unsigned key;
        char *p = line, *end;
        while (*p == ' ' || *p == '\t')
            p++;
        if (*p != '&' || sscanf(p, "&%x", &key) != 1 || (p = strchr(p, '=')) == NULL)
            continue;
        for (p++; length < MAX_WORDS; p = end) {
            unsigned long w = strtoul(p, &end, 16);
            if (end == p)
                break;
            words[length++] = (uint16_t)w;
        }
        set_key((uint16_t)key, length, words);
    }
    fclose(f);
    return 1;
}

/* Loads the store of handle h from its L.psr; the line, -1 for an unknown handle. */
static int load(uint32_t h)
{
    char name[32];
    int line = handle_to_line(h);
    store_count = 0;
    if (line < 0)
        return -1;
    snprintf(name, sizeof name, "%d.psr", line);
    merge_file(bench_open(name, "r"));
    return line;
}

static int save(int line)
{
    char name[32];
    FILE *f;
    snprintf(name, sizeof name, "%d.psr", line);
    if ((f = bench_open(name, "w")) == NULL)
        return 0;
    for (int i = 0; i < store_count; i++) {
        fprintf(f, "&%04X =", store[i].key);
        for (int w = 0; w < store[i].length; w++)
            fprintf(f, " %04X", store[i].words[w]);
        fprintf(f, "\n");
    }
    fclose(f);
    return 1;
}

uint32_t openTestEngine(int engine, const char *trans, int dataRate, int retryTimeOut, int usbTimeOut)
{
    const char *prefix = "\\\\.\\dranebex";
    if (trans == NULL || strncmp(trans, prefix, strlen(prefix)) != 0)
        return 0;
    int line = find_device(atoi(trans + strlen(prefix)), -1, NULL, 0);
    if (line < 0)
        return 0;
    for (int h = 0; h < MAX_HANDLES; h++)
        if (handle_line[h] == 0) {
            handle_line[h] = line + 1;
            return h + 1;
        }
    return 0;
}

int closeTestEngine(uint32_t h)
{
    if (handle_to_line(h) < 0)
        return 0;
    handle_line[h - 1] = 0;
    return 1;
}

int teGetChipDisplayName(uint32_t h, uint16_t length, char *name)
{
    int line = handle_to_line(h);
    if (line < 0 || length == 0 || find_device(-1, line, name, length) < 0)
        return 0;
    return 1;
}

int bccmdSetColdReset(uint32_t h, int timeOut)
{
    return handle_to_line(h) < 0 ? 0 : 1;
}

int psRead(uint32_t h, uint16_t key, uint16_t storeId, uint16_t length, uint16_t *data, uint16_t *lengthRead)
{
    ps_key *k;
    if (load(h) < 0 || (k = find_key(key)) == NULL)
        return 0;
    *lengthRead = k->length < length ? k->length : length;
    memcpy(data, k->words, *lengthRead * sizeof(uint16_t));
    return 1;
}

int psWrite(uint32_t h, uint16_t key, uint16_t storeId, uint16_t length, const uint16_t *data)
{
    int line = load(h);
    if (line < 0)
        return 0;
    set_key(key, length, data);
    return save(line);
}

/* A key that is not there counts as cleared. */
int psClear(uint32_t h, uint16_t key, uint16_t storeId)
{
    int line = load(h);
    ps_key *k;
    if (line < 0)
        return 0;
    if ((k = find_key(key)) != NULL)
        *k = store[--store_count];
    return save(line);
}

int psFactoryRestoreAll(uint32_t h)
{
    int line = load(h);
    if (line < 0)
        return 0;
    store_count = 0;
    return save(line);
}

/* fileName is a Windows path: its backslashes are taken as folder separators. */
int psMergeFromFile(uint32_t h, const char *fileName)
{
    char path[4096];
    int line = load(h);
    if (line < 0 || fileName == NULL)
        return 0;
    snprintf(path, sizeof path, "%s", fileName);
    for (char *p = path; *p; p++)
        if (*p == '\\')
            *p = '/';
    if (!merge_file(fopen(path, "r")))
        return 0;
    return save(line);
}

/* The address is key &0001: LAP bits 16-23, LAP bits 0-15, UAP, NAP. */
int psReadBdAddr(uint32_t h, uint32_t *lap, uint32_t *uap, uint32_t *nap)
{
    ps_key *k;
    if (load(h) < 0 || (k = find_key(1)) == NULL || k->length < 4)
        return 0;
    *lap = (uint32_t)k->words[0] << 16 | k->words[1];
    *uap = k->words[2];
    *nap = k->words[3];
    return 1;
}

int psWriteBdAddr(uint32_t h, uint32_t lap, uint32_t uap, uint32_t nap)
{
    uint16_t words[4] = { (lap >> 16) & 0xFF, lap & 0xFFFF, uap, nap };
    return psWrite(h, 1, 0, 4, words);
}

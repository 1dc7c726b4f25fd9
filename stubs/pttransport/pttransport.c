/*
 * Stand-in for the host's native library pttransport.dll, for machines without the headset bench.
 * Mono's DllImport finds it as libpttransport.so for "pttransport.dll".
 *
 * pttrans_enumerate_strings lists one port for each VID_0A12 device of devices.txt in the bench
 * folder named by DRANEBEX_BENCH: "\\.\dranebexN" for the PID_0001 devices, then "\\.\dfuN" for
 * those in DFU mode (PID_FFFF), each with the transport "USB", as comma-separated lists.
 */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>

#define PTTRANS_SUCCESS 0
#define PTTRANS_FAILURE 1

static void add(char *list, size_t size, const char *item)
{
    size_t used = strlen(list);
    snprintf(list + used, size - used, "%s%s", used ? "," : "", item);
}

int pttrans_enumerate_strings(unsigned short *maxLen, char *ports, char *trans, unsigned short *count)
{
    static const char *kinds[2][2] = { { "USB\\VID_0A12&PID_0001", "\\\\.\\dranebex" }, { "USB\\VID_0A12&PID_FFFF", "\\\\.\\dfu" } };
    char portList[8192] = "", transList[8192] = "", line[1024], path[4096], port[64];
    unsigned short number = 0;
    const char *bench = getenv("DRANEBEX_BENCH");

    for (int kind = 0; kind < 2 && bench != NULL && *bench; kind++) {
        int n = 0;
        FILE *f;
        snprintf(path, sizeof path, "%s/devices.txt", bench);
        if ((f = fopen(path, "r")) == NULL)
            break;
        while (fgets(line, sizeof line, f) != NULL)
            if (strncasecmp(line, kinds[kind][0], strlen(kinds[kind][0])) == 0) {
                snprintf(port, sizeof port, "%s%d", kinds[kind][1], n++);
                add(portList, sizeof portList, port);
                add(transList, sizeof transList, "USB");
                number++;
            }
        fclose(f);
    }

    size_t needed = (strlen(portList) > strlen(transList) ? strlen(portList) : strlen(transList)) + 1;
    unsigned short given = *maxLen;
    *maxLen = (unsigned short)needed;
    if (given < needed || ports == NULL || trans == NULL)
        return PTTRANS_FAILURE;
    strcpy(ports, portList);
    strcpy(trans, transList);
    *count = number;
    return PTTRANS_SUCCESS;
}

/*
 * Stand-in for the VISA library (visa32.dll): plain instruments that let the library's VISA code
 * run without hardware.
 *   VISA_RESOURCES  the instruments it lists, as resource strings separated by commas, e.g.
 *                   "GPIB0::12::INSTR,TCPIP0::127.0.0.1::inst0::INSTR"; read at each search and open.
 * An instrument answers "*IDN?" with an identification naming its resource, and any other line with
 * the last line written to it. A read shorter than the answer gets its first bytes and the
 * count-reached status (VI_SUCCESS_MAX_CNT).
 */
#define _GNU_SOURCE
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <fnmatch.h>

#define VI_ERROR_RSRC_NFOUND ((int)0xBFFF0011)
#define VI_ERROR_INV_OBJECT ((int)0xBFFF000E)
#define VI_ERROR_TMO ((int)0xBFFF0015)
#define VI_SUCCESS_MAX_CNT 0x3FFF0006  /* the count was read before the end of the answer */
#define MAX_RESOURCES 16
#define FIRST_VI 100
#define DESCRIPTION_SIZE 1024         /* the buffer the library hands in, which it reads whole */

static char resources[MAX_RESOURCES][256];
static int count;
static char last[MAX_RESOURCES][256];
static int written[MAX_RESOURCES];
static int found, next_found;

static void load(void)
{
    const char *list = getenv("VISA_RESOURCES");
    char buffer[4096], *entry, *save = NULL;

    count = 0;
    if (!list)
        return;
    snprintf(buffer, sizeof buffer, "%s", list);
    for (entry = strtok_r(buffer, ",", &save); entry && count < MAX_RESOURCES; entry = strtok_r(NULL, ",", &save))
        snprintf(resources[count++], sizeof resources[0], "%s", entry);
}

static int find(const char *expr, int from)
{
    for (; from < count; from++)
        if (fnmatch(expr, resources[from], FNM_CASEFOLD) == 0)
            return from;
    return -1;
}

static char expression[256];

/* The resource name, with the rest of the caller's buffer cleared. */
static void describe(char *desc, int index)
{
    memset(desc, 0, DESCRIPTION_SIZE);
    strcpy(desc, resources[index]);
}

int viOpenDefaultRM(int *session)
{
    *session = 1;
    return 0;
}

int viFindRsrc(int session, const char *expr, int *list, int *matches, char *desc)
{
    int i;

    (void)session;
    load();
    snprintf(expression, sizeof expression, "%s", expr);
    *matches = 0;
    for (i = find(expr, 0); i >= 0; i = find(expr, i + 1))
        (*matches)++;
    if (!*matches)
        return VI_ERROR_RSRC_NFOUND;
    found = find(expr, 0);
    describe(desc, found);
    next_found = found + 1;
    *list = 2;
    return 0;
}

int viFindNext(int list, char *desc)
{
    (void)list;
    found = find(expression, next_found);
    if (found < 0)
        return VI_ERROR_RSRC_NFOUND;
    describe(desc, found);
    next_found = found + 1;
    return 0;
}

int viOpen(int session, const char *name, int mode, int timeout, int *vi)
{
    int i;

    (void)session; (void)mode; (void)timeout;
    load();
    for (i = 0; i < count; i++)
        if (strcasecmp(name, resources[i]) == 0) {
            *vi = FIRST_VI + i;
            written[i] = 0;
            return 0;
        }
    return VI_ERROR_RSRC_NFOUND;
}

int viClose(int vi)
{
    return vi >= FIRST_VI && vi < FIRST_VI + MAX_RESOURCES ? 0 : VI_ERROR_INV_OBJECT;
}

int viWrite(int vi, const char *buffer, int length, int *done)
{
    int i = vi - FIRST_VI, n = length < 255 ? length : 255;

    if (i < 0 || i >= MAX_RESOURCES)
        return VI_ERROR_INV_OBJECT;
    memcpy(last[i], buffer, n);
    while (n > 0 && (last[i][n - 1] == '\n' || last[i][n - 1] == '\r'))
        n--;
    last[i][n] = 0;
    written[i] = 1;
    *done = length;
    return 0;
}

int viRead(int vi, char *buffer, int length, int *done)
{
    int i = vi - FIRST_VI;
    char answer[512];

    *done = 0;
    if (i < 0 || i >= MAX_RESOURCES)
        return VI_ERROR_INV_OBJECT;
    if (!written[i])
        return VI_ERROR_TMO;
    if (strcasecmp(last[i], "*IDN?") == 0)
        snprintf(answer, sizeof answer, "Stand-in,Instrument,%s,1.0\n", resources[i]);
    else
        snprintf(answer, sizeof answer, "%s\n", last[i]);
    written[i] = 0;
    *done = (int)strlen(answer) < length ? (int)strlen(answer) : length;
    memcpy(buffer, answer, *done);
    return *done < (int)strlen(answer) ? VI_SUCCESS_MAX_CNT : 0;
}

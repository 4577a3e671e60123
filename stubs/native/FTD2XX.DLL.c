/*
 * Stand-in for the FTDI D2XX driver (FTD2XX.DLL): a plain replacement that lets the library's own
 * FTD2XX code run without the device.
 *   FTD2XX_DEVICES  the devices it shows, "SERIAL:Description" separated by commas.
 *   FTD2XX_DIR      where each device's files live (default /tmp/ftd2xx):
 *                   SERIAL.out  collects what FT_Write sends;
 *                   SERIAL.in   bytes a user appends here become readable after FT_OpenEx.
 * When bytes arrive it sets the event given to FT_SetEventNotification, through the Mono runtime
 * that loaded it, which must run with MONO_THREADS_SUSPEND=preemptive. EEPROM data is kept per
 * device while the process runs; other calls succeed.
 */
#define _GNU_SOURCE
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <stdint.h>
#include <unistd.h>
#include <time.h>
#include <pthread.h>
#include <sys/stat.h>
#include <mono/jit/jit.h>
#include <mono/metadata/assembly.h>
#include <mono/metadata/class.h>
#include <mono/metadata/object.h>
#include <mono/metadata/threads.h>
#include <mono/metadata/appdomain.h>

enum { FT_OK = 0, FT_INVALID_HANDLE = 1, FT_DEVICE_NOT_FOUND = 2, FT_DEVICE_NOT_OPENED = 3,
       FT_EEPROM_NOT_PROGRAMMED = 15 };
#define FT_LIST_NUMBER_ONLY 0x80000000u
#define FT_LIST_BY_INDEX 0x40000000u
#define FT_OPEN_BY_SERIAL_NUMBER 1u
#define FT_OPEN_BY_DESCRIPTION 2u
#define MAX_DEVICES 16

typedef struct {                      /* FT_PROGRAM_DATA */
    uint32_t Signature1, Signature2, Version;
    uint16_t VendorId, ProductId;
    char *Manufacturer, *ManufacturerId, *Description, *SerialNumber;
    uint8_t rest[40];
} PROGRAM_DATA;

typedef struct {
    char serial[64], description[64], file[64];
    char manufacturer[32], manufacturer_id[16];
    uint16_t vendor, product;
    int erased, open;
    long offset;                      /* bytes of SERIAL.in already read */
    uint32_t event;                   /* low 32 bits of the event handle */
    unsigned char latency;
    pthread_t watcher;
    int watching;
    PROGRAM_DATA eeprom;
} DEVICE;

static DEVICE devices[MAX_DEVICES];
static int count = -1;
static pthread_mutex_t lock = PTHREAD_MUTEX_INITIALIZER;

static void load(void)
{
    const char *list = getenv("FTD2XX_DEVICES");
    char buffer[1024], *entry, *save = NULL;

    if (count >= 0)
        return;
    count = 0;
    if (!list)
        return;
    snprintf(buffer, sizeof buffer, "%s", list);
    for (entry = strtok_r(buffer, ",", &save); entry && count < MAX_DEVICES; entry = strtok_r(NULL, ",", &save)) {
        DEVICE *d = &devices[count++];
        char *colon = strchr(entry, ':');
        if (colon)
            *colon = 0;
        snprintf(d->serial, sizeof d->serial, "%s", entry);
        snprintf(d->file, sizeof d->file, "%s", entry);
        snprintf(d->description, sizeof d->description, "%s", colon ? colon + 1 : "");
        strcpy(d->manufacturer, "FTDI");
        strcpy(d->manufacturer_id, "FT");
        d->vendor = 0x0403;
        d->product = 0x6001;
        d->latency = 16;
    }
}

static void path(DEVICE *d, const char *ending, char *out, size_t size)
{
    const char *dir = getenv("FTD2XX_DIR");
    if (!dir || !*dir)
        dir = "/tmp/ftd2xx";
    mkdir(dir, 0777);
    snprintf(out, size, "%s/%s.%s", dir, d->file, ending);
}

static long input_size(DEVICE *d)
{
    char name[512];
    struct stat st;
    path(d, "in", name, sizeof name);
    return stat(name, &st) == 0 ? (long)st.st_size : 0;
}

static DEVICE *device(int handle)
{
    load();
    if (handle < 1 || handle > count || !devices[handle - 1].open)
        return NULL;
    return &devices[handle - 1];
}

/* The full event handle, from its low 32 bits: the one writable mapping of this process that
   holds that address. */
static void *full_handle(uint32_t low)
{
    FILE *maps = fopen("/proc/self/maps", "r");
    char line[512], perms[8];
    unsigned long start, end, candidate;
    void *found = NULL;

    if (!maps)
        return NULL;
    while (!found && fgets(line, sizeof line, maps)) {
        if (sscanf(line, "%lx-%lx %7s", &start, &end, perms) != 3 || perms[1] != 'w')
            continue;
        candidate = (start & ~0xFFFFFFFFul) | low;
        if (candidate >= start && candidate + 16 <= end)
            found = (void *)candidate;
    }
    fclose(maps);
    return found;
}

static void set_event(uint32_t low)
{
    MonoClass *klass = mono_class_from_name(mono_get_corlib(), "System.Threading", "NativeEventCalls");
    MonoMethod *method = klass ? mono_class_get_method_from_name(klass, "SetEvent_internal", 1) : NULL;
    void *handle = full_handle(low);
    void *args[1] = { &handle };
    MonoObject *exc = NULL;

    if (method && handle)
        mono_runtime_invoke(method, NULL, args, &exc);
}

/* The watcher joins the runtime only while it sets the event, so that it never holds up a
   garbage collection while it sleeps. Joining and leaving like this needs Mono's preemptive
   thread suspension (MONO_THREADS_SUSPEND=preemptive, as start.sh and run-tests.sh set it):
   with the default hybrid suspension a collection at that moment can hang the process. */
static void set_event_attached(uint32_t low)
{
    MonoThread *thread = mono_thread_attach(mono_get_root_domain());
    set_event(low);
    mono_thread_detach(thread);
}

static void *watch(void *arg)
{
    DEVICE *d = arg;
    long seen = -1, size;

    while (d->watching) {
        size = input_size(d);
        if (size > d->offset && size != seen)
            set_event_attached(d->event);
        seen = size;
        usleep(5000);
    }
    return NULL;
}

static void stop_watching(DEVICE *d)
{
    if (d->watching) {
        d->watching = 0;
        pthread_join(d->watcher, NULL);
    }
}

/* When the runtime unloads this library (or the process exits), the watchers of devices left
   open stop first: a watcher still running would return into unmapped code. */
__attribute__((destructor)) static void stop_all(void)
{
    struct timespec until;
    int i;

    clock_gettime(CLOCK_REALTIME, &until);
    until.tv_sec += 1;
    for (i = 0; i < count; i++)
        if (devices[i].watching) {
            devices[i].watching = 0;
            pthread_timedjoin_np(devices[i].watcher, NULL, &until);
        }
}

static void copy(char *to, const char *from)
{
    if (to)
        strcpy(to, from);
}

int FT_ListDevices(void *arg1, void *arg2, uint32_t flags)
{
    int index = (int)(intptr_t)arg1;

    load();
    if (flags & FT_LIST_NUMBER_ONLY) {
        *(uint32_t *)arg1 = count;
        return FT_OK;
    }
    if (!(flags & FT_LIST_BY_INDEX) || index < 0 || index >= count)
        return FT_DEVICE_NOT_FOUND;
    copy(arg2, flags & FT_OPEN_BY_DESCRIPTION ? devices[index].description : devices[index].serial);
    return FT_OK;
}

int FT_OpenEx(const char *arg, uint32_t flags, int *handle)
{
    int i;

    load();
    for (i = 0; i < count; i++) {
        if (strcmp(arg, flags & FT_OPEN_BY_DESCRIPTION ? devices[i].description : devices[i].serial) != 0)
            continue;
        if (devices[i].open)
            return FT_DEVICE_NOT_OPENED;
        devices[i].open = 1;
        devices[i].offset = input_size(&devices[i]);
        *handle = i + 1;
        return FT_OK;
    }
    return FT_DEVICE_NOT_FOUND;
}

int FT_Close(int handle)
{
    DEVICE *d = device(handle);
    if (!d)
        return FT_INVALID_HANDLE;
    stop_watching(d);
    d->open = 0;
    return FT_OK;
}

int FT_GetDeviceInfo(int handle, int *type, uint32_t *id, char *serial, char *description, void *dummy)
{
    DEVICE *d = device(handle);
    (void)dummy;
    if (!d)
        return FT_INVALID_HANDLE;
    *type = 5;
    *id = (uint32_t)d->vendor << 16 | d->product;
    copy(serial, d->serial);
    copy(description, d->description);
    return FT_OK;
}

int FT_Write(int handle, const char *buffer, int length, int *written)
{
    DEVICE *d = device(handle);
    char name[512];
    FILE *out;

    if (!d)
        return FT_INVALID_HANDLE;
    path(d, "out", name, sizeof name);
    if (!(out = fopen(name, "ab")))
        return 4;
    *written = (int)fwrite(buffer, 1, length, out);
    fclose(out);
    return FT_OK;
}

int FT_Read(int handle, char *buffer, int length, int *read)
{
    DEVICE *d = device(handle);
    char name[512];
    FILE *in;

    *read = 0;
    if (!d)
        return FT_INVALID_HANDLE;
    path(d, "in", name, sizeof name);
    if ((in = fopen(name, "rb"))) {
        pthread_mutex_lock(&lock);
        fseek(in, d->offset, SEEK_SET);
        *read = (int)fread(buffer, 1, length, in);
        d->offset += *read;
        pthread_mutex_unlock(&lock);
        fclose(in);
    }
    return FT_OK;
}

int FT_GetQueueStatus(int handle, int *rx)
{
    DEVICE *d = device(handle);
    if (!d)
        return FT_INVALID_HANDLE;
    *rx = (int)(input_size(d) - d->offset);
    return FT_OK;
}

int FT_GetStatus(int handle, int *rx, int *tx, int *events)
{
    *tx = *events = 0;
    return FT_GetQueueStatus(handle, rx);
}

int FT_SetEventNotification(int handle, uint32_t mask, uint32_t event)
{
    DEVICE *d = device(handle);
    (void)mask;
    if (!d)
        return FT_INVALID_HANDLE;
    stop_watching(d);
    d->event = event;
    d->watching = 1;
    pthread_create(&d->watcher, NULL, watch, d);
    return FT_OK;
}

int FT_Purge(int handle, uint32_t mask)
{
    DEVICE *d = device(handle);
    if (!d)
        return FT_INVALID_HANDLE;
    if (mask & 1)
        d->offset = input_size(d);
    return FT_OK;
}

int FT_SetLatencyTimer(int handle, unsigned char timer)
{
    DEVICE *d = device(handle);
    if (!d)
        return FT_INVALID_HANDLE;
    d->latency = timer;
    return FT_OK;
}

int FT_GetLatencyTimer(int handle, unsigned char *timer)
{
    DEVICE *d = device(handle);
    if (!d)
        return FT_INVALID_HANDLE;
    *timer = d->latency;
    return FT_OK;
}

static int just_open(int handle)
{
    return device(handle) ? FT_OK : FT_INVALID_HANDLE;
}

int FT_SetTimeouts(int handle, uint32_t read, uint32_t write) { (void)read; (void)write; return just_open(handle); }
int FT_SetUSBParameters(int handle, uint32_t in, uint32_t out) { (void)in; (void)out; return just_open(handle); }
int FT_ResetDevice(int handle) { return just_open(handle); }

int FT_EE_ReadEx(int handle, PROGRAM_DATA *data, char *manufacturer, char *manufacturer_id, char *description, char *serial)
{
    DEVICE *d = device(handle);
    if (!d)
        return FT_INVALID_HANDLE;
    if (d->erased)
        return FT_EEPROM_NOT_PROGRAMMED;
    memcpy(data->rest, d->eeprom.rest, sizeof data->rest);
    data->Version = d->eeprom.Version;
    data->VendorId = d->vendor;
    data->ProductId = d->product;
    copy(manufacturer, d->manufacturer);
    copy(manufacturer_id, d->manufacturer_id);
    copy(description, d->description);
    copy(serial, d->serial);
    return FT_OK;
}

int FT_EE_ProgramEx(int handle, PROGRAM_DATA *data, const char *manufacturer, const char *manufacturer_id, const char *description, const char *serial)
{
    DEVICE *d = device(handle);
    if (!d)
        return FT_INVALID_HANDLE;
    d->eeprom = *data;
    d->vendor = data->VendorId;
    d->product = data->ProductId;
    snprintf(d->manufacturer, sizeof d->manufacturer, "%s", manufacturer);
    snprintf(d->manufacturer_id, sizeof d->manufacturer_id, "%s", manufacturer_id);
    snprintf(d->description, sizeof d->description, "%s", description);
    snprintf(d->serial, sizeof d->serial, "%s", serial);
    d->erased = 0;
    return FT_OK;
}

int FT_EraseEE(int handle)
{
    DEVICE *d = device(handle);
    if (!d)
        return FT_INVALID_HANDLE;
    d->erased = 1;
    memset(&d->eeprom, 0, sizeof d->eeprom);
    return FT_OK;
}

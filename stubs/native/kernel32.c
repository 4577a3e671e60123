/*
 * Stand-in for the Win32 serial calls in kernel32.dll that the library's SERIAL devices make.
 *   SERIAL_PORTS  maps COM1 to COM4 to paths on this machine, e.g.
 *                 "COM1=/dev/pts/3,COM2=/tmp/ttyB" (a pseudo-terminal pair from socat works).
 * A port opens its mapped path; line settings go to the terminal (where it is one). Reads and
 * writes complete at once (a read waits up to the read timeout for the first bytes); written
 * counts come back through the OVERLAPPED as after a pending write. Events are the stand-in's own.
 */
#include <errno.h>
#include <fcntl.h>
#include <poll.h>
#include <pthread.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/ioctl.h>
#include <termios.h>
#include <unistd.h>

#define PORT_BASE 0x1000
#define EVENT_BASE 0x2000
#define MAX_HANDLES 64
#define ERROR_IO_PENDING 997
#define ERROR_FILE_NOT_FOUND 2
#define WAIT_TIMEOUT 0x102

typedef struct {
    uint32_t DCBlength, BaudRate, Bits1;
    uint16_t wReserved, XonLim, XoffLim;
    uint8_t ByteSize, Parity, StopBits, XonChar, XoffChar, ErrorChar, EofChar, EvtChar;
    uint16_t wReserved1;
} DCB;

typedef struct { uint32_t Internal, InternalHigh, Offset, OffsetHigh; void *hEvent; } OVERLAPPED;
typedef struct { uint32_t Bits1, cbInQue, cbOutQue; } COMSTAT;
typedef struct { uint32_t ReadIntervalTimeout, ReadTotalTimeoutMultiplier, ReadTotalTimeoutConstant, WriteTotalTimeoutMultiplier, WriteTotalTimeoutConstant; } COMMTIMEOUTS;

static struct { int fd; DCB dcb; uint32_t timeout; int lines; } ports[MAX_HANDLES];
static struct { int used, set, manual; pthread_mutex_t lock; pthread_cond_t cond; } events[MAX_HANDLES];

/* The path COMn maps to, or NULL. */
static const char *mapped(const char *name)
{
    static char path[256];
    const char *list = getenv("SERIAL_PORTS"), *at, *end;
    size_t length = strlen(name);

    while (*name == '\\' || *name == '.')
        name++, length--;
    for (at = list; at && *at; at = end ? end + 1 : NULL) {
        end = strchr(at, ',');
        if (strncasecmp(at, name, length) == 0 && at[length] == '=') {
            size_t n = (end ? (size_t)(end - at) : strlen(at)) - length - 1;
            snprintf(path, sizeof path, "%.*s", (int)n, at + length + 1);
            return path;
        }
        if (!end)
            break;
    }
    return NULL;
}

static int port(void *handle)
{
    intptr_t i = (intptr_t)handle - PORT_BASE;
    return i >= 0 && i < MAX_HANDLES && ports[i].fd > 0 ? (int)i : -1;
}

static int event(void *handle)
{
    intptr_t i = (intptr_t)handle - EVENT_BASE;
    return i >= 0 && i < MAX_HANDLES && events[i].used ? (int)i : -1;
}

static void signal_event(void *handle)
{
    int e = event(handle);
    if (e < 0)
        return;
    pthread_mutex_lock(&events[e].lock);
    events[e].set = 1;
    pthread_cond_broadcast(&events[e].cond);
    pthread_mutex_unlock(&events[e].lock);
}

int GetDefaultCommConfig(const char *name, void *config, uint32_t *size)
{
    const char *path = mapped(name);
    (void)config; (void)size;
    return path && access(path, R_OK | W_OK) == 0;
}

void *CreateFile(const char *name, uint32_t access_, uint32_t share, void *security, uint32_t disposition, uint32_t flags, void *template_)
{
    const char *path = mapped(name);
    int i, fd;

    (void)access_; (void)share; (void)security; (void)disposition; (void)flags; (void)template_;
    if (!path || (fd = open(path, O_RDWR | O_NOCTTY)) < 0) {
        errno = ERROR_FILE_NOT_FOUND;
        return (void *)(intptr_t)-1;
    }
    for (i = 0; i < MAX_HANDLES && ports[i].fd > 0; i++)
        ;
    if (i == MAX_HANDLES) {
        close(fd);
        return (void *)(intptr_t)-1;
    }
    memset(&ports[i], 0, sizeof ports[i]);
    ports[i].fd = fd;
    ports[i].dcb.DCBlength = sizeof(DCB);
    ports[i].dcb.BaudRate = 9600;
    ports[i].dcb.ByteSize = 8;
    ports[i].timeout = 500;
    return (void *)(intptr_t)(PORT_BASE + i);
}

void *CreateEventA(void *attributes, int manual, int initial, const char *name)
{
    int i;

    (void)attributes; (void)name;
    for (i = 0; i < MAX_HANDLES && events[i].used; i++)
        ;
    if (i == MAX_HANDLES)
        return NULL;
    events[i].used = 1;
    events[i].set = initial;
    events[i].manual = manual;
    pthread_mutex_init(&events[i].lock, NULL);
    pthread_cond_init(&events[i].cond, NULL);
    return (void *)(intptr_t)(EVENT_BASE + i);
}

int CloseHandle(void *handle)
{
    int i;

    if ((i = port(handle)) >= 0) {
        close(ports[i].fd);
        ports[i].fd = 0;
        return 1;
    }
    if ((i = event(handle)) >= 0) {
        events[i].used = 0;
        return 1;
    }
    return 0;
}

int GetCommState(void *handle, DCB *dcb)
{
    int i = port(handle);
    if (i < 0)
        return 0;
    *dcb = ports[i].dcb;
    return 1;
}

int BuildCommDCB(const char *definition, DCB *dcb)
{
    const char *at;

    if ((at = strstr(definition, "baud=")))
        dcb->BaudRate = atoi(at + 5);
    if ((at = strstr(definition, "parity=")))
        dcb->Parity = at[7] == 'O' || at[7] == 'o' ? 1 : at[7] == 'E' || at[7] == 'e' ? 2 : at[7] == 'M' || at[7] == 'm' ? 3 : at[7] == 'S' || at[7] == 's' ? 4 : 0;
    if ((at = strstr(definition, "data=")))
        dcb->ByteSize = atoi(at + 5);
    if ((at = strstr(definition, "stop=")))
        dcb->StopBits = atoi(at + 5);
    dcb->DCBlength = sizeof(DCB);
    return 1;
}

static speed_t speed(uint32_t baud)
{
    static const struct { uint32_t baud; speed_t speed; } table[] = {
        { 300, B300 }, { 1200, B1200 }, { 2400, B2400 }, { 4800, B4800 }, { 9600, B9600 }, { 19200, B19200 },
        { 38400, B38400 }, { 57600, B57600 }, { 115200, B115200 }, { 230400, B230400 } };
    size_t i;
    for (i = 0; i < sizeof table / sizeof table[0]; i++)
        if (table[i].baud == baud)
            return table[i].speed;
    return 0;
}

int SetCommState(void *handle, DCB *dcb)
{
    int i = port(handle);
    struct termios t;

    if (i < 0 || !speed(dcb->BaudRate) || dcb->ByteSize < 5 || dcb->ByteSize > 8 || dcb->Parity > 4 || dcb->StopBits > 2)
        return 0;
    ports[i].dcb = *dcb;
    if (tcgetattr(ports[i].fd, &t) == 0) {
        cfmakeraw(&t);
        cfsetspeed(&t, speed(dcb->BaudRate));
        t.c_cflag = (t.c_cflag & ~(CSIZE | PARENB | PARODD | CSTOPB)) | CLOCAL | CREAD;
        t.c_cflag |= dcb->ByteSize == 5 ? CS5 : dcb->ByteSize == 6 ? CS6 : dcb->ByteSize == 7 ? CS7 : CS8;
        if (dcb->Parity == 1 || dcb->Parity == 2)
            t.c_cflag |= PARENB | (dcb->Parity == 1 ? PARODD : 0);
        if (dcb->StopBits == 2)
            t.c_cflag |= CSTOPB;
        t.c_iflag = (t.c_iflag & ~(IXON | IXOFF)) | (dcb->Bits1 & 0x100 ? IXON : 0) | (dcb->Bits1 & 0x200 ? IXOFF : 0);
        tcsetattr(ports[i].fd, TCSANOW, &t);
    }
    return 1;
}

int SetupComm(void *handle, uint32_t in, uint32_t out)
{
    (void)in; (void)out;
    return port(handle) >= 0;
}

int SetCommTimeouts(void *handle, COMMTIMEOUTS *timeouts)
{
    int i = port(handle);
    if (i < 0)
        return 0;
    ports[i].timeout = timeouts->ReadTotalTimeoutConstant;
    return 1;
}

int WriteFile(void *handle, const uint8_t *buffer, uint32_t length, uint32_t *written, OVERLAPPED *overlapped)
{
    int i = port(handle);
    ssize_t n;

    if (i < 0 || (n = write(ports[i].fd, buffer, length)) < 0)
        return 0;
    if (written)
        *written = (uint32_t)n;
    if (!overlapped)
        return 1;
    overlapped->Internal = 0;
    overlapped->InternalHigh = (uint32_t)n;
    signal_event(overlapped->hEvent);
    errno = ERROR_IO_PENDING;
    return 0;
}

int ReadFile(void *handle, uint8_t *buffer, uint32_t length, uint32_t *read_, OVERLAPPED *overlapped)
{
    int i = port(handle);
    struct pollfd p;
    ssize_t n = 0;

    if (i < 0)
        return 0;
    p.fd = ports[i].fd;
    p.events = POLLIN;
    if (poll(&p, 1, ports[i].timeout) > 0 && (p.revents & POLLIN))
        n = read(ports[i].fd, buffer, length);
    if (n < 0)
        return 0;
    *read_ = (uint32_t)n;
    if (overlapped)
        overlapped->InternalHigh = (uint32_t)n;
    return 1;
}

int GetOverlappedResult(void *handle, OVERLAPPED *overlapped, uint32_t *transferred, int wait)
{
    (void)handle; (void)wait;
    *transferred = overlapped->InternalHigh;
    return 1;
}

int WaitForSingleObject(void *handle, uint32_t milliseconds)
{
    int e = event(handle), result = 0;
    struct timespec until;

    if (e < 0)
        return -1;
    clock_gettime(CLOCK_REALTIME, &until);
    until.tv_sec += milliseconds / 1000;
    until.tv_nsec += (long)(milliseconds % 1000) * 1000000;
    if (until.tv_nsec >= 1000000000)
        until.tv_sec++, until.tv_nsec -= 1000000000;
    pthread_mutex_lock(&events[e].lock);
    while (!events[e].set && result == 0)
        result = pthread_cond_timedwait(&events[e].cond, &events[e].lock, &until);
    if (events[e].set && !events[e].manual)
        events[e].set = 0;
    pthread_mutex_unlock(&events[e].lock);
    return result ? WAIT_TIMEOUT : 0;
}

int ClearCommError(void *handle, uint32_t *errors, COMSTAT *stat)
{
    int i = port(handle), queued = 0;

    if (i < 0)
        return 0;
    if (errors)
        *errors = 0;
    if (stat) {
        ioctl(ports[i].fd, FIONREAD, &queued);
        memset(stat, 0, sizeof *stat);
        stat->cbInQue = queued;
    }
    return 1;
}

int PurgeComm(void *handle, uint32_t flags)
{
    int i = port(handle);
    if (i < 0)
        return 0;
    if (flags & 0x8)
        tcflush(ports[i].fd, TCIFLUSH);
    if (flags & 0x4)
        tcflush(ports[i].fd, TCOFLUSH);
    return 1;
}

/* The modem lines: the port's own where it has them, else RTS and DTR looped back to CTS and DSR. */
int GetCommModemStatus(void *handle, uint32_t *status)
{
    int i = port(handle), lines;

    if (i < 0)
        return 0;
    if (ioctl(ports[i].fd, TIOCMGET, &lines) < 0)
        lines = (ports[i].lines & TIOCM_RTS ? TIOCM_CTS : 0) | (ports[i].lines & TIOCM_DTR ? TIOCM_DSR | TIOCM_CD : 0);
    *status = (lines & TIOCM_CTS ? 0x10 : 0) | (lines & TIOCM_DSR ? 0x20 : 0) | (lines & TIOCM_RI ? 0x40 : 0) | (lines & TIOCM_CD ? 0x80 : 0);
    return 1;
}

int EscapeCommFunction(void *handle, uint32_t function)
{
    int i = port(handle), line;

    if (i < 0)
        return 0;
    line = function == 3 || function == 4 ? TIOCM_RTS : function == 5 || function == 6 ? TIOCM_DTR : 0;
    if (!line)
        return function == 8 || function == 9 || function == 1 || function == 2;
    if (function == 3 || function == 5)
        ports[i].lines |= line;
    else
        ports[i].lines &= ~line;
    ioctl(ports[i].fd, function == 3 || function == 5 ? TIOCMBIS : TIOCMBIC, &line);
    return 1;
}

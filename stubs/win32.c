/*
 * win32.c: a stand-in for Windows' kernel32.dll and tapi32.dll, for running the component under Mono
 * on Linux. App.dll.config maps "kernel32.dll", "KERNEL32.dll" and "tapi32.dll" to libwin32stub.so,
 * built from this file. Only the entries the component calls are here, and they do the real work:
 *  - files are Linux files (backslashes in paths become '/');
 *  - port "COMn" (also "\\.\COMn") is the device that the environment variable GALLAVIO_COMn names,
 *    e.g. one end of a socat pseudo-terminal pair; it is opened raw and non-blocking;
 *  - the modem and its telephone line are a plain stand-in device: GALLAVIO_LINES lists the lines as
 *    "name=port;..." (e.g. "Modem A=COM3;Modem B=COM4"). A dialled call connects at once; on an owned
 *    line with no call, bytes arriving on its port make an offered call, and they stay queued.
 * Handles are small positive ints from one table shared by files, ports, events, lines and calls.
 * Strings arrive as UTF-8. The last error is kept per thread and also left in errno, where Mono's
 * SetLastError:=True picks it up for Marshal.GetLastWin32Error. Nothing ever completes as pending.
 */
#define _GNU_SOURCE
#include <errno.h>
#include <fcntl.h>
#include <poll.h>
#include <pthread.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <ctype.h>
#include <sys/ioctl.h>
#include <sys/stat.h>
#include <sys/utsname.h>
#include <termios.h>
#include <time.h>
#include <unistd.h>

/* The structures laid out as the component declares them. */
#pragma pack(push, 1)
typedef struct { int len, baud; unsigned flags; short res, xonlim, xofflim;
                 unsigned char bytesize, parity, stopbits, xon, xoff, err, eof, evt; short res1; } DCB;
typedef struct { int bits, inque, outque; } COMSTAT;
typedef struct { int internal, internalHigh, offset, offsetHigh, event; } OVERLAPPED;
typedef struct { int size, major, minor, build, platform; char csd[128]; } OSVERSIONINFO;
#pragma pack(pop)

enum { FILEH = 1, PORT = 2, EVENT = 4, APP = 8, LINE = 16, CALL = 32 };
enum { LINE_CALLSTATE = 2, LINE_REPLY = 12 };
enum { IDLE = 1, OFFERING = 2, DIALING = 16, CONNECTED = 256, DISCONNECTED = 16384 };
#define LINEERR_BADDEVICEID      ((int)0x80000002)
#define LINEERR_INVALAPPHANDLE   ((int)0x80000014)
#define LINEERR_INVALCALLHANDLE  ((int)0x80000018)
#define LINEERR_INVALCALLSTATE   ((int)0x8000001C)
#define LINEERR_INVALLINEHANDLE  ((int)0x8000002B)
#define LINEERR_OPERATIONFAILED  ((int)0x80000048)
#define NH 256

typedef struct {
    int kind, fd;                   /* fd: of a file or port; a line's own view of its port */
    char port[16];                  /* port, line: "COM3" */
    DCB dcb; int timeouts[5], mask; /* port */
    int sig, manual;                /* event */
    int inst, stop;                 /* line: callback instance, watcher stop */
    pthread_t watcher;
    int line, state;                /* call: its line handle, its call state */
} Handle;

typedef void (*Callback)(int hDevice, int msg, int inst, int p1, int p2, int p3);
typedef struct { int ticket, n, m[3][5]; } Job; /* messages: hDevice, msg, instance, param1, param2 */

static Handle h[NH + 1];                        /* h[0] is never handed out */
static pthread_mutex_t mu = PTHREAD_MUTEX_INITIALIZER;
static pthread_cond_t cv = PTHREAD_COND_INITIALIZER;
static __thread int lasterr;
static struct { char name[64], port[16]; } lines[16];
static int nlines, reqid, tickets, serving;
static Callback cb;
static const int bauds[][2] = { {110, B110}, {300, B300}, {600, B600}, {1200, B1200}, {2400, B2400},
    {4800, B4800}, {9600, B9600}, {19200, B19200}, {38400, B38400}, {57600, B57600},
    {115200, B115200}, {230400, B230400}, {460800, B460800}, {921600, B921600} };
#define NB (int)(sizeof bauds / sizeof bauds[0])

static int fail(int e) { lasterr = errno = e; return 0; }

static int werr(void)
{
    return errno == ENOENT ? 2 : errno == ENOTDIR ? 3 : errno == EACCES || errno == EPERM ? 5
         : errno == EEXIST ? 80 : errno == EBUSY ? 32 : 31;
}

/* A handle of one of the kinds given, or NULL. */
static Handle *get(int x, int kinds) { return x > 0 && x <= NH && (h[x].kind & kinds) ? &h[x] : NULL; }

/* A free slot, taken in turn so that a stale handle is not soon reused; 0 when all are taken. Under mu. */
static int alloc(int kind)
{
    static int next;
    for (int i = 0; i < NH; i++) {
        int x = next++ % NH + 1;
        if (!h[x].kind) { memset(&h[x], 0, sizeof h[x]); h[x].kind = kind; h[x].fd = -1; return x; }
    }
    return 0;
}

/* An OVERLAPPED passed as the Integer 0 is a null pointer; only its low 32 bits are sure to be 0. */
static OVERLAPPED *ovl(OVERLAPPED *o) { return (uint32_t)(uintptr_t)o ? o : NULL; }

static void set_event(int x)
{
    pthread_mutex_lock(&mu);
    if (get(x, EVENT)) { h[x].sig = 1; pthread_cond_broadcast(&cv); }
    pthread_mutex_unlock(&mu);
}

/* Every read and write completes at once: the count goes where GetOverlappedResult finds it. */
static void complete(OVERLAPPED *o, int n)
{
    if (!(o = ovl(o))) return;
    o->internal = 0; o->internalHigh = n;
    set_event(o->event);
}

/* The device that GALLAVIO_COMn names for port "COMn". */
static const char *device(const char *port)
{
    char var[48];
    snprintf(var, sizeof var, "GALLAVIO_COM%s", port + 3);
    return getenv(var);
}

/* ---------------------------------------------------------------- files and ports */

static int open_port(const char *port)
{
    const char *dev = device(port);
    struct termios t;
    int fd, x, i;
    if (!dev) return fail(2), -1;
    if ((fd = open(dev, O_RDWR | O_NOCTTY | O_NONBLOCK | O_CLOEXEC)) < 0) return fail(werr()), -1;
    pthread_mutex_lock(&mu);
    if (!(x = alloc(PORT))) { pthread_mutex_unlock(&mu); close(fd); return fail(4), -1; }
    h[x].fd = fd;
    snprintf(h[x].port, sizeof h[x].port, "COM%s", port + 3);
    h[x].dcb = (DCB){ 28, 9600, 1 | 0x10 | 0x1000, 0, 2048, 512, 8, 0, 0, 17, 19 };
    if (!tcgetattr(fd, &t)) {
        cfmakeraw(&t);
        t.c_cflag |= CLOCAL | CREAD;
        tcsetattr(fd, TCSANOW, &t);
        for (i = 0; i < NB; i++) if (bauds[i][1] == (int)cfgetospeed(&t)) h[x].dcb.baud = bauds[i][0];
    }
    pthread_mutex_unlock(&mu);
    return x;
}

int CreateFile(const char *name, unsigned access, int share, int security, int disposition, int flags, int tmpl)
{
    static const int how[] = { 0, O_CREAT | O_EXCL, O_CREAT | O_TRUNC, 0, O_CREAT, O_TRUNC };
    char path[4096], *p;
    int fd, x, mode;
    if (!strncmp(name, "\\\\.\\", 4)) name += 4;
    if (!strncasecmp(name, "COM", 3) && name[3] && !name[3 + strspn(name + 3, "0123456789")])
        return open_port(name);
    if (disposition < 1 || disposition > 5) return fail(87), -1;
    snprintf(path, sizeof path, "%s", name);
    for (p = path; (p = strchr(p, '\\')); ) *p = '/';
    mode = (access & 0xC0000000) == 0xC0000000 ? O_RDWR : access & 0x40000000 ? O_WRONLY : O_RDONLY;
    if ((fd = open(path, mode | how[disposition] | O_CLOEXEC, 0666)) < 0) return fail(werr()), -1;
    pthread_mutex_lock(&mu);
    if ((x = alloc(FILEH))) h[x].fd = fd;
    pthread_mutex_unlock(&mu);
    if (!x) { close(fd); return fail(4), -1; }
    return x;
}

/* Files, ports and events; -1 and stale handles are refused, nothing else happens to them. */
int CloseHandle(intptr_t handle)
{
    Handle *p;
    int fd;
    pthread_mutex_lock(&mu);
    if (!(p = get((int)handle, FILEH | PORT | EVENT))) { pthread_mutex_unlock(&mu); return fail(6); }
    fd = p->fd;
    p->kind = 0;
    pthread_mutex_unlock(&mu);
    if (fd >= 0) close(fd);
    return 1;
}

/* A file read fills the buffer up to the end of the file; a port read returns what is queued, at
 * once whatever the timeouts say (the component asks only for what ClearCommError reports). */
int ReadFile(int x, char *buf, int n, int *got, OVERLAPPED *o)
{
    Handle *p = get(x, FILEH | PORT);
    int k = 0, r = 0;
    if (!p) return fail(6);
    while (k < n && (r = read(p->fd, buf + k, n - k)) > 0) {
        k += r;
        if (p->kind == PORT) break;
    }
    if (r < 0 && errno != EAGAIN && !k) return fail(werr());
    *got = k;
    complete(o, k);
    return 1;
}

/* Writes all bytes; on a port it waits while the device is full. */
int WriteFile(int x, const char *buf, int n, int *done, OVERLAPPED *o)
{
    Handle *p = get(x, FILEH | PORT);
    struct pollfd q;
    int k = 0, r;
    if (!p) return fail(6);
    while (k < n) {
        if ((r = write(p->fd, buf + k, n - k)) > 0) k += r;
        else if (r < 0 && errno == EAGAIN) {
            q.fd = p->fd; q.events = POLLOUT;
            if (poll(&q, 1, 5000) <= 0) break;
        } else if (!(r < 0 && errno == EINTR)) break;
    }
    *done = k;
    complete(o, k);
    return k == n ? 1 : fail(errno == EAGAIN ? 1121 : werr());
}

int GetFileSize(int x, int *high)
{
    Handle *p = get(x, FILEH | PORT);
    struct stat st;
    if (!p || fstat(p->fd, &st)) return fail(6), -1;
    if (high) *high = (int)((long long)st.st_size >> 32);
    return (int)st.st_size;
}

/* The component passes 0 (no high part) as lpDistanceToMoveHigh; the methods are SEEK_SET/CUR/END. */
int SetFilePointer(int x, int distance, int high, int method)
{
    Handle *p = get(x, FILEH);
    off_t r;
    if (!p) return fail(6), -1;
    if ((r = lseek(p->fd, distance, method)) < 0) return fail(131), -1;
    return (int)r;
}

/* ---------------------------------------------------------------- comm settings */

/* Applies the DCB to the device's termios where it is a tty; otherwise the DCB is only kept. */
static int apply(Handle *p)
{
    DCB *d = &p->dcb;
    struct termios t;
    int i, m;
    if (tcgetattr(p->fd, &t)) return 1;
    for (i = 0; i < NB && bauds[i][0] != d->baud; i++);
    if (i == NB) return 0;
    cfsetspeed(&t, bauds[i][1]);
    t.c_cflag &= ~(CSIZE | PARENB | PARODD | CMSPAR | CSTOPB | CRTSCTS);
    t.c_cflag |= d->bytesize == 5 ? CS5 : d->bytesize == 6 ? CS6 : d->bytesize == 7 ? CS7 : CS8;
    if (d->parity) t.c_cflag |= PARENB | (d->parity % 2 ? PARODD : 0) | (d->parity > 2 ? CMSPAR : 0);
    if (d->stopbits) t.c_cflag |= CSTOPB;
    if (d->flags & (4 | 0x2000)) t.c_cflag |= CRTSCTS;              /* fOutxCtsFlow, RTS handshake */
    t.c_iflag &= ~(IXON | IXOFF);
    t.c_iflag |= (d->flags & 0x100 ? IXON : 0) | (d->flags & 0x200 ? IXOFF : 0);
    if (d->flags & 0x300) { t.c_cc[VSTART] = d->xon; t.c_cc[VSTOP] = d->xoff; }
    m = TIOCM_DTR;
    ioctl(p->fd, (d->flags & 0x30) == 0x10 ? TIOCMBIS : TIOCMBIC, &m); /* fDtrControl enable */
    m = TIOCM_RTS;
    ioctl(p->fd, (d->flags & 0x3000) == 0x1000 ? TIOCMBIS : TIOCMBIC, &m); /* fRtsControl enable */
    return !tcsetattr(p->fd, TCSANOW, &t);
}

int GetCommState(int x, DCB *d)
{
    Handle *p = get(x, PORT);
    if (!p) return fail(6);
    *d = p->dcb;
    return 1;
}

int SetCommState(int x, const DCB *d)
{
    Handle *p = get(x, PORT);
    if (!p) return fail(6);
    p->dcb = *d;
    return apply(p) ? 1 : fail(87);
}

/* "baud=115200 parity=n data=8 stop=1" */
int BuildCommDCB(const char *def, DCB *d)
{
    char k[16], v[16];
    const char *q;
    int n;
    while (sscanf(def, " %15[^= ]=%15s%n", k, v, &n) == 2) {
        def += n;
        if (!strcasecmp(k, "baud")) d->baud = atoi(v);
        else if (!strcasecmp(k, "data")) d->bytesize = atoi(v);
        else if (!strcasecmp(k, "stop")) d->stopbits = !strcmp(v, "1.5") ? 1 : atoi(v) == 2 ? 2 : 0;
        else if (!strcasecmp(k, "parity") && (q = strchr("noems", tolower(*v)))) d->parity = q - "noems";
        else return fail(87);
    }
    d->flags |= 1;
    return 1;
}

int SetupComm(int x, int in, int out) { return get(x, PORT) ? 1 : fail(6); }

int SetCommTimeouts(int x, const int *t)
{
    Handle *p = get(x, PORT);
    if (!p) return fail(6);
    memcpy(p->timeouts, t, sizeof p->timeouts);
    return 1;
}

int SetCommMask(int x, int mask)
{
    Handle *p = get(x, PORT);
    if (!p) return fail(6);
    p->mask = mask;
    return 1;
}

/* 1 SETXOFF, 2 SETXON, 3 SETRTS, 4 CLRRTS, 5 SETDTR, 6 CLRDTR, 8 SETBREAK, 9 CLRBREAK; a device
 * without modem lines ignores them. */
int EscapeCommFunction(int x, int func)
{
    Handle *p = get(x, PORT);
    int m = func < 5 ? TIOCM_RTS : TIOCM_DTR;
    if (!p || func < 1 || func > 9) return fail(p ? 87 : 6);
    if (func <= 2) tcflow(p->fd, func == 1 ? TCOOFF : TCOON);
    else if (func <= 6) ioctl(p->fd, func % 2 ? TIOCMBIS : TIOCMBIC, &m);
    else if (func >= 8) ioctl(p->fd, func == 8 ? TIOCSBRK : TIOCCBRK);
    return 1;
}

int ClearCommError(int x, int *errors, COMSTAT *st)
{
    Handle *p = get(x, PORT);
    int in = 0, out = 0;
    if (p) { ioctl(p->fd, FIONREAD, &in); ioctl(p->fd, TIOCOUTQ, &out); }
    if (errors) *errors = 0;
    if (st) { st->bits = 0; st->inque = in; st->outque = out; }
    return p ? 1 : fail(6);
}

/* 8 PURGE_RXCLEAR drops the input queue, 4 PURGE_TXCLEAR the output queue. */
int PurgeComm(int x, int flags)
{
    Handle *p = get(x, PORT);
    if (!p) return fail(6);
    if (flags & 8) tcflush(p->fd, TCIFLUSH);
    if (flags & 4) tcflush(p->fd, TCOFLUSH);
    return 1;
}

/* CTS &H10, DSR &H20, RING &H40, RLSD &H80: the device's lines where it has them; otherwise the
 * stand-in's: CTS and DSR while the port is open, RING while a call is offered on a line of this
 * port, RLSD while one is connected. */
int GetCommModemStatus(int x, int *status)
{
    Handle *p = get(x, PORT);
    int m, s = 0x30, i;
    if (!p) return fail(6);
    if (!ioctl(p->fd, TIOCMGET, &m))
        s = (m & TIOCM_CTS ? 0x10 : 0) | (m & TIOCM_DSR ? 0x20 : 0) | (m & TIOCM_RNG ? 0x40 : 0)
          | (m & TIOCM_CAR ? 0x80 : 0);
    else {
        pthread_mutex_lock(&mu);
        for (i = 1; i <= NH; i++)
            if (h[i].kind == CALL && !strcasecmp(h[h[i].line].port, p->port))
                s |= h[i].state == OFFERING ? 0x40 : h[i].state == CONNECTED ? 0x80 : 0;
        pthread_mutex_unlock(&mu);
    }
    *status = s;
    return 1;
}

/* ---------------------------------------------------------------- events and the rest */

int CreateEvent(int security, int manual, int initial, const char *name)
{
    int x;
    pthread_mutex_lock(&mu);
    if ((x = alloc(EVENT))) { h[x].manual = manual; h[x].sig = initial; }
    pthread_mutex_unlock(&mu);
    return x ? x : fail(4);
}

/* 0 signalled, 258 timeout; -1 ms waits for ever. An auto-reset event is reset by the wait. */
int WaitForSingleObject(int x, int ms)
{
    struct timespec end;
    Handle *p;
    int r;
    clock_gettime(CLOCK_REALTIME, &end);
    end.tv_sec += ms / 1000;
    if ((end.tv_nsec += ms % 1000 * 1000000L) >= 1000000000L) { end.tv_sec++; end.tv_nsec -= 1000000000L; }
    pthread_mutex_lock(&mu);
    while ((p = get(x, EVENT)) && !p->sig)
        if (ms < 0) pthread_cond_wait(&cv, &mu);
        else if (pthread_cond_timedwait(&cv, &mu, &end)) break;
    r = !p ? -1 : p->sig ? 0 : 258;
    if (!r && !p->manual) p->sig = 0;
    pthread_mutex_unlock(&mu);
    return r == -1 ? fail(6), -1 : r;
}

/* Nothing is ever pending here: every read and write has completed. */
int CancelIo(int x) { return get(x, FILEH | PORT) ? 1 : fail(6); }

int GetOverlappedResult(int x, OVERLAPPED *o, int *n, int wait)
{
    if (!get(x, FILEH | PORT)) return fail(6);
    *n = o->internalHigh;
    return 1;
}

void Sleep(int ms)
{
    struct timespec t = { ms / 1000, ms % 1000 * 1000000L };
    if (ms > 0) nanosleep(&t, NULL);
}

int GetLastError(void) { return lasterr; }

/* Platform 2 (NT); the version numbers and name are the running kernel's. */
int GetVersionEx(OSVERSIONINFO *v)
{
    struct utsname u;
    uname(&u);
    v->major = v->minor = v->build = 0;
    sscanf(u.release, "%d.%d.%d", &v->major, &v->minor, &v->build);
    v->platform = 2;
    snprintf(v->csd, sizeof v->csd, "%s", u.sysname);
    return 1;
}

/* ---------------------------------------------------------------- tapi32 */

/* Jobs deliver their messages to the callback from their own thread, in the order they were made,
 * one at a time; a call's state changes as its LINE_CALLSTATE is delivered. */
static void *deliver(void *a)
{
    Job *j = a;
    Handle *c;
    Callback f;
    pthread_mutex_lock(&mu);
    while (j->ticket != serving) pthread_cond_wait(&cv, &mu);
    pthread_mutex_unlock(&mu);
    for (int i = 0; i < j->n; i++) {
        int *m = j->m[i];
        usleep(50000);                           /* a modem takes a moment */
        pthread_mutex_lock(&mu);
        if (m[1] == LINE_CALLSTATE && (c = get(m[0], CALL))) c->state = m[3];
        f = cb;
        pthread_mutex_unlock(&mu);
        if (f) f(m[0], m[1], m[2], m[3], m[4], 0);
    }
    pthread_mutex_lock(&mu);
    serving++;
    pthread_cond_broadcast(&cv);
    pthread_mutex_unlock(&mu);
    free(j);
    return NULL;
}

/* Adds a message to job j (a new job when NULL). Under mu. */
static Job *add(Job *j, int dev, int msg, int inst, int p1, int p2)
{
    if (!j) { j = calloc(1, sizeof *j); j->ticket = tickets++; }
    int *m = j->m[j->n++];
    m[0] = dev; m[1] = msg; m[2] = inst; m[3] = p1; m[4] = p2;
    return j;
}

static void start(Job *j)
{
    pthread_t t;
    pthread_create(&t, NULL, deliver, j);
    pthread_detach(t);
}

/* An owned line with no live call: bytes queued on its port (looked at, not read) offer a call. */
static void *watch(void *a)
{
    int x = (int)(intptr_t)a, n, i, busy;
    Job *j;
    for (;;) {
        usleep(100000);
        pthread_mutex_lock(&mu);
        if (h[x].stop) break;
        for (busy = 0, i = 1; i <= NH; i++) busy |= h[i].kind == CALL && h[i].line == x && h[i].state != IDLE;
        j = NULL;
        if (!busy && !ioctl(h[x].fd, FIONREAD, &n) && n > 0) {
            i = alloc(CALL);
            h[i].line = x;
            j = add(NULL, i, LINE_CALLSTATE, h[x].inst, OFFERING, 0);
        }
        pthread_mutex_unlock(&mu);
        if (j) start(j);
    }
    pthread_mutex_unlock(&mu);
    return NULL;
}

static int init(int *app, Callback f, int *numDevs)
{
    const char *s = getenv("GALLAVIO_LINES");
    pthread_mutex_lock(&mu);
    for (nlines = 0; s && *s && nlines < 16; s += *s == ';') {
        if (sscanf(s, " %63[^=;]=%15[^;]", lines[nlines].name, lines[nlines].port) == 2) nlines++;
        s += strcspn(s, ";");
    }
    *app = alloc(APP);
    cb = f;
    *numDevs = nlines;
    pthread_mutex_unlock(&mu);
    return 0;
}

/* apiVersion is left alone: one declaration passes it by value, the other by reference. */
int lineInitializeEx(int *app, int instance, Callback f, const char *appName, int *numDevs, void *apiVersion, void *params)
{
    return init(app, f, numDevs);
}

int lineInitialize(int *app, int instance, Callback f, const char *appName, int *numDevs)
{
    return init(app, f, numDevs);
}

int lineNegotiateAPIVersion(int app, int dev, int low, int high, int *version, int *extension)
{
    if (dev < 0 || dev >= nlines) return LINEERR_BADDEVICEID;
    *version = high;
    memset(extension, 0, 16);
    return 0;
}

/* LINEDEVCAPS: 252 bytes of fixed part; the line name follows it when dwTotalSize has room. */
int lineGetDevCaps(int app, int dev, int version, int ext, char *caps)
{
    int *c = (int *)caps, len;
    if (dev < 0 || dev >= nlines) return LINEERR_BADDEVICEID;
    len = strlen(lines[dev].name) + 1;
    c[1] = 252 + len;                            /* dwNeededSize */
    c[2] = 252;                                  /* dwUsedSize */
    c[8] = c[9] = 0;                             /* dwLineNameSize, dwLineNameOffset */
    c[10] = 1;                                   /* dwStringFormat: ASCII */
    c[15] = 16;                                  /* dwMediaModes: datamodem */
    if (c[0] >= 252 + len) {
        memcpy(caps + 252, lines[dev].name, len);
        c[2] = 252 + len; c[8] = len; c[9] = 252;
    }
    return 0;
}

/* Owner privilege (4) starts the watcher for incoming calls on the line's port. */
int lineOpen(int app, int dev, int *line, int version, int ext, int instance, int privileges, int mediaModes, void *params)
{
    const char *d;
    int x;
    if (dev < 0 || dev >= nlines) return LINEERR_BADDEVICEID;
    pthread_mutex_lock(&mu);
    x = alloc(LINE);
    h[x].inst = instance;
    snprintf(h[x].port, sizeof h[x].port, "%s", lines[dev].port);
    if ((privileges & 4) && (d = device(h[x].port)) && (h[x].fd = open(d, O_RDONLY | O_NOCTTY | O_NONBLOCK | O_CLOEXEC)) >= 0)
        pthread_create(&h[x].watcher, NULL, watch, (void *)(intptr_t)x);
    *line = x;
    pthread_mutex_unlock(&mu);
    return 0;
}

/* Select 1 (line): the port name. Select 4 (call): a comm handle opened on the call's port, 4 bytes. */
int lineGetID(int line, int address, int call, int select, char *vs, const char *deviceClass)
{
    int *v = (int *)vs, len, fmt = 1, x;
    char port[16];
    Handle *l, *c;
    pthread_mutex_lock(&mu);
    l = select == 4 ? ((c = get(call, CALL)) ? &h[c->line] : NULL) : get(line, LINE);
    if (l) snprintf(port, sizeof port, "%s", l->port);
    pthread_mutex_unlock(&mu);
    if (!l) return select == 4 ? LINEERR_INVALCALLHANDLE : LINEERR_INVALLINEHANDLE;
    if (select == 4) {
        if ((x = open_port(port)) < 0) return LINEERR_OPERATIONFAILED;
        memcpy(port, &x, 4);
        len = 4; fmt = 3;                        /* binary */
    } else len = strlen(port) + 1;
    v[1] = 24 + len;                             /* dwNeededSize */
    v[2] = 24; v[4] = v[5] = 0;
    if (v[0] >= 24 + len) {
        memcpy(vs + 24, port, len);
        v[2] = 24 + len; v[3] = fmt; v[4] = len; v[5] = 24;
    }
    return 0;
}

/* Dials nothing: the call goes DIALING, then CONNECTED. Returns the request id of its LINE_REPLY. */
int lineMakeCall(int line, int *call, const char *address, int country, void *params)
{
    Handle *l;
    Job *j;
    int c, id;
    pthread_mutex_lock(&mu);
    if (!(l = get(line, LINE))) { pthread_mutex_unlock(&mu); return LINEERR_INVALLINEHANDLE; }
    c = alloc(CALL);
    h[c].line = line;
    *call = c;
    id = ++reqid;
    j = add(NULL, 0, LINE_REPLY, l->inst, id, 0);
    add(j, c, LINE_CALLSTATE, l->inst, DIALING, 0);
    add(j, c, LINE_CALLSTATE, l->inst, CONNECTED, 0);
    pthread_mutex_unlock(&mu);
    start(j);
    return id;
}

int lineAnswer(int call, const char *userInfo, int size)
{
    Handle *c;
    Job *j;
    int id;
    pthread_mutex_lock(&mu);
    if (!(c = get(call, CALL)) || c->state != OFFERING) {
        pthread_mutex_unlock(&mu);
        return c ? LINEERR_INVALCALLSTATE : LINEERR_INVALCALLHANDLE;
    }
    id = ++reqid;
    j = add(NULL, 0, LINE_REPLY, h[c->line].inst, id, 0);
    add(j, call, LINE_CALLSTATE, h[c->line].inst, CONNECTED, 0);
    pthread_mutex_unlock(&mu);
    start(j);
    return id;
}

/* A live call goes DISCONNECTED (normal) and IDLE. */
int lineDrop(int call, const char *userInfo, int size)
{
    Handle *c;
    Job *j;
    int id, inst;
    pthread_mutex_lock(&mu);
    if (!(c = get(call, CALL))) { pthread_mutex_unlock(&mu); return LINEERR_INVALCALLHANDLE; }
    id = ++reqid;
    inst = h[c->line].inst;
    j = add(NULL, 0, LINE_REPLY, inst, id, 0);
    if (c->state != IDLE && c->state != DISCONNECTED) {
        add(j, call, LINE_CALLSTATE, inst, DISCONNECTED, 1);
        add(j, call, LINE_CALLSTATE, inst, IDLE, 0);
    }
    pthread_mutex_unlock(&mu);
    start(j);
    return id;
}

int lineDeallocateCall(int call)
{
    int r = LINEERR_INVALCALLHANDLE;
    pthread_mutex_lock(&mu);
    if (get(call, CALL)) { h[call].kind = 0; r = 0; }
    pthread_mutex_unlock(&mu);
    return r;
}

/* Stops the line's watcher and drops its calls. */
int lineClose(int line)
{
    Handle *l;
    int i;
    pthread_mutex_lock(&mu);
    if (!(l = get(line, LINE)) || l->stop) { pthread_mutex_unlock(&mu); return LINEERR_INVALLINEHANDLE; }
    l->stop = 1;
    pthread_mutex_unlock(&mu);
    if (l->fd >= 0) { pthread_join(l->watcher, NULL); close(l->fd); }
    pthread_mutex_lock(&mu);
    for (i = 1; i <= NH; i++) if (h[i].kind == CALL && h[i].line == line) h[i].kind = 0;
    l->kind = 0;
    pthread_mutex_unlock(&mu);
    return 0;
}

/* Closes every line; messages still queued are not delivered. */
int lineShutdown(int app)
{
    pthread_mutex_lock(&mu);
    if (!get(app, APP)) { pthread_mutex_unlock(&mu); return LINEERR_INVALAPPHANDLE; }
    h[app].kind = 0;
    cb = NULL;
    pthread_mutex_unlock(&mu);
    for (int i = 1; i <= NH; i++) if (h[i].kind == LINE) lineClose(i);
    return 0;
}

/* The dialing-properties dialog: the stand-in line has none to show. */
int lineTranslateDialog(int app, int dev, int version, int owner, const char *address)
{
    return dev < 0 || dev >= nlines ? LINEERR_BADDEVICEID : 0;
}

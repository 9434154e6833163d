/*
 * coredll.c - a stand-in for Windows CE's coredll.dll that lets the two components run on Linux/Mono.
 *
 * Built as "coredll.dll" next to the assemblies that run; Mono's P/Invoke loads it by that name.
 * It carries only the entry points the code calls, done over POSIX:
 *   files  - CreateFile, ReadFile, WriteFile, SetFilePointer, GetFileSize, CloseHandle
 *            ('\' in a path is a separator);
 *   ports  - CreateFile("COMn" or "COMn:") opens the device named by the environment variable COREDLL_COMn
 *            (for example one end of a socat pty pair) in raw mode; SetupComm, GetCommState, SetCommState,
 *            ClearCommError, PurgeComm, ReadFile (returns at once with what
 *            has arrived), WriteFile (writes all); an OVERLAPPED call completes at once, and a read keeps
 *            its count there (InternalHigh) for GetOverlappedResult;
 *   lines  - the environment variable COREDLL_COMn_LINES names a text file holding one decimal word:
 *            input lines CTS 16, DSR 32, RING 64, RLSD 128 (written by the far end) and output lines
 *            DTR 1, RTS 2, BREAK 4 (written here by EscapeCommFunction); GetCommModemStatus reads the input lines;
 *   misc   - Sleep, GetLastError, WaitForSingleObject (returns at once).
 * Handles, sizes and BOOLs are 32-bit ints; strings arrive as char* (UTF-8). Handle values only grow.
 */
#define _GNU_SOURCE
#include <ctype.h>
#include <errno.h>
#include <fcntl.h>
#include <poll.h>
#include <pthread.h>
#include <sched.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/ioctl.h>
#include <sys/stat.h>
#include <termios.h>
#include <time.h>
#include <unistd.h>

#define INVALID_HANDLE (-1)
#define PORT_QUEUE_MAX 4096
#define LINES_IN  (16 | 32 | 64 | 128)
#define LINES_OUT (1 | 2 | 4)

typedef struct {            /* DCB, 28 bytes */
    int32_t DCBlength, BaudRate;
    uint32_t bits;
    int16_t wReserved, XonLim, XoffLim;
    uint8_t ByteSize, Parity, StopBits;
    char XonChar, XoffChar, ErrorChar, EofChar, EvtChar;
    int16_t wReserved1;
} DCB;

typedef struct { int32_t bits, cbInQue, cbOutQue; } COMSTAT;

typedef struct {
    int used, fd, is_port, port;
    char *lines;            /* lines-file path, or NULL */
    DCB dcb;
} Entry;

static pthread_mutex_t lock = PTHREAD_MUTEX_INITIALIZER;        /* the handle table */
static pthread_mutex_t lines_lock = PTHREAD_MUTEX_INITIALIZER;  /* read-modify-write of a lines file */
static Entry *table;
static int table_len;       /* handle h is table[h - 3] */
static __thread int last_error;

static void set_error_from_errno(void)
{
    switch (errno) {
    case ENOENT: case ENOTDIR: last_error = 2; break;         /* ERROR_FILE_NOT_FOUND */
    case EACCES: case EPERM: case EISDIR: last_error = 5; break;
    case EEXIST: last_error = 80; break;                      /* ERROR_FILE_EXISTS */
    case EBADF: last_error = 6; break;
    default: last_error = 31; break;                          /* ERROR_GEN_FAILURE */
    }
}

/* Copies the entry of an open handle; 0 (and ERROR_INVALID_HANDLE) when there is none. */
static int lookup(int h, Entry *out)
{
    int ok = 0;
    pthread_mutex_lock(&lock);
    if (h >= 3 && h - 3 < table_len && table[h - 3].used) { *out = table[h - 3]; ok = 1; }
    pthread_mutex_unlock(&lock);
    if (!ok) last_error = 6;
    return ok;
}

static int add_handle(const Entry *e)
{
    int h = INVALID_HANDLE;
    pthread_mutex_lock(&lock);
    Entry *t = realloc(table, (table_len + 1) * sizeof *t);
    if (t) { table = t; table[table_len] = *e; table[table_len].used = 1; h = 3 + table_len++; }
    pthread_mutex_unlock(&lock);
    return h;
}

/* ---- modem lines file ---- */

static int lines_read(const char *path, int *word)
{
    for (int tries = 0; tries < 20; tries++) {   /* the far end may be rewriting it just now */
        FILE *f = fopen(path, "r");
        if (!f) return 0;
        int ok = fscanf(f, "%d", word) == 1;
        fclose(f);
        if (ok) return 1;
        usleep(2000);
    }
    return 0;
}

static void lines_write(const char *path, int word)
{
    char tmp[4096];
    snprintf(tmp, sizeof tmp, "%s.%d.tmp", path, (int)getpid());
    FILE *f = fopen(tmp, "w");
    if (!f) return;
    fprintf(f, "%d\n", word);
    if (fclose(f) == 0) rename(tmp, path); else unlink(tmp);
}

/* ---- files and ports ---- */

/* "COMn" or "COMn:" (any case) -> n, else -1. */
static int port_number(const char *name)
{
    if (strncasecmp(name, "COM", 3) != 0 || !isdigit((unsigned char)name[3])) return -1;
    char *end;
    long n = strtol(name + 3, &end, 10);
    if (*end == ':') end++;
    return *end == '\0' && n >= 0 && n < 1000000 ? (int)n : -1;
}

static const struct { int baud; speed_t speed; } speeds[] = {
    { 110, B110 }, { 300, B300 }, { 600, B600 }, { 1200, B1200 }, { 2400, B2400 }, { 4800, B4800 },
    { 9600, B9600 }, { 19200, B19200 }, { 38400, B38400 }, { 57600, B57600 }, { 115200, B115200 },
    { 230400, B230400 }, { 460800, B460800 }, { 921600, B921600 },
};
#define NSPEEDS ((int)(sizeof speeds / sizeof speeds[0]))

/* The DCB of a freshly opened port: line settings from termios, the rest Windows' defaults.
   Afterwards GetCommState gives back what SetCommState stored (a pty keeps only speed and stop bits). */
static void dcb_from_termios(int fd, DCB *dcb)
{
    struct termios tio;
    memset(dcb, 0, sizeof *dcb);
    dcb->DCBlength = sizeof(DCB);
    dcb->BaudRate = 9600;
    dcb->bits = 1;              /* fBinary */
    dcb->ByteSize = 8;
    dcb->XonChar = 17;
    dcb->XoffChar = 19;
    if (tcgetattr(fd, &tio) != 0) return;
    speed_t s = cfgetospeed(&tio);
    for (int i = 0; i < NSPEEDS; i++) if (speeds[i].speed == s) dcb->BaudRate = speeds[i].baud;
    tcflag_t cs = tio.c_cflag & CSIZE;
    dcb->ByteSize = cs == CS5 ? 5 : cs == CS6 ? 6 : cs == CS7 ? 7 : 8;
    if (tio.c_cflag & PARENB)
        dcb->Parity = (tio.c_cflag & CMSPAR) ? ((tio.c_cflag & PARODD) ? 3 : 4) : ((tio.c_cflag & PARODD) ? 1 : 2);
    dcb->StopBits = (tio.c_cflag & CSTOPB) ? 2 : 0;
}

int CreateFile(const char *name, int access, int share, int sa, int disposition, int flags, int tmpl)
{
    (void)share; (void)sa; (void)flags; (void)tmpl;
    Entry e;
    memset(&e, 0, sizeof e);
    if (!name) { last_error = 87; return INVALID_HANDLE; }

    int port = port_number(name);
    if (port >= 0) {
        char var[64];
        snprintf(var, sizeof var, "COREDLL_COM%d", port);
        const char *dev = getenv(var);
        if (!dev || !*dev) { last_error = 2; return INVALID_HANDLE; }
        e.fd = open(dev, O_RDWR | O_NOCTTY | O_NONBLOCK | O_CLOEXEC);
        if (e.fd < 0) { set_error_from_errno(); return INVALID_HANDLE; }
        struct termios tio;
        if (tcgetattr(e.fd, &tio) == 0) {
            cfmakeraw(&tio);
            tio.c_cflag |= CLOCAL | CREAD;
            tio.c_cc[VMIN] = 0;
            tio.c_cc[VTIME] = 0;
            tcsetattr(e.fd, TCSANOW, &tio);
        }
        e.is_port = 1;
        e.port = port;
        snprintf(var, sizeof var, "COREDLL_COM%d_LINES", port);
        const char *lines = getenv(var);
        e.lines = lines && *lines ? strdup(lines) : NULL;
        dcb_from_termios(e.fd, &e.dcb);
    } else {
        char *path = strdup(name);
        if (!path) { last_error = 8; return INVALID_HANDLE; }
        for (char *p = path; *p; p++) if (*p == '\\') *p = '/';
        int mode = (access & 0x40000000) ? ((access & 0x80000000) ? O_RDWR : O_WRONLY) : O_RDONLY;
        switch (disposition) {
        case 1: mode |= O_CREAT | O_EXCL; break;      /* CREATE_NEW */
        case 2: mode |= O_CREAT | O_TRUNC; break;     /* CREATE_ALWAYS */
        case 3: break;                                /* OPEN_EXISTING */
        case 4: mode |= O_CREAT; break;               /* OPEN_ALWAYS */
        case 5: mode |= O_TRUNC; break;               /* TRUNCATE_EXISTING */
        default: free(path); last_error = 87; return INVALID_HANDLE;
        }
        e.fd = open(path, mode | O_CLOEXEC, 0666);
        free(path);
        if (e.fd < 0) { set_error_from_errno(); return INVALID_HANDLE; }
        struct stat st;
        if (fstat(e.fd, &st) == 0 && S_ISDIR(st.st_mode)) { close(e.fd); last_error = 5; return INVALID_HANDLE; }
    }
    int h = add_handle(&e);
    if (h == INVALID_HANDLE) { close(e.fd); free(e.lines); last_error = 8; }
    else last_error = 0;
    return h;
}

int CloseHandle(int h)
{
    int fd = -1;
    char *lines = NULL;
    pthread_mutex_lock(&lock);
    if (h >= 3 && h - 3 < table_len && table[h - 3].used) {
        Entry *e = &table[h - 3];
        fd = e->fd;
        lines = e->lines;
        e->used = 0;
        e->lines = NULL;
    }
    pthread_mutex_unlock(&lock);
    if (fd < 0) { last_error = 6; return 0; }
    close(fd);
    free(lines);
    return 1;
}

int ReadFile(int h, unsigned char *buf, int n, int *nread, int *overlapped)
{
    /* completes at once; the count goes to nread and, as InternalHigh, to the OVERLAPPED */
    Entry e;
    int got = 0;
    if (nread) *nread = 0;
    if (!lookup(h, &e)) return 0;
    while (got < n) {
        ssize_t r = read(e.fd, buf + got, (size_t)(n - got));
        if (r > 0) { got += (int)r; continue; }
        if (r < 0 && errno == EINTR) continue;
        if (r < 0 && !e.is_port) { set_error_from_errno(); if (nread) *nread = got; return 0; }
        break;                  /* end of file, or nothing more has arrived at the port */
    }
    if (nread) *nread = got;
    if (overlapped) overlapped[1] = got;
    return 1;
}

int GetOverlappedResult(int h, const int *overlapped, int *transferred, int wait)
{
    (void)h; (void)wait;        /* every call has completed */
    *transferred = overlapped[1];
    return 1;
}

int WriteFile(int h, const unsigned char *buf, int n, int *nwritten, void *overlapped)
{
    (void)overlapped;           /* completes at once */
    Entry e;
    int done = 0, idle_ms = 0;
    if (nwritten) *nwritten = 0;
    if (!lookup(h, &e)) return 0;
    while (done < n) {
        ssize_t r = write(e.fd, buf + done, (size_t)(n - done));
        if (r > 0) { done += (int)r; idle_ms = 0; continue; }
        if (r < 0 && errno == EINTR) continue;
        if (r < 0 && errno == EAGAIN && idle_ms < 30000) {   /* port full: wait for room */
            struct pollfd p = { e.fd, POLLOUT, 0 };
            poll(&p, 1, 10);
            idle_ms += 10;
            continue;
        }
        set_error_from_errno();
        if (nwritten) *nwritten = done;
        return 0;
    }
    if (nwritten) *nwritten = done;
    return 1;
}

int SetFilePointer(int h, int distance, int distance_high_ptr, int method)
{
    (void)distance_high_ptr;    /* passed as a 32-bit value: only NULL (0) is meaningful */
    Entry e;
    if (!lookup(h, &e)) return -1;
    int whence = method == 1 ? SEEK_CUR : method == 2 ? SEEK_END : SEEK_SET;
    off_t pos = lseek(e.fd, (off_t)distance, whence);
    if (pos < 0) { set_error_from_errno(); return -1; }
    return (int)(uint32_t)pos;
}

int GetFileSize(int h, int *high)
{
    Entry e;
    struct stat st;
    if (!lookup(h, &e)) return -1;
    if (fstat(e.fd, &st) != 0) { set_error_from_errno(); return -1; }
    if (high) *high = (int)((uint64_t)st.st_size >> 32);
    return (int)(uint32_t)st.st_size;
}

void Sleep(int ms)
{
    if (ms == 0) { sched_yield(); return; }
    unsigned int u = (unsigned int)ms;
    struct timespec ts = { u / 1000, (long)(u % 1000) * 1000000L };
    while (nanosleep(&ts, &ts) != 0 && errno == EINTR) { }
}

int GetLastError(void) { return last_error; }

int WaitForSingleObject(int h, int ms) { (void)h; (void)ms; return 0; /* WAIT_OBJECT_0 */ }

/* ---- ports ---- */

static int port_entry(int h, Entry *e)
{
    if (!lookup(h, e)) return 0;
    if (!e->is_port) { last_error = 1; return 0; }   /* ERROR_INVALID_FUNCTION */
    return 1;
}

int SetupComm(int h, int in_queue, int out_queue)
{
    (void)in_queue; (void)out_queue;
    Entry e;
    return port_entry(h, &e);
}

int SetCommState(int h, const DCB *dcb)
{
    Entry e;
    struct termios tio;
    if (!dcb || !port_entry(h, &e)) return 0;
    if (tcgetattr(e.fd, &tio) == 0) {
        for (int i = 0; i < NSPEEDS; i++)
            if (speeds[i].baud == dcb->BaudRate) { cfsetispeed(&tio, speeds[i].speed); cfsetospeed(&tio, speeds[i].speed); }
        tio.c_cflag &= ~(CSIZE | PARENB | PARODD | CMSPAR | CSTOPB);
        tio.c_cflag |= dcb->ByteSize == 5 ? CS5 : dcb->ByteSize == 6 ? CS6 : dcb->ByteSize == 7 ? CS7 : CS8;
        switch (dcb->Parity) {
        case 1: tio.c_cflag |= PARENB | PARODD; break;
        case 2: tio.c_cflag |= PARENB; break;
        case 3: tio.c_cflag |= PARENB | CMSPAR | PARODD; break;
        case 4: tio.c_cflag |= PARENB | CMSPAR; break;
        }
        if (dcb->StopBits != 0) tio.c_cflag |= CSTOPB;
        tcsetattr(e.fd, TCSANOW, &tio);
    }
    pthread_mutex_lock(&lock);
    if (table[h - 3].used) table[h - 3].dcb = *dcb;
    pthread_mutex_unlock(&lock);
    return 1;
}

int GetCommState(int h, DCB *dcb)
{
    Entry e;
    if (!dcb || !port_entry(h, &e)) return 0;
    *dcb = e.dcb;
    return 1;
}

int ClearCommError(int h, int *errors, COMSTAT *stat)
{
    Entry e;
    int waiting = 0;
    if (errors) *errors = 0;
    if (!port_entry(h, &e)) return 0;
    if (ioctl(e.fd, FIONREAD, &waiting) != 0 || waiting < 0) waiting = 0;
    if (waiting > PORT_QUEUE_MAX) waiting = PORT_QUEUE_MAX;
    if (stat) { stat->bits = 0; stat->cbInQue = waiting; stat->cbOutQue = 0; }
    return 1;
}

int PurgeComm(int h, int flags)
{
    Entry e;
    if (!port_entry(h, &e)) return 0;
    if (flags & (8 | 2)) tcflush(e.fd, TCIFLUSH);   /* PURGE_RXCLEAR, PURGE_RXABORT */
    if (flags & (4 | 1)) tcflush(e.fd, TCOFLUSH);   /* PURGE_TXCLEAR, PURGE_TXABORT */
    return 1;
}

int EscapeCommFunction(int h, int func)
{
    Entry e;
    int set = 0, clear = 0, word = 0;
    if (!port_entry(h, &e)) return 0;
    switch (func) {
    case 3: set = 2; break;     /* SETRTS */
    case 4: clear = 2; break;   /* CLRRTS */
    case 5: set = 1; break;     /* SETDTR */
    case 6: clear = 1; break;   /* CLRDTR */
    case 8: set = 4; break;     /* SETBREAK */
    case 9: clear = 4; break;   /* CLRBREAK */
    default: return 1;
    }
    if (!e.lines) return 1;
    pthread_mutex_lock(&lines_lock);
    lines_read(e.lines, &word);
    lines_write(e.lines, ((word | set) & ~clear) & (LINES_IN | LINES_OUT));
    pthread_mutex_unlock(&lines_lock);
    return 1;
}

int GetCommModemStatus(int h, int *status)
{
    Entry e;
    int word = 0;
    if (status) *status = 0;
    if (!port_entry(h, &e)) return 0;
    if (e.lines && lines_read(e.lines, &word) && status) *status = word & LINES_IN;
    return 1;
}

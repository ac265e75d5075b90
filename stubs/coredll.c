/* Stand-in for coredll.dll, the device's system library. Each call does its work on this
 * machine: clock, program start, sound check, and serial ports on terminal devices.
 * Settings (environment): COREDLL_SOUND_LOG names a file that PlaySound logs each sound to;
 * COREDLL_COM1 .. COREDLL_COM9 name the device that "COMn:" opens. */
#define _GNU_SOURCE
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <stdint.h>
#include <time.h>
#include <spawn.h>
#include <unistd.h>

extern char **environ;

/* Device paths use backslashes; this machine's use slashes. The result lives until the next call. */
static const char *local_path(const char *path)
{
    static char buf[4096];
    size_t i;
    for (i = 0; path[i] && i < sizeof buf - 1; i++) buf[i] = path[i] == '\\' ? '/' : path[i];
    buf[i] = 0;
    return buf;
}

typedef struct { uint16_t wYear, wMonth, wDayOfWeek, wDay, wHour, wMinute, wSecond, wMilliseconds; } SYSTEMTIME;
typedef struct { int32_t Process, Thread, ProcessID, ThreadID; } PROCESSINFO;

int QueryPerformanceCounter(int64_t *c)
{
    struct timespec ts;
    clock_gettime(CLOCK_MONOTONIC, &ts);
    *c = (int64_t)ts.tv_sec * 1000000000LL + ts.tv_nsec;
    return 1;
}

int QueryPerformanceFrequency(int64_t *c)
{
    *c = 1000000000LL;
    return 1;
}

/* The machine's clock is never set: SetSystemTime keeps the difference, GetSystemTime adds it. */
static int64_t clock_offset_ms = 0;

static int64_t now_ms(void)
{
    struct timespec ts;
    clock_gettime(CLOCK_REALTIME, &ts);
    return (int64_t)ts.tv_sec * 1000 + ts.tv_nsec / 1000000 + clock_offset_ms;
}

void GetSystemTime(SYSTEMTIME *st)
{
    int64_t ms = now_ms();
    time_t t = (time_t)(ms / 1000);
    struct tm tm;
    gmtime_r(&t, &tm);
    st->wYear = tm.tm_year + 1900; st->wMonth = tm.tm_mon + 1; st->wDayOfWeek = tm.tm_wday;
    st->wDay = tm.tm_mday; st->wHour = tm.tm_hour; st->wMinute = tm.tm_min; st->wSecond = tm.tm_sec;
    st->wMilliseconds = ms % 1000;
}

int SetSystemTime(const SYSTEMTIME *st)
{
    struct tm tm = {0};
    if (st->wMonth < 1 || st->wMonth > 12 || st->wDay < 1 || st->wDay > 31 || st->wHour > 23 ||
        st->wMinute > 59 || st->wSecond > 59)
        return 0;
    tm.tm_year = st->wYear - 1900; tm.tm_mon = st->wMonth - 1; tm.tm_mday = st->wDay;
    tm.tm_hour = st->wHour; tm.tm_min = st->wMinute; tm.tm_sec = st->wSecond;
    int64_t wanted = (int64_t)timegm(&tm) * 1000 + st->wMilliseconds;
    clock_offset_ms += wanted - now_ms();
    return 1;
}

/* Starts the program by path or from PATH with the command line as its one argument. */
int CreateProcess(const char *image, const char *cmdline, void *pa, void *ta, int inherit, int flags,
                  void *env, void *dir, void *startup, PROCESSINFO *pi)
{
    pid_t pid;
    if (image == NULL) return 0;
    image = local_path(image);
    char *argv[3] = { (char *)image, (char *)cmdline, NULL };
    if (cmdline == NULL || cmdline[0] == 0) argv[1] = NULL;
    if (posix_spawnp(&pid, image, NULL, NULL, argv, environ) != 0)
        return 0;
    if (pi) { pi->Process = pid; pi->Thread = pid; pi->ProcessID = pid; pi->ThreadID = pid; }
    return 1;
}

/* Reads the sound (a file name, or the bytes themselves with SND_MEMORY) as WAV and answers as
 * PlaySound does: 1 for a sound it can play, 0 otherwise. Nothing is played; where
 * COREDLL_SOUND_LOG names a file, each good sound's format is written there. */
#define SND_MEMORY 0x4
#define SND_FILENAME 0x20000

static uint32_t le32(const unsigned char *p) { return p[0] | p[1] << 8 | p[2] << 16 | (uint32_t)p[3] << 24; }
static uint16_t le16(const unsigned char *p) { return p[0] | p[1] << 8; }

int PlaySound(const void *sound, void *hmod, int flags)
{
    unsigned char *data = NULL;
    long size = 0;
    const char *what = "memory";
    if (sound == NULL) return 0;
    if (flags & SND_MEMORY) {
        data = (unsigned char *)sound;
        if (memcmp(data, "RIFF", 4) != 0) return 0;
        size = le32(data + 4) + 8;   /* the RIFF size counts what follows its first 8 bytes */
    } else {
        FILE *f = fopen(local_path((const char *)sound), "rb");
        what = (const char *)sound;
        if (f == NULL) return 0;
        fseek(f, 0, SEEK_END); size = ftell(f); fseek(f, 0, SEEK_SET);
        data = malloc(size > 0 ? size : 1);
        if (fread(data, 1, size, f) != (size_t)size) size = 0;
        fclose(f);
    }
    int ok = 0; uint16_t format = 0, channels = 0, bits = 0; uint32_t rate = 0, length = 0;
    if (size >= 12 && memcmp(data, "RIFF", 4) == 0 && memcmp(data + 8, "WAVE", 4) == 0) {
        long pos = 12; int fmt = 0;
        while (pos + 8 <= size) {
            uint32_t chunk = le32(data + pos + 4);
            if (memcmp(data + pos, "fmt ", 4) == 0 && chunk >= 16 && pos + 8 + 16 <= size) {
                format = le16(data + pos + 8); channels = le16(data + pos + 10);
                rate = le32(data + pos + 12); bits = le16(data + pos + 22); fmt = 1;
            } else if (memcmp(data + pos, "data", 4) == 0 && fmt && pos + 8 + (long)chunk <= size) {
                length = chunk; ok = channels > 0 && rate > 0; break;
            }
            pos += 8 + chunk + (chunk & 1);
        }
    }
    const char *log = getenv("COREDLL_SOUND_LOG");
    if (ok && log != NULL) {
        FILE *l = fopen(log, "a");
        if (l) { fprintf(l, "%s format=%u channels=%u rate=%u bits=%u bytes=%u\n", what, format, channels, rate, bits, length); fclose(l); }
    }
    if (!(flags & SND_MEMORY)) free(data);
    return ok;
}

/* Serial ports: "COMn:" opens the terminal device that COREDLL_COMn names; a handle is its file
 * descriptor. Settings go through termios, modem lines through the terminal's ioctls; a device
 * without lines (a pseudo-terminal) answers as a port whose lines are low. */
#include <fcntl.h>
#include <errno.h>
#include <poll.h>
#include <termios.h>
#include <sys/ioctl.h>

typedef struct { int32_t DCBlength, BaudRate, Bits; int16_t wReserved, XonLim, XoffLim;
                 uint8_t ByteSize, Parity, StopBits; char XonChar, XoffChar, ErrorChar, EofChar, EvtChar;
                 int16_t wReserved1; } DCB;
typedef struct { int32_t ReadIntervalTimeout, ReadTotalTimeoutMultiplier, ReadTotalTimeoutConstant,
                 WriteTotalTimeoutMultiplier, WriteTotalTimeoutConstant; } COMMTIMEOUTS;
typedef struct { int32_t fBitFields, cbInQue, cbOutQue; } COMSTAT;

static int read_timeout[1024];

int CreateFile(const char *name, int access, int share, int sec, int disposition, int flags, int tmpl)
{
    char key[32];
    if (strncmp(name, "COM", 3) != 0) return -1;
    snprintf(key, sizeof key, "COREDLL_COM%d", atoi(name + 3));
    const char *device = getenv(key);
    if (device == NULL) return -1;
    int fd = open(device, O_RDWR | O_NOCTTY);
    if (fd < 0 || fd >= 1024) return -1;
    struct termios t;
    if (tcgetattr(fd, &t) == 0) { cfmakeraw(&t); tcsetattr(fd, TCSANOW, &t); }
    read_timeout[fd] = 0;
    return fd;
}

int CloseHandle(int fd) { return close(fd) == 0; }

static const struct { int rate; speed_t speed; } speeds[] = {
    {1200, B1200}, {2400, B2400}, {4800, B4800}, {9600, B9600}, {19200, B19200},
    {38400, B38400}, {57600, B57600}, {115200, B115200}, {230400, B230400} };

int GetCommState(int fd, DCB *dcb)
{
    struct termios t;
    if (tcgetattr(fd, &t) != 0) return 0;
    speed_t s = cfgetospeed(&t);
    for (size_t i = 0; i < sizeof speeds / sizeof speeds[0]; i++) if (speeds[i].speed == s) dcb->BaudRate = speeds[i].rate;
    dcb->ByteSize = (t.c_cflag & CSIZE) == CS5 ? 5 : (t.c_cflag & CSIZE) == CS6 ? 6 : (t.c_cflag & CSIZE) == CS7 ? 7 : 8;
    dcb->Parity = !(t.c_cflag & PARENB) ? 0 : (t.c_cflag & PARODD) ? 1 : 2;
    dcb->StopBits = (t.c_cflag & CSTOPB) ? 2 : 0;
    return 1;
}

int SetCommState(int fd, DCB *dcb)
{
    struct termios t;
    if (tcgetattr(fd, &t) != 0) return 0;
    for (size_t i = 0; i < sizeof speeds / sizeof speeds[0]; i++) if (speeds[i].rate == dcb->BaudRate) cfsetspeed(&t, speeds[i].speed);
    t.c_cflag &= ~(CSIZE | PARENB | PARODD | CSTOPB);
    t.c_cflag |= dcb->ByteSize == 5 ? CS5 : dcb->ByteSize == 6 ? CS6 : dcb->ByteSize == 7 ? CS7 : CS8;
    if (dcb->Parity == 1) t.c_cflag |= PARENB | PARODD;
    if (dcb->Parity == 2) t.c_cflag |= PARENB;
    if (dcb->StopBits == 2) t.c_cflag |= CSTOPB;
    return tcsetattr(fd, TCSANOW, &t) == 0;
}

int SetCommTimeouts(int fd, COMMTIMEOUTS *timeouts)
{
    if (fd < 0 || fd >= 1024) return 0;
    read_timeout[fd] = timeouts->ReadTotalTimeoutConstant;
    return 1;
}

int SetupComm(int fd, int inqueue, int outqueue) { return fcntl(fd, F_GETFD) != -1; }

int PurgeComm(int fd, int flags)
{
    if (flags & 8) tcflush(fd, TCIFLUSH);
    if (flags & 4) tcflush(fd, TCOFLUSH);
    return 1;
}

/* A device without modem lines or break refuses the ioctl; it then acts as lines left low. */
static int line_call(int fd, unsigned long request, int bits)
{
    int r = bits ? ioctl(fd, request, &bits) : ioctl(fd, request);
    return r == 0 || errno == ENOTTY || errno == EINVAL || errno == EIO;
}

int EscapeCommFunction(int fd, int func)
{
    switch (func) {
    case 3: return line_call(fd, TIOCMBIS, TIOCM_RTS);
    case 4: return line_call(fd, TIOCMBIC, TIOCM_RTS);
    case 5: return line_call(fd, TIOCMBIS, TIOCM_DTR);
    case 6: return line_call(fd, TIOCMBIC, TIOCM_DTR);
    case 8: return line_call(fd, TIOCSBRK, 0);
    case 9: return line_call(fd, TIOCCBRK, 0);
    }
    return 0;
}

int GetCommModemStatus(int fd, int *status)
{
    int lines = 0;
    *status = 0;
    if (ioctl(fd, TIOCMGET, &lines) != 0) return 1;
    if (lines & TIOCM_CTS) *status |= 0x10;
    if (lines & TIOCM_DSR) *status |= 0x20;
    if (lines & TIOCM_RI) *status |= 0x40;
    if (lines & TIOCM_CD) *status |= 0x80;
    return 1;
}

int ClearCommError(int fd, int *errors, COMSTAT *stat)
{
    int waiting = 0, queued = 0;
    *errors = 0;
    ioctl(fd, FIONREAD, &waiting);
    ioctl(fd, TIOCOUTQ, &queued);
    stat->fBitFields = 0; stat->cbInQue = waiting; stat->cbOutQue = queued;
    return 1;
}

/* Returns when n bytes have been read or the read timeout has passed, as the device does. */
int ReadFile(int fd, unsigned char *buffer, int n, int *done, void *overlapped)
{
    struct timespec start, now;
    int timeout = (fd >= 0 && fd < 1024) ? read_timeout[fd] : 0;
    *done = 0;
    clock_gettime(CLOCK_MONOTONIC, &start);
    while (*done < n) {
        clock_gettime(CLOCK_MONOTONIC, &now);
        long left = timeout - ((now.tv_sec - start.tv_sec) * 1000 + (now.tv_nsec - start.tv_nsec) / 1000000);
        if (left < 0) left = 0;
        struct pollfd p = { fd, POLLIN, 0 };
        if (poll(&p, 1, (int)left) <= 0) break;
        ssize_t got = read(fd, buffer + *done, n - *done);
        if (got <= 0) return got == 0 || errno == EAGAIN;
        *done += got;
    }
    return 1;
}

int WriteFile(int fd, const unsigned char *buffer, int n, int *done, void *overlapped)
{
    *done = 0;
    while (*done < n) {
        ssize_t put = write(fd, buffer + *done, n - *done);
        if (put < 0) return 0;
        *done += put;
    }
    return 1;
}

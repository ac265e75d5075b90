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

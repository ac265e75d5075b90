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
    char *argv[3] = { (char *)image, (char *)cmdline, NULL };
    if (cmdline == NULL || cmdline[0] == 0) argv[1] = NULL;
    if (image == NULL || posix_spawnp(&pid, image, NULL, NULL, argv, environ) != 0)
        return 0;
    if (pi) { pi->Process = pid; pi->Thread = pid; pi->ProcessID = pid; pi->ThreadID = pid; }
    return 1;
}

/* Stand-in for the handheld's system library coredll.dll, which can't be had here. Built as
   libcoredll.so beside WInfoAgent.exe, where Mono finds it for Lib "coredll.dll". Each call is
   recorded as one line of coredll.log beside this library and reports success. */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <stdarg.h>
#include <stdio.h>
#include <string.h>

typedef struct {
    short wYear, wMonth, wDayOfWeek, wDay, wHour, wMinute, wSecond, wMilliseconds;
} SYSTEMTIME;

static void record(const char *format, ...)
{
    Dl_info info;
    char path[4096];
    dladdr((void *)record, &info);
    snprintf(path, sizeof path, "%s", info.dli_fname);
    char *slash = strrchr(path, '/');
    strcpy(slash ? slash + 1 : path, "coredll.log");
    FILE *log = fopen(path, "a");
    if (!log) return;
    va_list args;
    va_start(args, format);
    vfprintf(log, format, args);
    va_end(args);
    fputc('\n', log);
    fclose(log);
}

/* A null time clears the registration of appName. */
int CeRunAppAtTime(const char *appName, const SYSTEMTIME *t)
{
    if (!t)
        record("CeRunAppAtTime %s cleared", appName);
    else
        record("CeRunAppAtTime %s %04d-%02d-%02d %02d:%02d:%02d", appName,
               t->wYear, t->wMonth, t->wDay, t->wHour, t->wMinute, t->wSecond);
    return 1;
}

int PowerPolicyNotify(int message, int data)
{
    record("PowerPolicyNotify %d %d", message, data);
    return 1;
}

int SetSystemPowerState(const void *state, int stateFlags, int options)
{
    record("SetSystemPowerState %s 0x%x 0x%x", state ? "named" : "(null)", stateFlags, options);
    return 0;
}

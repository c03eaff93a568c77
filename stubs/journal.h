/* Shared by the native stand-ins in stubs/: appends what a device would print or do to its journal,
   <STUB_JOURNAL_DIR or ./journal>/<device>.log, one line per call, so a run can be read. */
#ifndef STUB_JOURNAL_H
#define STUB_JOURNAL_H
#include <stdio.h>
#include <stdarg.h>
#include <stdlib.h>
#include <sys/stat.h>
#include <time.h>

/* The journal's folder (created when missing) and the device's file in it. */
static void journal_arquivo(char *path, size_t n, const char *device)
{
    const char *dir = getenv("STUB_JOURNAL_DIR");
    if (dir == NULL || *dir == 0) dir = "journal";
    mkdir(dir, 0777);
    snprintf(path, n, "%s/%s.log", dir, device);
}

/* The local date and time now, in the strftime format given. */
static void hora_local(const char *fmt, char *saida, size_t n)
{
    time_t t = time(NULL);
    strftime(saida, n, fmt, localtime(&t));
}

static void journal(const char *device, const char *fmt, ...)
{
    char path[1024];
    FILE *f;
    va_list ap;
    journal_arquivo(path, sizeof path, device);
    f = fopen(path, "a");
    if (f == NULL) return;
    va_start(ap, fmt);
    vfprintf(f, fmt, ap);
    va_end(ap);
    fputc('\n', f);
    fclose(f);
}
#endif

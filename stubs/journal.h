/* Shared by the native stand-ins in stubs/: appends what a device would print or do to its journal,
   <STUB_JOURNAL_DIR or ./journal>/<device>.log, one line per call, so a run can be read. */
#ifndef STUB_JOURNAL_H
#define STUB_JOURNAL_H
#include <stdio.h>
#include <stdarg.h>
#include <stdlib.h>
#include <sys/stat.h>

static void journal(const char *device, const char *fmt, ...)
{
    const char *dir = getenv("STUB_JOURNAL_DIR");
    char path[1024];
    FILE *f;
    va_list ap;
    if (dir == NULL || *dir == 0) dir = "journal";
    mkdir(dir, 0777);
    snprintf(path, sizeof path, "%s/%s.log", dir, device);
    f = fopen(path, "a");
    if (f == NULL) return;
    va_start(ap, fmt);
    vfprintf(f, fmt, ap);
    va_end(ap);
    fputc('\n', f);
    fclose(f);
}
#endif

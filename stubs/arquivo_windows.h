/* Shared by the native stand-ins in stubs/: the files a driver asks the printer for, at the Windows
   path it names, and the printer's own 7-bit text, as seen through Mono on Linux. */
#ifndef STUB_ARQUIVO_WINDOWS_H
#define STUB_ARQUIVO_WINDOWS_H
#include <stdio.h>
#include <string.h>
#include <unistd.h>
#include <sys/stat.h>

/* A Windows path such as "C:\Fendatra\x.txt" is, under Mono, one file name in the working directory for
   File.Exists/Move/Delete and reads, the path "C:/Fendatra/x.txt" for writes with MONO_IOMAP, and "x.txt"
   inside a folder literally named "C:\Fendatra\" for Directory.GetFiles of that folder. The file is
   written once and stands under each of these names as hard links, so a later rewrite by the driver
   is seen under all of them. */
static void grava_arquivo(const char *caminho, const char *conteudo)
{
    char mapa[1024], dentro[1024];
    const char *barra = strrchr(caminho, '\\');
    char *p;
    FILE *f;
    snprintf(mapa, sizeof mapa, "%s", caminho);
    for (p = mapa; *p; p++) if (*p == '\\') *p = '/';
    for (p = strchr(mapa, '/'); p; p = strchr(p + 1, '/')) { *p = 0; mkdir(mapa, 0777); *p = '/'; }
    unlink(mapa);
    f = fopen(mapa, "wb");
    if (f == NULL) return;
    fputs(conteudo, f);
    fclose(f);
    if (barra == NULL) return;
    unlink(caminho);
    link(mapa, caminho);
    snprintf(dentro, sizeof dentro, "%.*s", (int)(barra - caminho + 1), caminho);
    if (access(dentro, F_OK) == 0) {
        snprintf(dentro, sizeof dentro, "%.*s/%s", (int)(barra - caminho + 1), caminho, barra + 1);
        unlink(dentro);
        link(mapa, dentro);
    }
}

/* Under Mono a Declare "ByVal String" is an ANSI (UTF-8) buffer copied back by the string's length in
   characters, so a printer that answers in its own 7-bit charset rewrites accented text in place. */
static void texto_da_impressora(char *s)
{
    static const char latin1[] = "AAAAAAACEEEEIIIIDNOOOOOxOUUUUYTsaaaaaaaceeeeiiiidnooooo/ouuuuyty";
    unsigned char *r = (unsigned char *)s, *w = (unsigned char *)s;
    if (s == NULL) return;
    while (*r) {
        if (*r < 0x80) *w++ = *r++;
        else if (*r == 0xC3 && r[1] >= 0x80 && r[1] <= 0xBF) { *w++ = latin1[r[1] - 0x80]; r += 2; }
        else { *w++ = '?'; r++; while ((*r & 0xC0) == 0x80) r++; }
    }
    while (w < r) *w++ = 0;
}
#endif

/* Stand-in for the Windows print spooler (winspool.drv), the RAW printing calls that
   ImpressaoEmPortaService makes. A printer is installed when the folder
   <STUB_PRINTER_DIR or ./impressoras>/<printer name> exists; each document printed to it is kept
   there as 000001.prn, 000002.prn, ... holding the exact bytes sent (written as .tmp until the
   document ends). The default printer is STUB_PRINTER_DEFAULT, else "Padrao". */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <stdint.h>
#include <dirent.h>
#include <sys/stat.h>
#include "journal.h"

typedef uint16_t wchar16;
typedef struct { const wchar16 *pDocName, *pOutputFile, *pDatatype; } DOC_INFO_1W;
typedef struct { char pasta[1024]; char documento[1100]; FILE *arquivo; long bytes; } Impressora;

static const char *raiz(void)
{
    const char *d = getenv("STUB_PRINTER_DIR");
    return d != NULL && *d ? d : "impressoras";
}

static const char *padrao(void)
{
    const char *d = getenv("STUB_PRINTER_DEFAULT");
    return d != NULL && *d ? d : "Padrao";
}

/* UTF-16 (as marshalled for CharSet.Unicode) to UTF-8 */
static void para_utf8(const wchar16 *w, char *saida, size_t max)
{
    size_t n = 0;
    for (; w != NULL && *w && n + 4 < max; w++) {
        unsigned c = *w;
        if (c < 0x80) saida[n++] = (char)c;
        else if (c < 0x800) { saida[n++] = (char)(0xC0 | c >> 6); saida[n++] = (char)(0x80 | (c & 0x3F)); }
        else { saida[n++] = (char)(0xE0 | c >> 12); saida[n++] = (char)(0x80 | (c >> 6 & 0x3F)); saida[n++] = (char)(0x80 | (c & 0x3F)); }
    }
    saida[n] = 0;
}

int OpenPrinterW(const wchar16 *nome, void **handle, void *padroes)
{
    char utf8[512];
    struct stat st;
    Impressora *p;
    *handle = NULL;
    para_utf8(nome, utf8, sizeof utf8);
    p = calloc(1, sizeof *p);
    snprintf(p->pasta, sizeof p->pasta, "%s/%s", raiz(), utf8);
    if (nome == NULL || stat(p->pasta, &st) != 0 || !S_ISDIR(st.st_mode)) {
        journal("winspool", "OpenPrinter \"%s\": impressora não instalada", utf8);
        free(p);
        return 0;
    }
    *handle = p;
    return 1;
}

int StartDocPrinterW(void *handle, int nivel, DOC_INFO_1W *info)
{
    Impressora *p = handle;
    DIR *dir;
    struct dirent *e;
    int maior = 0, n;
    if (p == NULL || p->arquivo != NULL) return 0;
    dir = opendir(p->pasta);
    if (dir == NULL) return 0;
    while ((e = readdir(dir)) != NULL)
        if (sscanf(e->d_name, "%d.", &n) == 1 && n > maior) maior = n;
    closedir(dir);
    snprintf(p->documento, sizeof p->documento, "%s/%06d", p->pasta, maior + 1);
    {
        char tmp[1200];
        snprintf(tmp, sizeof tmp, "%s.tmp", p->documento);
        p->arquivo = fopen(tmp, "wb");
    }
    p->bytes = 0;
    return p->arquivo != NULL ? maior + 1 : 0;
}

int StartPagePrinter(void *handle) { return handle != NULL; }
int EndPagePrinter(void *handle) { return handle != NULL; }

int WritePrinter(void *handle, const void *dados, int quantidade, int *escritos)
{
    Impressora *p = handle;
    *escritos = 0;
    if (p == NULL || p->arquivo == NULL) return 0;
    *escritos = (int)fwrite(dados, 1, (size_t)quantidade, p->arquivo);
    p->bytes += *escritos;
    return *escritos == quantidade;
}

int EndDocPrinter(void *handle)
{
    Impressora *p = handle;
    char tmp[1200], prn[1200];
    if (p == NULL || p->arquivo == NULL) return 0;
    fclose(p->arquivo);
    p->arquivo = NULL;
    snprintf(tmp, sizeof tmp, "%s.tmp", p->documento);
    snprintf(prn, sizeof prn, "%s.prn", p->documento);
    rename(tmp, prn);
    journal("winspool", "%s: %ld bytes", prn, p->bytes);
    return 1;
}

int ClosePrinter(void *handle)
{
    Impressora *p = handle;
    if (p == NULL) return 0;
    if (p->arquivo != NULL) EndDocPrinter(p);
    free(p);
    return 1;
}

int GetDefaultPrinterW(wchar16 *buffer, int *tamanho)
{
    const char *nome = padrao();
    int n = (int)strlen(nome), i;
    if (buffer == NULL || *tamanho < n + 1) { *tamanho = n + 1; return 0; }
    for (i = 0; i <= n; i++) buffer[i] = (unsigned char)nome[i];
    *tamanho = n + 1;
    return 1;
}

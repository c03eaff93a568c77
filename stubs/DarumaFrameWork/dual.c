/* Stand-in for the DUAL part of DarumaFramework.dll, Daruma's driver for its DR-700/DR-800 (DUAL)
   non-fiscal receipt printers, used by the ENF Daruma driver (models "4"-"7"). It answers as a
   printer that is switched on, with paper; what it prints goes to the journal DarumaDUAL.log:
   one line per printed line (formatting codes shown as <ESC>), QR codes, cuts and the cash
   drawer as [..] lines. The ECF functions of the same library are in ecf.c. */
#include <string.h>
#include <stdlib.h>
#include "journal.h"

#define DISPOSITIVO "DarumaDUAL"

static int linhasGuilhotina = 0;

/* Text between <tag> and </tag> in texto, or NULL. */
static const char *conteudo(const char *texto, const char *tag, int *tamanho)
{
    char abre[32], fecha[32];
    const char *ini, *fim;
    snprintf(abre, sizeof abre, "<%s>", tag);
    snprintf(fecha, sizeof fecha, "</%s>", tag);
    if ((ini = strstr(texto, abre)) == NULL) return NULL;
    ini += strlen(abre);
    if ((fim = strstr(ini, fecha)) == NULL) return NULL;
    *tamanho = (int)(fim - ini);
    return ini;
}

int regLinhasGuilhotina_DUAL_DarumaFramework(char *linhas)
{
    linhasGuilhotina = atoi(linhas);
    return 1;
}

int rStatusImpressora_DUAL_DarumaFramework(void) { return 1; }

int iAcionarGaveta_DUAL_DarumaFramework(void)
{
    journal(DISPOSITIVO, "[GAVETA ABERTA]");
    return 1;
}

int iImprimirTexto_DUAL_DarumaFramework(char *texto, int tamanho)
{
    char linha[4096];
    const char *p;
    int n, m;
    size_t k = 0;

    if (strstr(texto, "<qrcode>") == texto) {
        const char *fim = strstr(texto, "<correcao>");
        const char *modulo = conteudo(texto, "lmodulo", &m);
        n = fim ? (int)(fim - texto - 8) : (int)strlen(texto + 8);
        journal(DISPOSITIVO, "[QRCODE %.*s MODULO %.*s]", n, texto + 8, modulo ? m : 0, modulo ? modulo : "");
        return 1;
    }
    if (strstr(texto, "<gui></gui>") != NULL) {
        journal(DISPOSITIVO, "[AVANCO %d LINHAS, CORTE]", linhasGuilhotina);
        return 1;
    }
    for (p = texto; *p && k + 6 < sizeof linha; p++) {
        if (*p == '\n') { linha[k] = 0; journal(DISPOSITIVO, "%s", linha); k = 0; }
        else if (*p == '\r') continue;
        else if (*p == 27) { memcpy(linha + k, "<ESC>", 5); k += 5; }
        else linha[k++] = *p;
    }
    linha[k] = 0;
    journal(DISPOSITIVO, "%s", linha);
    return 1;
}

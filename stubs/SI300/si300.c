/* Stand-in for SI300.DLL, Sweda's driver for its SI-300 non-fiscal receipt printers, used by the
   ENF Sweda driver (models "8", "9"). It answers as a printer that is switched on, with paper;
   what it prints goes to the journal SI300.log: each <l></l> ends a printed line (the other
   formatting tags are kept as the printer receives them), QR codes, cuts and the cash drawer as
   [..] lines. */
#include <string.h>
#include <stdlib.h>
#include "journal.h"

#define DISPOSITIVO "SI300"

int SI300_eBuscarPortaVelocidade(void) { return 1; }

int SI300_regPortaComunicacao(char *valor)
{
    journal(DISPOSITIVO, "[PORTA %s]", valor);
    return 0;
}

/* indice 1 = paper sensor; *ret gets "0" (paper present, no error). */
int SI300_rConsultaStatusImpressora(const char *indice, const char *retorno, char **ret)
{
    *ret = strdup("0");
    return 1;
}

int SI300_iAcionarGaveta(void)
{
    journal(DISPOSITIVO, "[GAVETA ABERTA]");
    return 1;
}

int SI300_iImprimirTexto(const char *texto, int tamanho)
{
    const char *ini, *fim;
    if ((ini = strstr(texto, "<qrcode>")) != NULL && (fim = strstr(ini, "</qrcode>")) != NULL) {
        journal(DISPOSITIVO, "[QRCODE %.*s TAMANHO %d]", (int)(fim - ini - 8), ini + 8, tamanho);
        return 1;
    }
    if (strstr(texto, "<gui></gui>") != NULL) {
        journal(DISPOSITIVO, "[CORTE]");
        return 1;
    }
    for (ini = texto; (fim = strstr(ini, "<l></l>")) != NULL; ini = fim + 7)
        journal(DISPOSITIVO, "%.*s", (int)(fim - ini), ini);
    if (*ini) journal(DISPOSITIVO, "%s", ini);
    return 1;
}

/* Stand-in for ATO17.dll, the Urano Logger II converter of a memory dump (Leitura.dll) into the
   Ato COTEPE/ICMS 17/04 text file (ECF model "5", Urano_Logger_II.vb). Records: E01 (ECF and user),
   E12 (each Z reduction), E14 (each fiscal coupon), E21 (other documents) of the period (dates
   yyyyMMdd with TipoPeriodo "M", COOs with "C"), then the EAD signature line. */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/stat.h>
#include <unistd.h>
#include "arquivo_windows.h"

int DLLATO17GeraArquivo(char *arquivoBinario, char *arquivoTexto, char *periodoIni, char *periodoFim, char *tipoPeriodo,
                        char *usuario, char *tipoLeitura)
{
    static char texto[262144];
    char linha[4096], registro[4200], serie[64] = "", data[16], tipo[256];
    long c, ini = atol(periodoIni), fim = atol(periodoFim);
    int d, m, a, n;
    FILE *dump = fopen(arquivoBinario, "r");
    if (dump == NULL) return 0;
    if (fgets(linha, sizeof linha, dump) == NULL || sscanf(linha, "TDM %63s", serie) != 1) { fclose(dump); return 0; }
    snprintf(texto, sizeof texto, "E01%-20s%-20s%-3s%s%s\n", serie, "URANO LOGGER II", tipoLeitura, periodoIni, periodoFim);
    while (fgets(linha, sizeof linha, dump)) {
        if (sscanf(linha, "COO %ld %d/%d/%d %*s %255[^\n]", &c, &d, &m, &a, tipo) != 5) continue;
        snprintf(data, sizeof data, "%04d%02d%02d", a, m, d);
        if (*tipoPeriodo == 'C' ? (c < ini || c > fim) : (atol(data) < ini || atol(data) > fim)) continue;
        if (strncmp(tipo, "REDUCAO Z", 9) == 0) n = 12;
        else if (strncmp(tipo, "CUPOM FISCAL", 12) == 0) n = 14;
        else n = 21;
        if (strcmp(tipoLeitura, "MF") == 0 && n != 12) continue;
        snprintf(registro, sizeof registro, "E%02d%-20s%06ld%s%s\n", n, serie, c, data, tipo);
        strncat(texto, registro, sizeof texto - strlen(texto) - 1);
    }
    fclose(dump);
    snprintf(registro, sizeof registro, "EAD%s%s\n", serie, usuario);
    strncat(texto, registro, sizeof texto - strlen(texto) - 1);
    grava_arquivo(arquivoTexto, texto);
    return 1;
}

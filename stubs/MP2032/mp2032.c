/* Stand-in for MP2032.DLL, Bematech's driver for its non-fiscal receipt printers (MP-20 TH,
   MP-2000 CI/TH), used by the ENF Bematech driver (models "1"-"3"). It answers as a printer that
   is switched on, with paper, once its port is open; what it prints goes to the journal
   MP2032.log: one line per printed line, escape codes shown as <ESC>, QR codes, cuts and the
   cash drawer as [..] lines. */
#include <string.h>
#include "journal.h"

#define DISPOSITIVO "MP2032"

static int modelo = 0, taxa = 0, aberta = 0;
static char linha[4096];

/* Appends the text to the current line; each LF prints the line (CR is dropped). */
static void imprime(const char *texto)
{
    for (; *texto; texto++) {
        size_t n = strlen(linha);
        if (*texto == '\n') { journal(DISPOSITIVO, "%s", linha); linha[0] = 0; }
        else if (*texto == '\r') continue;
        else if (n + 6 < sizeof linha) {
            if (*texto == 27) strcat(linha, "<ESC>");
            else { linha[n] = *texto; linha[n + 1] = 0; }
        }
    }
}

int ConfiguraModeloImpressora(int valor) { modelo = valor; return 1; }

void ConfiguraTaxaSerial(int valor) { taxa = valor; }

int IniciaPorta(char *porta)
{
    aberta = 1;
    journal(DISPOSITIVO, "[PORTA %s ABERTA, MODELO %d, %d BPS]", porta, modelo, taxa);
    return 1;
}

int FechaPorta(void)
{
    if (linha[0]) imprime("\n");
    aberta = 0;
    return 1;
}

/* 24: on line, with paper; 0: no answer (port closed). */
int Le_Status(void) { return aberta ? 24 : 0; }

int BematechTX(char *texto)
{
    if (!aberta) return 0;
    imprime(texto);
    return 1;
}

int ComandoTX(char *comando, int tamanho)
{
    if (!aberta) return 0;
    if (tamanho >= 2 && comando[0] == 27 && comando[1] == 'v') journal(DISPOSITIVO, "[GAVETA ABERTA]");
    else imprime(comando);
    return 1;
}

int ImprimeCodigoQRCODE(int nivel, int modulo, int tipo, int versao, int formato, char *codigo)
{
    if (!aberta) return 0;
    journal(DISPOSITIVO, "[QRCODE %s]", codigo);
    return 1;
}

int AcionaGuilhotina(int modo)
{
    if (!aberta) return 0;
    if (linha[0]) imprime("\n");
    journal(DISPOSITIVO, modo ? "[CORTE TOTAL]" : "[CORTE PARCIAL]");
    return 1;
}

/* Stand-in for BEMADP32.DLL, Bematech's driver for the DP-20 cheque printer (cheque model "2",
   also used directly by 003). It answers as a printer with a cheque in place; the fields it
   prints on the cheque and the free text go to the journal BEMADP32.log. */
#include <string.h>
#include "journal.h"

#define DISPOSITIVO "BEMADP32"

static int aberta = 0;

int Bematech_DP_IniciaPorta(const char *porta)
{
    aberta = 1;
    journal(DISPOSITIVO, "[PORTA %s ABERTA]", porta);
    return 1;
}

int Bematech_DP_FechaPorta(void)
{
    aberta = 0;
    journal(DISPOSITIVO, "[PORTA FECHADA]");
    return 1;
}

int Bematech_DP_TravaDocumento(int trava)
{
    return aberta;
}

int Bematech_DP_ImprimeCheque(const char *banco, const char *valor, const char *favorecido,
                              const char *cidade, const char *data, const char *mensagem)
{
    if (!aberta) return 0;
    journal(DISPOSITIVO, "CHEQUE BANCO %s VALOR %s FAVORECIDO %s CIDADE %s DATA %s%s%s",
            banco, valor, favorecido, cidade, data, *mensagem ? " MENSAGEM " : "", mensagem);
    return 1;
}

int Bematech_DP_ImprimeTexto(const char *texto, int avancaLinha)
{
    if (!aberta) return 0;
    journal(DISPOSITIVO, "%s", texto);
    return 1;
}

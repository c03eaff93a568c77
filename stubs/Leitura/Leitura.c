/* Stand-in for Leitura.dll, the Urano Logger II memory reader (ECF model "5", Urano_Logger_II.vb):
   DLLReadLeMemorias reads the printer's memories (fiscal memory and detail tape) into a binary dump
   file. Here the detail tape is the journal the DLLG2 stand-in prints to (journal/Urano_Logger_II.log);
   the dump is that tape behind a "TDM <serial>" header. */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include "journal.h"

int DLLReadLeMemorias(char *portaSerial, char *nomeArquivo, char *serieEcf, char *aguardaConcluirLeitura)
{
    char caminho[1024], linha[4096];
    FILE *fita, *dump;
    journal_arquivo(caminho, sizeof caminho, "Urano_Logger_II");
    dump = fopen(nomeArquivo, "w");
    if (dump == NULL) return 0;
    fprintf(dump, "TDM %s %s\n", serieEcf, portaSerial);
    fita = fopen(caminho, "r");
    if (fita) {
        while (fgets(linha, sizeof linha, fita)) fputs(linha, dump);
        fclose(fita);
    }
    fclose(dump);
    return 1;
}

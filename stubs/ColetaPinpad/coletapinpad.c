/* Stand-in for ColetaPinpad.dll, the PIN pad's image library (QR code on the customer's display),
   as 001's QUASAZOProxy binds it through kernel32 LoadLibrary/GetProcAddress.
   exibeImagemPinPad shows an image file with its token: 0 when the token is not empty, its length
   matches and the file can be read (a Windows path with '\' is also tried with '/'), else 1;
   apagaImagemPinPad clears the display (0).
   What the display shows is journalled (journal/ColetaPinpad.log). */
#include <string.h>
#include "journal.h"

static long tamanhoArquivo(const char *arquivo)
{
    char caminho[1024], *c;
    FILE *f;
    long n = -1;
    if (arquivo == NULL) return -1;
    if ((f = fopen(arquivo, "rb")) == NULL) {
        snprintf(caminho, sizeof caminho, "%s", arquivo);
        for (c = caminho; *c; c++) if (*c == '\\') *c = '/';
        f = fopen(caminho, "rb");
    }
    if (f != NULL) { fseek(f, 0, SEEK_END); n = ftell(f); fclose(f); }
    return n;
}

int exibeImagemPinPad(int identificador, const char *token, int tamanhoToken, const char *arquivo)
{
    long bytes = tamanhoArquivo(arquivo);
    if (token == NULL || tamanhoToken <= 0 || (int)strlen(token) != tamanhoToken || bytes < 0) {
        journal("ColetaPinpad", "exibeImagemPinPad(%d, %s): token ou imagem invalidos", identificador, arquivo ? arquivo : "");
        return 1;
    }
    journal("ColetaPinpad", "exibeImagemPinPad(%d): exibindo %s (%ld bytes), token %.*s", identificador, arquivo, bytes,
            tamanhoToken > 40 ? 40 : tamanhoToken, token);
    return 0;
}

int apagaImagemPinPad(void)
{
    journal("ColetaPinpad", "apagaImagemPinPad: display limpo");
    return 0;
}

/* Stand-in for DPOSDRV.dll, the DPOS TEF driver (card payments through a POS terminal and its
   acquirer), as 001's QUASAZOProxy binds it through kernel32 LoadLibrary/GetProcAddress.
   A plain working terminal: the card transactions prompt the operator through the registered
   RegPDV callbacks (card number, expiry, security code, messages, cancel polling); without an
   operator callback the PIN pad reads its card (5555666677778884, 12/30). It authorises when the
   card passes the Luhn check, the amount is above zero and a split's receivers add up to the total;
   hands out a control number (kept in <CUPONS>/CONTROLE.DAT); writes the receipt
   <CUPONS>/NNNNNN.<PDV> and its copy ULTIMO.PRN; and keeps the last transaction log (255 characters)
   and extended log in the layouts 001's Logs parses. Confirmation, undo (explicit, or automatic at
   FinalizaTransacao in automatic mode), cancellation of a confirmed transaction, reprint, sales
   summary, crediário simulation, prize rescue and the PIN-pad special transactions work on the
   transactions of this process.
   Settings: C:\windows\dpos.ini, which Mono with MONO_IOMAP=all opens for 001's ConfiguracaoCupom as
   C:/windows/dpos.ini under the working directory: read there, and created when missing with
   "Numero PDV=1" and "CUPONS=cupons" (the receipts folder, also under the working directory).
   Return codes: 0 success, 1 cancelled by the operator, 2 denied, 3 not found.
   Every call is journalled (journal/DPOSDRV.log). */
#include <ctype.h>
#include <string.h>
#include <time.h>
#include "journal.h"

#define PASTA_INI "C:/windows"
#define INI PASTA_INI "/dpos.ini"
#define CARTAO_PINPAD "5555666677778884"
#define RET_OK 0
#define RET_CANCELADA 1
#define RET_NEGADA 2
#define RET_NAO_ENCONTRADA 3

typedef int (*cb_entra)(char *, char *);
typedef int (*cb_codseg)(char *, char *, int);
typedef int (*cb_valor)(char *, char *, char *, char *);
typedef int (*cb_numero)(char *, char *, char *, char *, int, int, int);
typedef int (*cb_string)(char *, char *, char *);
typedef int (*cb_opcao)(char *, char *, int *);
typedef int (*cb_planos)(int, int, int, int, char *, int, char *, char *, char *, char *, char *);
typedef int (*cb_int_txt)(char *);
typedef int (*cb_int)(void);
typedef int (*cb_seta)(int);
typedef void (*cb_txt)(char *);
typedef void (*cb_void)(void);
typedef int (*cb_avs)(char *, char *, char *, char *, char *, char *, char *);

/* Callbacks registered by the program (RegPDV*), in QuasaZo's order */
static struct {
    cb_entra cartao, codigoBarras, codigoBarrasLido, validade, data;
    cb_codseg codigoSeguranca; cb_valor valor; cb_numero numero; cb_string string;
    cb_planos planos; cb_opcao opcao; cb_txt erro, alerta, terminal, mensagem;
    cb_int_txt adicional; cb_int cancelada; cb_void processa; cb_int_txt confirmacao;
    cb_seta setaCancelada; cb_avs avs; cb_txt preview;
} cb;

#define REG(nome, campo, tipo) void RegPDV##nome(tipo f) { cb.campo = f; journal("DPOSDRV", "RegPDV" #nome); }
REG(EntraCartao, cartao, cb_entra)
REG(EntraCodigoBarras, codigoBarras, cb_entra)
REG(EntraCodigoBarrasLido, codigoBarrasLido, cb_entra)
REG(EntraDataValidade, validade, cb_entra)
REG(EntraData, data, cb_entra)
REG(EntraCodigoSeguranca, codigoSeguranca, cb_codseg)
REG(EntraValor, valor, cb_valor)
REG(EntraNumero, numero, cb_numero)
REG(EntraString, string, cb_string)
REG(SelecionaPlanos, planos, cb_planos)
REG(SelecionaOpcao, opcao, cb_opcao)
REG(DisplayErro, erro, cb_txt)
REG(MensagemAlerta, alerta, cb_txt)
REG(DisplayTerminal, terminal, cb_txt)
REG(Mensagem, mensagem, cb_txt)
REG(MensagemAdicional, adicional, cb_int_txt)
REG(OperacaoCancelada, cancelada, cb_int)
REG(ProcessaMensagens, processa, cb_void)
REG(SolicitaConfirmacao, confirmacao, cb_int_txt)
REG(SetaOperacaoCancelada, setaCancelada, cb_seta)
REG(ConsultaAVS, avs, cb_avs)
REG(PreviewComprovante, preview, cb_txt)

enum { PENDENTE, CONFIRMADA, DESFEITA, CANCELADA };
static const char *NOME_ESTADO[] = { "PENDENTE", "CONFIRMADA", "DESFEITA", "CANCELADA" };

typedef struct {
    int controle, estado, parcelas, cancelada;
    char tipo[4], cupom[7], cartao[20], validade[5], portador[33], data[9], hora[7];
    char tipoOperacao[3], dataDebito[9];
    long valor, valorParcela, taxa;
} Transacao;

static Transacao trans[512];
static int ntrans, inicializado, modoDesfazimento;
static char pdv[4] = "001", cupons[512] = "cupons", ultimoCupom[600];
static char logBase[256], logEstendido[256];

/* ---------- operator (callbacks) ---------- */

static void copia(char *destino, size_t tamanho, const char *origem) { snprintf(destino, tamanho, "%s", origem ? origem : ""); }

static void mensagem(const char *texto)
{
    char b[256];
    journal("DPOSDRV", "  mensagem: %s", texto);
    copia(b, sizeof b, texto);
    if (cb.mensagem) cb.mensagem(b);
    if (cb.processa) cb.processa();
}

static void terminal(const char *texto)
{
    char b[256];
    copia(b, sizeof b, texto);
    if (cb.terminal) cb.terminal(b);
}

static void erro(const char *texto)
{
    char b[256];
    journal("DPOSDRV", "  erro: %s", texto);
    copia(b, sizeof b, texto);
    if (cb.erro) cb.erro(b);
}

/* The program answers 0 when the operator pressed Cancel. */
static int operadorCancelou(void) { return cb.cancelada && cb.cancelada() == 0; }

static int confirma(const char *pergunta)
{
    char b[256];
    copia(b, sizeof b, pergunta);
    return !cb.confirmacao || cb.confirmacao(b) == 0;
}

static long centavos(const char *texto)
{
    long v = 0;
    for (; texto && *texto; texto++)
        if (isdigit((unsigned char)*texto)) v = v * 10 + (*texto - '0');
    return v;
}

static void soDigitos(char *destino, size_t tamanho, const char *origem)
{
    size_t n = 0;
    for (; origem && *origem && n + 1 < tamanho; origem++)
        if (isdigit((unsigned char)*origem)) destino[n++] = *origem;
    destino[n] = 0;
}

/* EntraNumero: 1 = OK; the answer in *numero */
static int pedeNumero(const char *rotulo, int minimo, int maximo, int maxDigitos, long *numero)
{
    char l[256], b[256] = "", mi[32], ma[32];
    int r;
    copia(l, sizeof l, rotulo);
    snprintf(mi, sizeof mi, "%d", minimo);
    snprintf(ma, sizeof ma, "%d", maximo);
    r = cb.numero(l, b, mi, ma, 1, maxDigitos, 0);
    *numero = centavos(b);
    return r == 1;
}

/* ---------- files ---------- */

static void criaPastas(const char *caminho)
{
    char p[512], *c;
    copia(p, sizeof p, caminho);
    for (c = p + 1; *c; c++)
        if (*c == '/') { *c = 0; mkdir(p, 0777); *c = '/'; }
    mkdir(p, 0777);
}

static void carregaIni(void)
{
    char linha[600];
    FILE *f = fopen(INI, "r");
    if (f == NULL) {
        criaPastas(PASTA_INI);
        f = fopen(INI, "w");
        if (f != NULL) { fputs("[DPOS]\nNumero PDV=1\nCUPONS=cupons\n", f); fclose(f); }
        f = fopen(INI, "r");
    }
    while (f && fgets(linha, sizeof linha, f)) {
        char *igual = strchr(linha, '='), *c;
        linha[strcspn(linha, "\r\n")] = 0;
        if (igual == NULL) continue;
        *igual++ = 0;
        if (strcmp(linha, "Numero PDV") == 0) snprintf(pdv, sizeof pdv, "%03u", (unsigned)atoi(igual) % 1000);
        if (strcmp(linha, "CUPONS") == 0 || strcmp(linha, "Cupons") == 0) {
            copia(cupons, sizeof cupons, igual);
            for (c = cupons; *c; c++) if (*c == '\\') *c = '/';
        }
    }
    if (f) fclose(f);
    criaPastas(cupons);
}

static int proximoControle(void)
{
    char caminho[600];
    int n = 0;
    FILE *f;
    snprintf(caminho, sizeof caminho, "%s/CONTROLE.DAT", cupons);
    if ((f = fopen(caminho, "r")) != NULL) { if (fscanf(f, "%d", &n) != 1) n = 0; fclose(f); }
    n = n % 999999 + 1;
    if ((f = fopen(caminho, "w")) != NULL) { fprintf(f, "%d\n", n); fclose(f); }
    return n;
}

static void gravaCupom(int controle, const char *texto)
{
    char caminho[600];
    FILE *f;
    snprintf(ultimoCupom, sizeof ultimoCupom, "%s/%06d.%s", cupons, controle, pdv);
    if ((f = fopen(ultimoCupom, "w")) != NULL) { fputs(texto, f); fclose(f); }
    snprintf(caminho, sizeof caminho, "%s/ULTIMO.PRN", cupons);
    if ((f = fopen(caminho, "w")) != NULL) { fputs(texto, f); fclose(f); }
    journal("DPOSDRV", "  comprovante %s", ultimoCupom);
}

/* ---------- transaction log (255 characters, fixed positions) ---------- */

static void campo(char *r, int pos, int tam, const char *s)
{
    int n = (int)strlen(s);
    memcpy(r + pos, s, n < tam ? n : tam);
}

static void numero(char *r, int pos, int tam, long v)
{
    char b[32];
    snprintf(b, sizeof b, "%0*ld", tam, v);
    campo(r, pos, tam, b + (strlen(b) > (size_t)tam ? strlen(b) - tam : 0));
}

static void cabecalho(char *r, const char *tipo, const char *data, const char *hora)
{
    memset(r, ' ', 255);
    r[255] = 0;
    campo(r, 0, 4, "0001");
    campo(r, 4, 6, "000001");
    campo(r, 10, 3, tipo);
    campo(r, 13, 8, data);
    campo(r, 21, 6, hora);
}

static void agora(char *data, char *hora)
{
    time_t t = time(NULL);
    struct tm *m = localtime(&t);
    strftime(data, 9, "%d%m%Y", m);
    strftime(hora, 7, "%H%M%S", m);
}

static void cartaoMascarado(char *destino, const char *cartao)
{
    size_t n = strlen(cartao);
    snprintf(destino, 40, "%s", cartao);
    if (n > 10) memset(destino + 6, '*', n - 10);
}

static int codigoTransacao(const char *tipo)
{
    const char *tipos[] = { "CDB", "CCR", "CCD", "CCV", "CNC" };
    int i;
    for (i = 0; i < 5; i++) if (strcmp(tipo, tipos[i]) == 0) return i + 1;
    return 0;
}

static void gravaLogEstendido(const Transacao *t, long valor)
{
    char *r = logEstendido;
    cabecalho(r, t->tipo, t->data, t->hora);
    numero(r, 27, 2, codigoTransacao(t->tipo));
    campo(r, 29, 3, pdv);
    numero(r, 32, 6, t->controle);
    numero(r, 38, 12, valor);
    numero(r, 50, 12, 0);
    numero(r, 62, 12, valor);
    campo(r, 74, 4, t->cartao[0] == '4' ? "0001" : t->cartao[0] == '5' ? "0002" : t->cartao[0] ? "0099" : "0000");
    numero(r, 78, 4, 1);
    numero(r, 86, 15, t->controle);
    campo(r, 119, 14, "11222333000181");
    campo(r, 169, 32, t->portador);
}

static void gravaLog(const Transacao *t)
{
    char *r = logBase, mascara[40];
    cabecalho(r, t->tipo, t->data, t->hora);
    if (strcmp(t->tipo, "INI") == 0 || strcmp(t->tipo, "FIM") == 0 || strcmp(t->tipo, "REI") == 0) {
        campo(r, 29, 6, "000000");
        campo(r, 32, 3, pdv);
        numero(r, 35, 8, 1);
        if (t->tipo[0] == 'R') campo(r, 43, 30, "REINICIO SEM FINALIZACAO");
        gravaLogEstendido(t, 0);
        return;
    }
    numero(r, 27, 2, codigoTransacao(t->tipo));
    campo(r, 29, 3, pdv);
    numero(r, 32, 8, 1);
    campo(r, 40, 6, t->cupom);
    numero(r, 46, 12, t->valor);
    numero(r, 59, 2, 1);
    if (strcmp(t->tipo, "VPO") == 0) {
        long pontos = 0;
        int i;
        for (i = 0; i < ntrans; i++)
            if (trans[i].estado == CONFIRMADA && codigoTransacao(trans[i].tipo) && strcmp(trans[i].tipo, "CNC")) pontos += trans[i].valor / 100;
        campo(r, 58, 1, "0");
        numero(r, 81, 12, pontos);
        numero(r, 93, 12, 0);
        campo(r, 105, 2, "00");
        numero(r, 107, 12, t->controle);
        numero(r, 119, 6, t->controle);
        numero(r, 125, 12, (t->controle * 7919L) % 1000000);
        campo(r, 137, 20, "RESGATE DE PREMIO");
        numero(r, 251, 4, 1);
        gravaLogEstendido(t, 0);
        return;
    }
    cartaoMascarado(mascara, t->cartao);
    campo(r, 58, 1, strcmp(t->tipo, "CDB") == 0 ? "N" : "1");
    campo(r, 61, 37, mascara);
    if (strcmp(t->tipo, "CCD")) campo(r, 98, 4, t->validade);
    if (strcmp(t->tipo, "CNC") == 0) {
        numero(r, 106, 6, t->cancelada);
    } else if (strcmp(t->tipo, "CCV")) {
        campo(r, 102, 2, t->tipoOperacao);
        numero(r, 104, 2, t->parcelas);
        if (strcmp(t->tipo, "CCR") == 0) campo(r, 106, 1, "N");
        else { numero(r, 106, 2, 1); campo(r, 108, 8, t->dataDebito); }
        numero(r, 116, 12, t->valorParcela);
        if (strcmp(t->tipo, "CCD")) numero(r, 128, 12, t->taxa);
        if (strcmp(t->tipo, "CDB") == 0) { campo(r, 140, 1, "1"); numero(r, 141, 8, 0); }
        if (strcmp(t->tipo, "CCR") == 0) numero(r, 192, 12, 0);
    }
    campo(r, 149, 2, "00");
    numero(r, 151, 9, t->controle);
    numero(r, 160, 6, t->controle);
    numero(r, 166, 6, (t->controle * 7919L) % 1000000);
    campo(r, 172, 20, "TRANSACAO APROVADA");
    numero(r, 247, 4, 1);
    numero(r, 251, 4, 1);
    gravaLogEstendido(t, t->valor);
}

static Transacao *nova(const char *tipo, int controle)
{
    Transacao *t = &trans[ntrans < 512 ? ntrans++ : 511];
    memset(t, 0, sizeof *t);
    copia(t->tipo, sizeof t->tipo, tipo);
    t->controle = controle;
    t->estado = PENDENTE;
    copia(t->cupom, sizeof t->cupom, "000000");
    agora(t->data, t->hora);
    return t;
}

static Transacao *procura(int controle)
{
    int i;
    for (i = ntrans - 1; i >= 0; i--) if (trans[i].controle == controle) return &trans[i];
    return NULL;
}

/* ---------- receipts ---------- */

static void comprovante(const Transacao *t, const char *titulo, const char *extra)
{
    char texto[4096], mascara[40];
    cartaoMascarado(mascara, t->cartao);
    snprintf(texto, sizeof texto,
             "        %s\n"
             "ESTAB 000001          PDV %s\n"
             "%.2s/%.2s/%.4s %.2s:%.2s:%.2s\n"
             "CARTAO %s\n"
             "VALOR R$ %ld,%02ld\n"
             "%s"
             "CONTROLE %06d  AUT %06ld\n"
             "       TRANSACAO APROVADA\n",
             titulo, pdv, t->data, t->data + 2, t->data + 4, t->hora, t->hora + 2, t->hora + 4,
             mascara, t->valor / 100, t->valor % 100, extra, t->controle, (t->controle * 7919L) % 1000000);
    gravaCupom(t->controle, texto);
}

/* ---------- card transactions ---------- */

static int luhn(const char *cartao)
{
    int soma = 0, dobra = 0, n = (int)strlen(cartao), i;
    if (n < 12) return 0;
    for (i = n - 1; i >= 0; i--) {
        int d = cartao[i] - '0';
        if (d < 0 || d > 9) return 0;
        if (dobra && (d *= 2) > 9) d -= 9;
        soma += d;
        dobra = !dobra;
    }
    return soma % 10 == 0;
}

/* Reads the card: typed by the operator when the program registered EntraCartao, else the PIN pad's card. */
static int leCartao(Transacao *t, int pedeCodigoSeguranca)
{
    char l[256], b[256] = "";
    mensagem("INSIRA OU PASSE O CARTAO");
    if (!cb.cartao) {
        copia(t->cartao, sizeof t->cartao, CARTAO_PINPAD);
        copia(t->validade, sizeof t->validade, "1230");
        copia(t->portador, sizeof t->portador, "PORTADOR DO CARTAO");
        return 1;
    }
    copia(l, sizeof l, "DIGITE O NUMERO DO CARTAO");
    if (cb.cartao(l, b) != 1) return 0;
    soDigitos(t->cartao, sizeof t->cartao, b);
    if (!t->cartao[0]) return 0;
    if (cb.validade) {
        b[0] = 0;
        copia(l, sizeof l, "VALIDADE DO CARTAO (MM/AA)");
        if (cb.validade(l, b) != 1) return 0;
        soDigitos(t->validade, sizeof t->validade, b);
    }
    if (pedeCodigoSeguranca && cb.codigoSeguranca) {
        b[0] = 0;
        copia(l, sizeof l, "CODIGO DE SEGURANCA");
        if (cb.codigoSeguranca(l, b, 4) != 1) return 0;
    }
    return 1;
}

/* Receivers of a split: records of 12-digit cents + 14-digit CNPJ + "0"; they must add up to the total. */
static long valorRecebedor(const char *recebedores, int i)
{
    char v[13];
    memcpy(v, recebedores + i * 27, 12);
    v[12] = 0;
    return atol(v);
}

static int splitValido(long total, const char *qtdItens, const char *itens, const char *qtdRecebedores, const char *recebedores)
{
    int n = atoi(qtdRecebedores), i;
    long soma = 0;
    if (atoi(qtdItens) <= 0 || (int)strlen(itens) != atoi(qtdItens) * 50) return 0;
    if (n <= 0 || (int)strlen(recebedores) != n * 27) return 0;
    for (i = 0; i < n; i++) soma += valorRecebedor(recebedores, i);
    return soma == total;
}

static int transacaoCartao(const char *tipo, const char *titulo, const char *valor, const char *cupom, char *controleSaida,
                           const char *tipoOperacao, const char *parcelas, const char *dataDebito, const char *valorParcela,
                           const char *taxa, const char *split[4], long saque)
{
    Transacao t;
    char extra[1024] = "";
    memset(&t, 0, sizeof t);
    journal("DPOSDRV", "%s valor=%s cupom=%s parcelas=%s%s", titulo, valor, cupom, parcelas ? parcelas : "-", split ? " split" : "");
    if (!inicializado) { journal("DPOSDRV", "  DPOS nao inicializado"); return RET_NEGADA; }
    if (!leCartao(&t, strcmp(tipo, "CCR") == 0) || operadorCancelou()) {
        erro("OPERACAO CANCELADA");
        return RET_CANCELADA;
    }
    terminal("AGUARDE, AUTORIZANDO...");
    if (cb.processa) cb.processa();
    t.valor = centavos(valor) + saque;
    if (!luhn(t.cartao)) { erro("CARTAO INVALIDO"); return RET_NEGADA; }
    if (t.valor <= 0) { erro("VALOR INVALIDO"); return RET_NEGADA; }
    if (split && !splitValido(centavos(valor), split[0], split[1], split[2], split[3])) { erro("DIVISAO DO PAGAMENTO INVALIDA"); return RET_NEGADA; }
    {
        Transacao *n = nova(tipo, proximoControle());
        copia(n->cupom, sizeof n->cupom, cupom);
        copia(n->cartao, sizeof n->cartao, t.cartao);
        copia(n->validade, sizeof n->validade, t.validade);
        copia(n->portador, sizeof n->portador, t.portador);
        copia(n->tipoOperacao, sizeof n->tipoOperacao, tipoOperacao ? tipoOperacao : "");
        copia(n->dataDebito, sizeof n->dataDebito, dataDebito ? dataDebito : "");
        n->valor = t.valor;
        n->parcelas = parcelas ? atoi(parcelas) : 0;
        n->valorParcela = valorParcela ? centavos(valorParcela) : 0;
        n->taxa = taxa ? centavos(taxa) : 0;
        if (n->parcelas > 1) snprintf(extra, sizeof extra, "PARCELAS %02d DE R$ %ld,%02ld\n", n->parcelas, n->valorParcela / 100, n->valorParcela % 100);
        if (dataDebito && *dataDebito) snprintf(extra + strlen(extra), sizeof extra - strlen(extra), "DEBITO EM %.2s/%.2s/%.4s\n", dataDebito, dataDebito + 2, dataDebito + 4);
        if (saque) snprintf(extra + strlen(extra), sizeof extra - strlen(extra), "SAQUE R$ %ld,%02ld\n", saque / 100, saque % 100);
        if (split) {
            int i, q = atoi(split[2]);
            for (i = 0; i < q; i++) {
                long c = valorRecebedor(split[3], i);
                snprintf(extra + strlen(extra), sizeof extra - strlen(extra), "RECEBEDOR %.14s R$ %ld,%02ld\n", split[3] + i * 27 + 12, c / 100, c % 100);
            }
        }
        comprovante(n, titulo, extra);
        gravaLog(n);
        snprintf(controleSaida, 7, "%06d", n->controle);
        journal("DPOSDRV", "  aprovada controle=%06d valor=%ld", n->controle, n->valor);
    }
    mensagem("TRANSACAO APROVADA");
    return RET_OK;
}

int TransacaoCartaoCreditoCompleta(char *valor, char *cupom, char *controle, char *tipoOperacao, char *parcelas,
                                   char *valorParcela, char *taxa, char *permite, char *reservado)
{
    return transacaoCartao("CCR", "CREDITO", valor, cupom, controle, tipoOperacao, parcelas, NULL, valorParcela, taxa, NULL, 0);
}

int TransacaoCartaoCreditoCompletaSplit(char *valor, char *cupom, char *controle, char *tipoOperacao, char *parcelas,
                                        char *valorParcela, char *taxa, char *permite, char *reservado,
                                        char *qtdItens, char *itens, char *qtdRecebedores, char *recebedores)
{
    const char *split[4] = { qtdItens, itens, qtdRecebedores, recebedores };
    return transacaoCartao("CCR", "CREDITO", valor, cupom, controle, tipoOperacao, parcelas, NULL, valorParcela, taxa, split, 0);
}

int TransacaoCartaoDebitoCompleta(char *valor, char *cupom, char *controle, char *tipoOperacao, char *parcelas, char *parcelaAtual,
                                  char *dataDebito, char *valorParcela, char *taxa, char *permite, char *reservado)
{
    return transacaoCartao("CDB", "DEBITO", valor, cupom, controle, tipoOperacao, parcelas, dataDebito, valorParcela, taxa, NULL, 0);
}

int TransacaoCartaoDebitoCompletaSplit(char *valor, char *cupom, char *controle, char *tipoOperacao, char *parcelas, char *parcelaAtual,
                                       char *dataDebito, char *valorParcela, char *taxa, char *permite, char *reservado,
                                       char *qtdItens, char *itens, char *qtdRecebedores, char *recebedores)
{
    const char *split[4] = { qtdItens, itens, qtdRecebedores, recebedores };
    return transacaoCartao("CDB", "DEBITO", valor, cupom, controle, tipoOperacao, parcelas, dataDebito, valorParcela, taxa, split, 0);
}

int TransacaoCartaoCrediarioCompleta(char *valor, char *cupom, char *controle, char *parcelas, char *data,
                                     char *valorParcela, char *entrada, char *permite, char *reservado)
{
    return transacaoCartao("CCD", "CREDIARIO", valor, cupom, controle, "", parcelas, data, valorParcela, NULL, NULL, 0);
}

int TransacaoCartaoVoucherCompleta(char *valor, char *cupom, char *controle, char *reservado)
{
    return transacaoCartao("CCV", "VOUCHER", valor, cupom, controle, NULL, NULL, NULL, NULL, NULL, NULL, 0);
}

int TransacaoCartaoCompraSaqueCompleta(char *valorCompra, char *valorSaque, char *cupom, char *controle, char *permite)
{
    return transacaoCartao("CDB", "DEBITO COM SAQUE", valorCompra, cupom, controle, "", "00", NULL, NULL, NULL, NULL, centavos(valorSaque));
}

/* ---------- confirmation, undo, finalisation ---------- */

/* A pending transaction moves to the new state (confirmed or undone); one already there answers OK again. */
static int encerraPendente(const char *funcao, const char *controle, int novo)
{
    Transacao *t = procura(atoi(controle));
    journal("DPOSDRV", "%s(%s) %s", funcao, controle, t ? NOME_ESTADO[t->estado] : "nao encontrada");
    if (t == NULL) return RET_NAO_ENCONTRADA;
    if (t->estado == PENDENTE) t->estado = novo;
    return t->estado == novo ? RET_OK : RET_NEGADA;
}

int ConfirmaCartaoCredito(char *controle) { return encerraPendente("ConfirmaCartaoCredito", controle, CONFIRMADA); }
int ConfirmaCartaoDebito(char *controle) { return encerraPendente("ConfirmaCartaoDebito", controle, CONFIRMADA); }
int ConfirmaCartaoVoucher(char *controle) { return encerraPendente("ConfirmaCartaoVoucher", controle, CONFIRMADA); }
int DesfazCartao(char *controle) { return encerraPendente("DesfazCartao", controle, DESFEITA); }

int FinalizaTransacao(void)
{
    int i;
    journal("DPOSDRV", "FinalizaTransacao modo=%s", modoDesfazimento ? "explicito" : "automatico");
    if (modoDesfazimento == 0)
        for (i = 0; i < ntrans; i++)
            if (trans[i].estado == PENDENTE) { trans[i].estado = DESFEITA; journal("DPOSDRV", "  desfeita %06d", trans[i].controle); }
    return RET_OK;
}

/* ---------- administrative functions ---------- */

int TransacaoCancelamentoPagamento(char *controleSaida)
{
    Transacao *alvo = NULL, *c;
    int i;
    journal("DPOSDRV", "TransacaoCancelamentoPagamento");
    if (!inicializado) return RET_NEGADA;
    for (i = ntrans - 1; i >= 0 && alvo == NULL; i--)
        if (trans[i].estado == CONFIRMADA && codigoTransacao(trans[i].tipo) && strcmp(trans[i].tipo, "CNC")) alvo = &trans[i];
    mensagem("CANCELAMENTO DE TRANSACAO");
    if (cb.numero) {
        long n;
        if (!pedeNumero("NUMERO DE CONTROLE DA TRANSACAO", 1, 999999, 6, &n)) { erro("OPERACAO CANCELADA"); return RET_CANCELADA; }
        if (n > 0) alvo = procura((int)n);
    }
    if (alvo == NULL || alvo->estado != CONFIRMADA || !strcmp(alvo->tipo, "CNC")) { erro("TRANSACAO NAO ENCONTRADA"); return RET_NAO_ENCONTRADA; }
    if (cb.valor) {
        char l[256], b[256] = "", mi[] = "1", ma[] = "999999999999";
        copia(l, sizeof l, "VALOR DA TRANSACAO");
        if (cb.valor(l, b, mi, ma) != 1) { erro("OPERACAO CANCELADA"); return RET_CANCELADA; }
        if (centavos(b) != alvo->valor) { erro("VALOR NAO CONFERE"); return RET_NEGADA; }
    }
    if (!confirma("CONFIRMA O CANCELAMENTO?") || operadorCancelou()) { erro("OPERACAO CANCELADA"); return RET_CANCELADA; }
    alvo->estado = CANCELADA;
    c = nova("CNC", proximoControle());
    copia(c->cartao, sizeof c->cartao, alvo->cartao);
    copia(c->validade, sizeof c->validade, alvo->validade);
    copia(c->portador, sizeof c->portador, alvo->portador);
    c->valor = alvo->valor;
    c->cancelada = alvo->controle;
    {
        char extra[64];
        snprintf(extra, sizeof extra, "TRANSACAO CANCELADA %06d\n", alvo->controle);
        comprovante(c, "CANCELAMENTO", extra);
    }
    gravaLog(c);
    snprintf(controleSaida, 7, "%06d", c->controle);
    mensagem("CANCELAMENTO APROVADO");
    return RET_OK;
}

int TransacaoReimpressaoCupom(void)
{
    char caminho[600], linha[512];
    FILE *origem, *destino;
    journal("DPOSDRV", "TransacaoReimpressaoCupom %s", ultimoCupom[0] ? ultimoCupom : "(nenhum)");
    if (!ultimoCupom[0] || (origem = fopen(ultimoCupom, "r")) == NULL) { erro("NAO HA COMPROVANTE"); return RET_NAO_ENCONTRADA; }
    snprintf(caminho, sizeof caminho, "%s/ULTIMO.PRN", cupons);
    if ((destino = fopen(caminho, "w")) != NULL) {
        fputs("          *** REIMPRESSAO ***\n", destino);
        while (fgets(linha, sizeof linha, origem)) fputs(linha, destino);
        fclose(destino);
    }
    fclose(origem);
    return RET_OK;
}

int TransacaoResumoVendas(char *controleSaida)
{
    static const char *tipos[] = { "CDB", "CCR", "CCD", "CCV" };
    static const char *nomes[] = { "DEBITO", "CREDITO", "CREDIARIO", "VOUCHER" };
    char texto[2048];
    long total = 0;
    int i, j;
    Transacao *r;
    journal("DPOSDRV", "TransacaoResumoVendas");
    if (!inicializado) return RET_NEGADA;
    r = nova("RES", proximoControle());
    snprintf(texto, sizeof texto, "        RESUMO DE VENDAS\nESTAB 000001          PDV %s\n", pdv);
    for (j = 0; j < 4; j++) {
        long soma = 0;
        int qtd = 0;
        for (i = 0; i < ntrans; i++)
            if (trans[i].estado == CONFIRMADA && strcmp(trans[i].tipo, tipos[j]) == 0) { qtd++; soma += trans[i].valor; }
        snprintf(texto + strlen(texto), sizeof texto - strlen(texto), "%-10s %3d  R$ %ld,%02ld\n", nomes[j], qtd, soma / 100, soma % 100);
        total += soma;
    }
    snprintf(texto + strlen(texto), sizeof texto - strlen(texto), "TOTAL          R$ %ld,%02ld\nCONTROLE %06d\n", total / 100, total % 100, r->controle);
    gravaCupom(r->controle, texto);
    snprintf(controleSaida, 7, "%06d", r->controle);
    return RET_OK;
}

int TransacaoSimulacaoCrediario(char *valor, char *cupom, char *controleSaida)
{
    long v = centavos(valor), n = 12, parcela;
    char texto[512];
    Transacao *s;
    journal("DPOSDRV", "TransacaoSimulacaoCrediario valor=%s", valor);
    if (!inicializado) return RET_NEGADA;
    if (cb.numero && !pedeNumero("NUMERO DE PARCELAS", 1, 12, 2, &n)) { erro("OPERACAO CANCELADA"); return RET_CANCELADA; }
    if (v <= 0 || n < 1 || n > 12) { erro("VALOR INVALIDO"); return RET_NEGADA; }
    parcela = (v + n - 1) / n;
    s = nova("SIM", proximoControle());
    s->estado = CONFIRMADA;
    snprintf(texto, sizeof texto, "     SIMULACAO DE CREDIARIO\nVALOR R$ %ld,%02ld\n%ld X R$ %ld,%02ld\nCONTROLE %06d\n",
             v / 100, v % 100, n, parcela / 100, parcela % 100, s->controle);
    gravaCupom(s->controle, texto);
    snprintf(controleSaida, 7, "%06d", s->controle);
    if (cb.alerta) { char b[256]; snprintf(b, sizeof b, "SIMULACAO: %ld X R$ %ld,%02ld", n, parcela / 100, parcela % 100); cb.alerta(b); }
    return RET_OK;
}

int TransacaoResgatePremio(char *cupom, char *controle)
{
    Transacao *t;
    journal("DPOSDRV", "TransacaoResgatePremio cupom=%s controle=%s", cupom, controle);
    if (!inicializado) return RET_NEGADA;
    t = nova("VPO", proximoControle());
    t->estado = CONFIRMADA;
    gravaLog(t);
    mensagem("RESGATE DE PREMIO REGISTRADO");
    return RET_OK;
}

/* PIN pad special transactions: 130 reads the CPF typed by the customer (answer from byte 36),
   107 asks the customer to confirm (byte 0 'O' = confirmed). With no keypad of its own, the
   stand-in takes the customer's keys from the operator callbacks; without them there is no answer. */
int TransacaoEspecial(int codigo, unsigned char *dados)
{
    journal("DPOSDRV", "TransacaoEspecial(%d, \"%.32s\")", codigo, dados);
    if (codigo == 130 && cb.numero) {
        long cpf;
        if (!pedeNumero("CPF DIGITADO PELO CLIENTE", 0, 0, 11, &cpf)) return RET_CANCELADA;
        memset(dados + 36, ' ', 32);
        numero((char *)dados, 36, 11, cpf);
        return RET_OK;
    }
    if (codigo == 107 && cb.confirmacao) {
        char b[64];
        snprintf(b, sizeof b, "%.32s", dados);
        dados[0] = confirma(b) ? 'O' : 'C';
        return RET_OK;
    }
    return RET_CANCELADA;
}

/* ---------- initialisation ---------- */

void VersaoDPOS(char *versao) { strcpy(versao, "8.22.02.07"); }

int InicializaDPOS(void)
{
    Transacao *t;
    carregaIni();
    t = nova(inicializado ? "REI" : "INI", 0);
    t->estado = CONFIRMADA;
    gravaLog(t);
    inicializado = 1;
    journal("DPOSDRV", "InicializaDPOS PDV=%s CUPONS=%s (%s)", pdv, cupons, t->tipo);
    return RET_OK;
}

int FinalizaDPOS(void)
{
    Transacao *t = nova("FIM", 0);
    t->estado = CONFIRMADA;
    gravaLog(t);
    inicializado = 0;
    journal("DPOSDRV", "FinalizaDPOS");
    return RET_OK;
}

int ConfiguraModoDesfazimento(int modo)
{
    modoDesfazimento = modo;
    journal("DPOSDRV", "ConfiguraModoDesfazimento(%d)", modo);
    return RET_OK;
}

int IdentificacaoAutomacaoComercial(char *nome, char *versao, char *reservado)
{
    journal("DPOSDRV", "IdentificacaoAutomacaoComercial(%s, %s)", nome, versao);
    return RET_OK;
}

int ConfiguraFluxoExternoQUASAZO5(void)
{
    journal("DPOSDRV", "ConfiguraFluxoExternoQUASAZO5");
    return RET_OK;
}

int DefineParametroTransacao(int codigo, const char *valor, int tamanho)
{
    journal("DPOSDRV", "DefineParametroTransacao(%d, %.*s)", codigo, tamanho, valor ? valor : "");
    return RET_OK;
}

void ObtemLogUltimaTransacao(char *log)
{
    if (strcmp(log, "LOGESTENDIDO") == 0) {
        if (logEstendido[0]) strcpy(log, logEstendido);
    } else {
        strcpy(log, logBase);
    }
}

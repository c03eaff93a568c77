/* Stand-in for dll1efc4.dll, the driver of the Urano 1EF fiscal printer (ECF model "4",
   Urano_1EF.vb). Keeps the printer's state in memory, answers 33 ("Comando OK") as the vendor DLL does,
   the printer state codes from EstadoImpressora (118 em período de venda, 119 em venda de item,
   120 em pagamento, 124 dia fechado, 125 não vinculado, 126 gerencial, 127 vinculado) and the
   registers read by LeRegistrador; writes what the printer prints to journal/Urano_1EF.log. */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <ctype.h>
#include <time.h>
#include "journal.h"
#include "arquivo_windows.h"

#define DEV "Urano_1EF"
#define OK 33
#define NAO_INICIALIZADA 2
#define FORA_SEQUENCIA 52
#define NAO_COMECOU_VENDA 53
#define NAO_HOUVE_PAGAMENTO 54
#define HORARIO_VERAO_APOS_FECHAMENTO 74
#define REGISTRADOR_INVALIDO 80
#define TRANSACAO_INEXISTENTE 84
#define TRANSACAO_CANCELADA 85
#define MONTANTE_ZERO 91
#define INDICE_PAGAMENTO_INVALIDO 93
#define VINCULADO_NAO_ENCONTRADO 105

static int iniciada, estado = 118, verao, papelFim, poucoPapel;
static long coo, cro = 1, crz, cooUltimoCupom, cooVinculavel;
static long long gt, gtInicioCupom, descontos, cancelamentos, totalDoc, pago;
static int nItens, ultimoCupomCancelado;
static long long itens[1000];
static int cancelado[1000];
static char pagamentos[10][11] = { "DINHEIRO", "CHEQUE", "CARTAO" };

/* "1.234,56", "1234,56" ou "123456" (centavos) → centavos; casas = casas decimais de um valor sem vírgula */
static long long centavos(const char *s, int casas)
{
    long long v = 0;
    int depois = -1;
    for (; s && *s; s++) {
        if (isdigit((unsigned char)*s)) { v = v * 10 + (*s - '0'); if (depois >= 0) depois++; }
        else if (*s == ',') depois = 0;
    }
    if (depois >= 0) casas = depois;
    while (casas > 2) { v /= 10; casas--; }
    while (casas < 2) { v *= 10; casas++; }
    return v;
}

/* quantidade "2" ou "2,500" → milésimos */
static long long milesimos(const char *s)
{
    return centavos(s, 0) * 10;
}

static void valor(char *saida, size_t n, long long c)
{
    snprintf(saida, n, "%lld,%02lld", c / 100, (c < 0 ? -c : c) % 100);
}

static int abreDocumento(const char *nome)
{
    char data[24];
    if (estado != 118 && estado != 124) return FORA_SEQUENCIA;
    coo++;
    totalDoc = pago = 0;
    hora_local("%d/%m/%Y %H:%M:%S", data, sizeof data);
    journal(DEV, "COO %06ld %s %s", coo, data, nome);
    return OK;
}

int InicializaDLL(char *porta) { iniciada = 1; return OK; }
int FinalizaDLL(void) { iniciada = 0; return OK; }

int EstadoImpressora(void) { return iniciada ? estado : NAO_INICIALIZADA; }

int LeSensor(char *sensor)
{
    if (!iniciada) return NAO_INICIALIZADA;
    if (sensor && *sensor == '0') return papelFim ? 49 : 48;
    return poucoPapel ? 49 : 48;
}

int LeRegistrador(char *registrador, char *buffer)
{
    int r = atoi(registrador);
    char v[40];
    if (!iniciada) return NAO_INICIALIZADA;
    v[0] = 0;
    switch (r) {
    case 0: valor(v, sizeof v, gt); break;                          /* grande total, com o cupom em curso */
    case 18: snprintf(v, sizeof v, "%06ld", coo); break;
    case 23: snprintf(v, sizeof v, "%04ld", cro); break;
    case 25: snprintf(v, sizeof v, "UR1EF0000000012345"); break;
    case 26: snprintf(v, sizeof v, "001"); break;
    case 27: hora_local("%d/%m/%y", v, sizeof v); break;
    case 28: hora_local("%H:%M:%S", v, sizeof v); if (verao) strcat(v, " V"); break;
    case 33: snprintf(v, sizeof v, "%03d", nItens); break;
    case 52: valor(v, sizeof v, gtInicioCupom); break;               /* total antes do cupom em curso */
    case 53: valor(v, sizeof v, descontos); break;                   /* descontos do cupom em curso */
    case 57: valor(v, sizeof v, cancelamentos); break;               /* cancelamentos do cupom em curso */
    case 61: valor(v, sizeof v, estado >= 119 && estado <= 121 ? pago : 0); break;   /* pago no cupom em curso */
    case 54: case 55: case 56: case 58: case 59: case 60: valor(v, sizeof v, 0); break;
    default:
        if (r >= 42 && r <= 51) { snprintf(v, sizeof v, "%-10s", pagamentos[r - 42]); break; }
        return REGISTRADOR_INVALIDO;
    }
    strcpy(buffer, v);
    return OK;
}

int ImprimeCabecalho(void)
{
    if (!iniciada) return NAO_INICIALIZADA;
    journal(DEV, "URANO 1EF - CABECALHO DO CONTRIBUINTE");
    return OK;
}

int VendaItem(char *codigo, char *descricao, char *quant, char *preco, char *taxa, char *unidade, char *formato)
{
    long long q = milesimos(quant), p, total;
    int r;
    texto_da_impressora(codigo);
    texto_da_impressora(descricao);
    texto_da_impressora(unidade);
    texto_da_impressora(taxa);
    if (!iniciada) return NAO_INICIALIZADA;
    if (estado != 119) {
        if ((r = abreDocumento("CUPOM FISCAL")) != OK) return r;
        estado = 119; nItens = 0; descontos = cancelamentos = 0; gtInicioCupom = gt;
    }
    p = centavos(preco, atoi(formato) == 2 ? 3 : 2);
    if (q <= 0) return 99;
    if (p <= 0) return 98;
    if (taxa == NULL || *taxa == 0) return 42;
    if (nItens >= 1000) return 72;
    total = (q * p + 500) / 1000;
    itens[nItens] = total; cancelado[nItens] = 0; nItens++;
    gt += total; totalDoc += total;
    journal(DEV, "ITEM %03d %s %s %s %s x %s %s = %lld,%02lld", nItens, codigo, descricao, quant, unidade, preco, taxa,
            total / 100, total % 100);
    return OK;
}

int DescontoItem(char *cancela, char *descricao, char *valorDesconto)
{
    long long v = centavos(valorDesconto, 2);
    texto_da_impressora(descricao);
    if (!iniciada) return NAO_INICIALIZADA;
    if (estado != 119 || nItens == 0 || cancelado[nItens - 1]) return 83;
    if (v <= 0 || v >= itens[nItens - 1]) return 61;
    itens[nItens - 1] -= v; descontos += v; totalDoc -= v;
    journal(DEV, "DESCONTO ITEM %03d %lld,%02lld", nItens, v / 100, v % 100);
    return OK;
}

int CancelaItem(char *descricao, char *transacao)
{
    int n = atoi(transacao);
    texto_da_impressora(descricao);
    if (!iniciada) return NAO_INICIALIZADA;
    if (estado != 119) return NAO_COMECOU_VENDA;
    if (n < 1 || n > nItens) return TRANSACAO_INEXISTENTE;
    if (cancelado[n - 1]) return TRANSACAO_CANCELADA;
    cancelado[n - 1] = 1; cancelamentos += itens[n - 1]; totalDoc -= itens[n - 1];
    journal(DEV, "ITEM %03d CANCELADO %lld,%02lld", n, itens[n - 1] / 100, itens[n - 1] % 100);
    return OK;
}

static int ajusteSubtotal(const char *nome, char *valorAjuste, int sinal)
{
    long long v = centavos(valorAjuste, 2);
    if (!iniciada) return NAO_INICIALIZADA;
    if (estado != 119) return FORA_SEQUENCIA;
    if (v <= 0 || (sinal < 0 && v >= totalDoc)) return sinal < 0 ? 89 : 88;
    totalDoc += sinal * v;
    if (sinal < 0) descontos += v; else gt += v;
    journal(DEV, "%s SUBTOTAL %lld,%02lld", nome, v / 100, v % 100);
    return OK;
}

int AcrescimoSubtotal(char *operacao, char *descricao, char *valorAjuste) { return ajusteSubtotal("ACRESCIMO", valorAjuste, 1); }
int DescontoSubtotal(char *operacao, char *descricao, char *valorAjuste) { return ajusteSubtotal("DESCONTO", valorAjuste, -1); }

int Pagamento(char *forma, char *descricao, char *valorPago, char *acumular)
{
    long long v = centavos(valorPago, 2);
    int f = atoi(forma);
    texto_da_impressora(forma);
    texto_da_impressora(descricao);
    if (!iniciada) return NAO_INICIALIZADA;
    if (estado != 119 && estado != 120 && estado != 125) return FORA_SEQUENCIA;
    if (f < 0 || f > 9 || pagamentos[f][0] == 0) return INDICE_PAGAMENTO_INVALIDO;
    if (v <= 0) return MONTANTE_ZERO;
    if (estado == 119) estado = 120;
    pago += v;
    if (*acumular == '1') cooVinculavel = coo;
    journal(DEV, "PAGAMENTO %s %lld,%02lld", pagamentos[f], v / 100, v % 100);
    return OK;
}

int Propaganda(char *tipo, char *texto)
{
    texto_da_impressora(texto);
    if (!iniciada) return NAO_INICIALIZADA;
    if (estado != 120) return FORA_SEQUENCIA;
    journal(DEV, "MENSAGEM %s", texto);
    return OK;
}

int FechaCupom(char *operador)
{
    texto_da_impressora(operador);
    if (!iniciada) return NAO_INICIALIZADA;
    if (estado == 127) {
        journal(DEV, "COO %06ld FIM DO COMPROVANTE VINCULADO", coo);
        estado = 118;
        return OK;
    }
    if (estado != 120 && estado != 125) return FORA_SEQUENCIA;
    if (pago < totalDoc) return NAO_HOUVE_PAGAMENTO;
    journal(DEV, "TOTAL %lld,%02lld TROCO %lld,%02lld", totalDoc / 100, totalDoc % 100, (pago - totalDoc) / 100, (pago - totalDoc) % 100);
    journal(DEV, "COO %06ld FIM DO %s", coo, estado == 120 ? "CUPOM FISCAL" : "COMPROVANTE NAO VINCULADO");
    if (estado == 120) {
        gt = gtInicioCupom + totalDoc; gtInicioCupom = gt; descontos = cancelamentos = 0;
        cooUltimoCupom = coo; ultimoCupomCancelado = 0;
    }
    estado = 118;
    return OK;
}

int CancelaVenda(char *operador)
{
    texto_da_impressora(operador);
    if (!iniciada) return NAO_INICIALIZADA;
    if (estado != 119 && estado != 120 && estado != 121) return 63;
    journal(DEV, "COO %06ld CUPOM FISCAL CANCELADO %lld,%02lld", coo, totalDoc / 100, totalDoc % 100);
    gt = gtInicioCupom; descontos = cancelamentos = 0;
    cooUltimoCupom = coo; ultimoCupomCancelado = 1;
    estado = 118;
    return OK;
}

int CancelaCupom(char *autorizacao, char *operador)
{
    int r;
    texto_da_impressora(autorizacao);
    texto_da_impressora(operador);
    if (!iniciada) return NAO_INICIALIZADA;
    if (cooUltimoCupom == 0 || ultimoCupomCancelado || cooUltimoCupom != coo) return 63;
    if ((r = abreDocumento("CANCELAMENTO DE CUPOM FISCAL")) != OK) return r;
    journal(DEV, "COO DO CUPOM CANCELADO %06ld", cooUltimoCupom);
    ultimoCupomCancelado = 1;
    estado = 118;
    return OK;
}

int Relatorio_XZ(char *tipo)
{
    int r;
    char texto[160];
    if (!iniciada) return NAO_INICIALIZADA;
    if (*tipo == '2') {
        if ((r = abreDocumento("RELATORIO GERENCIAL")) != OK) return r;
        estado = 126;
        return OK;
    }
    if (estado != 118 && !(*tipo == '0' && estado == 124)) return FORA_SEQUENCIA;
    if (*tipo == '1') crz++;
    if ((r = abreDocumento(*tipo == '1' ? "REDUCAO Z" : "LEITURA X")) != OK) return r;
    snprintf(texto, sizeof texto, "CRZ %04ld CRO %04ld GT %lld,%02lld", crz, cro, gt / 100, gt % 100);
    journal(DEV, "%s", texto);
    if (*tipo == '1') estado = 124;
    return OK;
}

int LinhasLivres(char *linha)
{
    size_t i, n;
    texto_da_impressora(linha);
    if (!iniciada) return NAO_INICIALIZADA;
    if (estado != 126 && estado != 127) return FORA_SEQUENCIA;
    n = strlen(linha);
    for (i = 0; i < n; i += 48) journal(DEV, "| %.48s", linha + i);
    return OK;
}

int FinalizaRelatorio(char *operador)
{
    texto_da_impressora(operador);
    if (!iniciada) return NAO_INICIALIZADA;
    if (estado != 126) return FORA_SEQUENCIA;
    journal(DEV, "COO %06ld FIM DO RELATORIO GERENCIAL", coo);
    estado = 118;
    return OK;
}

int AvancaLinhas(char *linhas) { return iniciada ? OK : NAO_INICIALIZADA; }

int ProgramaRelogio(char *tipo, char *data, char *hora)
{
    if (!iniciada) return NAO_INICIALIZADA;
    if (*tipo == '1' || *tipo == '2') {
        if (estado != 124) return HORARIO_VERAO_APOS_FECHAMENTO;
        verao = *tipo == '1';
        journal(DEV, "HORARIO DE VERAO %s", verao ? "ATIVADO" : "DESATIVADO");
        return OK;
    }
    journal(DEV, "RELOGIO PROGRAMADO %s %s", data, hora);
    return OK;
}

int AbreGaveta(void)
{
    if (!iniciada) return NAO_INICIALIZADA;
    journal(DEV, "GAVETA ABERTA");
    return OK;
}

int Autentica(void)
{
    char data[24];
    if (!iniciada) return NAO_INICIALIZADA;
    hora_local("%d/%m/%Y %H:%M:%S", data, sizeof data);
    journal(DEV, "AUTENTICACAO COO %06ld %s", coo, data);
    return OK;
}

int EmiteNaoVinculado(char *codigo, char *descricao, char *valorOperacao)
{
    long long v = centavos(valorOperacao, 2);
    char nome[64];
    int r;
    texto_da_impressora(codigo);
    texto_da_impressora(descricao);
    if (!iniciada) return NAO_INICIALIZADA;
    if (v <= 0) return MONTANTE_ZERO;
    if (atoi(codigo) < 0 || atoi(codigo) > 9) return 102;
    snprintf(nome, sizeof nome, "COMPROVANTE NAO VINCULADO %s %s", codigo, descricao);
    if ((r = abreDocumento(nome)) != OK) return r;
    totalDoc = v;
    estado = 125;
    journal(DEV, "VALOR %lld,%02lld", v / 100, v % 100);
    return OK;
}

int EmiteVinculado(char *cooCupom, char *sequencia)
{
    int r;
    if (!iniciada) return NAO_INICIALIZADA;
    if (atol(cooCupom) != cooVinculavel || cooVinculavel != coo || atoi(sequencia) != 1) return VINCULADO_NAO_ENCONTRADO;
    if ((r = abreDocumento("COMPROVANTE VINCULADO")) != OK) return r;
    journal(DEV, "COO DO CUPOM %06ld", cooVinculavel);
    cooVinculavel = 0;
    estado = 127;
    return OK;
}

int LeituraMF(char *tipo, char *inicio, char *fim, char *arquivo)
{
    int r;
    if (!iniciada) return NAO_INICIALIZADA;
    if ((r = abreDocumento("LEITURA DA MEMORIA FISCAL")) != OK) return r;
    journal(DEV, "%s %s A %s CRZ ATUAL %04ld", *tipo == '0' ? "DATA" : "REDUCAO", inicio, fim, crz);
    return OK;
}

int FormaPagamento(char *forma, char *descricao)
{
    int f = atoi(forma);
    texto_da_impressora(descricao);
    if (!iniciada) return NAO_INICIALIZADA;
    if (f < 0 || f > 9) return INDICE_PAGAMENTO_INVALIDO;
    if (estado != 124 && estado != 118) return 95;
    snprintf(pagamentos[f], sizeof pagamentos[f], "%s", descricao);
    journal(DEV, "FORMA DE PAGAMENTO %02d %s", f, descricao);
    return OK;
}

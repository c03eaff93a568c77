/* Stand-in for InterfaceEpson.dll, the driver of the Epson TM-T81F fiscal printer (ECF model "7",
   Epson_TM_T81F.vb). Keeps the printer's state in memory (open document, counters, totals, last Z,
   fiscal memory of the day's documents), answers 0 on success as the vendor DLL does and writes what
   the printer prints to journal/Epson_TM_T81F.log. Files go to the path the driver names. */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <time.h>
#include <sys/stat.h>
#include <unistd.h>
#include "journal.h"
#include "arquivo_windows.h"

#define DEV "Epson_TM_T81F"
#define OK 0
#define ERRO_ESTADO 0x0301      /* comando não permitido no estado atual */
#define ERRO_PARAM 0x0302       /* parâmetro inválido */
#define ERRO_PAGAMENTO 0x0303   /* pagamento insuficiente */

/* documento aberto: 0 nenhum, 1 cupom fiscal, 2 CCD, 4 relatório gerencial, 5 comprovante não fiscal */
static int porta, doc, jornada = 1, zPendente, verao, ead;
static long coo, crz, cro = 1, gnf, cdc, nfc, grg, ccf;
static long long gt, vendaBrutaDia, descontosDia, acrescimosDia, cancelamentosDia;
static long long subtotal, pago, vendaDoc, ultimoVendaBrutaZ;
static int nItens, ultimoDoc, ultimoDocCancelado;   /* ultimoDoc: 1 cupom fiscal, 27 não fiscal, 0 outro */
static long long itens[1000];
static int itemCancelado[1000];
static char aliqItem[1000][4];
static char ultimaRZ[1200];

struct aliq { char codigo[4]; char tipo; int taxa; long long base; };
static struct aliq aliquotas[24] = { {"T1", 'T', 1800}, {"T2", 'T', 1200}, {"T3", 'T', 700}, {"S1", 'S', 500},
                                     {"F", 'F'}, {"I", 'I'}, {"N", 'N'} };
static int nAliquotas = 7;
static char gerenciais[20][32] = { "RELATORIO GERAL" };
static int nGerenciais = 1;
static char pagamentos[20][16] = { "Dinheiro", "Cheque", "Cartao" };
static int nPagamentos = 3;

/* memória fiscal e fita detalhe: documentos e reduções do equipamento */
struct documento { long coo; char tipo[24]; char data[9]; long long valor; };
static struct documento docs[2000];
static int nDocs;
struct reducao { long crz, coo, cro; char data[9]; long long vendaBruta, gt; };
static struct reducao reducoes[500];
static int nReducoes;

/* ddMMyyyy → yyyyMMdd, so that dates compare as text */
static void dataAmd(char *amd, const char *dma)
{
    snprintf(amd, 9, "%.4s%.2s%.2s", dma + 4, dma + 2, dma);
}

static void registraDoc(const char *tipo, long long valor)
{
    if (nDocs >= 2000) return;
    docs[nDocs].coo = coo;
    snprintf(docs[nDocs].tipo, sizeof docs[nDocs].tipo, "%s", tipo);
    hora_local("%Y%m%d", docs[nDocs].data, 9);
    docs[nDocs].valor = valor;
    nDocs++;
}

static void copia(char *destino, const char *texto)
{
    if (destino) strcpy(destino, texto);
}

static long long valorCentavos(const char *valor, int casas)
{
    long long v = atoll(valor ? valor : "0");
    while (casas > 2) { v /= 10; casas--; }
    while (casas < 2) { v *= 10; casas++; }
    return v;
}

static struct aliq *achaAliquota(const char *codigo)
{
    int i;
    for (i = 0; i < nAliquotas; i++)
        if (strcmp(aliquotas[i].codigo, codigo) == 0) return &aliquotas[i];
    return NULL;
}

int EPSON_Serial_Abrir_PortaEx(void) { porta = 1; return OK; }
int EPSON_Serial_Obter_Estado_Com(void) { return porta ? OK : ERRO_ESTADO; }
int EPSON_Serial_Fechar_Porta(void) { porta = 0; return OK; }

int EPSON_RelatorioFiscal_Abrir_Jornada(void)
{
    char data[16];
    if (doc || jornada || zPendente) return ERRO_ESTADO;
    jornada = 1;
    coo++;
    hora_local("%d/%m/%Y %H:%M:%S", data, sizeof data);
    journal(DEV, "COO %06ld LEITURA X - ABERTURA DA JORNADA %s", coo, data);
    registraDoc("LEITURA X", 0);
    return OK;
}

int EPSON_Fiscal_Abrir_Cupom(char *cnpj, char *razao, char *end1, char *end2, int posicao)
{
    texto_da_impressora(cnpj);
    texto_da_impressora(razao);
    texto_da_impressora(end1);
    texto_da_impressora(end2);
    if (doc || zPendente) return ERRO_ESTADO;
    jornada = 1;
    doc = 1; coo++; ccf++;
    subtotal = pago = vendaDoc = 0; nItens = 0;
    ultimoDoc = 1; ultimoDocCancelado = 0;
    journal(DEV, "COO %06ld CCF %06ld CUPOM FISCAL", coo, ccf);
    if (cnpj && *cnpj) journal(DEV, "CONSUMIDOR %s %s %s", cnpj, razao, end1);
    return OK;
}

int EPSON_Fiscal_Vender_Item(char *codigo, char *descricao, char *quantidade, int casasQtde, char *unidade,
                             char *valorUnitario, int casasPreco, char *aliquota, char *linhas)
{
    long long qtde = atoll(quantidade), preco = atoll(valorUnitario), total;
    long long divisor = 1;
    int i;
    texto_da_impressora(codigo);
    texto_da_impressora(descricao);
    texto_da_impressora(unidade);
    texto_da_impressora(aliquota);
    texto_da_impressora(linhas);
    if (doc != 1 || nItens >= 1000) return ERRO_ESTADO;
    if (qtde <= 0 || preco <= 0 || achaAliquota(aliquota) == NULL) return ERRO_PARAM;
    for (i = 0; i < casasQtde + casasPreco - 2; i++) divisor *= 10;
    total = divisor > 0 ? (qtde * preco + divisor / 2) / divisor : qtde * preco;
    itens[nItens] = total;
    itemCancelado[nItens] = 0;
    snprintf(aliqItem[nItens], 4, "%s", aliquota);
    nItens++;
    subtotal += total; vendaDoc += total;
    journal(DEV, "ITEM %03d %s %s %s %s x %s %s = %lld,%02lld", nItens, codigo, descricao, quantidade, unidade,
            valorUnitario, aliquota, total / 100, total % 100);
    return OK;
}

static int descontoAcrescimo(const char *onde, int item, char *valor, int casas, int desconto, int percentual)
{
    long long v, base = item >= 0 ? itens[item] : subtotal;
    if (percentual) v = base * atoll(valor) / 10000;
    else v = valorCentavos(valor, casas);
    if (v <= 0 || (desconto && v >= base)) return ERRO_PARAM;
    if (desconto) { subtotal -= v; descontosDia += v; if (item >= 0) itens[item] -= v; }
    else { subtotal += v; acrescimosDia += v; if (item >= 0) itens[item] += v; }
    journal(DEV, "%s %s %lld,%02lld", desconto ? "DESCONTO" : "ACRESCIMO", onde, v / 100, v % 100);
    return OK;
}

int EPSON_Fiscal_Desconto_Acrescimo_Item(char *valor, int casas, int desconto, int percentual)
{
    if (doc != 1 || nItens == 0 || itemCancelado[nItens - 1]) return ERRO_ESTADO;
    return descontoAcrescimo("ITEM", nItens - 1, valor, casas, desconto, percentual);
}

int EPSON_Fiscal_Desconto_Acrescimo_Subtotal(char *valor, int casas, int desconto, int percentual)
{
    if (doc != 1 || pago > 0) return ERRO_ESTADO;
    return descontoAcrescimo("SUBTOTAL", -1, valor, casas, desconto, percentual);
}

/* payment of the open fiscal coupon (1) or non-fiscal receipt (5), once it holds an item */
static int paga(int documento, char *forma, char *valor, int casas, char *d1, char *d2)
{
    long long v = valorCentavos(valor, casas);
    texto_da_impressora(forma);
    texto_da_impressora(d1);
    texto_da_impressora(d2);
    if (doc != documento || nItens == 0) return ERRO_ESTADO;
    if (v <= 0) return ERRO_PARAM;
    pago += v;
    journal(DEV, "PAGAMENTO %s %lld,%02lld", forma, v / 100, v % 100);
    return OK;
}

int EPSON_Fiscal_Pagamento(char *forma, char *valor, int casas, char *d1, char *d2) { return paga(1, forma, valor, casas, d1, d2); }

int EPSON_Fiscal_Imprimir_MensagemEX(char *texto)
{
    texto_da_impressora(texto);
    if (doc != 1 && doc != 5) return ERRO_ESTADO;
    journal(DEV, "MENSAGEM %s", texto);
    return OK;
}

int EPSON_Fiscal_Mensagem_Aplicacao(char *linha1, char *linha2)
{
    texto_da_impressora(linha1);
    texto_da_impressora(linha2);
    if (doc != 1) return ERRO_ESTADO;
    journal(DEV, "APLICATIVO %s %s", linha1, linha2);
    return OK;
}

int EPSON_Fiscal_Fechar_Cupom(int cortarPapel, int cupomAdicional)
{
    int i;
    if (doc != 1 || nItens == 0) return ERRO_ESTADO;
    if (pago < subtotal) return ERRO_PAGAMENTO;
    gt += subtotal; vendaBrutaDia += vendaDoc;
    for (i = 0; i < nItens; i++)
        if (!itemCancelado[i]) achaAliquota(aliqItem[i])->base += itens[i];
    journal(DEV, "TOTAL %lld,%02lld TROCO %lld,%02lld", subtotal / 100, subtotal % 100, (pago - subtotal) / 100, (pago - subtotal) % 100);
    journal(DEV, "COO %06ld FIM DO CUPOM FISCAL", coo);
    registraDoc("CUPOM FISCAL", subtotal);
    doc = 0;
    return OK;
}

int EPSON_Fiscal_Cancelar_Cupom(void)
{
    if (doc == 1) {
        journal(DEV, "COO %06ld CUPOM FISCAL CANCELADO", coo);
        cancelamentosDia += subtotal;
        registraDoc("CUPOM FISCAL CANCELADO", subtotal);
        doc = 0; ultimoDocCancelado = 1;
        return OK;
    }
    if (doc || ultimoDoc != 1 || ultimoDocCancelado) return ERRO_ESTADO;
    coo++;
    cancelamentosDia += subtotal; gt -= subtotal;
    journal(DEV, "COO %06ld CANCELAMENTO DO CUPOM FISCAL COO %06ld %lld,%02lld", coo, coo - 1, subtotal / 100, subtotal % 100);
    registraDoc("CANCELAMENTO", subtotal);
    ultimoDocCancelado = 1;
    return OK;
}

int EPSON_Fiscal_Cancelar_Item(char *numeroItem)
{
    int n = atoi(numeroItem);
    if (doc != 1) return ERRO_ESTADO;
    if (n < 1 || n > nItens || itemCancelado[n - 1]) return ERRO_PARAM;
    itemCancelado[n - 1] = 1;
    subtotal -= itens[n - 1]; cancelamentosDia += itens[n - 1]; vendaDoc -= itens[n - 1];
    journal(DEV, "ITEM %03d CANCELADO %lld,%02lld", n, itens[n - 1] / 100, itens[n - 1] % 100);
    return OK;
}

int EPSON_Fiscal_Cancelar_Ultimo_Item(void)
{
    char n[8];
    snprintf(n, sizeof n, "%d", nItens);
    return EPSON_Fiscal_Cancelar_Item(n);
}

int EPSON_Fiscal_Obter_SubTotal(char *buffer)
{
    if (doc != 1) return ERRO_ESTADO;
    sprintf(buffer, "%013lld", subtotal);
    return OK;
}

int EPSON_NaoFiscal_Obter_SubTotal(char *buffer)
{
    if (doc != 5) return ERRO_ESTADO;
    sprintf(buffer, "%013lld", subtotal);
    return OK;
}

int EPSON_NaoFiscal_Abrir_Relatorio_Gerencial(char *numero)
{
    int n = atoi(numero);
    if (doc || zPendente) return ERRO_ESTADO;
    if (n < 1 || n > nGerenciais) return ERRO_PARAM;
    jornada = 1;
    doc = 4; coo++; grg++; gnf++; ultimoDoc = 0;
    journal(DEV, "COO %06ld RELATORIO GERENCIAL %02d %s", coo, n, gerenciais[n - 1]);
    registraDoc("RELATORIO GERENCIAL", 0);
    return OK;
}

int EPSON_NaoFiscal_Imprimir_Linha(char *linha)
{
    texto_da_impressora(linha);
    if (doc != 4 && doc != 2) return ERRO_ESTADO;
    journal(DEV, "| %s", linha);
    return OK;
}

int EPSON_NaoFiscal_Fechar_Relatorio_Gerencial(int cortarPapel)
{
    if (doc != 4) return ERRO_ESTADO;
    journal(DEV, "COO %06ld FIM DO RELATORIO GERENCIAL", coo);
    doc = 0;
    return OK;
}

static void textoLeituraX(char *saida, size_t n)
{
    char data[24];
    hora_local("%d/%m/%Y %H:%M:%S", data, sizeof data);
    snprintf(saida, n, "COO %06ld LEITURA X %s CRZ %04ld CRO %04ld GT %lld,%02lld VENDA BRUTA %lld,%02lld",
             coo, data, crz, cro, gt / 100, gt % 100, vendaBrutaDia / 100, vendaBrutaDia % 100);
}

int EPSON_RelatorioFiscal_LeituraX(void)
{
    char texto[256];
    if (doc || !jornada) return ERRO_ESTADO;
    coo++; gnf++; ultimoDoc = 0;
    textoLeituraX(texto, sizeof texto);
    journal(DEV, "%s", texto);
    registraDoc("LEITURA X", 0);
    return OK;
}

int EPSON_RelatorioFiscal_RZ(char *novaData, char *novoHorario, int horarioVerao, char *crzBuffer)
{
    char data[24], aliqs[130], bases[420], campo[24];
    int j;
    if (doc || !jornada) return ERRO_ESTADO;
    coo++; crz++; ultimoDoc = 0;
    /* totalizadores por alíquota: 24 códigos de 5 caracteres e 24 bases de 17 dígitos */
    aliqs[0] = bases[0] = 0;
    for (j = 0; j < 24; j++) {
        struct aliq *a = j < nAliquotas ? &aliquotas[j] : NULL;
        if (a == NULL) snprintf(campo, sizeof campo, "     ");
        else if (a->tipo == 'T' || a->tipo == 'S') snprintf(campo, sizeof campo, "%c%04d", a->tipo, a->taxa);
        else snprintf(campo, sizeof campo, "%c    ", a->tipo);
        strcat(aliqs, campo);
        snprintf(campo, sizeof campo, "%017lld", a ? a->base : 0LL);
        strcat(bases, campo);
        if (a) a->base = 0;
    }
    hora_local("%d%m%Y%H%M%S", data, sizeof data);
    /* 1 data e hora, 15 CRZ, 21 CCF, 27 COO, 33 CRO, 87 venda bruta, 105-241 totais, 258 alíquotas, 384 bases, fim: data */
    snprintf(ultimaRZ, sizeof ultimaRZ,
             "%.14s%06ld%06ld%06ld%06ld%048d%018lld%017lld%017lld%017lld%017lld%017lld%017lld%017lld%017lld%017lld%s000000%s",
             data, crz, ccf, coo, cro, 0, vendaBrutaDia, descontosDia, 0LL, cancelamentosDia, acrescimosDia, 0LL, 0LL,
             (long long)gnf, (long long)cdc, 0LL, aliqs, bases);
    while (strlen(ultimaRZ) < 1159) strcat(ultimaRZ, "0");
    strncat(ultimaRZ, data, 8);
    if (nReducoes < 500) {
        reducoes[nReducoes].crz = crz; reducoes[nReducoes].coo = coo; reducoes[nReducoes].cro = cro;
        hora_local("%Y%m%d", reducoes[nReducoes].data, 9);
        reducoes[nReducoes].vendaBruta = vendaBrutaDia; reducoes[nReducoes].gt = gt;
        nReducoes++;
    }
    journal(DEV, "COO %06ld REDUCAO Z CRZ %04ld VENDA BRUTA %lld,%02lld GT %lld,%02lld", coo, crz,
            vendaBrutaDia / 100, vendaBrutaDia % 100, gt / 100, gt % 100);
    registraDoc("REDUCAO Z", vendaBrutaDia);
    ultimoVendaBrutaZ = vendaBrutaDia;
    vendaBrutaDia = descontosDia = acrescimosDia = cancelamentosDia = 0;
    jornada = 0; zPendente = 0;
    if (horarioVerao == 0 || horarioVerao == 1) verao = horarioVerao;
    if (crzBuffer) sprintf(crzBuffer, "%04ld", crz);
    return OK;
}

int EPSON_RelatorioFiscal_Leitura_MF(char *inicio, char *fim, int tipo, char *buffer, char *arquivo, int *tamanho, int tamBuffer)
{
    char texto[65536], linha[160], ini[9], fin[9];
    int i, porData = tipo & 1, simplificada = tipo & 2;
    long a = atol(inicio), b = atol(fim);
    if (doc) return ERRO_ESTADO;
    if (porData) {
        if (strlen(inicio) != 8 || strlen(fim) != 8) return ERRO_PARAM;
        dataAmd(ini, inicio);
        dataAmd(fin, fim);
    }
    snprintf(texto, sizeof texto, "LEITURA DA MEMORIA FISCAL %s %s %s A %s\n", simplificada ? "SIMPLIFICADA" : "COMPLETA",
             porData ? "DATA" : "CRZ", inicio, fim);
    for (i = 0; i < nReducoes; i++) {
        struct reducao *r = &reducoes[i];
        if (porData ? (strcmp(r->data, ini) < 0 || strcmp(r->data, fin) > 0) : (r->crz < a || r->crz > b)) continue;
        snprintf(linha, sizeof linha, "CRZ %04ld COO %06ld CRO %04ld DATA %s VENDA BRUTA %lld,%02lld\n", r->crz, r->coo, r->cro,
                 r->data, r->vendaBruta / 100, r->vendaBruta % 100);
        strncat(texto, linha, sizeof texto - strlen(texto) - 1);
    }
    if (tipo & 16) {
        if (arquivo == NULL || *arquivo == 0) return ERRO_PARAM;
        grava_arquivo(arquivo, texto);
    } else {
        coo++; gnf++; ultimoDoc = 0;
        journal(DEV, "COO %06ld %s", coo, texto);
        registraDoc("LEITURA DA MEMORIA FISCAL", 0);
    }
    if (tamanho) *tamanho = (int)strlen(texto);
    if (buffer && tamBuffer > 0) snprintf(buffer, tamBuffer, "%s", porData ? "DATA" : "CRZ");
    return OK;
}

int EPSON_Impressora_Abrir_Gaveta(void)
{
    journal(DEV, "GAVETA ABERTA");
    return OK;
}

static int operacaoNaoFiscal(const char *nome, char *valor, int casas)
{
    long long v = valorCentavos(valor, casas);
    if (doc || zPendente) return ERRO_ESTADO;
    if (v <= 0) return ERRO_PARAM;
    jornada = 1;
    coo++; gnf++; ultimoDoc = 0;
    journal(DEV, "COO %06ld COMPROVANTE NAO FISCAL %s %lld,%02lld", coo, nome, v / 100, v % 100);
    registraDoc(nome, v);
    return OK;
}

int EPSON_NaoFiscal_Sangria(char *valor, int casas) { return operacaoNaoFiscal("SANGRIA", valor, casas); }
int EPSON_NaoFiscal_Fundo_Troco(char *valor, int casas) { return operacaoNaoFiscal("FUNDO DE TROCO", valor, casas); }

int EPSON_NaoFiscal_Abrir_Comprovante(char *cnpj, char *razao, char *end1, char *end2, int posicao)
{
    texto_da_impressora(cnpj);
    texto_da_impressora(razao);
    texto_da_impressora(end1);
    texto_da_impressora(end2);
    if (doc || zPendente) return ERRO_ESTADO;
    jornada = 1;
    doc = 5; coo++; gnf++;
    subtotal = pago = 0; nItens = 0;
    ultimoDoc = 27; ultimoDocCancelado = 0;
    journal(DEV, "COO %06ld COMPROVANTE NAO FISCAL", coo);
    return OK;
}

int EPSON_NaoFiscal_Vender_Item(char *operacao, char *valor, int casas)
{
    long long v = valorCentavos(valor, casas);
    texto_da_impressora(operacao);
    if (doc != 5) return ERRO_ESTADO;
    if (v <= 0) return ERRO_PARAM;
    subtotal += v; nItens++;
    journal(DEV, "OPERACAO %s %lld,%02lld", operacao, v / 100, v % 100);
    return OK;
}

int EPSON_NaoFiscal_Pagamento(char *forma, char *valor, int casas, char *linha1, char *linha2) { return paga(5, forma, valor, casas, linha1, linha2); }

int EPSON_NaoFiscal_Fechar_Comprovante(int cortarPapel)
{
    if (doc != 5) return ERRO_ESTADO;
    if (pago < subtotal) return ERRO_PAGAMENTO;
    journal(DEV, "COO %06ld FIM DO COMPROVANTE NAO FISCAL %lld,%02lld", coo, subtotal / 100, subtotal % 100);
    registraDoc("COMPROVANTE NAO FISCAL", subtotal);
    doc = 0;
    return OK;
}

int EPSON_NaoFiscal_Cancelar_Comprovante(void)
{
    if (doc == 5 || (doc == 0 && ultimoDoc == 27 && !ultimoDocCancelado)) {
        if (doc == 0) coo++;
        nfc++;
        journal(DEV, "COO %06ld COMPROVANTE NAO FISCAL CANCELADO", coo);
        registraDoc("CANCELAMENTO NAO FISCAL", subtotal);
        doc = 0; ultimoDocCancelado = 1;
        return OK;
    }
    return ERRO_ESTADO;
}

int EPSON_NaoFiscal_Abrir_CCD(char *forma, char *valor, int casas, char *parcelas)
{
    long long v = valorCentavos(valor, casas);
    texto_da_impressora(forma);
    texto_da_impressora(parcelas);
    if (doc || (ultimoDoc != 1 && ultimoDoc != 27)) return ERRO_ESTADO;
    if (v <= 0 || v > pago) return ERRO_PARAM;
    doc = 2; coo++; cdc++; gnf++;
    journal(DEV, "COO %06ld COMPROVANTE DE CREDITO OU DEBITO %s %lld,%02lld PARCELAS %s", coo, forma, v / 100, v % 100, parcelas);
    registraDoc("COMPROVANTE DE CREDITO OU DEBITO", v);
    return OK;
}

int EPSON_NaoFiscal_Cancelar_CCD(char *numeroPagamento, char *valor, int casas, char *parcelas, char *numeroCupom)
{
    if (doc) return ERRO_ESTADO;
    doc = 2; coo++; gnf++;
    journal(DEV, "COO %06ld ESTORNO DE COMPROVANTE DE CREDITO OU DEBITO DO COO %s", coo, numeroCupom);
    registraDoc("ESTORNO DE CCD", 0);
    return OK;
}

int EPSON_NaoFiscal_Fechar_CCD(int cortarPapel)
{
    if (doc != 2) return ERRO_ESTADO;
    journal(DEV, "COO %06ld FIM DO COMPROVANTE DE CREDITO OU DEBITO", coo);
    doc = 0;
    return OK;
}

int EPSON_Obter_Informacao_Ultimo_Documento(char *buffer)
{
    char data[16];
    hora_local("%d%m%Y%H%M%S", data, sizeof data);
    sprintf(buffer, "%02d%06ld%.14s%c", ultimoDocCancelado ? 0 : ultimoDoc, coo, data, doc ? '1' : '0');
    return OK;
}

int EPSON_Obter_Mensagem_Erro(char *codigo, char *mensagem)
{
    sprintf(mensagem, "%s", (codigo == NULL || atoi(codigo) == 0) ? "Sem erro" : "Erro no comando");
    return OK;
}

int EPSON_Obter_Estado_Cupom(char *buffer)
{
    sprintf(buffer, "%02d%06ld%03d%013lld%013lld%019d", doc, coo, nItens, subtotal, pago, 0);
    return OK;
}

int EPSON_Obter_Estado_Impressora(char *buffer)
{
    /* char 12: sensores de papel (0 = papel presente); 17-20: código do último erro */
    sprintf(buffer, "%011d%d%04d0000", porta, 0, 0);
    return OK;
}

int EPSON_Obter_Estado_ImpressoraEX(char *estadoImpressora, char *estadoFiscal, char *retornoComando, char *msgErro)
{
    sprintf(estadoImpressora, "%016d", 0);
    sprintf(estadoFiscal, "%04d%04d%04d%04d", doc, jornada, zPendente, 0);
    sprintf(retornoComando, "0000");
    sprintf(msgErro, "Sem erro");
    return OK;
}

int EPSON_Obter_Hora_Relogio(char *buffer)
{
    hora_local("%d%m%Y%H%M%S", buffer, 15);
    return OK;
}

int EPSON_Obter_Numero_ECF_Loja(char *buffer)
{
    sprintf(buffer, "0010001");
    return OK;
}

int EPSON_Obter_Dados_Jornada(char *buffer)
{
    char data[16];
    hora_local("%d%m%Y%H%M%S", data, sizeof data);
    /* 65: Z pendente, 66: dia anterior não fechado, 67: jornada a abrir */
    sprintf(buffer, "%.14s%050d%c%c%c0", data, 0, zPendente ? '1' : '0', zPendente ? '1' : '0', jornada ? '0' : '1');
    return OK;
}

int EPSON_Obter_Dados_Impressora(char *buffer)
{
    sprintf(buffer, "%-20s%-20s%-20s%-10s", "EP081000000000012345", "EPSON", "TM-T81F", "01.00.00");
    return OK;
}

int EPSON_Obter_Contadores(char *buffer)
{
    sprintf(buffer, "%06ld%06ld%06ld%06ld%06ld%06ld%06ld%06ld%036d", coo, crz, cro, gnf, cdc, nfc, grg, ccf, 0);
    return OK;
}

int EPSON_Obter_Tabela_Aliquotas(char *buffer)
{
    int i;
    char reg[32];
    buffer[0] = 0;
    for (i = 0; i < nAliquotas; i++) {
        if (aliquotas[i].tipo != 'T' && aliquotas[i].tipo != 'S') continue;
        snprintf(reg, sizeof reg, "%-2s%04d%017lld", aliquotas[i].codigo, aliquotas[i].taxa, aliquotas[i].base);
        strcat(buffer, reg);
    }
    return OK;
}

int EPSON_Config_Forma_Pagamento(int vinculado, char *numero, char *descricao)
{
    int n = atoi(numero);
    texto_da_impressora(descricao);
    if (n < 1 || n > 20 || descricao == NULL || *descricao == 0) return ERRO_PARAM;
    snprintf(pagamentos[n - 1], 16, "%s", descricao);
    if (n > nPagamentos) nPagamentos = n;
    journal(DEV, "FORMA DE PAGAMENTO %02d %s", n, descricao);
    return OK;
}

int EPSON_Obter_Tabela_Pagamentos(char *buffer)
{
    int i;
    char reg[64];
    buffer[0] = 0;
    for (i = 0; i < nPagamentos; i++) {
        snprintf(reg, sizeof reg, "%02d%-15s%c%026d", i + 1, pagamentos[i], 'N', 0);
        strcat(buffer, reg);
    }
    return OK;
}

static void textoFita(char *texto, size_t n, int porData, const char *inicio, const char *fim)
{
    char linha[160];
    int i;
    long a = atol(inicio), b = atol(fim);
    char ini[9], fin[9];
    if (porData) {
        dataAmd(ini, inicio);
        dataAmd(fin, fim);
    }
    for (i = 0; i < nDocs; i++) {
        struct documento *d = &docs[i];
        if (porData ? (strcmp(d->data, ini) < 0 || strcmp(d->data, fin) > 0) : (d->coo < a || d->coo > b)) continue;
        snprintf(linha, sizeof linha, "COO %06ld %s %s %lld,%02lld\n", d->coo, d->data, d->tipo, d->valor / 100, d->valor % 100);
        strncat(texto, linha, n - strlen(texto) - 1);
    }
}

int EPSON_Obter_Dados_MF_MFD(char *inicio, char *fim, int tipoEntrada, int espelhos, int atoCotepe, int sintegra, char *arquivoSaida)
{
    static char texto[262144];
    char caminho[1024], linha[200], data[16];
    int i;
    if (arquivoSaida == NULL || *arquivoSaida == 0) return ERRO_PARAM;
    if (espelhos) {
        snprintf(texto, sizeof texto, "ESPELHO DA MFD EP081000000000012345 %s A %s\n", inicio, fim);
        textoFita(texto, sizeof texto, tipoEntrada == 0, inicio, fim);
        snprintf(caminho, sizeof caminho, "%s_ESP.txt", arquivoSaida);
        grava_arquivo(caminho, texto);
    }
    if (atoCotepe) {
        hora_local("%Y%m%d%H%M%S", data, sizeof data);
        snprintf(texto, sizeof texto, "E01EP081000000000012345    EPSON               TM-T81F             %s\n", data);
        for (i = 0; i < nReducoes; i++) {
            snprintf(linha, sizeof linha, "E12EP081000000000012345%06ld%06ld%06ld%s%014lld%018lld\n", reducoes[i].crz,
                     reducoes[i].coo, reducoes[i].cro, reducoes[i].data, reducoes[i].vendaBruta, reducoes[i].gt);
            strncat(texto, linha, sizeof texto - strlen(texto) - 1);
        }
        for (i = 0; i < nDocs; i++) {
            if (strcmp(docs[i].tipo, "CUPOM FISCAL") != 0) continue;
            snprintf(linha, sizeof linha, "E14EP081000000000012345%06ld%s%014lld\n", docs[i].coo, docs[i].data, docs[i].valor);
            strncat(texto, linha, sizeof texto - strlen(texto) - 1);
        }
        if (ead) strncat(texto, "EAD0000000000000000000000000000000000000000\n", sizeof texto - strlen(texto) - 1);
        snprintf(caminho, sizeof caminho, "%s_CTP.txt", arquivoSaida);
        grava_arquivo(caminho, texto);
    }
    return OK;
}

int EPSON_Obter_Dados_Ultima_RZ(char *buffer)
{
    if (nReducoes == 0) return ERRO_ESTADO;
    strcpy(buffer, ultimaRZ);
    return OK;
}

int EPSON_Obter_Venda_Bruta(char *vendaBruta, char *vendaBrutaUltimaRZ)
{
    sprintf(vendaBruta, "%014lld", vendaBrutaDia);
    sprintf(vendaBrutaUltimaRZ, "%014lld", ultimoVendaBrutaZ);
    return OK;
}

int EPSON_Obter_GT(char *buffer)
{
    sprintf(buffer, "%018lld", gt);
    return OK;
}

int EPSON_Config_Relatorio_Gerencial(char *nome)
{
    int i;
    texto_da_impressora(nome);
    if (nome == NULL || *nome == 0) return ERRO_PARAM;
    for (i = 0; i < nGerenciais; i++) if (strcmp(gerenciais[i], nome) == 0) return OK;
    if (nGerenciais >= 19) return ERRO_ESTADO;
    snprintf(gerenciais[nGerenciais++], 32, "%s", nome);
    return OK;
}

int EPSON_Obter_Tabela_Relatorios_Gerenciais(char *buffer)
{
    int i;
    char reg[40];
    buffer[0] = 0;
    for (i = 0; i < nGerenciais; i++) {
        snprintf(reg, sizeof reg, "%02d%-17s", i + 1, gerenciais[i]);
        strcat(buffer, reg);
    }
    return OK;
}

int EPSON_Obter_Arredonda_Trunca_Fabricacao(char *modo, char *fabricacao)
{
    copia(modo, "S");
    copia(fabricacao, "N");
    return OK;
}

int EPSON_Config_Habilita_EAD(int habilita) { ead = habilita != 0; return OK; }

int EPSON_Config_Horario_Verao(void)
{
    if (doc) return ERRO_ESTADO;
    verao = !verao;
    journal(DEV, "HORARIO DE VERAO %s", verao ? "ATIVADO" : "DESATIVADO");
    return OK;
}

int EPSON_Obter_Estado_Horario_Verao(int *ativo)
{
    if (ativo) *ativo = verao;
    return OK;
}

int EPSON_Obter_Numero_Ultimo_Item(char *buffer)
{
    sprintf(buffer, "%03d", nItens);
    return OK;
}

int EPSON_Obter_Estado_Memoria_Fiscal(char *buffer)
{
    /* 1-9: capacidade total, 10-18: usada (bytes) */
    char s[24];
    snprintf(s, sizeof s, "%09d%09d", 1048576, 2048 + 64 * (nReducoes + nDocs));
    memcpy(buffer, s, 18);
    return OK;
}

int EPSON_NaoFiscal_Imprimir_Codigo_Barras(int tipo, int altura, int largura, int posicao, int caracteres, char *codigo)
{
    if (doc != 4 && doc != 2) return ERRO_ESTADO;
    journal(DEV, "| CODIGO DE BARRAS %s", codigo);
    return OK;
}

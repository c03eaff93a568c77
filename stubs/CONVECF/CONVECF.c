/* Stand-in for CONVECF.DLL, the driver of the Sweda ST120 fiscal printer (ECF model "8",
   Sweda_ST120.vb). Keeps the printer's state in memory, answers 1 on success as the vendor DLL does,
   fills the buffers the driver reads and writes what the printer prints to journal/Sweda_ST120.log.
   Parameters declared "ByRef ... As String" arrive as a pointer to an ANSI BSTR (char **); Mono's
   marshaller refuses that conversion, so under Mono only the calls without such parameters get here. */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <ctype.h>
#include <time.h>
#include <sys/stat.h>
#include <unistd.h>
#include "journal.h"
#include "arquivo_windows.h"

#define DEV "Sweda_ST120"
#define OK 1
#define ERRO 0
#define SEM_MOVIMENTO (-8)

#define S(p) ((p) && *(p) ? *(p) : "")

/* documento: 0 nenhum, 1 cupom fiscal, 2 recebimento não fiscal, 3 gerencial, 4 vinculado */
static int doc, emPagamento, verao, nItens, ultimoCupom;
static long coo, cro = 1, crz, gnf, ccf, cdc, grg, nfc, cooInicialDia = 1;
static long long gt, vendaBrutaDia, descontosDia, acrescimosDia, cancelamentosDia, totalDoc, pago, totalAjuste;
static long long itens[1000], baseAliquota[16];
static int cancelado[1000], aliqItem[1000];
static char unidade[3] = "UN", descricaoExtra[256];
static char gerenciais[20][24];
static char formas[20][16] = { "Dinheiro", "Cheque", "Cartao" };
static const char *aliquotas[16] = { "T1800", "T1200", "T0700", "S0500" };
struct reducao { long crz, coo, cro, cooInicial; char data[7], hora[7]; long long vendaBruta, gt, descontos, cancelamentos, base[16]; };
static struct reducao ultima;
static int temReducao;

/* "12,50", "1.234,56" ou "1250" (centavos quando casas = 2 e sem vírgula) → centavos */
static long long centavos(const char *s)
{
    long long v = 0;
    int depois = -1;
    for (; s && *s; s++) {
        if (isdigit((unsigned char)*s)) { if (depois < 2) { v = v * 10 + (*s - '0'); if (depois >= 0) depois++; } }
        else if (*s == ',') depois = 0;
    }
    if (depois < 0) return v * 100;
    while (depois < 2) { v *= 10; depois++; }
    return v;
}

/* copia um valor para o BSTR de retorno pré-alocado (Space(n)) sem passar do seu tamanho */
static void devolve(char **p, const char *valor)
{
    size_t n;
    if (p == NULL || *p == NULL) return;
    n = strlen(*p);
    if (n == 0) return;
    memset(*p, ' ', n);
    memcpy(*p, valor, strlen(valor) < n ? strlen(valor) : n);
}

static int abre(int tipo, const char *nome)
{
    char data[24];
    if (doc) return ERRO;
    doc = tipo; coo++; emPagamento = 0;
    totalDoc = pago = totalAjuste = 0; nItens = 0;
    hora_local("%d/%m/%Y %H:%M:%S", data, sizeof data);
    journal(DEV, "COO %06ld %s %s", coo, data, nome);
    return OK;
}

static int fecha(const char *mensagem)
{
    int i;
    if (doc == 1 || doc == 2) {
        if (!emPagamento || pago < totalDoc) return ERRO;
        journal(DEV, "TOTAL %lld,%02lld TROCO %lld,%02lld", totalDoc / 100, totalDoc % 100, (pago - totalDoc) / 100, (pago - totalDoc) % 100);
    }
    if (mensagem && *mensagem) journal(DEV, "MENSAGEM %s", mensagem);
    if (doc == 1) {
        for (i = 0; i < nItens; i++) if (!cancelado[i]) baseAliquota[aliqItem[i]] += itens[i];
        gt += totalDoc; ccf++; ultimoCupom = 1;
    } else { ultimoCupom = 0; if (doc == 2) gnf++; if (doc == 3) grg++; if (doc == 4) cdc++; }
    journal(DEV, "COO %06ld FIM DO DOCUMENTO", coo);
    doc = 0;
    return OK;
}

int ECF_FechaPortaSerial(void) { return OK; }
int ECF_VersaoDll(char **versao) { devolve(versao, "01.00.00"); return OK; }
int ECF_Registry_Path(char **caminho) { return OK; }
int ECF_VerificaModeloEcf(void) { return 4; }

int ECF_RetornoImpressora(int *ack, int *st1, int *st2) { *ack = 6; *st1 = 0; *st2 = 0; return OK; }
int ECF_RetornoImpressoraMFD(int *ack, int *st1, int *st2, int *st3) { *ack = 6; *st1 = 0; *st2 = 0; *st3 = 0; return OK; }
int ECF_FlagsFiscais(int *flag) { *flag = (doc == 1 ? 1 : 0) | (verao ? 4 : 0); return OK; }
int ECF_StatusCupomFiscal(char *aberto) { strcpy(aberto, doc == 1 ? "1" : "0"); return OK; }
int ECF_VerificaZPendente(char *pendente) { strcpy(pendente, "0"); return OK; }
int ECF_VerificaHorarioVerao(char *v) { strcpy(v, verao ? "1" : "0"); return OK; }
int ECF_VerificaTruncamento(char *flag) { strcpy(flag, "0"); return OK; }
int ECF_NumeroCupom(char *b) { sprintf(b, "%06ld", coo); return OK; }
int ECF_NumeroCaixa(char *b) { strcpy(b, "0001"); return OK; }
int ECF_NumeroSerieMFD(char *b) { strcpy(b, "SW120000000000067890"); return OK; }
int ECF_NumeroIntervencoes(char *b) { sprintf(b, "%04ld", cro); return OK; }
int ECF_SubTotal(char *b) { sprintf(b, "%014lld", doc ? totalDoc : 0); return OK; }
int ECF_UltimoItemVendido(char *b) { sprintf(b, "%04d", nItens); return OK; }
int ECF_DataHoraImpressora(char *data, char *hora) { hora_local("%d%m%y", data, 7); hora_local("%H%M%S", hora, 7); return OK; }
int ECF_VerificaIndiceAliquotasIss(char *b) { strcpy(b, "04"); return OK; }

int ECF_LerAliquotasComIndice(char *b)
{
    int i;
    b[0] = 0;
    for (i = 0; i < 16 && aliquotas[i]; i++) { if (i) strcat(b, ","); strcat(b, aliquotas[i]); }
    return OK;
}

int ECF_VerificaRelatorioGerencialProgMFD(char *b)
{
    int i;
    char r[32];
    b[0] = 0;
    for (i = 0; i < 20; i++) {
        snprintf(r, sizeof r, "%s%02d%s", i ? "," : "", gerenciais[i][0] ? i + 1 : 0, gerenciais[i]);
        strcat(b, r);
    }
    return OK;
}

int ECF_NomeiaRelatorioGerencialMFD(char **indice, char **nome)
{
    int i = atoi(S(indice));
    if (i < 1 || i > 20 || *S(nome) == 0) return ERRO;
    snprintf(gerenciais[i - 1], sizeof gerenciais[i - 1], "%s", S(nome));
    return OK;
}

int ECF_DataHoraReducao(char *data, char *hora)
{
    strcpy(data, temReducao ? ultima.data : "000000");
    strcpy(hora, temReducao ? ultima.hora : "000000");
    return OK;
}

int ECF_DataMovimentoUltimaReducaoMFD(char *data) { strcpy(data, temReducao ? ultima.data : "000000"); return OK; }

int ECF_InicioFimCOOsMFD(char *inicial, char *final)
{
    sprintf(inicial, "%06ld", temReducao ? ultima.cooInicial : 0);
    sprintf(final, "%06ld", temReducao ? ultima.coo : 0);
    return OK;
}

int ECF_DadosUltimaReducaoMFD(char *b)
{
    /* campos separados por vírgula: 1 CRO, 2 CRZ, 3 COO, 15 GT, 16 dezesseis totais de 14 dígitos,
       17-19 I/N/F ICMS, 20-22 I/N/F ISSQN, 23-24 descontos, 25-26 acréscimos, 27-28 cancelamentos,
       35 dezesseis códigos de alíquota de 4 dígitos, 36 data do movimento */
    char totais[16 * 14 + 1], codigos[16 * 4 + 1], campo[32];
    int i;
    struct reducao r = ultima;
    if (!temReducao) memset(&r, 0, sizeof r), strcpy(r.data, "000000");
    totais[0] = codigos[0] = 0;
    for (i = 0; i < 16; i++) {
        snprintf(campo, sizeof campo, "%014lld", r.base[i]); strcat(totais, campo);
        snprintf(campo, sizeof campo, "%.4s", aliquotas[i] ? aliquotas[i] + 1 : "0000"); strcat(codigos, campo);
    }
    sprintf(b, "00,%04ld,%04ld,%06ld,%06ld,%06ld,%06ld,%06ld,%06ld,%06ld,%06ld,%06ld,%06ld,%06ld,%06ld,%018lld,%s,"
               "%014d,%014d,%014d,%014d,%014d,%014d,%014lld,%014d,%014d,%014d,%014lld,%014d,"
               "%014d,%014d,%014d,%014d,%014d,%014d,%s,%s",
            r.cro, r.crz, r.coo, gnf, ccf, grg, cdc, nfc, 0L, 0L, 0L, 0L, 0L, 0L, r.gt, totais,
            0, 0, 0, 0, 0, 0, r.descontos, 0, 0, 0, r.cancelamentos, 0,
            0, 0, 0, 0, 0, 0, codigos, r.data);
    return OK;
}

int ECF_LeituraX(void)
{
    if (!abre(0, "LEITURA X")) return ERRO;
    gnf++;
    journal(DEV, "CRZ %04ld CRO %04ld GT %lld,%02lld VENDA BRUTA %lld,%02lld", crz, cro, gt / 100, gt % 100, vendaBrutaDia / 100, vendaBrutaDia % 100);
    doc = 0; ultimoCupom = 0;
    return OK;
}

int ECF_ReducaoZ(char **data, char **hora)
{
    if (!abre(0, "REDUCAO Z")) return ERRO;
    crz++;
    ultima.crz = crz; ultima.coo = coo; ultima.cro = cro; ultima.cooInicial = cooInicialDia;
    hora_local("%d%m%y", ultima.data, 7); hora_local("%H%M%S", ultima.hora, 7);
    ultima.vendaBruta = vendaBrutaDia; ultima.gt = gt; ultima.descontos = descontosDia; ultima.cancelamentos = cancelamentosDia;
    memcpy(ultima.base, baseAliquota, sizeof baseAliquota);
    memset(baseAliquota, 0, sizeof baseAliquota);
    temReducao = 1;
    journal(DEV, "CRZ %04ld VENDA BRUTA %lld,%02lld GT %lld,%02lld", crz, vendaBrutaDia / 100, vendaBrutaDia % 100, gt / 100, gt % 100);
    vendaBrutaDia = descontosDia = acrescimosDia = cancelamentosDia = 0;
    cooInicialDia = coo + 1;
    doc = 0; ultimoCupom = 0;
    return OK;
}

int ECF_AbreCupomMFD(char **cpf, char **nome, char **endereco)
{
    if (!abre(1, "CUPOM FISCAL")) return ERRO;
    if (*S(cpf)) journal(DEV, "CONSUMIDOR %s %s %s", S(cpf), S(nome), S(endereco));
    return OK;
}

int ECF_AumentaDescricaoItem(char **descricao) { snprintf(descricaoExtra, sizeof descricaoExtra, "%s", S(descricao)); return OK; }
int ECF_UsaUnidadeMedida(char **u) { snprintf(unidade, sizeof unidade, "%s", S(u)); return OK; }

int ECF_VendeItem(char **codigo, char **descricao, char **aliquota, char **tipoQtde, char **qtde, int casas, char **preco,
                  char **tipoDesconto, char **desconto)
{
    long long q = atoll(S(qtde)), u = centavos(S(preco)), total, d;
    int a = atoi(S(aliquota)), i;
    const char *virgula = strchr(S(qtde), ',');
    if (doc != 1 || emPagamento || nItens >= 1000) return ERRO;
    q *= 1000;
    if (virgula) for (i = 0, d = 100; i < 3 && isdigit((unsigned char)virgula[1 + i]); i++, d /= 10) q += (virgula[1 + i] - '0') * d;
    if (a < 1 || a > 16 || aliquotas[a - 1] == NULL || q <= 0 || u <= 0) return ERRO;
    total = (q * u + 500) / 1000;
    d = centavos(S(desconto));
    if (*S(tipoDesconto) == '%') d = total * d / 10000;
    if (d >= total) return ERRO;
    total -= d; descontosDia += d;
    itens[nItens] = total; cancelado[nItens] = 0; aliqItem[nItens] = a - 1; nItens++;
    totalDoc += total; vendaBrutaDia += total + d;
    journal(DEV, "ITEM %03d %s %s%s %s %s x %s ALIQ %s = %lld,%02lld", nItens, S(codigo), descricaoExtra[0] ? descricaoExtra : S(descricao),
            "", S(qtde), unidade, S(preco), S(aliquota), total / 100, total % 100);
    descricaoExtra[0] = 0;
    return OK;
}

int ECF_AcrescimoDescontoItemMFD(char **item, char **acrescDesc, char **tipo, char **valor)
{
    int n = atoi(S(item));
    long long v = centavos(S(valor));
    if (doc != 1 || n < 1 || n > nItens || cancelado[n - 1]) return ERRO;
    if (*S(tipo) == '%') v = itens[n - 1] * v / 10000;
    if (*S(acrescDesc) == 'D') { if (v >= itens[n - 1]) return ERRO; v = -v; descontosDia -= v; } else acrescimosDia += v;
    itens[n - 1] += v; totalDoc += v;
    journal(DEV, "%s ITEM %03d %lld,%02lld", v < 0 ? "DESCONTO" : "ACRESCIMO", n, llabs(v) / 100, llabs(v) % 100);
    return OK;
}

int ECF_CancelaItemGenerico(char **numero)
{
    int n = atoi(S(numero));
    if (doc != 1 || emPagamento || n < 1 || n > nItens || cancelado[n - 1]) return ERRO;
    cancelado[n - 1] = 1; totalDoc -= itens[n - 1]; cancelamentosDia += itens[n - 1];
    journal(DEV, "ITEM %03d CANCELADO %lld,%02lld", n, itens[n - 1] / 100, itens[n - 1] % 100);
    return OK;
}

int ECF_CancelaItemAnterior(void)
{
    char n[8], *p = n;
    snprintf(n, sizeof n, "%d", nItens);
    return ECF_CancelaItemGenerico(&p);
}

int ECF_CancelaCupom(void)
{
    if (doc == 1) {
        journal(DEV, "COO %06ld CUPOM FISCAL CANCELADO", coo);
        cancelamentosDia += totalDoc; doc = 0; ultimoCupom = 0;
        return OK;
    }
    if (doc || !ultimoCupom) return ERRO;
    abre(0, "CANCELAMENTO DE CUPOM FISCAL");
    journal(DEV, "COO DO CUPOM CANCELADO %06ld", coo - 1);
    cancelamentosDia += totalDoc; gt -= totalDoc; doc = 0; ultimoCupom = 0;
    return OK;
}

int ECF_IniciaFechamentoCupom(char **acrescDesc, char **tipo, char **valor)
{
    long long v = centavos(S(valor));
    if (doc != 1 || emPagamento || nItens == 0) return ERRO;
    if (*S(tipo) == '%') v = totalDoc * v / 10000;
    if (*S(acrescDesc) == 'D') { if (v >= totalDoc) return ERRO; v = -v; descontosDia -= v; } else acrescimosDia += v;
    totalDoc += v; emPagamento = 1;
    if (v) journal(DEV, "%s SUBTOTAL %lld,%02lld", v < 0 ? "DESCONTO" : "ACRESCIMO", llabs(v) / 100, llabs(v) % 100);
    return OK;
}

static int efetuaPagamento(const char *forma, const char *valor)
{
    long long v = centavos(valor);
    int i, f = -1;
    for (i = 0; i < 20; i++) if (formas[i][0] && strcasecmp(formas[i], forma) == 0) f = i;
    if (f < 0 && isdigit((unsigned char)*forma) && atoi(forma) >= 1 && atoi(forma) <= 20 && formas[atoi(forma) - 1][0]) f = atoi(forma) - 1;
    if ((doc != 1 && doc != 2) || !emPagamento || f < 0 || v <= 0) return ERRO;
    pago += v;
    journal(DEV, "PAGAMENTO %s %lld,%02lld", formas[f], v / 100, v % 100);
    return OK;
}

int ECF_EfetuaFormaPagamento(char **forma, char **valor) { return efetuaPagamento(S(forma), S(valor)); }
int ECF_EfetuaFormaPagamentoMFD(char **forma, char **valor, char **parcelas, char **nome) { return efetuaPagamento(S(forma), S(valor)); }
int ECF_TerminaFechamentoCupom(char **mensagem) { return doc == 1 ? fecha(S(mensagem)) : ERRO; }

int ECF_ProgramaFormasPagamento(char **forma)
{
    int i;
    for (i = 0; i < 20 && formas[i][0]; i++) ;
    if (i == 20 || *S(forma) == 0) return ERRO;
    snprintf(formas[i], sizeof formas[i], "%s", S(forma));
    return OK;
}

int ECF_AbreRecebimentoNaoFiscalMFD(char **documento, char **nome, char **endereco) { return abre(2, "COMPROVANTE NAO FISCAL"); }

int ECF_EfetuaRecebimentoNaoFiscalMFD(char **totalizador, char **valor)
{
    long long v = centavos(S(valor));
    if (doc != 2 || emPagamento || v <= 0) return ERRO;
    totalDoc += v;
    journal(DEV, "RECEBIMENTO %s %lld,%02lld", S(totalizador), v / 100, v % 100);
    return OK;
}

int ECF_IniciaFechamentoRecebimentoNaoFiscalMFD(char **acrescDesc, char **tipo, char **acrescimo, char **desconto)
{
    if (doc != 2 || totalDoc <= 0) return ERRO;
    emPagamento = 1;
    return OK;
}

int ECF_FechaRecebimentoNaoFiscalMFD(char **mensagem) { return doc == 2 ? fecha(S(mensagem)) : ERRO; }

int ECF_CancelaRecebimentoNaoFiscalMFD(char **cpf, char **nome, char **endereco)
{
    if (doc != 2 && doc != 0) return ERRO;
    if (doc == 0) abre(2, "CANCELAMENTO DE COMPROVANTE NAO FISCAL");
    journal(DEV, "COO %06ld COMPROVANTE NAO FISCAL CANCELADO", coo);
    nfc++; doc = 0;
    return OK;
}

static int operacaoCaixa(const char *nome, const char *valor)
{
    long long v = centavos(valor);
    if (v <= 0 || !abre(2, nome)) return ERRO;
    journal(DEV, "%s %lld,%02lld", nome, v / 100, v % 100);
    gnf++; doc = 0; ultimoCupom = 0;
    return OK;
}

int ECF_Sangria(char **valor) { return operacaoCaixa("SANGRIA", S(valor)); }
int ECF_Suprimento(char **valor, char **forma) { return operacaoCaixa("SUPRIMENTO", S(valor)); }

int ECF_AbreComprovanteNaoFiscalVinculado(char **forma, char **valor, char **cupom)
{
    if (!ultimoCupom || !abre(4, "COMPROVANTE DE CREDITO OU DEBITO")) return ERRO;
    journal(DEV, "%s %s COO %s", S(forma), S(valor), S(cupom));
    return OK;
}

int ECF_EstornoNaoFiscalVinculadoMFD(char **cpf, char **nome, char **endereco)
{
    return ERRO;   /* só depois de um comprovante de crédito ou débito do último cupom, que não houve */
}

int ECF_UsaComprovanteNaoFiscalVinculado(char **texto)
{
    if (doc != 4) return ERRO;
    journal(DEV, "| %s", S(texto));
    return OK;
}

int ECF_FechaComprovanteNaoFiscalVinculado(void) { return doc == 4 ? fecha("") : ERRO; }

int ECF_AbreRelatorioGerencialMFD(char **indice)
{
    int i = atoi(S(indice));
    if (i < 1 || i > 20 || (i > 1 && gerenciais[i - 1][0] == 0) || !abre(3, "RELATORIO GERENCIAL")) return ERRO;
    journal(DEV, "%s", gerenciais[i - 1]);
    return OK;
}

int ECF_RelatorioGerencial(char **texto)
{
    if (doc != 3) return ERRO;
    journal(DEV, "| %s", S(texto));
    return OK;
}

int ECF_FechaRelatorioGerencial(void) { return doc == 3 ? fecha("") : ERRO; }

int ECF_AcionaGaveta(void) { journal(DEV, "GAVETA ABERTA"); return OK; }
int ECF_Autenticacao(void) { journal(DEV, "AUTENTICACAO COO %06ld", coo); return OK; }
int ECF_ConfiguraCodigoBarrasMFD(int altura, int largura, int posicao, int fonte, int margem) { return OK; }

int ECF_CodigoBarrasCODE39MFD(char **codigo)
{
    if (doc != 3) return ERRO;
    journal(DEV, "| CODIGO DE BARRAS %s", S(codigo));
    return OK;
}

int ECF_CfgHorarioVerao(char **ativar)
{
    if (doc) return ERRO;
    verao = *S(ativar) == '1';
    journal(DEV, "HORARIO DE VERAO %s", verao ? "ATIVADO" : "DESATIVADO");
    return OK;
}

static int contador(char **p, long valor)
{
    char s[16];
    snprintf(s, sizeof s, "%06ld", valor);
    devolve(p, s);
    return OK;
}

int ECF_RetornaCOO(char **c) { return contador(c, coo); }
int ECF_NumeroReducoes(char **c) { return contador(c, crz); }
int ECF_NumeroOperacoesNaoFiscais(char **c) { return contador(c, gnf); }
int ECF_ContadorComprovantesCreditoMFD(char **c) { return contador(c, cdc); }
int ECF_ContadorOperacoesNaoFiscaisCanceladasMFD(char **c) { return contador(c, nfc); }
int ECF_ContadorRelatoriosGerenciaisMFD(char **c) { return contador(c, grg); }
int ECF_ContadorCupomFiscalMFD(char **c) { return contador(c, ccf); }

int ECF_GrandeTotal(char **v)
{
    char s[24];
    snprintf(s, sizeof s, "%018lld", gt);
    devolve(v, s);
    return OK;
}

int ECF_VendaBruta(char **v)
{
    char s[24];
    snprintf(s, sizeof s, "%018lld", vendaBrutaDia);
    devolve(v, s);
    return OK;
}

int ECF_PercentualLivreMFD(char **v) { devolve(v, " 99%"); return OK; }

static int leituraMF(const char *tipo, const char *ini, const char *fim, const char *arquivo)
{
    char texto[512];
    snprintf(texto, sizeof texto, "LEITURA DA MEMORIA FISCAL %s %s A %s\nCRZ %04ld GT %lld,%02lld\n", tipo, ini, fim, crz, gt / 100, gt % 100);
    if (arquivo) { grava_arquivo(arquivo, texto); return OK; }
    if (!abre(0, "LEITURA DA MEMORIA FISCAL")) return ERRO;
    journal(DEV, "%s", texto);
    doc = 0; ultimoCupom = 0;
    return OK;
}

int ECF_LeituraMemoriaFiscalDataMFD(char **ini, char **fim, char **tipo) { return leituraMF(S(tipo), S(ini), S(fim), NULL); }
int ECF_LeituraMemoriaFiscalReducaoMFD(char **ini, char **fim, char **tipo) { return leituraMF(S(tipo), S(ini), S(fim), NULL); }
int ECF_LeituraMemoriaFiscalSerialDataMFD(char **ini, char **fim, char **tipo) { return leituraMF(S(tipo), S(ini), S(fim), "C:\\RETORNO.TXT"); }
int ECF_LeituraMemoriaFiscalSerialReducaoMFD(char **ini, char **fim, char **tipo) { return leituraMF(S(tipo), S(ini), S(fim), "C:\\RETORNO.TXT"); }

int ECF_DownloadMFD(char **arquivo, char **tipo, char **ini, char **fim, char **usuario)
{
    char texto[512];
    snprintf(texto, sizeof texto, "ESPELHO DA MFD SW120000000000067890 %s %s A %s COO ATUAL %06ld\n", S(tipo), S(ini), S(fim), coo);
    grava_arquivo(*S(arquivo) ? S(arquivo) : "C:\\retorno.txt", texto);
    return OK;
}

int ECF_DownloadMF(char **arquivo)
{
    char texto[256];
    snprintf(texto, sizeof texto, "MF SW120000000000067890 CRZ %04ld CRO %04ld\n", crz, cro);
    grava_arquivo(*S(arquivo) ? S(arquivo) : "C:\\MFISCAL.MF", texto);
    return OK;
}

int ECF_ReproduzirMemoriaFiscalMFD(char **tipo, char **ini, char **fim, char **gerado, char **binario)
{
    char texto[512];
    snprintf(texto, sizeof texto, "E01SW120000000000067890    SWEDA               ST120\nE12SW120000000000067890%06ld%06ld\nEAD\n", crz, coo);
    grava_arquivo(S(gerado), texto);
    return OK;
}

static char cat52(int n) { return n < 10 ? '0' + n : 'A' + n - 10; }

/* arquivo SW<modelo D><5 últimos dígitos da série>.<dia><mês><ano de 2 dígitos> (0-9, A-Z) na pasta fixa da Sweda */
int ECF_GeraRegistrosCAT52MFD(char **caminho, char **data)
{
    char nome[256], texto[256];
    int d = 0, m = 0, a = 0;
    if (sscanf(S(data), "%d/%d/%d", &d, &m, &a) != 3) return ERRO;
    if (coo == 0) return SEM_MOVIMENTO;
    snprintf(nome, sizeof nome, "C:\\SWEDA\\RFD\\S E F A Z - ArqDigital = [CD] & [Transmitir]\\SWD67890.%c%c%c", cat52(d), cat52(m), cat52(a % 100));
    snprintf(texto, sizeof texto, "E01SW120000000000067890 CAT52 %s COO %06ld\nEAD\n", S(data), coo);
    grava_arquivo(nome, texto);
    return OK;
}

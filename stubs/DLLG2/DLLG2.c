/* Stand-in for DLLG2.dll, the command driver of the Urano Logger II fiscal printer (ECF model "5",
   Urano_Logger_II.vb). Commands are named and take named parameters (AdicionaParam); ExecutaComando
   answers 1 when the command was sent and ObtemCodErro the printer's error code (0 = executed);
   ObtemRetornos gives a return as "Nome=valor". Keeps the printer's state in memory and writes what
   it prints to journal/Urano_Logger_II.log (Leitura.dll reads that tape back as the memory dump). */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <ctype.h>
#include <time.h>
#include "journal.h"
#include "arquivo_windows.h"

#define DEV "Urano_Logger_II"
#define ERRO_SEQUENCIA 8000
#define ERRO_TOTAL_ZERO 8007
#define ERRO_MEIO_PAGAMENTO 8011
#define ERRO_PAGO_INFERIOR 8017
#define ERRO_ITEM 8044
#define ERRO_COO 8067
#define ERRO_PARAM_AUSENTE 11005
#define ERRO_COMANDO 11006
#define ERRO_REGISTRADOR 11011

/* documento aberto: 0 nenhum, 1 cupom fiscal, 2 não fiscal, 3 gerencial, 4 crédito/débito */
static int doc, diaFechado, verao, nItens, tipoUltimoDoc;
static long coo, cro = 1, crz, gnf, ccf, cdc, grg, nfc, cooUltimoCupom;
static long long gt, vendaBrutaDia, descontosDia, acrescimosDia, cancelamentosDia, totalDoc, pago, pagoUltimoCupom;
static long long itens[1000], baseAliquota[16];
static int cancelado[1000], aliqItem[1000];
static int aliquotas[16] = { 1800, 1200, 700, 500 };    /* códigos 00-15; 03 é de ISSQN */
static int aliquotaIss[16] = { 0, 0, 0, 1 };
static char meios[16][20] = { "Dinheiro", "Cartao", "Cheque" };
static char gerenciais[16][20] = { "Geral" };
static char naoFiscais[16][20] = { "Recebimento" };
static int erro;

struct param { char nome[40]; char valor[2048]; };
static struct param params[16];
static int nParams;
static char retornoNome[40], retornoValor[1024];
static char impressao[65536];
static size_t posImpressao;

struct reducao { long crz, coo, cro, cooInicial; char data[11], hora[9]; long long vendaBruta, gt, descontos, acrescimos, cancelamentos, base[16]; };
static struct reducao reducoes[200];
static int nReducoes;
static long cooInicialDia = 1;

static const char *param(const char *nome)
{
    int i;
    for (i = 0; i < nParams; i++) if (strcmp(params[i].nome, nome) == 0) return params[i].valor;
    return NULL;
}

/* "1234,56" (vírgula decimal, sinal opcional) → centavos */
static long long moeda(const char *s)
{
    long long v = 0;
    int neg = 0, depois = -1;
    for (; s && *s; s++) {
        if (*s == '-') neg = 1;
        else if (isdigit((unsigned char)*s)) { if (depois < 2) { v = v * 10 + (*s - '0'); if (depois >= 0) depois++; } }
        else if (*s == ',') depois = 0;
    }
    if (depois < 0) depois = 0;
    while (depois < 2) { v *= 10; depois++; }
    return neg ? -v : v;
}

static void retorna(const char *nome, const char *fmt, long long v)
{
    snprintf(retornoNome, sizeof retornoNome, "%s", nome);
    snprintf(retornoValor, sizeof retornoValor, fmt, v);
}

static void retornaMoeda(long long c)
{
    snprintf(retornoNome, sizeof retornoNome, "ValorMoeda");
    snprintf(retornoValor, sizeof retornoValor, "%s%lld,%02lld", c < 0 ? "-" : "", (c < 0 ? -c : c) / 100, (c < 0 ? -c : c) % 100);
}

static int abreDocumento(int tipo, const char *nome)
{
    char data[24];
    if (doc) return ERRO_SEQUENCIA;
    if (diaFechado) { diaFechado = 0; cooInicialDia = coo + 1; }
    doc = tipo; coo++;
    totalDoc = pago = 0; nItens = 0;
    hora_local("%d/%m/%Y %H:%M:%S", data, sizeof data);
    journal(DEV, "COO %06ld %s %s", coo, data, nome);
    return 0;
}

static int encerraDocumento(void)
{
    const char *texto = param("TextoPromocional");
    int i;
    if (doc == 1 || doc == 2) {
        if (doc == 1 && nItens == 0) return ERRO_TOTAL_ZERO;
        if (pago < totalDoc) return ERRO_PAGO_INFERIOR;
        journal(DEV, "TOTAL %lld,%02lld TROCO %lld,%02lld", totalDoc / 100, totalDoc % 100, (pago - totalDoc) / 100, (pago - totalDoc) % 100);
    }
    if (texto && *texto) journal(DEV, "MENSAGEM %s", texto);
    if (doc == 1) {
        for (i = 0; i < nItens; i++) if (!cancelado[i]) baseAliquota[aliqItem[i]] += itens[i];
        gt += totalDoc; ccf++; cooUltimoCupom = coo; pagoUltimoCupom = pago;
        tipoUltimoDoc = 1;
    } else if (doc == 2) { gnf++; tipoUltimoDoc = 2; }
    else if (doc == 3) { grg++; tipoUltimoDoc = 3; }
    else if (doc == 4) { cdc++; tipoUltimoDoc = 12; }
    else return ERRO_SEQUENCIA;
    journal(DEV, "COO %06ld FIM DO DOCUMENTO", coo);
    doc = 0;
    return 0;
}

static void textoLeituraX(char *t, size_t n)
{
    snprintf(t, n, "CRZ %04ld CRO %04ld GT %lld,%02lld VENDA BRUTA %lld,%02lld", crz, cro, gt / 100, gt % 100,
             vendaBrutaDia / 100, vendaBrutaDia % 100);
}

static void preparaImpressao(const char *texto)
{
    snprintf(impressao, sizeof impressao, "%s", texto);
    posImpressao = 0;
}

static long indice(const char *nome, const char *prefixo)
{
    const char *p = strchr(nome, '[');
    if (strncmp(nome, prefixo, strlen(prefixo)) != 0 || p == NULL) return -1;
    return atol(p + 1);
}

static struct reducao *reducao(long n)
{
    int i;
    for (i = 0; i < nReducoes; i++) if (reducoes[i].crz == n) return &reducoes[i];
    return NULL;
}

static int leitura(const char *comando)
{
    const char *nome;
    char v[700];
    long n;
    struct reducao *r;
    if (strcmp(comando, "LeInteiro") == 0) {
        long long x;
        nome = param("NomeInteiro");
        if (nome == NULL) return ERRO_PARAM_AUSENTE;
        if (strcmp(nome, "Indicadores") == 0) x = (doc == 1 ? 1 << 10 : 0) | (diaFechado ? 1 << 5 : 0);
        else if (strcmp(nome, "COO") == 0) x = coo;
        else if (strcmp(nome, "CRZ") == 0) x = crz;
        else if (strcmp(nome, "CRO") == 0) x = cro;
        else if (strcmp(nome, "GNF") == 0) x = gnf;
        else if (strcmp(nome, "CCF") == 0) x = ccf;
        else if (strcmp(nome, "CDC") == 0) x = cdc;
        else if (strcmp(nome, "GRG") == 0) x = grg;
        else if (strcmp(nome, "NFC") == 0) x = nfc;
        else if (strcmp(nome, "ECF") == 0) x = 1;
        else if (strcmp(nome, "Arredondamento") == 0) x = 0;
        else if (strcmp(nome, "TipoUltimoDocEmitido") == 0) x = tipoUltimoDoc;
        else if (strcmp(nome, "ContadorProprietarios") == 0) x = 1;
        else if ((n = indice(nome, "COOReducao")) >= 0 && (r = reducao(n))) x = r->coo;
        else if ((n = indice(nome, "ContadorReinicioReducao")) >= 0 && (r = reducao(n))) x = r->cro;
        else return ERRO_REGISTRADOR;
        retorna("ValorInteiro", "%lld", x);
        return 0;
    }
    if (strcmp(comando, "LeMoeda") == 0) {
        long long x = 0;
        nome = param("NomeDadoMonetario");
        if (nome == NULL) return ERRO_PARAM_AUSENTE;
        if (strcmp(nome, "GT") == 0) x = gt;
        else if (strcmp(nome, "TotalDocLiquido") == 0) x = doc ? totalDoc : 0;
        else if (strcmp(nome, "TotalDocValorPago") == 0) x = doc ? pago : 0;
        else if (strcmp(nome, "TotalDiaVendaBruta") == 0) x = vendaBrutaDia;
        else if (strchr(nome, '[') && (r = reducao(atol(strchr(nome, '[') + 1)))) {
            if (strncmp(nome, "VendaBrutaReducao", 17) == 0) x = r->vendaBruta;
            else if (strncmp(nome, "CancelamentosICMSReducao", 24) == 0) x = r->cancelamentos;
            else if (strncmp(nome, "DescontosReducao", 16) == 0) x = r->descontos;
            else if (strncmp(nome, "AcrescimosReducao", 17) == 0) x = r->acrescimos;
            else if (strncmp(nome, "TotalAliquota", 13) == 0 && isdigit((unsigned char)nome[13])) x = r->base[atoi(nome + 13) % 16];
            else if (strncmp(nome, "Aliquota", 8) == 0 && isdigit((unsigned char)nome[8])) x = aliquotas[atoi(nome + 8) % 16];
            else x = 0;   /* demais totalizadores da redução (ISSQN, F, I, N): sem movimento */
        } else return ERRO_REGISTRADOR;
        retornaMoeda(x);
        return 0;
    }
    if (strcmp(comando, "LeData") == 0 || strcmp(comando, "LeHora") == 0) {
        int ehData = comando[2] == 'D';
        nome = param(ehData ? "NomeData" : "NomeHora");
        if (nome == NULL) return ERRO_PARAM_AUSENTE;
        if (strcmp(nome, "Data") == 0 || strcmp(nome, "Hora") == 0) hora_local(ehData ? "%d/%m/%Y" : "%H:%M:%S", v, sizeof v);
        else if ((r = reducao(atol(strchr(nome, '[') ? strchr(nome, '[') + 1 : "0")))) snprintf(v, sizeof v, "%s", ehData ? r->data : r->hora);
        else return ERRO_REGISTRADOR;
        snprintf(retornoNome, sizeof retornoNome, ehData ? "ValorData" : "ValorHora");
        snprintf(retornoValor, sizeof retornoValor, "%s", v);
        return 0;
    }
    if (strcmp(comando, "LeTexto") == 0) {
        nome = param("NomeTexto");
        if (nome == NULL) return ERRO_PARAM_AUSENTE;
        if (strcmp(nome, "NumeroSerieECF") == 0) snprintf(v, sizeof v, "\"UL2000000000054321\"");
        else if (strcmp(nome, "DadosUltimaReducaoZ") == 0 && nReducoes > 0) {
            /* 616 caracteres: GT nas posições 2-19, data do movimento (ddmmaa) em 582-587 */
            r = &reducoes[nReducoes - 1];
            snprintf(v, sizeof v, "\"%02ld%018lld%0562d%.2s%.2s%.2s%028d\"", r->crz % 100, r->gt, 0, r->data, r->data + 3, r->data + 8, 0);
        } else return ERRO_REGISTRADOR;
        snprintf(retornoNome, sizeof retornoNome, "ValorTexto");
        snprintf(retornoValor, sizeof retornoValor, "%s", v);
        return 0;
    }
    if (strcmp(comando, "LeIndicador") == 0) {
        long long x;
        nome = param("NomeIndicador");
        if (nome == NULL) return ERRO_PARAM_AUSENTE;
        if (strcmp(nome, "SensorPoucoPapel") == 0) x = 0;
        else if (strcmp(nome, "HorarioVerao") == 0) x = verao;
        else if (strncmp(nome, "Aliquota", 8) == 0 && strstr(nome, "ICMSReducao")) x = !aliquotaIss[atoi(nome + 8) % 16];
        else return ERRO_REGISTRADOR;
        retorna("ValorNumericoIndicador", "%lld", x);
        return 0;
    }
    if (strcmp(comando, "LeImpressao") == 0) {
        size_t resto = strlen(impressao + posImpressao), trecho = resto > 400 ? 400 : resto;
        snprintf(retornoNome, sizeof retornoNome, "TextoImpressao");
        snprintf(retornoValor, sizeof retornoValor, "%.*s", (int)trecho, impressao + posImpressao);
        posImpressao += trecho;
        return 0;
    }
    return -1;
}

static int executa(const char *c)
{
    const char *p;
    int i, r;
    char texto[4096];
    retornoNome[0] = retornoValor[0] = 0;
    if ((r = leitura(c)) >= 0) return r;
    if (strcmp(c, "AbreCupomFiscal") == 0) {
        if ((r = abreDocumento(1, "CUPOM FISCAL")) != 0) return r;
        if ((p = param("IdConsumidor")) && *p) journal(DEV, "CONSUMIDOR %s %s %s", p, param("NomeConsumidor") ? param("NomeConsumidor") : "",
                                                    param("EnderecoConsumidor") ? param("EnderecoConsumidor") : "");
        return 0;
    }
    if (strcmp(c, "VendeItem") == 0) {
        const char *aliq = param("CodAliquota"), *qtd = param("Quantidade"), *preco = param("PrecoUnitario");
        long long q, u, total;
        if (doc != 1 || nItens >= 1000) return ERRO_SEQUENCIA;
        if (!aliq || !qtd || !preco || !param("NomeProduto") || !param("CodProduto")) return ERRO_PARAM_AUSENTE;
        if (atoi(aliq) < 0 || atoi(aliq) > 15 || aliquotas[atoi(aliq)] == 0) return 8005;
        q = atoll(qtd) * 1000;    /* milésimos: "2" ou "1,500" */
        if ((p = strchr(qtd, ',')) != NULL) q += atoll(p + 1) * (strlen(p + 1) == 1 ? 100 : strlen(p + 1) == 2 ? 10 : 1);
        u = moeda(preco);
        if (q <= 0 || u <= 0) return 8003;
        total = (q * u + 500) / 1000;
        itens[nItens] = total; cancelado[nItens] = 0; aliqItem[nItens] = atoi(aliq); nItens++;
        totalDoc += total; vendaBrutaDia += total;
        journal(DEV, "ITEM %03d %s %s %s %s x %s ALIQ %s = %lld,%02lld", nItens, param("CodProduto"), param("NomeProduto"), qtd,
                param("Unidade") ? param("Unidade") : "", preco, aliq, total / 100, total % 100);
        return 0;
    }
    if (strcmp(c, "AcresceItemFiscal") == 0 || strcmp(c, "AcresceSubtotal") == 0) {
        int item = c[7] == 'I';
        long long v;
        if (doc != 1 || nItens == 0) return ERRO_SEQUENCIA;
        if ((p = param("ValorAcrescimo"))) v = moeda(p);
        else if ((p = param("ValorPercentual"))) v = (item ? itens[nItens - 1] : totalDoc) * moeda(p) / 10000;
        else return 8048;
        if (v == 0) return 8048;
        if (-v >= (item ? itens[nItens - 1] : totalDoc)) return 8082;
        if (item) itens[nItens - 1] += v;
        totalDoc += v;
        if (v < 0) descontosDia -= v; else acrescimosDia += v;
        journal(DEV, "%s %s %lld,%02lld", v < 0 ? "DESCONTO" : "ACRESCIMO", item ? "ITEM" : "SUBTOTAL", (v < 0 ? -v : v) / 100, (v < 0 ? -v : v) % 100);
        return 0;
    }
    if (strcmp(c, "CancelaItemFiscal") == 0) {
        int n = (p = param("NumItem")) ? atoi(p) : nItens;
        if (doc != 1) return ERRO_SEQUENCIA;
        if (n < 1 || n > nItens) return ERRO_ITEM;
        if (cancelado[n - 1]) return 8049;
        cancelado[n - 1] = 1; totalDoc -= itens[n - 1]; cancelamentosDia += itens[n - 1];
        journal(DEV, "ITEM %03d CANCELADO %lld,%02lld", n, itens[n - 1] / 100, itens[n - 1] % 100);
        return 0;
    }
    if (strcmp(c, "PagaCupom") == 0) {
        long long v;
        int m;
        if ((doc != 1 && doc != 2) || (doc == 1 && nItens == 0)) return ERRO_SEQUENCIA;
        if (!(p = param("CodMeioPagamento")) || !param("Valor")) return ERRO_PARAM_AUSENTE;
        m = atoi(p);
        if (m == -2) m = 0;      /* -2: meio de pagamento padrão (dinheiro) */
        if (m < 0 || m > 15 || meios[m][0] == 0) return ERRO_MEIO_PAGAMENTO;
        v = moeda(param("Valor"));
        if (v <= 0) return ERRO_TOTAL_ZERO;
        pago += v;
        journal(DEV, "PAGAMENTO %s %lld,%02lld", meios[m], v / 100, v % 100);
        return 0;
    }
    if (strcmp(c, "EncerraDocumento") == 0) return encerraDocumento();
    if (strcmp(c, "CancelaCupom") == 0) {
        if (doc == 1) {
            journal(DEV, "COO %06ld CUPOM FISCAL CANCELADO", coo);
            for (i = 0; i < nItens; i++) if (!cancelado[i]) cancelamentosDia += itens[i];
            doc = 0; cooUltimoCupom = 0; tipoUltimoDoc = 0;
            return 0;
        }
        if (doc || cooUltimoCupom == 0 || (tipoUltimoDoc != 1 && tipoUltimoDoc != 12)) return 8086;
        if ((r = abreDocumento(0, "CANCELAMENTO DE CUPOM FISCAL")) != 0) return r;
        journal(DEV, "CUPOM CANCELADO COO %06ld", cooUltimoCupom);
        cooUltimoCupom = 0; tipoUltimoDoc = 0;
        return 0;
    }
    if (strcmp(c, "AbreCreditoDebito") == 0 || strcmp(c, "EstornaCreditoDebito") == 0) {
        int estorno = c[0] == 'E';
        if (!(p = param("COO"))) return ERRO_PARAM_AUSENTE;
        if (estorno ? tipoUltimoDoc != 12 : (atol(p) != cooUltimoCupom || cooUltimoCupom == 0)) return ERRO_COO;
        if (!estorno && moeda(param("Valor")) > pagoUltimoCupom) return 8066;
        if ((r = abreDocumento(4, estorno ? "ESTORNO DE COMPROVANTE DE CREDITO OU DEBITO" : "COMPROVANTE DE CREDITO OU DEBITO")) != 0) return r;
        journal(DEV, "COO DO DOCUMENTO %s%s%s", p, estorno ? "" : " VALOR ", estorno ? "" : param("Valor"));
        return 0;
    }
    if (strcmp(c, "AbreGerencial") == 0) {
        int g = (p = param("CodGerencial")) ? atoi(p) : 0;
        if (g < 0 || g > 15 || gerenciais[g][0] == 0) return 8018;
        if ((r = abreDocumento(3, "RELATORIO GERENCIAL")) != 0) return r;
        journal(DEV, "%s", gerenciais[g]);
        return 0;
    }
    if (strcmp(c, "ImprimeTexto") == 0) {
        char *linha, *resto;
        if (doc != 3 && doc != 4) return ERRO_SEQUENCIA;
        snprintf(texto, sizeof texto, "%s", (p = param("TextoLivre")) ? p : "");
        for (linha = strtok_r(texto, "\r\n", &resto); linha; linha = strtok_r(NULL, "\r\n", &resto)) journal(DEV, "| %s", linha);
        return 0;
    }
    if (strcmp(c, "EmiteItemNaoFiscal") == 0) {
        int t = (p = param("CodNaoFiscal")) ? atoi(p) : -99;
        const char *nome = t == -2 ? "SANGRIA" : t == -3 ? "SUPRIMENTO" : (t >= 0 && t < 16 && naoFiscais[t][0]) ? naoFiscais[t] : NULL;
        long long v = moeda(param("Valor"));
        if (nome == NULL) return 8069;
        if (v <= 0) return ERRO_TOTAL_ZERO;
        if (doc != 2 && (r = abreDocumento(2, "COMPROVANTE NAO FISCAL")) != 0) return r;
        totalDoc += v;
        journal(DEV, "%s %lld,%02lld", nome, v / 100, v % 100);
        return 0;
    }
    if (strcmp(c, "EmiteLeituraX") == 0 || strcmp(c, "EmiteReducaoZ") == 0) {
        int z = c[5] == 'R';
        if (z && diaFechado) return 15007;
        if ((r = abreDocumento(0, z ? "REDUCAO Z" : "LEITURA X")) != 0) return r;
        if (z) crz++;
        textoLeituraX(texto, sizeof texto);
        journal(DEV, "%s", texto);
        if (z && nReducoes < 200) {
            struct reducao *rz = &reducoes[nReducoes++];
            rz->crz = crz; rz->coo = coo; rz->cro = cro; rz->cooInicial = cooInicialDia;
            hora_local("%d/%m/%Y", rz->data, sizeof rz->data); hora_local("%H:%M:%S", rz->hora, sizeof rz->hora);
            rz->vendaBruta = vendaBrutaDia; rz->gt = gt; rz->descontos = descontosDia; rz->acrescimos = acrescimosDia;
            rz->cancelamentos = cancelamentosDia;
            memcpy(rz->base, baseAliquota, sizeof baseAliquota);
            memset(baseAliquota, 0, sizeof baseAliquota);
            vendaBrutaDia = descontosDia = acrescimosDia = cancelamentosDia = 0;
            diaFechado = 1;
        }
        doc = 0; tipoUltimoDoc = z ? 5 : 4;
        return 0;
    }
    if (strcmp(c, "EmiteLeituraMF") == 0 || strcmp(c, "EmiteLeituraFitaDetalhe") == 0) {
        int mf = strcmp(c, "EmiteLeituraMF") == 0;
        const char *destino = param("Destino");
        char linha[200], relatorio[32768];
        snprintf(relatorio, sizeof relatorio, "%s\n", mf ? "LEITURA DA MEMORIA FISCAL" : "LEITURA DA FITA DETALHE");
        if (mf) {
            long a = param("ReducaoInicial") ? atol(param("ReducaoInicial")) : 0, b = param("ReducaoFinal") ? atol(param("ReducaoFinal")) : 99999;
            if (!param("ReducaoInicial") && !param("DataInicial")) return ERRO_PARAM_AUSENTE;
            for (i = 0; i < nReducoes; i++) {
                if (reducoes[i].crz < a || reducoes[i].crz > b) continue;
                snprintf(linha, sizeof linha, "CRZ %04ld COO %06ld DATA %s VENDA BRUTA %lld,%02lld\n", reducoes[i].crz, reducoes[i].coo,
                         reducoes[i].data, reducoes[i].vendaBruta / 100, reducoes[i].vendaBruta % 100);
                strncat(relatorio, linha, sizeof relatorio - strlen(relatorio) - 1);
            }
        } else {
            long a = param("COOInicial") ? atol(param("COOInicial")) : 1, b = param("COOFinal") ? atol(param("COOFinal")) : coo;
            snprintf(linha, sizeof linha, "COO %06ld A %06ld\n", a, b);
            strncat(relatorio, linha, sizeof relatorio - strlen(relatorio) - 1);
        }
        if (destino && *destino == 'S') { preparaImpressao(relatorio); return 0; }
        if ((r = abreDocumento(0, mf ? "LEITURA DA MEMORIA FISCAL" : "LEITURA DA FITA DETALHE")) != 0) return r;
        journal(DEV, "%s", relatorio);
        doc = 0; tipoUltimoDoc = 6;
        return 0;
    }
    if (strcmp(c, "CortaPapel") == 0) return doc ? ERRO_SEQUENCIA : 0;
    if (strcmp(c, "AbreGaveta") == 0) { journal(DEV, "GAVETA ABERTA"); return 0; }
    if (strcmp(c, "ImprimeAutenticacao") == 0) { journal(DEV, "AUTENTICACAO COO %06ld", coo); return 0; }
    if (strcmp(c, "AcertaHorarioVerao") == 0) {
        int e = (p = param("EntradaHV")) ? atoi(p) : -1;
        if (!diaFechado) return 8023;
        if (e == verao) return 8040;
        verao = e == 1;
        journal(DEV, "HORARIO DE VERAO %s", verao ? "ATIVADO" : "DESATIVADO");
        return 0;
    }
    if (strcmp(c, "DefineMeioPagamento") == 0 || strcmp(c, "DefineGerencial") == 0 || strcmp(c, "DefineNaoFiscal") == 0) {
        char (*tabela)[20] = c[6] == 'M' ? meios : c[6] == 'G' ? gerenciais : naoFiscais;
        const char *nome = param(c[6] == 'M' ? "NomeMeioPagamento" : c[6] == 'G' ? "NomeGerencial" : "NomeNaoFiscal");
        if (nome == NULL || *nome == 0) return ERRO_PARAM_AUSENTE;
        for (i = 0; i < 16 && tabela[i][0] && strcmp(tabela[i], nome) != 0; i++) ;
        if (i == 16) return 8022;
        snprintf(tabela[i], 20, "%s", nome);
        snprintf(retornoNome, sizeof retornoNome, c[6] == 'M' ? "CodMeioPagamento" : c[6] == 'G' ? "CodGerencial" : "CodNaoFiscal");
        snprintf(retornoValor, sizeof retornoValor, "%d", i);
        return 0;
    }
    return ERRO_COMANDO;
}

int DLLG2_IniciaDriver(char *canal) { return 1; }
int DLLG2_EncerraDriver(int handle) { return 0; }
void DLLG2_DefineTimeout(int handle, int tempo) { }
void DLLG2_LimpaParams(int handle) { nParams = 0; }

void DLLG2_AdicionaParam(int handle, char *nome, char *valor, int tipo)
{
    texto_da_impressora(nome);
    texto_da_impressora(valor);
    if (nParams >= 16) return;
    snprintf(params[nParams].nome, sizeof params[nParams].nome, "%s", nome);
    snprintf(params[nParams].valor, sizeof params[nParams].valor, "%s", valor);
    nParams++;
}

int DLLG2_ExecutaComando(int handle, char *comando)
{
    texto_da_impressora(comando);
    erro = executa(comando);
    return 1;
}

int DLLG2_ObtemCodErro(int handle) { return erro; }

char *DLLG2_ObtemNomeErro(int handle, char *nomeErro, int tamanho)
{
    char s[32];
    snprintf(s, sizeof s, erro ? "Erro%d" : "", erro);
    return strdup(s);
}

char *DLLG2_ObtemCircunstancia(int handle, char *circunstancia, int tamanho)
{
    return strdup(erro ? "Comando recusado pelo ECF" : "");
}

/* "Nome=valor" do retorno pedido; sem nome, ou nome desconhecido, todos os retornos do último comando */
char *DLLG2_ObtemRetornos(int handle, char *retornos, int tamanho)
{
    char s[1100];
    snprintf(s, sizeof s, "%s=%s", retornoNome, retornoValor);
    if (retornoNome[0] == 0) s[0] = 0;
    return strdup(s);
}

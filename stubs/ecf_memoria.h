/* Shared by the fiscal-printer (ECF) stand-ins in stubs/: the memory of one fiscal printer — its
   counters (COO, CRZ, CRO, GNF, CCF, GRG, CDC, NFC, CFC), the document open now, the day's totals and
   the last Z reduction — and what it prints, written to the device's journal (journal.h). Each
   stand-in keeps its own printer (one static ecf_t) and answers its DLL's calls from it.
   Also grava_arquivo(): a file the DLL writes at a Windows path ("C:\Fendatra\x.txt"), put where Mono
   looks for it on Linux (see the comment of that function). */
#ifndef STUB_ECF_MEMORIA_H
#define STUB_ECF_MEMORIA_H
#include <string.h>
#include <time.h>
#include <math.h>
#include <unistd.h>
#include "journal.h"
#include "arquivo_windows.h"

#define ECF_MAX_ITENS 999

typedef struct {
    const char *dev;         /* journal device name */
    const char *serie;       /* manufacturing number */
    int caixa;               /* ECF number */
    int coo, crz, cro, gnf, ccf, grg, cdc, nfc, cfc;
    int doc;                 /* 0 none, 1 fiscal coupon, 2 non-fiscal (CNF), 3 CCD, 4 management report */
    int ultimo_doc;          /* type of the last document closed (1 CF, 2 CNF), for cancellation */
    int coo_ultimo_doc;      /* its COO */
    int nitens;
    double item[ECF_MAX_ITENS + 1]; /* item value, index 1..nitens; cancelled items hold 0 */
    char cancelado[ECF_MAX_ITENS + 1];
    int aliq_item[ECF_MAX_ITENS + 1]; /* rate index 1..16, or -'F', -'I', -'N' */
    double acresc_desc, pago, total_ultimo;
    int coo_inicial_dia;
    double gt, gt_inicial_dia, cancelamentos, descontos, acrescimos, base_f, base_i, base_n;
    double aliq[16];         /* day's totals per rate index */
    double suprimentos, sangrias;
    int horario_verao;
    time_t z_quando;         /* time of the last Z (0 = none yet) */
    /* snapshot of the last Z */
    int z_crz, z_coo, z_coo_inicial, z_cro;
    double z_gt, z_gt_inicial, z_cancelamentos, z_descontos, z_acrescimos, z_f, z_i, z_n, z_aliq[16];
} ecf_t;

/* programmed rates, in index order: ICMS 18%, 12%, 7%, 25%, then ISS 5% */
static const int ecf_taxas[16] = {1800, 1200, 700, 2500, 500};
static const int ecf_taxa_iss[16] = {0, 0, 0, 0, 1};

static void ecf_inicia(ecf_t *e, const char *dev, const char *serie)
{
    if (e->dev != NULL) return;
    e->dev = dev; e->serie = serie; e->caixa = 1;
    e->coo = 100; e->crz = 10; e->cro = 1; e->gnf = 20; e->ccf = 80; e->grg = 5; e->cdc = 3; e->nfc = 0; e->cfc = 0;
    e->coo_inicial_dia = 101; e->gt = 150000.00; e->gt_inicial_dia = 150000.00;
    e->z_crz = 10; e->z_coo = 100; e->z_coo_inicial = 91; e->z_cro = 1; e->z_gt = 150000.00; e->z_gt_inicial = 149000.00;
    e->z_aliq[0] = 800.00; e->z_i = 150.00; e->z_f = 50.00;
    e->z_quando = time(NULL) - 86400;
}

/* "1.234,50" or "1234.50" or "1234,5" → 1234.5 */
static double ecf_valor(const char *s)
{
    char b[64]; int n = 0; const char *v = strrchr(s, ','); const char *p;
    if (s == NULL) return 0;
    for (p = s; *p && n < 62; p++) {
        if (*p >= '0' && *p <= '9') b[n++] = *p;
        else if (*p == '-' && n == 0) b[n++] = '-';
        else if ((v != NULL && p == v) || (v == NULL && *p == '.' && strchr(p + 1, '.') == NULL)) b[n++] = '.';
    }
    b[n] = 0;
    return atof(b);
}

/* amount that is written in hundredths when it has no separator ("150" = 1,50) */
static double ecf_valor_centavos(const char *s)
{
    if (s != NULL && (strchr(s, ',') || strchr(s, '.'))) return ecf_valor(s);
    return ecf_valor(s) / 100.0;
}

static double ecf_round(double v) { return floor(v * 100.0 + 0.5) / 100.0; }
static long long ecf_cent(double v) { return (long long)floor(v * 100.0 + 0.5); }

/* writes a number zero-padded to the width of a pre-sized (Space n) string buffer */
static void ecf_num_espaco(char *buf, long long v)
{
    int w = (int)strlen(buf);
    char t[40];
    if (w <= 0) return;
    snprintf(t, sizeof t, "%0*lld", w, v);
    memcpy(buf, t + (strlen(t) > (size_t)w ? strlen(t) - w : 0), w);
    buf[w] = 0;
}

static void ecf_data_hora(char *data, const char *fmtd, char *hora, const char *fmth)
{
    time_t t = time(NULL);
    struct tm tm;
    localtime_r(&t, &tm);
    if (data) strftime(data, 16, fmtd, &tm);
    if (hora) strftime(hora, 16, fmth, &tm);
}

/* free fiscal memory, in percent: room for 2000 Z reductions */
static double ecf_livre_mf(ecf_t *e) { return 100.0 - e->crz * 100.0 / 2000.0; }

/* "99,50%" into a pre-sized (Space 6) string buffer */
static void ecf_livre_mf_espaco(ecf_t *e, char *buf)
{
    char t[16];
    snprintf(t, sizeof t, "%05.2f%%", ecf_livre_mf(e));
    t[2] = ',';
    if (strlen(buf) >= strlen(t)) memcpy(buf, t, strlen(t));
}

static int ecf_indice_aliquota(const char *a)
{
    int i, v;
    if (a == NULL || *a == 0) return 0;
    if (a[0] == 'F' || a[0] == 'I' || a[0] == 'N') return -(int)a[0];
    if (a[0] == 'T' || a[0] == 'S') a++;
    v = atoi(a);
    if (strlen(a) <= 2 && v >= 1 && v <= 16) return v;
    for (i = 0; i < 16; i++) if (ecf_taxas[i] == v && v != 0) return i + 1;
    return 0;
}

static int ecf_abre_cupom(ecf_t *e, const char *cpf, const char *nome, const char *endereco)
{
    char d[16], h[16];
    if (e->doc != 0) return 0;
    e->coo++; e->ccf++; e->doc = 1; e->nitens = 0; e->acresc_desc = 0; e->pago = 0;
    ecf_data_hora(d, "%d/%m/%Y", h, "%H:%M:%S");
    journal(e->dev, "COO:%06d CCF:%06d %s %s CUPOM FISCAL", e->coo, e->ccf, d, h);
    if ((cpf && *cpf) || (nome && *nome))
        journal(e->dev, "CONSUMIDOR CPF/CNPJ:%s NOME:%s END:%s", cpf ? cpf : "", nome ? nome : "", endereco ? endereco : "");
    return 1;
}

static double ecf_subtotal(ecf_t *e)
{
    double s = 0; int i;
    for (i = 1; i <= e->nitens; i++) s += e->item[i];
    return ecf_round(s + e->acresc_desc);
}

/* sells an item; desconto > 0 lowers it, < 0 raises it (amounts) */
static int ecf_vende(ecf_t *e, const char *codigo, const char *descricao, const char *aliquota,
                     double qtd, double unitario, double desconto, const char *unidade)
{
    double total;
    int ia;
    if (e->doc != 1 || e->nitens >= ECF_MAX_ITENS || qtd <= 0 || unitario < 0) return 0;
    ia = ecf_indice_aliquota(aliquota);
    total = ecf_round(ecf_round(qtd * unitario) - desconto);
    e->nitens++;
    e->item[e->nitens] = total;
    e->cancelado[e->nitens] = 0;
    e->aliq_item[e->nitens] = ia;
    if (desconto > 0) e->descontos += desconto; else e->acrescimos -= desconto;
    journal(e->dev, "ITEM %03d %s %s %.3f %s X %.2f %s%s = %.2f", e->nitens, codigo ? codigo : "", descricao ? descricao : "",
            qtd, unidade ? unidade : "", unitario, "ALIQ ", aliquota ? aliquota : "", total);
    if (desconto != 0) journal(e->dev, "  %s ITEM %03d %.2f", desconto > 0 ? "DESCONTO" : "ACRESCIMO", e->nitens, fabs(desconto));
    return 1;
}

/* surcharge (> 0) or discount (< 0) on an item already sold */
static int ecf_ajusta_item(ecf_t *e, int n, double valor)
{
    if (e->doc != 1 || n < 1 || n > e->nitens || e->cancelado[n]) return 0;
    e->item[n] = ecf_round(e->item[n] + valor);
    if (valor > 0) e->acrescimos += valor; else e->descontos -= valor;
    journal(e->dev, "  %s ITEM %03d %.2f", valor >= 0 ? "ACRESCIMO" : "DESCONTO", n, fabs(valor));
    return 1;
}

static int ecf_cancela_item(ecf_t *e, int n)
{
    if (e->doc != 1) return 0;
    if (n == 0) n = e->nitens;
    if (n < 1 || n > e->nitens || e->cancelado[n]) return 0;
    journal(e->dev, "  ITEM %03d CANCELADO -%.2f", n, e->item[n]);
    e->cancelamentos += e->item[n];
    e->item[n] = 0;
    e->cancelado[n] = 1;
    return 1;
}

/* starts the closing: a discount (< 0) or surcharge (> 0) on the subtotal */
static int ecf_totaliza(ecf_t *e, double acresc_desc)
{
    if (e->doc != 1 && e->doc != 2) return 0;
    if (e->doc == 1 && e->nitens == 0) return 0;
    e->acresc_desc += acresc_desc;
    if (acresc_desc > 0) e->acrescimos += acresc_desc; else e->descontos -= acresc_desc;
    if (acresc_desc != 0) journal(e->dev, "%s SUBTOTAL %.2f", acresc_desc > 0 ? "ACRESCIMO" : "DESCONTO", fabs(acresc_desc));
    journal(e->dev, "SUBTOTAL R$ %.2f", ecf_subtotal(e));
    return 1;
}

static int ecf_paga(ecf_t *e, const char *forma, double valor)
{
    if ((e->doc != 1 && e->doc != 2) || valor <= 0) return 0;
    e->pago += valor;
    journal(e->dev, "%-20s %.2f", forma ? forma : "", valor);
    return 1;
}

/* ends the coupon (CF) or the non-fiscal receipt (CNF), with its closing message */
static int ecf_encerra(ecf_t *e, const char *mensagem)
{
    double total;
    int i;
    if (e->doc != 1 && e->doc != 2) return 0;
    total = ecf_subtotal(e);
    if (e->pago + 0.005 < total) return 0;
    if (e->pago > total + 0.005) journal(e->dev, "TROCO R$ %.2f", e->pago - total);
    if (mensagem && *mensagem) journal(e->dev, "%s", mensagem);
    if (e->doc == 1) {
        for (i = 1; i <= e->nitens; i++) {
            int ia = e->aliq_item[i];
            if (ia == -'F') e->base_f += e->item[i];
            else if (ia == -'I') e->base_i += e->item[i];
            else if (ia == -'N') e->base_n += e->item[i];
            else e->aliq[ia > 0 ? ia - 1 : 0] += e->item[i];
        }
        e->aliq[0] += e->acresc_desc;
        e->gt += total;
        journal(e->dev, "TOTAL R$ %.2f  COO:%06d CUPOM FISCAL ENCERRADO", total, e->coo);
    } else {
        journal(e->dev, "TOTAL R$ %.2f  COO:%06d COMPROVANTE NAO FISCAL ENCERRADO", total, e->coo);
    }
    e->total_ultimo = total;
    e->ultimo_doc = e->doc;
    e->coo_ultimo_doc = e->coo;
    e->doc = 0;
    return 1;
}

/* cancels the open coupon, or the last one closed */
static int ecf_cancela_cupom(ecf_t *e)
{
    if (e->doc == 1) {
        double t = ecf_subtotal(e);
        e->cancelamentos += t; e->cfc++; e->doc = 0; e->ultimo_doc = 0;
        journal(e->dev, "COO:%06d CUPOM FISCAL CANCELADO R$ %.2f", e->coo, t);
        return 1;
    }
    if (e->doc == 0 && e->ultimo_doc == 1) {
        int original = e->coo_ultimo_doc;
        e->coo++; e->cfc++; e->cancelamentos += e->total_ultimo; e->gt -= e->total_ultimo; e->ultimo_doc = 0;
        journal(e->dev, "COO:%06d CANCELAMENTO DO CUPOM COO:%06d R$ %.2f", e->coo, original, e->total_ultimo);
        return 1;
    }
    if (e->doc == 0 && e->ultimo_doc == 2) {
        int original = e->coo_ultimo_doc;
        e->coo++; e->nfc++; e->ultimo_doc = 0;
        journal(e->dev, "COO:%06d CANCELAMENTO DO COMPROVANTE NAO FISCAL COO:%06d", e->coo, original);
        return 1;
    }
    return 0;
}

/* a whole non-fiscal document in one go (sangria, suprimento, non-linked receipt) */
static int ecf_nao_fiscal(ecf_t *e, const char *titulo, double valor, const char *forma)
{
    if (e->doc != 0 || valor <= 0) return 0;
    e->coo++; e->gnf++;
    if (strcmp(titulo, "SANGRIA") == 0) e->sangrias += valor; else e->suprimentos += valor;
    journal(e->dev, "COO:%06d GNF:%06d COMPROVANTE NAO FISCAL", e->coo, e->gnf);
    journal(e->dev, "%s R$ %.2f %s", titulo, valor, forma ? forma : "");
    e->ultimo_doc = 2;
    e->coo_ultimo_doc = e->coo;
    return 1;
}

/* opens a non-fiscal receipt to be paid and closed with ecf_paga / ecf_encerra */
static int ecf_abre_cnf(ecf_t *e, const char *totalizador, double valor)
{
    if (e->doc != 0 && !(e->doc == 2 && e->nitens == 0)) return 0;
    if (e->doc == 0) {
        e->coo++; e->gnf++; e->doc = 2; e->nitens = 0; e->acresc_desc = 0; e->pago = 0;
        journal(e->dev, "COO:%06d GNF:%06d COMPROVANTE NAO FISCAL", e->coo, e->gnf);
    }
    if (valor > 0) {
        e->nitens = 1; e->item[1] = valor; e->cancelado[1] = 0;
        journal(e->dev, "RECEBIMENTO %s R$ %.2f", totalizador ? totalizador : "", valor);
    }
    return 1;
}

static int ecf_abre_relatorio(ecf_t *e, const char *nome)
{
    if (e->doc == 4) return 1;
    if (e->doc != 0) return 0;
    e->coo++; e->grg++; e->doc = 4;
    journal(e->dev, "COO:%06d GRG:%06d RELATORIO GERENCIAL %s", e->coo, e->grg, nome ? nome : "");
    return 1;
}

/* credit/debit voucher (CCD) linked to a coupon */
static int ecf_abre_ccd(ecf_t *e, const char *forma, double valor, const char *coo)
{
    if (e->doc != 0) return 0;
    e->coo++; e->gnf++; e->cdc++; e->doc = 3;
    journal(e->dev, "COO:%06d CDC:%04d COMPROVANTE CREDITO OU DEBITO", e->coo, e->cdc);
    journal(e->dev, "COO DO CUPOM:%s %s R$ %.2f", coo ? coo : "", forma ? forma : "", valor);
    return 1;
}

static int ecf_texto(ecf_t *e, const char *texto)
{
    const char *p, *q;
    if (e->doc != 3 && e->doc != 4) return 0;
    for (p = texto; p && *p; p = q) {
        q = strpbrk(p, "\r\n");
        if (q == NULL) { journal(e->dev, "  %s", p); break; }
        journal(e->dev, "  %.*s", (int)(q - p), p);
        while (*q == '\r' || *q == '\n') q++;
    }
    return 1;
}

static int ecf_fecha_documento(ecf_t *e)
{
    if (e->doc != 3 && e->doc != 4) return 0;
    journal(e->dev, "COO:%06d %s ENCERRADO", e->coo, e->doc == 3 ? "COMPROVANTE DE CREDITO OU DEBITO" : "RELATORIO GERENCIAL");
    e->doc = 0;
    return 1;
}

static int ecf_leitura_x(ecf_t *e)
{
    char d[16], h[16];
    if (e->doc != 0) return 0;
    e->coo++;
    ecf_data_hora(d, "%d/%m/%Y", h, "%H:%M:%S");
    journal(e->dev, "COO:%06d %s %s LEITURA X", e->coo, d, h);
    journal(e->dev, "  GT R$ %.2f  VENDA BRUTA R$ %.2f  CANCELAMENTOS R$ %.2f  DESCONTOS R$ %.2f", e->gt, e->gt - e->gt_inicial_dia, e->cancelamentos, e->descontos);
    journal(e->dev, "  SUPRIMENTOS R$ %.2f  SANGRIAS R$ %.2f  CRZ:%04d CRO:%04d", e->suprimentos, e->sangrias, e->crz, e->cro);
    return 1;
}

static int ecf_reducao_z(ecf_t *e)
{
    char d[16], h[16];
    int i;
    if (e->doc != 0) return 0;
    e->coo++; e->crz++;
    ecf_data_hora(d, "%d/%m/%Y", h, "%H:%M:%S");
    journal(e->dev, "COO:%06d CRZ:%04d %s %s REDUCAO Z", e->coo, e->crz, d, h);
    journal(e->dev, "  GT R$ %.2f  VENDA BRUTA R$ %.2f  CANCELAMENTOS R$ %.2f  DESCONTOS R$ %.2f  ACRESCIMOS R$ %.2f",
            e->gt, e->gt - e->gt_inicial_dia, e->cancelamentos, e->descontos, e->acrescimos);
    e->z_crz = e->crz; e->z_coo = e->coo; e->z_coo_inicial = e->coo_inicial_dia; e->z_cro = e->cro;
    e->z_gt = e->gt; e->z_gt_inicial = e->gt_inicial_dia; e->z_cancelamentos = e->cancelamentos;
    e->z_descontos = e->descontos; e->z_acrescimos = e->acrescimos; e->z_f = e->base_f; e->z_i = e->base_i; e->z_n = e->base_n;
    for (i = 0; i < 16; i++) { e->z_aliq[i] = e->aliq[i]; e->aliq[i] = 0; }
    e->gt_inicial_dia = e->gt; e->coo_inicial_dia = e->coo + 1;
    e->cancelamentos = e->descontos = e->acrescimos = e->base_f = e->base_i = e->base_n = 0;
    e->suprimentos = e->sangrias = 0;
    e->z_quando = time(NULL);
    e->ultimo_doc = 0;
    return 1;
}

/* the text of a fiscal-memory reading or a detail-tape mirror: title, period and the last Z's counters */
static void ecf_texto_memoria(ecf_t *e, char *out, size_t n, const char *titulo, const char *inicial, const char *final)
{
    snprintf(out, n,
             "%s\r\nECF:%03d NUMERO DE FABRICACAO:%s\r\nPERIODO: %s A %s\r\nCRZ:%04d COO:%06d CRO:%04d\r\n"
             "GT FINAL R$ %.2f GT INICIAL R$ %.2f\r\nALIQUOTA T01 18,00%% R$ %.2f\r\nCOO DA ULTIMA Z:%06d\r\n",
             titulo, e->caixa, e->serie, inicial ? inicial : "", final ? final : "", e->z_crz, e->z_coo, e->z_cro,
             e->z_gt, e->z_gt_inicial, e->z_aliq[0], e->z_coo);
}

/* date (ddMMyy) and time (HHmmss) of the last Z; either may be NULL */
static void ecf_data_hora_z(ecf_t *e, char *d, char *h)
{
    struct tm tm;
    localtime_r(&e->z_quando, &tm);
    if (d) strftime(d, 7, "%d%m%y", &tm);
    if (h) strftime(h, 7, "%H%M%S", &tm);
}

/* the programmed rates as a comma list of 4-digit rates; the ISS ones as a list of 2-digit indexes */
static void ecf_lista_aliquotas(char *b)
{
    int i, k = 0;
    for (i = 0; i < 16; i++) k += sprintf(b + k, i ? ",%04d" : "%04d", ecf_taxas[i]);
}
static void ecf_lista_iss(char *b)
{
    int i, k = 0;
    b[0] = 0;
    for (i = 0; i < 16; i++) if (ecf_taxa_iss[i]) k += sprintf(b + k, k ? ",%02d" : "%02d", i + 1);
}

/* writes a file of the fiscal memory (titulo, period ini to fim; ead = signed with an EAD line) */
static void ecf_arquivo(ecf_t *e, const char *arquivo, const char *titulo, const char *ini, const char *fim, int ead)
{
    char t[1024];
    ecf_texto_memoria(e, t, sizeof t, titulo, ini, fim);
    if (ead) strcat(t, "EAD00000000000000000000000000000000\r\n");
    grava_arquivo(arquivo, t);
    journal(e->dev, "%s %s A %s -> %s", titulo, ini, fim, arquivo);
}

/* fiscal-memory reading: printed (arquivo NULL, one more COO) or written to arquivo (serial) */
static int ecf_leitura_mf(ecf_t *e, const char *ini, const char *fim, const char *arquivo)
{
    if (e->doc != 0) return 0;
    if (arquivo) { ecf_arquivo(e, arquivo, "LEITURA DA MEMORIA FISCAL", ini, fim, 0); return 1; }
    e->coo++;
    journal(e->dev, "COO:%06d LEITURA DA MEMORIA FISCAL %s A %s", e->coo, ini, fim);
    journal(e->dev, "  CRZ:%04d GT R$ %.2f", e->z_crz, e->z_gt);
    return 1;
}

/* extension of a CAT 52 file of day d/m/a: ".DMA", a digit or letter each (0-9, A-Z); 0 = bad date */
static int ecf_extensao_cat52(char *ext, int d, int m, int a)
{
    static const char dig[] = "0123456789ABCDEFGHIJKLMNOPQRSTUVWXYZ";
    if (d < 1 || d > 31 || m < 1 || m > 12) return 0;
    sprintf(ext, ".%c%c%c", dig[d], dig[m], dig[a % 100 < 36 ? a % 100 : 0]);
    return 1;
}

/* the last Z as the comma list the Bematech/Elgin MFD calls return (37 fields; [3] COO, [16] sixteen
   14-digit rate totals, [35] sixteen 4-char rate codes, [36] movement date ddMMyy) */
static void ecf_dados_z_mfd(ecf_t *e, char *out, size_t n)
{
    char tot[16 * 14 + 1], cod[16 * 4 + 1], data[16];
    int i;
    size_t k;
    for (i = 0; i < 16; i++) {
        snprintf(tot + i * 14, 15, "%014lld", ecf_cent(e->z_aliq[i]));
        snprintf(cod + i * 4, 5, "%04d", ecf_taxas[i]);
    }
    ecf_data_hora_z(e, data, NULL);
    k = snprintf(out, n, "00,%04d,%04d,%06d,%06d,%06d,%06d,%04d,%04d,%04d,%04d,%04d,%04d,%06d,%04d,%018lld,%s",
                 e->z_cro, e->z_crz, e->z_coo, e->gnf, e->ccf, e->grg, e->cfc, e->nfc, e->cdc, 0, 0, 0, e->z_coo_inicial, e->z_cro,
                 ecf_cent(e->z_gt), tot);
    k += snprintf(out + k, n - k, ",%014lld,%014lld,%014lld,%014lld,%014lld,%014lld,%014lld,%014lld,%014lld,%014lld,%014lld,%014lld",
                  ecf_cent(e->z_i), ecf_cent(e->z_n), ecf_cent(e->z_f), 0LL, 0LL, 0LL, 0LL, 0LL,
                  ecf_cent(e->z_descontos), ecf_cent(e->z_acrescimos), 0LL, 0LL);
    snprintf(out + k, n - k, ",%014lld,%014lld,%014lld,%014lld,%014lld,%014lld,%s,%s",
             ecf_cent(e->z_cancelamentos), ecf_cent(e->z_gt - e->z_gt_inicial), 0LL, 0LL, 0LL, 0LL, cod, data);
}
#endif

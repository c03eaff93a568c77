/* Stand-in for Daruma32.dll, the driver of the Daruma fiscal printers (ECF model "3", here a thermal
   MFD printer). The printer memory (ecf_memoria.h) is the one DarumaFrameWork.dll's stand-in keeps,
   since both DLLs drive the same Daruma printer (model "3" also adds item surcharges through
   DarumaFrameWork.dll); it is reached through ecf_daruma_memoria() of libDarumaFrameWork.so, beside
   this library. 1 = success; RetornaErroExtendido tells the error of the last command ("0" = none).
   Prints to journal/Daruma.log; files go to the folders set by the Registry_* calls. */
#define _GNU_SOURCE
#include "ecf_memoria.h"
#include <dlfcn.h>
#include <libgen.h>

#define DEV "Daruma"
static ecf_t local;
static ecf_t *ecf;
static int erro;                 /* extended error of the last command */
static char pasta[512] = "C:\\Fendatra\\", pasta_ato[512] = "C:\\Fendatra\\";
static char texto_cnf[1024];

static ecf_t *E(void)
{
    if (ecf == NULL) {
        Dl_info i;
        char dir[1024], lib[1100];
        void *h;
        ecf_t *(*memoria)(void) = NULL;
        if (dladdr((void *)&E, &i) && i.dli_fname) {
            snprintf(dir, sizeof dir, "%s", i.dli_fname);
            snprintf(lib, sizeof lib, "%s/libDarumaFrameWork.so", dirname(dir));
            h = dlopen(lib, RTLD_LAZY);
            if (h) memoria = (ecf_t *(*)(void))dlsym(h, "ecf_daruma_memoria");
        }
        if (memoria) ecf = memoria();
        else { ecf = &local; ecf_inicia(ecf, DEV, "DR0911BR000000012345"); }
    }
    return ecf;
}
static int R(int ok, int codigo) { erro = ok ? 0 : codigo; return ok ? 1 : 0; }

int Daruma_FI_RetornaErroExtendido(char *b) { sprintf(b, "%d", erro); return 1; }
int Daruma_FI_VerificaModeloECF(void) { return 7; }
int Daruma_FI_VerificaEstadoImpressora(int *ack, int *st1, int *st2) { *ack = 6; *st1 = 0; *st2 = erro ? 1 : 0; return 1; }
int Daruma_FI_FlagsFiscais(int *f) { *f = (E()->doc == 1 ? 1 : 0) | (ecf->horario_verao ? 4 : 0); return 1; }
int Daruma_FI_StatusCupomFiscal(char *b) { strcpy(b, E()->doc == 1 ? "1" : "0"); return 1; }
int Daruma_FI_VerificaXPendente(char *b) { strcpy(b, "0"); return 1; }
int Daruma_FI_VerificaZPendente(char *b) { strcpy(b, time(NULL) - E()->z_quando > 86400 + 3600 && ecf->coo >= ecf->coo_inicial_dia ? "1" : "0"); return 1; }
int Daruma_FI_VerificaHorarioVerao(char *b) { strcpy(b, E()->horario_verao ? "1" : "0"); return 1; }
int Daruma_FI_CfgHorarioVerao(int ativar)
{
    if (E()->doc != 0) return R(0, 1);
    ecf->horario_verao = ativar ? 1 : 0;
    journal(DEV, "HORARIO DE VERAO %s", ativar ? "ATIVADO" : "DESATIVADO");
    return R(1, 0);
}

/* information; NumeroCupom gives the COO of the open coupon, or the next one when none is open */
int Daruma_FI_NumeroCupom(char *b) { sprintf(b, "%06d", E()->coo + (ecf->doc == 1 ? 0 : 1)); return R(1, 0); }
int Daruma_FI_COO(char *ini, char *fim) { sprintf(ini, "%06d", E()->coo_inicial_dia); sprintf(fim, "%06d", ecf->coo); return R(1, 0); }
int Daruma_FI_NumeroCaixa(char *b) { sprintf(b, "%04d", E()->caixa); return R(1, 0); }
int Daruma_FI_NumeroSerie(char *b) { strcpy(b, E()->serie); return R(1, 0); }
int Daruma_FI_NumeroIntervencoes(char *b) { sprintf(b, "%04d", E()->cro); return R(1, 0); }
int Daruma_FI_NumeroReducoes(char *b) { sprintf(b, "%04d", E()->crz); return R(1, 0); }
int Daruma_FI_NumeroOperacoesNaoFiscais(char *b) { sprintf(b, "%06d", E()->gnf); return R(1, 0); }
int Daruma_FI_GrandeTotal(char *b) { sprintf(b, "%018lld", ecf_cent(E()->gt)); return R(1, 0); }
int Daruma_FI_SubTotal(char *b) { sprintf(b, "%014lld", ecf_cent(ecf_subtotal(E()))); return R(ecf->doc == 1 || ecf->doc == 2, 1); }
int Daruma_FI_DataHoraImpressora(char *d, char *h) { ecf_data_hora(d, "%d%m%y", h, "%H%M%S"); return R(1, 0); }
int Daruma_FI_DataHoraReducao(char *d, char *h) { ecf_data_hora_z(E(), d, h); return R(1, 0); }
int Daruma_FI_VerificaTruncamento(char *b) { strcpy(b, "1"); return R(1, 0); }
int Daruma_FI_VendaBruta(char *s) { ecf_num_espaco(s, ecf_cent(E()->gt - ecf->gt_inicial_dia)); return R(1, 0); }

/* MFD information by index; "140" = the last Z in fixed positions */
int Daruma_FIMFD_RetornaInformacao(const char *indice, char *b)
{
    int i = atoi(indice), k;
    char z[1165];
    E();
    switch (i) {
    case 78: strcpy(b, ecf->serie); break;
    case 45: sprintf(b, "%06d", ecf->cdc); break;
    case 37: sprintf(b, "%06d", ecf->nfc); break;
    case 33: sprintf(b, "%06d", ecf->grg); break;
    case 30: sprintf(b, "%06d", ecf->ccf); break;
    case 140:
        memset(z, '0', 1164); z[1164] = 0;
#define CAMPO(pos, w, fmt, v) do { char t_[32]; snprintf(t_, sizeof t_, fmt, w, v); memcpy(z + (pos) - 1, t_, w); } while (0)
        CAMPO(1, 8, "%0*d", ecf->z_crz);
        CAMPO(9, 18, "%0*lld", ecf_cent(ecf->z_gt - ecf->z_gt_inicial));
        CAMPO(59, 14, "%0*lld", ecf_cent(ecf->z_cancelamentos));
        CAMPO(101, 14, "%0*lld", ecf_cent(ecf->z_descontos));
        CAMPO(115, 14, "%0*lld", ecf_cent(ecf->z_acrescimos));
        for (k = 0; k < 16; k++) {
            CAMPO(129 + k * 14, 14, "%0*lld", ecf_cent(ecf->z_aliq[k]));
            z[842 + k * 5] = ecf_taxa_iss[k] ? '2' : '1';
            CAMPO(844 + k * 5, 4, "%0*d", ecf_taxas[k]);
        }
        CAMPO(381, 14, "%0*lld", ecf_cent(ecf->z_i));
        CAMPO(353, 14, "%0*lld", ecf_cent(ecf->z_f));
        CAMPO(409, 14, "%0*lld", ecf_cent(ecf->z_n));
        CAMPO(923, 4, "%0*d", ecf->z_cro);
        CAMPO(927, 4, "%0*d", ecf->z_crz);
        CAMPO(935, 6, "%0*d", ecf->z_coo);
        strcpy(b, z);
        break;
    default: return R(0, 1);
    }
    return R(1, 0);
}

/* settings kept by the DLL (Windows registry) */
int Daruma_Registry_Path(const char *p) { snprintf(pasta, sizeof pasta, "%s", p); return 1; }
int Daruma_Registry_MFD_LeituraMFCompleta(const char *v) { (void)v; return 1; }
int Daruma_Registry_AlterarRegistry(const char *produto, const char *chave, const char *valor)
{
    if (strcmp(produto, "AtoCotepe") == 0 && strcmp(chave, "Path") == 0) snprintf(pasta_ato, sizeof pasta_ato, "%s", valor);
    return 1;
}
int Daruma_FI_ProgramaFormasPagamento(const char *formas) { journal(DEV, "FORMAS DE PAGAMENTO PROGRAMADAS: %s", formas); return R(1, 0); }

/* fiscal coupon */
static char unidade[8];
int Daruma_FI_AbreCupom(const char *cpf) { return R(ecf_abre_cupom(E(), cpf, "", ""), 1); }
int Daruma_FI_AumentaDescricaoItem(const char *d) { (void)d; return 1; }
int Daruma_FI_UsaUnidadeMedida(const char *u) { snprintf(unidade, sizeof unidade, "%s", u); return 1; }
int Daruma_FI_VendeItem(const char *cod, const char *desc, const char *aliq, const char *tq, const char *qtd, int casas,
                        const char *unit, const char *td, const char *desconto)
{
    double q = ecf_valor(qtd), u = ecf_valor(unit), d = ecf_valor(desconto);
    (void)tq; (void)casas;
    if (td && *td == '%') d = ecf_round(q * u * d / 100.0);
    return R(ecf_vende(E(), cod, desc, aliq, q, u, d, unidade), 1);
}
int Daruma_FI_CancelaItemAnterior(void) { return R(ecf_cancela_item(E(), 0), 1); }
int Daruma_FI_CancelaItemGenerico(const char *n) { return R(ecf_cancela_item(E(), atoi(n)), 1); }
int Daruma_FI_IniciaFechamentoCupom(const char *ad, const char *tipo, const char *valor)
{
    double v = ecf_valor(valor);
    if (E()->doc != 1) return R(0, 1);
    if (tipo && *tipo == '%') v = ecf_round(ecf_subtotal(ecf) * v / 100.0);
    return R(ecf_totaliza(ecf, ad && *ad == 'A' ? v : -v), 1);
}
int Daruma_FI_EfetuaFormaPagamento(const char *forma, const char *valor) { return R(ecf_paga(E(), forma, ecf_valor(valor)), 1); }
int Daruma_FI_IdentificaConsumidor(const char *nome, const char *end, const char *cpf)
{
    if (E()->doc != 1) return R(0, 1);
    if (*nome || *cpf) journal(DEV, "CONSUMIDOR CPF/CNPJ:%s NOME:%s END:%s", cpf, nome, end);
    return R(1, 0);
}
int Daruma_FI_TerminaFechamentoCupom(const char *msg) { return R(E()->doc == 1 && ecf_encerra(ecf, msg), 1); }
int Daruma_FI_CancelaCupom(void) { return R(ecf_cancela_cupom(E()), 1); }

/* reports */
int Daruma_FI_LeituraX(void) { return R(ecf_leitura_x(E()), 1); }
int Daruma_FI_ReducaoZ(const char *d, const char *h) { (void)d; (void)h; return R(ecf_reducao_z(E()), 1); }
int Daruma_FI_AbreRelatorioGerencial(void) { return R(ecf_abre_relatorio(E(), ""), 1); }
int Daruma_FIMFD_AbreRelatorioGerencial(const char *nome) { return R(ecf_abre_relatorio(E(), nome), 1); }
int Daruma_FI_RelatorioGerencial(const char *texto) { return R(ecf_abre_relatorio(E(), "") && ecf_texto(ecf, texto), 1); }
int Daruma_DUAL_ImprimirTexto(const char *texto, int espera) { (void)espera; return R(ecf_texto(E(), texto), 1); }
int Daruma_FI_FechaRelatorioGerencial(void) { return R(E()->doc == 4 && ecf_fecha_documento(ecf), 1); }

/* credit/debit voucher (TEF) */
int Daruma_FI_AbreComprovanteNaoFiscalVinculado(const char *forma, const char *valor, const char *coo) { return R(ecf_abre_ccd(E(), forma, ecf_valor(valor), coo), 1); }
int Daruma_FI_UsaComprovanteNaoFiscalVinculado(const char *texto) { return R(E()->doc == 3 && ecf_texto(ecf, texto), 1); }
int Daruma_FI_FechaComprovanteNaoFiscalVinculado(void) { return R(E()->doc == 3 && ecf_fecha_documento(ecf), 1); }

/* cash and non-fiscal receipts */
int Daruma_FI_Sangria(const char *v) { return R(ecf_nao_fiscal(E(), "SANGRIA", ecf_valor(v), ""), 1); }
int Daruma_FI_Suprimento(const char *v, const char *forma) { return R(ecf_nao_fiscal(E(), "SUPRIMENTO", ecf_valor(v), forma), 1); }
int Daruma_FI_AcionaGaveta(void) { journal(DEV, "GAVETA ACIONADA"); return R(1, 0); }
int Daruma_FI_Autenticacao(void) { journal(DEV, "AUTENTICACAO COO:%06d", E()->coo); return R(1, 0); }
int Daruma_FI_RecebimentoNaoFiscal(const char *indice, const char *valor, const char *forma)
{
    double v = ecf_valor(valor);
    if (!ecf_abre_cnf(E(), indice, v)) return R(0, 1);
    ecf_totaliza(ecf, 0);
    ecf_paga(ecf, forma, v);
    return R(ecf_encerra(ecf, ""), 1);
}
/* the receipt closes by itself once its payments reach the amount */
int Daruma_FI_AbreRecebimentoNaoFiscal(const char *totalizador, const char *ad, const char *tipo, const char *valor_ad,
                                       const char *valor, const char *texto)
{
    double v = ecf_valor(valor), a = ecf_valor(valor_ad);
    (void)tipo;
    if (E()->doc != 0 || !ecf_abre_cnf(ecf, totalizador, v)) return R(0, 1);
    ecf_totaliza(ecf, ad && *ad == 'A' ? a : -a);
    snprintf(texto_cnf, sizeof texto_cnf, "%s", texto);
    return R(1, 0);
}
int Daruma_FI_EfetuaFormaPagamentoNaoFiscal(const char *forma, const char *valor, const char *obs)
{
    (void)obs;
    if (E()->doc != 2 || !ecf_paga(ecf, forma, ecf_valor(valor))) return R(0, 1);
    if (ecf->pago + 0.005 >= ecf_subtotal(ecf)) ecf_encerra(ecf, texto_cnf);
    return R(1, 0);
}

/* fiscal memory and files */
static int leitura(const char *ini, const char *fim, int serial)
{
    char arq[600];
    snprintf(arq, sizeof arq, "%sRETORNO.TXT", pasta);
    return R(ecf_leitura_mf(E(), ini, fim, serial ? arq : NULL), 1);
}
int Daruma_FI_LeituraMemoriaFiscalData(const char *i, const char *f) { return leitura(i, f, 0); }
int Daruma_FI_LeituraMemoriaFiscalReducao(const char *i, const char *f) { return leitura(i, f, 0); }
int Daruma_FI_LeituraMemoriaFiscalSerialData(const char *i, const char *f) { return leitura(i, f, 1); }
int Daruma_FI_LeituraMemoriaFiscalSerialReducao(const char *i, const char *f) { return leitura(i, f, 1); }
int Daruma_FIMFD_DownloadDaMFD(const char *i, const char *f)
{
    char arq[600];
    snprintf(arq, sizeof arq, "%sretorno.txt", pasta);
    ecf_arquivo(E(), arq, "ESPELHO DA MFD", i, f, 0);
    return R(1, 0);
}
static int ato_cotepe(const char *i, const char *f)
{
    char arq[600];
    snprintf(arq, sizeof arq, "%sATOCOTEPE_DARUMA.TXT", pasta_ato);
    ecf_arquivo(E(), arq, "ARQUIVO DO ATO COTEPE 17/04", i, f, 1);
    snprintf(arq, sizeof arq, "%sMFD%s.mfd", pasta_ato, ecf->serie);
    ecf_arquivo(ecf, arq, "ARQUIVO DO ATO COTEPE 17/04", i, f, 1);
    return R(1, 0);
}
int Daruma_FIMFD_GerarAtoCotepePafData(const char *i, const char *f) { return ato_cotepe(i, f); }
int Daruma_FIMFD_GerarAtoCotepePafCOO(const char *i, const char *f) { return ato_cotepe(i, f); }
int Daruma_FIMFD_GerarAtoCotepeData(const char *i, const char *f)
{
    char arq[600], ext[8];
    int d, m, a;
    if (sscanf(i, "%2d%2d%4d", &d, &m, &a) != 3 || !ecf_extensao_cat52(ext, d, m, a)) return R(0, 1);
    E();
    snprintf(arq, sizeof arq, "%sDR100001%s%s", pasta_ato, ecf->serie + strlen(ecf->serie) - 5, ext);
    ecf_arquivo(ecf, arq, "REGISTROS CAT 52", i, f, 0);
    return R(1, 0);
}

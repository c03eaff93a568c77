/* Stand-in for the ECF part of DarumaFrameWork.dll, Daruma's driver for its fiscal printers (ECF
   model "10" through DarumaProxy, and the item surcharge of model "3"). The printer memory
   (ecf_memoria.h) is exported as ecf_daruma_memoria() so that Daruma32.dll's stand-in drives the same
   printer. Returns 1 on success and -1 on failure, with the error code for rStatusUltimoCmdInt; prints
   to journal/Daruma.log; files go to the folders set with regAlterarValor_Daruma. The DUAL
   (non-fiscal printer) functions of the same library are in dual.c. */
#include "ecf_memoria.h"

#define DEV "Daruma"
static ecf_t ecf;
static int erro, aviso;   /* error and warning of the last command */
static char pasta_mf[512] = "C:\\Fendatra\\", pasta_rel[512] = "C:\\Fendatra\\";

ecf_t *ecf_daruma_memoria(void) { ecf_inicia(&ecf, DEV, "DR0911BR000000012345"); return &ecf; }
static ecf_t *E(void) { return ecf_daruma_memoria(); }
static int R(int ok, int codigo) { erro = ok ? 0 : codigo; aviso = 0; return ok ? 1 : -1; }

/* error handling */
int rStatusUltimoCmdInt_ECF_Daruma(int *e, int *a) { *e = erro; *a = aviso; return 1; }
int eInterpretarErro_ECF_Daruma(int e, char *d) { strcpy(d, e == 0 ? "Sem erro" : e == 78 ? "Documento aberto" : e == 88 ? "Nenhum documento aberto" : "Comando nao executado"); return 1; }
int eInterpretarAviso_ECF_Daruma(int a, char *d) { strcpy(d, a == 1 ? "Pouco papel" : "Sem aviso"); return 1; }
int eInterpretarRetorno_ECF_Daruma(int r, char *d) { strcpy(d, r == 1 ? "Sucesso" : "Erro de execucao"); return 1; }

/* settings kept by the DLL (Windows registry) */
int regAlterarValor_Daruma(const char *chave, const char *valor)
{
    if (strcmp(chave, "START\\LocalArquivos") == 0) snprintf(pasta_mf, sizeof pasta_mf, "%s", valor);
    if (strcmp(chave, "START\\LocalArquivosRelatorios") == 0) snprintf(pasta_rel, sizeof pasta_rel, "%s", valor);
    return 1;
}
int regRetornaValorChave_DarumaFramework(const char *produto, const char *chave, char *valor)
{
    if (strcmp(chave, "ArredondarTruncar") != 0) return R(0, 1);
    (void)produto;
    strcpy(valor, "T");
    return R(1, 0);
}
int confCadastrar_ECF_Daruma(const char *tipo, const char *valor, const char *sep)
{
    (void)sep;
    if (E()->doc != 0) return R(0, 78);
    journal(DEV, "CADASTRO %s: %s", tipo, valor);
    return R(1, 0);
}
int confHabilitarHorarioVerao_ECF_Daruma(void) { if (E()->doc) return R(0, 78); ecf.horario_verao = 1; journal(DEV, "HORARIO DE VERAO ATIVADO"); return R(1, 0); }
int confDesabilitarHorarioVerao_ECF_Daruma(void) { if (E()->doc) return R(0, 78); ecf.horario_verao = 0; journal(DEV, "HORARIO DE VERAO DESATIVADO"); return R(1, 0); }

/* information */
int rRetornarInformacao_ECF_Daruma(const char *indice, char *b)
{
    int i = atoi(indice), k;
    struct tm tm;
    E();
    switch (i) {
    case 1: sprintf(b, "%018lld", ecf_cent(ecf.gt)); break;
    case 8: sprintf(b, "%03d", ecf.doc == 1 ? ecf.nitens : 0); break;
    case 23: sprintf(b, "%03d", ecf.cro); break;
    case 24: sprintf(b, "%04d", ecf.crz); break;
    case 26: sprintf(b, "%06d", ecf.coo); break;
    case 27: sprintf(b, "%06d", ecf.coo_inicial_dia); break;
    case 28: sprintf(b, "%06d", ecf.gnf); break;
    case 30: sprintf(b, "%06d", ecf.ccf); break;
    case 33: sprintf(b, "%06d", ecf.grg); break;
    case 37: sprintf(b, "%04d", ecf.nfc); break;
    case 45: sprintf(b, "%04d", ecf.cdc); break;
    case 46: sprintf(b, "%d", ecf.doc == 1 || ecf.ultimo_doc == 1 ? 1 : ecf.doc == 2 || ecf.ultimo_doc == 2 ? 2 : 0); break;
    case 47: sprintf(b, "%012lld", ecf_cent(ecf_subtotal(&ecf))); break;
    case 78: strcpy(b, ecf.serie); break;
    case 103: sprintf(b, "%05lld", ecf_cent(ecf_livre_mf(&ecf))); break;
    case 107: sprintf(b, "%03d", ecf.caixa); break;
    case 108: strcpy(b, ecf.horario_verao ? "1" : "0"); break;
    case 125:
        for (k = 0; k < 16; k++) {
            if (ecf_taxas[k]) sprintf(b + k * 5, "%c%04d", ecf_taxa_iss[k] ? 'S' : '0', ecf_taxas[k]);
            else strcpy(b + k * 5, "     ");
        }
        break;
    case 154: localtime_r(&ecf.z_quando, &tm); strftime(b, 15, "%d%m%Y%H%M%S", &tm); break;
    default: return R(0, 1);
    }
    return R(1, 0);
}
int rRetornarDadosReducaoZ_ECF_Daruma(char *b)
{
    char data[16], tot[5 * 14 + 1], aliq[5 * 5 + 1];
    struct tm tm;
    int k, n;
    localtime_r(&E()->z_quando, &tm);
    strftime(data, sizeof data, "%d%m%Y", &tm);
    for (k = 0; k < 5; k++) {
        snprintf(tot + k * 14, 15, "%014lld", ecf_cent(ecf.z_aliq[k]));
        snprintf(aliq + k * 5, 6, "%c%04d", ecf_taxa_iss[k] ? '2' : '1', ecf_taxas[k]);
    }
    n = sprintf(b, "%s;%018lld;%018lld;%014lld;0;%014lld;0;%014lld;0;%s;%014lld;0;%014lld;0;%014lld;0;0;0;0;0;0;0;0;0;0;0;%s;%04d;%04d;%06d;%06d",
                data, ecf_cent(ecf.z_gt), ecf_cent(ecf.z_gt_inicial), ecf_cent(ecf.z_descontos), ecf_cent(ecf.z_cancelamentos),
                ecf_cent(ecf.z_acrescimos), tot, ecf_cent(ecf.z_f), ecf_cent(ecf.z_i), ecf_cent(ecf.z_n), aliq, ecf.z_cro, ecf.z_crz,
                ecf.z_coo_inicial, ecf.z_coo);
    for (k = 0; k < 15; k++) n += sprintf(b + n, ";0");
    return R(1, 0);
}
int rCFVerificarStatus_ECF_Daruma(char *b, int *n) { *n = E()->doc == 1 ? 1 + (ecf.nitens > 0) : 0; sprintf(b, "%d", *n); return R(1, 0); }
int rConsultaStatusImpressoraInt_ECF_Daruma(int indice, int *n)
{
    E();
    if (indice == 5) *n = 0;
    else if (indice == 6) *n = time(NULL) - ecf.z_quando > 86400 + 3600 && ecf.coo >= ecf.coo_inicial_dia;
    else return R(0, 1);
    return R(1, 0);
}
int rDataHoraImpressora_ECF_Daruma(char *d, char *h) { ecf_data_hora(d, "%d%m%Y", h, "%H%M%S"); return R(1, 0); }
int rRetornarVendaBruta_ECF_Daruma(char *b) { sprintf(b, "%018lld", ecf_cent(E()->gt - ecf.gt_inicial_dia)); return R(1, 0); }

/* fiscal coupon */
int iCFAbrir_ECF_Daruma(const char *cpf, const char *nome, const char *end) { return R(ecf_abre_cupom(E(), cpf, nome, end), 78); }
int iCFVender_ECF_Daruma(const char *aliq, const char *qtd, const char *unit, const char *tipo, const char *valor,
                         const char *cod, const char *un, const char *desc)
{
    double q = ecf_valor(qtd), u = ecf_valor(unit), v = ecf_valor(valor);
    if (tipo && tipo[1] == '%') v = ecf_round(q * u * v / 100.0);
    if (tipo && tipo[0] == 'A') v = -v;
    return R(ecf_vende(E(), cod, desc, aliq, q, u, v, un), 88);
}
int iCFLancarAcrescimoItem_ECF_Daruma(const char *item, const char *tipo, const char *valor)
{
    int n = atoi(item);
    double v = ecf_valor(valor);
    if (E()->doc != 1 || n < 1 || n > ecf.nitens) return R(0, 88);
    if (tipo && *tipo == '%') v = ecf_round(ecf.item[n] * v / 100.0);
    return R(ecf_ajusta_item(&ecf, n, v), 88);
}
int iCFCancelarItem_ECF_Daruma(const char *n) { return R(ecf_cancela_item(E(), atoi(n)), 88); }
int iCFCancelarUltimoItem_ECF_Daruma(void) { return R(ecf_cancela_item(E(), 0), 88); }
int iCFTotalizarCupom_ECF_Daruma(const char *tipo, const char *valor)
{
    double v = ecf_valor(valor);
    if (E()->doc != 1) return R(0, 88);
    if (tipo && tipo[1] == '%') v = ecf_round(ecf_subtotal(&ecf) * v / 100.0);
    return R(ecf_totaliza(&ecf, tipo && tipo[0] == 'A' ? v : -v), 88);
}
int iCFEfetuarPagamentoFormatado_ECF_Daruma(const char *forma, const char *valor) { return R(E()->doc == 1 && ecf_paga(&ecf, forma, ecf_valor(valor)), 88); }
int iCFEncerrarConfigMsg_ECF_Daruma(const char *msg) { return R(E()->doc == 1 && ecf_encerra(&ecf, msg), 88); }
int iCFCancelar_ECF_Daruma(void) { return R((E()->doc == 1 || ecf.ultimo_doc == 1) && ecf_cancela_cupom(&ecf), 88); }

/* non-fiscal receipt (CNF) */
int iCNFAbrirPadrao_ECF_Daruma(void) { return R(E()->doc == 0 && ecf_abre_cnf(&ecf, "", 0), 78); }
int iCNFReceberSemDesc_ECF_Daruma(const char *indice, const char *valor) { return R(E()->doc == 2 && ecf_abre_cnf(&ecf, indice, ecf_valor(valor)), 88); }
int iCNFTotalizarComprovante_ECF_Daruma(const char *tipo, const char *valor)
{
    double v = ecf_valor(valor);
    if (E()->doc != 2 || ecf.nitens == 0) return R(0, 88);
    return R(ecf_totaliza(&ecf, tipo && tipo[0] == 'A' ? v : -v), 88);
}
int iCNFEfetuarPagamentoFormatado_ECF_Daruma(const char *forma, const char *valor) { return R(E()->doc == 2 && ecf_paga(&ecf, forma, ecf_valor(valor)), 88); }
int iCNFEncerrar_ECF_Daruma(const char *msg) { return R(E()->doc == 2 && ecf_encerra(&ecf, msg), 88); }
int iCNFCancelar_ECF_Daruma(void)
{
    if (E()->doc == 2) { ecf.doc = 0; ecf.nfc++; journal(DEV, "COO:%06d COMPROVANTE NAO FISCAL CANCELADO", ecf.coo); return R(1, 0); }
    return R(ecf.ultimo_doc == 2 && ecf_cancela_cupom(&ecf), 88);
}

/* credit/debit voucher (CCD) */
int iCCDAbrirSimplificado_ECF_Daruma(const char *forma, const char *parcelas, const char *coo, const char *valor)
{
    (void)parcelas;
    return R(ecf_abre_ccd(E(), forma, ecf_valor(valor), coo), 78);
}
int iCCDImprimirTexto_ECF_Daruma(const char *texto) { return R(E()->doc == 3 && ecf_texto(&ecf, texto), 88); }
int iCCDFechar_ECF_Daruma(void) { return R(E()->doc == 3 && ecf_fecha_documento(&ecf), 88); }
int iCCDEstornarPadrao_ECF_Daruma(void)
{
    if (E()->doc != 0 || ecf.cdc == 0) return R(0, 88);
    ecf.coo++; ecf.gnf++;
    journal(DEV, "COO:%06d ESTORNO DE COMPROVANTE CREDITO OU DEBITO", ecf.coo);
    return R(1, 0);
}

/* management report */
int iRGAbrir_ECF_Daruma(const char *nome) { return R(ecf_abre_relatorio(E(), nome), 78); }
int iRGAbrirPadrao_ECF_Daruma(void) { return R(ecf_abre_relatorio(E(), "RELATORIO GERAL"), 78); }
int iRGImprimirTexto_ECF_Daruma(const char *texto) { return R(E()->doc == 4 && ecf_texto(&ecf, texto), 88); }
int iRGFechar_ECF_Daruma(void) { return R(E()->doc == 4 && ecf_fecha_documento(&ecf), 88); }

/* reports, cash */
int iLeituraX_ECF_Daruma(void) { return R(ecf_leitura_x(E()), 78); }
int iReducaoZ_ECF_Daruma(const char *d, const char *h) { (void)d; (void)h; return R(ecf_reducao_z(E()), 78); }
int iSangria_ECF_Daruma(const char *v, const char *msg) { return R(ecf_nao_fiscal(E(), "SANGRIA", ecf_valor(v), msg), 78); }
int iSuprimento_ECF_Daruma(const char *v, const char *msg) { return R(ecf_nao_fiscal(E(), "SUPRIMENTO", ecf_valor(v), msg), 78); }
int eAbrirGaveta_ECF_Daruma(void) { journal(DEV, "GAVETA ACIONADA"); return R(1, 0); }

/* fiscal memory and files */
int iMFLer_ECF_Daruma(const char *i, const char *f) { return R(ecf_leitura_mf(E(), i, f, NULL), 78); }
static int arquivo(const char *pasta, const char *nome, const char *titulo, const char *i, const char *f, int ead)
{
    char arq[1024];
    snprintf(arq, sizeof arq, "%s%s", pasta, nome);
    ecf_arquivo(E(), arq, titulo, i, f, ead);
    return R(1, 0);
}
int iMFLerSerial_ECF_Daruma(const char *i, const char *f) { return arquivo(pasta_mf, "retorno.txt", "LEITURA DA MEMORIA FISCAL", i, f, 0); }
int rGerarEspelhoMFD_ECF_Daruma(const char *tipo, const char *i, const char *f) { (void)tipo; return arquivo(pasta_rel, "Espelho_MFD.txt", "ESPELHO DA MFD", i, f, 0); }
int rGerarRelatorio_ECF_Daruma(const char *rel, const char *tipo, const char *i, const char *f)
{
    char nome[256], ext[8];
    int d, m, a;
    if (strcmp(rel, "NFP") == 0) {
        if (sscanf(i, "%2d%2d%4d", &d, &m, &a) != 3 || !ecf_extensao_cat52(ext, d, m, a)) return R(0, 1);
        E();
        snprintf(nome, sizeof nome, "DR100001%s%s", ecf.serie + strlen(ecf.serie) - 5, ext);
        return arquivo(pasta_rel, nome, "REGISTROS CAT 52", i, f, 1);
    }
    if (strcmp(rel, "MF") && strcmp(rel, "MFD") && strcmp(rel, "TDM")) return R(0, 1);
    snprintf(nome, sizeof nome, "ATO_%s_%s.txt", rel, strcmp(tipo, "DATAM") == 0 ? "DATA" : tipo);
    return arquivo(pasta_rel, nome, "ARQUIVO DO ATO COTEPE 17/04", i, f, 1);
}
int rEfetuarDownloadMF_ECF_Daruma(const char *nome) { return arquivo("C:\\Fendatra\\", nome, "MF BINARIA", "", "", 0); }
int rEfetuarDownloadMFD_ECF_Daruma(const char *tipo, const char *i, const char *f, const char *nome) { (void)tipo; return arquivo("C:\\Fendatra\\", nome, "MFD BINARIA", i, f, 0); }

/* Stand-in for BEMAFI32.DLL, the driver of the Bematech fiscal printers (ECF model "2", here an
   MP-4000 TH FI, a thermal MFD printer). Answers each call from the printer memory of ecf_memoria.h:
   1 = success, as the DLL does; the status bytes of RetornoImpressora(MFD) tell why the last command
   failed; what the printer prints goes to journal/Bematech.log; files go where the DLL puts them. */
#include "ecf_memoria.h"

#define DEV "Bematech"
static ecf_t ecf;
static int st2, st3;  /* status of the last command: ST2 bit 1 = not executed, ST3 = error code */
static int ccd_estornavel;

static ecf_t *E(void) { ecf_inicia(&ecf, DEV, "BE091010100011234567"); return &ecf; }
static int R(int ok, int erro) { st2 = ok ? 0 : 1; st3 = ok ? 0 : erro; return ok ? 1 : 0; }
static void texto4(char *buf, int v) { int w = (int)strlen(buf); char t[16]; snprintf(t, sizeof t, "%04d", v); memcpy(buf, t, w < 4 ? w : 4); }

int Bematech_FI_VersaoDll(char *v) { if (strlen(v) >= 7) memcpy(v, "7.0.0.0", 7); return 1; }
int Bematech_FI_VersaoFirmware(char *v) { if (strlen(v) >= 5) memcpy(v, "01.00", 5); return 1; }
int Bematech_FI_VerificaImpressoraLigada(void) { E(); return R(1, 0); }
int Bematech_FI_ModeloImpressora(char *m) { strcpy(m, "MP-4000 TH"); return 1; }
int Bematech_FI_RetornoImpressoraMFD(int *ack, int *st1, int *s2, int *s3) { *ack = 6; *st1 = 0; *s2 = st2; *s3 = st3; return 1; }
int Bematech_FI_RetornoImpressora(int *ack, int *st1, int *s2) { *ack = 6; *st1 = 0; *s2 = st2; return 1; }
int Bematech_FI_FlagsFiscais(int *f) { *f = (E()->doc == 1 ? 1 : 0) | (ecf.horario_verao ? 4 : 0); return 1; }
int Bematech_FI_ProgramaHorarioVerao(void)
{
    if (E()->doc != 0) return R(0, 7);
    ecf.horario_verao = !ecf.horario_verao;
    journal(DEV, "HORARIO DE VERAO %s", ecf.horario_verao ? "ATIVADO" : "DESATIVADO");
    return R(1, 0);
}

/* information */
int Bematech_FI_NumeroCupom(char *b) { sprintf(b, "%06d", E()->coo); return R(1, 0); }
int Bematech_FI_NumeroCaixa(char *b) { sprintf(b, "%04d", E()->caixa); return R(1, 0); }
int Bematech_FI_NumeroIntervencoes(char *b) { sprintf(b, "%04d", E()->cro); return R(1, 0); }
int Bematech_FI_NumeroSerieMFD(char *b) { strcpy(b, E()->serie); return R(1, 0); }
int Bematech_FI_SubTotal(char *b) { sprintf(b, "%014lld", ecf_cent(ecf_subtotal(E()))); return R(E()->doc == 1 || ecf.doc == 2, 23); }
int Bematech_FI_GrandeTotal(char *b) { sprintf(b, "%018lld", ecf_cent(E()->gt)); return R(1, 0); }
int Bematech_FI_DataHoraImpressora(char *d, char *h) { ecf_data_hora(d, "%d%m%y", h, "%H%M%S"); return R(1, 0); }
int Bematech_FI_DataHoraReducao(char *d, char *h) { ecf_data_hora_z(E(), d, h); return R(1, 0); }
int Bematech_FI_DataMovimento(char *d)
{
    /* day of the movement not yet reduced ("000000" when there is none) */
    if (E()->coo < ecf.coo_inicial_dia) strcpy(d, "000000"); else ecf_data_hora(d, "%d%m%y", NULL, NULL);
    return R(1, 0);
}
int Bematech_FI_InicioFimCOOsMFD(char *ini, char *fim) { sprintf(ini, "%06d", E()->coo_inicial_dia); sprintf(fim, "%06d", ecf.coo); return R(1, 0); }
int Bematech_FI_VerificaTruncamento(char *f) { strcpy(f, "1"); return R(1, 0); }
int Bematech_FI_NumeroSubstituicoesProprietario(char *b) { strcpy(b, "0001"); return R(1, 0); }
int Bematech_FI_UltimoItemVendido(char *b) { sprintf(b, "%04d", E()->nitens); return R(1, 0); }
int Bematech_FI_RetornoAliquotas(char *b) { ecf_lista_aliquotas(b); return R(1, 0); }
int Bematech_FI_VerificaIndiceAliquotasIss(char *b) { ecf_lista_iss(b); return R(1, 0); }
int Bematech_FI_NumeroReducoes(char *s) { texto4(s, E()->crz); return R(1, 0); }
int Bematech_FI_NumeroOperacoesNaoFiscais(char *s) { ecf_num_espaco(s, E()->gnf); return R(1, 0); }
int Bematech_FI_ContadorComprovantesCreditoMFD(char *s) { texto4(s, E()->cdc); return R(1, 0); }
int Bematech_FI_ContadorOperacoesNaoFiscaisCanceladasMFD(char *s) { texto4(s, E()->nfc); return R(1, 0); }
int Bematech_FI_ContadorRelatoriosGerenciaisMFD(char *s) { ecf_num_espaco(s, E()->grg); return R(1, 0); }
int Bematech_FI_ContadorCupomFiscalMFD(char *s) { ecf_num_espaco(s, E()->ccf); return R(1, 0); }
int Bematech_FI_VendaBruta(char *s) { ecf_num_espaco(s, ecf_cent(E()->gt - ecf.gt_inicial_dia)); return R(1, 0); }
int Bematech_FI_PercentualLivreMFD(char *s) { ecf_livre_mf_espaco(E(), s); return R(1, 0); }
int Bematech_FI_DadosUltimaReducaoMFD(char *b) { ecf_dados_z_mfd(E(), b, 1278); return R(1, 0); }
int Bematech_FI_DadosUltimaReducao(char *b) { ecf_dados_z_mfd(E(), b, 632); return R(1, 0); }

/* fiscal coupon */
int Bematech_FI_AbreCupom(const char *cpf) { return R(ecf_abre_cupom(E(), cpf, "", ""), 7); }
int Bematech_FI_AbreCupomMFD(const char *cpf, const char *nome, const char *end) { return R(ecf_abre_cupom(E(), cpf, nome, end), 7); }
int Bematech_FI_VendeItem(const char *cod, const char *desc, const char *aliq, const char *tq, const char *qtd, int casas,
                          const char *unit, const char *td, const char *desconto)
{
    double q = ecf_valor(qtd), u = ecf_valor(unit), d = ecf_valor(desconto);
    if (td && *td == '%') d = ecf_round(q * u * d / 100.0);
    (void)tq; (void)casas;
    return R(ecf_vende(E(), cod, desc, aliq, q, u, d, ""), 8);
}
int Bematech_FI_VendeItemDepartamento(const char *cod, const char *desc, const char *aliq, const char *unit, const char *qtd,
                                      const char *acresc, const char *desconto, const char *dep, const char *un)
{
    (void)dep;
    return R(ecf_vende(E(), cod, desc, aliq, ecf_valor(qtd), ecf_valor(unit), ecf_valor(desconto) - ecf_valor(acresc), un), 8);
}
int Bematech_FI_AcrescimoDescontoItemMFD(const char *item, const char *ad, const char *tipo, const char *valor)
{
    int n = atoi(item);
    double v = ecf_valor_centavos(valor);
    if (E()->doc != 1 || n < 1 || n > ecf.nitens) return R(0, 18);
    if (tipo && *tipo == '%') v = ecf_round((ecf.item[n]) * v / 100.0);
    if (v == 0) return R(1, 0);
    return R(ecf_ajusta_item(&ecf, n, ad && *ad == 'D' ? -v : v), 18);
}
int Bematech_FI_CancelaItemAnterior(void) { return R(ecf_cancela_item(E(), 0), 26); }
int Bematech_FI_CancelaItemGenerico(const char *n) { return R(ecf_cancela_item(E(), atoi(n)), 27); }
int Bematech_FI_IniciaFechamentoCupom(const char *ad, const char *tipo, const char *valor)
{
    double v = ecf_valor_centavos(valor);
    if (E()->doc != 1) return R(0, 8);
    if (tipo && *tipo == '%') v = ecf_round(ecf_subtotal(&ecf) * v / 100.0);
    return R(ecf_totaliza(&ecf, ad && *ad == 'A' ? v : -v), 17);
}
int Bematech_FI_EfetuaFormaPagamento(const char *forma, const char *valor) { return R(ecf_paga(E(), forma, ecf_valor(valor)), 20); }
int Bematech_FI_EfetuaFormaPagamentoMFD(const char *forma, const char *valor, const char *parc, const char *desc)
{
    (void)parc; (void)desc;
    return R(ecf_paga(E(), forma, ecf_valor(valor)), 20);
}
int Bematech_FI_TerminaFechamentoCupom(const char *msg) { return R(E()->doc == 1 && ecf_encerra(&ecf, msg), 23); }
int Bematech_FI_CancelaCupom(void) { ccd_estornavel = 0; return R(ecf_cancela_cupom(E()), 27); }

/* credit/debit voucher linked to the coupon (TEF) */
int Bematech_FI_AbreComprovanteNaoFiscalVinculado(const char *forma, const char *valor, const char *coo)
{
    return R(ecf_abre_ccd(E(), forma, ecf_valor(valor), coo), 28);
}
int Bematech_FI_UsaComprovanteNaoFiscalVinculado(const char *texto) { return R(E()->doc == 3 && ecf_texto(&ecf, texto), 30); }
int Bematech_FI_FechaComprovanteNaoFiscalVinculado(void)
{
    if (E()->doc != 3) return R(0, 30);
    ccd_estornavel = 1;
    return R(ecf_fecha_documento(&ecf), 30);
}
int Bematech_FI_EstornoNaoFiscalVinculadoMFD(const char *cgc, const char *nome, const char *end)
{
    if (!ccd_estornavel || E()->doc != 0) return R(0, 28);
    ccd_estornavel = 0;
    ecf.coo++; ecf.gnf++; ecf.doc = 3;
    journal(DEV, "COO:%06d ESTORNO DE COMPROVANTE CREDITO OU DEBITO %s %s %s", ecf.coo, cgc, nome, end);
    return R(1, 0);
}

/* reports */
int Bematech_FI_LeituraX(void) { return R(ecf_leitura_x(E()), 9); }
int Bematech_FI_LeituraXSerial(void)
{
    char t[1024];
    if (E()->doc != 0) return R(0, 9);
    ecf_texto_memoria(&ecf, t, sizeof t, "LEITURA X", "", "");
    grava_arquivo("C:\\RETORNO.TXT", t);
    journal(DEV, "LEITURA X PELA SERIAL -> C:\\RETORNO.TXT");
    return R(1, 0);
}
int Bematech_FI_ReducaoZ(const char *d, const char *h) { (void)d; (void)h; return R(ecf_reducao_z(E()), 9); }
int Bematech_FI_AbreRelatorioGerencialMFD(const char *indice) { return R(ecf_abre_relatorio(E(), indice), 42); }
int Bematech_FI_RelatorioGerencial(const char *texto) { return R(ecf_abre_relatorio(E(), "") && ecf_texto(&ecf, texto), 42); }
int Bematech_FI_FechaRelatorioGerencial(void) { return R(E()->doc == 4 && ecf_fecha_documento(&ecf), 42); }
/* management reports programmed in the printer: 20 slots, the first "RELATORIO GERAL" */
static char relatorios[20][16] = {"RELATORIO GERAL"};
int Bematech_FI_NomeiaRelatorioGerencialMFD(const char *indice, const char *desc)
{
    int i = atoi(indice);
    if (i < 1 || i > 20 || relatorios[i - 1][0]) return R(0, 40);
    snprintf(relatorios[i - 1], 16, "%s", desc);
    journal(DEV, "RELATORIO GERENCIAL %02d PROGRAMADO: %s", i, desc);
    return R(1, 0);
}
int Bematech_FI_VerificaRelatorioGerencialMFD(char *b)
{
    int i, k = 0;
    for (i = 0; i < 20; i++) k += sprintf(b + k, i ? ",%04d%-15s" : "%04d%-15s", 0, relatorios[i]);
    return R(1, 0);
}
int Bematech_FI_ConfiguraCodigoBarrasMFD(int a, int l, int p, int f, int m) { (void)a; (void)l; (void)p; (void)f; (void)m; return R(1, 0); }
int Bematech_FI_CodigoBarrasCODE128MFD(const char *c) { if (E()->doc != 4) return R(0, 42); journal(DEV, "  [CODE128 %s]", c); return R(1, 0); }

/* fiscal memory and files */
int Bematech_FI_LeituraMemoriaFiscalData(const char *i, const char *f) { return R(ecf_leitura_mf(E(), i, f, NULL), 9); }
int Bematech_FI_LeituraMemoriaFiscalReducao(const char *i, const char *f) { return R(ecf_leitura_mf(E(), i, f, NULL), 9); }
int Bematech_FI_LeituraMemoriaFiscalDataMFD(const char *i, const char *f, const char *t) { (void)t; return R(ecf_leitura_mf(E(), i, f, NULL), 9); }
int Bematech_FI_LeituraMemoriaFiscalReducaoMFD(const char *i, const char *f, const char *t) { (void)t; return R(ecf_leitura_mf(E(), i, f, NULL), 9); }
int Bematech_FI_LeituraMemoriaFiscalSerialDataMFD(const char *i, const char *f, const char *t) { (void)t; return R(ecf_leitura_mf(E(), i, f, "C:\\RETORNO.TXT"), 9); }
int Bematech_FI_LeituraMemoriaFiscalSerialReducaoMFD(const char *i, const char *f, const char *t) { (void)t; return R(ecf_leitura_mf(E(), i, f, "C:\\RETORNO.TXT"), 9); }
int Bematech_FI_DownloadMFD(const char *arq, const char *tipo, const char *i, const char *f, const char *u)
{
    (void)tipo; (void)u;
    ecf_arquivo(E(), arq, "MFD BINARIA", i, f, 0);
    return R(1, 0);
}
int Bematech_FI_DownloadMF(const char *arq) { ecf_arquivo(E(), arq, "MF BINARIA", "", "", 0); return R(1, 0); }
int Bematech_FI_FormatoDadosMFD(const char *orig, const char *dest, const char *fmt, const char *tipo, const char *i, const char *f, const char *u)
{
    (void)fmt; (void)tipo; (void)u;
    if (access(orig, F_OK) != 0) return R(0, 2);
    ecf_arquivo(E(), dest, "ESPELHO DA MFD", i, f, 0);
    return R(1, 0);
}
int Bematech_FI_ArquivoMFD(const char *orig, const char *i, const char *f, const char *tipo, const char *u, int geracao,
                           const char *pub, const char *priv, int unico)
{
    static const char *pref[] = {"MF", "MFD", "TDM"};
    char nome[256], data[16], hora[16];
    (void)orig; (void)tipo; (void)u; (void)pub; (void)priv; (void)unico;
    if (geracao < 0 || geracao > 2) return R(0, 4);
    ecf_data_hora(data, "%Y%m%d", hora, "%H%M%S");
    snprintf(nome, sizeof nome, "C:\\%s%s_%s_%s.txt", pref[geracao], E()->serie, data, hora);
    ecf_arquivo(&ecf, nome, "ARQUIVO DO ATO COTEPE 17/04", i, f, 1);
    return R(1, 0);
}
int Bematech_FI_GeraRegistrosCAT52MFDEx(const char *arq, const char *data, char *destino)
{
    char nome[256], ext[8];
    int d, m, a;
    (void)arq;
    if (sscanf(data, "%2d%2d%4d", &d, &m, &a) != 3 || !ecf_extensao_cat52(ext, d, m, a)) return R(0, 4);
    E();
    snprintf(nome, sizeof nome, "C:\\BE%s%s", ecf.serie + strlen(ecf.serie) - 5, ext);
    ecf_arquivo(&ecf, nome, "REGISTROS CAT 52", data, data, 0);
    if (strlen(destino) >= strlen(nome)) memcpy(destino, nome, strlen(nome));
    return R(1, 0);
}

/* cash */
int Bematech_FI_Sangria(const char *v) { return R(ecf_nao_fiscal(E(), "SANGRIA", ecf_valor(v), ""), 39); }
int Bematech_FI_Suprimento(const char *v, const char *forma) { return R(ecf_nao_fiscal(E(), "SUPRIMENTO", ecf_valor(v), forma), 39); }
int Bematech_FI_AcionaGaveta(void) { journal(DEV, "GAVETA ACIONADA"); return R(1, 0); }
int Bematech_FI_AcionaGuilhotinaMFD(int tipo) { journal(DEV, "CORTE %s", tipo ? "PARCIAL" : "TOTAL"); return R(1, 0); }
int Bematech_FI_Autenticacao(void) { journal(DEV, "AUTENTICACAO COO:%06d", E()->coo); return R(1, 0); }

/* non-fiscal receipts */
int Bematech_FI_RecebimentoNaoFiscal(const char *indice, const char *valor, const char *forma)
{
    double v = ecf_valor(valor);
    if (!ecf_abre_cnf(E(), indice, v)) return R(0, 33);
    ecf_totaliza(&ecf, 0);
    ecf_paga(&ecf, forma, v);
    return R(ecf_encerra(&ecf, ""), 38);
}
int Bematech_FI_AbreRecebimentoNaoFiscalMFD(const char *cgc, const char *nome, const char *end)
{
    (void)cgc; (void)nome; (void)end;
    return R(E()->doc == 0 && ecf_abre_cnf(&ecf, "", 0), 33);
}
int Bematech_FI_EfetuaRecebimentoNaoFiscalMFD(const char *indice, const char *valor)
{
    if (E()->doc != 2 || atoi(indice) < 1 || atoi(indice) > 30) return R(0, 34);
    return R(ecf_abre_cnf(&ecf, indice, ecf_valor(valor)), 34);
}
int Bematech_FI_IniciaFechamentoRecebimentoNaoFiscalMFD(const char *ad, const char *tipo, const char *acr, const char *desc)
{
    (void)ad; (void)tipo;
    if (E()->doc != 2 || ecf.nitens == 0) return R(0, 35);
    return R(ecf_totaliza(&ecf, ecf_valor(acr) - ecf_valor(desc)), 36);
}
int Bematech_FI_FechaRecebimentoNaoFiscalMFD(const char *msg) { return R(E()->doc == 2 && ecf_encerra(&ecf, msg), 38); }

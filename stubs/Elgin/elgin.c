/* Stand-in for Elgin.dll (also spelled Elgin.DLL), the driver of the Elgin fiscal printers (ECF model
   "6", a thermal MFD printer). Answers from the printer memory of ecf_memoria.h: 1 = success;
   Elgin_RetornoImpressora tells the result of the last command; prints to journal/Elgin.log; files
   go where the driver asks for them. */
#include "ecf_memoria.h"

#define DEV "Elgin"
static ecf_t ecf;
static int erro;          /* error of the last command (0 = none) */
static int ccd_estornavel;

static ecf_t *E(void) { ecf_inicia(&ecf, DEV, "EL031006010000054321"); return &ecf; }
static int R(int ok, int codigo) { erro = ok ? 0 : codigo; return ok ? 1 : 0; }

int Elgin_AbrePortaSerial(void) { E(); journal(DEV, "PORTA SERIAL ABERTA"); return R(1, 0); }
int Elgin_FechaPortaSerial(void) { journal(DEV, "PORTA SERIAL FECHADA"); return R(1, 0); }
int Elgin_VerificaImpressoraLigada(void) { E(); return R(1, 0); }
int Elgin_RetornoImpressora(int *codigo, char *msg) { *codigo = erro; strcpy(msg, erro ? "Comando nao executado" : "Sem erro"); return 1; }
int Elgin_VerificaEstadoImpressora(int *ack, int *st1, int *st2) { *ack = 6; *st1 = 0; *st2 = erro ? 1 : 0; return 1; }
int Elgin_FlagsFiscais(int *f) { *f = (E()->doc == 1 ? 1 : 0) | (ecf.horario_verao ? 4 : 0); return 1; }
int Elgin_VerificaZPendente(int *f) { *f = time(NULL) - E()->z_quando > 86400 + 3600 && ecf.coo >= ecf.coo_inicial_dia; return 1; }
int Elgin_ProgramaHorarioVerao(void)
{
    if (E()->doc != 0) return R(0, 1);
    ecf.horario_verao = !ecf.horario_verao;
    journal(DEV, "HORARIO DE VERAO %s", ecf.horario_verao ? "ATIVADO" : "DESATIVADO");
    return R(1, 0);
}
int Elgin_ProgramaFormaPagamentoMFD(const char *desc, const char *vinc) { journal(DEV, "FORMA DE PAGAMENTO PROGRAMADA: %s (vinculado %s)", desc, vinc); return R(1, 0); }

/* information */
int Elgin_NumeroSerie(char *b) { strcpy(b, E()->serie); return R(1, 0); }
int Elgin_NumeroCupom(char *b) { sprintf(b, "%06d", E()->coo); return R(1, 0); }
int Elgin_NumeroCaixa(char *b) { sprintf(b, "%04d", E()->caixa); return R(1, 0); }
int Elgin_NumeroIntervencoes(char *b) { sprintf(b, "%04d", E()->cro); return R(1, 0); }
int Elgin_NumeroSubstituicoesProprietario(char *b) { strcpy(b, "0001"); return R(1, 0); }
int Elgin_UltimoItemVendido(char *b) { sprintf(b, "%04d", E()->nitens); return R(1, 0); }
int Elgin_SubTotal(char *b) { sprintf(b, "%014lld", ecf_cent(ecf_subtotal(E()))); return R(ecf.doc == 1 || ecf.doc == 2, 1); }
int Elgin_GrandeTotal(char *b) { sprintf(b, "%018lld", ecf_cent(E()->gt)); return R(1, 0); }
int Elgin_VendaBruta(char *b) { sprintf(b, "%014lld", ecf_cent(E()->gt - ecf.gt_inicial_dia)); return R(1, 0); }
int Elgin_NumeroReducoes(char *b) { sprintf(b, "%04d", E()->crz); return R(1, 0); }
int Elgin_NumeroOperacoesNaoFiscais(char *b) { sprintf(b, "%06d", E()->gnf); return R(1, 0); }
int Elgin_ContadorComprovantesCreditoMFD(char *b) { sprintf(b, "%04d", E()->cdc); return R(1, 0); }
int Elgin_ContadorOperacoesNaoFiscaisCanceladasMFD(char *b) { sprintf(b, "%04d", E()->nfc); return R(1, 0); }
int Elgin_ContadorRelatoriosGerenciaisMFD(char *b) { sprintf(b, "%06d", E()->grg); return R(1, 0); }
int Elgin_ContadorCupomFiscalMFD(char *b) { sprintf(b, "%06d", E()->ccf); return R(1, 0); }
int Elgin_DataHoraImpressora(char *d, char *h) { ecf_data_hora(d, "%d%m%y", h, "%H%M%S"); return R(1, 0); }
int Elgin_DataHoraReducao(char *d, char *h) { ecf_data_hora_z(E(), d, h); return R(1, 0); }
int Elgin_DataMovimentoUltimaReducaoMFD(char *d) { ecf_data_hora_z(E(), d, NULL); return R(1, 0); }
int Elgin_InicioFimCOOsMFD(char *ini, char *fim) { sprintf(ini, "%06d", E()->coo_inicial_dia); sprintf(fim, "%06d", ecf.coo); return R(1, 0); }
int Elgin_VerificaTruncamento(char *f) { strcpy(f, "1"); return R(1, 0); }
int Elgin_RetornoAliquotas(char *b) { ecf_lista_aliquotas(b); return R(1, 0); }
int Elgin_VerificaIndiceAliquotasIss(char *b) { ecf_lista_iss(b); return R(1, 0); }
int Elgin_PercentualLivreMFD(char *s) { ecf_livre_mf_espaco(E(), s); return R(1, 0); }
int Elgin_DadosUltimaReducaoMFD(char *b) { ecf_dados_z_mfd(E(), b, 1278); return R(1, 0); }

/* fiscal coupon */
int Elgin_AbreCupomMFD(const char *cpf, const char *nome, const char *end) { return R(ecf_abre_cupom(E(), cpf, nome, end), 1); }
int Elgin_VendeItem(const char *cod, const char *desc, const char *aliq, const char *tq, const char *qtd, int casas,
                    const char *unit, const char *td, const char *desconto)
{
    double q = ecf_valor(qtd), u = ecf_valor(unit), d = ecf_valor(desconto);
    (void)tq; (void)casas;
    if (td && *td == '%') d = ecf_round(q * u * d / 100.0);
    return R(ecf_vende(E(), cod, desc, aliq, q, u, d, ""), 1);
}
int Elgin_AcrescimoDescontoItemMFD(const char *item, const char *ad, const char *tipo, const char *valor)
{
    int n = atoi(item);
    double v = ecf_valor_centavos(valor);
    if (E()->doc != 1 || n < 1 || n > ecf.nitens) return R(0, 1);
    if (tipo && *tipo == '%') v = ecf_round(ecf.item[n] * v / 100.0);
    return R(ecf_ajusta_item(&ecf, n, ad && *ad == 'D' ? -v : v), 1);
}
int Elgin_CancelaItemAnterior(void) { return R(ecf_cancela_item(E(), 0), 1); }
int Elgin_CancelaItemGenerico(const char *n) { return R(ecf_cancela_item(E(), atoi(n)), 1); }
int Elgin_IniciaFechamentoCupom(const char *ad, const char *tipo, const char *valor)
{
    double v = ecf_valor(valor);
    if (E()->doc != 1) return R(0, 1);
    if (tipo && *tipo == '%') v = ecf_round(ecf_subtotal(&ecf) * v / 100.0);
    return R(ecf_totaliza(&ecf, ad && *ad == 'A' ? v : -v), 1);
}
int Elgin_EfetuaFormaPagamento(const char *forma, const char *valor) { return R(ecf_paga(E(), forma, ecf_valor(valor)), 1); }
int Elgin_TerminaFechamentoCupom(const char *msg) { return R(E()->doc == 1 && ecf_encerra(&ecf, msg), 1); }
int Elgin_CancelaCupom(void) { ccd_estornavel = 0; return R(ecf_cancela_cupom(E()), 1); }

/* credit/debit voucher (TEF) */
int Elgin_AbreComprovanteNaoFiscalVinculado(const char *forma, const char *valor, const char *coo) { return R(ecf_abre_ccd(E(), forma, ecf_valor(valor), coo), 1); }
int Elgin_UsaComprovanteNaoFiscalVinculado(const char *texto) { return R(E()->doc == 3 && ecf_texto(&ecf, texto), 1); }
int Elgin_FechaComprovanteNaoFiscalVinculado(void)
{
    if (E()->doc != 3) return R(0, 1);
    ccd_estornavel = 1;
    return R(ecf_fecha_documento(&ecf), 1);
}
int Elgin_EstornoNaoFiscalVinculadoMFD(const char *cgc, const char *nome, const char *end)
{
    if (!ccd_estornavel || E()->doc != 0) return R(0, 1);
    ccd_estornavel = 0;
    ecf.coo++; ecf.gnf++; ecf.doc = 3;
    journal(DEV, "COO:%06d ESTORNO DE COMPROVANTE CREDITO OU DEBITO %s %s %s", ecf.coo, cgc, nome, end);
    return R(1, 0);
}

/* reports */
int Elgin_LeituraX(void) { return R(ecf_leitura_x(E()), 1); }
int Elgin_ReducaoZ(const char *d, const char *h) { (void)d; (void)h; return R(ecf_reducao_z(E()), 1); }
int Elgin_AbreRelatorioGerencialMFD(const char *indice) { return R(ecf_abre_relatorio(E(), indice), 1); }
int Elgin_RelatorioGerencial(const char *texto) { return R(ecf_abre_relatorio(E(), "") && ecf_texto(&ecf, texto), 1); }
int Elgin_FechaRelatorioGerencial(void) { return R(E()->doc == 4 && ecf_fecha_documento(&ecf), 1); }
int Elgin_ConfiguraCodigoBarrasMFD(int a, int l, int p, int f, int m) { (void)a; (void)l; (void)p; (void)f; (void)m; return R(1, 0); }
int Elgin_CodigoBarrasCODE128MFD(const char *c) { if (E()->doc != 4) return R(0, 1); journal(DEV, "  [CODE128 %s]", c); return R(1, 0); }
int Elgin_AcionaGuilhotinaMFD(int tipo) { journal(DEV, "CORTE %s", tipo ? "PARCIAL" : "TOTAL"); return R(1, 0); }

/* cash and non-fiscal receipts */
int Elgin_Sangria(const char *v) { return R(ecf_nao_fiscal(E(), "SANGRIA", ecf_valor(v), ""), 1); }
int Elgin_Suprimento(const char *v, const char *forma) { return R(ecf_nao_fiscal(E(), "SUPRIMENTO", ecf_valor(v), forma), 1); }
int Elgin_AcionaGaveta(void) { journal(DEV, "GAVETA ACIONADA"); return R(1, 0); }
int Elgin_Autenticacao(void) { journal(DEV, "AUTENTICACAO COO:%06d", E()->coo); return R(1, 0); }
int Elgin_AbreRecebimentoNaoFiscalMFD(const char *cgc, const char *nome, const char *end) { (void)cgc; (void)nome; (void)end; return R(E()->doc == 0 && ecf_abre_cnf(&ecf, "", 0), 1); }
int Elgin_EfetuaRecebimentoNaoFiscalMFD(const char *indice, const char *valor)
{
    if (E()->doc != 2) return R(0, 1);
    if (!ecf_abre_cnf(&ecf, indice, ecf_valor(valor))) return R(0, 1);
    return R(ecf_totaliza(&ecf, 0), 1);
}
int Elgin_FechaRecebimentoNaoFiscalMFD(const char *msg) { return R(E()->doc == 2 && ecf_encerra(&ecf, msg), 1); }

/* fiscal memory and files */
int Elgin_LeituraMemoriaFiscalData(const char *i, const char *f, const char *t) { (void)t; return R(ecf_leitura_mf(E(), i, f, NULL), 1); }
int Elgin_LeituraMemoriaFiscalReducao(const char *i, const char *f, const char *t) { (void)t; return R(ecf_leitura_mf(E(), i, f, NULL), 1); }
int Elgin_LeituraMemoriaFiscalSerialData(const char *i, const char *f, const char *t) { (void)t; return R(ecf_leitura_mf(E(), i, f, "C:\\IMPRESSAO.TXT"), 1); }
int Elgin_LeituraMemoriaFiscalSerialReducao(const char *i, const char *f, const char *t) { (void)t; return R(ecf_leitura_mf(E(), i, f, "C:\\IMPRESSAO.TXT"), 1); }
int Elgin_DownloadMFD(const char *arq, const char *tipo, const char *i, const char *f, const char *u)
{
    (void)tipo; (void)u;
    ecf_arquivo(E(), arq, "MFD BINARIA", i, f, 0);
    return R(1, 0);
}
int Elgin_FormatoDadosMFD(const char *orig, const char *dest, const char *fmt, const char *tipo, const char *i, const char *f, const char *u)
{
    (void)fmt; (void)tipo; (void)u;
    if (access(orig, F_OK) != 0) return R(0, 1);
    ecf_arquivo(E(), dest, "ESPELHO DA MFD", i, f, 0);
    return R(1, 0);
}
int Elgin_LeMemoriasBinario(const char *arq, const char *serie, int aguarda)
{
    (void)aguarda;
    if (strcmp(serie, E()->serie) != 0) return R(0, 1);
    ecf_arquivo(&ecf, arq, "MEMORIAS DO ECF (TDM)", "", "", 0);
    return R(1, 0);
}
int Elgin_GeraArquivoATO17Binario(const char *bin, const char *dest, const char *i, const char *f, int tipo, const char *u, const char *leitura)
{
    (void)tipo; (void)u; (void)leitura;
    if (access(bin, F_OK) != 0) return R(0, 1);
    ecf_arquivo(E(), dest, "ARQUIVO DO ATO COTEPE 17/04", i, f, 1);
    return R(1, 0);
}
int Elgin_GeraRFDBinario(const char *i, const char *f, int tipo, int leitura, char *gerado)
{
    char ext[8];
    int d, m, a;
    (void)tipo; (void)leitura;
    if (sscanf(i, "%4d%2d%2d", &a, &m, &d) != 3 || !ecf_extensao_cat52(ext, d, m, a)) return R(0, 1);
    E();
    sprintf(gerado, "C:\\Fendatra\\EL100001%s%s", ecf.serie + strlen(ecf.serie) - 5, ext);
    ecf_arquivo(&ecf, gerado, "REGISTROS CAT 52", i, f, 1);
    return R(1, 0);
}

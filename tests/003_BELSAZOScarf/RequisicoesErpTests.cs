/*
 * Sends ERP-shaped JSON to the HTTP listener the program starts, through Substitutos.Enviar. It
 * then checks what the printer, cheque printer, biometric reader and CRM substitutes captured:
 * cheque journal lines, raw print documents, bytes written to a serial or file port, and the
 * Mensagem of error responses. Substitutos.Impressos and Substitutos.Diario collect a named
 * device's output while the given action runs, and return it afterwards. The last test calls
 * ConversorRequisicoesErp.Converter directly to pin how flags, ports and logo lists become domain
 * objects.
 */
using BELSAZO.Scarf.Domain.Cheque;
using BELSAZO.Scarf.ViewModels.Erp;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using SixLabors.ImageSharp;
using SixLabors.ImageSharp.PixelFormats;
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Text;
using Xunit;

namespace BELSAZO.Scarf.Tests
{
    /// <summary>
    /// The ERP's requests through the listener the program starts, read back from what the
    /// printer, cheque printer, reader and CRM stand-ins received.
    /// </summary>
    [Collection("Substitutos")]
    public class RequisicoesErpTests
    {
        /// <summary>
        /// The shared fixture from the "Substitutos" collection, giving the server address and file
        /// folder used by the logo and CRM tests.
        /// </summary>
        private readonly Substitutos substitutos;

        public RequisicoesErpTests(Substitutos substitutos)
        {
            this.substitutos = substitutos;
        }

        /// <summary>
        /// Posts the serialized body and requires status 200, with the response text as the failure
        /// message. The body must also equal resposta, which defaults to "true"; passing null skips
        /// that check.
        /// </summary>
        private static void Ok(string rota, object corpo, string resposta = "true")
        {
            var (status, texto) = Substitutos.Enviar(rota, JsonConvert.SerializeObject(corpo));
            Assert.True(status == 200, texto);
            if (resposta != null)
                Assert.Equal(resposta, texto);
        }

        [Theory]
        [InlineData("api/impressao/cheque", "{\"porta\":\"COM1\",\"banco\":\"341\",\"favorecido\":\"JOSE DA SILVA\",\"valor\":\"150\",\"data\":\"15/12/2026\",\"cidade\":\"SAO PAULO\",\"id_tipo_impressora\":2}", "CHEQUE BANCO 341 VALOR")]
        [InlineData("api/impressao/cheque/texto", "{\"porta\":\"COM1\",\"texto\":\"PAGAVEL EM QUALQUER AGENCIA\",\"id_tipo_impressora\":2}", "PAGAVEL EM QUALQUER AGENCIA")]
        public void Cheque_e_texto_na_Bematech_DP20(string rota, string json, string impresso)
        {
            // Collects the BEMADP32 journal while the request runs, and the request itself must
            // answer (200, "true").
            var linhas = Substitutos.Diario("BEMADP32", () => Assert.Equal((200, "true"), Substitutos.Enviar(rota, json)));

            // Both routes must address COM1. The cheque route writes a line built from the bank
            // code, and the text route writes the given text.
            Assert.Contains(linhas, l => l.Contains("PORTA COM1"));
            Assert.Contains(linhas, l => l.Contains(impresso));
        }

        // Prefix ESC C <one byte of page length> and condensed mode (Epson plus: ESC SI + left margin),
        // the tags turned into ESC 0, ESC 2 + space, LF and FF, then ESC @ and the cut ESC m; text only
        // keeps just the tags and the cut.
        [Theory]
        [InlineData("N", "N", "\x1B" + "C\x42\x0F", "\x12\x1B@")]
        [InlineData("S", "N", "\x1B" + "C\x42\x1B\x0F\x1Bx\0", "\x1Bx\0\x1B\x12\x1B@")]
        [InlineData("N", "S", "", "")]
        public void Texto_nao_fiscal_na_impressora_nomeada(string epsonPlus, string somenteTexto, string prefixo, string sufixo)
        {
            // One request per case prints on the "ErpNaoFiscal" printer. linha_a_linha "N" sends
            // the whole content as a single document.
            var documentos = Substitutos.Impressos("ErpNaoFiscal", () => Ok("api/impressao/naofiscal", new
            {
                conteudo = "A<SPACER_18/>B<SPACER_16/>C<ENTER/>D<EJECT/>",
                printer = "ErpNaoFiscal",
                epson_plus = epsonPlus,
                textOnly = somenteTexto,
                linha_a_linha = "N",
                page_height = 66
            }));

            // page_height 66 is 0x42, the single byte after ESC C in the prefix. The document is
            // prefix, converted text, suffix and then ESC m, and the tags are converted even in
            // text-only mode.
            Assert.Equal(prefixo + "A\x1B" + "0B\x1B" + "2 C\nD\f" + sufixo + "\x1Bm", Substitutos.Latin(Assert.Single(documentos)));
        }

        [Fact]
        public void Texto_nao_fiscal_linha_a_linha_na_porta_serial()
        {
            // Each run gets its own temp folder. socat creates a pseudo-terminal linked at porta
            // and copies, one way only, whatever the program writes into recebido.
            var pasta = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "serial-" + Guid.NewGuid().ToString("N"))).FullName;
            var porta = Path.Combine(pasta, "ttyImpressora");
            var recebido = Path.Combine(pasta, "recebido.txt");
            using (var socat = Process.Start(new ProcessStartInfo("socat", $"-u PTY,raw,echo=0,link={porta} CREATE:{recebido}") { UseShellExecute = false }))
            {
                try
                {
                    // Waits, with a limit of 10, until socat has created the link, because the
                    // request fails if the port does not exist yet.
                    Assert.NotNull(Substitutos.Esperar(() => File.Exists(porta) ? porta : null, 10));

                    Ok("api/impressao/naofiscal", new { conteudo = "LINHA 1<ENTER/>LINHA 2", textOnly = "S", linha_a_linha = "S", porta });

                    // In line-by-line text mode, the output is the lines joined by LF, then the
                    // cut ESC m and a final newline.
                    Assert.NotNull(Substitutos.Esperar(() => File.Exists(recebido) && File.ReadAllText(recebido) == "LINHA 1\nLINHA 2\x1Bm\n" ? "ok" : null, 10));
                }
                finally
                {
                    // Kill runs in finally so socat never outlives the test, even when an
                    // assertion fails.
                    socat.Kill();
                }
            }
        }

        [Fact]
        public void Imagem_nao_fiscal_em_raster()
        {
            string base64;
            // A 16x2 white image with black pixels only at (0,0) and (15,1).
            using (var imagem = new Image<Rgba32>(16, 2, new Rgba32(255, 255, 255)))
            {
                imagem[0, 0] = imagem[15, 1] = new Rgba32(0, 0, 0);
                // ToBase64String returns a data URI, and Split(',')[1] keeps only the Base64
                // payload the API expects.
                base64 = imagem.ToBase64String(SixLabors.ImageSharp.Formats.Png.PngFormat.Instance).Split(',')[1];
            }

            var documentos = Substitutos.Impressos("ErpImagem", () => Ok("api/impressao/naofiscal/imagem", new { Base64Image = base64, NomeImpressora = "ErpImagem" }));

            // ESC @, ESC = 1, GS v 0: 2 bytes a row, 2 rows; then the feed and the cut
            Assert.Equal(new byte[] { 0x1B, 0x40, 0x1B, 0x3D, 0x01, 0x1D, 0x76, 0x30, 0, 2, 0, 2, 0, 0x80, 0, 0, 0x01, 10, 10, 10, 10, 10, 0x1B, 0x6D }, Assert.Single(documentos));
        }

        // ÿ þ ý ü stand for LF " CR STX; #IMAGEM# (here at the start) asks for GK"*"; each logo is
        // downloaded and stored as LOGOn (GM), and its name.pcx in the text becomes LOGOn.
        [Fact]
        public void Termica_sem_logomarca_na_USB_e_com_logomarca_PCX_na_porta()
        {
            // With Usb "S" the output goes to the printer named by STUB_PRINTER_DEFAULT, or to
            // "Padrao" when the variable is unset.
            var padrao = Environment.GetEnvironmentVariable("STUB_PRINTER_DEFAULT");
            var semLogo = Substitutos.Impressos(string.IsNullOrEmpty(padrao) ? "Padrao" : padrao, () =>
                Ok("api/impressao/termica", new { Arquivo = "#IMAGEM#NÿA10,10,0,1,1,1,N,þTOTALþýÿüP1ÿ", Usb = "S", LinguagemImpressora = "EPL" }));
            // Traced: the leading #IMAGEM# becomes GK"*"\n, each ÿ becomes \n, the þ pair quotes
            // TOTAL, ý gives \r, and ü gives STX before P1.
            Assert.Equal("GK\"*\"\nN\nA10,10,0,1,1,1,N,\"TOTAL\"\r\n\x02P1\n", Substitutos.Latin(Assert.Single(semLogo)));

            // The 14 bytes are copied as they stand. Their count, 14, appears in the GM command
            // and the bytes themselves follow it unchanged.
            var pcx = new byte[] { 0x0A, 0x05, 0x01, 0x01, 0, 0, 0, 0, 0x0F, 0, 0x07, 0, 0xFF, 0x22 };
            File.WriteAllBytes(Path.Combine(substitutos.Servidor.PastaArquivos, "logo1.pcx"), pcx);
            var porta = Path.Combine(Path.GetTempPath(), "LPT-" + Guid.NewGuid().ToString("N"));

            // Usb "N" with Porta writes to that file path. Logo "logo1" is downloaded from
            // CaminhoVirtual + "logo1.pcx".
            Ok("api/impressao/termica", new { Arquivo = "NÿGG10,10,þlogo1.pcxþÿP1ÿ", Porta = porta, Usb = "N", Logomarcas = "logo1", CaminhoVirtual = substitutos.Servidor.Endereco + "arquivos/" });

            // The logo is stored first as "LOGO1" (upper case) followed by its length and raw
            // bytes. The text's reference to logo1.pcx in GG is replaced by "LOGO1".
            Assert.Equal("GM\"LOGO1\"14\n" + Substitutos.Latin(pcx) + "N\nN\nGG10,10,\"LOGO1\"\nP1\n", Substitutos.Latin(File.ReadAllBytes(porta)));
        }

        [Fact]
        public void Biometria_cadastro_captura_e_verificacao_no_CRM()
        {
            // STUB_BIOMETRIA_DEDO chooses the finger the reader returns. The enrolment for this
            // finger is stored on the server under client 7.
            Environment.SetEnvironmentVariable("STUB_BIOMETRIA_DEDO", "polegar direito de 7");
            var cadastro = JsonConvert.DeserializeObject<string>(Substitutos.Enviar("api/biometria/cadastro", "").Corpo);
            substitutos.Servidor.GuardarBiometria(7, cadastro);

            var captura = JsonConvert.DeserializeObject<string>(Substitutos.Enviar("api/biometria/captura", "").Corpo);
            // A capture of a different finger, which must then fail verification against client 7.
            Environment.SetEnvironmentVariable("STUB_BIOMETRIA_DEDO", "indicador de outro");
            var outra = JsonConvert.DeserializeObject<string>(Substitutos.Enviar("api/biometria/captura", "").Corpo);
            // Cleared so later tests see the reader's default again.
            Environment.SetEnvironmentVariable("STUB_BIOMETRIA_DEDO", null);

            Assert.StartsWith("FIR", cadastro);
            // UrlCrm is sent without a trailing slash. The matching capture verifies "true", and
            // the other finger gets "false" with status 200.
            Ok("api/biometria/verificacao", new { Biometria = captura, IdCliente = 7, Token = "token-crm", UrlCrm = substitutos.Servidor.Endereco.TrimEnd('/') });
            Ok("api/biometria/verificacao", new { Biometria = outra, IdCliente = 7, Token = "token-crm", UrlCrm = substitutos.Servidor.Endereco.TrimEnd('/') }, "false");
        }

        [Fact]
        public void Comprovante_TEF_na_impressora()
        {
            var documentos = Substitutos.Impressos("ErpComprovante", () => Ok("api/tef/comprovante", new
            {
                NomeImpressora = "ErpComprovante",
                Nsu = "999",
                TextoComprovante = "REDE CARTOES\nNSU D-TEF: 123456\nVALOR: 10,00",
                Empresa = new { Nome = "LOJA TESTE", EnderecoCompleto = "RUA A, 1", DocumentoCompleto = "CNPJ 11.222.333/0001-81" }
            }));

            // Code page 850, as the receipt printers read it: "NÃO É" is 4E C7 4F 20 90.
            var texto = Encoding.GetEncoding(850).GetString(Assert.Single(documentos));
            // The header, the fixed title and the NSU line all reach the printer, each title and
            // receipt line ending in LF.
            Assert.Contains("LOJA TESTE", texto);
            Assert.Contains("NÃO É DOCUMENTO FISCAL\n", texto);
            Assert.Contains("NSU D-TEF: 123456\n", texto);
            // Each document ends with ESC @ and the cut ESC m.
            Assert.EndsWith("\x1B@\x1Bm", texto);
        }

        [Theory]
        [InlineData("api/impressao/cheque", "{\"porta\":\"COM1\",\"banco\":\"1\",\"id_tipo_impressora\":2}", 500, "O banco 1 não é válido.")]
        [InlineData("api/impressao/cheque", "{\"porta\":\"COM1\",\"banco\":\"341\",\"id_tipo_impressora\":1}", 500, null)]
        [InlineData("api/impressao/naofiscal", "não é JSON", 500, null)]
        [InlineData("api/impressao/desconhecida", "{}", 404, "Requisição desconhecida: api/impressao/desconhecida")]
        public void Erro_volta_como_ResultErroApiViewModel(string rota, string json, int status, string mensagem)
        {
            // A bad bank code, an id_tipo_impressora of 1 and a non-JSON body each give 500, and
            // an unknown route gives 404 naming the route. In every case the body is JSON with a
            // non-empty Mensagem.
            var resposta = Substitutos.Enviar(rota, json);

            Assert.Equal(status, resposta.Status);
            var erro = JObject.Parse(resposta.Corpo);
            Assert.False(string.IsNullOrEmpty((string)erro["Mensagem"]));
            if (mensagem != null)
                Assert.Equal(mensagem, (string)erro["Mensagem"]);
        }

        [Theory]
        [InlineData("S", true)]
        [InlineData("N", false)]
        [InlineData(null, false)]
        public void Conversao_das_flags_e_das_portas(string flag, bool valor)
        {
            // "S" maps to true, while "N" and null both map to false, for all three flags. Porta,
            // printer and page height are copied unchanged.
            var naoFiscal = ConversorRequisicoesErp.Converter(new ImpressaoNaoFiscalErpViewModel { epson_plus = flag, textOnly = flag, linha_a_linha = flag, porta = "COM2", printer = "EPSON", page_height = 66 });
            Assert.Equal(new[] { valor, valor, valor }, new[] { naoFiscal.ImpressaoEpsonPlus, naoFiscal.ImprimeSomenteTexto, naoFiscal.ImprimeLinhaALinha });
            Assert.Equal(("COM2", "EPSON", 66), (naoFiscal.PortaImpressora, naoFiscal.NomeImpressora, naoFiscal.AlturaPagina));

            // The Usb flag is inverted into ImprimeNaPorta. "logo1; logo2" is split on ';' and
            // trimmed, an empty UrlBlobLogomarcas becomes null, and CaminhoVirtual becomes
            // PrefixoUrlLogomarca.
            var termica = ConversorRequisicoesErp.Converter(new ImpressaoTermicaErpViewModel { Usb = flag, Porta = "COM3", Logomarcas = "logo1; logo2", UrlBlobLogomarcas = "", CaminhoVirtual = "http://blob/" });
            Assert.Equal(!valor, termica.ImprimeNaPorta);
            Assert.Equal(new[] { "logo1", "logo2" }, termica.Logomarcas);
            Assert.Null(termica.UrlBlobLogomarcas);
            Assert.Equal(("COM3", "http://blob/"), (termica.PortaImpressora, termica.PrefixoUrlLogomarca));

            // id_tipo_impressora 2 selects the same cheque model the first test prints on.
            var cheque = ConversorRequisicoesErp.Converter(new ImpressaoTextoEmChequeErpViewModel { porta = "COM4", texto = "X", id_tipo_impressora = 2 });
            Assert.Equal(("COM4", ModeloImpressoraCheque.BematechDP20), (cheque.PortaImpressora, cheque.ModeloImpressora));
        }
    }
}

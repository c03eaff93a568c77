/*
 * Builds output for non-fiscal printers and sends it through ImpressaoEmPortaService. Text jobs go
 * through RetornarConteudoParaImpressao, which adds control sequences and expands the tags. They
 * are then sent line by line to a COM port, or turned into one byte block by BytesHelper for a
 * named USB printer. Image jobs decode a Base64 image and render it with the ESCPOS_NET Epson
 * emitter. A line feed and a cut can be appended before the result goes to the USB printer.
 */
using ESCPOS_NET.Emitters;
using ESCPOS_NET.Utilities;
using BELSAZO.Scarf.Helpers;
using BELSAZO.Scarf.Infrastructure;
using BELSAZO.Scarf.Infrastructure.Logging;
using BELSAZO.Scarf.ViewModels;
using BELSAZO.Scarf.ViewModels.Erp;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Text;

namespace BELSAZO.Scarf.Application
{
    public class ImpressaoNaoFiscalService
    {
        public bool Imprimir(ImpressaoNaoFiscalViewModel impressao)
        {
            SpeedTracer.Trace("Dados para impressão Não Fiscal após conversão: {0}", JsonConvert.SerializeObject(impressao));
            string conteudoParaImpressao = RetornarConteudoParaImpressao(impressao);
            var bytesHelper = new BytesHelper();

            SpeedTracer.Trace("Conteúdo para impressão após tratamento do texto:  {0}", conteudoParaImpressao);

            // Line mode splits on "\n" and drops empty entries, so the blank lines made by
            // consecutive <ENTER/> tags are not sent. This path always reports true.
            if (impressao.ImprimeLinhaALinha)
            {
                ImpressaoEmPortaService.ImprimirViaPortaCOM(conteudoParaImpressao.Split(new string[] { "\n" }, StringSplitOptions.RemoveEmptyEntries), impressao.PortaImpressora);
                return true;
            }

            return ImpressaoEmPortaService.ImprimirViaPortaUSB(bytesHelper.RetornarBytes(conteudoParaImpressao), impressao.NomeImpressora);
        }


        public bool ImprimirImagem(ImpressaoNaoFiscalImagemViewModel impressao)
        {
            var epson = new EPSON();
            var header = epson.Initialize();
            var enable = epson.Enable();
            var image = Convert.FromBase64String(impressao.Base64Image);
            var printImage = epson.PrintImage(image, true, true, -1, 1);

            // ByteSplicer joins the parts in list order, so the initialize and enable bytes come
            // before the image and the optional feed and cut come after it.
            var listaBytes = new List<byte[]>() { header, enable, printImage };

            if (impressao.FinalizarImpressao)
            {
                listaBytes.Add(AvancoLinha());
                listaBytes.Add(CortarPapel());
            }

            var bytesCombinados = ByteSplicer.Combine(listaBytes.ToArray());

            return ImpressaoEmPortaService.ImprimirViaPortaUSB(bytesCombinados, impressao.NomeImpressora);
        }

        private byte[] CortarPapel()
        {
            // These are the same two bytes as cutPrint in RetornarConteudoParaImpressao.
            return Encoding.ASCII.GetBytes("\x1Bm");
        }

        private byte[] AvancoLinha()
        {
            // 0.05 / 2.54 * 203 is about 3.996, which Convert.ToInt32 rounds to 4. The result is
            // one newline plus four more, five bytes in all.
            var dpi = 203;
            var milimetro = 0.05 / 2.54;
            var linhasParaRetorno = Convert.ToInt32(milimetro * dpi);
            var avancoLinha = '\n';
            return Encoding.ASCII.GetBytes($"{avancoLinha}{new string(avancoLinha, linhasParaRetorno)}");
        }

        private string RetornarConteudoParaImpressao(ImpressaoNaoFiscalViewModel impressao)
        {
            //Caracteres de controle.
            string paginaNova = "\f";
            string alturaPagina;
            string ativarModoCondensado;

            string cancelarModoCondensado;
            string spacer18 = '\x1B' + "0"; //espaçamento de 3,5mm
            string spacer16 = '\x1B' + "2" + " "; //espaçamento de 4,5mm
            string MarginLeftPrinter = '\x1B' + "x" + '\0';
            string putEnter = '\n'.ToString();

            string startPrint = '\x1B' + "@";
            string cutPrint = '\x1B' + "m";

            string conteudoParaImpressao = impressao.Conteudo;

            // In Epson plus mode the condensed switch is wrapped in ESC-prefixed sequences and the
            // left-margin command. Otherwise bare single control characters are used.
            if (impressao.ImpressaoEpsonPlus)
            {
                ativarModoCondensado = '\x1B' + '\x000F'.ToString() + MarginLeftPrinter;
                cancelarModoCondensado = MarginLeftPrinter + '\x1B' + '\x12';
            }
            else
            {
                ativarModoCondensado = '\x000F'.ToString();
                cancelarModoCondensado = '\x0012'.ToString();
            }

            // The height is packed as one character whose code equals AlturaPagina, placed after
            // ESC C; for example, 66 becomes the character with code 66.
            alturaPagina = '\x001B' + "C" + (char)impressao.AlturaPagina;

            //Formatações para impressão não gráfica.
            if (!impressao.ImprimeSomenteTexto)
                conteudoParaImpressao = alturaPagina + ativarModoCondensado + conteudoParaImpressao + cancelarModoCondensado;

            //Caracteres de controle.
            conteudoParaImpressao = conteudoParaImpressao.Replace("<SPACER_18/>", spacer18);
            // Each tag is replaced everywhere it occurs, and tags not in this list stay in the
            // output as literal text.
            conteudoParaImpressao = conteudoParaImpressao.Replace("<SPACER_16/>", spacer16);
            conteudoParaImpressao = conteudoParaImpressao.Replace("<EJECT/>", paginaNova);
            conteudoParaImpressao = conteudoParaImpressao.Replace("<ENTER/>", putEnter);

            // Text-only jobs skip the height and condensed-mode wrapping above and this startPrint
            // suffix, but cutPrint is appended in both cases.
            if (!impressao.ImprimeSomenteTexto)
                conteudoParaImpressao += startPrint;

            conteudoParaImpressao += cutPrint;

            return conteudoParaImpressao;
        }
    }
}

using BELSAZO.Scarf.Domain.Cheque;
using System;
using System.Linq;

namespace BELSAZO.Scarf.ViewModels.Erp
{
    /// <summary>
    /// Turns the ERP's requests as received (lower-case names, flags as strings, lists in one
    /// string) into the typed view models the services take.
    /// </summary>
    public static class ConversorRequisicoesErp
    {
        public static ImpressaoChequeViewModel Converter(ImpressaoChequeErpViewModel requisicao)
        {
            return new ImpressaoChequeViewModel()
            {
                Banco = requisicao.banco,
                Valor = requisicao.valor,
                Favorecido = requisicao.favorecido,
                Cidade = requisicao.cidade,
                Data = requisicao.data,
                PortaImpressora = requisicao.porta,
                ModeloImpressora = (ModeloImpressoraCheque)requisicao.id_tipo_impressora
            };
        }

        public static ImpressaoTextoEmChequeViewModel Converter(ImpressaoTextoEmChequeErpViewModel requisicao)
        {
            return new ImpressaoTextoEmChequeViewModel()
            {
                PortaImpressora = requisicao.porta,
                Conteudo = requisicao.texto,
                ModeloImpressora = (ModeloImpressoraCheque)requisicao.id_tipo_impressora
            };
        }

        public static ImpressaoNaoFiscalViewModel Converter(ImpressaoNaoFiscalErpViewModel requisicao)
        {
            return new ImpressaoNaoFiscalViewModel()
            {
                Conteudo = requisicao.conteudo,
                NomeImpressora = requisicao.printer,
                ImpressaoEpsonPlus = Sim(requisicao.epson_plus),
                ImprimeSomenteTexto = Sim(requisicao.textOnly),
                ImprimeLinhaALinha = Sim(requisicao.linha_a_linha),
                AlturaPagina = requisicao.page_height,
                PortaImpressora = requisicao.porta
            };
        }

        /// <summary>
        /// Usb set sends the job to the USB (default) printer; otherwise it goes to Porta. Logos and
        /// their addresses arrive separated by commas or semicolons.
        /// </summary>
        public static ImpressaoTermicaViewModel Converter(ImpressaoTermicaErpViewModel requisicao)
        {
            return new ImpressaoTermicaViewModel()
            {
                ImprimeNaPorta = !Sim(requisicao.Usb),
                PortaImpressora = requisicao.Porta,
                Conteudo = requisicao.Arquivo,
                Logomarcas = Lista(requisicao.Logomarcas),
                UrlBlobLogomarcas = Lista(requisicao.UrlBlobLogomarcas),
                PrefixoUrlLogomarca = requisicao.CaminhoVirtual
            };
        }

        /// <summary>
        /// "true", "1", "S" and "Sim" (any case) are set; anything else, null included, is not.
        /// </summary>
        public static bool Sim(string flag)
        {
            return flag != null && new[] { "true", "1", "s", "sim" }.Contains(flag.Trim().ToLowerInvariant());
        }

        private static string[] Lista(string valores)
        {
            if (string.IsNullOrWhiteSpace(valores))
                return null;

            return valores.Split(new[] { ',', ';' }, StringSplitOptions.RemoveEmptyEntries).Select(v => v.Trim()).ToArray();
        }
    }
}

/*
 * Prints a text string on the Windows default printer through WPF. The text is one unpadded
 * Courier New paragraph, size 11, in a FlowDocument 310 device-independent units wide.
 * PrintDocument sends it without showing the dialog, under the job name passed as its second
 * argument.
 */
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Documents;
using System.Windows.Media;

using System.Windows;
namespace BELSAZO.Scarf.Application
{
    public class ImpressoraPadraoWindowsService
    {
        public void Imprimir(string texto)
        {
            FlowDocument doc = new FlowDocument();
            doc.PageWidth = 310;
            Paragraph paragrafo = new Paragraph();

            paragrafo.Padding = new Thickness(0);
            paragrafo.Margin = new Thickness(0);

            paragrafo.Inlines.Add(new Run(texto));

            paragrafo.FontFamily = new FontFamily("Courier New");
            paragrafo.FontSize = 11;

            doc.Blocks.Add(paragrafo);
            PrintDialog dialogoImpressao = new PrintDialog();
            dialogoImpressao.PrintDocument(((IDocumentPaginatorSource)doc).DocumentPaginator, "Fendatra");
        }
    }
}

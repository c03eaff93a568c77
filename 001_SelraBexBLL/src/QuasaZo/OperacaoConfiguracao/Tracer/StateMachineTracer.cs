/*
 * Writes each message as a self-contained one-cell HTML table through System.Diagnostics.Trace and
 * then flushes, adding a StateMachineLog.html file listener on first use.
 */
using System.Diagnostics;

namespace SelraBex.BLL.QuasaZo.OperacaoConfiguracao.Tracer
{
    /// <summary>
    /// Registra informações na saída de depuração de arquivo
    /// </summary>
    internal static class StateMachineTracer
    {
        static StateMachineTracer()
        {
            // The listener joins the shared Trace.Listeners, so SpeedTracer output also reaches
            // this file once both classes are loaded.
            System.Diagnostics.Trace.Listeners.Add(new TextWriterTraceListener("StateMachineLog.html"));
        }

        public static void Trace(string info)
        {
            Writeline("<table>");
            Writeline("<tr><td>");
            Writeline(" - " + info);
            Writeline("<br />");
            Writeline("</td></tr>");
            Writeline("</table>");
            Flush();
        }

        private static void Writeline(string html)
        {
            System.Diagnostics.Trace.WriteLine(html);
        }

        private static void Flush()
        {
            System.Diagnostics.Trace.Flush();
        }
    }
}

/*
 * Writes timestamped trace entries as HTML fragments through System.Diagnostics.Trace, adding a
 * StackLog.html file listener the first time the class is used. Level1 opens a table, Level2 adds
 * an indented row, and Level3 adds a doubly indented row and closes the table, so calls must come
 * in that order to produce well-formed markup.
 */
using System;
using System.Diagnostics;

namespace SelraBex.BLL.QuasaZo.OperacaoConfiguracao.Tracer
{
    /// <summary>
    /// Registra informações na saída de depuração de arquivo
    /// </summary>
    internal static class SpeedTracer
    {
        static SpeedTracer()
        {
            // Trace.Listeners is one process-wide collection, so once StateMachineTracer has added
            // its listener too, each tracer's lines reach both files; the relative file name
            // resolves against the current working directory.
            System.Diagnostics.Trace.Listeners.Add(new TextWriterTraceListener("StackLog.html"));
        }

        public static void Trace(int level, string stack, string local, string info)
        {
            // A level matching none of the three EnumTracer constants writes nothing, yet the
            // listeners are still flushed.
            switch (level)
            {
                case EnumTracer.Level1:
                    Writeline("<table>");
                    Writeline("<tr><td>");
                    Writeline("-> " + DateTime.Now.ToLocalTime().ToString() + " - " + local);
                    Writeline(" - " + info);
                    Writeline("<br />");
                    Writeline(" - STACK: " + stack);
                    Writeline("</td></tr>");
                    break;
                case EnumTracer.Level2:
                    Writeline("<tr><td class='Tab'></td><td>");
                    Writeline("-> " + DateTime.Now.ToLocalTime().ToString() + " - " + local);
                    Writeline(" - " + info);
                    Writeline("<br />");
                    Writeline(" - STACK: " + stack);
                    Writeline("</td></tr>");
                    break;
                case EnumTracer.Level3:
                    Writeline("<tr><td class='Tab'></td><td class='Tab'></td><td>");
                    Writeline("-> " + DateTime.Now.ToLocalTime().ToString() + " - " + local);
                    Writeline(" - " + info);
                    Writeline("<br />");
                    Writeline(" - STACK: " + stack);
                    Writeline("</td></tr>");
                    Writeline("</table>");
                    break;
            }

            Flush();
        }

        private static void Writeline(string html)
        {
            // Calls to Trace.WriteLine are compiled only when the TRACE symbol is defined.
            System.Diagnostics.Trace.WriteLine(html);
        }

        private static void Flush()
        {
            System.Diagnostics.Trace.Flush();
        }
    }
}

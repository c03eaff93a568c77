using System;
using System.IO;

namespace BELSAZO.Scarf.Infrastructure.Logging
{
    /// <summary>
    /// Trace log of the services: one line per call, in one file per day (yyyy-MM-dd.log) under
    /// TraceFolder, the folder the main window's "view logs" opens.
    /// </summary>
    public static class SpeedTracer
    {
        private static readonly object bloqueio = new object();

        public static string TraceFolder { get; set; } = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Logs");

        public static void Trace(string mensagem)
        {
            try
            {
                lock (bloqueio)
                {
                    Directory.CreateDirectory(TraceFolder);
                    var arquivo = Path.Combine(TraceFolder, DateTime.Now.ToString("yyyy-MM-dd") + ".log");
                    File.AppendAllText(arquivo, DateTime.Now.ToString("HH:mm:ss.fff") + " | " + mensagem + Environment.NewLine);
                }
            }
            catch
            {
                // Uma falha do log não interrompe o serviço que o chamou.
            }
        }

        public static void Trace(string formato, params object[] argumentos)
        {
            Trace(argumentos == null || argumentos.Length == 0 ? formato : string.Format(formato, argumentos));
        }
    }
}

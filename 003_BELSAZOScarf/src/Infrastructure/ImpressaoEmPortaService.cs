/*
 * Sends ready print data to a device by one of three routes: a serial port through SerialPort, a
 * printer queue through the Windows spooler API, or a port name or share path written as a file.
 * The spooler route opens a printer handle, starts a level-1 RAW document with one page, writes
 * the whole buffer in a single WritePrinter call, and ends the page and the document before
 * closing the handle. The default-printer overload only resolves a printer name and then
 * delegates. Spooler failures come back as false, while the serial and file routes let exceptions
 * reach the caller.
 */
using BELSAZO.Scarf.Infrastructure.Logging;
using Microsoft.Win32.SafeHandles;
using System;
using System.IO;
using System.IO.Ports;
using System.Runtime.InteropServices;
using System.Text;

namespace BELSAZO.Scarf.Infrastructure
{
    /// <summary>
    /// Raw output of the printing services: to a serial port, to a printer queue through the
    /// spooler (RAW data type, bytes untouched), or to another port or share (LPT1,
    /// \\host\printer).
    /// </summary>
    public static class ImpressaoEmPortaService
    {
        /// <summary>
        /// Managed form of the Win32 DOC_INFO_1 structure, holding the document name, output file
        /// and data type as Unicode string pointers in that order; leaving ArquivoSaida null keeps
        /// the job on the printer.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
        private class DocInfo
        {
            public string NomeDocumento;
            public string ArquivoSaida;
            public string TipoDados;
        }

        [DllImport("winspool.drv", EntryPoint = "OpenPrinterW", CharSet = CharSet.Unicode, SetLastError = true)]
        private static extern bool OpenPrinter(string nomeImpressora, out IntPtr impressora, IntPtr padroes);

        [DllImport("winspool.drv", EntryPoint = "StartDocPrinterW", CharSet = CharSet.Unicode, SetLastError = true)]
        private static extern int StartDocPrinter(IntPtr impressora, int nivel, [In] DocInfo documento);

        [DllImport("winspool.drv", SetLastError = true)]
        private static extern bool StartPagePrinter(IntPtr impressora);

        [DllImport("winspool.drv", SetLastError = true)]
        private static extern bool WritePrinter(IntPtr impressora, byte[] dados, int quantidade, out int escritos);

        [DllImport("winspool.drv", SetLastError = true)]
        private static extern bool EndPagePrinter(IntPtr impressora);

        [DllImport("winspool.drv", SetLastError = true)]
        private static extern bool EndDocPrinter(IntPtr impressora);

        [DllImport("winspool.drv", SetLastError = true)]
        private static extern bool ClosePrinter(IntPtr impressora);

        [DllImport("winspool.drv", EntryPoint = "GetDefaultPrinterW", CharSet = CharSet.Unicode, SetLastError = true)]
        private static extern bool GetDefaultPrinter(StringBuilder nome, ref int tamanho);

        [DllImport("kernel32.dll", EntryPoint = "CreateFileW", CharSet = CharSet.Unicode, SetLastError = true)]
        private static extern SafeFileHandle CreateFile(string nome, uint acesso, uint compartilhamento, IntPtr seguranca, uint criacao, uint atributos, IntPtr modelo);

        /// <summary>
        /// Each line ends with the port's NewLine, a single LF, and is encoded in code page 850 as
        /// set in AbrirPortaSerial; the port closes even if a write throws.
        /// </summary>
        public static void ImprimirViaPortaCOM(string[] linhas, string porta)
        {
            using (var serial = AbrirPortaSerial(porta))
            {
                foreach (var linha in linhas)
                    serial.WriteLine(linha);
            }
        }

        public static void ImprimirViaPortaCOM(byte[] dados, string porta)
        {
            using (var serial = AbrirPortaSerial(porta))
                serial.Write(dados, 0, dados.Length);
        }

        /// <summary>
        /// Sends the bytes as one RAW document to the named printer; false when the printer does
        /// not exist or the spooler refuses the document.
        /// </summary>
        public static bool ImprimirViaPortaUSB(byte[] dados, string nomeImpressora)
        {
            IntPtr impressora;

            if (!OpenPrinter(nomeImpressora, out impressora, IntPtr.Zero))
            {
                SpeedTracer.Trace("Impressora não encontrada: {0}", nomeImpressora);
                return false;
            }

            try
            {
                // Level 1 matches DocInfo, and RAW makes the spooler pass the bytes on without
                // rendering them. A zero job id returns false without a trace, and the finally
                // block still closes the handle.
                if (StartDocPrinter(impressora, 1, new DocInfo { NomeDocumento = "BELSAZO Scarf", TipoDados = "RAW" }) == 0)
                    return false;

                var escritos = 0;
                // A page must start, the write must succeed and every byte must be taken; for 100
                // bytes with escritos at 96, the result is false.
                var enviado = StartPagePrinter(impressora) && WritePrinter(impressora, dados, dados.Length, out escritos) && escritos == dados.Length;
                // Both calls run whatever enviado is, so the opened document is ended before the
                // handle closes.
                EndPagePrinter(impressora);
                EndDocPrinter(impressora);

                if (!enviado)
                    SpeedTracer.Trace("Falha ao enviar {0} bytes para a impressora {1}.", dados.Length, nomeImpressora);

                return enviado;
            }
            finally
            {
                ClosePrinter(impressora);
            }
        }

        /// <summary>
        /// To the default printer of this machine.
        /// </summary>
        public static bool ImprimirViaPortaUSB(byte[] dados)
        {
            // Buffer capacity in characters for the default printer name; GetDefaultPrinter
            // updates it through ref.
            var tamanho = 256;
            var nome = new StringBuilder(tamanho);

            if (!GetDefaultPrinter(nome, ref tamanho))
            {
                SpeedTracer.Trace("Nenhuma impressora padrão definida.");
                return false;
            }

            return ImprimirViaPortaUSB(dados, nome.ToString());
        }

        /// <summary>
        /// To a parallel port or a shared printer path, written as a file.
        /// </summary>
        public static void Imprimir(byte[] dados, string porta)
        {
            using (var saida = AbrirPorta(porta))
                saida.Write(dados, 0, dados.Length);
        }

        private static SerialPort AbrirPortaSerial(string porta)
        {
            // Baud rate and framing stay at the SerialPort defaults, and Open throws if the port
            // is missing or in use.
            var serial = new SerialPort(porta.Trim()) { Encoding = Encoding.GetEncoding(850), NewLine = "\n" };
            serial.Open();
            return serial;
        }

        /// <summary>
        /// Windows opens devices such as LPT1 only through CreateFile; elsewhere the port is a path.
        /// </summary>
        private static Stream AbrirPorta(string porta)
        {
            // Off Windows NT the port is an ordinary path, opened for appending and created if
            // absent.
            if (Environment.OSVersion.Platform != PlatformID.Win32NT)
                return new FileStream(porta, FileMode.Append, FileAccess.Write);

            const uint GENERIC_WRITE = 0x40000000, OPEN_EXISTING = 3;
            // Share mode 0 asks for exclusive access, and OPEN_EXISTING makes CreateFile fail
            // instead of creating a file when the device or share is absent.
            var handle = CreateFile(porta, GENERIC_WRITE, 0, IntPtr.Zero, OPEN_EXISTING, 0, IntPtr.Zero);

            if (handle.IsInvalid)
                throw new IOException("Não foi possível abrir a porta " + porta + ".", Marshal.GetHRForLastWin32Error());

            // The FileStream owns the handle, so disposing it in Imprimir closes the device.
            return new FileStream(handle, FileAccess.Write);
        }
    }
}

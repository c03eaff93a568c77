// Stand-in for the fingerprint reader's COM library (NBioBSPCOMLib: NBioBSP, IExtraction,
// IIndexSearch; no COM here). The reader is a device: the finger on it is the text in the
// environment variable STUB_BIOMETRIA_DEDO, and with that variable unset no reader is connected.
// Enrol and capture give the template text "FIR1:" + Base64(SHA-256 of that finger); the index
// search decodes the templates and compares them.
using System;
using System.Collections.Generic;
using System.Security.Cryptography;
using System.Text;

namespace NBioBSPCOMLib
{
    public interface IExtraction
    {
        string TextEncodeFIR { get; }
        void Enroll(object payload);
        void Capture(int purpose);
    }

    public interface IIndexSearch
    {
        int ErrorCode { get; }
        void AddFIR(string textFIR, int userID);
        void IdentifyUser(string textFIR, int securityLevel);
    }

    public class NBioBSP
    {
        internal const int SEM_ERRO = 0;
        internal const int ERRO_DISPOSITIVO_NAO_ENCONTRADO = 0x101;
        internal const int ERRO_DISPOSITIVO_NAO_ABERTO = 0x102;
        internal const int ERRO_FIR_INVALIDO = 0x201;
        internal const int ERRO_USUARIO_NAO_IDENTIFICADO = 0x601;

        public NBioBSP()
        {
            var leitor = new Leitor(this);
            Device = leitor;
            Extraction = new Extracao(this, leitor);
            IndexSearch = new BuscaIndexada(this);
        }

        public object Device { get; }
        public object Extraction { get; }
        public object IndexSearch { get; }

        /// <summary>Code of the last operation of any of the objects.</summary>
        public int ErrorCode { get; internal set; }

        internal static string CodificarFIR(string dedo)
        {
            using (var sha = SHA256.Create())
                return "FIR1:" + Convert.ToBase64String(sha.ComputeHash(Encoding.UTF8.GetBytes(dedo.Trim())));
        }

        internal static byte[] DecodificarFIR(string fir)
        {
            try
            {
                var dados = fir != null && fir.StartsWith("FIR1:") ? Convert.FromBase64String(fir.Substring(5)) : null;
                return dados != null && dados.Length == 32 ? dados : null;
            }
            catch (FormatException)
            {
                return null;
            }
        }
    }

    internal class Leitor : IDevice
    {
        private readonly NBioBSP bsp;
        private int erro;

        public Leitor(NBioBSP bsp) { this.bsp = bsp; }

        public string Dedo { get; private set; }

        public int ErrorCode => erro;

        /// <summary>
        /// nDeviceID is ignored: any id opens the same simulated reader.
        /// </summary>
        public void Open(int nDeviceID)
        {
            Dedo = Environment.GetEnvironmentVariable("STUB_BIOMETRIA_DEDO");
            erro = bsp.ErrorCode = string.IsNullOrEmpty(Dedo) ? NBioBSP.ERRO_DISPOSITIVO_NAO_ENCONTRADO : NBioBSP.SEM_ERRO;
        }

        public void Close(int nDeviceID)
        {
            Dedo = null;
            erro = bsp.ErrorCode = NBioBSP.SEM_ERRO;
        }
    }

    internal class Extracao : IExtraction
    {
        private readonly NBioBSP bsp;
        private readonly Leitor leitor;

        public Extracao(NBioBSP bsp, Leitor leitor) { this.bsp = bsp; this.leitor = leitor; }

        public string TextEncodeFIR { get; private set; }

        public void Enroll(object payload) => Ler();

        public void Capture(int purpose) => Ler();

        private void Ler()
        {
            TextEncodeFIR = string.IsNullOrEmpty(leitor.Dedo) ? null : NBioBSP.CodificarFIR(leitor.Dedo);
            bsp.ErrorCode = TextEncodeFIR == null ? NBioBSP.ERRO_DISPOSITIVO_NAO_ABERTO : NBioBSP.SEM_ERRO;
        }
    }

    /// <summary>
    /// In-memory index of templates by user id. A match is an equal feature set at any
    /// security level.
    /// </summary>
    internal class BuscaIndexada : IIndexSearch
    {
        private readonly NBioBSP bsp;
        private readonly List<KeyValuePair<int, byte[]>> indice = new List<KeyValuePair<int, byte[]>>();

        public BuscaIndexada(NBioBSP bsp) { this.bsp = bsp; }

        public int ErrorCode { get; private set; }

        public void AddFIR(string textFIR, int userID)
        {
            var dados = NBioBSP.DecodificarFIR(textFIR);
            if (dados != null)
                indice.Add(new KeyValuePair<int, byte[]>(userID, dados));
            ErrorCode = bsp.ErrorCode = dados == null ? NBioBSP.ERRO_FIR_INVALIDO : NBioBSP.SEM_ERRO;
        }

        /// <summary>
        /// securityLevel is ignored. Only byte-identical templates match, with no similarity score
        /// as a real matcher would compute.
        /// </summary>
        public void IdentifyUser(string textFIR, int securityLevel)
        {
            var dados = NBioBSP.DecodificarFIR(textFIR);
            ErrorCode = NBioBSP.ERRO_USUARIO_NAO_IDENTIFICADO;
            if (dados == null)
                ErrorCode = NBioBSP.ERRO_FIR_INVALIDO;
            else
                foreach (var item in indice)
                    if (StructuralEquals(item.Value, dados))
                    {
                        ErrorCode = NBioBSP.SEM_ERRO;
                        break;
                    }
            bsp.ErrorCode = ErrorCode;
        }

        private static bool StructuralEquals(byte[] a, byte[] b)
        {
            return ((System.Collections.IStructuralEquatable)a).Equals(b, EqualityComparer<byte>.Default);
        }
    }
}

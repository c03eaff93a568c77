using System.Runtime.InteropServices;

namespace SelraBex.BLL.Extension
{
    /// <summary>
    /// Classe de Helper do controle de pontos flutuantes
    /// </summary>
    public static class ControlFP
    {
        /// <summary>
        /// Reset do controle de ponto flutuante
        /// </summary>
        [DllImport("msvcr110.dll", EntryPoint = "_fpreset", CallingConvention = CallingConvention.Cdecl)]
        private static extern int _fpreset();

        /// <summary>
        /// Realiza o reset dos pontos controles de ponto flutuantes do C da DLL compartilhada com o .NET
        /// </summary>
        public static void FPReset()
        {
            // Any failure, such as the native library not being found, is swallowed. Callers can
            // therefore always call this without handling errors.
            try
            {
                // Resets the floating-point state of the C runtime in msvcr110.dll.
                _fpreset();
            }
            catch { }
        }
    }
}

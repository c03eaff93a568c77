/*
 * Loads DPOSDRV.dll and ColetaPinpad.dll once, in the static constructor. The runtime runs that
 * constructor before the first call to either lookup method. The two module handles are kept in
 * static fields. Each lookup method finds an exported function by name in one module and wraps its
 * address as a delegate of the caller's type. The delegate comes back as object for the caller to
 * cast. When wrapping throws, for example on the zero address returned for a name that is not
 * exported, the method returns null.
 */
using System;
using System.Runtime.InteropServices;

namespace SelraBex.BLL.QuasaZo.OperacaoConfiguracao.DPOSConfig
{
    /// <summary>
    /// Módulo reponsável por realizar o mapeamento do método para ser executado no DPOSDRV.dll da empresa TECBAN.
    /// </summary>
    class DPOSInitialize
    {
        private static class NativeMethods
        {
            [DllImport("kernel32", CharSet = CharSet.Auto)]
            public static extern IntPtr LoadLibrary(string pFilename);

            /// <summary>
            /// GetProcAddress takes ANSI export names only, so ExactSpelling stops the marshaler
            /// from searching for A or W suffixed variants.
            /// </summary>
            [DllImport("kernel32", CharSet = CharSet.Ansi, ExactSpelling = true, SetLastError = true)]
            public static extern IntPtr GetProcAddress(IntPtr pDll, string pFunction);
        }

        static DPOSInitialize()
        {
            _libraryReference = NativeMethods.LoadLibrary("DPOSDRV.dll");
            _libraryReferencePinPad = NativeMethods.LoadLibrary("ColetaPinpad.dll");
        }

        public static object GetDelegateFromDLL(string pMethod, Type pType)
        {
            try
            {
                var methodHandle = NativeMethods.GetProcAddress(_libraryReference, pMethod);
                return Marshal.GetDelegateForFunctionPointer(methodHandle, pType);
            }
            catch
            {
                return null;
            }
        }

        public static object GetDelegateFromDLLPinPad(string pMethod, Type pType)
        {
            try
            {
                var methodHandle = NativeMethods.GetProcAddress(_libraryReferencePinPad, pMethod);
                return Marshal.GetDelegateForFunctionPointer(methodHandle, pType);
            }
            catch
            {
                return null;
            }
        }

        private static IntPtr _libraryReference;

        private static IntPtr _libraryReferencePinPad;
    }
}

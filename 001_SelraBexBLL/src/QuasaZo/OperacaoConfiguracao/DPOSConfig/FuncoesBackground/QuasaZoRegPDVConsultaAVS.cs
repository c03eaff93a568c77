/*
 * Resolves RegPDVConsultaAVS from DPOSDRV.dll at construction and gives it a managed StdCall
 * callback. The native side can call that callback with seven writable text buffers. A GCHandle
 * keeps the callback delegate reachable while native code holds its address, and the finalizer
 * releases the handle.
 */
using System.Runtime.InteropServices;
using System.Text;

namespace SelraBex.BLL.QuasaZo.OperacaoConfiguracao.DPOSConfig.FuncoesBackground
{
    /// <summary>
    /// Módulo reponsável pela administração do método RegPDVConsultaAVS utilizado para ler informações do cliente no cadastro.
    /// </summary>
    class QuasaZoRegPDVConsultaAVS
    {
        [UnmanagedFunctionPointer(CallingConvention.StdCall)]
        public delegate void RegPDVConsultaAVS(
            pCallBackConsultaAVS consultaAVS);

        [UnmanagedFunctionPointer(CallingConvention.StdCall)]
        public delegate int pCallBackConsultaAVS(
            StringBuilder cEndereco, StringBuilder cNumero,
            StringBuilder cApto, StringBuilder cBloco, StringBuilder cCEP,
            StringBuilder cBairro, StringBuilder cCPF);

        private event pCallBackConsultaAVS OnConsultaAVS;

        GCHandle gcHandleConsultaAVS;

        public QuasaZoRegPDVConsultaAVS()
        {
            RegPDVConsultaAVS RegPDVConsultaAVS = (RegPDVConsultaAVS)DPOSInitialize.GetDelegateFromDLL("RegPDVConsultaAVS", typeof(RegPDVConsultaAVS));
            OnConsultaAVS += TEFDll_OnConsultaAVS;
            // The handle is allocated before registration because the native library holds only a
            // raw function pointer, and that pointer does not keep the delegate alive.
            gcHandleConsultaAVS = GCHandle.Alloc(OnConsultaAVS);
            RegPDVConsultaAVS(gcHandleConsultaAVS.Target as pCallBackConsultaAVS);
        }

        private int TEFDll_OnConsultaAVS(StringBuilder cEndereco, StringBuilder cNumero, StringBuilder cApto, StringBuilder cBloco, StringBuilder cCEP, StringBuilder cBairro, StringBuilder cCPF)
        {
            // Returns 0 and writes nothing into any of the buffers.
            return 0;
        }

        ~QuasaZoRegPDVConsultaAVS()
        {
            if (gcHandleConsultaAVS.IsAllocated)
                gcHandleConsultaAVS.Free();
        }
    }
}

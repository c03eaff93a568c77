/*
 * Registers a StdCall callback with RegPDVDisplayErro in DPOSDRV.dll and turns each message it
 * receives into a managed Changed event. The native text arrives in a StringBuilder and is copied
 * to the public Message field. Changed is then raised with this object as sender, so handlers read
 * Message during the event. A GCHandle keeps the callback delegate reachable for the native side
 * until the finalizer frees it.
 */
using System;
using System.Runtime.InteropServices;
using System.Text;

namespace SelraBex.BLL.QuasaZo.OperacaoConfiguracao.DPOSConfig.FuncoesBackground
{
    /// <summary>
    /// Módulo reponsável pela administração do método RegPDVDisplayErro utilizado para exibir um erro na saída do PINPAD.
    /// </summary>
    class QuasaZoRegPDVDisplayErro
    {
        [UnmanagedFunctionPointer(CallingConvention.StdCall)]
        public delegate void RegPDVDisplayErro(
            pCallBackDisplayErro displayErro);

        [UnmanagedFunctionPointer(CallingConvention.StdCall)]
        public delegate void pCallBackDisplayErro(StringBuilder Mensagem);

        private event pCallBackDisplayErro OnDisplayErro;

        GCHandle gcHandleDisplayErro;

        public event ChangedEventHandler Changed;

        public delegate void ChangedEventHandler(object sender, EventArgs e);

        public string Message;

        public QuasaZoRegPDVDisplayErro()
        {

            RegPDVDisplayErro RegPDVDisplayErro = (RegPDVDisplayErro)DPOSInitialize.GetDelegateFromDLL("RegPDVDisplayErro", typeof(RegPDVDisplayErro));
            OnDisplayErro += TEFDll_OnDisplayErro;
            gcHandleDisplayErro = GCHandle.Alloc(OnDisplayErro);
            RegPDVDisplayErro(gcHandleDisplayErro.Target as pCallBackDisplayErro);
        }

        private void TEFDll_OnDisplayErro(StringBuilder pMensagem)
        {
            QUASAZODisplayErro(pMensagem.ToString());
        }

        /// <summary>
        /// Can also be called from managed code to raise the same event; a null message changes
        /// nothing and raises nothing.
        /// </summary>
        public void QUASAZODisplayErro(string mensagem)
        {
            if (mensagem != null)
            {
                // Each call overwrites Message, so a handler that reads it later sees only the
                // latest text.
                this.Message = mensagem;

                OnReturn(EventArgs.Empty);
            }
        }

        protected virtual void OnReturn(EventArgs e)
        {
            if (Changed != null)
            {
                Changed(this, e);
            }
        }

        ~QuasaZoRegPDVDisplayErro()
        {
            if (gcHandleDisplayErro.IsAllocated)
                gcHandleDisplayErro.Free();
        }
    }
}

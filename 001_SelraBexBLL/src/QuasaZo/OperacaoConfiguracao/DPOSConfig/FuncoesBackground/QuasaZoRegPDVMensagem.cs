using System;
using System.Runtime.InteropServices;
using System.Text;

namespace SelraBex.BLL.QuasaZo.OperacaoConfiguracao.DPOSConfig.FuncoesBackground
{
    /// <summary>
    /// Registers a stdcall callback that receives a text message from the native module and raises
    /// Changed with it.
    /// </summary>
    internal class QuasaZoRegPDVMensagem
    {
        private GCHandle gcHandleMensagem;

        public string Message;

        [UnmanagedFunctionPointer(CallingConvention.StdCall)]
        public delegate void RegPDVMensagem(pCallBackMensagem mensagem);
        //Cria o ponteiro para o método que será chamado pela DLL
        [UnmanagedFunctionPointer(CallingConvention.StdCall)]
        public delegate void pCallBackMensagem(StringBuilder pMensagem);
        //Cria o evento que será monitorado pela aplicação e que chamará o método que tratará o retorno da DLL
        private event pCallBackMensagem OnMensagem;
      
        /// <summary>
        /// Construtor da classe que será responsável por gerar o ponteiro para o método que será chamado e
        /// realizar a chamada do método na DLL.
        /// </summary>
        public QuasaZoRegPDVMensagem()
        {
            // If the export name or signature does not match the native module, the module is left
            // with no message callback.
            RegPDVMensagem tefReg = (RegPDVMensagem)DPOSInitialize.GetDelegateFromDLL("RegPDVMensagem", typeof(RegPDVMensagem));

            //Associa o evento criado com o método que tratará o retorno da DLL          
            OnMensagem += TEFDll_OnMensagem;
            //Cria a referencia para as variáveis que serão trafegadas para e pela DLL
            gcHandleMensagem = GCHandle.Alloc(OnMensagem);
            //Realiza a chamada do método na DLL passando o ponteiro de função criado
            tefReg((pCallBackMensagem)gcHandleMensagem.Target);
        }

        /// <summary>
        /// Método que será chamado pela DLL para tratar a variável valor.
        /// </summary>
        private void TEFDll_OnMensagem(StringBuilder pMensagem)
        {
            // The module gets no return value, so subscribers cannot influence the flow from here.
            QUASAZOMensagem(pMensagem.ToString());
        }

        /// <summary>
        /// Mensagem que recebera o retorno da DLL.
        /// </summary>
        public void QUASAZOMensagem(string mensagem)
        {
            // Only non-null text updates Message and raises Changed. An empty string still does
            // both.
            if (mensagem != null)
            {
                Message = mensagem;
                OnReturn(EventArgs.Empty);
            }
        }

        //Cria o evento para identificar que a DLL retornou uma resposta.
        public event ChangedEventHandler Changed;
        //Delegata responsável por receber o retorno da DLL
        public delegate void ChangedEventHandler(object sender, EventArgs e);

        /// <summary>
        /// Método que servirá para monitorar o evento.
        /// </summary>
        /// <param name="e">Evento a ser monitorado.</param>
        protected virtual void OnReturn(EventArgs e)
        {
            // Handlers run on whatever thread the native module used for the callback.
            if (Changed != null)
            {
                Changed(this, e);
            }
        }

        /// <summary>
        /// Destrutor da classe que será responsável por liberar o espaço utilizado pelas variáveis.
        /// </summary>
        ~QuasaZoRegPDVMensagem()
        {
            // Freeing the handle lets the delegate be collected, so the module must stop using
            // this callback first.
            if (gcHandleMensagem.IsAllocated)
            {
                gcHandleMensagem.Free();
            }
        }
    }
}

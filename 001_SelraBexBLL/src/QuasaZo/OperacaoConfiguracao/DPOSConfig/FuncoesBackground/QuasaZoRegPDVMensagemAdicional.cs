using System;
using System.Runtime.InteropServices;
using System.Text;

namespace SelraBex.BLL.QuasaZo.OperacaoConfiguracao.DPOSConfig.FuncoesBackground
{
    /// <summary>
    /// Registers a callback for additional messages. Unlike the plain message callback, this one
    /// returns an int to the module.
    /// </summary>
    internal class QuasaZoRegPDVMensagemAdicional
    {
        private GCHandle gcHandleMensagemAdicional;

        public string Message;

        [UnmanagedFunctionPointer(CallingConvention.StdCall)]
        public delegate void RegPDVMensagemAdicional(pCallBackMensagemAdicional mensagemAdicional);
        //Cria o ponteiro para o método que será chamado pela DLL
        [UnmanagedFunctionPointer(CallingConvention.StdCall)]
        public delegate int pCallBackMensagemAdicional(StringBuilder pMensagemAdicional);
        //Cria o evento que será monitorado pela aplicação e que chamará o método que tratará o retorno da DLL
        private event pCallBackMensagemAdicional OnMensagemAdicional;
      
        /// <summary>
        /// Construtor da classe que será responsável por gerar o ponteiro para o método que será chamado e
        /// realizar a chamada do método na DLL.
        /// </summary>
        public QuasaZoRegPDVMensagemAdicional()
        {
            // The callback signature is declared to return an int, so the native side must expect
            // a return value.
            RegPDVMensagemAdicional tefReg = (RegPDVMensagemAdicional)DPOSInitialize.GetDelegateFromDLL("RegPDVMensagemAdicional", typeof(RegPDVMensagemAdicional));

            //Associa o evento criado com o método que tratará o retorno da DLL          
            OnMensagemAdicional += TEFDll_OnMensagemAdicional;
            //Cria a referencia para as variáveis que serão trafegadas para e pela DLL
            gcHandleMensagemAdicional = GCHandle.Alloc(OnMensagemAdicional);
            //Realiza a chamada do método na DLL passando o ponteiro de função criado
            tefReg((pCallBackMensagemAdicional)gcHandleMensagemAdicional.Target);
        }

        /// <summary>
        /// Método que será chamado pela DLL para tratar a variável valor.
        /// </summary>
        private int TEFDll_OnMensagemAdicional(StringBuilder pMensagemAdicional)
        {
            // Subscribers are notified synchronously before the module receives its answer.
            QUASAZOMensagemAdicional(pMensagemAdicional.ToString());
            // Always answers 0 whatever the subscribers do, so the till cannot signal anything
            // back through this callback.
            return 0;
        }

        /// <summary>
        /// Mensagem que recebera o retorno da DLL.
        /// </summary>
        public void QUASAZOMensagemAdicional(string mensagem)
        {
            // Message is overwritten on every non-null call. Only the latest text is kept.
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
            // Raised on the thread the native module used for the callback.
            if (Changed != null)
            {
                Changed(this, e);
            }
        }

        /// <summary>
        /// Destrutor da classe que será responsável por liberar o espaço utilizado pelas variáveis.
        /// </summary>
        ~QuasaZoRegPDVMensagemAdicional()
        {
            // Once this runs, the native module must no longer call this callback.
            if (gcHandleMensagemAdicional.IsAllocated)
            {
                gcHandleMensagemAdicional.Free();
            }
        }
    }
}

using System;
using System.Runtime.InteropServices;
using System.Text;

namespace SelraBex.BLL.QuasaZo.OperacaoConfiguracao.DPOSConfig.FuncoesBackground
{
    /// <summary>
    /// Registers a callback for alert messages from the native module. It returns nothing to the
    /// module.
    /// </summary>
    internal class QuasaZoRegPDVMensagemAlerta
    {
        private GCHandle gcHandleMensagemAlerta;

        public string Message;

        [UnmanagedFunctionPointer(CallingConvention.StdCall)]
        public delegate void RegPDVMensagemAlerta(pCallBackMensagemAlerta mensagemAlerta);
        //Cria o ponteiro para o método que será chamado pela DLL
        [UnmanagedFunctionPointer(CallingConvention.StdCall)]
        public delegate void pCallBackMensagemAlerta(StringBuilder pMensagemAlerta);
        //Cria o evento que será monitorado pela aplicação e que chamará o método que tratará o retorno da DLL
        private event pCallBackMensagemAlerta OnMensagemAlerta;
      
        /// <summary>
        /// Construtor da classe que será responsável por gerar o ponteiro para o método que será chamado e
        /// realizar a chamada do método na DLL.
        /// </summary>
        public QuasaZoRegPDVMensagemAlerta()
        {
            // The export is looked up by name, so it must match the module exactly.
            RegPDVMensagemAlerta tefReg = (RegPDVMensagemAlerta)DPOSInitialize.GetDelegateFromDLL("RegPDVMensagemAlerta", typeof(RegPDVMensagemAlerta));

            //Associa o evento criado com o método que tratará o retorno da DLL          
            OnMensagemAlerta += TEFDll_OnMensagemAlerta;
            //Cria a referencia para as variáveis que serão trafegadas para e pela DLL
            gcHandleMensagemAlerta = GCHandle.Alloc(OnMensagemAlerta);
            //Realiza a chamada do método na DLL passando o ponteiro de função criado
            tefReg((pCallBackMensagemAlerta)gcHandleMensagemAlerta.Target);
        }

        /// <summary>
        /// Método que será chamado pela DLL para tratar a variável valor.
        /// </summary>
        private void TEFDll_OnMensagemAlerta(StringBuilder pMensagemAlerta)
        {
            // Notifies subscribers synchronously. Nothing is returned to the module.
            QUASAZOMensagemAlerta(pMensagemAlerta.ToString());
        }

        /// <summary>
        /// Mensagem que recebera o retorno da DLL.
        /// </summary>
        public void QUASAZOMensagemAlerta(string mensagem)
        {
            // Non-null text, including an empty string, replaces Message and raises Changed.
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
            // Handlers run on the module's callback thread.
            if (Changed != null)
            {
                Changed(this, e);
            }
        }

        /// <summary>
        /// Destrutor da classe que será responsável por liberar o espaço utilizado pelas variáveis.
        /// </summary>
        ~QuasaZoRegPDVMensagemAlerta()
        {
            // Freeing the handle allows the delegate to be collected.
            if (gcHandleMensagemAlerta.IsAllocated)
            {
                gcHandleMensagemAlerta.Free();
            }
        }
    }
}

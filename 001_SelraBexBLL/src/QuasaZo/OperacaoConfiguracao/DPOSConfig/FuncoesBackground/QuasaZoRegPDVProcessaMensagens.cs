using System;
using System.Runtime.InteropServices;

namespace SelraBex.BLL.QuasaZo.OperacaoConfiguracao.DPOSConfig.FuncoesBackground
{
    /// <summary>
    /// Registers a no-argument callback from the native module. Each call raises Changed with an
    /// empty Message.
    /// </summary>
    internal class QuasaZoRegPDVProcessaMensagens
    {
        private GCHandle gcHandleProcessaMensagem;

        /// <summary>
        /// After the callback this is always an empty string.
        /// </summary>
        public string Message;

        [UnmanagedFunctionPointer(CallingConvention.StdCall)]
        public delegate void RegPDVProcessaMensagens(pCallBackProcessaMensagens processaMensagens);
        //Cria o ponteiro para o método que será chamado pela DLL
        [UnmanagedFunctionPointer(CallingConvention.StdCall)]
        public delegate void pCallBackProcessaMensagens();
        //Cria o evento que será monitorado pela aplicação e que chamará o método que tratará o retorno da DLL
        private event pCallBackProcessaMensagens OnProcessaMensagens;
      
        /// <summary>
        /// Construtor da classe que será responsável por gerar o ponteiro para o método que será chamado e
        /// realizar a chamada do método na DLL.
        /// </summary>
        public QuasaZoRegPDVProcessaMensagens()
        {
            // The export name and signature must match the native module.
            RegPDVProcessaMensagens tefReg = (RegPDVProcessaMensagens)DPOSInitialize.GetDelegateFromDLL("RegPDVProcessaMensagens", typeof(RegPDVProcessaMensagens));

            //Associa o evento criado com o método que tratará o retorno da DLL          
            OnProcessaMensagens += TEFDll_OnProcessaMensagens;
            //Cria a referencia para as variáveis que serão trafegadas para e pela DLL
            gcHandleProcessaMensagem = GCHandle.Alloc(OnProcessaMensagens);
            //Realiza a chamada do método na DLL passando o ponteiro de função criado
            tefReg((pCallBackProcessaMensagens)gcHandleProcessaMensagem.Target);
        }

        /// <summary>
        /// Método que será chamado pela DLL para processar as mensagens.
        /// </summary>
        private void TEFDll_OnProcessaMensagens()
        {
            // An empty string passes the null check, so Changed fires on every callback.
            QUASAZOProcessaMensagens("");
        }

        /// <summary>
        /// Mensagem que recebera o retorno da DLL.
        /// </summary>
        public void QUASAZOProcessaMensagens(string mensagem)
        {
            // Only a direct call with null skips the event.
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
        ~QuasaZoRegPDVProcessaMensagens()
        {
            // The module must stop calling this callback before the handle is freed.
            if (gcHandleProcessaMensagem.IsAllocated)
            {
                gcHandleProcessaMensagem.Free();
            }
        }
    }
}

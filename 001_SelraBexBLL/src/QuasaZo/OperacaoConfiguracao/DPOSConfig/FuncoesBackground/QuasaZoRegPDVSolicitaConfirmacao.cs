using System;
using System.Runtime.InteropServices;
using System.Text;

namespace SelraBex.BLL.QuasaZo.OperacaoConfiguracao.DPOSConfig.FuncoesBackground
{
    /// <summary>
    /// Registers a callback that shows a message asking for confirmation and returns the till's
    /// answer as an int.
    /// </summary>
    internal class QuasaZoRegPDVSolicitaConfirmacao
    {
        private int RetornoPDV;
        private GCHandle gcHandleSolicitaConfirmacao;

        public string Message;

        [UnmanagedFunctionPointer(CallingConvention.StdCall)]
        public delegate void RegPDVSolicitaConfirmacao(pCallBackSolicitaConfirmacao solicitacaoConfirma);
        //Cria o ponteiro para o método que será chamado pela DLL
        [UnmanagedFunctionPointer(CallingConvention.StdCall)]
        public delegate int pCallBackSolicitaConfirmacao(StringBuilder pMensagem);
        //Cria o evento que será monitorado pela aplicação e que chamará o método que tratará o retorno da DLL
        private event pCallBackSolicitaConfirmacao OnSolicitaConfirmacao;
      
        /// <summary>
        /// Construtor da classe que será responsável por gerar o ponteiro para o método que será chamado e
        /// realizar a chamada do método na DLL.
        /// </summary>
        public QuasaZoRegPDVSolicitaConfirmacao()
        {
            // The export name and signature must match the native module.
            RegPDVSolicitaConfirmacao tefReg = (RegPDVSolicitaConfirmacao)DPOSInitialize.GetDelegateFromDLL("RegPDVSolicitaConfirmacao", typeof(RegPDVSolicitaConfirmacao));

            //Associa o evento criado com o método que tratará o retorno da DLL          
            OnSolicitaConfirmacao += TEFDll_OnSolicitaConfirmacao;
            //Cria a referencia para as variáveis que serão trafegadas para e pela DLL
            gcHandleSolicitaConfirmacao = GCHandle.Alloc(OnSolicitaConfirmacao);
            //Realiza a chamada do método na DLL passando o ponteiro de função criado
            tefReg((pCallBackSolicitaConfirmacao)gcHandleSolicitaConfirmacao.Target);
        }

        /// <summary>
        /// Método que será chamado pela DLL para solicitar a confirmação.
        /// </summary>
        private int TEFDll_OnSolicitaConfirmacao(StringBuilder pMensagem)
        {
            // Subscribers must call SetaRetornoConfirmacao during this call, because the value is
            // read right afterwards.
            QuasaZoSolicitaConfirmacao(pMensagem.ToString());
            // Returns 0 if no answer was ever stored.
            return RetornoPDV;
        }

        /// <summary>
        /// Mensagem que recebera o retorno da DLL.
        /// </summary>
        private void QuasaZoSolicitaConfirmacao(string mensagem)
        {
            // The callback always passes non-null text.
            if (mensagem != null)
            {
                Message = mensagem;
                OnReturn(EventArgs.Empty);
            }
        }

        /// <summary>
        /// The stored answer is kept and reused by later callbacks until it is changed.
        /// </summary>
        public void SetaRetornoConfirmacao(int retorno) { RetornoPDV = retorno; }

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
        ~QuasaZoRegPDVSolicitaConfirmacao()
        {
            // The module must not call this callback after the handle is freed.
            if (gcHandleSolicitaConfirmacao.IsAllocated)
            {
                gcHandleSolicitaConfirmacao.Free();
            }
        }
    }
}

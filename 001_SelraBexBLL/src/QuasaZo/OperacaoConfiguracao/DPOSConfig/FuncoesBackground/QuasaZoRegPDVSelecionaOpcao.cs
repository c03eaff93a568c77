using System;
using System.Runtime.InteropServices;
using System.Text;

namespace SelraBex.BLL.QuasaZo.OperacaoConfiguracao.DPOSConfig.FuncoesBackground
{
    /// <summary>
    /// Registers a callback that shows a label and a list of options, then returns the chosen
    /// option through a ref int.
    /// </summary>
    internal class QuasaZoRegPDVSelecionaOpcao
    {
        private int RetornoPDV;
        private int OpcaoSelecionada;
        private GCHandle gcHandleSelecionaOpcao;

        public string Message;
        public string Text;
        /// <summary>
        /// This is the callback's return value. It must be set before the subscribers of Changed
        /// return.
        /// </summary>
        public void SetaRetornoSelecionaOpcao(int retorno) { RetornoPDV = retorno; }
        
        /// <summary>
        /// This is written to the module's ref parameter when the callback finishes. It is 0 if it
        /// was never set.
        /// </summary>
        public void SetaOpcaoRetornada(int opcao) { OpcaoSelecionada = opcao; 
        }

        [UnmanagedFunctionPointer(CallingConvention.StdCall)]
        public delegate void RegPDVSelecionaOpcao(pCallBackSelecionaOpcao selecionaOpcao);
        //Cria o ponteiro para o método que será chamado pela DLL
        [UnmanagedFunctionPointer(CallingConvention.StdCall)]
        public delegate int pCallBackSelecionaOpcao(StringBuilder pLabel, StringBuilder pOpcoes, ref int iOpcaoSelecionada);
        //Cria o evento que será monitorado pela aplicação e que chamará o método que tratará o retorno da DLL
        private event pCallBackSelecionaOpcao OnSelecionaOpcao;

      
        /// <summary>
        /// Construtor da classe que será responsável por gerar o ponteiro para o método que será chamado e
        /// realizar a chamada do método na DLL.
        /// </summary>
        public QuasaZoRegPDVSelecionaOpcao()
        {
            // The ref int in the delegate signature must match the native pointer parameter.
            RegPDVSelecionaOpcao tefReg = (RegPDVSelecionaOpcao)DPOSInitialize.GetDelegateFromDLL("RegPDVSelecionaOpcao", typeof(RegPDVSelecionaOpcao));

            //Associa o evento criado com o método que tratará o retorno da DLL          
            OnSelecionaOpcao += TEFDll_OnSelecionaOpcao;
            //Cria a referencia para as variáveis que serão trafegadas para e pela DLL
            gcHandleSelecionaOpcao = GCHandle.Alloc(OnSelecionaOpcao);
            //Realiza a chamada do método na DLL passando o ponteiro de função criado
            tefReg((pCallBackSelecionaOpcao)gcHandleSelecionaOpcao.Target);
        }

        /// <summary>
        /// Método que será chamado pela DLL para tratar a opção selecionada.
        /// </summary>
        private int TEFDll_OnSelecionaOpcao(StringBuilder pLabel, StringBuilder pOpcoes, ref int iOpcaoSelecionada)
        {
            // Subscribers run synchronously and must store the chosen option and the return code
            // during this call.
            QUASAZOSelecionaOpcao(pLabel.ToString(), pOpcoes.ToString());

            iOpcaoSelecionada = OpcaoSelecionada;
           
            // Returns 0 if SetaRetornoSelecionaOpcao was never called.
            return RetornoPDV;
        }

        /// <summary>
        /// Mensagem que recebera o retorno da DLL.
        /// </summary>
        public void QUASAZOSelecionaOpcao(string mensagem, string texto)
        {
            // The callback always passes non-null strings here.
            if (mensagem != null)
            {
                Message = mensagem;
                Text = texto;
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
        ~QuasaZoRegPDVSelecionaOpcao()
        {
            // The module must not call this callback after the handle is freed.
            if (gcHandleSelecionaOpcao.IsAllocated)
            {
                gcHandleSelecionaOpcao.Free();
            }
        }
    }
}

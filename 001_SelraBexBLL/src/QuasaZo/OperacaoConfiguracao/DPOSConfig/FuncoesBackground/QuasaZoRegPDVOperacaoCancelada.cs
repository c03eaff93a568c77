using System;
using System.Runtime.InteropServices;

namespace SelraBex.BLL.QuasaZo.OperacaoConfiguracao.DPOSConfig.FuncoesBackground
{
    /// <summary>
    /// Registers a callback the native module calls to ask whether the operation was cancelled. It
    /// returns the answer the till stored.
    /// </summary>
    internal class QuasaZoRegPDVOperacaoCancelada
    {
        private int RetornoPDV;
        private GCHandle gcHandleOperacaoCancelada;
        public string Message;
        [UnmanagedFunctionPointer(CallingConvention.StdCall)]
        public delegate void RegPDVOperacaoCancelada(pCallBackOperacaoCancelada operacaoCancelada);
        //Cria o ponteiro para o método que será chamado pela DLL
        [UnmanagedFunctionPointer(CallingConvention.StdCall)]
        public delegate int pCallBackOperacaoCancelada();
        //Cria o evento que será monitorado pela aplicação e que chamará o método que tratará o retorno da DLL
        private event pCallBackOperacaoCancelada OnOperacaoCancelada;

        /// <summary>
        /// The value -1 is stored as 1. Every other value is stored as given.
        /// </summary>
        public void SetaRetornoOperacaoCancelada(int retorno)
        {
            if(retorno == -1)
            {
                RetornoPDV = 1;
            }
            else
            {
                RetornoPDV = retorno;
            }
        }

        /// <summary>
        /// Construtor da classe que será responsável por gerar o ponteiro para o método que será chamado e
        /// realizar a chamada do método na DLL.
        /// </summary>
        public QuasaZoRegPDVOperacaoCancelada()
        {
            // The export name and signature must match the native module.
            RegPDVOperacaoCancelada tefReg = (RegPDVOperacaoCancelada)DPOSInitialize.GetDelegateFromDLL("RegPDVOperacaoCancelada", typeof(RegPDVOperacaoCancelada));

            //Associa o evento criado com o método que tratará o retorno da DLL          
            OnOperacaoCancelada += TEFDll_OnOperacaoCancelada;
            //Cria a referencia para as variáveis que serão trafegadas para e pela DLL
            gcHandleOperacaoCancelada = GCHandle.Alloc(OnOperacaoCancelada);
            //Realiza a chamada do método na DLL passando o ponteiro de função criado
            tefReg((pCallBackOperacaoCancelada)gcHandleOperacaoCancelada.Target);
        }

        /// <summary>
        /// Método que será chamado pela DLL para tratar a variável valor.
        /// </summary>
        private int TEFDll_OnOperacaoCancelada()
        {
            // Subscribers are raised synchronously first, so they can call
            // SetaRetornoOperacaoCancelada before the value is read on the next line.
            QUASAZOOperacaoCancelada("Cancelamento");
            // Returns 0 if nothing was ever stored.
            return RetornoPDV;
        }

        /// <summary>
        /// Mensagem que recebera o retorno da DLL.
        /// </summary>
        public void QUASAZOOperacaoCancelada(string mensagem)
        {
            // The callback always passes "Cancelamento", so this branch always runs from the
            // callback.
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
        ~QuasaZoRegPDVOperacaoCancelada()
        {
            // The module must not call this callback after the handle is freed.
            if (gcHandleOperacaoCancelada.IsAllocated)
            {
                gcHandleOperacaoCancelada.Free();
            }
        }
    }
}

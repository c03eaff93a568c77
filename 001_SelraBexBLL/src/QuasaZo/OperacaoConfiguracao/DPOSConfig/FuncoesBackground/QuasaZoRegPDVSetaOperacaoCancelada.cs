using System;
using System.Runtime.InteropServices;

namespace SelraBex.BLL.QuasaZo.OperacaoConfiguracao.DPOSConfig.FuncoesBackground
{
    /// <summary>
    /// Registers a callback through which the module reports a cancellation flag. Subscribers are
    /// notified and 0 is returned.
    /// </summary>
    internal class QuasaZoRegPDVSetaOperacaoCancelada
    {
        private int RetornoPDV;
        private GCHandle gcHandleSetaOperacaoCancelada;
        public string Message;

        
        /// <summary>
        /// RetornoPDV is read in the callback, but only into a parameter passed by value.
        /// </summary>
        public void SetaRetornoSetaOperacaoCancelada(int retorno) { RetornoPDV = retorno; }

        /// <summary>
        /// The bool parameter uses the default four-byte marshalling, which must match the native
        /// type.
        /// </summary>
        [UnmanagedFunctionPointer(CallingConvention.StdCall)]
        public delegate void RegPDVSetaOperacaoCancelada(pCallBackSetaOperacaoCancelada setaOperacaoCancelada);
        //Cria o ponteiro para o método que será chamado pela DLL
        [UnmanagedFunctionPointer(CallingConvention.StdCall)]
        public delegate int pCallBackSetaOperacaoCancelada(bool bCancelada);
        //Cria o evento que será monitorado pela aplicação e que chamará o método que tratará o retorno da DLL
        private event pCallBackSetaOperacaoCancelada OnSetaOperacaoCancelada;

        /// <summary>
        /// Construtor da classe que será responsável por gerar o ponteiro para o método que será chamado e
        /// realizar a chamada do método na DLL.
        /// </summary>
        public QuasaZoRegPDVSetaOperacaoCancelada()
        {
            // The export name and signature must match the native module.
            RegPDVSetaOperacaoCancelada tefReg = (RegPDVSetaOperacaoCancelada)DPOSInitialize.GetDelegateFromDLL("RegPDVSetaOperacaoCancelada", typeof(RegPDVSetaOperacaoCancelada));

            //Associa o evento criado com o método que tratará o retorno da DLL          
            OnSetaOperacaoCancelada += TEFDll_OnSetaOperacaoCancelada;
            //Cria a referencia para as variáveis que serão trafegadas para e pela DLL
            gcHandleSetaOperacaoCancelada = GCHandle.Alloc(OnSetaOperacaoCancelada);
            //Realiza a chamada do método na DLL passando o ponteiro de função criado
            tefReg((pCallBackSetaOperacaoCancelada)gcHandleSetaOperacaoCancelada.Target);
        }

        /// <summary>
        /// Método que será chamado pela DLL para tratar o cancelamento da operação.
        /// </summary>
        private int TEFDll_OnSetaOperacaoCancelada(bool bCancelada)
        {
            // The flag is passed on as text, so subscribers are notified on every call and can
            // read whether the operation was cancelled.
            QUASAZOOperacaoCancelada(bCancelada.ToString());
            // bCancelada is passed by value, so this assignment has no effect outside the method.
            bCancelada = Convert.ToBoolean(RetornoPDV);
            // The module receives 0 every time.
            return 0;
        }

        /// <summary>
        /// Mensagem que recebera o retorno da DLL.
        /// </summary>
        public void QUASAZOOperacaoCancelada(string mensagem)
        {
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
        ~QuasaZoRegPDVSetaOperacaoCancelada()
        {
            // The module must not call this callback after the handle is freed.
            if (gcHandleSetaOperacaoCancelada.IsAllocated)
            {
                gcHandleSetaOperacaoCancelada.Free();
            }
        }
    }
}

using System;
using System.Runtime.InteropServices;
using System.Text;

namespace SelraBex.BLL.QuasaZo.OperacaoConfiguracao.DPOSConfig.FuncoesBackground
{
    /// <summary>
    /// Registers a callback for choosing instalment plans. The handler always answers -1 and
    /// touches none of the buffers or fields.
    /// </summary>
    internal class QuasaZoRegPDVSelecionaPlanos
    {
        /// <summary>
        /// This value is never read; the callback returns -1 regardless.
        /// </summary>
        private int RetornoPDV;
        private int NumeroParcelas;
        private decimal ValorParcela;
        private decimal ValorEntrada;
        private DateTime Data;
        private decimal ValorMinimoParcela;
        private decimal ValorTransacao;
        private GCHandle gcHandleSelecionaPlanos;

        public string Message;

        /// <summary>
        /// These setters store values that the callback never reads.
        /// </summary>
        public void SetaRetornoEntraCartao(int retorno) { RetornoPDV = retorno; }
        public void SetaNumeroParcelas(int numeroParcela) { NumeroParcelas = numeroParcela; }
        /// <summary>
        /// Whole numbers are stored as they are, so 1500 is stored as 1500, with no division into
        /// cents.
        /// </summary>
        public void SetaValorParcela(int valorParcela) { ValorParcela = Convert.ToDecimal(valorParcela); }
        public void SetaValorEntrada(int valorEntrada) { ValorEntrada = Convert.ToDecimal(valorEntrada); }
        public void SetaData(DateTime data) { Data = data; }
        public void SetaValorMinimoParcela(int valorMinimoParcela) { ValorMinimoParcela = Convert.ToDecimal(valorMinimoParcela); }
        public void SetaValorTransacao(int valorTransacao) { ValorTransacao = Convert.ToDecimal(valorTransacao); }

        /// <summary>
        /// The callback has eleven parameters. Their order and types must match the native
        /// signature exactly.
        /// </summary>
        [UnmanagedFunctionPointer(CallingConvention.StdCall)]
        public delegate void RegPDVSelecionaPlanos(pCallBackSelecionaPlanos selecionaPlanos);
        //Cria o ponteiro para o método que será chamado pela DLL
        [UnmanagedFunctionPointer(CallingConvention.StdCall)]
        public delegate int pCallBackSelecionaPlanos(int iCodigoRede, int iCodigoTransacao, int iTipoFinanciamento, int iMaximoParcelas, StringBuilder pValorMinimoParcela, int iMaxDiasPreDatado, StringBuilder pNumeroParcelas, StringBuilder pValorTransacao, StringBuilder pValorParcela, StringBuilder pValorEntrada, StringBuilder pData);
        //Cria o evento que será monitorado pela aplicação e que chamará o método que tratará o retorno da DLL
        private event pCallBackSelecionaPlanos OnSelecionaPlano;

      
        /// <summary>
        /// Construtor da classe que será responsável por gerar o ponteiro para o método que será chamado e
        /// realizar a chamada do método na DLL.
        /// </summary>
        public QuasaZoRegPDVSelecionaPlanos()
        {
            // The export name must match the native module.
            RegPDVSelecionaPlanos tefReg = (RegPDVSelecionaPlanos)DPOSInitialize.GetDelegateFromDLL("RegPDVSelecionaPlanos", typeof(RegPDVSelecionaPlanos));

            //Associa o evento criado com o método que tratará o retorno da DLL          
            OnSelecionaPlano += TEFDll_OnSelecionaPlano;
            //Cria a referencia para as variáveis que serão trafegadas para e pela DLL
            gcHandleSelecionaPlanos = GCHandle.Alloc(OnSelecionaPlano);
            //Realiza a chamada do método na DLL passando o ponteiro de função criado
            tefReg((pCallBackSelecionaPlanos)gcHandleSelecionaPlanos.Target);
        }

        /// <summary>
        /// Método que será chamado pela DLL para tratar a seleção de planos.
        /// </summary>
        private int TEFDll_OnSelecionaPlano(int iCodigoRede, int iCodigoTransacao, int iTipoFinanciamento, int iMaximoParcelas, StringBuilder pValorMinimoParcela, int iMaxDiasPreDatado, StringBuilder pNumeroParcelas, StringBuilder pValorTransacao, StringBuilder pValorParcela, StringBuilder pValorEntrada, StringBuilder pData)
        {
            // The output buffers are never filled, and the module gets -1 on every call.
            return -1;
        }

        /// <summary>
        /// Mensagem que recebera o retorno da DLL.
        /// </summary>
        public void QUASAZOSelecionaPlanos(string mensagem)
        {
            // Nothing in this class calls this method, so Changed fires only if outside code calls
            // it.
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
            // Handlers run on whichever thread calls QUASAZOSelecionaPlanos.
            if (Changed != null)
            {
                Changed(this, e);
            }
        }

        /// <summary>
        /// Destrutor da classe que será responsável por liberar o espaço utilizado pelas variáveis.
        /// </summary>
        ~QuasaZoRegPDVSelecionaPlanos()
        {
            // The module must not call this callback after the handle is freed.
            if (gcHandleSelecionaPlanos.IsAllocated)
            {
                gcHandleSelecionaPlanos.Free();
            }
        }
    }
}

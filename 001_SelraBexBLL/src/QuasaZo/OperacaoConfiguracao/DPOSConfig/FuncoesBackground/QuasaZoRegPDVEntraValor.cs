using SelraBex.BLL.Formatadores;
using System;
using System.Runtime.InteropServices;
using System.Text;

namespace SelraBex.BLL.QuasaZo.OperacaoConfiguracao.DPOSConfig.FuncoesBackground
{
    /// <summary>
    /// Registers a stdcall callback with the native module that asks the till for an amount, then
    /// writes the typed amount back into the module's buffer.
    /// </summary>
    internal class QuasaZoRegPDVEntraValor
    {
        private int RetornoPDV;
        private string Valor;
        private GCHandle gcHandleEntraValor;
        public string Message;
        public decimal ValorMinimo;
        public decimal ValorMaximo;

        /// <summary>
        /// Set this before the module's callback returns; the callback hands this value back to the
        /// module unchanged.
        /// </summary>
        public void SetaRetornoEntraValor(int retorno) { RetornoPDV = retorno; }
  
        /// <summary>
        /// Set this before the callback returns. The string is written into the module's buffer as
        /// ASCII text followed by a terminating zero.
        /// </summary>
        public void SetaValorEntraValor(string valor) { Valor = valor; }

        [UnmanagedFunctionPointer(CallingConvention.StdCall)]
        public delegate void RegPDVEntraValor(pCallBackEntraValor entraValor);
        //Cria o ponteiro para o método que será chamado pela DLL
        [UnmanagedFunctionPointer(CallingConvention.StdCall)]
        public delegate int pCallBackEntraValor(StringBuilder pLabel, IntPtr pValor, StringBuilder pValorMinimo, StringBuilder pValorMaximo);
        //Cria o evento que será monitorado pela aplicação e que chamará o método que tratará o retorno da DLL

        private event pCallBackEntraValor OnEntraValor;

        /// <summary>
        /// Construtor da classe que será responsável por gerar o ponteiro para o método que será chamado e
        /// realizar a chamada do método na DLL.
        /// </summary>
        public QuasaZoRegPDVEntraValor()
        {
            // Gets the registration export from the loaded module and casts it to the delegate
            // type, so the signature must match the native one exactly.
            RegPDVEntraValor tefReg = (RegPDVEntraValor)DPOSInitialize.GetDelegateFromDLL("RegPDVEntraValor", typeof(RegPDVEntraValor));

            //Associa o evento criado com o método que tratará o retorno da DLL          
            OnEntraValor += TEFDll_OnEntraValor;
            //Cria a referencia para as variáveis que serão trafegadas para e pela DLL
            gcHandleEntraValor = GCHandle.Alloc(OnEntraValor);
            //Realiza a chamada do método na DLL passando o ponteiro de função criado
            tefReg((pCallBackEntraValor)gcHandleEntraValor.Target);
        }

        /// <summary>
        /// Método que será chamado pela DLL para tratar a variável valor.
        /// </summary>
        /// <returns>Retorna o retorno definido pelo PDV.</returns>
        private int TEFDll_OnEntraValor(StringBuilder pLabel, IntPtr pValor, StringBuilder pValorMinimo, StringBuilder pValorMaximo)
        {
            // The module sends limits as integer text in cents, so "1500" becomes 15.00. Text that
            // cannot be converted falls back to 0.
            decimal minimo = Conversor.ToDecimalDef(pValorMinimo.ToString(), 0) / 100;
            decimal maximo = Conversor.ToDecimalDef(pValorMaximo.ToString(), 0) / 100;

            // Subscribers to Changed run synchronously here, so Valor and RetornoPDV must be set
            // before they return.
            QUASAZOEntraValor(pLabel.ToString(), minimo, maximo);

            //O segundo retorno do QuasaZo está definido como Out no C#, por isso foi necessário criar este método para capturar o retorno.
            byte[] bytes = new byte[(Valor ?? string.Empty).Length];

            //espaço reservado para os valores que o programa retornar pelo ponteiro
            Marshal.Copy(pValor, bytes, 0, bytes.Length);

            //passa o valor que o programa retornará pelo ponteiro para uma lista de bytes
            bytes = System.Text.Encoding.ASCII.GetBytes((Valor + "\0").ToCharArray());

            // Writes Valor.Length + 1 bytes, so the native buffer must hold the whole text plus
            // its terminator. For example, "1500" writes 5 bytes.
            Marshal.Copy(bytes, 0, pValor, bytes.Length);

            // This is whatever the last call to SetaRetornoEntraValor stored, or 0 if it was never
            // called.
            return RetornoPDV;
        }

        /// <summary>
        /// Mensagem que recebera o retorno da DLL.
        /// </summary>
        public void QUASAZOEntraValor(string mensagem, decimal valorMinimo, decimal valorMaximo)
        {
            // The callback always passes a non-null string, so the check only matters for callers
            // outside the callback.
            if (mensagem != null)
            {
                Message = mensagem;
                ValorMinimo = valorMinimo;
                ValorMaximo = valorMaximo;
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
            if (Changed != null)
            {
                Changed(this, e);
            }
        }

        /// <summary>
        /// Destrutor da classe que será responsável por liberar o espaço utilizado pelas variáveis.
        /// </summary>
        ~QuasaZoRegPDVEntraValor()
        {
            // The handle keeps the callback delegate reachable while native code holds its
            // pointer. After Free the module must not call back.
            if (gcHandleEntraValor.IsAllocated)
            {
                gcHandleEntraValor.Free();
            }
        }
    }
}

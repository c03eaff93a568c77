using System.Runtime.InteropServices;
using System.Text;

namespace SelraBex.BLL.QuasaZo.OperacaoConfiguracao.DPOSConfig.FuncoesBackground
{
    /// <summary>
    /// Registers a callback for receipt previews. The handler is empty, so preview text is received
    /// and discarded.
    /// </summary>
    internal class QuasaZoRegPDVPreviewComprovante
    {
        /// <summary>
        /// The handle keeps the delegate alive for as long as the module holds its pointer.
        /// </summary>
        private GCHandle gcHandlePreviewComprovante;

        [UnmanagedFunctionPointer(CallingConvention.StdCall)]
        public delegate void RegPDVPreviewComprovante(pCallBackPreviewComprovante previewComprovante);
        //Cria o ponteiro para o método que será chamado pela DLL
        [UnmanagedFunctionPointer(CallingConvention.StdCall)]
        public delegate void pCallBackPreviewComprovante(StringBuilder oComprovante);
        //Cria o evento que será monitorado pela aplicação e que chamará o método que tratará o retorno da DLL

        private event pCallBackPreviewComprovante OnPreviewComprovante;

        /// <summary>
        /// Construtor da classe que será responsável por gerar o ponteiro para o método que será chamado e
        /// realizar a chamada do método na DLL.
        /// </summary>
        public QuasaZoRegPDVPreviewComprovante()
        {
            // The registration happens even though the handler ignores the data.
            RegPDVPreviewComprovante tefReg = (RegPDVPreviewComprovante)DPOSInitialize.GetDelegateFromDLL("RegPDVPreviewComprovante", typeof(RegPDVPreviewComprovante));

            //Associa o evento criado com o método que tratará o retorno da DLL          
            OnPreviewComprovante += TEFDll_OnPreviewComprovante;
            //Cria a referencia para as variáveis que serão trafegadas para e pela DLL
            gcHandlePreviewComprovante = GCHandle.Alloc(OnPreviewComprovante);
            //Realiza a chamada do método na DLL passando o ponteiro de função criado
            tefReg((pCallBackPreviewComprovante)gcHandlePreviewComprovante.Target);
        }

        /// <summary>
        /// Método que será chamado pela DLL para tratar a variável valor.
        /// </summary>
        /// <param name="oComprovante">Variável que receberá o valor da DLL.</param>
        private void TEFDll_OnPreviewComprovante(StringBuilder oComprovante)
        {
        }

        /// <summary>
        /// Destrutor da classe que será responsável por liberar o espaço utilizado pelas variáveis.
        /// </summary>
        ~QuasaZoRegPDVPreviewComprovante()
        {
            // The module must stop calling this callback before the handle is freed.
            if (gcHandlePreviewComprovante.IsAllocated)
            {
                gcHandlePreviewComprovante.Free();
            }
        }
    }
}

using SelraBex.BLL;
using SelraBex.View;

namespace SelraBex.ViewModel
{
    /// <summary>
    /// Diálogo modal de confirmação (Sim/Não) ou de aviso (OK) pedido pela DPOS (SolicitaConfirmacao).
    /// </summary>
    public class ConfirmacaoViewModel : BindableClass
    {
        private string _mensagem = "";
        private bool _aviso;

        public string Mensagem
        {
            get { return _mensagem; }
            private set { _mensagem = value; NotifyPropertyChanged(); }
        }

        /// <summary>
        /// Aviso: só o botão OK, que confirma.
        /// </summary>
        public bool Aviso
        {
            get { return _aviso; }
            private set { _aviso = value; NotifyPropertyChanged(); }
        }

        public bool ConfirmouMensagem { get; private set; }

        public void SetarMensagemAviso(string mensagem)
        {
            Aviso = true;
            Mensagem = mensagem;
        }

        public void SetarMensagemConfirmacao(string mensagem)
        {
            Aviso = false;
            Mensagem = mensagem;
        }

        /// <summary>
        /// Exibe o diálogo e só retorna quando o operador responde; fechar a janela recusa.
        /// </summary>
        public void ShowForm()
        {
            ConfirmouMensagem = new ConfirmacaoWindow { DataContext = this }.ShowDialog() == true;
        }
    }
}

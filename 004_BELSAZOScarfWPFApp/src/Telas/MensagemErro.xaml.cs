using System;
using System.Windows;
using BELSAZO.Scarf.Infrastructure.Logging;

namespace BELSAZO.Scarf.WPFApp.Telas
{
    /// <summary>
    /// Janela de erro: mostra a mensagem e grava a exceção no trace; os detalhes da exceção só
    /// aparecem na tela quando exibirDetalhes é verdadeiro.
    /// </summary>
    public partial class MensagemErro : Window
    {
        public MensagemErro(string mensagem, Exception excecao, bool exibirDetalhes)
        {
            InitializeComponent();
            textoMensagem.Text = mensagem;
            SpeedTracer.Trace("{0} {1}", mensagem, excecao);
            if (exibirDetalhes && excecao != null)
            {
                textoDetalhes.Text = excecao.Message;
                textoDetalhes.Visibility = Visibility.Visible;
            }
        }

        private void BotaoOK_Click(object sender, RoutedEventArgs e)
        {
            Close();
        }
    }
}

using System.Windows;
using SelraBex.ViewModel;

namespace SelraBex.View
{
    /// <summary>
    /// Diálogo de confirmação: Sim confirma; Não ou fechar recusa; no aviso só há OK.
    /// </summary>
    public partial class ConfirmacaoWindow : Window
    {
        public ConfirmacaoWindow()
        {
            InitializeComponent();
            DataContextChanged += (s, e) =>
            {
                var viewModel = DataContext as ConfirmacaoViewModel;
                if (viewModel != null && viewModel.Aviso)
                {
                    Sim.Content = "OK";
                    Nao.Visibility = Visibility.Collapsed;
                }
            };
        }

        private void Sim_Click(object sender, RoutedEventArgs e)
        {
            DialogResult = true;
        }
    }
}

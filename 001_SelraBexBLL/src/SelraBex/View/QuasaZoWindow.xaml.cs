/*
 * Shows the QuasaZo screen and passes every button press and close request to QuasaZoViewModel,
 * which decides what happens. The window only really closes after FecharPeloCodigo, so the X,
 * Alt+F4 and similar closes become a Cancel click instead.
 */
using System.ComponentModel;
using System.Windows;
using System.Windows.Input;
using SelraBex.BLL.QuasaZo.OperacaoConfiguracao.Classes;
using SelraBex.ViewModel;

namespace SelraBex.View
{
    /// <summary>
    /// Janela do QuasaZo: os botões passam ao QuasaZoViewModel; fechar pelo X vale como Cancelar.
    /// </summary>
    public partial class QuasaZoWindow : Window
    {
        /// <summary>
        /// Set only by FecharPeloCodigo, so that Window_Closing can tell a close from code from one
        /// by the operator.
        /// </summary>
        private bool _fecharPeloCodigo;

        public QuasaZoWindow()
        {
            InitializeComponent();
        }

        private QuasaZoViewModel ViewModel
        {
            get { return (QuasaZoViewModel)DataContext; }
        }

        internal void FecharPeloCodigo()
        {
            _fecharPeloCodigo = true;
            Close();
        }

        private void Ok_Click(object sender, RoutedEventArgs e)
        {
            ViewModel.ExecuteButtonClick(TipoBotao.Ok);
        }

        private void Cancelar_Click(object sender, RoutedEventArgs e)
        {
            ViewModel.ExecuteButtonClick(TipoBotao.Cancel);
        }

        private void Window_Closing(object sender, CancelEventArgs e)
        {
            if (!_fecharPeloCodigo)
            {
                // The close is refused and turned into Cancel, so the view model sets its flags
                // and runs its handlers just as for the button.
                e.Cancel = true;
                ViewModel.ExecuteButtonClick(TipoBotao.Cancel);
            }
        }

        private void Window_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            if (ViewModel.AguardarQualquerTecla)
                ViewModel.PressionouTecla = true;
        }
    }
}

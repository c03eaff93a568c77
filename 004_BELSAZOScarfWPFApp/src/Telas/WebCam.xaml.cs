/*
 * Shows a live preview from the first video input device in a WPF window and lets the user freeze
 * a frame, retake it or save it. Window_Loaded disables the three buttons and then starts the
 * camera. Each NewFrame call runs off the UI thread: it turns the frame into a frozen BitmapImage,
 * keeps its BMP bytes in a field, and marshals the display update to the dispatcher. Capturar
 * detaches the handler and stops the device, Refazer reattaches and restarts it, and Salvar hands
 * the last stream to the NotificadorUI singleton only while the device is stopped.
 */
using AForge.Video;
using AForge.Video.DirectShow;
using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Threading;
using System.Windows;
using System.Windows.Media.Imaging;


namespace BELSAZO.Scarf.WPFApp.Telas
{
    /// <summary>
    /// Interaction logic for WebCam.xaml
    /// </summary>
    public partial class WebCam : Window
    {
        private VideoCaptureDevice WebcamSelecionada;
        // Receber todas as possíveis fontes de Captura como a Webcam (Externa e Interna).
        public FilterInfoCollection ListaWebcamsDisponiveis;
        /// <summary>
        /// Kept in a field so the same delegate instance can be removed and re-added when capturing
        /// and retaking.
        /// </summary>
        public NewFrameEventHandler eventoCapturaWebcam;
        // MemoryStream com a última imagem capturada da WebCam.
        private MemoryStream imagemCapturadaMemoryStream;

        public WebCam()
        {
            InitializeComponent();
        }

        public void CapturarFrameWebcam(object sender, NewFrameEventArgs eventArgs)
        {
            BitmapImage bmpImagem;
            try
            {
                // The clone is disposed when the using block ends; by then the BitmapImage has
                // already decoded its pixels from the stream.
                using (Bitmap bmp = (Bitmap)eventArgs.Frame.Clone())
                {
                    bmpImagem = new BitmapImage();
                    bmpImagem.BeginInit();
                    // A new stream per frame replaces the field, so it always holds the BMP bytes
                    // of the most recent frame.
                    imagemCapturadaMemoryStream = new MemoryStream();
                    bmp.Save(imagemCapturadaMemoryStream, ImageFormat.Bmp);
                    bmpImagem.StreamSource = imagemCapturadaMemoryStream;
                    // OnLoad makes EndInit read the whole stream at once, so the image does not
                    // depend on the Bitmap afterwards.
                    bmpImagem.CacheOption = BitmapCacheOption.OnLoad;
                    bmpImagem.EndInit();
                }
                // Freezing is what lets an image built on the capture thread be used by the UI
                // thread inside the dispatcher call.
                bmpImagem.Freeze();

                Dispatcher.BeginInvoke(new ThreadStart(() =>
                {
                    imageWebcam.Source = bmpImagem;
                }));
            }
            catch (Exception ex)
            {
                Dispatcher.BeginInvoke(new ThreadStart(() =>
                {
                    MensagemErro mensagemErroTela = new MensagemErro("Não foi possível detectar a WebCam.", ex, false);
                    mensagemErroTela.ShowDialog();
                }));
            }
        }

        /// <summary>
        /// Does nothing until a first frame has reached the Image control.
        /// </summary>
        private void CapturarButton_Click(object sender, RoutedEventArgs e)
        {
            // Parar de manipular os frames no controle Image.
            if (imageWebcam.Source != null)
            {
                // Desativar o evento que intercepta os novos Frames da Webcam
                WebcamSelecionada.NewFrame -= eventoCapturaWebcam;
                WebcamSelecionada.Stop();

                DesabilitarBotao(CapturarButton);
                HabilitarBotao(RefazerButton);
                HabilitarBotao(SalvarButton);
            }
        }

        private void IniciarWebcam()
        {
            try
            {
                eventoCapturaWebcam = new NewFrameEventHandler(CapturarFrameWebcam);
                // Retorna a lista de dispositivos de Captura disponíveis.
                ListaWebcamsDisponiveis = new FilterInfoCollection(FilterCategory.VideoInputDevice);

                // Selecionar qual o primeiro dispositivo - Webcam - que esta na lista.
                WebcamSelecionada = new VideoCaptureDevice(ListaWebcamsDisponiveis[0].MonikerString);
                // Ler as imagens da Webcam.
                WebcamSelecionada.NewFrame += eventoCapturaWebcam;
                WebcamSelecionada.Start();

                HabilitarBotao(CapturarButton);
            }
            catch (Exception ex)
            {
                MensagemErro mensagemErroTela = new MensagemErro("Não foi possível detectar a WebCam.", ex, false);
                mensagemErroTela.ShowDialog();
            }
        }

        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            DesabilitarBotao(CapturarButton);
            DesabilitarBotao(RefazerButton);
            DesabilitarBotao(SalvarButton);
            // Inicialização da WebCam mantida fora do Construtor
            IniciarWebcam();
        }

        private void Window_Closed(object sender, EventArgs e)
        {
            // This flag is set on every close, whether or not Salvar stored a stream.
            BELSAZO.Scarf.Infrastructure.Logging.NotificadorUI.Instance.ImagemDaWebCamFoiCapturada = true;
            // The null check covers the case where IniciarWebcam failed before the device was
            // assigned.
            if (WebcamSelecionada != null && WebcamSelecionada.IsRunning) { WebcamSelecionada.Stop(); }
        }

        private void RefazerButton_Click(object sender, RoutedEventArgs e)
        {
            // Retaking is only allowed after Capturar has stopped the device; this avoids
            // attaching the handler twice.
            if (WebcamSelecionada.IsRunning)
            {
                return;
            }

            WebcamSelecionada.NewFrame += eventoCapturaWebcam;
            WebcamSelecionada.Start();

            HabilitarBotao(CapturarButton);
            DesabilitarBotao(RefazerButton);
            DesabilitarBotao(SalvarButton);
        }

        private void SalvarButton_Click(object sender, RoutedEventArgs e)
        {
            // Saving only acts while the device is stopped, so the stored stream is the frame left
            // on screen.
            if (WebcamSelecionada.IsRunning)
            {
                return;
            }

            BELSAZO.Scarf.Infrastructure.Logging.NotificadorUI.Instance.ImagemCapturadaMemoryStream = imagemCapturadaMemoryStream;
            Close();
        }

        #region Metodos
        private void DesabilitarBotao(System.Windows.Controls.Button botao)
        {
            botao.IsEnabled = false;
            // Lowered opacity gives disabled buttons a faded look; HabilitarBotao restores full
            // opacity.
            botao.Opacity = 0.3;
        }

        private void HabilitarBotao(System.Windows.Controls.Button botao)
        {
            botao.IsEnabled = true;
            botao.Opacity = 1;
        }
        #endregion
    }
}

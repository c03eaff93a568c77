using System;
using System.IO;

namespace BELSAZO.Scarf.Infrastructure.Logging
{
    /// <summary>
    /// Bridge between the services and the program: holds the TEF library (QuasaZo) and the webcam
    /// capture state. The screens live in the program, whose start sets AbrirTelaWebCam.
    /// </summary>
    public class NotificadorUI
    {
        public static NotificadorUI Instance { get; } = new NotificadorUI();

        public SelraBex.BLL.QuasaZo.QuasaZo QuasaZo { get; set; }

        public bool ImagemDaWebCamFoiCapturada { get; set; }

        public MemoryStream ImagemCapturadaMemoryStream { get; set; }

        /// <summary>
        /// Opens the webcam window on the UI thread; set by the program's start.
        /// </summary>
        public Action AbrirTelaWebCam { get; set; }

        /// <summary>
        /// Shows a message in a balloon of the program's tray icon; set by the program's start.
        /// </summary>
        public Action<string, IconeBalloon> ExibirBalao { get; set; }

        /// <summary>
        /// Resets the capture state, then opens the window. With no window set nothing can be
        /// captured, so the wait ends at once with no image.
        /// </summary>
        public void IniciarTelaWebCam()
        {
            ImagemCapturadaMemoryStream = null;
            ImagemDaWebCamFoiCapturada = AbrirTelaWebCam == null;
            AbrirTelaWebCam?.Invoke();
        }
    }
}

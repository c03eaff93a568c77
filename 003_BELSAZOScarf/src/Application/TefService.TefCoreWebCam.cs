/*
 * Opens the webcam screen through NotificadorUI and busy-waits on ImagemDaWebCamFoiCapturada, then
 * returns the captured stream's bytes, or an empty array when none is set.
 */
using BELSAZO.Scarf.Infrastructure.Logging;
using System.Windows;

namespace BELSAZO.Scarf.Application
{
    public class WebCamService
    {
        public byte[] ExibirTelaDeWebCam()
        {
            NotificadorUI.Instance.IniciarTelaWebCam();

            // There is no delay or timeout: the calling thread spins until the flag is true and
            // never returns otherwise.
            do
            {
                //Aguarda notificação de que Imagem foi capturada
            } while (!NotificadorUI.Instance.ImagemDaWebCamFoiCapturada);

            if (NotificadorUI.Instance.ImagemCapturadaMemoryStream != null)
                return NotificadorUI.Instance.ImagemCapturadaMemoryStream.ToArray();
            else
                return new byte[0];
        }
    }
}

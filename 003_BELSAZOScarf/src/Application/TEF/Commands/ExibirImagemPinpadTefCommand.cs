/*
 * Holds the QR code text and the token for a pinpad image.
 */
namespace BELSAZO.Scarf.Application.TEF.Commands
{
    public class ExibirImagemPinpadTefCommand
    {
        public string QrCode { get; set; }
        public string Token { get; set; }
    }
}

/*
 * Carries a URL string, an integer request id and an untyped object payload, with no logic.
 */
namespace BELSAZO.Scarf.DataContracts.Commands
{
    public class MensagemServiceBusCommand
    {
        public string URL { get; set; }
        public int IdRequisicao { get; set; }
        public object JSONMensagem { get; set; }
    }
}

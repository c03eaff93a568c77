/*
 * Holds one option as a string Id paired with its text content.
 */
namespace SelraBex.BLL
{
    public class OptionItem
    {
        public string Id { get; set; }
        public string Conteudo { get; set; }
    }
}

/*
 * Holds the strings Serie, Automatica and Modelo plus the integer IdModeloNf, with no logic.
 */
namespace BELSAZO.Scarf.DataContracts.ViewModels
{
    public class SerieViewModel
    {
        public string Serie { get; set; }
        public string Automatica { get; set; }
        public string Modelo { get; set; }
        public int IdModeloNf { get; set; }
    }
}

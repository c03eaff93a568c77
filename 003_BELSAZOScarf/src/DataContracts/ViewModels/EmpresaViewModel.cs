/*
 * Flat company record: id, name, CNPJ and an optional byte classification, plus a portal id and
 * portal name.
 */
namespace BELSAZO.Scarf.DataContracts.ViewModels
{
    public class EmpresaViewModel
    {
        public int Id { get; set; }
        public string Nome { get; set; }
        public int IdPortal { get; set; }
        public string NomePortal { get; set; }
        public string CNPJ { get; set; }
        public byte? IdClassificacao { get; set; }
    }
}

namespace BELSAZO.Scarf.Domain.TEF.Comprovante
{
    /// <summary>
    /// Company lines printed at the top of a card-payment slip.
    /// </summary>
    public class EmpresaComprovante
    {
        public string Nome { get; set; }
        public string EnderecoCompleto { get; set; }
        public string DocumentoCompleto { get; set; }
    }
}

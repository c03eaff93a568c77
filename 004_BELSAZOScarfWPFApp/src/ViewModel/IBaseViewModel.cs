namespace BELSAZO.Scarf.WPFApp.ViewModel
{
    /// <summary>
    /// Contrato das view models das telas.
    /// </summary>
    public interface IBaseViewModel
    {
    }
}

namespace BELSAZO.Scarf.WPFApp.ViewModel
{
    /// <summary>
    /// Base das view models das telas.
    /// </summary>
    public class BaseViewModel
    {
    }
}

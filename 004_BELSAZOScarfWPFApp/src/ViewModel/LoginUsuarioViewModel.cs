/*
 * Empty partial view model for the login screen; the constructor sets nothing.
 */
namespace BELSAZO.Scarf.WPFApp.ViewModel
{
    public partial class LoginUsuarioViewModel
    {
        public LoginUsuarioViewModel()
        {
        }
    }
}

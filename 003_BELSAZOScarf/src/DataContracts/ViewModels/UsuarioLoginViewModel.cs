/*
 * User record for login data: id, login, full name, e-mail and two independent supervisor flags.
 */
namespace BELSAZO.Scarf.DataContracts.ViewModels
{
    public class UsuarioLoginViewModel
    {
        public int Id { get; set; }
        public string Login { get; set; }
        public string NomeCompleto { get; set; }
        public string Email { get; set; }
        public bool SupervisorPortal { get; set; }
        public bool SupervisorRede { get; set; }
    }
}

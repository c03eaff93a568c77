/*
 * Groups a login result: a user record, a Guid token, a sequence of portals, an error message, the
 * password and a flag; nothing has a default, so Portais can be null.
 */
using System;
using System.Collections.Generic;

namespace BELSAZO.Scarf.DataContracts.ViewModels
{
    public class LoginViewModel
    {
        public UsuarioLoginViewModel Usuario { get; set; }
        public Guid TokenTemporario { get; set; }
        public IEnumerable<PortalViewModel> Portais { get; set; }
        public string MensagemErro { get; set; }
        public string Senha { get; set; }
        public bool AcessouComDadosCadastrados { get; set; }
    }
}

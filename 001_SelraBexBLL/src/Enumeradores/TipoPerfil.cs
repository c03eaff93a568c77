namespace SelraBex.BLL.Enumeradores
{
    /// <summary>
    /// Controla a incorporação da ViewModel QuasazoView onde cada perfil representa a configuração na View
    /// que contém exibição de dados e controles diferentes
    /// </summary>
    public enum TipoPerfil
    {
        /// <summary>
        /// Quando entrar no método quasaZoNormal do QuasaZoConfig, entra no Perfil Normal
        /// </summary>
        QuasaZoNormal = 0,

        /// <summary>
        /// Quando entrar no método mostraMensagem do QuasaZoConfig, entra no Perfil Mensagem
        /// </summary>
        QuasaZoMensagem = 1,

        /// <summary>
        /// Quando entrar no método configuraQuasaZoMenus do QuasaZoConfig, entra no Perfil Gerencial
        /// </summary>
        QuasaZoGerencial = 2,

        /// <summary>
        /// Profile values are explicit numbers. Keep this one at 3 even if members are reordered.
        /// The profile shown is read back through IDTefViewModel.Perfil and switched with
        /// AlterarPerfil, so a changed number would change the meaning of any stored or compared
        /// profile.
        /// </summary>
        QuasaZoProcessando = 3,

        /// <summary>
        /// Quando entrar no método mostraMensagem do QuasaZoConfig com Atributo TipoMSG.MTI_ALERTA (34), entra no Perfil Mensagem Alerta
        /// </summary>
        QuasaZoMensagemAlerta = 4,

        /// <summary>
        /// Perfil QuasaZoInseirCartao
        /// </summary>
        QuasaZoInserirCartao = 5,

        /// <summary>
        /// Perfil QuasaZoSelecionaOpcao
        /// </summary>
        QuasaZoSelecionaOpcao = 6,

        /// <summary>
        /// Perfil QuasaZoMensagemValidacao
        /// </summary>
        QuasaZoMensagemValidacao = 7
    }
}

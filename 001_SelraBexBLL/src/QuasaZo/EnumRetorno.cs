namespace SelraBex.BLL.QuasaZo
{
    /// <summary>
    /// Códigos de retorno das funções de transação do DPOS.
    /// </summary>
    public enum EnumRetorno
    {
        /// <summary>
        /// Transação efetuada com sucesso (as funções do DPOS devolvem 0).
        /// </summary>
        TransacaoSucesso = 0
    }
}

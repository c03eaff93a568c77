namespace SelraBex.BLL.Validadores
{
    /// <summary>
    /// Estabelece a interface que um validador deve implementar para ser utilizado pelo sistema
    /// </summary>
    public interface IValidador
    {
        /// <summary>
        /// Propriedade get/set que indica um tamanho exato esperado para a entrada
        /// </summary>
        int ExactLength { get; set; }

        /// <summary>
        /// Propriedade get/set que indica o tamanho máximo esperado para a entrada
        /// </summary>
        int MaxLength { get; set; }

        /// <summary>
        /// Propriedade get/set que indica o valor máximo esperado para a entrada
        /// </summary>            
        decimal MaxValue { get; set; }

        /// <summary>
        /// Propriedade get/set que indica o tamanho mínimo esperado para a entrada 
        /// </summary>
        int MinLength { get; set; }

        /// <summary>
        /// Propriedade get/set que indica o valor mínimo esperado para a entrada
        /// </summary>
        decimal MinValue { get; set; }

        /// <summary>
        /// Propriedade get/set que indica a máscara da entrada
        /// </summary>
        string Mask { get; set; }

        /// <summary>
        /// Recupera se a validação foi bem sucedida
        /// </summary>
        bool Success { get; }

        /// <summary>
        /// Recupera o valor que foi validado
        /// </summary>
        string Value { get; }

        /// <summary>
        /// Recupera a mensagem do validador
        /// </summary>
        string Message { get; }

        /// <summary>
        /// Valida a propriedade valor
        /// </summary>
        /// <returns>True, caso o valor seja inválido, false caso seja válido</returns>
        bool ValorValido();

        /// <summary>
        /// Valida a propriedade tamanho
        /// </summary>
        /// <returns>True, caso o tamanho seja inválido, false caso seja válido</returns>
        bool TamanhoValido();

        /// <summary>
        /// Valida a propriedade máscara
        /// </summary>
        /// <returns>True, caso a máscara seja inválida, false caso seja válida</returns>
        bool MascaraValida();

        /// <summary>
        /// Realiza a validação da entrada
        /// </summary>
        /// <param name="valor">O valor contendo a entrada a ser validada</param>
        void Validate( string valor );
    }
}

using System;
using System.Windows;
using SelraBex.BLL.QuasaZo.OperacaoConfiguracao.Classes;
using SelraBex.BLL.Enumeradores;
using SelraBex.BLL.Validadores;

namespace SelraBex.ViewModel
{
    /// <summary>
    /// Contrato para implementação de uma ViewModel
    /// </summary>
    public interface IDTefViewModel
    {
        /// <summary>
        /// Propriedade get/set para o tipo de máscara
        /// </summary>
        TipoMascara InputMask { get; set; }

        /// <summary>
        /// Propriedade get/set para pegar os itens que serão exibidos na lista
        /// </summary>
        ThreadSafeObservableCollection<BLL.OptionItem> Options { get; set; }

        /// <summary>
        /// Nome da máscara
        /// </summary>
        string MaskName { get; }

        /// <summary>
        /// Propriedade get/set para pegar o valor da caixa de input
        /// </summary>
        string InputValue { get; set; }

        /// <summary>
        /// Propriedade get/set para pegar o valor da caixa de input com máscara aplicada
        /// </summary>
        string InputValueWithMask { get; }

        /// <summary>
        /// Propriedade get/set para setar a mensagem da mensagem
        /// </summary>
        string Message { get; set; }

        /// <summary>
        /// Propriedade get/set para setar a mensagem de rodapé
        /// </summary>
        string MessageFooter { get; set; }

        /// <summary>
        /// Recupera o estilo aplicado na mensagem de rodapé
        /// </summary>
        Style MessageFooterStyle { get; }

        /// <summary>
        /// Propriedade indicando o tamanho máximo da caixa de texto
        /// </summary>
        int MaxLength { get; }

        /// <summary>
        /// Propriedade que encapsula a chamada dos métodos de validação
        /// </summary>
        IValidador Validador { get; set; }

        /// <summary>
        /// Propriedade que recupera o perfil em exibição (formato do QuasaZo)
        /// </summary>
        TipoPerfil Perfil { get; }

        /// <summary>
        /// Habilitar o botão
        /// </summary>
        bool OkEnabled { get; set; }

        /// <summary>
        /// Habilitar o botão Cancelar
        /// </summary>
        bool CancelEnabled { get; set; }

        /// <summary>
        /// Habilitar e desabilitar os textbox
        /// </summary>
        bool InputEnabled { get; set; }

        /// <summary>
        /// Habilita desabilita o ListBox
        /// </summary>
        bool OptionEnabled { get; set; }

        /// <summary>
        /// Recupera a visibilidade do input
        /// </summary>
        Visibility InputVisibility { get; }

        /// <summary>
        /// Recupera a visibilidade do Ok
        /// </summary>
        Visibility OkVisibility { get; }

        /// <summary>
        /// Recupera a visibilidade do Cancel
        /// </summary>
        Visibility CancelVisibility { get; }

        /// <summary>
        /// Adiciona um event-handler para o evento InputChanged da classe.
        /// </summary>
        /// <param name="manipulador">Método para invocar quando algum botão da caixa de diálogo for pressionado</param>
        /// <seealso cref="RemoveButtonEvent"/>
        void AddButtonEvent( EventHandler evento );

        /// <summary>
        /// Remove um event-handler para o evento InputFinished da classe
        /// </summary>
        /// <param name="manipulador">Método previamente adicionado como event-handler de InputFinished</param>
        /// <seealso cref="AddButtonEvent"/>
        void RemoveButtonEvent( EventHandler evento );

        /// <summary>
        /// This is the one contract member that triggers a button press from code instead of from
        /// the view. Handlers registered with AddButtonEvent are plain EventHandler delegates and
        /// receive no TipoBotao, so the button that was pressed can only be read afterwards,
        /// through PressionouBotaoOk, PressionouBotaoCancel or Retorno. Callers that need the
        /// outcome should read those members after this call, not in the handler arguments.
        /// </summary>
        void ExecuteButtonClick(TipoBotao tipoBotao);

        /// <summary>
        /// Recupera a visibilidade da mensagem
        /// </summary>
        Visibility MessageVisibility { get; }

        /// <summary>
        /// Recupera a Visbilidade da opção
        /// </summary>
        Visibility OptionVisibility { get; }

        /// <summary>
        /// This is the visibility of the Action area. Retorno documents it as the third QuasaZoNormal
        /// window, alongside OPTION and INPUT, and reports OK or Cancel for it. It has no setter
        /// like the other visibility members, so the contract only exposes it for reading, and it
        /// can only be changed by switching the profile through AlterarPerfil.
        /// </summary>
        Visibility ActionVisibility { get; } 

        /// <summary>
        /// Recupera a visibilidade do rodapé da mensagem
        /// </summary>
        Visibility MessageFooterVisibility { get; }

        /// <summary>
        /// Dá um valor para a propriedade e recupera o valor da propriedade PressionouTecla
        /// que diz se o usuário selecionou o botão Ok do Input
        /// </summary>
        bool PressionouTecla { get; set; }

        /// <summary>
        /// Propriedade que armazena se o usuário quando a aplicação da tela de mensagem que deve apenas ser mostrada e aguardada uma tecla.
        /// </summary>
        bool AguardarQualquerTecla { get; set; }

        /// <summary>
        /// Dá um valor para a propriedade e recupera o valor da propriedade PressionouOk
        /// que diz se o usuário selecionou o botão Ok do Input
        /// </summary>
        bool PressionouBotaoOk { get; set; }

        /// <summary>
        /// Dá um valor para a propriedade e recupera o valor da propriedade PressionouCancel
        /// que diz se o usuário selecionou o botão Cancela do Input
        /// </summary>
        bool PressionouBotaoCancel { get; set; }

        /// <summary>
        /// Encapsula o método que altera o perfil em exibição
        /// </summary>
        /// <param name="perfil">O perfil em questão</param>
        void AlterarPerfil( TipoPerfil perfil );

        /// <summary>
        /// Recupera a opção selecionada pelo usuário na tela em questão
        /// </summary>
        /// <returns>Resposta do usuário</returns>
        string Resposta();

        /// <summary>
        /// Retorna se o usuário pressionou OK ou Cancelar nos perfis de QuasaZoNormal, na janela de OPTION, Action ou INPUT
        /// </summary>
        /// <param name="espera">True se a chamada da view é bloqueante.</param>
        /// <returns>1 = Pressionou OK, 0 = Pressionou Cancelar, -1 = Não apertou nada (Bloqueado)</returns>
        int Retorno( bool esperaInput );

        /// <summary>
        /// Atualiza e força o redesenho da tela
        /// </summary>
        void UpdateView();

        /// <summary>
        /// Exibe o formulário
        /// </summary>
        void ShowForm();

        /// <summary>
        /// This member receives the error text directly instead of reading Validador.Message.
        /// Callers must therefore pass the message they want shown, for example the one from a
        /// failed Validate call. It is a separate member from Message and MessageFooter, so writing
        /// either of those properties does not go through this method.
        /// </summary>
        void MostraMensagemErro(string MensagemValorInvalido);
    }
}

/*
 * Holds the state of the QuasaZo screen and tells the window which parts to show. AlterarPerfil
 * picks the profile, and every visibility is derived from it; Message, MessageFooter, Validador
 * and InputValue fill the screen, and ShowForm shows the window without blocking. A click goes
 * through ExecuteButtonClick, which validates OK, sets PressionouBotaoOk or PressionouBotaoCancel,
 * runs the added handlers and sets PressionouTecla; the waiting code then reads Retorno and
 * Resposta. CloseWindow ends the window, and UpdateView makes pending binding changes appear.
 */
using System;
using System.Windows;
using System.Windows.Threading;
using SelraBex.BLL;
using SelraBex.BLL.Enumeradores;
using SelraBex.BLL.Extension;
using SelraBex.BLL.QuasaZo.OperacaoConfiguracao.Classes;
using SelraBex.BLL.Validadores;
using SelraBex.View;

namespace SelraBex.ViewModel
{
    /// <summary>
    /// Tela do QuasaZo: mensagem, rodapé, caixa de entrada (com máscara), lista de opções e OK/Cancelar,
    /// exibidos conforme o perfil (TipoPerfil).
    /// </summary>
    public class QuasaZoViewModel : BindableClass, IDTefViewModel
    {
        /// <summary>
        /// Created by the first ShowForm and reused until CloseWindow clears it.
        /// </summary>
        private QuasaZoWindow _janela;
        private EventHandler _eventosBotao;
        private TipoMascara _inputMask;
        private ThreadSafeObservableCollection<OptionItem> _options = new ThreadSafeObservableCollection<OptionItem>();
        private OptionItem _opcaoSelecionada;
        private string _inputValue = "";
        private string _message = "";
        private string _messageFooter = "";
        /// <summary>
        /// Picks the footer's error style; the MessageFooter setter clears it, and
        /// MostraMensagemErro sets it again after that.
        /// </summary>
        private bool _erroValidacao;
        private IValidador _validador;
        private TipoPerfil _perfil;
        private bool _okEnabled = true;
        private bool _cancelEnabled = true;
        private bool _inputEnabled = true;
        private bool _optionEnabled = true;

        public TipoMascara InputMask
        {
            get { return _inputMask; }
            set { _inputMask = value; NotifyPropertyChanged(); NotifyPropertyChanged(nameof(MaskName)); }
        }

        public ThreadSafeObservableCollection<OptionItem> Options
        {
            get { return _options; }
            set { _options = value; NotifyPropertyChanged(); }
        }

        /// <summary>
        /// Opção escolhida na lista: o seu código passa para a caixa de entrada.
        /// </summary>
        public OptionItem OpcaoSelecionada
        {
            get { return _opcaoSelecionada; }
            set
            {
                _opcaoSelecionada = value;
                NotifyPropertyChanged();
                // A null selection leaves the typed value as it is; otherwise OK validates and
                // returns the option's code, e.g. "2" for (2,CREDITO).
                if (value != null)
                    InputValue = value.Id;
            }
        }

        /// <summary>
        /// Nome da máscara de TextBoxQuasaZo (Inteiro, Decimal, Data...).
        /// </summary>
        public string MaskName
        {
            get { return InputMask.GetDescription(); }
        }

        public string InputValue
        {
            get { return _inputValue; }
            set { _inputValue = value; NotifyPropertyChanged(); NotifyPropertyChanged(nameof(InputValueWithMask)); }
        }

        /// <summary>
        /// A caixa de texto aplica a máscara enquanto se digita, logo o valor já está mascarado.
        /// </summary>
        public string InputValueWithMask
        {
            get { return InputValue; }
        }

        /// <summary>
        /// No perfil de seleção de opção a mensagem é a lista "(1,DEBITO)#(2,CREDITO)", que preenche Options.
        /// </summary>
        public string Message
        {
            get { return _message; }
            set
            {
                _message = value;
                // Perfil is read at the moment of the set, so AlterarPerfil(QuasaZoSelecionaOpcao)
                // must come before the message for the option list to be built.
                if (Perfil == TipoPerfil.QuasaZoSelecionaOpcao)
                    CarregaOpcoes(value);
                NotifyPropertyChanged();
            }
        }

        public string MessageFooter
        {
            get { return _messageFooter; }
            set
            {
                _messageFooter = value;
                // A new footer uses the plain style by default; an error footer must go through
                // MostraMensagemErro.
                _erroValidacao = false;
                NotifyPropertyChanged();
                NotifyPropertyChanged(nameof(MessageFooterStyle));
            }
        }

        public Style MessageFooterStyle
        {
            get { return (Style)BLL.QuasaZo.QuasaZo.UserControlStyles[_erroValidacao ? "MessageFooterErroStyle" : "MessageFooterStyle"]; }
        }

        public int MaxLength
        {
            get { return Validador != null ? Validador.MaxLength : 0; }
        }

        public IValidador Validador
        {
            get { return _validador; }
            set { _validador = value; NotifyPropertyChanged(); NotifyPropertyChanged(nameof(MaxLength)); }
        }

        public TipoPerfil Perfil
        {
            get { return _perfil; }
        }

        public bool OkEnabled
        {
            get { return _okEnabled; }
            set { _okEnabled = value; NotifyPropertyChanged(); }
        }

        public bool CancelEnabled
        {
            get { return _cancelEnabled; }
            set { _cancelEnabled = value; NotifyPropertyChanged(); }
        }

        public bool InputEnabled
        {
            get { return _inputEnabled; }
            set { _inputEnabled = value; NotifyPropertyChanged(); }
        }

        public bool OptionEnabled
        {
            get { return _optionEnabled; }
            set { _optionEnabled = value; NotifyPropertyChanged(); }
        }

        public Visibility InputVisibility
        {
            get { return Visivel(Perfil == TipoPerfil.QuasaZoNormal || Perfil == TipoPerfil.QuasaZoGerencial || Perfil == TipoPerfil.QuasaZoSelecionaOpcao); }
        }

        public Visibility OkVisibility
        {
            // OK shows wherever the input does, and also in the two message-only profiles, where
            // Cancel is hidden and OK is the only button.
            get { return Visivel(ActionVisibility == Visibility.Visible || Perfil == TipoPerfil.QuasaZoMensagemAlerta || Perfil == TipoPerfil.QuasaZoMensagemValidacao); }
        }

        /// <summary>
        /// Cancelar fica disponível também enquanto o terminal processa, para a DPOS ler o cancelamento (OperacaoCancelada).
        /// </summary>
        public Visibility CancelVisibility
        {
            get { return Visivel(Perfil != TipoPerfil.QuasaZoMensagemAlerta && Perfil != TipoPerfil.QuasaZoMensagemValidacao); }
        }

        public Visibility MessageVisibility
        {
            get { return Visivel(Perfil != TipoPerfil.QuasaZoSelecionaOpcao); }
        }

        public Visibility OptionVisibility
        {
            get { return Visivel(Perfil == TipoPerfil.QuasaZoSelecionaOpcao); }
        }

        public Visibility ActionVisibility
        {
            get { return InputVisibility; }
        }

        public Visibility MessageFooterVisibility
        {
            get { return Visivel(!string.IsNullOrEmpty(MessageFooter)); }
        }

        /// <summary>
        /// Set by OK and Cancel, and by any key in the window while AguardarQualquerTecla is true;
        /// no method here clears it.
        /// </summary>
        public bool PressionouTecla { get; set; }

        public bool AguardarQualquerTecla { get; set; }

        public bool PressionouBotaoOk { get; set; }

        public bool PressionouBotaoCancel { get; set; }

        public void AddButtonEvent(EventHandler evento)
        {
            _eventosBotao += evento;
        }

        public void RemoveButtonEvent(EventHandler evento)
        {
            _eventosBotao -= evento;
        }

        public void RemoveAllButtonEvents()
        {
            _eventosBotao = null;
        }

        /// <summary>
        /// OK valida a entrada (quando visível) e só prossegue se válida; OK e Cancelar chamam os
        /// manipuladores adicionados e liberam a espera do QuasaZo (PressionouTecla).
        /// </summary>
        public void ExecuteButtonClick(TipoBotao tipoBotao)
        {
            if (tipoBotao == TipoBotao.Ok)
            {
                // Validation runs only when the input box is shown; a null value is validated as
                // empty text.
                if (InputVisibility == Visibility.Visible && Validador != null)
                {
                    Validador.Validate(InputValue ?? "");
                    if (!Validador.Success)
                    {
                        // Returns without touching the flags or PressionouTecla, so the wait goes
                        // on and the operator can correct the value.
                        MostraMensagemErro(Validador.Message);
                        return;
                    }
                }
                PressionouBotaoOk = true;
                PressionouBotaoCancel = false;
            }
            else if (tipoBotao == TipoBotao.Cancel)
            {
                PressionouBotaoCancel = true;
                PressionouBotaoOk = false;
            }

            // Handlers run before PressionouTecla is set, so they see the new Ok and Cancel flags
            // before the wait is released.
            _eventosBotao?.Invoke(this, EventArgs.Empty);
            PressionouTecla = true;
        }

        public void AlterarPerfil(TipoPerfil perfil)
        {
            _perfil = perfil;
            _erroValidacao = false;
            // Options are kept only in the selection profile; switching away empties the list, and
            // the change is reported on the thread that created the collection.
            if (perfil != TipoPerfil.QuasaZoSelecionaOpcao)
                Options.Clear();
            // An empty property name refreshes every binding, since all visibilities depend on
            // Perfil.
            NotifyPropertyChanged(string.Empty);
        }

        public string Resposta()
        {
            return InputValue ?? "";
        }

        /// <summary>
        /// Com esperaInput, OK só conta com a entrada validada.
        /// </summary>
        public int Retorno(bool esperaInput)
        {
            // Cancel is checked before OK. The result is 1 for accepted, 0 for refused or for OK
            // with failed validation when esperaInput is true, and -1 when no button has been
            // pressed yet. For example, OK with a validator whose Success is false gives 0 when
            // esperaInput is true and 1 otherwise.
            if (PressionouBotaoCancel)
                return 0;
            if (PressionouBotaoOk)
                return (!esperaInput || Validador == null || Validador.Success) ? 1 : 0;
            return -1;
        }

        public void UpdateView()
        {
            NotifyPropertyChanged(string.Empty);
            // The empty delegate is queued at Render priority, so the calling thread's dispatcher
            // first runs pending work of that priority or higher, such as binding and layout
            // updates, before Invoke returns.
            Dispatcher.CurrentDispatcher.Invoke(DispatcherPriority.Render, new Action(delegate { }));
        }

        /// <summary>
        /// Exibe a janela (sem bloquear) na thread que chama, cujo Dispatcher o QuasaZo bombeia enquanto aguarda.
        /// </summary>
        public void ShowForm()
        {
            // One window per view model; a window closed by CloseWindow is dropped, because WPF
            // cannot show a closed window again.
            if (_janela == null)
                _janela = new QuasaZoWindow { DataContext = this };
            NotifyPropertyChanged(string.Empty);
            // Show returns at once, unlike ShowDialog; Activate brings an already visible window
            // to the front.
            if (!_janela.IsVisible)
                _janela.Show();
            _janela.Activate();
        }

        public void CloseWindow()
        {
            if (_janela != null)
            {
                // FecharPeloCodigo lets this close pass through Window_Closing instead of being
                // turned into Cancel.
                _janela.FecharPeloCodigo();
                _janela = null;
            }
        }

        public void MostraMensagemErro(string MensagemValorInvalido)
        {
            MessageFooter = MensagemValorInvalido;
            // Set after MessageFooter because that setter clears the flag; the extra notification
            // switches the footer to the error style.
            _erroValidacao = true;
            NotifyPropertyChanged(nameof(MessageFooterStyle));
        }

        private void CarregaOpcoes(string opcoes)
        {
            Options.Clear();
            foreach (var opcao in (opcoes ?? "").Split('#'))
            {
                // Each entry looks like (id,text), with the id between the first character and the
                // first comma. E.g. "(2,CREDITO)" has its comma at index 2, giving Id "2" and
                // Conteudo "CREDITO" once the closing parenthesis is trimmed. Entries without a
                // comma after the first character, such as the empty one left by a trailing #, are
                // skipped.
                int virgula = opcao.IndexOf(',');
                if (virgula > 0)
                    Options.Add(new OptionItem { Id = opcao.Substring(1, virgula - 1).Trim(), Conteudo = opcao.Substring(virgula + 1).TrimEnd(')').Trim() });
            }
        }

        private static Visibility Visivel(bool visivel)
        {
            return visivel ? Visibility.Visible : Visibility.Collapsed;
        }
    }
}

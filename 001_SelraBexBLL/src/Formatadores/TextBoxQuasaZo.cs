using System;
using System.Threading;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;

namespace SelraBex.BLL.Formatadores
{
    /// <summary>
    /// Classe para manipulação de funcoes dos TextBox.
    /// </summary>
    public static class TextBoxQuasaZo
    {
        /// <summary>
        /// Apresenta se o valor deste controle deixara selecionado quando ele tiver o foco.
        /// 
        /// Este controle atende apenas os controles da WPF TextBox e PasswordBox.
        /// </summary>
        public static bool GetSelecionaTudo(DependencyObject d)
        {
            // Only TextBox and PasswordBox react to this property. Other element types accept the
            // value but nothing happens.
            return (bool)d.GetValue(SelecionaTudoProperty);
        }

        /// <summary>
        /// Altera conforme o valor informado se este controle selecionara todo o valor do texto quando tiver o foco.
        /// 
        /// Este controle atende apenas os controles da WPF TextBox e PasswordBox.
        /// </summary>
        public static void SetSelecionaTudo(DependencyObject d, bool value)
        {
            d.SetValue(SelecionaTudoProperty, value);
        }

        /// <summary>
        /// Evento disparado quando a propriedade SelecionaTudo for alterada.
        /// </summary>
        private static void SelecionaTudoAlterado(DependencyObject sender, DependencyPropertyChangedEventArgs e)
        {
            //tratar textbox
            var textBox = sender as TextBox;
            if (textBox != null)
            {
                if ((bool)e.NewValue)
                {
                    // GotFocus covers focus that arrives by keyboard, such as Tab, and selects the
                    // whole text.
                    textBox.AddHandler(UIElement.GotFocusEvent, new RoutedEventHandler(EventoSelecionaTudo));
                    // The left click is intercepted in the Preview phase. Without this, the normal
                    // click handling would place the caret and undo the selection made on focus.
                    textBox.AddHandler(UIElement.PreviewMouseLeftButtonDownEvent, new RoutedEventHandler(EventoSelecionaTudoHandled));
                }
                else
                {
                    // A new delegate for the same static method compares equal, so this removes
                    // the handler added above.
                    textBox.RemoveHandler(UIElement.GotFocusEvent, new RoutedEventHandler(EventoSelecionaTudo));
                    textBox.RemoveHandler(UIElement.PreviewMouseLeftButtonDownEvent, new RoutedEventHandler(EventoSelecionaTudoHandled));
                }
                // A TextBox is handled here, so the PasswordBox check below is skipped.
                return;
            }

            //tratar passwordbox
            var passwordBox = sender as PasswordBox;
            if (passwordBox != null)
            {
                if ((bool)e.NewValue)
                {
                    passwordBox.AddHandler(UIElement.GotFocusEvent, new RoutedEventHandler(EventoSelecionaTudo));
                    passwordBox.AddHandler(UIElement.PreviewMouseLeftButtonDownEvent, new RoutedEventHandler(EventoSelecionaTudoHandled));
                }
                else
                {
                    passwordBox.RemoveHandler(UIElement.GotFocusEvent, new RoutedEventHandler(EventoSelecionaTudo));
                    passwordBox.RemoveHandler(UIElement.PreviewMouseLeftButtonDownEvent, new RoutedEventHandler(EventoSelecionaTudoHandled));
                }
            }
        }

        /// <summary>
        /// Evento para tratar o funcionamento da propriedade SelecionaTudoProperty.
        /// </summary>
        private static void EventoSelecionaTudo(object sender, RoutedEventArgs e)
        {
            var textBox = sender as TextBox;
            if (textBox != null)
                textBox.SelectAll();
            else
            {
                var passwordBox = sender as PasswordBox;
                if (passwordBox != null)
                    passwordBox.SelectAll();
            }
        }

        /// <summary>
        /// Evento para tratar o funcionamento da propriedade SelecionaTudoProperty que o texto sera pintado mesmo se este clicou com o botao esquerdo do mouse.
        /// </summary>
        private static void EventoSelecionaTudoHandled(object sender, RoutedEventArgs e)
        {
            var textBox = sender as TextBox;
            if (textBox != null)
            {
                // Marking the click as handled stops the control from positioning the caret. For
                // that reason focus and selection are then applied by hand.
                e.Handled = true;
                textBox.Focus();
                textBox.SelectAll();
            }
            else
            {
                var passwordBox = sender as PasswordBox;
                if (passwordBox != null)
                {
                    e.Handled = true;
                    passwordBox.Focus();
                    passwordBox.SelectAll();
                }
            }
        }

        /// <summary>
        /// Apresenta se este controle atuaraliza o seu Binding quando o controle perder o foco.
        /// </summary>
        public static bool GetAtualizaFonte(DependencyObject d)
        {
            return (bool)d.GetValue(AtualizaFonteProperty);
        }
        /// <summary>
        /// Altera conforme o valor informado se este controle atualizara o seu Binding quando o controle perder o foco.
        /// </summary>
        public static void SetAtualizaFonte(DependencyObject d, bool value)
        {
            d.SetValue(AtualizaFonteProperty, value);
        }
        /// <summary>
        /// Evento disparado quando a propriedade AtualizarFonte for alterada.
        /// </summary>
        private static void AtualizaFonteAlterado(DependencyObject sender, DependencyPropertyChangedEventArgs e)
        {
            var elemento = sender as UIElement;
            if (elemento != null)
            {
                // The handler runs on every loss of keyboard focus. It pushes the text to the
                // source even when the binding's own trigger would not.
                if ((bool)e.NewValue)
                    elemento.AddHandler(UIElement.LostKeyboardFocusEvent, new RoutedEventHandler(EventoAtualizaFonte));
                else
                    elemento.RemoveHandler(UIElement.LostKeyboardFocusEvent, new RoutedEventHandler(EventoAtualizaFonte));
            }
        }
        /// <summary>
        /// Evento para tratar o funcionamento da propriedade AtualizarFonteProperty.
        /// </summary>
        private static void EventoAtualizaFonte(object sender, RoutedEventArgs e)
        {
            // Only TextBox is updated. Other elements with this property set get the handler, but
            // it does nothing for them.
            var textBox = sender as TextBox;
            if (textBox != null)
            {
                var dependencyProperty = TextBox.TextProperty;
                var bindingExpression = textBox.GetBindingExpression(dependencyProperty);
                if (bindingExpression != null) 
                    bindingExpression.UpdateSource();
            }
        }


        /// <summary>
        /// Apresenta o número de casas decimais da máscara deste controle para decimais possíveis negativos.
        /// </summary>
        public static int GetMascaraCasasDecimaisPossivelNegativo(DependencyObject d)
        {
            return (int)d.GetValue(MascaraCasasDecimaisPossivelNegativoProperty);
        }
        /// <summary>
        /// Altera conforme o valor informado o número de casas decimais da máscara deste controle para decimais possíveis negativos.
        /// </summary>
        public static void SetMascaraCasasDecimaisPossivelNegativo(DependencyObject d, int value)
        {
            d.SetValue(MascaraCasasDecimaisPossivelNegativoProperty, value);
        }

        /// <summary>
        /// Apresenta o número de casas decimais da máscara deste controle.
        /// </summary>
        public static int GetMascaraCasasDecimais(DependencyObject d)
        {
            return (int)d.GetValue(MascaraCasasDecimaisProperty);
        }
        /// <summary>
        /// Altera conforme o valor informado o número de casas decimais da máscara deste controle.
        /// </summary>
        public static void SetMascaraCasasDecimais(DependencyObject d, int value)
        {
            d.SetValue(MascaraCasasDecimaisProperty, value);
        }

        /// <summary>
        /// Evento invocado quando a propriedade MascaraCasasDecimais for alterada.
        /// </summary>
        private static void MascaraCasasDecimaisAlterado(DependencyObject sender, DependencyPropertyChangedEventArgs e)
        {
            var elemento = sender as UIElement;
            if (elemento != null)
            {
                // Removing before adding keeps exactly one handler however many times the property
                // changes. Without it, each change would stack another UpdateSource call.
                elemento.RemoveHandler(UIElement.LostKeyboardFocusEvent, new RoutedEventHandler(EventoMascaraCasasDecimais));
                elemento.AddHandler(UIElement.LostKeyboardFocusEvent, new RoutedEventHandler(EventoMascaraCasasDecimais));
            }
        }

        /// <summary>
        /// Evento para tratar a máscara de queda de foco que caso tenha alterações seja retroalimentado na propriedade Text controle.
        /// </summary>
        private static void EventoMascaraCasasDecimais(object sender, RoutedEventArgs e)
        {
            var textBox = sender as TextBox;
            if (textBox != null)
            {
                var dependencyProperty = TextBox.TextProperty;
                var textoBind = textBox.GetBindingExpression(dependencyProperty);
                if (textoBind != null) textoBind.UpdateSource();
            }
        }

        /// <summary>
        /// Evento invocado quando a propriedade MascaraCasasDecimaisPossivelNegativo for alterada.
        /// </summary>
        private static void MascaraCasasDecimaisPossivelNegativoAlterado(DependencyObject sender, DependencyPropertyChangedEventArgs e)
        {
            var elemento = sender as UIElement;
            if (elemento != null)
            {
                // Remove-then-add keeps a single handler per element, as for MascaraCasasDecimais.
                elemento.RemoveHandler(UIElement.LostKeyboardFocusEvent, new RoutedEventHandler(EventoMascaraCasasDecimaisPossivelNegativo));
                elemento.AddHandler(UIElement.LostKeyboardFocusEvent, new RoutedEventHandler(EventoMascaraCasasDecimaisPossivelNegativo));
            }
        }

        /// <summary>
        /// Evento para tratar a máscara de queda de foco que caso tenha alterações seja retroalimentado na propriedade Text controle.
        /// </summary>
        private static void EventoMascaraCasasDecimaisPossivelNegativo(object sender, RoutedEventArgs e)
        {
            var textBox = sender as TextBox;
            if (textBox != null)
            {
                var dependencyProperty = TextBox.TextProperty;
                var textoBind = textBox.GetBindingExpression(dependencyProperty);
                if (textoBind != null) textoBind.UpdateSource();
            }
        }


        /// <summary>
        /// Apresenta a máscara a estar aplicada para este controle.
        /// </summary>
        public static string GetMascara(DependencyObject d)
        {
            return (string)d.GetValue(MascaraProperty);
        }

        /// <summary>
        /// Altera conforme o valor informado uma máscara a estar aplicada para este controle.
        /// </summary>
        public static void SetMascara(DependencyObject d, string value)
        {
            d.SetValue(MascaraProperty, value);
        }

        /// <summary>
        /// Evento disparado quando a propriedade Mascara for alterada.
        /// </summary>
        private static void MascaraAlterada(DependencyObject sender, DependencyPropertyChangedEventArgs e)
        {
            var textBox = sender as TextBox;
            if (textBox != null)
            {
                //remover máscaras
                RemoveTodasMascaras(textBox);

                //atribuir máscara conforme valor
                var mascara = ((string)e.NewValue).ToLower();
                switch (mascara)
                {
                    case "inteiro":
                        textBox.AddHandler(TextBoxBase.TextChangedEvent,new RoutedEventHandler(EventoMascaraInteiro));
                        textBox.HorizontalContentAlignment = HorizontalAlignment.Left;
                        break;
                    case "decimal":
                        textBox.AddHandler(TextBoxBase.TextChangedEvent,new RoutedEventHandler(EventoMascaraDecimal));
                        textBox.HorizontalContentAlignment = HorizontalAlignment.Right;
                        break;
                    case "decimal_possivel_negativo":
                        textBox.AddHandler(TextBoxBase.TextChangedEvent,new RoutedEventHandler(EventoMascaraDecimalPossivelNegativo));
                        textBox.HorizontalContentAlignment = HorizontalAlignment.Right;
                        break;
                    case "data":
                        textBox.AddHandler(TextBoxBase.TextChangedEvent, new RoutedEventHandler(EventoMascaraData));
                        textBox.HorizontalContentAlignment = HorizontalAlignment.Left;
                        break;
                    case "hora":
                        textBox.AddHandler(TextBoxBase.TextChangedEvent, new RoutedEventHandler(EventoMascaraHora));
                        textBox.HorizontalContentAlignment = HorizontalAlignment.Left;
                        break;
                    case "cep":
                        textBox.AddHandler(TextBoxBase.TextChangedEvent, new RoutedEventHandler(EventoMascaraCep));
                        textBox.HorizontalContentAlignment = HorizontalAlignment.Left;
                        break;
                    case "telefone":
                        textBox.AddHandler(TextBoxBase.TextChangedEvent,new RoutedEventHandler(EventoMascaraTelefone));
                        textBox.HorizontalContentAlignment = HorizontalAlignment.Left;
                        break;
                };
            }
        }

        /// <summary>
        /// Remove todas as máscaras atribuídas as eventos existentes no controle TextBox.
        /// </summary>
        private static void RemoveTodasMascaras(TextBox textBox)
        {
            textBox.RemoveHandler(TextBoxBase.TextChangedEvent,
                                  new RoutedEventHandler(EventoMascaraDecimal));
            textBox.RemoveHandler(TextBoxBase.TextChangedEvent,
                                  new RoutedEventHandler(EventoMascaraInteiro));
            textBox.RemoveHandler(TextBoxBase.TextChangedEvent,
                                  new RoutedEventHandler(EventoMascaraDecimalPossivelNegativo));
            textBox.RemoveHandler(TextBoxBase.TextChangedEvent,
                                  new RoutedEventHandler(EventoMascaraData));
            textBox.RemoveHandler(TextBoxBase.TextChangedEvent,
                                  new RoutedEventHandler(EventoMascaraHora));
            textBox.RemoveHandler(TextBoxBase.TextChangedEvent,
                                  new RoutedEventHandler(EventoMascaraCep));
            textBox.RemoveHandler(TextBoxBase.TextChangedEvent,
                                  new RoutedEventHandler(EventoMascaraTelefone));
        }

        /// <summary>
        /// Evento para tratar ao ser digitado retirar carácteres não numéricos e não deixar colocar o ponto decimal.
        /// </summary>
        private static void EventoMascaraInteiro(object sender, System.EventArgs e)
        {
            var textBox = sender as TextBox;
            var texto = RemoveTodosNaoDigitos(textBox.Text);
            // Setting Text raises TextChanged again, so this handler reruns on its own output.
            // Stripping non-digits is idempotent, so the second pass changes nothing.
            textBox.Text = texto;
            // Rewriting Text moves the caret, so it is put back at the end to let typing continue.
            textBox.CaretIndex = textBox.Text.Length;
        }
        /// <summary>
        /// Evento para tratar ao ser digitado retirar carácteres não numéricos e formatar o valor com as casas decimais da máscara.
        /// </summary>
        private static void EventoMascaraDecimal(object sender, System.EventArgs e)
        {
            var textBox = sender as TextBox;
            var texto = RemoveTodosNaoDigitos(textBox.Text);
            //pegar quantidade de pontos decimais
            var casasDecimais = (int)textBox.GetValue(MascaraCasasDecimaisProperty) + 1;

            // Every digit typed shifts the value left. With 2 places, casasDecimais is 3; "12345"
            // is divided by 10^2, giving 123.45, and is shown with 2 decimals. The +1 and -1
            // cancel out.
            texto = Conversor.DecimalToString(Conversor.ToDecimalDef(texto, decimal.Zero) / (decimal)Math.Pow(10d, casasDecimais - 1), casasDecimais - 1);

            textBox.Text = texto;
            //Coloca cursor no final do textbox
            textBox.CaretIndex = textBox.Text.Length;
        }

        /// <summary>
        /// Inserts the culture's currency separator before the last N digits, where N is
        /// MascaraCasasDecimaisPossivelNegativo. With N=2 and a comma separator: "12" stays "12",
        /// "123" becomes "1,23" and "1234" becomes "12,34".
        /// </summary>
        private static void EventoMascaraDecimalPossivelNegativo(object sender, System.EventArgs e)
        {
            var textBox = sender as TextBox;
            var texto = RemoveTodosNaoDigitosPossivelNegativo(textBox.Text);
            var casasDecimais = (int)textBox.GetValue(MascaraCasasDecimaisPossivelNegativoProperty) + 1;
            // Text shorter than N+1 characters is left without a separator.
            if (texto.Length < casasDecimais)
            {
                textBox.Text = texto;
            }
            else if (texto.Length == casasDecimais)
            {
                // At exactly N+1 characters the separator goes after the first character.
                texto = texto.Insert(1, Thread.CurrentThread.CurrentCulture.NumberFormat.CurrencyDecimalSeparator);
                textBox.Text = texto;
            }
            else
            {
                texto = texto.Insert(texto.Length - (casasDecimais - 1), Thread.CurrentThread.CurrentCulture.NumberFormat.CurrencyDecimalSeparator);
                textBox.Text = texto;
            }
            //Coloca cursor no final do textbox
            textBox.CaretIndex = textBox.Text.Length;
        }

        /// <summary>
        /// Evento para tratar ao ser digitado uma mascara de data.
        /// Ex: 24092008 para 24/09/2008 ou 240908 para 24/09/08 ou 2408 para 24/08
        /// </summary>
        private static void EventoMascaraData(object sender, RoutedEventArgs e)
        {
            var textBox = sender as TextBox;
            var texto = RemoveTodosNaoDigitos(textBox.Text);
            var cultureInfo = Thread.CurrentThread.CurrentCulture;
            var totalCaracteres = texto.Length;

            // Up to two digits are left as typed. Three or four digits are read as day/month, for
            // example "2408" becomes "24/08".
            if (totalCaracteres <= 2)
            {
                textBox.Text = texto;
            }
            else if (totalCaracteres <= 4)
            {
                texto = texto.Insert(2, cultureInfo.DateTimeFormat.DateSeparator);
                textBox.Text = texto;
            }
            else 
            {
                // Digits beyond 8 are dropped, so the longest result is dd/mm/yyyy.
                if (totalCaracteres > 8)
                    texto = texto.Remove(8);

                texto = texto.Insert(2, cultureInfo.DateTimeFormat.DateSeparator);
                // Position 5 counts the separator already inserted at 2. This relies on the
                // separator being one character long. Example: "24092008" becomes "24/09/2008".
                texto = texto.Insert(5, cultureInfo.DateTimeFormat.DateSeparator);

                textBox.Text = texto;
            }
            //Coloca cursor no final do textbox
            textBox.CaretIndex = textBox.Text.Length;
        }

        /// <summary>
        /// Evento para tratar ao ser digitado uma mascara de hora.
        /// Ex: 235900 para 23:59:00 ou 2359 para 23:59
        /// </summary>
        private static void EventoMascaraHora(object sender, RoutedEventArgs e)
        {
            var textBox = sender as TextBox;
            var texto = RemoveTodosNaoDigitos(textBox.Text);
            var cultureInfo = Thread.CurrentThread.CurrentCulture;
            var totalCaracteres = texto.Length;

            if (totalCaracteres <= 2)
            {
                textBox.Text = texto;
            }
            else if (totalCaracteres <= 4)
            {
                texto = texto.Insert(2, cultureInfo.DateTimeFormat.TimeSeparator);
                textBox.Text = texto;
            }
            else
            {
                // Digits beyond 6 are dropped, so the longest result is hh:mm:ss, for example
                // "235900" becomes "23:59:00".
                if (totalCaracteres > 6)
                    texto = texto.Remove(6);

                texto = texto.Insert(2, cultureInfo.DateTimeFormat.TimeSeparator);
                texto = texto.Insert(5, cultureInfo.DateTimeFormat.TimeSeparator);
                textBox.Text = texto;
            }
            //Coloca cursor no final do textbox
            textBox.CaretIndex = textBox.Text.Length;
        }

        /// <summary>
        /// Evento para tratar ao ser digitado uma mascara de cep.
        /// Ex: NNNNNNNN para NNNNN-NNN
        /// </summary>
        private static void EventoMascaraCep(object sender, RoutedEventArgs e)
        {
            // Formatting applies only under the pt-BR culture. In other cultures the text is left
            // exactly as typed.
            if (Thread.CurrentThread.CurrentCulture.TextInfo.CultureName == "pt-BR")
            {
                var textBox = sender as TextBox;
                if (textBox != null)
                {
                    var texto = RemoveTodosNaoDigitos(textBox.Text);
                    var totalCaracteres = texto.Length;
                    // A ninth digit is removed from the end, which keeps at most 8 digits.
                    if (totalCaracteres > 8)
                        texto = texto.Remove(totalCaracteres - 1);

                    // The hyphen goes after the fifth digit once there are six or more, for
                    // example "12345678" becomes "12345-678".
                    if (totalCaracteres >= 6)
                        texto = texto.Insert(5, "-");

                    textBox.Text = texto;
                    //Coloca cursor no final do textbox
                    textBox.CaretIndex = textBox.Text.Length;
                }
            }
        }

        /// <summary>
        /// Evento para tratar ao ser digitado uma mascara de telefone.
        /// Ex: 11 dígitos para (DD)NNNNN-NNNN, 10 dígitos para (DD)NNNN-NNNN, 9 dígitos para NNNNN-NNNN ou 8 dígitos para NNNN-NNNN
        /// </summary>
        private static void EventoMascaraTelefone(object sender, System.EventArgs e)
        {
            var textBox = sender as TextBox;
            var texto = RemoveTodosNaoDigitos(textBox.Text);
            var totalCaracteres = texto.Length;

            // With 11 digits, "11987654321" goes through "1198765-4321" and "11)98765-4321" to
            // "(11)98765-4321". Each insert index counts the characters added before it.
            if (totalCaracteres >= 11)
            {
                if (totalCaracteres > 11)
                    texto = texto.Remove(11);

                texto = texto.Insert(texto.Length - 4, "-");
                texto = texto.Insert(texto.Length - 10, ")");
                texto = texto.Insert(texto.Length - 13, "(");

                textBox.Text = texto;
            }
            else if (totalCaracteres >= 10)
            {
                // With 10 digits, "1187654321" goes through "118765-4321" and "11)8765-4321" to
                // "(11)8765-4321".
                texto = texto.Insert(texto.Length - 4, "-");
                texto = texto.Insert(texto.Length - 9, ")");
                texto = texto.Insert(0, "(");
                textBox.Text = texto;
            }
            else if (totalCaracteres >= 4)
            {
                // A hyphen goes before the last four digits, so "987654321" becomes "98765-4321".
                // Fewer than 4 digits leave Text untouched.
                texto = texto.Insert(texto.Length - 4, "-");
                textBox.Text = texto;
            }
            //Coloca cursor no final do textbox
            textBox.CaretIndex = textBox.Text.Length;
        }

        /// <summary>
        /// Retira todos os não dígitos de uma string.
        /// </summary>
        private static string RemoveTodosNaoDigitos(string texto)
        {
            return Conversor.RemoveTodosNaoDigitos(texto);
        }

        /// <summary>
        /// Keeps digits, plus a minus sign only when it is the first character kept. Later minus
        /// signs are dropped. Null or empty input gives "".
        /// </summary>
        private static string RemoveTodosNaoDigitosPossivelNegativo(string texto)
        {
            var retorno = "";
            if (string.IsNullOrEmpty(texto))
                return "";
            foreach (var caractere in texto.ToCharArray())
            {
                //retira todos existentes que diferem de dígitos e sinal de menos
                if (char.IsDigit(caractere) || (retorno.Equals("") && caractere.Equals('-')))
                {
                    retorno += caractere.ToString();
                }
            }
            return retorno;
        }

        /// <summary>
        /// Dependency Property para os campos TextBox e PasswordBox serem selecionados quando estes receberem o foco.
        /// </summary>
        public static readonly DependencyProperty SelecionaTudoProperty =
            DependencyProperty.RegisterAttached("SelecionaTudo", typeof(bool), typeof(TextBoxQuasaZo),
                                                new FrameworkPropertyMetadata(false, FrameworkPropertyMetadataOptions.None, SelecionaTudoAlterado));

        /// <summary>
        /// Dependency Property para os campos TextBox serem atualizados nos seus após a saída de foco.
        /// </summary>
        public static readonly DependencyProperty AtualizaFonteProperty =
            DependencyProperty.RegisterAttached("AtualizaFonte", typeof(bool), typeof(TextBoxQuasaZo),
                                                new FrameworkPropertyMetadata(false, FrameworkPropertyMetadataOptions.None, AtualizaFonteAlterado));

        /// <summary>
        /// Dependency Property para os campos TextBox da máscara decimais possíveis negativos.
        /// </summary>
        public static readonly DependencyProperty MascaraCasasDecimaisPossivelNegativoProperty =
            DependencyProperty.RegisterAttached("MascaraCasasDecimaisPossivelNegativo", typeof(int), typeof(TextBoxQuasaZo),
                                                new FrameworkPropertyMetadata(2, FrameworkPropertyMetadataOptions.None, MascaraCasasDecimaisPossivelNegativoAlterado));
        /// <summary>
        /// Dependency Property para os campos TextBox da máscara decimais possíveis.
        /// </summary>
        public static readonly DependencyProperty MascaraCasasDecimaisProperty =
            DependencyProperty.RegisterAttached("MascaraCasasDecimais", typeof(int), typeof(TextBoxQuasaZo), 
                                                new FrameworkPropertyMetadata(2, FrameworkPropertyMetadataOptions.None, MascaraCasasDecimaisAlterado));
        /// <summary>
        /// Dependency Property para os campos TextBox receberem uma máscara. 
        /// </summary>
        /// <remarks>
        /// Opções atualmente disponíveis: Nenhuma, Inteiro, Decimal, Data, Hora, Cep, Telefone
        /// </remarks>
        public static readonly DependencyProperty MascaraProperty = 
            DependencyProperty.RegisterAttached("Mascara", typeof(string), typeof(TextBoxQuasaZo), 
                                                new FrameworkPropertyMetadata("nenhuma", FrameworkPropertyMetadataOptions.None, MascaraAlterada));
    }
}

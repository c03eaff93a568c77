/*
 * Base for the field validators. Validate stores the input in Value and sets Success from three
 * checks run in order: mask, then length, then value. Each check writes its failure text to
 * Message. Subclasses must supply MascaraValida and may override the other two checks. Every
 * property setter, including the private ones for Value and Success, calls NotifyPropertyChanged.
 * For every limit, zero means the rule is switched off.
 */
using System;

namespace SelraBex.BLL.Validadores
{
    public abstract class Validador : BindableClass, IValidador
    {
        string _message = "";
        string _value = "";
        string _mask = "";
        decimal _maxValue;
        decimal _minValue;
        int _exactLength;
        int _maxLength;
        int _minLength;
        bool _success;

        public string Value
        {
            get { return _value; }
            private set { _value = value; NotifyPropertyChanged(); }
        }

        public int MaxLength
        {
            get { return _maxLength; }
            set { _maxLength = value; NotifyPropertyChanged(); }
        }

        public int MinLength
        {
            get { return _minLength; }
            set { _minLength = value; NotifyPropertyChanged(); }
        }

        public decimal MinValue
        {
            get { return _minValue; }
            set { _minValue = value; NotifyPropertyChanged(); }
        }

        public decimal MaxValue
        {
            get { return _maxValue; }
            set { _maxValue = value; NotifyPropertyChanged(); }
        }

        public int ExactLength
        {
            get { return _exactLength; }
            set { _exactLength = value; NotifyPropertyChanged(); }
        }

        public string Message
        {
            get { return _message; }
            set { _message = value; NotifyPropertyChanged(); }
        }

        public virtual bool TamanhoValido()
        {
            bool success = true;

            // The checks run in the order exact, minimum, maximum, and the first failure wins. An
            // empty value skips only the minimum check: with MinLength 4, "" passes while "12"
            // fails, but ExactLength 4 still rejects "".
            if (ExactLength > 0 && _value.Length != ExactLength)
            {
                Message = $"DEVE CONTER {ExactLength} DÍGITOS!";
                success = false;
            }
            else if (_value.Length > 0 && MinLength > 0 && _value.Length < MinLength)
            {
                Message = $"DEVE POSSUIR NO MÍMINO {MinLength} DÍGITOS!";
                success = false;
            }
            else if (MaxLength > 0 && _value.Length > MaxLength)
            {
                Message = $"DEVE POSSUIR NO MÁXIMO {MaxLength} DÍGITOS!";
                success = false;
            }
            else
                Message = "";

            return success;
        }

        public virtual bool ValorValido()
        {
            bool success = true;

            // Regras nao configuradas!
            if (MinValue == 0 && MaxValue == 0)
                return true;

            decimal valor;
            // Text that fails to parse leaves valor at 0. With MinValue 10, "abc" fails as below
            // the minimum; with only MaxValue set, it passes.
            Decimal.TryParse(_value, out valor);

            if (MinValue > 0 && valor < MinValue)
            {
                Message = $"VALOR MIN. DE {MinValue,2}";
                success = false;
            }
            else if (MaxValue > 0 && valor > MaxValue)
            {
                Message = $"VALOR MAX. DE {MaxValue,2}";
                success = false;
            }
            else
                Message = "";

            return success;
        }

        public bool Success
        {
            get { return _success; }
            private set { _success = value; NotifyPropertyChanged(); }
        }

        public virtual void Validate(string valor)
        {
            Value = valor;
            // && short-circuits, so the first failing check stops the rest and its text stays in
            // Message.
            Success = (MascaraValida() && TamanhoValido() && ValorValido());
        }

        public abstract bool MascaraValida();

        public string Mask
        {
            get { return _mask; }
            set { _mask = value; NotifyPropertyChanged(); }
        }
    }
}

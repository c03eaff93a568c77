using System.ComponentModel;
using System.Runtime.CompilerServices;

namespace SelraBex.BLL
{
    /// <summary>
    /// Base para classes ligadas à tela: avisa a alteração de uma propriedade.
    /// </summary>
    public abstract class BindableClass : INotifyPropertyChanged
    {
        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// Avisa a alteração da propriedade que chamou (ou de todas, com nome vazio).
        /// </summary>
        protected void NotifyPropertyChanged([CallerMemberName] string propriedade = null)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propriedade));
        }
    }
}

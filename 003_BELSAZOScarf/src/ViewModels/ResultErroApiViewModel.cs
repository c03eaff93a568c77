/*
 * Pairs an error message with an Exception for API error results.
 */
using System;

namespace BELSAZO.Scarf.ViewModels
{
    public class ResultErroApiViewModel
    {
        public string Mensagem { get; set; }
        public Exception Excecao { get; set; }
    }
}

/*
 * Accepts a value only if, once trimmed, it equals one of the keys parsed from the '#'-separated
 * string given to the constructor. Base length rules still apply.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace SelraBex.BLL.Validadores
{
    public class ValidadorOpcao : Validador
    {
        private string _opcoes;

        public ValidadorOpcao(string opcoes)
        {
            _opcoes = opcoes;
        }

        public override bool ValorValido()
        {
            bool success = true;

            if (string.IsNullOrEmpty(Value))
            {
                Message = $"INFORME UMA OPÇÃO";
                success = false;
            }
            else
            {
                List<string> opcoesList = OpcaoToList(_opcoes);
                                

                if (!opcoesList.Contains(Value.Trim()))
                {
                    Message = $"OPÇÃO INVÁLIDA";
                    success = false;
                }
            }

            return success;
        }

        public override bool MascaraValida()
        {
            return true;
        }

        private List<string> OpcaoToList(string opcoes)
        {            
            // The key is taken from each segment's second character up to its first comma, then
            // trimmed: "x1,A#x2,B" gives "1" and "2". If a segment has no comma, or its comma is
            // at index 0, Substring throws.
            return opcoes.Split('#').Select(o => o.Substring(1, o.IndexOf(',') - 1).Trim()).ToList();
        }
    }
}

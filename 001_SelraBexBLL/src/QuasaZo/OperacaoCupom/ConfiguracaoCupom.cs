/*
 * Reads the terminal settings file once, from the static constructor, and keeps the PDV number and
 * receipt directory in static fields for Cupom to build file paths from. Each line that is not
 * empty and does not start with '[' is split at its first '='. The key must match exactly, with no
 * trimming. Any read or parse error is rethrown from the static constructor, so the first use of
 * the type fails.
 */
using System;
using System.IO;

namespace SelraBex.BLL.QuasaZo.OperacaoCupom
{
    public class ConfiguracaoCupom
    {
        private static string NumeroPDV;
        private static string DiretorioCupom;

        static ConfiguracaoCupom()
        {
            CarregarConfiguracoesDpos();
        }

        public static void CarregarConfiguracoesDpos()
        {
            try
            {
                using (StreamReader r = new StreamReader(@"C:\windows\dpos.ini"))
                {
                    var line = r.ReadLine();
                    while (line != null)
                    {
                        if (line.Length > 0 && line.Substring(0, 1) != @"[")
                        {
                            int Pos = line.IndexOf("=");
                            if (Pos != -1)
                            {
                                if (line.Substring(0, Pos) == "Numero PDV")
                                    NumeroPDV = Convert.ToInt32(line.Substring(Pos + 1)).ToString("000");

                                // Only these two spellings match. Everything after '=' is kept
                                // verbatim as the directory, and a later duplicate key overwrites
                                // an earlier one.
                                if (line.Substring(0, Pos) == "CUPONS" || line.Substring(0, Pos) == "Cupons")
                                    DiretorioCupom = line.Substring(Pos + 1);
                            }
                        }
                        line = r.ReadLine();
                    }
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        public static string GetNumeroPDV()
        {
            return NumeroPDV;
        }

        public static string GetDiretorioCupom()
        {
            return DiretorioCupom;
        }
    }
}

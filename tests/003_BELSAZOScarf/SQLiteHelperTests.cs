/*
 * Exercises SQLiteHelper's settings store against a real database file. Each test starts from a
 * deleted file rebuilt by MontarAmbiente. The tests then drive the SAT and printer settings
 * through add, read, update and delete, and check that rebuilding the environment keeps a saved
 * row. All tests share that one file, so they rely on xUnit running the methods of one class one
 * after another, each with a new instance whose constructor resets the file.
 */
using BELSAZO.Scarf.Domain.Entities;
using BELSAZO.Scarf.Helpers;
using System;
using System.IO;
using Xunit;

namespace BELSAZO.Scarf.Tests
{
    public class SQLiteHelperTests
    {
        public SQLiteHelperTests()
        {
            // Deleting the file before MontarAmbiente gives each test an empty store, which the
            // Null checks at the start of the first two tests depend on; File.Delete does not
            // throw when the file is absent.
            File.Delete(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "configuracaoSAT.sqlite"));
            SQLiteHelper.MontarAmbiente();
        }

        [Fact]
        public void ConfiguracaoSat_e_gravada_lida_alterada_e_excluida()
        {
            Assert.Null(SQLiteHelper.GetConfiguracaoSat());

            SQLiteHelper.AddConfiguracaoSat(new Configuracao { Serie = "900001", CNPJ = "11222333000181", Logado = true, IdEmpresa = 7, NomeEmpresa = "Loja", ServiceBusProducao = false, UrlFiscalApi = "http://127.0.0.1:5001/" });
            var lida = SQLiteHelper.GetConfiguracaoSat();
            // ServicoExecutando is not set on the added object yet is expected false, so a new row
            // reads back with the service marked as not running.
            Assert.Equal(("900001", "11222333000181", true, false, 7, "Loja", false, "http://127.0.0.1:5001/"),
                (lida.Serie, lida.CNPJ, lida.Logado, lida.ServicoExecutando, lida.IdEmpresa, lida.NomeEmpresa, lida.ServiceBusProducao, lida.UrlFiscalApi));

            lida.Serie = "900002";
            lida.ServiceBusProducao = true;
            SQLiteHelper.UpdateConfiguracaoSat(lida);
            // The service status is written by its own call after the update; the read below
            // expects both the edited fields and the status under the same IdConfiguracao, so the
            // update changes the existing row rather than adding one.
            SQLiteHelper.UpdateStatusServicoSat(true);
            var alterada = SQLiteHelper.GetConfiguracaoSat();
            Assert.Equal(("900002", true, true, lida.IdConfiguracao), (alterada.Serie, alterada.ServiceBusProducao, alterada.ServicoExecutando, alterada.IdConfiguracao));

            SQLiteHelper.DeleteConfiguracaoSat(alterada.IdConfiguracao);
            Assert.Null(SQLiteHelper.GetConfiguracaoSat());
        }

        [Fact]
        public void ConfiguracaoImpressora_e_gravada_lida_alterada_e_excluida()
        {
            Assert.Null(SQLiteHelper.GetConfiguracaoImpressora());

            SQLiteHelper.AddConfiguracaoImpressora(new Impressora { CNPJ = "11222333000181", IdEmpresa = 3, NomeEmpresa = "Loja", ServiceBusProducao = true, UrlFiscalApi = "http://127.0.0.1:5001/" });
            var lida = SQLiteHelper.GetConfiguracaoImpressora();
            Assert.Equal(("11222333000181", 3, "Loja", true, "http://127.0.0.1:5001/"), (lida.CNPJ, lida.IdEmpresa, lida.NomeEmpresa, lida.ServiceBusProducao, lida.UrlFiscalApi));

            lida.NomeEmpresa = "Filial";
            lida.ServiceBusProducao = false;
            SQLiteHelper.UpdateConfiguracaoImpressora(lida);
            var alterada = SQLiteHelper.GetConfiguracaoImpressora();
            Assert.Equal(("Filial", false), (alterada.NomeEmpresa, alterada.ServiceBusProducao));

            // Unlike the SAT delete, this one takes no id, and the read after it expects no
            // printer settings left.
            SQLiteHelper.DeleteConfiguracaoImpressora();
            Assert.Null(SQLiteHelper.GetConfiguracaoImpressora());
        }

        [Fact]
        public void MontarAmbiente_de_novo_mantem_o_que_foi_gravado()
        {
            SQLiteHelper.AddConfiguracaoSat(new Configuracao { Serie = "1", CNPJ = "2", NomeEmpresa = "Loja", UrlFiscalApi = "u" });

            // Running MontarAmbiente on an existing file must not lose its rows, or the Serie "1"
            // added above would not read back.
            SQLiteHelper.MontarAmbiente();

            Assert.Equal("1", SQLiteHelper.GetConfiguracaoSat().Serie);
        }
    }
}

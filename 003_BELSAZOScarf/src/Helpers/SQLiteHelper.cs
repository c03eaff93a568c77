/*
 * Stores the SAT configuration and printer settings in a SQLite file named configuracaoSAT.sqlite
 * in the application's base directory. MontarAmbiente creates the file and both tables and is
 * meant to run first; without the tables, reads return null and writes throw. Each query method
 * opens its own connection through DbConnection, runs its statements and disposes the connection,
 * so no connection outlives a call. Reads map only the first row or return null, inserts always
 * add a row, and the updates and the printer delete act on every row of their table.
 */
using BELSAZO.Scarf.Domain.Entities;
using BELSAZO.Scarf.Infrastructure.Logging;
using System;
using System.Data.SQLite;
using System.IO;

namespace BELSAZO.Scarf.Helpers
{
    public class SQLiteHelper
    {
        /// <summary>
        /// This static field is overwritten by each DbConnection call, so it holds only the most
        /// recently opened connection, which callers dispose through their using blocks.
        /// </summary>
        private static SQLiteConnection sqliteConnection;
        /// <summary>
        /// The path is resolved once, when the class is first used, against the application's base
        /// directory.
        /// </summary>
        private static string sqlPath = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "configuracaoSAT.sqlite");
        public SQLiteHelper() { }

        /// <summary>
        /// Every call builds and opens a fresh connection to the same file, and the caller owns it
        /// and closes it by disposing.
        /// </summary>
        private static SQLiteConnection DbConnection()
        {
            // The connection is opened before it is returned, so callers can create commands on it
            // at once.
            sqliteConnection = new SQLiteConnection(string.Format("Data Source={0};Version=3;", sqlPath));
            sqliteConnection.Open();
            return sqliteConnection;
        }

        public static void MontarAmbiente()
        {
            // Creates the database file first and then the tables; every step skips work that is
            // already done, so calling this on each start leaves existing data intact.
            CriarBancoSQLite();
            CriarTabelasSQlite();
        }

        public static void CriarBancoSQLite()
        {
            try
            {
                // CreateDirectory does nothing when the folder already exists, and the existence
                // check means CreateFile runs only when the database file is missing.
                Directory.CreateDirectory(Path.GetDirectoryName(sqlPath));               
                if (!File.Exists(sqlPath))
                {
                    SQLiteConnection.CreateFile(sqlPath);
                }
            }
            catch (Exception e)
            {
                // Any failure is written to the console and then rethrown with throw;, so the
                // caller still sees it.
                Console.WriteLine(e);
                throw;
            }
        }

        public static void CriarTabelasSQlite()
        {

            try
            {
                using (var conexao = DbConnection())
                using (var cmd = conexao.CreateCommand())
                {
                    // IF NOT EXISTS turns both statements into no-ops when the tables already
                    // exist, so existing rows and columns stay as they are; a column added to this
                    // text would not reach a table that already exists.
                    var sql = @" CREATE TABLE IF NOT EXISTS configuracao (
                                    id_configuracao INTEGER PRIMARY KEY AUTOINCREMENT,
                                    serie varchar(100),
                                    cnpj varchar(20),
                                    logado bit,
                                    servico_executando bit,
                                    id_empresa int,
                                    nome_empresa varchar(250),
                                    service_bus_producao bit,
                                    url_fiscal_api varchar(500)
                                 ) ";
                    // One command object is reused: its text is replaced and executed twice on the
                    // same connection.
                    cmd.CommandText = sql;
                    cmd.ExecuteNonQuery();

                    sql = @" CREATE TABLE IF NOT EXISTS impressora (
                                    id_impressora INTEGER PRIMARY KEY AUTOINCREMENT,
                                    cnpj varchar(20),
                                    id_empresa int,
                                    nome_empresa varchar(250),
                                    service_bus_producao bit,
                                    url_fiscal_api varchar(500)
                                 ) ";
                    cmd.CommandText = sql;
                    cmd.ExecuteNonQuery();
                }
            }
            catch (Exception e)
            {
                // Rethrowing lets a failed table creation stop MontarAmbiente and reach its
                // caller.
                throw e;
            }
        }

        public static Configuracao GetConfiguracaoSat()
        {

            try
            {
                using (var conexao = DbConnection())
                using (var cmd = conexao.CreateCommand())
                {
                    // With no WHERE or ORDER BY, only the first row SQLite returns is used if the
                    // table holds several.
                    cmd.CommandText = @"SELECT  id_configuracao AS IdConfiguracao, 
                                            serie AS Serie,
                                            cnpj AS CNPJ,
                                            logado AS Logado,
                                            servico_executando AS ServicoExecutando,
                                            id_empresa AS IdEmpresa,
                                            nome_empresa AS NomeEmpresa,
                                            service_bus_producao as ServiceBusProducao,
                                            url_fiscal_api as UrlFiscalApi
                                    FROM configuracao ";
                    // The aliases in the SELECT are the keys the reader is indexed by below, so
                    // renaming one side means renaming the other.
                    using (SQLiteDataReader reader = cmd.ExecuteReader())
                    {
                        // When the table is empty, the column access below throws and the catch
                        // returns null, so null stands for both no row and any read error.
                        reader.Read();
                        // NULL text columns become empty strings through ToString, while IdEmpresa
                        // and the three flags are parsed from their text form; any value that
                        // fails to convert lands in the catch.
                        return new Configuracao
                        {
                            IdConfiguracao = Convert.ToInt32(reader["IdConfiguracao"]),
                            Serie = reader["Serie"].ToString(),
                            CNPJ = reader["CNPJ"].ToString(),
                            IdEmpresa = Convert.ToInt32(reader["IdEmpresa"].ToString()),
                            NomeEmpresa = reader["NomeEmpresa"].ToString(),
                            Logado = Convert.ToBoolean(reader["Logado"].ToString()),
                            ServicoExecutando = Convert.ToBoolean(reader["ServicoExecutando"].ToString()),
                            ServiceBusProducao = Convert.ToBoolean(reader["ServiceBusProducao"].ToString()),
                            UrlFiscalApi = reader["UrlFiscalApi"].ToString(),
                        };
                    }
                }
            }
            catch (Exception)
            {
                // Every exception, including a missing file or table, is swallowed here and
                // reported only as null.
                return null;
            }
        }

        public static Impressora GetConfiguracaoImpressora()
        {
            

            try
            {
                using (var conexao = DbConnection())
                using (var cmd = conexao.CreateCommand())
                {
                    cmd.CommandText = @"SELECT  id_impressora AS IdImpressora, 
                                            cnpj AS CNPJ,
                                            id_empresa AS IdEmpresa,
                                            nome_empresa AS NomeEmpresa,
                                            service_bus_producao as ServiceBusProducao,
                                            url_fiscal_api as UrlFiscalApi
                                    FROM impressora ";
                    using (SQLiteDataReader reader = cmd.ExecuteReader())
                    {
                        // An empty printer table is traced and yields null, the same result an
                        // error gives, so callers cannot tell the two apart.
                        if (!reader.Read())
                        {
                            SpeedTracer.Trace("Configuração de impressora não encontrada.");
                            return null;
                        }
                        // Only the first row is mapped, and any further rows are ignored.
                        return new Impressora
                        {
                            IdImpressora = Convert.ToInt32(reader["IdImpressora"]),
                            CNPJ = reader["CNPJ"].ToString(),
                            IdEmpresa = Convert.ToInt32(reader["IdEmpresa"].ToString()),
                            NomeEmpresa = reader["NomeEmpresa"].ToString(),
                            ServiceBusProducao = Convert.ToBoolean(reader["ServiceBusProducao"].ToString()),
                            UrlFiscalApi = reader["UrlFiscalApi"].ToString(),
                        };
                    }
                }
            }
            catch (Exception ex)
            {
                // The full exception text goes to the trace before null is returned.
                SpeedTracer.Trace("Erro ao buscar configuração de impressora." + ex.ToString());
                return null;
            }
        }

        public static void AddConfiguracaoSat(Configuracao configuracao)
        {
            try
            {
                using (var conexao = DbConnection())
                using (var cmd = conexao.CreateCommand())
                {
                    // Values are bound as named parameters rather than placed in the SQL text, and
                    // id_configuracao is left out so AUTOINCREMENT assigns it; each call adds a
                    // new row even if one already exists.
                    cmd.CommandText = @" INSERT INTO configuracao (serie, cnpj, logado, servico_executando, id_empresa, nome_empresa, service_bus_producao, url_fiscal_api) 
                                     VALUES (@Serie, @CNPJ, @Logado, @ServicoExecutando, @IdEmpresa, @NomeEmpresa, @ServiceBusProducao, @UrlFiscalApi) ";
                    cmd.Parameters.AddWithValue("@Serie", configuracao.Serie);
                    cmd.Parameters.AddWithValue("@CNPJ", configuracao.CNPJ);
                    cmd.Parameters.AddWithValue("@Logado", configuracao.Logado);
                    cmd.Parameters.AddWithValue("@ServicoExecutando", configuracao.ServicoExecutando);
                    cmd.Parameters.AddWithValue("@IdEmpresa", configuracao.IdEmpresa);
                    cmd.Parameters.AddWithValue("@NomeEmpresa", configuracao.NomeEmpresa);
                    cmd.Parameters.AddWithValue("@ServiceBusProducao", configuracao.ServiceBusProducao);
                    cmd.Parameters.AddWithValue("@UrlFiscalApi", configuracao.UrlFiscalApi);
                    cmd.ExecuteNonQuery();
                }
            }
            catch (Exception e)
            {
                // As in the other write methods, any error reaches the caller through the rethrow.
                throw e;
            }
        }
        
        public static void AddConfiguracaoImpressora(Impressora configuracao)
        {
            try
            {
                using (var conexao = DbConnection())
                using (var cmd = conexao.CreateCommand())
                {
                    // This follows the same pattern as AddConfiguracaoSat, and AUTOINCREMENT
                    // generates id_impressora.
                    cmd.CommandText = @" INSERT INTO impressora (cnpj, id_empresa, nome_empresa, service_bus_producao, url_fiscal_api) 
                                     VALUES (@CNPJ, @IdEmpresa, @NomeEmpresa, @ServiceBusProducao, @UrlFiscalApi) ";
                    cmd.Parameters.AddWithValue("@CNPJ", configuracao.CNPJ);
                    cmd.Parameters.AddWithValue("@IdEmpresa", configuracao.IdEmpresa);
                    cmd.Parameters.AddWithValue("@NomeEmpresa", configuracao.NomeEmpresa);
                    cmd.Parameters.AddWithValue("@ServiceBusProducao", configuracao.ServiceBusProducao);
                    cmd.Parameters.AddWithValue("@UrlFiscalApi", configuracao.UrlFiscalApi);
                    cmd.ExecuteNonQuery();
                }
            }
            catch (Exception e)
            {
                throw e;
            }
        }

        /// <summary>
        /// Writes over the stored data but never inserts, so on an empty table it changes nothing
        /// and AddConfiguracaoSat has to run first.
        /// </summary>
        public static void UpdateConfiguracaoSat(Configuracao configuracao)
        {
            try
            {
                using (var conexao = DbConnection())
                using (var cmd = new SQLiteCommand(conexao))
                {
                    // Without a WHERE clause, every configuracao row receives these values, so
                    // several rows would all end up identical.
                    cmd.CommandText = @"UPDATE configuracao 
                                    SET serie = @Serie, 
                                        cnpj = @CNPJ,
                                        logado = @Logado,
                                        servico_executando = @ServicoExecutando,
                                        id_empresa = @IdEmpresa,
                                        nome_empresa = @NomeEmpresa,
                                        service_bus_producao = @ServiceBusProducao,
                                        url_fiscal_api = @UrlFiscalApi";
                    cmd.Parameters.AddWithValue("@Serie", configuracao.Serie);
                    cmd.Parameters.AddWithValue("@CNPJ", configuracao.CNPJ);
                    cmd.Parameters.AddWithValue("@Logado", configuracao.Logado);
                    cmd.Parameters.AddWithValue("@ServicoExecutando", configuracao.ServicoExecutando);
                    cmd.Parameters.AddWithValue("@IdEmpresa", configuracao.IdEmpresa);
                    cmd.Parameters.AddWithValue("@NomeEmpresa", configuracao.NomeEmpresa);
                    cmd.Parameters.AddWithValue("@ServiceBusProducao", configuracao.ServiceBusProducao);
                    cmd.Parameters.AddWithValue("@UrlFiscalApi", configuracao.UrlFiscalApi);
                    cmd.ExecuteNonQuery();
                }
            }
            catch (Exception e)
            {
                throw e;
            }

        }

        public static void UpdateConfiguracaoImpressora(Impressora configuracao)
        {
            try
            {
                using (var conexao = DbConnection())
                using (var cmd = new SQLiteCommand(conexao))
                {
                    // There is also no WHERE clause, so all printer rows are overwritten; an empty
                    // table is left unchanged and no error is raised.
                    cmd.CommandText = @"UPDATE impressora 
                                    SET cnpj = @CNPJ,
                                        id_empresa = @IdEmpresa,
                                        nome_empresa = @NomeEmpresa,
                                        service_bus_producao = @ServiceBusProducao,
                                        url_fiscal_api = @UrlFiscalApi";
                    cmd.Parameters.AddWithValue("@CNPJ", configuracao.CNPJ);
                    cmd.Parameters.AddWithValue("@IdEmpresa", configuracao.IdEmpresa);
                    cmd.Parameters.AddWithValue("@NomeEmpresa", configuracao.NomeEmpresa);
                    cmd.Parameters.AddWithValue("@ServiceBusProducao", configuracao.ServiceBusProducao);
                    cmd.Parameters.AddWithValue("@UrlFiscalApi", configuracao.UrlFiscalApi);
                    cmd.ExecuteNonQuery();
                }
            }
            catch (Exception e)
            {
                throw e;
            }

        }

        public static void UpdateStatusServicoSat(Boolean servicoExecutando)
        {
            try
            {
                using (var conexao = DbConnection())
                using (var cmd = new SQLiteCommand(conexao))
                {
                    // Changes only the running flag, on every configuracao row, and leaves the
                    // other columns as they are.
                    cmd.CommandText = @"UPDATE configuracao 
                                    SET
                                        servico_executando = @ServicoExecutando";
                    cmd.Parameters.AddWithValue("@ServicoExecutando", servicoExecutando);
                    cmd.ExecuteNonQuery();
                }
            }
            catch (Exception e)
            {
                throw e;
            }
        }

        public static void DeleteConfiguracaoSat(int idConfiguracao)
        {
            try
            {
                using (var conexao = DbConnection())
                using (var cmd = new SQLiteCommand(conexao))
                {
                    // Deletes only the row with the given id; an id that matches nothing deletes
                    // zero rows without error.
                    cmd.CommandText = @"DELETE FROM configuracao WHERE id_configuracao = @IdConfiguracao ";
                    cmd.Parameters.AddWithValue("@IdConfiguracao", idConfiguracao);
                    cmd.ExecuteNonQuery();
                }
            }
            catch (Exception e)
            {
                throw e;
            }
        }

        public static void DeleteConfiguracaoImpressora()
        {
            try
            {
                using (var conexao = DbConnection())
                using (var cmd = new SQLiteCommand(conexao))
                {
                    // Removes every printer row, after which GetConfiguracaoImpressora returns
                    // null until a new row is inserted.
                    cmd.CommandText = @"DELETE FROM impressora ";
                    cmd.ExecuteNonQuery();
                }
            }
            catch (Exception e)
            {
                throw e;
            }
        }
    }
}

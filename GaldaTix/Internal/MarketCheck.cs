/*
 * Runs the startup checks and returns an opened MarketDB, or null if any check fails. Check runs
 * three stages in order. First it finds the workgroup and configuration files in a Market folder
 * under Program Files. Then it reads the server and database names from the Access configuration
 * file through Jet OLE DB. Last it opens the SQL connection and checks the user and licence limits
 * on concurrent sessions. Each stage shows its own failure message through ShowErrorBox, so the
 * caller sees only the null result.
 */
using System;
using System.Linq;
using System.Text;
using System.IO;
using System.Data;
using System.Data.OleDb;
using System.Data.SqlClient;

using System.Windows.Forms;

namespace GaldaTix.Internal
{
    public static class MarketCheck
    {
        /// <summary>
        /// Проверяет перед запуском приложения существование файлов, конфигурацию и соединение с базой данных.
        /// </summary>
        /// <returns>Открытое соединение с базой данных или null при неудаче</returns>
        public static MarketDB Check()
        {
            string wgFilePath;
            string iniFilePath;
            // Both paths go to the configuration stage, which uses the .mde as the data source and
            // the .mdw as the Jet system database.
            if (!MarketCheckFiles(out wgFilePath, out iniFilePath))
            {
                return null;
            }
            string server;
            string baseName;
            if (MarketCheckConfig(wgFilePath, iniFilePath, out server, out baseName))
            {
                return MarketCheckConnection(server, baseName);
            }
            return null;
        }

        /// <summary>
        /// Проверяет наличие файлов иницилизации соединения с SQL сервером
        /// </summary>
        /// <param name="wgFilePath">Итоговый файл рабочей группы</param>
        /// <param name="iniFilePath">Итоговый файл конфигурации</param>
        /// <returns>Успех проверки существования файлов конфигурации</returns>
        static bool MarketCheckFiles(out string wgFilePath, out string iniFilePath)
        {
            // Out parameters must be assigned on every path, including the early false returns
            // below.
            wgFilePath = iniFilePath = string.Empty;

            // The prefix ends with a directory separator, so the two file names below are appended
            // to it directly.
            StringBuilder builder = new StringBuilder(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles));
            builder.Append(Path.DirectorySeparatorChar);
            builder.Append("Market");
            builder.Append(Path.DirectorySeparatorChar);
            wgFilePath = string.Format("{0}market_wg.mdw",builder);
            // The workgroup file is checked first; when both files are missing, only its message
            // is shown.
            if (!File.Exists(wgFilePath))
            {
                ShowErrorBox("Файл 'market_wg.mdw' не обнаружен. Продолжение работы невозможно.", null);
                return false;
            }
            iniFilePath = string.Format("{0}market_ini.mde", builder);
            if (!File.Exists(iniFilePath))
            {
                ShowErrorBox("Файл 'market_ini.mde' не обнаружен. Продолжение работы невозможно.", null);
                return false;
            }
            return true;
        }

        /// <summary>
        /// Читает Сервер и Базу из таблицы Конфигурация файла конфигурации
        /// </summary>
        /// <returns>Успех чтения конфигурации</returns>
        static bool MarketCheckConfig(string wgFilePath, string iniFilePath, out string server, out string baseName)
        {
            server = baseName = string.Empty;
            // The Jet connection opens the configuration file and uses the workgroup file as its
            // security database, logging in as the Service account.
            string connectionString = string.Format("Provider=Microsoft.Jet.OLEDB.4.0;Data Source={0};Jet OLEDB:System database={1};User ID=Service;Password=JET_PASSWORD;",
                iniFilePath, wgFilePath);

            bool result = false;
            OleDbConnection conn = null;
            try
            {
                conn = new OleDbConnection(connectionString);
                conn.Open();
                // The query selects six columns, but only Сервер and База are read below.
                using (OleDbCommand cmd = new OleDbCommand("SELECT Сервер, База, Файл_ключа, Файл_новой_версии, Код_версии, Файл_клиента FROM Конфигурация", conn))
                {
                    // SingleRow limits the read to the first row of Конфигурация; an empty table
                    // leaves result false and shows no message.
                    using (OleDbDataReader dr = cmd.ExecuteReader(CommandBehavior.SingleRow))
                    {
                        if (dr.Read())
                        {
                            // Each cast throws if its column is DBNull or not a string; the catch
                            // below then reports the error and the method returns false.
                            server = (string)dr["Сервер"];
                            baseName = (string)dr["База"];
                            result = true;
                        }
                        dr.Close();
                    }
                }
            }
            catch (Exception ex)
            {
                // Any failure while opening or reading is shown with the exception text and leads
                // to false.
                ShowErrorBox("Общая ошибка:", ex);
            }
            finally
            {
                // Closed in finally so the Jet connection is released after an error as well as
                // after success.
                if (conn != null)
                {
                    conn.Close();
                    conn.Dispose();
                }
            }
            return result;
        }

        /// <summary>
        /// Проверяет соединение с базой данных
        /// </summary>
        /// <returns>Успех подключения</returns>
        static MarketDB MarketCheckConnection(string server, string baseName)
        {
            // result gates every later check. Once it turns false, the remaining queries are
            // skipped and the database is disposed at the end.
            bool result = true;

            MarketDB localDb = new MarketDB(server, baseName);
            try
            {
                // Open has already shown its own message when the application role could not be
                // set, so a false here returns null with no second message.
                if (!localDb.Open())
                {
                    return null;
                }

                int maxConnections = 0;
                int maxConnectionsPro = 0;

                //чтение максимальных значений подключений пользователей
                using (SqlCommand cmd = localDb.CreateSqlCommand("SELECT [Подключения], [Подключения_Профи] FROM Конфигурация WITH (NOLOCK)"))
                {
                    using (SqlDataReader dr = cmd.ExecuteReader(CommandBehavior.SingleRow))
                    {
                        //если максимальные значения подключения прочитаны
                        if (dr.Read())
                        {
                            // The casts to short require both limit columns to be smallint; any
                            // other type throws InvalidCastException.
                            maxConnections = (short)dr["Подключения"];
                            maxConnectionsPro = (short)dr["Подключения_Профи"];
                        }
                        //ошибка
                        else
                        {
                            MarketCheck.ShowErrorBox("Обновление версии базы данных на сервере завершилось неудачно." + Environment.NewLine + "Обратитесь к разработчикам.", null);
                            result = false;
                        }
                        dr.Close();
                    }
                }

                //проверка числа пользователей
                if (result)
                {
                    int usersCount;
                    // Counts the distinct (host, program) pairs among sessions on this database
                    // that have a Windows user name, excluding the three listed SQL tool programs.
                    // One computer running two different client programs therefore counts twice.
                    using (SqlCommand cmd = localDb.CreateSqlCommand(
                        //запрос на количество пользователей
                        "SELECT master.dbo.sysprocesses.hostname AS Computer FROM master.dbo.sysprocesses WITH (NOLOCK) INNER JOIN master.dbo.sysdatabases WITH (NOLOCK) ON master.dbo.sysprocesses.dbid = master.dbo.sysdatabases.dbid " +
                        "WHERE (LEN(master.dbo.sysprocesses.nt_username) <> 0) AND (master.dbo.sysdatabases.name = @baseName) " +
                        " AND (RTRIM(master.dbo.sysprocesses.program_name) <> N'MS SQLEM') "+
                        " AND (RTRIM(master.dbo.sysprocesses.program_name)  <> N'SQL Query Analyzer') "+
                        " AND (RTRIM(master.dbo.sysprocesses.program_name) <> N'MS SQLEM - Data Tools') " +
                        " GROUP BY master.dbo.sysprocesses.hostname, RTRIM(master.dbo.sysprocesses.program_name)"))
                    {
                        cmd.Parameters.AddWithValue("@baseName", baseName ?? string.Empty);
                        using (SqlDataAdapter adapter = new SqlDataAdapter(cmd))
                        {
                            DataTable tblLocalConnections = new DataTable();
                            adapter.Fill(tblLocalConnections);
                            usersCount = tblLocalConnections.Rows.Count;
                        }
                    }

                    // Reaching the limit is allowed and only exceeding it fails: with a limit of
                    // 5, five sessions pass and six fail.
                    if (usersCount > maxConnections)
                    {
                        ShowErrorBox(string.Format("Превышено допустимое число пользователей системы - {0}\nПродолжение работы невозможно. Обратитесь к администратору.", maxConnections), null);
                        result = false;
                    }
                }

                //проверка прав текущего пользователя
                bool hasPro = false;
                if (result)
                {
                    //1) определение прав для текущего пользователя
                    using (SqlCommand cmd = localDb.CreateSqlCommand(
                        "SELECT [Код вида лицензии пользователя] FROM Пользователи WITH (NOLOCK) WHERE [Имя пользователя] = @userName"))
                    {
                        // UserName was filled in by Open from this session's nt_username in
                        // sysprocesses.
                        cmd.Parameters.AddWithValue("@userName", localDb.UserName ?? string.Empty);
                        using (SqlDataReader dr = cmd.ExecuteReader())
                        {
                            if (dr.Read())
                            {
                                // Licence code 1 sets hasPro. Any other code leaves hasPro false,
                                // which skips the Pro count but still lets the check succeed.
                                if (((int)dr["Код вида лицензии пользователя"]) == 1)
                                {
                                    hasPro = true;
                                }
                            }
                            //обнаружена ошибка
                            else
                            {
                                // A user with no row in Пользователи fails the check here.
                                ShowErrorBox("Для использования приложения пользователь должен обладать лицензией 'Профи\nПродолжение работы невозможно. Обратитесь к администратору.", null);
                                result = false;
                            }
                            dr.Close();
                        }
                    }
                }

                if (hasPro)
                {
                    if (result)
                    {
                        //проверка числа пользователей, с лицензией PRO
                        int usersCountPro;
                        // Uses the same grouping as the general count, joined to Пользователи by
                        // Windows user name. It keeps only the groups whose smallest licence code
                        // is 1. The result is compared to maxConnectionsPro with the same rule as
                        // before: a count equal to the limit passes.
                        using (SqlCommand cmd = localDb.CreateSqlCommand(
                            //запрос числа пользователей обладающих лицензией PRO
                            "SELECT master.dbo.sysprocesses.hostname AS Computer FROM master.dbo.sysprocesses WITH (NOLOCK) " +
                            "INNER JOIN master.dbo.sysdatabases WITH (NOLOCK) ON master.dbo.sysprocesses.dbid = master.dbo.sysdatabases.dbid " +
                            "INNER JOIN Пользователи ON master.dbo.sysprocesses.nt_username = Пользователи.[Имя пользователя] " +
                            "WHERE (LEN(master.dbo.sysprocesses.nt_username) <> 0) AND (master.dbo.sysdatabases.name = @baseName) " +
                            "AND (RTRIM(master.dbo.sysprocesses.program_name) <> N'MS SQLEM') " +
                            "AND (RTRIM(master.dbo.sysprocesses.program_name) <> N'SQL Query Analyzer') " +
                            "AND (RTRIM(master.dbo.sysprocesses.program_name) <> N'MS SQLEM - Data Tools') " +
                            "GROUP BY master.dbo.sysprocesses.hostname, RTRIM(master.dbo.sysprocesses.program_name)  " +
                            "HAVING min(Пользователи.[Код вида лицензии пользователя]) = 1 "))
                        {
                            cmd.Parameters.AddWithValue("@baseName", baseName ?? string.Empty);
                            using (SqlDataAdapter adapter = new SqlDataAdapter(cmd))
                            {
                                DataTable tblUsers = new DataTable();
                                adapter.Fill(tblUsers);
                                usersCountPro = tblUsers.Rows.Count;
                            }
                        }

                        //проверяем не превышено ли максимальное число пользователей
                        if (usersCountPro > maxConnectionsPro)
                        {
                            ShowErrorBox(string.Format("Превышено допустимое число пользователей, обладающих лицензией 'Профи' - {0}\nПродолжение работы невозможно. Обратитесь к администратору.", maxConnectionsPro), null);
                            result = false;
                        }
                    }
                }
            }
            catch (MarketDBException ex)
            {
                // Only MarketDBException and SqlException are caught here; any other exception,
                // such as a failed cast, leaves Check.
                ShowErrorBox("Общая ошибка:", ex);
                result = false;
            }
            catch (SqlException ex)
            {
                ShowErrorBox("Общая ошибка:", ex);
                result = false;
            }
            // After a failed check the connection is disposed, so Check returns either a fully
            // checked database or null.
            if (!result)
            {
                localDb.Dispose();
                localDb = null;
            }
            return localDb;
        }

        /// <summary>
        /// Shows a modal OK box titled with the application's product name, with the exception
        /// message, if any, added on a new line.
        /// </summary>
        internal static void ShowErrorBox(string message, Exception ex)
        {
            StringBuilder builder = new StringBuilder();
            builder.Append(message);
            if (ex != null)
            {
                builder.Append(Environment.NewLine);
                builder.Append(ex.Message);
            }
            MessageBox.Show(builder.ToString(), Application.ProductName, MessageBoxButtons.OK);
        }
    }
}

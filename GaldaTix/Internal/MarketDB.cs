/*
 * Wraps one SQL Server connection that uses Windows authentication with pooling off, and creates
 * commands, adapters and tables bound to it. Open must succeed before the helpers are useful. It
 * opens the connection, switches the session to an application role, and records the session's
 * SPID, Windows user name and client host. The filter procedures and temporary tables then run on
 * that same session. Dispose clears the identity fields, closes the connection, and makes every
 * helper that checks the disposed flag throw ObjectDisposedException.
 */
using System;

using System.Data;
using System.Data.SqlClient;

using SQLDMO;

namespace GaldaTix.Internal
{
    /// <summary>
    /// Класс для работы с базой данных SQL Server
    /// </summary>
    public sealed class MarketDB : IDisposable
    {
        /// <summary>
        /// UserHostName starts empty and UserName stays null until Open reads them from the server.
        /// Because pooling is off, closing the connection ends the SQL session instead of returning
        /// it to a pool.
        /// </summary>
        internal MarketDB(string hostName, string baseName)
        {
            this.UserHostName = string.Empty;
            
            this.HostName = hostName;
            this.BaseName = baseName;
            string strConn = string.Format("Data Source={0};Initial Catalog={1};Integrated Security=True;Connect Timeout=360;Pooling=False",
                hostName, baseName);
            this.ConnectionString = strConn;
        }
        /// <summary>
        /// A public delegate field; Connection_StateChange raises it with this MarketDB as the
        /// sender once Open has subscribed to the connection.
        /// </summary>
        public EventHandler<StateChangeEventArgs> StateChange;

        public string ConnectionString { get; private set; }
        public SqlConnection Connection { get; private set; }

        /// <summary>
        /// Возвращает Spid сеанса в SQL
        /// </summary>
        public int Spid { get; private set; }
        /// <summary>
        /// Возвращает имя компьютера с которого запущено приложение
        /// </summary>
        public string UserHostName { get; private set; }

        /// <summary>
        /// Возвращает имя сервера базы данных
        /// </summary>
        public string HostName { get; private set; }
        /// <summary>
        /// Возвращает имя текущего пользователя Windows
        /// </summary>
        public string UserName { get; private set; }
        /// <summary>
        /// Возвращает имя базы данных SQL Server
        /// </summary>
        public string BaseName { get; private set; }




        public bool Open()
        {
            CheckThrowDisposed();
            if (string.IsNullOrEmpty(this.ConnectionString))
            {
                throw new MarketDBException("Не правильная строка соединения.");
            }
            Connection = new SqlConnection();
            Connection.ConnectionString = ConnectionString;
            // Exceptions from opening the connection reach the caller; MarketCheck catches them as
            // SqlException.
            Connection.Open();
            // The handler is attached after opening, so the initial change from Closed to Open is
            // not passed on through StateChange.
            Connection.StateChange += Connection_StateChange;
            // The role must be set before the queries below so that they run under it. On failure
            // the message has already been shown and false is returned with the connection still
            // open.
            if (!SetAppRole())
            {
                return false;
            }

            //получение SPID соединения
            using (SqlCommand processIdRead = this.CreateSqlCommand("SELECT cast(@@SPID as integer)"))
            {
                // This command alone gets a 3000-second timeout; the other helpers default to 360
                // seconds.
                processIdRead.CommandTimeout = 3000;
                // The SQL cast makes ExecuteScalar return an Int32, which matches the unboxing
                // cast.
                Spid = (int)processIdRead.ExecuteScalar();
            }

            //получение имени и хоста текущго пользователя
            using (SqlCommand hostNameRead = this.CreateSqlCommand(
                "SELECT RTRIM(nt_username) AS Пользователь, RTRIM(hostname) AS Компьютер FROM master.dbo.sysprocesses WITH (NOLOCK) WHERE spid=@@SPID"))
            {
                // Reads this session's own row in sysprocesses. If there is no row, the user
                // identity cannot be found and Open throws instead of returning false.
                using (SqlDataReader dr = hostNameRead.ExecuteReader(CommandBehavior.SingleRow))
                {
                    if (dr.HasRows && dr.Read())
                    {
                        this.UserHostName = (string)dr["Компьютер"];
                        this.UserName = (string)dr["Пользователь"];
                    }
                    else
                    {
                        //ошибка получения имени хоста
                        throw new MarketDBException("Ошибка получения имени пользователя и компьютера.");
                    }
                    dr.Close();
                }
            }
            return true;
        }
        private bool SetAppRole()
        {
            bool result = true;
            try
            {
                // Before the role is set, an SQL-DMO server object connects to the same host with
                // Windows authentication.
                SQLServerClass server = new SQLServerClass();
                server.LoginSecure = true;
                server.Connect(this.HostName, null, null);

                // The procedure runs on this.Connection, so the application role applies to this
                // object's own SQL session.
                using (SqlCommand cmdAppRole = this.CreateSqlCommand("sp_setapprole", CommandType.StoredProcedure))
                {
                    cmdAppRole.Parameters.Add("@rolename", SqlDbType.VarChar).Value = "Market_User";
                    cmdAppRole.Parameters.Add("@password", SqlDbType.VarChar).Value = "APP_ROLE_PASSWORD";
                    cmdAppRole.ExecuteNonQuery();
                }
            }
            catch (Exception ex)
            {
                // Any failure, whether from SQL-DMO or from the procedure, is shown and turned
                // into false instead of an exception.
                result = false;
                //открыть базу данных не удалось 
                MarketCheck.ShowErrorBox("Не могу установить роль приложения", ex);
            }
            return result;
        }
        /// <summary>
        /// Закрывает открытое соединение с базой данных
        /// </summary>
        public void Close()
        {
            // Same as Dispose: after a Close that follows Open, any later Open or helper call
            // throws ObjectDisposedException.
            this.Dispose();
        }

        #region Перегрузки CreateSqlCommand

        /// <summary>
        /// Создает экземпляр класса с установленным соединением
        /// </summary>
        public SqlCommand CreateSqlCommand()
        {
            CheckThrowDisposed();
            SqlCommand cmd = new SqlCommand(String.Empty, this.Connection);
            // 360 seconds is the default timeout for every overload except the one that takes
            // commandTimeout.
            cmd.CommandTimeout = 360;
            return cmd;
        }

        /// <summary>
        /// Создает экземпляр класса с установленным соединением
        /// </summary>
        public SqlCommand CreateSqlCommand(string text)
        {
            CheckThrowDisposed();
            if (string.IsNullOrEmpty(text))
            {
                // An empty string is rejected with ArgumentNullException, the same as null.
                throw new ArgumentNullException("text");
            }
            SqlCommand cmd = new SqlCommand(text, this.Connection);
            cmd.CommandTimeout = 360;
            cmd.CommandType = CommandType.Text;
            return cmd;
        }

        /// <summary>
        /// Создает экземпляр класса с установленным соединением
        /// </summary>
        public SqlCommand CreateSqlCommand(string text, CommandType commandType)
        {
            CheckThrowDisposed();
            if (string.IsNullOrEmpty(text))
            {
                throw new ArgumentNullException("text");
            }
            SqlCommand cmd = new SqlCommand(text, this.Connection);
            cmd.CommandTimeout = 360;
            cmd.CommandType = commandType;
            return cmd;
        }

        /// <summary>
        /// Создает экземпляр класса с установленным соединением
        /// </summary>
        public SqlCommand CreateSqlCommand(string text, CommandType commandType, int commandTimeout)
        {
            CheckThrowDisposed();
            if (string.IsNullOrEmpty(text))
            {
                throw new ArgumentNullException("text");
            }
            SqlCommand cmd = new SqlCommand(text, this.Connection);
            cmd.CommandTimeout = commandTimeout;
            cmd.CommandType = commandType;
            return cmd;
        }

        #endregion

        #region Перегрузки CreateAdapter

        /// <summary>
        /// Создает экземпляр класса с установленным соединением
        /// </summary>
        public SqlDataAdapter CreateAdapter(string text)
        {
            CheckThrowDisposed();
            if (string.IsNullOrEmpty(text))
            {
                throw new ArgumentNullException("text");
            }
            return new SqlDataAdapter(text, this.Connection);
        }

        /// <summary>
        /// Создает экземпляр класса с установленным соединением
        /// </summary>
        public SqlDataAdapter CreateAdapter(SqlCommand cmd)
        {
            CheckThrowDisposed();
            if (cmd == null)
            {
                throw new ArgumentNullException("cmd");
            }
            // The command is rebound to this connection, replacing any connection it had before.
            cmd.Connection = this.Connection;
            return new SqlDataAdapter(cmd);
        }

        #endregion

        #region Перегрузки Fill

        public DataTable Fill(string selectText)
        {
            // The disposed check is left to CreateAdapter, so argument validation comes first
            // here.
            if (string.IsNullOrEmpty(selectText))
            {
                throw new ArgumentNullException("selectText");
            }
            DataTable tbl = new DataTable();
            using (SqlDataAdapter adapter = this.CreateAdapter(selectText))
            {
                adapter.Fill(tbl);
            }
            return tbl;
        }

        public DataTable Fill(SqlCommand cmd)
        {
            if (cmd == null)
            {
                throw new ArgumentNullException("cmd");
            }
            // When the connection is already open, the adapter leaves it open after filling the
            // table.
            cmd.Connection = this.Connection;
            DataTable tbl = new DataTable();
            using (SqlDataAdapter adapter = this.CreateAdapter(cmd))
            {
                adapter.Fill(tbl);
            }
            return tbl;
        }
        #endregion

        public void SetDefaultMarketFilter(int spid, string formName)
        {
            // The SPID is passed explicitly, so the procedure can target a session other than this
            // object's own Spid.
            using (SqlCommand cmdSetFilter = this.CreateSqlCommand("Фильтр_по_умолчанию", System.Data.CommandType.StoredProcedure))
            {
                cmdSetFilter.Parameters.AddWithValue("@spid", spid);
                cmdSetFilter.Parameters.AddWithValue("@Наименование_формы", formName);
                cmdSetFilter.ExecuteNonQuery();
            }
        }

        /// <summary>
        /// Возвращает условие фильтрации текущей формы для пользователя, который открыл программу
        /// </summary>
        public int FindDefaultFilterForDocument(string formName)
        {
            // The user is matched by the local process's Environment.UserName, not by the UserName
            // that Open read from the server.
            string cmdText = "SELECT [Код фильтра в форме] FROM [Фильтр_в_формах] WHERE [Наименование формы]=@formName AND [Имя пользователя]=@userName AND [По умолчанию]=1";
            using (SqlCommand cmdFindFilter = this.CreateSqlCommand(cmdText))
            {
                cmdFindFilter.Parameters.AddWithValue("@formName", formName ?? string.Empty);
                cmdFindFilter.Parameters.AddWithValue("@userName", Environment.UserName ?? string.Empty);
                using (SqlDataReader dr = cmdFindFilter.ExecuteReader(CommandBehavior.SingleResult))
                {
                    if (dr.Read())
                    {
                        // Only the first matching row is used, and GetInt32 requires the column to
                        // be int.
                        return dr.GetInt32(0);
                    }
                }
            }
            // 0 means no default filter is stored for this form and user.
            return 0;
        }

        /// <summary>
        /// Восстанавливает в базе данных фильтр заданный идентификатором фильтра
        /// </summary>
        /// <param name="spid">SPID сеанса SQL</param>
        /// <param name="idFilter">Идентификатор фильтра</param>
        public void SetDefaultMarketFilter(int spid, int idFilter)
        {
            using (SqlCommand cmdSetFilter = this.CreateSqlCommand("Фильтр_восстановление_по_коду_фильтра", System.Data.CommandType.StoredProcedure))
            {
                cmdSetFilter.Parameters.AddWithValue("@spid", spid);
                cmdSetFilter.Parameters.AddWithValue("@Код_фильтра_в_форме", idFilter);
                cmdSetFilter.ExecuteNonQuery();
            }
        }


        #region Работа с временными таблицами
        public MarketDocumentTempTable CreateTempTable()
        {
            // Uses the SPID that Open recorded; before Open succeeds, it is 0.
            return CreateTempTable(this.Spid);
        }
        public MarketDocumentTempTable CreateTempTable(int spid)
        {
            return new MarketDocumentTempTable(this, spid);
        }
        #endregion
 
        #region Реализация методов MarketWorkDB
        private void Connection_StateChange(object sender, StateChangeEventArgs e)
        {
            // Passes the event on only when a handler has been assigned to the public StateChange
            // field.
            if (this.StateChange != null)
            {
                this.StateChange(this, e);
            }
        }
        #endregion

        private bool disposed = false;
        private void CheckThrowDisposed()
        {
            if (disposed)
            {
                throw new ObjectDisposedException("MarketDB");
            }
        }

        #region Реализация IDisposable
        //Release Unmanaged code implementation
        ~MarketDB()
        {
            this.Dispose(false);
        }
        public void Dispose()
        {
            this.Dispose(true);
            // Finalization is suppressed after explicit disposal, so the cleanup does not run
            // again from the finalizer.
            GC.SuppressFinalize(this);
        }
        private void Dispose(bool disposing)
        {
            // A repeated call returns at once. A call made before Open also returns at once,
            // without setting disposed.
            if (disposed) return;
            if (Connection == null) return;

            Spid = 0;
            HostName = "";
            UserName = "";
            ConnectionString = "";
            try
            {
                // Close is skipped when the connection is already closed, and any exception it
                // throws is swallowed so disposal can finish.
                if (Connection.State != ConnectionState.Closed)
                {
                    Connection.Close();
                }
            }
            catch
            { //Никогда не создавали подключения или было закрыто другим способом
            }
            this.Connection = null;
            // Set last; from now on every helper that calls CheckThrowDisposed throws.
            disposed = true;
        }
        #endregion
    }

    [Serializable]
    public class MarketDBException : Exception
    {
        /// <summary>
        /// Thrown by Open when the connection string is empty or the session's user and host cannot
        /// be read; MarketCheck catches it and shows its message.
        /// </summary>
        public MarketDBException(string message) : base(message) { }
    }
}

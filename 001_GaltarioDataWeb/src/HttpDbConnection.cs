using System;
using System.Data;
using System.Data.Common;

namespace Galtario.Data.Web
{
    /// <summary>
    /// A web "connection": it holds the options of the requests its commands send (keys of the
    /// connection string: RootPath, Pages, User ID, Password) and opens nothing itself.
    /// </summary>
    public class HttpDbConnection : DbConnection
    {
        private string _ConnectionString = string.Empty;
        private ConnectionState _State = ConnectionState.Closed;

        public override string ConnectionString
        {
            get { return _ConnectionString; }
            set { _ConnectionString = value ?? string.Empty; }
        }

        public override string Database { get { return string.Empty; } }
        public override string DataSource { get { return GetValue("Url"); } }
        public override string ServerVersion { get { return string.Empty; } }
        public override ConnectionState State { get { return _State; } }

        public override void Open() { _State = ConnectionState.Open; }
        public override void Close() { _State = ConnectionState.Closed; }

        public override void ChangeDatabase(string databaseName)
        {
            throw new NotSupportedException();
        }

        protected override DbTransaction BeginDbTransaction(IsolationLevel isolationLevel)
        {
            throw new NotSupportedException();
        }

        protected override DbCommand CreateDbCommand()
        {
            return new HttpDbCommand { Connection = this };
        }

        /// <summary>
        /// Returns the value of a connection string key, or an empty string.
        /// </summary>
        internal string GetValue(string key)
        {
            var builder = new HttpDbConnectionStringBuilder { ConnectionString = _ConnectionString };
            object value;
            return builder.TryGetValue(key, out value) && value != null ? value.ToString() : string.Empty;
        }
    }
}

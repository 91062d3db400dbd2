/*
 * An ADO.NET command whose CommandText is a URL. Reading takes the user, password, root path and
 * page count from the connection string and the timeout from CommandTimeout in seconds, passes
 * them to HttpDataLoader.Load, and wraps the finished table in a reader. ExecuteScalar goes the
 * same way.
 */
using System;
using System.Data;
using System.Data.Common;

namespace Galtario.Data.Web
{
    /// <summary>
    /// Reads the URL in CommandText over HTTP and returns the table found in the answer (JSON, XML
    /// or an HTML table). With Pages=n, up to n pages are read by following the next links.
    /// </summary>
    public class HttpDbCommand : DbCommand
    {
        private HttpDbConnection _Connection;

        public override string CommandText { get; set; }
        /// <summary>
        /// The value is in seconds, and 0 means no time limit.
        /// </summary>
        public override int CommandTimeout { get; set; } = 30;
        public override CommandType CommandType { get; set; } = CommandType.Text;
        public override bool DesignTimeVisible { get; set; }
        public override UpdateRowSource UpdatedRowSource { get; set; }

        protected override DbConnection DbConnection
        {
            get { return _Connection; }
            // Assigning a connection of another type throws InvalidCastException, while null is
            // accepted.
            set { _Connection = (HttpDbConnection)value; }
        }

        protected override DbParameterCollection DbParameterCollection
        {
            get { throw new NotSupportedException(); }
        }

        protected override DbTransaction DbTransaction { get; set; }

        public override void Cancel() { }
        public override void Prepare() { }

        protected override DbParameter CreateDbParameter()
        {
            throw new NotSupportedException();
        }

        public override int ExecuteNonQuery()
        {
            throw new NotSupportedException();
        }

        public override object ExecuteScalar()
        {
            using (var reader = ExecuteReader())
            {
                // The first cell of the first row is returned, or null when there are no rows;
                // every requested page is still downloaded first.
                return reader.Read() ? reader.GetValue(0) : null;
            }
        }

        protected override DbDataReader ExecuteDbDataReader(CommandBehavior behavior)
        {
            int pages;
            string user = string.Empty, password = string.Empty, rootPath = string.Empty;
            // Without a connection, the request goes without credentials, with no root path and
            // for one page.
            if (_Connection != null)
            {
                user = _Connection.GetValue("User ID");
                password = _Connection.GetValue("Password");
                rootPath = _Connection.GetValue("RootPath");
            }
            // A Pages value that is missing, not a number or below 1 gives 1. For example,
            // Pages=abc reads one page and Pages=5 reads up to five.
            if (_Connection == null || !int.TryParse(_Connection.GetValue("Pages"), out pages) || pages < 1)
            {
                pages = 1;
            }
            var table = HttpDataLoader.Load(CommandText, rootPath, pages, user, password, CommandTimeout);
            // The reader works over the table already held in memory, so nothing more is requested
            // while reading.
            return table.CreateDataReader();
        }
    }
}

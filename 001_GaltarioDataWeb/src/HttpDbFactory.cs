/*
 * Provider factory that returns a new connection, command or connection string builder from this
 * namespace on each call. The static Instance field holds one shared factory for callers that do
 * not need their own.
 */
using System.Data.Common;

namespace Galtario.Data.Web
{
    public class HttpDbFactory : DbProviderFactory
    {
        public static readonly HttpDbFactory Instance = new HttpDbFactory();

        private bool _CanCreateDataSourceEnumerator;

        public HttpDbFactory()
        {
            this._CanCreateDataSourceEnumerator = false;
        }

        /// <summary>
        /// Always false, because only the constructor writes the private flag, so callers should
        /// not ask this factory for a data source enumerator.
        /// </summary>
        public override bool CanCreateDataSourceEnumerator 
        {
            get
            {
                return this._CanCreateDataSourceEnumerator;
            }
        }

        public override DbConnectionStringBuilder CreateConnectionStringBuilder()
        {
            return new HttpDbConnectionStringBuilder();
        }

        public override DbConnection CreateConnection()
        {
            return new HttpDbConnection();
        }

        public override DbCommand CreateCommand()
        {
            return new HttpDbCommand();
        }
    }
}

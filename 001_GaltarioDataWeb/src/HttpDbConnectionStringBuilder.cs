/*
 * Connection string builder that adds nothing to DbConnectionStringBuilder; its constructor is
 * empty.
 */
using System.Data.Common;

namespace Galtario.Data.Web
{
    public class HttpDbConnectionStringBuilder : DbConnectionStringBuilder
    {
        public HttpDbConnectionStringBuilder()
        {

        }
    }
}

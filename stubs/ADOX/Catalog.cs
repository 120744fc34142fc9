// Stand-in for the ADO Extensions interop (ADOX.Catalog and its coclass CatalogClass), written from
// the project's calls: Create(connectString) makes a new, empty Access database. That needs the Jet
// OLE DB engine of Windows, which no managed code holds; so Create names the database file it was
// asked for and refuses with PlatformNotSupportedException, which the caller reports as it reports
// any failure of ADOX.

using System;
using System.Data.Common;

namespace ADOX
{
    public interface Catalog
    {
        object Create(string ConnectString);
    }

    public class CatalogClass : Catalog
    {
        public virtual object Create(string ConnectString)
        {
            DbConnectionStringBuilder builder = new DbConnectionStringBuilder();
            builder.ConnectionString = ConnectString;
            object provider, source;
            builder.TryGetValue("Provider", out provider);
            builder.TryGetValue("Data Source", out source);
            throw new PlatformNotSupportedException(string.Format(
                "The database '{0}' cannot be created: the OLE DB provider '{1}' is not installed.",
                source, provider));
        }
    }
}

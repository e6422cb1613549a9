// Stand-in for Oracle's unmanaged ODP.NET (Oracle.DataAccess.Client), which can't be had here: only
// the members that 003_WelvavexParametros calls (TParametrosSucursal.ValidarConexionInterfazCedi_Oracle).
// There is no Oracle client on this machine, so opening a connection fails as ODP.NET does without one.

using System;

namespace Oracle.DataAccess.Client
{
    public sealed class OracleConnection : IDisposable
    {
        public OracleConnection(string connectionString)
        {
            ConnectionString = connectionString;
        }

        public string ConnectionString { get; set; }

        public void Open()
        {
            throw new DllNotFoundException("Unable to load DLL 'OraOps': the Oracle client is not installed on this machine.");
        }

        public void Dispose()
        {
        }
    }
}

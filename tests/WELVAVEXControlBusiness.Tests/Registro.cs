using System;
using System.Diagnostics;
using System.IO;
using WELVAVEX.AccesoDatos;
using WELVAVEX.Seguridad;

// Each class's fixture points the one Mono registry folder variable: classes run one at a time.
[assembly: Xunit.CollectionBehavior(DisableTestParallelization = true)]

namespace WELVAVEX.ControlBusiness.Tests
{
    /// <summary>
    /// Points every system name of GalvoVel (HKLM\Software\CyvoDor\Config\name, Mono's registry
    /// folder) at the SQL Server stand-in, as the site's start does, and logs in the seeded user:
    /// Llave is the session key the façades' ValidarConexion checks.
    /// </summary>
    public class Registro
    {
        public static readonly string Cadena = Environment.GetEnvironmentVariable("SQLSTANDIN_CONNECTION")
            ?? "Data Source=127.0.0.1,1433;Initial Catalog=WELVAVEX;User ID=sa;Password=StandIn1;Connect Timeout=5";

        public string Llave { get; private set; }

        public Registro()
        {
            string carpeta = Path.Combine(Path.GetTempPath(), "controlbusiness-tests-" + Process.GetCurrentProcess().Id);
            foreach (string nombre in Enum.GetNames(typeof(GalvoVel)))
            {
                string llave = Path.Combine(carpeta, "LocalMachine", "software", "cyvodor", "config", nombre.ToLowerInvariant());
                Directory.CreateDirectory(llave);
                File.WriteAllText(Path.Combine(llave, "values.xml"),
                    "<values><value name=\"Conexion\" type=\"string\">" + System.Security.SecurityElement.Escape(Cadena) +
                    "</value><value name=\"Tipo\" type=\"string\">MSSQL</value></values>");
            }
            Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", carpeta);

            TTransaction t = new TTransaction(new Acceso_MSSQLServer(Cadena, TipoBaseDatos.MSSQL));
            TSegUsuario usuario = new TSegUsuario(t.Conexion);
            usuario.Col.Login = "admin";
            usuario.Col.Password = "Welvavex1";
            usuario.Login(1);
            Llave = usuario.Col.Llave;
            t.Conexion.Close();
        }
    }
}

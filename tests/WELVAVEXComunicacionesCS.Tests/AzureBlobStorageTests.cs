/*
 * Runs the blob-storage wrapper TAzureBlobStorage against a local Azurite emulator. The Azurite
 * fixture picks a free loopback port, runs the start script named by the assembly's AzuriteStart
 * metadata and keeps the container URL with SAS that the script prints. xUnit builds one fixture
 * for all AzureBlobStorageTests and disposes it after the last test, which kills the emulator
 * through its pid file. Each test works under its own blob names, so the shared container holds no
 * clashing files.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Reflection;
using System.Text;
using WELVAVEX.Comunicaciones;
using Xunit;

namespace WELVAVEX.Comunicaciones.Tests
{
    /// <summary>Starts Azurite on a free port of 127.0.0.1 (stubs/Azurite/start.sh) and keeps the "containerUrl?sas" it prints.</summary>
    public sealed class Azurite : IDisposable
    {
        public readonly string Conexion;
        private readonly string _Carpeta = Path.Combine(Path.GetTempPath(), "azurite-tests-" + Process.GetCurrentProcess().Id);

        public Azurite()
        {
            // Port 0 makes the system choose a free port; the listener is stopped at once so
            // Azurite can bind that port.
            var libre = new TcpListener(IPAddress.Loopback, 0);
            libre.Start();
            int puerto = ((IPEndPoint)libre.LocalEndpoint).Port;
            libre.Stop();
            string script = typeof(Azurite).Assembly.GetCustomAttributes<AssemblyMetadataAttribute>().First(a => a.Key == "AzuriteStart").Value;
            var inicio = new ProcessStartInfo("bash", "\"" + script + "\"") { UseShellExecute = false, RedirectStandardOutput = true };
            inicio.EnvironmentVariables["AZURITE_PORT"] = puerto.ToString();
            inicio.EnvironmentVariables["AZURITE_LOCATION"] = _Carpeta;
            using (Process proceso = Process.Start(inicio))
            {
                // Output is read to the end before WaitForExit so a full pipe cannot block the
                // script, which must print the URL and exit while the emulator keeps running under
                // the pid kept in the folder.
                Conexion = proceso.StandardOutput.ReadToEnd().Trim();
                proceso.WaitForExit();
                Assert.Equal(0, proceso.ExitCode);
            }
        }

        public void Dispose()
        {
            string pid = Path.Combine(_Carpeta, "azurite.pid");
            // GetProcessById throws ArgumentException when no process has that id any more, and
            // that case is ignored.
            if (File.Exists(pid)) try { Process.GetProcessById(int.Parse(File.ReadAllText(pid).Trim())).Kill(); } catch (ArgumentException) { }
        }
    }

    public class AzureBlobStorageTests : IClassFixture<Azurite>
    {
        private readonly Azurite _Azurite;

        public AzureBlobStorageTests(Azurite pAzurite) => _Azurite = pAzurite;

        [Fact]
        public void Archivo_se_carga_se_lee_en_Base64_y_se_elimina()
        {
            var almacen = new TAzureBlobStorage(_Azurite.Conexion);
            byte[] contenido = Encoding.UTF8.GetBytes("planilla 2026-05");
            Assert.Equal("Correcto", almacen.CargaArchivoBlobStorage("planillas/1001.txt", new MemoryStream(contenido)));
            // The read gives the blob's bytes as a Base64 string, so it is compared with the
            // Base64 form of the uploaded bytes.
            Assert.Equal(Convert.ToBase64String(contenido), almacen.ObtieneArchivoBlobStorage("planillas/1001.txt"));

            Assert.Equal("Correcto", almacen.EliminaArchivoBlobStorage("planillas/1001.txt"));
            Assert.Equal(ServicioArchivosRespuesta.ArchivoNoExisteFTP, almacen.ObtieneArchivoBlobStorage("planillas/1001.txt"));
        }

        [Fact]
        public void Archivo_repetido_da_el_mensaje_del_servicio()
        {
            var almacen = new TAzureBlobStorage(_Azurite.Conexion);
            Assert.Equal("Correcto", almacen.CargaArchivoBlobStorage("planillas/1002.txt", new MemoryStream(new byte[] { 1 })));
            // A second upload under an existing name is refused, and the service's own message
            // comes back instead of Correcto.
            Assert.Equal("El archivo específico ya existe.", almacen.CargaArchivoBlobStorage("planillas/1002.txt", new MemoryStream(new byte[] { 2 })));
        }
    }
}

/*
 * Exercises more jobs of TActivos, TBancos and payroll lookups against a live SQL Server database.
 * Each test writes its rows under a company and a record number drawn from the clock. The Registro
 * fixture supplies the key that every façade call takes and the connection string that Fila uses
 * to insert setup rows directly. The contract-file test also starts an Azurite emulator through
 * the same start script as the storage tests. xUnit builds a new instance for every test, so
 * Dispose runs after each one and stops that emulator if its pid file exists.
 */
using System;
using System.Data;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Reflection;
using System.Text;
using WELVAVEX.AccesoDatos;
using WELVAVEX.AccesoTablas;
using Xunit;

namespace WELVAVEX.ControlBusiness.Tests
{
    /// <summary>More jobs of the fixed-assets façade (TActivos), of TBancos and of the payroll types; companies 15500-15599.</summary>
    public class ActivosMasTests : IClassFixture<Registro>, IDisposable
    {
        readonly string _Llave;
        // Each run works with a company and numbers of its own, so rows of earlier runs don't overlap.
        readonly int _Empresa = 15500 + (int)(DateTime.Now.Ticks % 100);
        /// <summary>
        /// Ranges over 1 to 1000000; for example, ticks ending in 123455 give 123456.
        /// </summary>
        readonly int _Numero = (int)(DateTime.Now.Ticks % 1000000) + 1;
        static readonly DateTime Fecha = new DateTime(2024, 1, 15);
        // The folder of the Azurite a test started (its pid file), stopped at the end of the test.
        readonly string _Carpeta = Path.Combine(Path.GetTempPath(), "azurite-controlbusiness-" + Process.GetCurrentProcess().Id);

        public ActivosMasTests(Registro pRegistro)
        {
            _Llave = pRegistro.Llave;
        }

        /// <summary>
        /// Runs after every test; a test that never started Azurite leaves no pid file, so Dispose
        /// returns early.
        /// </summary>
        public void Dispose()
        {
            string pid = Path.Combine(_Carpeta, "azurite.pid");
            if (!File.Exists(pid)) return;
            try { Process.GetProcessById(int.Parse(File.ReadAllText(pid).Trim())).Kill(); } catch (ArgumentException) { }
            // The folder is the same for every test of the process, so the file is deleted to keep
            // a later test's Dispose from acting on a stale process id.
            File.Delete(pid);
        }

        [Fact]
        public void Clasificacion_TiposYSubtiposSeListanBajoSuClaseYSuTipo()
        {
            Fila("Clases", "id_empresa", _Empresa, "id_clase", _Numero, "des_clase", "Vehículos");
            Fila("Tipos", "Id_Empresa", _Empresa, "Id_Tipo", _Numero, "Id_Clase", _Numero, "Des_tipo", "Carga");
            // This type belongs to a different class, so Assert.Single below proves that
            // Tipo_List_Web filters by class number.
            Fila("Tipos", "Id_Empresa", _Empresa, "Id_Tipo", _Numero + 1, "Id_Clase", _Numero + 1, "Des_tipo", "Otra clase");
            Fila("Sub_Tipos", "id_empresa", _Empresa, "id_sub_tipo", _Numero, "id_tipo", _Numero, "des_subtipo", "Camión");

            // The company number repeats every 100 runs and may already hold classes, so only
            // membership is checked.
            Assert.Contains(new TActivos().Clase_List_Web(_Llave, new ParamFilter { Empresa = _Empresa }), c => c.des_clase == "Vehículos");
            Assert.Equal("Carga", Assert.Single(new TActivos().Tipo_List_Web(_Llave, _Empresa, _Numero)).Des_tipo);
            Assert.Equal("Camión", Assert.Single(new TActivos().SubTipo_List_Web(_Llave, _Empresa, _Numero)).des_subtipo);
        }

        [Fact]
        public void Responsables_YProveedores_SeListanPorEmpresa()
        {
            Fila("Responsable", "Empresa", _Empresa, "Responsable_empleado", _Numero, "Responsable_Nombre", "Ana Mora");
            Fila("CXP_Proveedores", "Empresa", _Empresa, "ID", _Numero, "Nombre", "Equipos SA");

            Assert.Contains(new TActivos().Responsable_List_Web(_Llave, new ParamFilter { Empresa = _Empresa }), r => r.Responsable_Nombre == "Ana Mora");
            Assert.Contains(new TActivos().Proveedor_Lista(_Llave, null, new ParamFilter { Empresa = _Empresa }), p => p.Nombre == "Equipos SA");
        }

        [Fact]
        public void Empresa_SeConsultaPorIdYPorCedula()
        {
            Fila("Empresas_Activos", "Id", _Numero, "Nombre", "Arrendadora", "Cedula_juridica", "3-101-" + _Numero);

            Assert.Equal("Arrendadora", new TActivos().Empresa_ListKey(_Llave, _Numero).Nombre);
            Assert.Equal(_Numero, new TActivos().Empresa_Consultar_X_Cedula(_Llave, "3-101-" + _Numero).Id);
        }

        [Fact]
        public void Activos_ModificarYEliminar()
        {
            var activo = new TREG_Contratos_Detalle { id_empresa = _Empresa, Num_Activo = _Numero, Num_Anterior = "M-" + _Numero, Descripcion = "Montacargas", valor_compra = 1500, fecha_compra = Fecha, FechaCierre = Fecha };
            // An empty string from Guardar and Modificar means success.
            Assert.Equal("", new TActivos().Activos_Guardar(_Llave, activo));
            activo.Descripcion = "Montacargas eléctrico";
            Assert.Equal("", new TActivos().Activos_Modificar(_Llave, activo));
            Assert.Equal("Montacargas eléctrico", new TActivos().Activos_Consulta(_Llave, _Empresa, _Numero).Descripcion);

            Assert.Equal("", new TActivos().Activos_Eliminar(_Llave, _Numero, _Empresa, "test"));
            // After deletion, Activos_Consulta gives an empty record with Num_Activo 0 rather than
            // null.
            Assert.Equal(0, new TActivos().Activos_Consulta(_Llave, _Empresa, _Numero).Num_Activo);
        }

        [Fact]
        public void Validacion_Masiva_MarcaSoloLosNumerosQueYaExisten()
        {
            var linea = new TREG_Contratos_Detalle { id_empresa = _Empresa, Contrato_id = _Numero, Num_Activo = _Numero, Num_Anterior = "V-" + _Numero, fecha_compra = Fecha, FechaCierre = Fecha };
            Assert.StartsWith("ID:", new TActivos().Contrato_Detalle_Insert(_Llave, linea));
            var carga = new DataSet();
            DataTable tabla = carga.Tables.Add("Activos");
            tabla.Columns.Add("id_empresa", typeof(int));
            tabla.Columns.Add("Num_Anterior");
            // Row 0 reuses the Num_Anterior just inserted and row 1 uses an unused one, so only
            // the first must be marked.
            tabla.Rows.Add(_Empresa, "V-" + _Numero);
            tabla.Rows.Add(_Empresa, "N-" + _Numero);

            // The first table of the result keeps the uploaded row order and adds a MensajeError
            // per row, which is empty when the row passes.
            DataTable resultado = new TActivos().Contrato_Detalle_Validacion_Masiva(_Llave, carga, 1, "test").Tables[0];
            Assert.Equal("Ya existe un activo con número V-" + _Numero + ".", resultado.Rows[0]["MensajeError"]);
            Assert.Equal("", resultado.Rows[1]["MensajeError"]);
        }

        [Fact]
        public void ArchivosDeContrato_SeSubenSeListanYSeBorranConLaLineaDelActivo()
        {
            // Starts an emulator for this test alone; Dispose stops it afterwards.
            string contenedor = Azurite(out string cadena);
            string archivo = "contratos/" + _Numero + ".pdf";
            // Upload returns an empty string on success, and GetBlob gives the raw bytes back.
            Assert.Equal("", new TActivos().Azure_Storage_UploadBlob(archivo, new MemoryStream(Encoding.UTF8.GetBytes("contrato")), cadena, contenedor));
            Assert.Equal("contrato", Encoding.UTF8.GetString(new TActivos().Azure_Storage_GetBlob(archivo, cadena, contenedor)));
            var linea = new TREG_Contratos_Detalle { id_empresa = _Empresa, Contrato_id = _Numero, Num_Activo = _Numero, Num_Anterior = "A-" + _Numero, fecha_compra = Fecha, FechaCierre = Fecha };
            new TActivos().Contrato_Detalle_Insert(_Llave, linea);
            Assert.Equal("", new TActivos().Contratos_InsertFile(_Llave, new TRegContratoArchivos { Empresa = _Empresa, Contrato_id = _Numero, Activo_id = _Numero, URL_Imagen = archivo }));
            var filtro = new ParamFilter { Empresa = _Empresa, Id = _Numero };
            Assert.Equal(archivo, Assert.Single(new TActivos().Contratos_GetFiles(_Llave, filtro)).URL_Imagen);

            // Deleting the line also takes the connection string and container, and the next two
            // assertions show that it removes the linked file records and the blob.
            Assert.Equal("", new TActivos().Contrato_Detalle_Delete(_Llave, linea, cadena, contenedor));
            Assert.Empty(new TActivos().Contratos_GetFiles(_Llave, filtro));
            // GetBlob returns null once the blob is gone.
            Assert.Null(new TActivos().Azure_Storage_GetBlob(archivo, cadena, contenedor));
        }

        [Fact]
        public void Cierre_ListarDaLosMesesDeLaEmpresaYModificarCambiaElUsuario()
        {
            // Gives a year from 2000 to 2499 from the run's number; for example, _Numero 123456
            // gives 2456, so each run gets closing rows of its own.
            int ano = 2000 + _Numero % 500;
            new TActivos().Cierre_Guardar(_Llave, new TRegAFCierre { Empresa = _Empresa, Ano = ano, Mes = 3, Usuario = "marzo" });
            Assert.Equal("", new TActivos().Cierre_Modificar(_Llave, new TRegAFCierre { Empresa = _Empresa, Ano = ano, Mes = 3, Usuario = "revisado" }));

            Assert.Contains(new TActivos().Cierre_Listar(_Llave, new ParamFilter { Empresa = _Empresa }), c => c.Ano == ano && c.Mes == 3 && c.Usuario == "revisado");
        }

        [Fact]
        public void Bancos_CierresLaLlaveEsEmpresaFechaYTipo()
        {
            var fecha = new DateTime(2000 + _Numero % 500, 1, 31);
            // Cierres_Guardar answers with the closing type when it saves.
            Assert.Equal("B", new TBancos().Cierres_Guardar(_Llave, new TRegCierres { empresa = _Empresa, fecha = fecha, tipo = "B", usuario = "enero" }));
            Assert.Equal("enero", new TBancos().Cierres_Consulta(_Llave, _Empresa, fecha, "B").usuario);

            Assert.Equal("", new TBancos().Cierres_Eliminar(_Llave, _Empresa, fecha, "B"));
            // Consulting a deleted closing gives a record whose usuario is empty rather than null.
            Assert.Equal("", new TBancos().Cierres_Consulta(_Llave, _Empresa, fecha, "B").usuario);
        }

        [Fact]
        public void Bancos_Deposito_IngresarNumeraLosDepositos()
        {
            var deposito = new TRegCBDeposito { Empresa = _Empresa, Cuenta = 1, Numero = "D-" + _Numero, Fecha = new DateTime(2024, 5, 2), DetalleEfectivo = 100 };
            // Substring(3) drops the "ID:" prefix; for example, "ID:41" gives 41.
            int primero = int.Parse(new TBancos().Deposito_Ingresar(_Llave, deposito).Substring(3));
            deposito.Numero = "E-" + _Numero;
            // The second deposit gets the number right after the first one.
            Assert.Equal("ID:" + (primero + 1), new TBancos().Deposito_Ingresar(_Llave, deposito));
        }

        /// <summary>Writes one row of pTabla from name/value pairs.</summary>
        static void Fila(string pTabla, params object[] pPares)
        {
            // Each call opens its own connection on Registro.Cadena and closes it after the
            // insert.
            TTransaction t = new TTransaction(new Acceso_MSSQLServer(Registro.Cadena, TipoBaseDatos.MSSQL));
            TInsert smt = new TInsert(t.Conexion);
            smt.Table = pTabla;
            // pPares alternates column name and value, so it must hold an even count; an odd count
            // throws when pPares[i + 1] is read.
            for (int i = 0; i < pPares.Length; i += 2)
                smt.Into((string)pPares[i], new TValue(pPares[i + 1]));
            // On failure the assertion reports the insert's own error text.
            Assert.True(smt.Execute(), smt.MSG_Error);
            t.Conexion.Close();
        }

        /// <summary>Starts Azurite (stubs/Azurite/start.sh) on a free port; gives its container and, in pCadena, a storage connection string with the SAS it prints.</summary>
        string Azurite(out string pCadena)
        {
            var libre = new TcpListener(IPAddress.Loopback, 0);
            libre.Start();
            int puerto = ((IPEndPoint)libre.LocalEndpoint).Port;
            libre.Stop();
            string script = typeof(ActivosMasTests).Assembly.GetCustomAttributes<AssemblyMetadataAttribute>().First(a => a.Key == "AzuriteStart").Value;
            var inicio = new ProcessStartInfo("bash", "\"" + script + "\"") { UseShellExecute = false, RedirectStandardOutput = true };
            inicio.EnvironmentVariables["AZURITE_PORT"] = puerto.ToString();
            inicio.EnvironmentVariables["AZURITE_LOCATION"] = _Carpeta;
            string url;
            using (Process proceso = Process.Start(inicio))
            {
                // Reading all output before WaitForExit keeps a full pipe from blocking the
                // script, which prints the container URL with its SAS and then exits.
                url = proceso.StandardOutput.ReadToEnd().Trim();
                proceso.WaitForExit();
                Assert.Equal(0, proceso.ExitCode);
            }
            // The printed text has the form endpoint/container?sas, so Split('?') leaves the SAS
            // in partes[1].
            string[] partes = url.Split('?');
            int corte = partes[0].LastIndexOf('/');
            pCadena = "BlobEndpoint=" + partes[0].Substring(0, corte) + ";SharedAccessSignature=" + partes[1];
            return partes[0].Substring(corte + 1);
        }
    }
}

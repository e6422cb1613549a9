/*
 * Integration tests that call TPlanilla against a SQL Server database. Each test prepares or
 * clears rows with raw SQL through Escalar, then calls one or two TPlanilla methods with the
 * fixture's _Llave. It then reads the result back through TPlanilla or through a direct query, so
 * within each test the save must come before the read. The mail test also starts a local SMTP
 * receiver and rewrites the mail settings in Parametro_Generales while it runs.
 */
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.IO;
using WELVAVEX.AccesoTablas;
using Xunit;

namespace WELVAVEX.ControlBusiness.Tests
{
    /// <summary>Personal actions and employee self-service jobs of the payroll façade (TPlanilla); companies 15200-15299.</summary>
    public class PlanillaAccionesTests : IClassFixture<Registro>
    {
        /// <summary>
        /// Base company number. Tests add fixed offsets 90 to 94, and the first test adds _Dato %
        /// 90, which is 0 to 89, so its company never lands on a fixed offset.
        /// </summary>
        const int Empresa = 15200;
        readonly string _Llave;
        // Each run keys its rows by a number of its own, so rows of earlier runs don't collide.
        readonly int _Dato = (int)(DateTime.Now.Ticks / 10000000 % 1000000);

        /// <summary>
        /// xUnit builds a new instance for every test but passes each one the same Registro
        /// fixture. So _Llave is shared while _Dato is recomputed per test, and two tests started
        /// in the same second get the same _Dato.
        /// </summary>
        public PlanillaAccionesTests(Registro pRegistro)
        {
            _Llave = pRegistro.Llave;
        }

        static object Escalar(string pSql, params object[] pValores)
        {
            using (SqlConnection vConexion = new SqlConnection(Registro.Cadena))
            {
                vConexion.Open();
                SqlCommand vComando = new SqlCommand(pSql, vConexion);
                for (int i = 0; i < pValores.Length; i++)
                    vComando.Parameters.AddWithValue("@p" + i, pValores[i]);
                return vComando.ExecuteScalar();
            }
        }

        [Fact]
        public void ParametroAutogestion_InsertarED_GuardaLosBuzones_YConsultarLosDevuelve()
        {
            // Example: _Dato 123456 gives 123456 % 90 = 66, so company 15266; runs in different
            // seconds usually write to different companies.
            int vEmpresa = Empresa + _Dato % 90;
            // Removes the company's parameters left by an earlier run, so the later Consultar
            // reads only what this test saves.
            Escalar("Delete From RH_Parametros_Autogestion Where Empresa = @p0", vEmpresa);
            TRegParamAutogestion vParametro = new TRegParamAutogestion
            {
                Empresa = vEmpresa, UbicacionImagen = "", ComentarioInicio = "Bienvenido", CantidadAnos = 2,
                CorreoSalida = "rrhh@example.com", CorreoAsunto = "Autogestión", RutaAplicacion = "/autogestion", DiasAnular = 5,
                Buzones = new List<TRegParamAutogestion_Buzon>
                {
                    new TRegParamAutogestion_Buzon { Empresa = vEmpresa, Destinatario = "Gerencia", Correo = "gerencia@example.com", Usuario_Modifica = "test" }
                }
            };

            // The test expects an empty string back from the save.
            Assert.Equal("", new TPlanilla().Parametro_Autogestion_InsertarED(_Llave, vParametro));

            TRegParamAutogestion vLeido = new TPlanilla().Parametro_Autogestion_Consultar(_Llave, vEmpresa);
            Assert.Equal("Bienvenido", vLeido.ComentarioInicio);
            Assert.Equal(5, vLeido.DiasAnular);
            // Assert.Single fails if the read returns more or fewer than one mailbox, so the
            // single Buzones entry must be stored and listed exactly once.
            Assert.Equal("gerencia@example.com", Assert.Single(vLeido.Buzones).Correo);
        }

        [Fact]
        public void ParametroAutogestion_InsertarED_GuardaYModificaElDestinatarioDeLosEnvios()
        {
            // A fixed company, 15294, also used by SalarioAdelanto_Guardar_YConsultar, which
            // writes a different table.
            int vEmpresa = Empresa + 94;
            Escalar("Delete From RH_Parametros_Autogestion Where Empresa = @p0", vEmpresa);
            TRegParamAutogestion vParametro = new TRegParamAutogestion
            {
                Empresa = vEmpresa, ComentarioInicio = "Bienvenido", CantidadAnos = 2, CorreoSalida = "rrhh@example.com",
                CorreoDestinatarioEnvios = "planillas@example.com", DiasAnular = 5, Buzones = new List<TRegParamAutogestion_Buzon>()
            };

            Assert.Equal("", new TPlanilla().Parametro_Autogestion_InsertarED(_Llave, vParametro));
            Assert.Equal("planillas@example.com", new TPlanilla().Parametro_Autogestion_Consultar(_Llave, vEmpresa).CorreoDestinatarioEnvios);

            // The same record is saved again with only the recipient changed. The second
            // InsertarED must overwrite the existing company row rather than fail or add one, and
            // the read must return the new address.
            vParametro.CorreoDestinatarioEnvios = "jefaturas@example.com";
            Assert.Equal("", new TPlanilla().Parametro_Autogestion_InsertarED(_Llave, vParametro));
            Assert.Equal("jefaturas@example.com", new TPlanilla().Parametro_Autogestion_Consultar(_Llave, vEmpresa).CorreoDestinatarioEnvios);
        }

        [Fact]
        public void BuzonEnviarEmail_EnviaLaSugerencia_AlDestinatario()
        {
            // A new folder per run, named with a 32-digit Guid, so the single-file check below
            // cannot see messages from another run.
            string vCarpeta = Path.Combine(Path.GetTempPath(), "smtp014a-" + Guid.NewGuid().ToString("N"));
            // Port 0 is passed; the port actually used is read back from Port when the settings
            // are written.
            SmtpStandIn.SmtpReceiver vServidor = new SmtpStandIn.SmtpReceiver(0, vCarpeta);
            vServidor.Start();
            try
            {
                Escalar("Delete From Parametro_Generales Where Parametro_Nombre In ('MailServerAddress', 'MailPort', 'MailUsername')");
                Escalar("Insert Into Parametro_Generales (Parametro_Nombre, Parametro_Valor) Values ('MailServerAddress', '127.0.0.1'), ('MailPort', @p0), ('MailUsername', 'planilla@example.com')", vServidor.Port.ToString());

                Assert.Equal("", new TPlanilla().BuzonEnviarEmail(_Llave, Empresa, "Ana Mora", "ana@example.com",
                    "Gerencia", "gerencia@example.com", "Más sombra en el parqueo", ""));

                // Exactly one .eml file must be in the folder after the send.
                string vTexto = File.ReadAllText(Assert.Single(Directory.GetFiles(vCarpeta, "*.eml")));
                // The envelope recipient must be the mailbox address and the From header the
                // sender's address, so the suggestion travels from the employee to the mailbox.
                Assert.Contains("X-Envelope-To: <gerencia@example.com>", vTexto);
                Assert.Contains("From: ana@example.com", vTexto);
            }
            finally
            {
                // Runs even when an assert fails: it stops the receiver and removes the three mail
                // settings so later tests do not find them pointing at a closed port.
                vServidor.Stop();
                Escalar("Delete From Parametro_Generales Where Parametro_Nombre In ('MailServerAddress', 'MailPort', 'MailUsername')");
            }
        }

        [Fact]
        public void EliminarSolicitud_MarcaLaSolicitudEliminada()
        {
            // Inserts a pending ('PE') request of type 'VA' and reads its new key with Select
            // @@IDENTITY in the same batch. @@IDENTITY comes back as a decimal, hence
            // Convert.ToInt64, and the key is then narrowed to int for Eliminar_Solicitud.
            long vGestion = Convert.ToInt64(Escalar("Insert Into RH_Autogestion (Empresa, Empleado, Gestion_Tipo, Gestion_Estado, Gestion_FechaSolicitud) Values (@p0, @p1, 'VA', 'PE', GetDate()); Select @@IDENTITY", Empresa + 90, _Dato));

            Assert.Equal("", new TPlanilla().Eliminar_Solicitud(_Llave, (int)vGestion));

            // The request row is not removed: its state must change to 'EL'.
            Assert.Equal("EL", Convert.ToString(Escalar("Select Gestion_Estado From RH_Autogestion Where Gestion_id = @p0", vGestion)));
        }

        [Fact]
        public void AccionPersonal_Modificar_CambiaLaAccion()
        {
            // Action number 1 is inserted directly with the first comment, so Modificar has an
            // existing row to update; the date is given as yyyyMMdd text.
            Escalar("Insert Into RH_AccionPersonal (Empresa, Empleado, Numero, Tipo, Fecha, Comentario, Estado, TipoAccionInformativa) Values (@p0, @p1, 1, 'AM', '20240105', 'Llegada tardía', 'A', 0)", Empresa + 91, _Dato);
            TRegAccionPersonal vAccion = new TRegAccionPersonal
            {
                Empresa = Empresa + 91, Empleado_id = _Dato, Numero = 1, Tipo = "AM", Fecha = "20240105",
                Comentario = "Llegada tardía reiterada", Estado = "A", TipoAccionInformativa = 0, Usuario_Modifica = "test"
            };

            Assert.Equal("", new TPlanilla().AccionPersonal_Modificar(_Llave, vAccion));

            // Reads the row by company, employee and number to confirm the comment now holds the
            // new text.
            Assert.Equal("Llegada tardía reiterada", Convert.ToString(Escalar("Select Comentario From RH_AccionPersonal Where Empresa = @p0 And Empleado = @p1 And Numero = 1", Empresa + 91, _Dato)));
        }

        [Fact]
        public void BitacoraVacaciones_Guardar_YConsultarPorFecha()
        {
            DateTime vFecha = new DateTime(2024, 3, 1);
            TRegBitacoraVacaciones vBitacora = new TRegBitacoraVacaciones { Empresa = Empresa + 92, Empleado = _Dato, Fecha = vFecha, DiasActual = 7.5, DiasAcumulaVacaciones = 1.25m };

            Assert.Equal("", new TPlanilla().BitacoraVacaciones_Guardar(_Llave, vBitacora));

            // The lookup uses the same company, employee and date as the save. DiasActual is
            // compared as a double and DiasAcumulaVacaciones as a decimal, matching the record's
            // field types.
            TRegBitacoraVacaciones vLeida = new TPlanilla().BitacoraVacaciones_Consulta(_Llave, Empresa + 92, _Dato, vFecha);
            Assert.Equal(7.5, vLeida.DiasActual);
            Assert.Equal(1.25m, vLeida.DiasAcumulaVacaciones);
        }

        [Fact]
        public void Aguinaldo_Guardar_YConsultar()
        {
            TRegAguinaldo vAguinaldo = new TRegAguinaldo { Empresa = Empresa + 93, Empleado = _Dato, TipoPlanilla = 1, Ano = 2024, Meses = 12, Acumulado = 1200000m, Monto = 100000m, Embargo = 0m, Usuario_Modifica = "test" };

            Assert.Equal("", new TPlanilla().Aguinaldo_Guardar(_Llave, vAguinaldo));

            // The read key repeats the saved payroll type 1, year 2024 and 12 months, so a
            // mismatch in any of them would miss the row.
            TRegAguinaldo vLeido = new TPlanilla().Aguinaldo_Consulta(_Llave, Empresa + 93, _Dato, 1, 2024, 12);
            Assert.Equal(100000m, vLeido.Monto);
            Assert.Equal(1200000m, vLeido.Acumulado);
        }

        [Fact]
        public void SalarioAdelanto_Guardar_YConsultar()
        {
            TRegSalarioAdelanto vAdelanto = new TRegSalarioAdelanto { Empresa = Empresa + 94, Empleado = _Dato, TipoPlanilla = 1, NumNomina = 3, IndMontoPorc = "P", Valor = 40m, SalarioBase = 500000m, MonedaSalario = 1, SalarioAdelantoExtranjera = 0m, TipoCambio = 1m };

            Assert.Equal("", new TPlanilla().SalarioAdelanto_Guardar(_Llave, vAdelanto));

            // Read back by company, employee, payroll type 1 and payroll number 3, the values set
            // in the record above.
            TRegSalarioAdelanto vLeido = new TPlanilla().SalarioAdelanto_Consulta(_Llave, Empresa + 94, _Dato, 1, 3);
            Assert.Equal("P", vLeido.IndMontoPorc);
            Assert.Equal(40m, vLeido.Valor);
        }
    }
}

/*
 * Tests the payroll façade TPlanilla and the mail queue of TEmail against the live database named
 * by Registro.Cadena, using companies 14300 and 14301. Each test seeds or clears rows through
 * Escalar, calls the business method with the key from the fixture, then reads the tables back to
 * check the effect. The sending test points the mail parameters at a local SMTP receiver, queues
 * one message and checks the written .eml file and the emptied queue.
 */
using System;
using System.Data.SqlClient;
using System.IO;
using System.Linq;
using WELVAVEX.AccesoTablas;
using WELVAVEX.Planillas;
using Xunit;

namespace WELVAVEX.ControlBusiness.Tests
{
    /// <summary>Jobs of the payroll façade (TPlanilla) and its mail queue; companies 14300-14399.</summary>
    public class PlanillaTests : IClassFixture<Registro>
    {
        const int Empresa = 14300;
        /// <summary>
        /// Key from the shared fixture, passed to every façade call.
        /// </summary>
        readonly string _Llave;
        // Each run queues under a datum of its own, so rows of earlier runs don't overlap.
        readonly long _Dato = DateTime.Now.Ticks % 100000000;

        public PlanillaTests(Registro pRegistro)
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
        public void EnvioCorreo_EnviaLaCola_ConLasPlantillas_YLaVacia()
        {
            // A new folder per run, so the .eml files read below are only those this receiver
            // wrote.
            string vCarpeta = Path.Combine(Path.GetTempPath(), "smtp014-" + Guid.NewGuid().ToString("N"));
            // Port 0 is passed, and the MailPort row takes vServidor.Port only after Start has
            // run.
            SmtpStandIn.SmtpReceiver vServidor = new SmtpStandIn.SmtpReceiver(0, vCarpeta);
            vServidor.Start();
            try
            {
                // Deleting first leaves each of the three names with only the row inserted next;
                // the finally block deletes them again.
                Escalar("Delete From Parametro_Generales Where Parametro_Nombre In ('MailServerAddress', 'MailPort', 'MailUsername')");
                Escalar("Insert Into Parametro_Generales (Parametro_Nombre, Parametro_Valor) Values ('MailServerAddress', '127.0.0.1'), ('MailPort', @p0), ('MailUsername', 'planilla@example.com')", vServidor.Port.ToString());
                Escalar("Delete From PL_CorreoEstructura Where Estructura In (@p0, @p1)", (short)EnumCorreoEstructura.AUTOGESTION_APRUEBA_RECHA, (short)EnumCorreoEstructura.AUTOGESTION_APRUEBA);
                // The first template's text is expected as the subject, as the Subject assertion
                // checks.
                Escalar("Insert Into PL_CorreoEstructura (Estructura, Texto) Values (@p0, 'Solicitud aprobada'), (@p1, '<b>Su solicitud fue aprobada</b>')", (short)EnumCorreoEstructura.AUTOGESTION_APRUEBA_RECHA, (short)EnumCorreoEstructura.AUTOGESTION_APRUEBA);

                TEmail vEmail = new TEmail();
                // MensajeError is the assertion message, so a failed insert shows its reason.
                Assert.True(vEmail.InsertColaCorreos(Empresa, _Dato, "empleado@example.com", "jefe@example.com",
                    EnumCorreoEstructura.AUTOGESTION_APRUEBA_RECHA, EnumCorreoEstructura.AUTOGESTION_APRUEBA, EnumTipoCola.ACCION_AUTOGESTION, ""), vEmail.MensajeError);

                Assert.Equal("", new TPlanilla().EnvioCorreo(500));

                // The queue may hold other tests' messages too: this one is the mail to its employee.
                string vTexto = Directory.GetFiles(vCarpeta, "*.eml").Select(File.ReadAllText).Single(t => t.Contains("<empleado@example.com>"));
                Assert.Contains("X-Envelope-To: <empleado@example.com> <jefe@example.com>", vTexto);
                Assert.Contains("Subject: Solicitud aprobada", vTexto);
                // Once sent, the queued row for this company and datum is expected to be gone.
                Assert.Equal(0, Convert.ToInt32(Escalar("Select Count(*) From PL_ColaCorreos Where Empresa = @p0 And Id = @p1", Empresa, _Dato)));
            }
            finally
            {
                // Runs even when an assertion fails, so the receiver stops and the mail parameters
                // naming its port are removed.
                vServidor.Stop();
                Escalar("Delete From Parametro_Generales Where Parametro_Nombre In ('MailServerAddress', 'MailPort', 'MailUsername')");
            }
        }

        [Fact]
        public void ProcesarColaCorreos_SinPlantilla_DejaElCorreoEnCola_ConElMotivo()
        {
            TEmail vEmail = new TEmail();
            // No template row is written for GESTION_ARCHIVO_AUTORIZACION; the test relies on none
            // existing.
            Assert.True(vEmail.InsertColaCorreos(Empresa + 1, _Dato, "rrhh@example.com", "",
                EnumCorreoEstructura.GESTION_ARCHIVO_AUTORIZACION, EnumCorreoEstructura.GESTION_ARCHIVO_AUTORIZACION_GENERICO, EnumTipoCola.ACCION_AUTOGESTION, ""), vEmail.MensajeError);

            new TEmail().ProcesarColaCorreos(500);

            // The failed attempt is expected to leave the row queued with Cola_Intento 1 and an
            // error naming the missing structure.
            Assert.Equal(1, Convert.ToInt32(Escalar("Select Cola_Intento From PL_ColaCorreos Where Empresa = @p0 And Id = @p1", Empresa + 1, _Dato)));
            Assert.Equal("No existe la estructura de correo GESTION_ARCHIVO_AUTORIZACION",
                Convert.ToString(Escalar("Select Cola_MSG_Error From PL_ColaCorreos Where Empresa = @p0 And Id = @p1", Empresa + 1, _Dato)));
        }

        [Fact]
        public void GenerarPlanilla_ConLlaveInvalida_NoCalcula()
        {
            TRegPlanilla vParametros = new TRegPlanilla { Empresa = Empresa, TipoPlanilla = 1, Periodicidad = 1, Usuario_ID = "test", Modulo = "PL" };
            // An unknown key is expected to return the message without calculating.
            Assert.Equal("Conexión inválida", new TPlanilla().GenerarPlanilla("llave-invalida", vParametros));
        }
    }
}

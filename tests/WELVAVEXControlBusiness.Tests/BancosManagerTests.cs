/*
 * Tests banking, payroll and asset jobs of TBancos, TPlanilla and TActivos against the Registro
 * fixture's database, with a fixed company number for each test. Each test prepares or clears its
 * rows through Escalar, which runs parameterised SQL on a connection of its own. It then calls the
 * façade with the fixture's key and checks the outcome either through the façade or with direct
 * SQL. The mail test also runs an in-process SMTP receiver that saves each message as a file, and
 * it points the mail parameters at that receiver only while the test runs.
 */
using System;
using System.Data.SqlClient;
using System.IO;
using System.Collections.Generic;
using WELVAVEX.AccesoTablas;
using WELVAVEX.Planillas;
using Xunit;

namespace WELVAVEX.ControlBusiness.Tests
{
    /// <summary>
    /// Jobs of the banks' façade (TBancos), of TPlanilla's mail, catalog, clock-in and personnel
    /// action calls and of TActivos' contracts and lists; companies 16200-16299.
    /// </summary>
    public class BancosManagerTests : IClassFixture<Registro>
    {
        readonly string _Llave;
        // Each run works under numbers of its own, so rows of earlier runs don't overlap.
        readonly int _Numero = (int)(DateTime.Now.Ticks % 1000000);

        public BancosManagerTests(Registro pRegistro)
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
        public void Cuentas_ConsultaMonDaLasDeLaMonedaYEliminarQuitaLaCuenta()
        {
            int vEmpresa = 16200;
            // Company numbers are fixed per test, so rows left by earlier runs are removed first
            // and the counts below start from zero.
            Escalar("Delete From CB_BancosCuentas Where Empresa = @p0", vEmpresa);
            // Guardar answers with the saved account ID as text.
            Assert.Equal("1", new TBancos().Cuentas_Guardar(_Llave, new TRegCBCuentas { Empresa = vEmpresa, ID = 1, Nombre = "Colones", Moneda = 1 }));
            Assert.Equal("2", new TBancos().Cuentas_Guardar(_Llave, new TRegCBCuentas { Empresa = vEmpresa, ID = 2, Nombre = "Dólares", Moneda = 2 }));

            // Only the account in currency 2 comes back.
            Assert.Equal("Dólares", Assert.Single(new TBancos().Cuentas_ConsultaMon(_Llave, vEmpresa, 2)).Nombre);
            Assert.Equal(2, new TBancos().Cuentas_Listar(_Llave, new ParamFilter { Empresa = vEmpresa }).Count);
            Assert.Equal("", new TBancos().Cuentas_Eliminar(_Llave, vEmpresa, 1));
            // Deleting account 1 leaves account 2 as the only one listed.
            Assert.Equal(2, Assert.Single(new TBancos().Cuentas_Listar(_Llave, new ParamFilter { Empresa = vEmpresa })).ID);
        }

        [Fact]
        public void InterfazAux_GuardarNumeraLosChequesYModificarLosTermina()
        {
            int vEmpresa = 16201;
            var vCheque = new TRegCBInterfazAuxiliares { Empresa = vEmpresa, Cuenta = 3, Fecha = new DateTime(2024, 5, 2), Beneficiario = "Ana Mora", Monto = 150, Concepto = "Liquidación" };
            // Guardar numbers each cheque and returns that number as text, so the second save of
            // the same object gets the next number.
            int vPrimero = int.Parse(new TBancos().InterfazAux_Guardar(_Llave, vCheque));
            vCheque.Beneficiario = "Luis Soto";
            Assert.Equal((vPrimero + 1).ToString(), new TBancos().InterfazAux_Guardar(_Llave, vCheque));

            vCheque.Terminado = true;
            Assert.Equal("", new TBancos().InterfazAux_Modificar(_Llave, vCheque));
            // After Modificar only the second cheque reads true; the first one keeps false.
            Assert.Equal(true, Escalar("Select Terminado From CB_BancosInterfazAuxiliares Where Empresa = @p0 And ID = @p1", vEmpresa, vPrimero + 1));
            Assert.Equal(false, Escalar("Select Terminado From CB_BancosInterfazAuxiliares Where Empresa = @p0 And ID = @p1", vEmpresa, vPrimero));
        }

        [Fact]
        public void SendLista_EnviaCadaCorreoYAuditaElEnvio()
        {
            int vEmpresa = 16202;
            string vCarpeta = Path.Combine(Path.GetTempPath(), "smtp014b-" + Guid.NewGuid().ToString("N"));
            // Port 0 lets the receiver take a free port, which is read back through Port; each
            // received message is written into the temporary folder.
            SmtpStandIn.SmtpReceiver vServidor = new SmtpStandIn.SmtpReceiver(0, vCarpeta);
            vServidor.Start();
            try
            {
                // Replaces the server, port and sender parameters so that SendLista delivers to
                // the local receiver.
                Escalar("Delete From Parametro_Generales Where Parametro_Nombre In ('MailServerAddress', 'MailPort', 'MailUsername')");
                Escalar("Insert Into Parametro_Generales (Parametro_Nombre, Parametro_Valor) Values ('MailServerAddress', '127.0.0.1'), ('MailPort', @p0), ('MailUsername', 'planilla@example.com')", vServidor.Port.ToString());
                var vCorreos = new List<TEmail>
                {
                    new TEmail { Destino = "ana@example.com", Subject = "Colilla", Cuerpo = "Su colilla" },
                    new TEmail { Destino = "luis@example.com", Subject = "Colilla", Cuerpo = "Su colilla" }
                };

                var vRespuestas = new TPlanilla().SendLista(_Llave, vEmpresa, vCorreos, "COL" + _Numero, "admin", "PL");

                Assert.All(vRespuestas, r => Assert.Equal("", r.MensajeError));
                // Two mails in the list give two .eml files, which shows both were sent.
                Assert.Equal(2, Directory.GetFiles(vCarpeta, "*.eml").Length);
                // A single audit row covers the whole batch, keyed by company and batch code
                // joined by a bar, such as 16202|COL4567.
                Assert.Equal(1, Convert.ToInt32(Escalar("Select Count(*) From Audit Where TableName = 'ENVIOCORREO' And PrimaryKeyValue = @p0", vEmpresa + "|COL" + _Numero)));
            }
            finally
            {
                // Stopping the receiver and removing the parameters in finally keeps later tests
                // from mailing to a closed port, even when an assertion fails.
                vServidor.Stop();
                Escalar("Delete From Parametro_Generales Where Parametro_Nombre In ('MailServerAddress', 'MailPort', 'MailUsername')");
            }
        }

        [Fact]
        public void CatalogoYCentrosDeCosto_SeConsultanPorSuCodigoYSeListanPorEmpresa()
        {
            int vEmpresa = 16203;
            Escalar("Delete From Catalogo Where Empresa = @p0", vEmpresa);
            Escalar("Delete From Catalogo_Centro_Costo Where Empresa = @p0", vEmpresa);
            // Catalogo_Guardar answers with the account's ID as text.
            Assert.Equal("7", new TPlanilla().Catalogo_Guardar(_Llave, new TRegCatalogo { Empresa = vEmpresa, ID = 7, Cuenta = "1-01", Nombre = "Caja" }));
            // Cost centres are inserted directly, because only their lookup and listing are under
            // test.
            Escalar("Insert Into Catalogo_Centro_Costo (Empresa, ID, Centro_Costo, Nombre) Values (@p0, 5, 'A05', 'Ventas'), (@p0, 6, 'A06', 'Bodega')", vEmpresa);

            // The lookup goes by account code, not by ID.
            Assert.Equal(7, new TPlanilla().Catalogo_ConsultaCuenta(_Llave, vEmpresa, "1-01").ID);
            Assert.Equal("Caja", Assert.Single(new TPlanilla().Catalogo_Listar(_Llave, new ParamFilter { Empresa = vEmpresa })).Nombre);
            Assert.Equal("Ventas", new TPlanilla().CentroCostos_ConsultaCentroCosto(_Llave, vEmpresa, "A05").Nombre);
            Assert.Equal(2, new TPlanilla().CentroCostos_ListarCCC(_Llave, new ParamFilter { Empresa = vEmpresa }).Count);
        }

        [Fact]
        public void ControlEntradasDetalle_ListarDaLasMarcasDelEmpleadoYEliminarQuitaUna()
        {
            int vEmpresa = 16204;
            DateTime vFecha = new DateTime(2024, 6, 3);
            Escalar("Delete From RM_Control_Entradas_Detalle Where Empresa = @p0", vEmpresa);
            // Two marks of employee 7 on the same day, with IDs 1 and 2, so deleting one still
            // leaves the other to find.
            Escalar("Insert Into RM_Control_Entradas_Detalle (ID, Empresa, Sucursal, Empleado, Fecha, HorasExtra, HorasNoLab, HorasDobles, Feriado, HorasCalc, HorasJornada, Diferencia, DiferenciaMod, Estado) " +
                "Values (1, @p0, 1, 7, @p1, 2, 0, 0, 0, @p1, @p1, 0, 0, 'P'), (2, @p0, 1, 7, @p1, 1, 0, 0, 0, @p1, @p1, 0, 0, 'P')", vEmpresa, vFecha);

            var vFiltro = new ParamFilter { Empresa = vEmpresa, Sucursal = 1, Empleado = 7 };
            Assert.Equal(2, new TPlanilla().ControlEntradasDetalle_Listar(_Llave, vFiltro).Count);
            Assert.Equal("", new TPlanilla().ControlEntradasDetalle_Eliminar(_Llave, 1, vEmpresa, 1, 7, vFecha));
            // Only the mark with ID 2 is left after the delete.
            Assert.Equal(2, Assert.Single(new TPlanilla().ControlEntradasDetalle_Listar(_Llave, vFiltro)).ID);
        }

        [Fact]
        public void AccionPersonal_ActualizarEstadoYEliminar()
        {
            int vEmpresa = 16205;
            // Inserts a pending action ('P') with the run's number as employee, so each run has an
            // action of its own.
            Escalar("Insert Into RH_AccionPersonal (Empresa, Empleado, Numero, Tipo, Fecha, Comentario, Estado, TipoAccionInformativa) Values (@p0, @p1, 1, 'VA', '20240105', 'Vacaciones', 'P', 0)", vEmpresa, _Numero);

            Assert.Equal("", new TPlanilla().AccionPersonal_ActualizarEstado(_Llave, new TRegAccionPersonal { Empresa = vEmpresa, Empleado_id = _Numero, Numero = 1, Estado = "A", Usuario_Modifica = "jefe" }));
            // Reads the row with SQL to show the state was stored as 'A'.
            Assert.Equal("A", Convert.ToString(Escalar("Select Estado From RH_AccionPersonal Where Empresa = @p0 And Empleado = @p1 And Numero = 1", vEmpresa, _Numero)));
            Assert.Equal("", new TPlanilla().AccionPersonal_Eliminar(_Llave, vEmpresa, _Numero, 1));
            // No rows left for that employee confirm that the action was removed.
            Assert.Equal(0, Convert.ToInt32(Escalar("Select Count(*) From RH_AccionPersonal Where Empresa = @p0 And Empleado = @p1", vEmpresa, _Numero)));
        }

        [Fact]
        public void EncabezadoFormatoReporte_EliminarBorraElFormatoConSuDetalle()
        {
            int vEmpresa = 16206;
            Escalar("Delete From Pl_Encabezado_FormatoReporte Where Empresa = @p0", vEmpresa);
            Escalar("Delete From Pl_Detalle_FormatoReporte Where Empresa = @p0", vEmpresa);
            // Format 1 gets two detail rows and format 2 gets one.
            Escalar("Insert Into Pl_Encabezado_FormatoReporte (Empresa, Id, NombreFormato) Values (@p0, 1, 'Banco'), (@p0, 2, 'CCSS')", vEmpresa);
            Escalar("Insert Into Pl_Detalle_FormatoReporte (Empresa, Id, Movimiento_Id, Tipo, NombreCampo) Values (@p0, 1, 3, 'I', 'Salario'), (@p0, 1, 4, 'D', 'CCSS'), (@p0, 2, 4, 'D', 'CCSS')", vEmpresa);

            Assert.Equal("", new TPlanilla().EncabezadoFormatoReporte_Eliminar(_Llave, vEmpresa, 1));
            // Before the delete both Id sums were 4 (1+2 and 1+1+2); a sum of 2 means only format
            // 2 and its one detail row remain.
            Assert.Equal(2, Convert.ToInt32(Escalar("Select Sum(Id) From Pl_Encabezado_FormatoReporte Where Empresa = @p0", vEmpresa)));
            Assert.Equal(2, Convert.ToInt32(Escalar("Select Sum(Id) From Pl_Detalle_FormatoReporte Where Empresa = @p0", vEmpresa)));
        }

        [Fact]
        public void Contratos_ModificarListarYEliminar_YSuDetalleSeModifica()
        {
            int vEmpresa = 16207;
            var vContrato = new TREG_Contratos { Empresa = vEmpresa, Numero_Contrato = "C-" + _Numero, Monto_Contrato = 900 };
            // Substring(3) drops the "ID:" prefix of Guardar's answer to get the new contract
            // number.
            vContrato.Contrato_id = int.Parse(new TActivos().Contratos_Guardar(_Llave, vContrato).Substring(3));
            vContrato.Numero_Contrato = "C2-" + _Numero;
            Assert.Equal("", new TActivos().Contratos_Modificar(_Llave, vContrato));
            Assert.Contains(new TActivos().Contratos_List_Web(_Llave, vEmpresa), c => c.Contrato_id == vContrato.Contrato_id && c.Numero_Contrato == "C2-" + _Numero);

            var vLinea = new TREG_Contratos_Detalle { id_empresa = vEmpresa, Contrato_id = vContrato.Contrato_id, Num_Activo = _Numero, Num_Anterior = "CM-" + _Numero, Descripcion = "Grúa", fecha_compra = new DateTime(2024, 1, 10), FechaCierre = new DateTime(2024, 1, 10) };
            new TActivos().Contrato_Detalle_Insert(_Llave, vLinea);
            // The insert's answer is not kept, so the line's Detalle_id is read back with SQL
            // before Update.
            vLinea.Detalle_id = Convert.ToInt32(Escalar("Select Detalle_id From Contratos_Detalle Where id_empresa = @p0 And Contrato_id = @p1", vEmpresa, vContrato.Contrato_id));
            vLinea.Descripcion = "Grúa hidráulica";
            Assert.Equal("", new TActivos().Contrato_Detalle_Update(_Llave, vLinea));
            Assert.Equal("Grúa hidráulica", Convert.ToString(Escalar("Select Descripcion From Contratos_Detalle Where id_empresa = @p0 And Detalle_id = @p1", vEmpresa, vLinea.Detalle_id)));

            Assert.Equal("", new TActivos().Contratos_Eliminar(_Llave, vContrato.Contrato_id, vEmpresa, "test"));
            // After the delete the contract no longer appears in the company's list.
            Assert.DoesNotContain(new TActivos().Contratos_List_Web(_Llave, vEmpresa), c => c.Contrato_id == vContrato.Contrato_id);
        }

        [Fact]
        public void MonedasAreasYDepartamentos_SeListanParaLosActivos()
        {
            int vEmpresa = 16208;
            Escalar("Delete From Monedas Where Empresa = @p0", vEmpresa);
            Escalar("Delete From PL_Areas Where Id = @p0", vEmpresa);
            Escalar("Delete From PL_Departamentos Where Empresa = @p0", vEmpresa);
            Escalar("Insert Into Monedas (ID, Empresa, Nombre, Es_Base) Values (1, @p0, 'Colón', 1)", vEmpresa);
            Escalar("Insert Into PL_Areas (Id, Descripcion) Values (@p0, 'Operaciones')", vEmpresa);
            // Bodega is placed in the area whose number equals the company and Ventas in area 1,
            // so a department list filtered by area gives only Bodega.
            Escalar("Insert Into PL_Departamentos (Empresa, Area, Id, Descripcion, Usuario_Modifica, Usuario_Fecha_Actualiza) Values (@p0, @p0, 1, 'Bodega', 'test', '20240101'), (@p0, 1, 2, 'Ventas', 'test', '20240101')", vEmpresa);

            // EsBase reflects the Es_Base flag inserted above.
            Assert.True(Assert.Single(new TActivos().Moneda_List_Web(_Llave, new ParamFilter { Empresa = vEmpresa })).EsBase);
            // Area_Lista filters by ParamFilter.Id, which here holds the company number used as
            // the area Id.
            Assert.Equal("Operaciones", Assert.Single(new TActivos().Area_Lista(_Llave, null, new ParamFilter { Id = vEmpresa })).Descripcion);
            Assert.Equal("Bodega", Assert.Single(new TActivos().Departamento_List_Web(_Llave, vEmpresa, vEmpresa)).Descripcion);
        }
    }
}

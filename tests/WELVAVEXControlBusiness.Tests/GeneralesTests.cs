/*
 * Checks a set of smaller façades against the database: general parameters, modules, the service
 * log, report descriptions and report building, bank accounts, and the payroll insurance types,
 * holiday exceptions and time-clock entries. Each test saves through a façade with the fixture's
 * key and reads the row back through the same façade. Where no façade read is used, the test reads
 * through Escalar, which runs raw SQL on Registro.Cadena. Escalar also clears and seeds the rows
 * the report and holiday tests depend on, so reruns start from the same state.
 */
using System;
using System.Data.SqlClient;
using System.Diagnostics;
using WELVAVEX.AccesoTablas;
using Xunit;

namespace WELVAVEX.ControlBusiness.Tests
{
    /// <summary>
    /// Jobs of TGenerales, TLogging, TReport, TBancos and of TPlanilla's payroll types, holiday
    /// exceptions and time-clock entries; companies 14700-14799.
    /// </summary>
    public class GeneralesTests : IClassFixture<Registro>
    {
        const int Empresa = 14700;
        readonly string _Llave;
        // Each run works with numbers of its own, so rows of earlier runs don't overlap.
        readonly int _Numero = (int)(DateTime.Now.Ticks % 1000000) + 1;

        public GeneralesTests(Registro pRegistro)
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
        public void ParametroGenerales_GuardarConsultarYEliminar()
        {
            // The parameter name carries _Numero, so a rerun never finds an earlier row under it.
            string vNombre = "Prueba14700-" + _Numero;
            Assert.Equal("valor", new TGenerales().ParametroGenerales_Guardar(_Llave, new TRegParamGenerales { Parametro_Nombre = vNombre, Parametro_Valor = "valor" }));
            Assert.Equal("valor", new TGenerales().ParamGrals_Consulta(_Llave, vNombre).Parametro_Valor);

            Assert.Equal("", new TGenerales().ParametroGenerales_Eliminar(_Llave, vNombre));
            // Once the parameter is deleted, Consulta still returns a record, with a null value.
            Assert.Null(new TGenerales().ParamGrals_Consulta(_Llave, vNombre).Parametro_Valor);
        }

        [Fact]
        public void Modulos_GuardarDevuelveElIdYLaConsultaLoLee()
        {
            var vModulo = new TRegModulos { ID = _Numero, Nombre = "Planillas", BaseDeDatos = "PL", Act_General = true };
            // Guardar replies with the ID it was given, as text.
            Assert.Equal(_Numero.ToString(), new TGenerales().Modulos_Guardar(_Llave, vModulo));

            var vLeido = new TGenerales().Modulos_Consulta(_Llave, _Numero);
            Assert.Equal("Planillas", vLeido.Nombre);
            Assert.True(vLeido.Act_General);
        }

        [Fact]
        public void Logging_EscribirGuardaLaActividadMarcadaComoError()
        {
            string vActividad = "Fallo de prueba " + _Numero;
            // Escribir takes no session key; the row is then found by its run-specific activity
            // text.
            new TLogging().Escribir(vActividad, EventLogEntryType.Error, "Prueba14700");

            Assert.Equal("Prueba14700", Escalar("Select Servicio From Bitacora_Servicios Where Actividad = @p0", vActividad));
            // The Error entry type must be stored as EsError true.
            Assert.Equal(true, Escalar("Select EsError From Bitacora_Servicios Where Actividad = @p0", vActividad));
        }

        [Fact]
        public void Report_Descripciones_InsertNumeraYListKeyLoLee()
        {
            string vTexto = "Ventas por zona " + _Numero;
            Assert.Equal("", new TReport().Report_Descripciones_Insert(_Llave, new TRegDescripciones { Desc = vTexto, Imagen = "zona.png" }));

            // Insert replies with an empty string rather than the new ID, so the ID is looked up
            // by the description text.
            long vId = Convert.ToInt64(Escalar("Select Report_ID From Report_Descripciones Where Report_Desc = @p0", vTexto));
            Assert.Equal(vTexto, new TReport().Report_Descripciones_ListKey(_Llave, vId).Desc);
        }

        [Fact]
        public void Generar_Reporte_ArmaElReporteDelTipoPedido()
        {
            int vEmpresa = Empresa + 2;
            // This company's rows are deleted and reinserted so the report sees exactly one
            // pending line.
            foreach (string vTabla in new[] { "Factura_Detalle_Pendiente_Entrega", "Articulo", "Sucursal" })
                Escalar("Delete From " + vTabla + " Where Emp_Id = @p0", vEmpresa);
            Escalar("Insert Into Sucursal (Emp_Id, Suc_Id, Suc_Nombre) Values (@p0, 1, 'Centro')", vEmpresa);
            Escalar("Insert Into Articulo (Emp_Id, Articulo_Id, Articulo_Nombre) Values (@p0, 'G1', 'Silla')", vEmpresa);
            Escalar("Insert Into Factura_Detalle_Pendiente_Entrega (Emp_Id, TipoDoc_Id, Suc_Id, Caja_Id, Factura_Id, Detalle_Id, Articulo_Id, Detalle_Cantidad, Detalle_Entregado) Values (@p0, 1, 1, 1, 1, 1, 'G1', 5, 2)", vEmpresa);

            var vDatos = new TReport().Generar_Reporte(_Llave, new TParamRep { Tipo = TTipoReporte.ArticulosEnValePendiente, Empresa = vEmpresa, Sucursales = "1" });
            var vFilas = vDatos.Tables["ArticuloEnValePendiente"].Rows;
            Assert.Equal(1, vFilas.Count);
            // Pending is quantity minus delivered: 5 - 2 = 3.
            Assert.Equal(3.0, Convert.ToDouble(vFilas[0]["Pendiente"]));
        }

        [Fact]
        public void Bancos_CuentasGuardarYConsultar()
        {
            var vCuenta = new TRegCBCuentas { Empresa = Empresa, ID = _Numero, Nombre = "Cuenta corriente", Moneda = 1, Saldo_Inicial = 2500 };
            Assert.Equal(_Numero.ToString(), new TBancos().Cuentas_Guardar(_Llave, vCuenta));

            var vLeida = new TBancos().Cuentas_Consulta(_Llave, Empresa, _Numero);
            Assert.Equal("Cuenta corriente", vLeida.Nombre);
            Assert.Equal(2500, vLeida.Saldo_Inicial);
        }

        [Fact]
        public void TipoSeguro_GuardarYListarPorDescripcion()
        {
            string vDescripcion = "Riesgos " + _Numero;
            // Guardar's reply is not checked; the listing below is what shows the save.
            new TPlanilla().TipoSeguro_Guardar(_Llave, new TRegTipoSeguro { Descripcion = vDescripcion, Cod_SICERE = "RT", Usuario_Modifica = "test" });

            var vLista = new TPlanilla().TipoSeguro_Listar(_Llave, new ParamFilter { Descripcion = vDescripcion });
            // Assert.Single needs exactly one match, which the run-specific description provides.
            Assert.Equal("RT", Assert.Single(vLista).Cod_SICERE);
        }

        [Fact]
        public void ExcepcionesFeriados_GuardarDevuelveElDiaYLaConsultaLoLee()
        {
            // Day 1 to 28 and month 1 to 12 come from _Numero: 100 gives 100 % 28 + 1 = 17 and 100
            // / 28 % 12 + 1 = 4. Only 336 such pairs exist and runs can repeat one, hence the
            // delete first.
            int vEmpresa = Empresa + 1, vDia = _Numero % 28 + 1, vMes = _Numero / 28 % 12 + 1;
            Escalar("Delete From PL_ExcepcionesFeriados Where Empresa = @p0 And Dia = @p1 And Mes = @p2", vEmpresa, vDia, vMes);
            var vExcepcion = new TRegExcepcionesFeriados { Empresa = vEmpresa, Dia = vDia, Mes = vMes, Nombre = "Feriado local", Usuario = "test", Estado = true, Usuario_Modifica = "test" };
            // The reply is the day of the saved exception.
            Assert.Equal(vDia.ToString(), new TPlanilla().ExcepcionesFeriados_Guardar(_Llave, vExcepcion));

            Assert.Equal("Feriado local", new TPlanilla().ExcepcionesFeriados_Consulta(_Llave, vEmpresa, vDia, vMes).Nombre);
        }

        [Fact]
        public void ControlEntradasDetalle_GuardarYConsultarPorLaLlaveCompleta()
        {
            DateTime vFecha = new DateTime(2024, 6, 3);
            var vEntrada = new TRegControlEntradasDetalle
            {
                ID = _Numero, Empresa = Empresa, Sucursal = 1, Empleado = 7, Fecha = vFecha, HorasExtra = 1.5m, Estado = "P",
                HorasCalc = vFecha.AddHours(9), HorasJornada = vFecha.AddHours(8)
            };
            Assert.Equal(_Numero.ToString(), new TPlanilla().ControlEntradasDetalle_Guardar(_Llave, vEntrada));

            // The lookup needs the full key: ID, company, branch, employee and date.
            var vLeida = new TPlanilla().ControlEntradasDetalle_Consulta(_Llave, _Numero, Empresa, 1, 7, vFecha);
            Assert.Equal(1.5m, vLeida.HorasExtra);
            Assert.Equal("P", vLeida.Estado);
        }
    }
}

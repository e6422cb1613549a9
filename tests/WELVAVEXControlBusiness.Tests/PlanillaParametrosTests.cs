/*
 * Covers the payroll setup operations of TPlanilla: payroll types, payroll parameters, temporary
 * incomes and deductions, accumulated vacation ranges, schedules, office accounts and unapplied
 * deductions, for companies 15100 to 15199. Each test clears its rows through Ejecutar, saves with
 * the façade, then reads back with the matching Consulta or Listar. The session key comes from the
 * shared Registro fixture, and one test passes an invalid key to check the message returned
 * instead of a save.
 */
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using WELVAVEX.AccesoTablas;
using Xunit;

namespace WELVAVEX.ControlBusiness.Tests
{
    /// <summary>Payroll setup jobs of the payroll façade (TPlanilla); companies 15100-15199.</summary>
    public class PlanillaParametrosTests : IClassFixture<Registro>
    {
        /// <summary>
        /// Tests add 0 to 5 to this base so their rows don't overlap.
        /// </summary>
        const int Empresa = 15100;
        readonly string _Llave;

        public PlanillaParametrosTests(Registro pRegistro)
        {
            _Llave = pRegistro.Llave;
        }

        static void Ejecutar(string pSql, params object[] pValores)
        {
            using (SqlConnection vConexion = new SqlConnection(Registro.Cadena))
            {
                vConexion.Open();
                SqlCommand vComando = new SqlCommand(pSql, vConexion);
                for (int i = 0; i < pValores.Length; i++)
                    vComando.Parameters.AddWithValue("@p" + i, pValores[i]);
                vComando.ExecuteNonQuery();
            }
        }

        [Fact]
        public void TipoPlanilla_GuardarNumeraPorEmpresa_ModificarYEliminar()
        {
            Ejecutar("Delete From Pl_TipoPlanilla Where Empresa = @p0", Empresa);
            TRegTipoPlanilla vTipo = new TRegTipoPlanilla { Empresa = Empresa, Descripcion = "Quincenal", Periodicidad = 2, Estado = "A",
                FechaDesde = new DateTime(2024, 1, 1), FechaHasta = new DateTime(2024, 1, 15), Dias_Laborados = "LKMJV" };
            // Saving the same record twice creates two types, because Guardar assigns the
            // company's next type number: after the Delete above, these become 1 and 2.
            Assert.Equal("", new TPlanilla().TipoPlanilla_Guardar(_Llave, vTipo));
            Assert.Equal("", new TPlanilla().TipoPlanilla_Guardar(_Llave, vTipo));

            List<TRegTipoPlanilla> vLista = new TPlanilla().TipoPlanilla_Listar(_Llave, new TRegTipoPlanilla { Empresa = Empresa });
            // Relies on Listar returning type 1 before type 2.
            Assert.Equal(new[] { 1, 2 }, new[] { vLista[0].TipoPlanilla, vLista[1].TipoPlanilla });

            vLista[1].Descripcion = "Mensual";
            Assert.Equal("", new TPlanilla().TipoPlanilla_Modificar(_Llave, vLista[1]));
            Assert.Equal("Mensual", new TPlanilla().TipoPlanilla_Consulta(_Llave, new TRegTipoPlanilla { Empresa = Empresa, TipoPlanilla = 2 }).Descripcion);

            // After type 1 is deleted the remaining type keeps number 2; numbers are not shifted
            // down.
            Assert.Equal("", new TPlanilla().TipoPlanilla_Eliminar(_Llave, vLista[0]));
            Assert.Equal(2, Assert.Single(new TPlanilla().TipoPlanilla_Listar(_Llave, new TRegTipoPlanilla { Empresa = Empresa })).TipoPlanilla);
        }

        [Fact]
        public void ParametrosPlanilla_GuardarDevuelveLaEmpresaYLaConsultaLoLee()
        {
            Ejecutar("Delete From PL_ParametrosPlanilla Where Empresa = @p0", Empresa + 1);
            TRegParametrosPlanilla vParametros = new TRegParametrosPlanilla { Empresa = Empresa + 1, CtaContable = 2101, Renta = 7, Razon = "Pago de planilla", Usuario_Modifica = "test" };

            // This save returns the company number as text, not the empty string that the other
            // saves return.
            Assert.Equal((Empresa + 1).ToString(), new TPlanilla().ParametrosPlanilla_Guardar(_Llave, vParametros));

            TRegParametrosPlanilla vLeido = new TPlanilla().ParametrosPlanilla_Consulta(_Llave, Empresa + 1);
            Assert.Equal(2101, vLeido.CtaContable);
            Assert.Equal("Pago de planilla", vLeido.Razon);
        }

        [Fact]
        public void IngDedTemporales_GuardarYConsultarPorEmpleado()
        {
            Ejecutar("Delete From Pl_IngDedTemporales Where Empresa = @p0", Empresa + 2);
            TRegIngDedTemporales vTemporal = new TRegIngDedTemporales { Empresa = Empresa + 2, Empleado = 7, IngresoDeduccion = 3, Tipo = "D",
                IndPorcMonto = "M", Monto = 2500, Vigencia = 2, Usuario_Modifica = "test" };

            Assert.Equal("", new TPlanilla().IngDedTemporales_Guardar(_Llave, vTemporal));

            TRegIngDedTemporales vLeido = new TPlanilla().IngDedTemporales_Consulta(_Llave, Empresa + 2, 7, 3, "D");
            Assert.Equal(2500m, vLeido.Monto);
            Assert.Equal(2, vLeido.Vigencia);
        }

        [Fact]
        public void RangosVacAcum_GuardarSumaUnRangoYEliminarLoQuita()
        {
            // The count covers all ranges, not one company's, so the test compares before and
            // after instead of an absolute number. Desde and Hasta merely reuse this class's
            // number span.
            int vAntes = new TPlanilla().RangosVacAcum_CantidadAcumula(_Llave);
            Assert.Equal("", new TPlanilla().RangosVacAcum_Guardar(_Llave, new TRegRangosVacacionesAcumuladas { Desde = Empresa, Hasta = Empresa + 99, Dias = 3 }));
            Assert.Equal(vAntes + 1, new TPlanilla().RangosVacAcum_CantidadAcumula(_Llave));

            // A range is removed by its Desde and Hasta pair.
            Assert.Equal("", new TPlanilla().RangosVacAcum_Eliminar(_Llave, Empresa, Empresa + 99));
            Assert.Equal(vAntes, new TPlanilla().RangosVacAcum_CantidadAcumula(_Llave));
        }

        [Fact]
        public void Horario_GuardarYConsultarLaHoraDelDia()
        {
            // TipoJornada 15100 keys this test's schedule rows.
            Ejecutar("Delete From Pl_Horario Where TipoJornada = @p0", Empresa);
            // Unlike most saves here, Horario_Guardar returns "Proceso Exitoso" on success.
            Assert.Equal("Proceso Exitoso", new TPlanilla().Horario_Guardar(_Llave, new TRegHorario { TipoJornada = Empresa, Dia = 6, Hora = 14, TipoPago = "E" }));

            Assert.Equal("E", new TPlanilla().Horario_Consulta(_Llave, Empresa, 6, 14).TipoPago);
        }

        [Fact]
        public void CtasOficinas_GuardarListaInsertaYLuegoModificaLaCuenta()
        {
            Ejecutar("Delete From Pl_CtasOficinas Where Empresa = @p0", Empresa + 3);
            TRegCtasOficinas vCuenta = new TRegCtasOficinas { Empresa = Empresa + 3, Area = 1, Depto = 2, Seccion = 3, Oficina = 4, Ingreso = 5, Tipo = "I",
                CtaContable = 100, Centro_Costo = 1, Usuario_Modifica = "test" };
            // The first call inserts the account row; the second, with the same full key, must
            // update it, since only 200 is read back.
            Assert.Equal("", new TPlanilla().CtasOficinas_GuardarLista(_Llave, new List<TRegCtasOficinas> { vCuenta }));
            vCuenta.CtaContable = 200;
            Assert.Equal("", new TPlanilla().CtasOficinas_GuardarLista(_Llave, new List<TRegCtasOficinas> { vCuenta }));

            // Lookup by the full key: company, area, department, section, office, concept 5 and
            // type "I".
            Assert.Equal(200, new TPlanilla().CtasOficinas_Consulta(_Llave, Empresa + 3, 1, 2, 3, 4, 5, "I").CtaContable);
        }

        [Fact]
        public void DeducNoAplicadas_GuardarYConsultarPorNomina()
        {
            Ejecutar("Delete From PL_DeducNoAplicadas Where Empresa = @p0", Empresa + 4);
            Assert.Equal("", new TPlanilla().DeducNoAplicadas_Guardar(_Llave, new TRegDeducNoAplicadas { Empresa = Empresa + 4, Empleado = 7, IngresoDeduccion = 3,
                Tipo = "D", TipoPlanilla = 1, NumNomina = 12, Monto = 800, Saldo = 800, prioridad = 1 }));

            // The saved row is found by employee, concept, type, payroll type and run 12.
            Assert.Equal(800m, new TPlanilla().DeducNoAplicadas_Consulta(_Llave, Empresa + 4, 7, 3, "D", 1, 12).Saldo);
        }

        [Fact]
        public void TipoPlanilla_ModificarNumNomina_AvanzaLaNominaDelTipoDeLaEmpresa()
        {
            Ejecutar("Delete From Pl_TipoPlanilla Where Empresa = @p0", Empresa + 5);
            Assert.Equal("", new TPlanilla().TipoPlanilla_Guardar(_Llave, new TRegTipoPlanilla { Empresa = Empresa + 5, Descripcion = "Quincenal", Periodicidad = 2, Estado = "A",
                FechaDesde = new DateTime(2024, 1, 1), FechaHasta = new DateTime(2024, 1, 15), Dias_Laborados = "LKMJV" }));
            // The run number is read back rather than assumed, so the test checks only that it
            // went up by one.
            int vNomina = new TPlanilla().TipoPlanilla_Consulta(_Llave, new TRegTipoPlanilla { Empresa = Empresa + 5, TipoPlanilla = 1 }).NumNomina;

            // Moves type 1 of company 15105 to the next period, 16 to 31 January 2024.
            Assert.Equal("", new TPlanilla().TipoPlanilla_ModificarNumNomina(_Llave, new TRegTipoPlanilla { Empresa = Empresa + 5, TipoPlanilla = 1,
                FechaDesde = new DateTime(2024, 1, 16), FechaHasta = new DateTime(2024, 1, 31) }));

            TRegTipoPlanilla vLeido = new TPlanilla().TipoPlanilla_Consulta(_Llave, new TRegTipoPlanilla { Empresa = Empresa + 5, TipoPlanilla = 1 });
            // The run number goes up by exactly one, and the new start date is stored.
            Assert.Equal(vNomina + 1, vLeido.NumNomina);
            Assert.Equal(new DateTime(2024, 1, 16), vLeido.FechaDesde);
        }

        [Fact]
        public void TipoPlanilla_ConLlaveInvalida_NoGuarda()
        {
            // An unknown key gets the message "Conexión inválida" instead of a save.
            Assert.Equal("Conexión inválida", new TPlanilla().TipoPlanilla_Guardar("llave-invalida", new TRegTipoPlanilla { Empresa = Empresa }));
        }
    }
}

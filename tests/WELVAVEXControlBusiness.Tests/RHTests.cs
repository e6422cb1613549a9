/*
 * Tests the HR façade TRH on periodic personnel action headers and lines (company 14400), on
 * retroactive raises and on settlement calculation (companies 14800-14802), against the live
 * database named by Registro.Cadena. Header tests save through TRH and read back through its
 * queries; the raise and settlement tests seed their tables with Escalar, call the calculation and
 * check the stored or returned figures. A final test checks that both a command and a query refuse
 * an invalid key.
 */
using System;
using System.Linq;
using System.Collections.Generic;
using System.Data.SqlClient;
using WELVAVEX.AccesoTablas;
using Xunit;

namespace WELVAVEX.ControlBusiness.Tests
{
    /// <summary>Jobs of the HR façade (TRH) on periodic personnel actions (companies 14400-14499), retroactive raise and severance calculation (14800-14849).</summary>
    public class RHTests : IClassFixture<Registro>
    {
        const int Empresa = 14400;
        readonly string _Llave;
        // Each run works with an employee of its own, so rows of earlier runs don't overlap.
        readonly int _Empleado = (int)(DateTime.Now.Ticks % 1000000) + 1;

        public RHTests(Registro pRegistro)
        {
            _Llave = pRegistro.Llave;
        }

        /// <summary>
        /// Every header is a PE action for 2 days, whatever the range, with Numero left for the
        /// save to assign.
        /// </summary>
        TRegAccionPeriodicoEncabezado Encabezado(DateTime pDesde, DateTime pHasta)
        {
            return new TRegAccionPeriodicoEncabezado
            {
                Empresa = Empresa, Empleado = _Empleado, TipoAccion = "PE", Estado = "A",
                Desde = pDesde, Hasta = pHasta, DiasAAplicar = 2, Usuario_Modifica = "test"
            };
        }

        [Fact]
        public void Guardar_NumeraElEncabezadoNuevoYLaConsultaLoLee()
        {
            var encabezado = Encabezado(new DateTime(2024, 3, 4), new DateTime(2024, 3, 5));
            Assert.Equal("", new TRH().AccionPeriodicoEncabezado_Guardar(_Llave, encabezado));
            // The save writes the new number back into the header.
            Assert.True(encabezado.Numero > 0);

            var lista = new TRH().AccionPeriodicoEncabezado_ConsultaEncabezadoAccionPersonal(_Llave, Empresa, encabezado.Numero);
            // A successful entry leaves MsgError null.
            Assert.Contains(lista, e => e.Empleado == _Empleado && e.TipoAccion == "PE" && e.MsgError == null);
        }

        [Fact]
        public void ValidarFechas_RechazaSoloLasFechasQueSeTraslapan()
        {
            var guardado = Encabezado(new DateTime(2024, 5, 6), new DateTime(2024, 5, 10));
            Assert.Equal("", new TRH().AccionPeriodicoEncabezado_Guardar(_Llave, guardado));

            // 9 to 12 May overlaps the saved 6 to 10 May, so the message is expected to name the
            // saved action's number.
            var traslapa = new TRH().AccionPeriodicoEncabezado_ValidarFechas(_Llave, Encabezado(new DateTime(2024, 5, 9), new DateTime(2024, 5, 12)));
            Assert.Contains(guardado.Numero.ToString(), traslapa.MsgError);

            // 11 May starts the day after the saved range ends, so no message is expected.
            var libre = new TRH().AccionPeriodicoEncabezado_ValidarFechas(_Llave, Encabezado(new DateTime(2024, 5, 11), new DateTime(2024, 5, 12)));
            Assert.Null(libre.MsgError);
        }

        [Fact]
        public void Detalle_LineasNuevasSeNumeranYEliminarConCeroBorraTodas()
        {
            var encabezado = Encabezado(new DateTime(2024, 7, 1), new DateTime(2024, 7, 2));
            Assert.Equal("", new TRH().AccionPeriodicoEncabezado_Guardar(_Llave, encabezado));
            // One line active and one annulled (N).
            foreach (string estado in new[] { "A", "N" })
            {
                var linea = new TRegAccionPeriodicoDetalle { Empresa = Empresa, Empleado = _Empleado, Numero = encabezado.Numero, Estado = estado, Desde = encabezado.Desde, Hasta = encabezado.Hasta };
                Assert.Equal("", new TRH().AccionPeriodicoDetalle_Guardar(_Llave, linea));
            }

            var activas = new TRH().AccionPeriodicoDetalle_ListarPorEstadoDistintoDe(_Llave, Empresa, encabezado.Numero, "N");
            Assert.Single(activas);
            // The save assigns IdDetalle; MsgError is shown if it did not.
            Assert.True(activas[0].IdDetalle > 0, activas[0].MsgError);

            // Line number 0 deletes every line of the action.
            Assert.Equal("", new TRH().AccionPeriodicoDetalle_Eliminar(_Llave, Empresa, _Empleado, encabezado.Numero, 0));
            // Excluding only X includes annulled lines, so the single no-data entry shows both
            // lines were deleted.
            var quedan = new TRH().AccionPeriodicoDetalle_ListarPorEstadoDistintoDe(_Llave, Empresa, encabezado.Numero, "X");
            Assert.Equal("No hay datos por mostrar", Assert.Single(quedan).MsgError);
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
        public void AumentoRetroActivo_SubeElSalario_YDebeLaDiferenciaDelOrdinarioDeLasPlanillasPagadasDesde()
        {
            const int EmpresaRetro = 14800;
            // Workday type 14800: 240 hours and 30 days per period, the 30 that divides the
            // monthly salary below.
            Escalar("Delete From PL_TipoJornada Where Id = @p0; Insert Into PL_TipoJornada (Id, HorasPeriodo, DiasPeriodo, Usuario_Fecha_Actualiza) Values (@p0, 240, 30, GetDate())", EmpresaRetro);
            // Concept 1 is the ordinary salary for this company.
            Escalar("Delete From PL_ParametrosPlanilla Where Empresa = @p0; Insert Into PL_ParametrosPlanilla (Empresa, Ordinario) Values (@p0, 1)", EmpresaRetro);
            // Payroll 5 is the current one, where the retro amounts are expected to apply.
            Escalar("Delete From PL_TipoPlanilla Where empresa = @p0; Insert Into PL_TipoPlanilla (empresa, tipoplanilla, NumNomina) Values (@p0, 1, 5)", EmpresaRetro);
            // Payroll 2 starts 16 Dec 2023 and payroll 3 on 1 Jan 2024, the raise's start date.
            Escalar("Delete From pl_TipoPlanillaHisto Where empresa = @p0; Insert Into pl_TipoPlanillaHisto (empresa, TipoPlanilla, NumNomina, Desde) Values (@p0, 1, 2, '20231216'), (@p0, 1, 3, '20240101')", EmpresaRetro);
            Escalar("Insert Into PL_Empleados (Empresa, Empleado, TipoPlanilla, Estado, SalarioBase, TipoJornada, Moneda_Salario) Values (@p0, @p1, 1, 'A', 500000, @p0, 0)", EmpresaRetro, _Empleado);
            // Payroll 2 was paid before Desde; concept 2 of payroll 3 is not the ordinary salary.
            Escalar("Insert Into PL_SalarioHisto (empresa, empleado, TipoPlanilla, NumNomina, IngresoDeduccion, Tipo, Monto) Values (@p0, @p1, 1, 2, 1, 'I', 250000), (@p0, @p1, 1, 3, 1, 'I', 250000), (@p0, @p1, 1, 3, 2, 'I', 10000)", EmpresaRetro, _Empleado);

            // A 10 percent raise of type P from 1 Jan 2024.
            Assert.Equal("", new TRH().AumentoRetroActivo(_Llave, EmpresaRetro, new DateTime(2024, 1, 1), "Ajuste", _Empleado, "P", 10, "test"));

            // 500000 × 1.10 = 550000; SalDia is 550000 / 30 = 18333.33…, expected stored to three
            // decimals.
            Assert.Equal(18333.333m, Convert.ToDecimal(Escalar("Select SalDia From PL_Empleados Where Empresa = @p0 And Empleado = @p1 And SalarioBase = 550000", EmpresaRetro, _Empleado)));
            // The raise is logged with type R and the old salary.
            Assert.Equal(500000m, Convert.ToDecimal(Escalar("Select SalarioAnterior From RH_Aumentos Where Empresa = @p0 And Empleado = @p1 And Tipo = 'R'", EmpresaRetro, _Empleado)));
            Assert.Equal(1, Convert.ToInt32(Escalar("Select Count(*) From RH_AumentosRetroactivos Where Empresa = @p0 And Empleado = @p1", EmpresaRetro, _Empleado)));
            // Only payroll 3's ordinary 250000 counts: 250000 × 1.10 = 275000, applied in current
            // payroll 5.
            Assert.Equal(275000m, Convert.ToDecimal(Escalar("Select ValorActual From RH_AumentosRetroactivos Where Empresa = @p0 And Empleado = @p1 And NumNomina = 3 And NumNominaAplica = 5 And ValorAnterior = 250000", EmpresaRetro, _Empleado)));
        }

        [Fact]
        public void CalcularLiquidacion_DaLosMesesDelLibroDesdeElInicioDeCesantiaHastaLaFecha()
        {
            const int EmpresaLiquida = 14801;
            // Severance counts from 15 June 2023.
            Escalar("Insert Into PL_Empleados (Empresa, Empleado, Estado, Moneda_Salario, fec_IniCesantia) Values (@p0, @p1, 'A', 0, '20230615')", EmpresaLiquida, _Empleado);
            // May and August fall outside 15 June to 31 July and hold just 1 each; they are
            // expected to be left out.
            Escalar("Insert Into Pl_LibroSalarios (Empresa, Empleado, Ano, Mes, Ingresos, DiasLaborados) Values (@p0, @p1, 2023, 5, 1, 30), (@p0, @p1, 2023, 6, 240000, 16), (@p0, @p1, 2023, 7, 450000, 30), (@p0, @p1, 2023, 8, 1, 30)", EmpresaLiquida, _Empleado);

            var filas = new TRH().CalcularLiquidacion(_Llave, EmpresaLiquida, _Empleado, new DateTime(2023, 7, 31), 1);

            // MontoDia divides by 30 even for 16 days worked: 240000 / 30 = 8000 and 450000 / 30 =
            // 15000; Periodo is year/month.
            Assert.Equal(new[] { "2023/06 240000 8000 16", "2023/07 450000 15000 30" },
                filas.ConvertAll(f => f.Periodo + " " + f.Monto.ToString("0") + " " + f.MontoDia.ToString("0") + " " + f.DiasLaborados.ToString("0")));
        }

        [Fact]
        public void CalcularLiquidacion_ValoraVacacionesYCesantiaConElPromedioDiario()
        {
            const int EmpresaLiquida = 14802;
            // 10 vacation days pending; severance from 1 Aug 2021.
            Escalar("Insert Into PL_Empleados (Empresa, Empleado, Estado, Moneda_Salario, fec_IniCesantia, DiasVac) Values (@p0, @p1, 'A', 0, '20210801', 10)", EmpresaLiquida, _Empleado);
            Escalar("Insert Into Pl_LibroSalarios (Empresa, Empleado, Ano, Mes, Ingresos, DiasLaborados) Values (@p0, @p1, 2023, 6, 300000, 30), (@p0, @p1, 2023, 7, 600000, 30)", EmpresaLiquida, _Empleado);
            // 729 days of service fall in the range 700-799: 20 days at the average of its last month.
            Escalar("Insert Into PL_TablaLiquidacion (id, Tipo, Desde, Hasta, Valor, BasePromedioDias) Values (14802, 1, 700, 799, 20, 30)");

            // The last row is July 2023: 600000 / 30 = 20000 per day.
            var fila = new TRH().CalcularLiquidacion(_Llave, EmpresaLiquida, _Empleado, new DateTime(2023, 7, 31), 1).Last();

            // Vacation 10 × 20000 = 200000; severance 20 × 20000 = 400000.
            Assert.Equal(200000m, fila.MontoVaca);
            Assert.Equal(400000m, fila.MontoCesa);
        }

        [Fact]
        public void LlaveInvalida_NoTocaLosDatos()
        {
            // A command returns the message text; a list query returns a single entry carrying it
            // in MsgError.
            Assert.Equal("Conexión inválida", new TRH().CargaAumentoExcel_Eliminar("llave-falsa", Empresa, 1));
            Assert.Equal("Conexión inválida", Assert.Single(new TRH().AccionPeriodicoEncabezado_ConsultaEncabezadoAccionPersonal("llave-falsa", Empresa, 1)).MsgError);
        }
    }
}

/*
 * Drives the payroll processes of TPlanilla from start to end: generating, cutting and closing a
 * run, the accounting entry, SICERE report lines, advances, the year-end bonus and applied
 * vacations, for companies 14900 to 14999. TipoPlanilla saves a new fortnightly type and forces
 * its run number to 7, Empleado saves an employee through the façade, and Periodo describes that
 * run. PlanillaCerrada seeds the company's concepts and parameters, then generates, cuts and
 * closes the run in that order. Tests check results through façade queries or direct reads with
 * Escalar.
 */
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Linq;
using WELVAVEX.AccesoTablas;
using Xunit;

namespace WELVAVEX.ControlBusiness.Tests
{
    /// <summary>
    /// The payroll processes of the façade (TPlanilla over WELVAVEX.Planillas.TPlanillas and their
    /// procedures); companies 14900-14999. Each run makes a payroll type and an employee of its own.
    /// </summary>
    public class PlanillaProcesosTests : IClassFixture<Registro>
    {
        /// <summary>
        /// Tests add 0 to 6 to this base.
        /// </summary>
        const int Empresa = 14900;
        readonly string _Llave;

        public PlanillaProcesosTests(Registro pRegistro)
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

        /// <summary>A new fortnightly payroll type of the company (1 to 15 March 2024, run 7) and its number.</summary>
        int TipoPlanilla(int pEmpresa)
        {
            // Periodicidad 3, a 15-day period and a 40 % advance; the advance test reads this
            // percentage back.
            Assert.Equal("", new TPlanilla().TipoPlanilla_Guardar(_Llave, new TRegTipoPlanilla { Empresa = pEmpresa, Descripcion = "Quincenal", Periodicidad = 3, Estado = "A",
                Dias_periodo = 15, Porc_Adelanto = 40, FechaDesde = new DateTime(2024, 3, 1), FechaHasta = new DateTime(2024, 3, 15), Dias_Laborados = "LKMJV" }));
            // Guardar numbers types upward per company, so the highest number is the type just
            // saved.
            int vTipo = new TPlanilla().TipoPlanilla_Listar(_Llave, new TRegTipoPlanilla { Empresa = pEmpresa }).Max(t => t.TipoPlanilla);
            // Fixes the run at 7 so Periodo and the later queries can name it directly.
            Escalar("Update Pl_TipoPlanilla Set NumNomina = 7 Where Empresa = @p0 And TipoPlanilla = @p1", pEmpresa, vTipo);
            return vTipo;
        }

        /// <summary>An active employee of the payroll type with a monthly salary, saved as the façade saves one.</summary>
        int Empleado(int pEmpresa, int pTipoPlanilla, decimal pSalario)
        {
            // Empleados_Guardar returns the new employee number as text; anything else is a
            // message, which the assert shows if parsing fails.
            string vNumero = new TPlanilla().Empleados_Guardar(_Llave, new TRegEmpleado { Empresa = pEmpresa, Nombre = "Ana", Apellido1 = "Mora", Apellido2 = "Solís",
                Estado = "A", TipoPlanilla = pTipoPlanilla, SalarioBase = pSalario, Usuario_Modifica = "test" });
            Assert.True(int.TryParse(vNumero, out int vEmpleado), vNumero);
            return vEmpleado;
        }

        static TRegPlanilla Periodo(int pEmpresa, int pTipo)
        {
            // Must match the type from TipoPlanilla: run 7, 15 days, 1 to 15 March 2024; 120 hours
            // is given for the period.
            return new TRegPlanilla { Empresa = pEmpresa, TipoPlanilla = pTipo, Periodicidad = 3, NumNomina = 7, DiasPeriodo = 15, HrsPeriodo = 120,
                FechaDesde = new DateTime(2024, 3, 1), FechaHasta = new DateTime(2024, 3, 15), Usuario_ID = "test" };
        }

        /// <summary>
        /// A company whose salary concept is 1 and social security 2 (10.5 %) on account 5101 and net pay on
        /// account 2101, and the run of 1 to 15 March 2024 of its new employee of 600000 a month generated, cut
        /// and closed as the façade does; the employee's number.
        /// </summary>
        int PlanillaCerrada(int pEmpresa, out int pTipo)
        {
            Escalar("Delete From PL_ParametrosPlanilla Where Empresa = @p0", pEmpresa);
            // Ordinario names concept 1 and CCSS concept 2; net pay goes to account 2101.
            Escalar("Insert Into PL_ParametrosPlanilla (Empresa, Ordinario, CCSS, CtaContable) Values (@p0, 1, 2, 2101)", pEmpresa);
            Escalar("Delete From PL_Ingresos_Deducciones Where Empresa = @p0", pEmpresa);
            // Concept 1 is an income on account 5101; concept 2 is a 10.5 % deduction on account
            // 2102.
            Escalar("Insert Into PL_Ingresos_Deducciones (Empresa, Id, Tipo, Descripcion, IndMontoPorc, Valor, Prioridad, CtaContable) Values (@p0, 1, 'I', 'Salario', 0, 0, 1, 5101), (@p0, 2, 'D', 'CCSS', 1, 10.5, 2, 2102)", pEmpresa);
            pTipo = TipoPlanilla(pEmpresa);
            int vEmpleado = Empleado(pEmpresa, pTipo, 600000);
            // Generate, cut and close run in this order, and each must return the empty string
            // before the next one starts.
            Assert.Equal("", new TPlanilla().GenerarPlanilla(_Llave, Periodo(pEmpresa, pTipo)));
            Assert.Equal("", new TPlanilla().GenerarCortePlanilla(_Llave, Periodo(pEmpresa, pTipo)));
            Assert.Equal("", new TPlanilla().GenerarCierrePlanilla(_Llave, Periodo(pEmpresa, pTipo)));
            return vEmpleado;
        }

        [Fact]
        public void Planilla_GeneraCortaYCierra_ConElSalarioYLaCargaSocialDelEmpleado()
        {
            int vEmpleado = PlanillaCerrada(Empresa, out int vTipo);

            // Unlike the other queries, this one takes no session key; the run number is passed as
            // the text "7".
            List<TRegDetalleSalario> vLineas = new TPlanilla().Consulta_DetalleSalario(Empresa, vEmpleado, vTipo, "7");
            // 600000 a month for 15 days gives 300000. CCSS at 10.5 % of 300000 gives 31500.
            Assert.Equal(new[] { "Salario (15.00) 300000 0", "CCSS 0 31500" }, vLineas.Select(l => l.Nombre + " " + l.Ingreso.ToString("0") + " " + l.Deduccion.ToString("0")));
            TRegLibroSalario vMes = Assert.Single(new TPlanilla().Consulta_LibroSalarios(_Llave, Empresa, vEmpleado));
            Assert.Equal(300000m, vMes.Ingresos);
            // Closing moved the type's start to 16 March, the day after the closed run ended.
            Assert.Equal(new DateTime(2024, 3, 16), new TPlanilla().TipoPlanilla_Consulta(_Llave, new TRegTipoPlanilla { Empresa = Empresa, TipoPlanilla = vTipo }).FechaDesde);
        }

        [Fact]
        public void Asiento_DebitaIngresosYAcreditaDeduccionesYNetoDeLaPlanillaCerrada()
        {
            PlanillaCerrada(Empresa + 4, out int vTipo);

            // The entry is built from the run that PlanillaCerrada closed.
            Assert.Equal("", new TPlanilla().GenerarAsiento(_Llave, Periodo(Empresa + 4, vTipo)));

            // Credito 0 is a debit: salary 300000 is debited to 5101. Credited are CCSS 31500 to
            // 2102 and the net 300000 - 31500 = 268500 to 2101, so both sides total 300000.
            Assert.Equal(new[] { "2101 1 268500", "2102 1 31500", "5101 0 300000" }, new[] { 2101, 2102, 5101 }.Select(c => c + " " +
                Convert.ToInt32(Escalar("Select Credito From Pl_AsientoDeta Where Empresa = @p0 And TipoPlanilla = @p1 And NumNomina = 7 And CtaContable = @p2", Empresa + 4, vTipo, c)) + " " +
                Convert.ToDecimal(Escalar("Select Monto From Pl_AsientoDeta Where Empresa = @p0 And TipoPlanilla = @p1 And NumNomina = 7 And CtaContable = @p2", Empresa + 4, vTipo, c)).ToString("0")));
        }

        [Fact]
        public void Sicere_ReportaElSalarioDelMesDeLasPlanillasCerradas()
        {
            int vEmpleado = PlanillaCerrada(Empresa + 5, out int vTipo);

            // Covers all of March, so the closed run of 1 to 15 March falls inside it.
            Assert.Equal("", new TPlanilla().GenerarSicere(_Llave, new TRegPlanilla { Empresa = Empresa + 5, FechaDesde = new DateTime(2024, 3, 1), FechaHasta = new DateTime(2024, 3, 31), Usuario_ID = "test" }));

            Assert.Equal(300000m, new TPlanilla().Sicere_Consulta(_Llave, Empresa + 5, vEmpleado, 2024, 3, 1).Salario);
        }

        [Fact]
        public void Sicere_GuardarNumeraLasLineasDelEmpleadoYListarSinEmpleadoLasMuestra()
        {
            Escalar("Delete From PL_Sicere Where Empresa = @p0", Empresa + 6);
            int vEmpleado = Empleado(Empresa + 6, TipoPlanilla(Empresa + 6), 300000m);
            TRegSicere vLinea = new TRegSicere { Empresa = Empresa + 6, Empleado = vEmpleado, Ano = 2024, Mes = 4, Salario = 300000m,
                Desde = new DateTime(2024, 4, 1), Hasta = new DateTime(2024, 4, 30) };

            Assert.Equal("1", new TPlanilla().Sicere_Guardar(_Llave, vLinea));
            Assert.Equal("2", new TPlanilla().Sicere_Guardar(_Llave, vLinea));

            // The filter names no employee, yet the lines of the company, year and month are
            // listed.
            List<TRegSicere> vLista = new TPlanilla().Sicere_Listar(_Llave, new ParamFilter { Empresa = Empresa + 6, Anno = 2024, Mes = 4 });
            Assert.Equal(new[] { 1, 2 }, vLista.Select(l => l.Linea).OrderBy(l => l));
        }

        [Fact]
        public void Adelanto_TomaElPorcentajeDelTipoDePlanillaSobreElSalario()
        {
            int vTipo = TipoPlanilla(Empresa + 1);
            int vEmpleado = Empleado(Empresa + 1, vTipo, 500000);

            // The advance is generated for run 7 of the new type.
            Assert.Equal("", new TPlanilla().GenerarAdelanto(_Llave, new TRegPlanilla { Empresa = Empresa + 1, TipoPlanilla = vTipo, NumNomina = 7, Usuario_ID = "test" }));

            TRegSalarioAdelanto vAdelanto = new TPlanilla().SalarioAdelanto_Consulta(_Llave, Empresa + 1, vEmpleado, vTipo, 7);
            // Stored as a percentage ("P") of 40, the type's Porc_Adelanto, over the salary of
            // 500000.
            Assert.Equal("P", vAdelanto.IndMontoPorc);
            Assert.Equal(40m, vAdelanto.Valor);
            Assert.Equal(500000m, vAdelanto.SalarioBase);
        }

        [Fact]
        public void Aguinaldo_EsLaDozavaParteDeLosIngresosDelLibroEnElPeriodo()
        {
            int vTipo = TipoPlanilla(Empresa + 2);
            int vEmpleado = Empleado(Empresa + 2, vTipo, 500000);
            // November 2023 (999999) is outside December 2023 to November 2024. 600000 + 600000 =
            // 1200000 is accumulated, and 1200000 / 12 = 100000.
            Escalar("Insert Into Pl_LibroSalarios (Empresa, Empleado, Ano, Mes, Ingresos) Values (@p0, @p1, 2023, 11, 999999), (@p0, @p1, 2023, 12, 600000), (@p0, @p1, 2024, 11, 600000)", Empresa + 2, vEmpleado);

            Assert.Equal("", new TPlanilla().GenerarAguinaldo(_Llave, new TRegPlanilla { Empresa = Empresa + 2, TipoPlanilla = vTipo, NumNomina = 7, AnoIni = 2023, MesIni = 12, AnoFin = 2024, MesFin = 11, Usuario_ID = "test" }));

            TRegAguinaldo vAguinaldo = new TPlanilla().Aguinaldo_Consulta(_Llave, Empresa + 2, vEmpleado, vTipo, 2024, 12);
            Assert.Equal(1200000m, vAguinaldo.Acumulado);
            Assert.Equal(100000m, vAguinaldo.Monto);
        }

        [Fact]
        public void AplicarVacaciones_RebajaElSaldoYRegistraLasVacaciones()
        {
            int vTipo = TipoPlanilla(Empresa + 3);
            int vEmpleado = Empleado(Empresa + 3, vTipo, 450000);
            // The employee starts with a balance of 12 vacation days.
            Escalar("Update PL_Empleados Set DiasVac = 12 Where Empresa = @p0 And Empleado = @p1", Empresa + 3, vEmpleado);

            // Applies 5 days, 4 to 8 March 2024, under number 31.
            Assert.Equal("", new TPlanilla().Empleados_AplicarVacaciones(_Llave, Empresa + 3, vEmpleado, "Vacaciones", 15000, 0, 5, "VA", 5, "20240304", "20240308", 31, 1));

            // 12 - 5 leaves 7 days on the employee.
            Assert.Equal(7m, Convert.ToDecimal(Escalar("Select DiasVac From PL_Empleados Where Empresa = @p0 And Empleado = @p1", Empresa + 3, vEmpleado)));
            // The vacation record stores the same pending balance of 7.
            Assert.Equal(7m, Convert.ToDecimal(Escalar("Select CantPendiente From rh_vacaciones Where Empresa = @p0 And Empleado = @p1 And Numero = 31 And Desde = '20240304' And CantDias = 5", Empresa + 3, vEmpleado)));
        }
    }
}

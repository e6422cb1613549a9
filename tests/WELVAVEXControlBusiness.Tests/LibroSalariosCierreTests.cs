/*
 * Runs a payroll period from start to close through the TPlanilla façade and checks the
 * salary-book rows the close leaves behind. Each test saves a fortnightly payroll type and adds
 * employees to it. It then calls GenerarPlanilla, GenerarCortePlanilla and GenerarCierrePlanilla
 * in that order on the same period record, and only then reads the salary book. The second test
 * also configures payroll concepts for its company and adds fixed temporary incomes, to see them
 * land in the overtime and subsidy columns.
 */
using System;
using System.Linq;
using WELVAVEX.AccesoTablas;
using Xunit;

namespace WELVAVEX.ControlBusiness.Tests
{
    /// <summary>The salary book of a payroll run closed through the façade; company 17451.</summary>
    public class LibroSalariosCierreTests : IClassFixture<Registro>
    {
        /// <summary>
        /// Companies 17451 and 17452 are fixed rather than per run, so each rerun adds another
        /// payroll type to them.
        /// </summary>
        const int Empresa = 17451;
        readonly string _Llave;

        public LibroSalariosCierreTests(Registro pRegistro)
        {
            _Llave = pRegistro.Llave;
        }

        [Fact]
        public void LibroSalarios_DeLaPlanillaCerrada_SeConsultaYSeListaPorEmpleado()
        {
            Assert.Equal("", new TPlanilla().TipoPlanilla_Guardar(_Llave, new TRegTipoPlanilla { Empresa = Empresa, Descripcion = "Quincenal", Periodicidad = 3, Estado = "A",
                Dias_periodo = 15, FechaDesde = new DateTime(2024, 3, 1), FechaHasta = new DateTime(2024, 3, 15), Dias_Laborados = "LKMJV" }));
            // Guardar replies with an empty string and no ID, so the type just saved is taken to
            // be the company's highest TipoPlanilla.
            int vTipo = new TPlanilla().TipoPlanilla_Listar(_Llave, new TRegTipoPlanilla { Empresa = Empresa }).Max(t => t.TipoPlanilla);
            string vNumero = new TPlanilla().Empleados_Guardar(_Llave, new TRegEmpleado { Empresa = Empresa, Nombre = "Ana", Apellido1 = "Mora", Apellido2 = "Solís",
                Estado = "A", TipoPlanilla = vTipo, SalarioBase = 600000, Usuario_Modifica = "test" });
            Assert.True(int.TryParse(vNumero, out int vEmpleado), vNumero);
            TRegPlanilla vPeriodo = new TRegPlanilla { Empresa = Empresa, TipoPlanilla = vTipo, Periodicidad = 3, NumNomina = 1, DiasPeriodo = 15, HrsPeriodo = 120,
                FechaDesde = new DateTime(2024, 3, 1), FechaHasta = new DateTime(2024, 3, 15), Usuario_ID = "test" };
            // Generate, cut and close run in this order on the same period record; the salary book
            // is read only after the close.
            Assert.Equal("", new TPlanilla().GenerarPlanilla(_Llave, vPeriodo));
            Assert.Equal("", new TPlanilla().GenerarCortePlanilla(_Llave, vPeriodo));
            Assert.Equal("", new TPlanilla().GenerarCierrePlanilla(_Llave, vPeriodo));

            TRegLibroSalario vMes = new TPlanilla().LibroSalarios_Consulta(_Llave, Empresa, vEmpleado, 2024, 3);
            // The test expects half the 600000 monthly base for the single fortnight closed in
            // March: 300000.
            Assert.Equal(vEmpleado + " 300000", vMes.Empleado + " " + vMes.Ingresos.ToString("0"));
            TRegLibroSalario vLinea = Assert.Single(new TPlanilla().LibroSalarios_ListarEmpleado(_Llave, Empresa, vEmpleado));
            // Periodo is the month name and year as text.
            Assert.Equal("300000 Marzo - 2024", vLinea.Salario.ToString("0") + " " + vLinea.Periodo);
        }

        [Fact]
        public void LibroSalarios_DeLaPlanillaCerrada_LlevaLaUbicacionLasHorasExtraYElSubsidio()
        {
            const int vEmpresa = Empresa + 1;   // concepts: 1 salary, 2 overtime, 3 incapacity pay
            // The concept numbers set here are the ones the incomes below refer to, so concept 2
            // counts as overtime and concept 3 as incapacity pay.
            new TPlanilla().ParametrosPlanilla_Guardar(_Llave, new TRegParametrosPlanilla { Empresa = vEmpresa, Ordinario = 1, HorasExtraRM = 2, PagoIncapacidad = 3, Usuario_Modifica = "test" });
            Assert.Equal("", new TPlanilla().TipoPlanilla_Guardar(_Llave, new TRegTipoPlanilla { Empresa = vEmpresa, Descripcion = "Quincenal", Periodicidad = 3, Estado = "A",
                Dias_periodo = 15, FechaDesde = new DateTime(2024, 4, 1), FechaHasta = new DateTime(2024, 4, 15), Dias_Laborados = "LKMJV" }));
            int vTipo = new TPlanilla().TipoPlanilla_Listar(_Llave, new TRegTipoPlanilla { Empresa = vEmpresa }).Max(t => t.TipoPlanilla);
            int[] vEmpleados = new int[2];
            for (int i = 0; i < 2; i++)
            {
                vEmpleados[i] = int.Parse(new TPlanilla().Empleados_Guardar(_Llave, new TRegEmpleado { Empresa = vEmpresa, Nombre = "Ana", Apellido1 = "Mora", Apellido2 = "Solís",
                    Estado = "A", TipoPlanilla = vTipo, SalarioBase = 600000, Area = i + 1, Depto = i + 2, Seccion = i + 3, Oficina = i + 4, Usuario_Modifica = "test" }));
                // From i + 2 and 25000 * (i + 1), employee 0 gets concept 2 for 25000 and employee
                // 1 gets concept 3 for 50000; their Area to Oficina run 1-4 and 2-5.
                Assert.Equal("", new TPlanilla().IngDedTemporales_Guardar(_Llave, new TRegIngDedTemporales { Empresa = vEmpresa, Empleado = vEmpleados[i], IngresoDeduccion = i + 2,
                    Tipo = "I", IndPorcMonto = "M", Monto = 25000 * (i + 1), Vigencia = 1, Usuario_Modifica = "test" }));
            }
            TRegPlanilla vPeriodo = new TRegPlanilla { Empresa = vEmpresa, TipoPlanilla = vTipo, Periodicidad = 3, NumNomina = 1, DiasPeriodo = 15, HrsPeriodo = 120,
                FechaDesde = new DateTime(2024, 4, 1), FechaHasta = new DateTime(2024, 4, 15), Usuario_ID = "test" };
            Assert.Equal("", new TPlanilla().GenerarPlanilla(_Llave, vPeriodo));
            Assert.Equal("", new TPlanilla().GenerarCortePlanilla(_Llave, vPeriodo));
            Assert.Equal("", new TPlanilla().GenerarCierrePlanilla(_Llave, vPeriodo));

            TRegLibroSalario vExtra = new TPlanilla().LibroSalarios_Consulta(_Llave, vEmpresa, vEmpleados[0], 2024, 4);
            // Employee 0 shows 300000 ordinary pay, 25000 overtime and no subsidy.
            Assert.Equal("1-2-3-4 300000 25000 0", $"{vExtra.Area}-{vExtra.Depto}-{vExtra.Seccion}-{vExtra.Oficina} {vExtra.Ingresos:0} {vExtra.Extraordinario:0} {vExtra.Subsidios:0}");
            // Area 2 matches only employee 1, whose 50000 goes to Subsidios.
            TRegLibroSalario vSubsidio = Assert.Single(new TPlanilla().LibroSalarios_Listar(_Llave, new ParamFilter { Empresa = vEmpresa, Area = 2 }));
            Assert.Equal($"{vEmpleados[1]} 2-3-4-5 300000 0 50000", $"{vSubsidio.Empleado} {vSubsidio.Area}-{vSubsidio.Depto}-{vSubsidio.Seccion}-{vSubsidio.Oficina} {vSubsidio.Ingresos:0} {vSubsidio.Extraordinario:0} {vSubsidio.Subsidios:0}");
            // Salario adds the extra to the ordinary pay: 300000 + 25000 = 325000, and 300000 +
            // 50000 = 350000.
            Assert.Equal(325000m, Assert.Single(new TPlanilla().LibroSalarios_ListarEmpleado(_Llave, vEmpresa, vEmpleados[0])).Salario);
            Assert.Equal(350000m, Assert.Single(new TPlanilla().LibroSalarios_ListarEmpleado(_Llave, vEmpresa, vEmpleados[1])).Salario);
        }
    }
}

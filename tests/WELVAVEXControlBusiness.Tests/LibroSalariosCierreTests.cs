using System;
using System.Linq;
using WELVAVEX.AccesoTablas;
using Xunit;

namespace WELVAVEX.ControlBusiness.Tests
{
    /// <summary>The salary book of a payroll run closed through the façade; company 17451.</summary>
    public class LibroSalariosCierreTests : IClassFixture<Registro>
    {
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
            int vTipo = new TPlanilla().TipoPlanilla_Listar(_Llave, new TRegTipoPlanilla { Empresa = Empresa }).Max(t => t.TipoPlanilla);
            string vNumero = new TPlanilla().Empleados_Guardar(_Llave, new TRegEmpleado { Empresa = Empresa, Nombre = "Ana", Apellido1 = "Mora", Apellido2 = "Solís",
                Estado = "A", TipoPlanilla = vTipo, SalarioBase = 600000, Usuario_Modifica = "test" });
            Assert.True(int.TryParse(vNumero, out int vEmpleado), vNumero);
            TRegPlanilla vPeriodo = new TRegPlanilla { Empresa = Empresa, TipoPlanilla = vTipo, Periodicidad = 3, NumNomina = 1, DiasPeriodo = 15, HrsPeriodo = 120,
                FechaDesde = new DateTime(2024, 3, 1), FechaHasta = new DateTime(2024, 3, 15), Usuario_ID = "test" };
            Assert.Equal("", new TPlanilla().GenerarPlanilla(_Llave, vPeriodo));
            Assert.Equal("", new TPlanilla().GenerarCortePlanilla(_Llave, vPeriodo));
            Assert.Equal("", new TPlanilla().GenerarCierrePlanilla(_Llave, vPeriodo));

            TRegLibroSalario vMes = new TPlanilla().LibroSalarios_Consulta(_Llave, Empresa, vEmpleado, 2024, 3);
            Assert.Equal(vEmpleado + " 300000", vMes.Empleado + " " + vMes.Ingresos.ToString("0"));
            TRegLibroSalario vLinea = Assert.Single(new TPlanilla().LibroSalarios_ListarEmpleado(_Llave, Empresa, vEmpleado));
            Assert.Equal("300000 Marzo - 2024", vLinea.Salario.ToString("0") + " " + vLinea.Periodo);
        }
    }
}

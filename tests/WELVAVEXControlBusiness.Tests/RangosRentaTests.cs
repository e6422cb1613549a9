using WELVAVEX.AccesoTablas;
using Xunit;

namespace WELVAVEX.ControlBusiness.Tests
{
    /// <summary>An income-tax bracket of the payroll façade (TPlanilla) read back by its lower bound.</summary>
    public class RangosRentaTests : IClassFixture<Registro>
    {
        readonly string _Llave;

        public RangosRentaTests(Registro pRegistro)
        {
            _Llave = pRegistro.Llave;
        }

        [Fact]
        public void RangosRenta_Consulta_LeeElTramoPorSuDesde()
        {
            decimal vDesde = 50070001m;
            new TPlanilla().RangosRenta_Eliminar(_Llave, vDesde);
            new TPlanilla().RangosRenta_Guardar(_Llave, new TRegRangosRenta { Desde = vDesde, Hasta = vDesde + 1000, Porcentaje = 15, Base = 0, Exceso = vDesde, Usuario_Modifica = "test" });

            TRegRangosRenta vTramo = new TPlanilla().RangosRenta_Consulta(_Llave, vDesde);
            new TPlanilla().RangosRenta_Eliminar(_Llave, vDesde);
            Assert.Equal(vDesde + 1000, vTramo.Hasta);
            Assert.Equal(15m, vTramo.Porcentaje);
        }
    }
}

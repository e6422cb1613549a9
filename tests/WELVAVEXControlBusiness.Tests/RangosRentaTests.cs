using WELVAVEX.AccesoTablas;
using Xunit;

namespace WELVAVEX.ControlBusiness.Tests
{
    /// <summary>An income-tax bracket of the payroll façade (TPlanilla) read back by its lower bound, for each of three brackets and for a bound no bracket has.</summary>
    public class RangosRentaTests : IClassFixture<Registro>
    {
        readonly string _Llave;

        public RangosRentaTests(Registro pRegistro)
        {
            _Llave = pRegistro.Llave;
        }

        [Fact]
        public void RangosRenta_Consulta_LeeCadaTramoPorSuDesde()
        {
            decimal[] vDesdes = { 50070001m, 50080001m, 50090001m };
            foreach (decimal vDesde in vDesdes)
            {
                new TPlanilla().RangosRenta_Eliminar(_Llave, vDesde);
                new TPlanilla().RangosRenta_Guardar(_Llave, new TRegRangosRenta { Desde = vDesde, Hasta = vDesde + 1000, Porcentaje = 15, Base = 0, Exceso = vDesde, Usuario_Modifica = "test" });
            }

            decimal[] vHastas = System.Array.ConvertAll(vDesdes, d => new TPlanilla().RangosRenta_Consulta(_Llave, d).Hasta);
            TRegRangosRenta vNinguno = new TPlanilla().RangosRenta_Consulta(_Llave, 50075001m);
            foreach (decimal vDesde in vDesdes) new TPlanilla().RangosRenta_Eliminar(_Llave, vDesde);
            Assert.Equal(new[] { 50071001m, 50081001m, 50091001m }, vHastas);
            Assert.Equal(0, vNinguno.Consecutivo);
        }
    }
}

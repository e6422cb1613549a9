using System;
using System.Collections.Generic;
using WELVAVEX.AccesoTablas;
using Xunit;

namespace WELVAVEX.ControlBusiness.Tests
{
    /// <summary>Jobs of the HR façade (TRH) on periodic personnel actions; companies 14400-14499.</summary>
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
            Assert.True(encabezado.Numero > 0);

            var lista = new TRH().AccionPeriodicoEncabezado_ConsultaEncabezadoAccionPersonal(_Llave, Empresa, encabezado.Numero);
            Assert.Contains(lista, e => e.Empleado == _Empleado && e.TipoAccion == "PE" && e.MsgError == null);
        }

        [Fact]
        public void ValidarFechas_RechazaSoloLasFechasQueSeTraslapan()
        {
            var guardado = Encabezado(new DateTime(2024, 5, 6), new DateTime(2024, 5, 10));
            Assert.Equal("", new TRH().AccionPeriodicoEncabezado_Guardar(_Llave, guardado));

            var traslapa = new TRH().AccionPeriodicoEncabezado_ValidarFechas(_Llave, Encabezado(new DateTime(2024, 5, 9), new DateTime(2024, 5, 12)));
            Assert.Contains(guardado.Numero.ToString(), traslapa.MsgError);

            var libre = new TRH().AccionPeriodicoEncabezado_ValidarFechas(_Llave, Encabezado(new DateTime(2024, 5, 11), new DateTime(2024, 5, 12)));
            Assert.Null(libre.MsgError);
        }

        [Fact]
        public void Detalle_LineasNuevasSeNumeranYEliminarConCeroBorraTodas()
        {
            var encabezado = Encabezado(new DateTime(2024, 7, 1), new DateTime(2024, 7, 2));
            Assert.Equal("", new TRH().AccionPeriodicoEncabezado_Guardar(_Llave, encabezado));
            foreach (string estado in new[] { "A", "N" })
            {
                var linea = new TRegAccionPeriodicoDetalle { Empresa = Empresa, Empleado = _Empleado, Numero = encabezado.Numero, Estado = estado, Desde = encabezado.Desde, Hasta = encabezado.Hasta };
                Assert.Equal("", new TRH().AccionPeriodicoDetalle_Guardar(_Llave, linea));
            }

            var activas = new TRH().AccionPeriodicoDetalle_ListarPorEstadoDistintoDe(_Llave, Empresa, encabezado.Numero, "N");
            Assert.Single(activas);
            Assert.True(activas[0].IdDetalle > 0, activas[0].MsgError);

            Assert.Equal("", new TRH().AccionPeriodicoDetalle_Eliminar(_Llave, Empresa, _Empleado, encabezado.Numero, 0));
            var quedan = new TRH().AccionPeriodicoDetalle_ListarPorEstadoDistintoDe(_Llave, Empresa, encabezado.Numero, "X");
            Assert.Equal("No hay datos por mostrar", Assert.Single(quedan).MsgError);
        }

        [Fact]
        public void LlaveInvalida_NoTocaLosDatos()
        {
            Assert.Equal("Conexión inválida", new TRH().CargaAumentoExcel_Eliminar("llave-falsa", Empresa, 1));
            Assert.Equal("Conexión inválida", Assert.Single(new TRH().AccionPeriodicoEncabezado_ConsultaEncabezadoAccionPersonal("llave-falsa", Empresa, 1)).MsgError);
        }
    }
}

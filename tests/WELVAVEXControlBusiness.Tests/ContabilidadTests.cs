using System;
using System.Collections.Generic;
using WELVAVEX.AccesoTablas;
using Xunit;

namespace WELVAVEX.ControlBusiness.Tests
{
    /// <summary>Jobs of the accounting façade (TContabilidad); companies 14200-14299.</summary>
    public class ContabilidadTests : IClassFixture<Registro>
    {
        readonly string _Llave;
        // Each run works with companies and numbers of its own, so rows of earlier runs don't overlap.
        readonly int _Empresa = 14200 + (int)(DateTime.Now.Ticks % 100);
        readonly int _Numero = (int)(DateTime.Now.Ticks % 100000) + 1;

        public ContabilidadTests(Registro pRegistro)
        {
            _Llave = pRegistro.Llave;
        }

        [Fact]
        public void Asiento_GuardarNumeraPorTipoYLaConsultaLoLee()
        {
            var asiento = new TRegAsientoEncabezado
            {
                Empresa = _Empresa, Tipo = _Numero, Fecha = new DateTime(2024, 3, 10), Descripcion = "Compra de equipo",
                Detalle = new List<TRegAsientoDetalle>
                {
                    new TRegAsientoDetalle { Linea = 1, Cuenta = 10, MontoDebito = 250 },
                    new TRegAsientoDetalle { Linea = 2, Cuenta = 20, MontoCredito = 250 }
                }
            };
            string primero = new TContabilidad().Asiento_Guardar(_Llave, asiento);
            string segundo = new TContabilidad().Asiento_Guardar(_Llave, asiento);

            Assert.StartsWith("ID:", primero);
            var leido = new TContabilidad().EncabezadoAsiento_Consulta(_Llave, new ParamFilter { Empresa = _Empresa, Id = int.Parse(primero.Substring(3)) });
            Assert.Equal("Compra de equipo", leido.Descripcion);
            Assert.Equal(250m, leido.Debitos);
            Assert.Equal(1, leido.Numero);
            var otro = new TContabilidad().EncabezadoAsiento_Consulta(_Llave, new ParamFilter { Empresa = _Empresa, Id = int.Parse(segundo.Substring(3)) });
            Assert.Equal(2, otro.Numero);
        }

        [Fact]
        public void EncabezadoAsiento_ObtenerContadorAvanzaElContadorDeCadaNombre()
        {
            string nombre = "PRUEBA_" + _Numero;
            var fecha = new DateTime(2024, 1, 1);

            Assert.Equal(1, new TContabilidad().EncabezadoAsiento_ObtenerContador(_Llave, _Empresa, fecha, nombre).Numero);
            Assert.Equal(2, new TContabilidad().EncabezadoAsiento_ObtenerContador(_Llave, _Empresa, fecha, nombre).Numero);
            Assert.Equal(1, new TContabilidad().EncabezadoAsiento_ObtenerContador(_Llave, _Empresa, fecha, nombre + "_OTRO").Numero);
        }

        [Fact]
        public void CentroCostos_Consulta_CXCC_LeeElCentroLigadoALaCuenta()
        {
            var centro = new TRegCentroCosto { Empresa = _Empresa, ID = _Numero.ToString(), Centro_Costo = _Numero.ToString(), Nombre = "Ventas", Padres = "", Nivel = 1, Estado = 1, Actualizacion = DateTime.Now };
            Assert.Equal(_Numero.ToString(), new TContabilidad().CatalogoCentroCosto_Guardar(_Llave, centro));
            new TContabilidad().CatalogoXCentroCosto_Guardar(_Llave, new TRegCatalogoXCentroCosto { Empresa = _Empresa, ID = 77, Centro_Costo = _Numero, Estado = "A" });

            var ligado = new TContabilidad().CentroCostos_Consulta_CXCC(_Llave, _Empresa, 77, _Numero);
            Assert.Equal("Ventas", ligado.Nombre);
            Assert.Equal(77, ligado.Cuenta);
            var otraCuenta = new TContabilidad().CentroCostos_Consulta_CXCC(_Llave, _Empresa, 78, _Numero);
            Assert.Equal("No hay datos por mostrar", otraCuenta.MsgError);
        }

        [Fact]
        public void Asiento_GuardarConLlaveInvalidaNoGuarda()
        {
            Assert.Equal("Conexión inválida", new TContabilidad().Asiento_Guardar("llave-falsa", new TRegAsientoEncabezado { Empresa = _Empresa }));
        }
    }
}

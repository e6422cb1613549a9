/*
 * Exercises the receivables and payables façades end to end against a real database. Each test
 * builds its own rows and reads them back through the same façade calls a caller would use. Every
 * façade call passes the session key that the shared Registro fixture hands to the constructor;
 * one test passes a made-up key instead, to check the failure replies. Some setup rows are written
 * straight through table classes over a TTransaction connection built from Registro.Cadena, and
 * that connection is closed before the façade reads them. _Numero keeps rows apart from other
 * runs, and the 14500 company base keeps them apart from other test classes.
 */
using System;
using System.Linq;
using WELVAVEX.AccesoDatos;
using WELVAVEX.AccesoTablas;
using WELVAVEX.CuentasPorCobrar;
using Xunit;

namespace WELVAVEX.ControlBusiness.Tests
{
    /// <summary>Jobs of the receivables and payables façades (TCuentasPorCobrar, TCuentasPorPagar); companies 14500-14599.</summary>
    public class CuentasTests : IClassFixture<Registro>
    {
        const int Empresa = 14500;
        /// <summary>
        /// Session key taken once from the fixture; every façade call in this class passes it
        /// except the bad-key test.
        /// </summary>
        readonly string _Llave;
        // Each run works with numbers of its own, so rows of earlier runs don't overlap.
        readonly int _Numero = (int)(DateTime.Now.Ticks % 1000000) + 1;

        /// <summary>
        /// xUnit builds a new instance for each test, so each test gets the fixture's key and its
        /// own _Numero, a value from 1 to 1000000.
        /// </summary>
        public CuentasTests(Registro pRegistro)
        {
            _Llave = pRegistro.Llave;
        }

        [Fact]
        public void Cierres_LaLlaveEsEmpresaFechaYTipo()
        {
            // The closure type carries _Numero, so only this test's closures share this
            // company-and-type pair; the dates are the month ends of January and leap-year
            // February.
            string tipo = "C" + _Numero;
            DateTime enero = new DateTime(2024, 1, 31), febrero = new DateTime(2024, 2, 29);
            // Two closures that differ only in date must both save and reply with the type, which
            // shows the date is part of their key.
            Assert.Equal(tipo, new TCuentasPorCobrar().CXCCierres_Guardar(_Llave, new TRegCXCCierres { Empresa = Empresa, Fecha = enero, Tipo = tipo, Usuario = "enero" }));
            Assert.Equal(tipo, new TCuentasPorCobrar().CXCCierres_Guardar(_Llave, new TRegCXCCierres { Empresa = Empresa, Fecha = febrero, Tipo = tipo, Usuario = "febrero" }));

            Assert.Equal("enero", new TCuentasPorCobrar().CXCCierres_Consulta(_Llave, Empresa, enero, tipo).Usuario);
            // The latest date wins: February while both closures exist, then January once February
            // is deleted.
            Assert.Equal(febrero, new TCuentasPorCobrar().CXCCierres_Ultima_Fecha_Cierre(_Llave, Empresa, tipo));
            Assert.Equal("", new TCuentasPorCobrar().CXCCierres_Eliminar(_Llave, Empresa, febrero, tipo));
            Assert.Equal(enero, new TCuentasPorCobrar().CXCCierres_Ultima_Fecha_Cierre(_Llave, Empresa, tipo));

            Assert.Equal(tipo, new TCuentasPorPagar().CXPCierres_Guardar(_Llave, new TRegCXPCierres { Empresa = Empresa, Fecha = enero, Tipo = tipo, Usuario = "enero" }));
            Assert.Equal(tipo, new TCuentasPorPagar().CXPCierres_Guardar(_Llave, new TRegCXPCierres { Empresa = Empresa, Fecha = febrero, Tipo = tipo, Usuario = "febrero" }));
            // Modificar targets only the January closure, and the two Consulta calls below check
            // that February kept its own Usuario.
            Assert.Equal("", new TCuentasPorPagar().CXPCierres_Modificar(_Llave, new TRegCXPCierres { Empresa = Empresa, Fecha = enero, Tipo = tipo, Usuario = "cerrado" }));
            Assert.Equal("cerrado", new TCuentasPorPagar().CXPCierres_Consulta(_Llave, Empresa, enero, tipo).Usuario);
            Assert.Equal("febrero", new TCuentasPorPagar().CXPCierres_Consulta(_Llave, Empresa, febrero, tipo).Usuario);
        }

        [Fact]
        public void UnaLlaveInvalidaNoGuardaNiConsulta()
        {
            // Each kind of call answers a bad key in its own way: a message string, a 1900-01-01
            // date, or a record whose MsgError holds the message.
            Assert.Equal("Conexión inválida", new TCuentasPorCobrar().Clientes_Guardar("llave-falsa", new TRegCXCClientes { Empresa = Empresa, Nombre = "X" }));
            Assert.Equal(new DateTime(1900, 1, 1), new TCuentasPorCobrar().CXCCierres_Ultima_Fecha_Cierre("llave-falsa", Empresa, "C"));
            Assert.Equal("Conexión inválida", new TCuentasPorPagar().Proveedores_Consulta("llave-falsa", 1).MsgError);
        }

        [Fact]
        public void Clientes_GuardarNumeraYConsultaModificaYLista()
        {
            // Cedula embeds _Numero, so the read-back value can only come from this run's row.
            var cliente = new TRegCXCClientes { Empresa = Empresa, Numero = _Numero.ToString(), Nombre = "Transportes del Valle", Cedula = "3-101-" + _Numero, Plazo = 30, Tipo_Cliente = "1" };
            string id = new TCuentasPorCobrar().Clientes_Guardar(_Llave, cliente);
            int numero;
            // Guardar replies with the new ID as text; on anything else the reply is shown as the
            // assertion message.
            Assert.True(int.TryParse(id, out numero) && numero > 0, id);

            var leido = new TCuentasPorCobrar().Clientes_Consulta(_Llave, numero, Empresa);
            Assert.Equal("3-101-" + _Numero, leido.Cedula);
            leido.Plazo = 45;
            Assert.Equal("", new TCuentasPorCobrar().Clientes_Modificar(_Llave, leido));
            // Single fails if the ID appears zero times or twice in the company list, so this
            // checks both that the row is listed and that its Plazo changed to 45.
            Assert.Equal(45, new TCuentasPorCobrar().Clientes_Listar(_Llave, new ParamFilter { Empresa = Empresa }).Single(c => c.ID == numero).Plazo);
        }

        [Fact]
        public void Agentes_ListarDaLosAgentesDeLaEmpresa()
        {
            // The agent is written straight through the table class with an ID the test picks,
            // because the façade is only read here; Empresa + 1 keeps other tests' agents out of
            // the list.
            TTransaction t = new TTransaction(new Acceso_MSSQLServer(Registro.Cadena, TipoBaseDatos.MSSQL));
            var agentes = new TCXCAgentes(t.Conexion);
            agentes.Cols = new TRegCXCAgentes { Empresa = Empresa + 1, ID = _Numero, Nombre = "Ana Mora", Codigo = "A" + _Numero };
            Assert.True(agentes.Guardar(), agentes.MsgError);
            // The direct connection is closed before the façade opens its own through the key.
            t.Conexion.Close();

            var lista = new TCuentasPorCobrar().Agentes_Listar(_Llave, new ParamFilter { Empresa = Empresa + 1 });
            Assert.Equal("Ana Mora", lista.Single(a => a.ID == _Numero).Nombre);
        }

        [Fact]
        public void Facturas_GuardarNumeraYSinFacturaElectronicaGuardaLaClaveDada()
        {
            // The client number is only a filter value; the list below must hold exactly this
            // test's two invoices, so no earlier run may have used the same number.
            int cliente = _Numero;
            // Factura_Guardar replies "ID:" followed by the number it assigned.
            string primera = new TCuentasPorCobrar().Factura_Guardar(_Llave, new TRegCXCFactura { Empresa = Empresa, Cliente = cliente, Monto = 100, Fecha = DateTime.Today });
            Assert.StartsWith("ID:", primera);

            var factura = new TRegCXCFactura { Empresa = Empresa, Cliente = cliente, Monto = 250, Fecha = DateTime.Today, ClaveNumerica = "CLAVE-" + _Numero };
            // Electronic invoicing is switched off in the parameters; the test expects the invoice
            // to be saved with the ClaveNumerica it was given.
            string segunda = new TCuentasPorCobrar().FacturaFE_Guardar(_Llave, new TRegCXCFacturaFE(), factura,
                new TRegCXCParametros { Empresa = Empresa, Utiliza_FE = false }, new TRegCXCTipoImpuestos(), new TRegCXCTipoCabys(), new TRegCXCClientes());
            // Numbering is consecutive: if the first reply is "ID:41", Substring(3) gives "41" and
            // the second reply must be "ID:42".
            Assert.Equal("ID:" + (long.Parse(primera.Substring(3)) + 1), segunda);

            var lista = new TCuentasPorCobrar().Factura_Listar(_Llave, new ParamFilter { Empresa = Empresa, Cliente = cliente });
            Assert.Equal(2, lista.Count);
            // Numero holds the assigned number as text, so the second invoice is found by the
            // digits after "ID:".
            Assert.Equal("CLAVE-" + _Numero, lista.Single(f => f.Numero == segunda.Substring(3)).ClaveNumerica);
        }

        [Fact]
        public void NotaYRecibo_SeGuardanConSuNumero()
        {
            string nota = "N" + _Numero, recibo = "R" + _Numero;
            // Notes and receipts keep the number the caller gives, and each reply is that number
            // after "ID:".
            Assert.Equal("ID:" + nota, new TCuentasPorCobrar().Nota_Guardar(_Llave, new TRegCXCNota { Empresa = Empresa, Tipo = 3, Numero = nota, Monto = 40, Factura = "1" }));
            Assert.Equal("ID:" + recibo, new TCuentasPorCobrar().Recibo_Guardar(_Llave, new TRegCXCRecibo { Empresa = Empresa, Numero = recibo, Monto = 60, Concepto = "Abono" }));

            // Both rows are read back through the table classes: ListKey looks a row up by the key
            // fields set in Cols, and the test then reads the remaining columns from Cols.
            TTransaction t = new TTransaction(new Acceso_MSSQLServer(Registro.Cadena, TipoBaseDatos.MSSQL));
            var notas = new TCXCNotaCredito(t.Conexion);
            notas.Cols = new TRegCXCNota { Empresa = Empresa, Tipo = 3, Numero = nota };
            Assert.True(notas.ListKey(), notas.MsgError);
            Assert.Equal(40, notas.Cols.Monto);
            var recibos = new TCXCRecibo(t.Conexion);
            recibos.Cols = new TRegCXCRecibo { Empresa = Empresa, Numero = recibo };
            Assert.True(recibos.ListKey(), recibos.MsgError);
            Assert.Equal("Abono", recibos.Cols.Concepto);
            t.Conexion.Close();
        }

        [Fact]
        public void ParametrosImpuestoYCabys_SeConsultanPorSuLlave()
        {
            // Each run gets a company of its own between 14502 and 14591; with _Numero 1000, 1000
            // % 90 is 10, so the company is 14512.
            int empresa = Empresa + 2 + _Numero % 90;
            TTransaction t = new TTransaction(new Acceso_MSSQLServer(Registro.Cadena, TipoBaseDatos.MSSQL));
            var parametros = new TCXCParametros(t.Conexion);
            parametros.Cols = new TRegCXCParametros { Empresa = empresa, Utiliza_FE = true, URL_FE = "http://127.0.0.1/FacturaElectronica.svc" };
            var impuestos = new TCXCTipoImpuestos(t.Conexion);
            impuestos.Cols = new TRegCXCTipoImpuestos { Empresa = empresa, Id = 1, Nombre = "IVA", Porcentaje = 13 };
            var cabys = new TCXCTipoCabys(t.Conexion);
            cabys.Cols = new TRegCXCTipoCabys { Cabys_id = _Numero, Cabys_Nombre = "Transporte", Cabys_Impuesto_id = 1 };
            // Parameters and tax are deleted before saving, so a rerun on the same company can
            // save again; the && chain stops at the first false, and the assertion then fails
            // without naming the step.
            Assert.True(parametros.Eliminar() && parametros.Guardar() && impuestos.Eliminar() && impuestos.Guardar() && cabys.Guardar());
            t.Conexion.Close();

            var leidos = new TCuentasPorCobrar().Parametros_Consultar(_Llave, empresa);
            Assert.True(leidos.Utiliza_FE);
            Assert.Equal("http://127.0.0.1/FacturaElectronica.svc", leidos.URL_FE);
            Assert.Equal(13, new TCuentasPorCobrar().Tipo_Impuestos_Consultar(_Llave, empresa, 1).Porcentaje);
            Assert.Equal("Transporte", new TCuentasPorCobrar().Tipo_Cabys_Consultar(_Llave, _Numero).Cabys_Nombre);
            // Tax type 2 was never saved, so this lookup must come back as a record carrying the
            // no-data message.
            Assert.Equal("No hay datos por mostrar", new TCuentasPorCobrar().Tipo_Impuestos_Consultar(_Llave, empresa, 2).MsgError);
        }

        [Fact]
        public void Proveedores_GuardarNumeraYSusFacturasYNotasSeNumeranPorEmpresa()
        {
            // Proveedores_Guardar replies with the new supplier ID as text.
            string id = new TCuentasPorPagar().Proveedores_Guardar(_Llave, new TRegCXPProveedores { Empresa = Empresa, Codigo = "P" + _Numero, Nombre = "Llantas SA" });
            int proveedor;
            Assert.True(int.TryParse(id, out proveedor) && proveedor > 0, id);
            var leido = new TCuentasPorPagar().Proveedores_Consulta(_Llave, proveedor);
            Assert.Equal("Llantas SA", leido.Nombre);
            leido.Dias_Credito = 60;
            Assert.Equal("", new TCuentasPorPagar().Proveedores_Modificar(_Llave, leido));
            Assert.Equal(60, new TCuentasPorPagar().Proveedores_Listar(_Llave, new ParamFilter { Empresa = Empresa }).Single(p => p.ID == proveedor).Dias_Credito);

            string factura = new TCuentasPorPagar().Factura_Guardar(_Llave, new TRegCXPFactura { Empresa = Empresa, Proveedor = proveedor, NumFactura = "F-" + _Numero, Monto = 500 });
            Assert.StartsWith("ID:", factura);
            var facturas = new TCuentasPorPagar().Factura_Listar(_Llave, new ParamFilter { Empresa = Empresa, Proveedor = proveedor });
            // The invoice ID parsed from the "ID:" reply picks out this test's row in the
            // supplier's list.
            Assert.Equal("F-" + _Numero, facturas.Single(f => f.ID == int.Parse(factura.Substring(3))).NumFactura);
            Assert.StartsWith("ID:", new TCuentasPorPagar().NotaCredito_Guardar(_Llave, new TRegCXPNota { Empresa = Empresa, Proveedor = proveedor, NumFactura = "F-" + _Numero, Monto = 50 }));

            // After deletion, Consulta still returns a record, but with ID 0.
            Assert.Equal("", new TCuentasPorPagar().Proveedores_Eliminar(_Llave, proveedor));
            Assert.Equal(0, new TCuentasPorPagar().Proveedores_Consulta(_Llave, proveedor).ID);
        }
    }
}

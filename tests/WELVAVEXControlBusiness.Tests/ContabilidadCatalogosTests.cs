/*
 * Exercises the catalogue jobs of TContabilidad against a live SQL Server database, each test
 * saving records through the façade with the fixture's key, reading them back and then deleting
 * them. xUnit builds a new instance of the class for each test, so every test draws its own
 * _Empresa from the clock. Filas writes rows straight into a table, bypassing the façade, for data
 * the test only needs to read. Results travel as strings: a saved key on success, an empty string
 * after a change or delete, and an error message otherwise.
 */
using System;
using System.Linq;
using WELVAVEX.AccesoDatos;
using WELVAVEX.AccesoTablas;
using Xunit;

namespace WELVAVEX.ControlBusiness.Tests
{
    /// <summary>Catalogue jobs of the accounting façade (TContabilidad) beside entries and closes; companies 15400-15499.</summary>
    public class ContabilidadCatalogosTests : IClassFixture<Registro>
    {
        /// <summary>
        /// Key passed to every façade call; it comes from the Registro fixture that xUnit shares
        /// across the class.
        /// </summary>
        readonly string _Llave;
        // A company of its own for each run; it also numbers the rows whose key is a number alone.
        readonly int _Empresa = 15400 + (int)(DateTime.Now.Ticks % 100);

        public ContabilidadCatalogosTests(Registro pRegistro)
        {
            _Llave = pRegistro.Llave;
        }

        [Fact]
        public void SubTiposCuentas_SeConsultaPorSuIdSeModificaYSeElimina()
        {
            var contabilidad = new TContabilidad();
            // ID is set to the company number, so the value Guardar returns equals it, e.g.
            // company 15437 gives "15437".
            var tipo = new TRegSubTiposCuentas { ID = _Empresa, Tipo = 4, Empresa = _Empresa, Nombre = "Activo corriente" };
            Assert.Equal(_Empresa.ToString(), contabilidad.SubTiposCuentas_Guardar(_Llave, tipo));
            tipo.Nombre = "Activo circulante";
            // Modificar returns an empty string on success rather than the key.
            Assert.Equal("", contabilidad.SubTiposCuentas_Modificar(_Llave, tipo));

            var leido = contabilidad.SubTiposCuentas_Consulta(_Llave, _Empresa);
            Assert.Equal("Activo circulante", leido.Nombre);
            Assert.Equal(4, leido.Tipo);
            Assert.Equal("", contabilidad.SubTiposCuentas_Eliminar(_Llave, _Empresa, "admin"));
            // After deletion Consulta still returns a record, an empty one whose ID is 0, not
            // null.
            Assert.Equal(0, contabilidad.SubTiposCuentas_Consulta(_Llave, _Empresa).ID);
        }

        [Fact]
        public void TipoAsientos_GuardarConsultarYListarLosDeLaEmpresa()
        {
            var contabilidad = new TContabilidad();
            // Types are keyed by company and ID, so the fixed ID 3 stays apart from other runs
            // through the company number.
            Assert.Equal("3", contabilidad.TipoAsientos_Guardar(_Llave, new TRegTipoAsientos { ID = 3, Empresa = _Empresa, Nombre = "Diario", Mensual = true }));

            var leido = contabilidad.TipoAsientos_Consulta(_Llave, _Empresa, 3);
            Assert.Equal("Diario", leido.Nombre);
            Assert.True(leido.Mensual);
            // The listing is filtered by company, so it holds only the type saved above.
            Assert.Equal(new[] { 3 }, contabilidad.TipoAsientos_Listar(_Llave, new ParamFilter { Empresa = _Empresa }).Select(x => x.ID));
            Assert.Equal("", contabilidad.TipoAsientos_Eliminar(_Llave, _Empresa, 3));
            // An empty listing comes back as one record carrying MsgError "No hay datos por
            // mostrar", not as an empty list.
            Assert.Equal("No hay datos por mostrar", contabilidad.TipoAsientos_Listar(_Llave, new ParamFilter { Empresa = _Empresa }).Single().MsgError);
        }

        [Fact]
        public void TipoCambio_ListarDaLosDeLaEmpresaYMoneda()
        {
            var contabilidad = new TContabilidad();
            // The currency 1 row has no Fecha and exists only to prove that the filter on Moneda
            // leaves it out.
            Filas("CB_TipoCambio", new object[] { "Moneda", 1, "TipoCambio", 1.0, "Venta", 1.0 },
                                   new object[] { "Moneda", 2, "TipoCambio", 540.5, "Venta", 545.0, "Fecha", new DateTime(2024, 3, 1) });

            var cambio = Assert.Single(contabilidad.TipoCambio_Listar(_Llave, new ParamFilter { Empresa = _Empresa, Moneda = 2 }));
            Assert.Equal(540.5, cambio.TipoCambio);
            Assert.Equal(545.0, cambio.Venta);
        }

        [Fact]
        public void Parametros_GuardarYConsultarLosDeCadaTipoDeAsiento()
        {
            var contabilidad = new TContabilidad();
            // TipoAsiento -1 and 5 are separate keys of the same company, each with its own report
            // name.
            Assert.Equal("", contabilidad.Parametros_Guardar(_Llave, new TRegParametros { Empresa = _Empresa, TipoAsiento = -1, Rep_BalanceSit = "Apertura.rpt" }));
            Assert.Equal("", contabilidad.Parametros_Guardar(_Llave, new TRegParametros { Empresa = _Empresa, TipoAsiento = 5, Rep_BalanceSit = "Balance.rpt" }));

            Assert.Equal("Apertura.rpt", contabilidad.Parametros_Consulta(_Llave, _Empresa, -1).Rep_BalanceSit);
            Assert.Equal("Balance.rpt", contabilidad.Parametros_Consulta(_Llave, _Empresa, 5).Rep_BalanceSit);
            Assert.Equal("", contabilidad.Parametros_Eliminar(_Llave, _Empresa, 5));
            // Once type 5 is deleted, only the -1 row is left, so the listing has exactly one
            // element.
            Assert.Equal("Apertura.rpt", Assert.Single(contabilidad.Parametros_Listar(_Llave, new ParamFilter { Empresa = _Empresa })).Rep_BalanceSit);
        }

        [Fact]
        public void EmpresasImagen_GuardarImagenReemplazaLaDeLaEmpresa()
        {
            var contabilidad = new TContabilidad();
            // GuardarImagen answers "Nombre:" followed by the stored file name.
            Assert.Equal("Nombre:logo1.png", contabilidad.EmpresasImagen_GuardarImagen(_Llave, new TRegEmpresasImagen { Consecutivo = 1, Empresa = _Empresa, Nombre = "logo1.png" }));
            // A second image with another Consecutivo replaces the first, so Consulta then reads
            // logo2.png and the listing holds one row.
            Assert.Equal("Nombre:logo2.png", contabilidad.EmpresasImagen_GuardarImagen(_Llave, new TRegEmpresasImagen { Consecutivo = 2, Empresa = _Empresa, Nombre = "logo2.png" }));

            Assert.Equal("logo2.png", contabilidad.EmpresasImagen_Consulta(_Llave, _Empresa).Nombre);
            Assert.Single(contabilidad.EmpresasImagen_Listar(_Llave, new ParamFilter { Empresa = _Empresa }));
            Assert.Equal("", contabilidad.EmpresasImagen_Eliminar(_Llave, _Empresa));
        }

        [Fact]
        public void SAPDimensiones_GuardarModificarYConsultarLaDimensionDeLaEmpresa()
        {
            var contabilidad = new TContabilidad();
            var dimension = new TRegSAPDimensiones { Empresa = _Empresa, Dimension_ID = 2, Dimension_Nombre = "Sucursal", Dimension_Activa = true };
            // Guardar answers the Dimension_ID as text.
            Assert.Equal("2", contabilidad.SAPDimensiones_Guardar(_Llave, dimension));
            dimension.Dimension_Nombre = "Tienda";
            Assert.Equal("", contabilidad.SAPDimensiones_Modificar(_Llave, dimension));

            var leida = contabilidad.SAPDimensiones_Consulta(_Llave, _Empresa, 2);
            Assert.Equal("Tienda", leida.Dimension_Nombre);
            Assert.True(leida.Dimension_Activa);
            Assert.Equal("", contabilidad.SAPDimensiones_Eliminar(_Llave, _Empresa, 2));
            Assert.Equal("No hay datos por mostrar", contabilidad.SAPDimensiones_Listar(_Llave, new ParamFilter { Empresa = _Empresa }).Single().MsgError);
        }

        [Fact]
        public void CatalogoRestriccionFAS_RestringeLaCuentaDelUsuarioYLasHijasDelCodigo()
        {
            var contabilidad = new TContabilidad();
            // Seeds a root account 10 with code "1" and its child 11 with code "1-01", whose
            // Padres holds the parent's ID as six digits.
            Filas("Catalogo", new object[] { "ID", 10, "Cuenta", "1", "Nombre", "Activo", "Padres", "", "Nivel", 1 },
                              new object[] { "ID", 11, "Cuenta", "1-01", "Nombre", "Caja", "Padres", "000010", "Nivel", 2 });
            // Restricts account 20 for user 1 and role 1; Guardar answers the restricted account.
            Assert.Equal("20", contabilidad.CatalogoRestriccionFAS_Guardar(_Llave, new TRegCatalogoRestriccionFAS { Empresa = _Empresa, Usuario_Id = 1, Rol_Id = 1, Cuenta = 20 }));

            // Account 20 is restricted directly by the row just saved.
            Assert.True(contabilidad.CatalogoRestriccionFAS_EsRestringida(_Llave, _Empresa, 1, 20, "2"));
            // Account 11 is not saved as restricted, yet counts as restricted under code "1",
            // whose child it is.
            Assert.True(contabilidad.CatalogoRestriccionFAS_EsRestringida(_Llave, _Empresa, 1, 11, "1"));
            // Account 10, the code's own account, does not count as restricted.
            Assert.False(contabilidad.CatalogoRestriccionFAS_EsRestringida(_Llave, _Empresa, 1, 10, "1"));
            Assert.Equal("", contabilidad.CatalogoRestriccionFAS_Eliminar(_Llave, _Empresa, 1, 1, 20));
            // With the row deleted, account 20 is no longer restricted.
            Assert.False(contabilidad.CatalogoRestriccionFAS_EsRestringida(_Llave, _Empresa, 1, 20, "2"));
        }

        [Fact]
        public void CentrosUtilidad_ElCentroYCadaReferenciaDeSuDetalleSeConsultanPorSeparado()
        {
            var contabilidad = new TContabilidad();
            // The centre's ID is the company number, so it doubles as the Centro key of its
            // details.
            Assert.Equal(_Empresa.ToString(), contabilidad.CentrosUtilidad_Guardar(_Llave, new TRegCentrosUtilidad { ID = _Empresa, Empresa = _Empresa, Numero = 1, Nombre = "Tienda" }));
            // Details are keyed by centre, TipoRef and Referencia; two references split 60 and 40.
            contabilidad.DetalleCentroUtilidad_Guardar(_Llave, new TRegDetalleCentroUtilidad { Centro = _Empresa, TipoRef = 1, Referencia = 5, Porcentaje = 60 });
            contabilidad.DetalleCentroUtilidad_Guardar(_Llave, new TRegDetalleCentroUtilidad { Centro = _Empresa, TipoRef = 1, Referencia = 6, Porcentaje = 40 });

            Assert.Equal("Tienda", contabilidad.CentrosUtilidad_Consulta(_Llave, _Empresa).Nombre);
            Assert.Equal(40, contabilidad.DetalleCentroUtilidad_Consulta(_Llave, _Empresa, 1, 6).Porcentaje);
            Assert.Equal("", contabilidad.DetalleCentroUtilidad_Eliminar(_Llave, _Empresa, 1, 5));
            // A deleted reference reads back as a record with Porcentaje 0, while reference 6 is
            // untouched.
            Assert.Equal(0, contabilidad.DetalleCentroUtilidad_Consulta(_Llave, _Empresa, 1, 5).Porcentaje);
            Assert.Equal(40, contabilidad.DetalleCentroUtilidad_Consulta(_Llave, _Empresa, 1, 6).Porcentaje);
            // The remaining detail is removed first, so no rows of this centre are left when the
            // centre itself goes.
            contabilidad.DetalleCentroUtilidad_Eliminar(_Llave, _Empresa, 1, 6);
            Assert.Equal("", contabilidad.CentrosUtilidad_Eliminar(_Llave, _Empresa));
        }

        [Fact]
        public void CentrosCost_ElCentroSeConsultaPorSuIdYSusCuentasPorSeparado()
        {
            var contabilidad = new TContabilidad();
            Assert.Equal(_Empresa.ToString(), contabilidad.CentrosCost_Guardar(_Llave, new TRegCentrosCost { ID = _Empresa, Empresa = _Empresa, Numero = 1, Nombre = "Administración" }));
            // DetalleCentroCostos_Guardar answers the centre ID, not the account.
            Assert.Equal(_Empresa.ToString(), contabilidad.DetalleCentroCostos_Guardar(_Llave, new TRegDetalleCentroCostos { Centro = _Empresa, Cuenta = 10 }));
            contabilidad.DetalleCentroCostos_Guardar(_Llave, new TRegDetalleCentroCostos { Centro = _Empresa, Cuenta = 11 });

            Assert.Equal("Administración", contabilidad.CentrosCost_Consulta(_Llave, _Empresa).Nombre);
            Assert.Equal("", contabilidad.DetalleCentroCostos_Eliminar(_Llave, _Empresa, 10));
            // A deleted account reads back with Cuenta 0; account 11 of the same centre remains.
            Assert.Equal(0, contabilidad.DetalleCentroCostos_Consulta(_Llave, _Empresa, 10).Cuenta);
            Assert.Equal(11, contabilidad.DetalleCentroCostos_Consulta(_Llave, _Empresa, 11).Cuenta);
            contabilidad.DetalleCentroCostos_Eliminar(_Llave, _Empresa, 11);
            Assert.Equal("", contabilidad.CentrosCost_Eliminar(_Llave, _Empresa));
        }

        [Fact]
        public void Historicos_LeenLosSaldosDelAnoCerradoDelCatalogoPresupuestoYCentroDeCosto()
        {
            var contabilidad = new TContabilidad();
            // Filas with no rows only deletes, clearing the company's history in all three tables.
            foreach (string tabla in new[] { "CB_CatalogoHist", "CB_PresupuestoHist", "CB_CatalogoXCentroCostoHist" })
                Filas(tabla);
            DateTime inicio = new DateTime(2023, 1, 1), fin = new DateTime(2023, 12, 31);
            // Two balances of the closed year are set: the opening Saldo_00 at 100 and Saldo_05 at
            // 50.
            contabilidad.CatalogoHist_Guardar(_Llave, new TRegCatalogoHist { Empresa = _Empresa, InicioPeriodo = inicio, FinPeriodo = fin, Cuenta = 10, Saldo_00 = 100, Saldo_05 = 50 });
            contabilidad.PresupuestoHist_Guardar(_Llave, new TRegPresupuestoHist { Empresa = _Empresa, InicioPeriodo = inicio, FinPeriodo = fin, Cuenta = 10, Centro_Costo = 9, Saldo_05 = 70 });
            contabilidad.CatalogoxCentroCostoHist_Guardar(_Llave, new TRegCatalogoxCentroCostoHist { Empresa = _Empresa, InicioPeriodo = inicio, FinPeriodo = fin, ID = 10, Centro_Costo = 9, Saldo_05 = 30 });

            var saldos = Assert.Single(contabilidad.CatalogoHist_ListarTablaSaldos(_Llave, new ParamFilter { Empresa = _Empresa }));
            // Total adds the row's balances: 100 + 50 = 150.
            Assert.Equal(150m, saldos.Total);
            // Each history is read by company, period start and end, account and, where present,
            // cost centre.
            Assert.Equal(50m, contabilidad.CatalogoHist_Consulta(_Llave, _Empresa, inicio, fin, 10).Saldo_05);
            Assert.Equal(70m, contabilidad.PresupuestoHist_Consulta(_Llave, _Empresa, inicio, fin, 10, 9).Saldo_05);
            Assert.Equal(30m, contabilidad.CatalogoxCentroCostoHist_Consulta(_Llave, _Empresa, inicio, fin, 10, 9).Saldo_05);
        }

        [Fact]
        public void ModulosConcilia_CadaConstanteDelModuloTieneSuDespliegue()
        {
            var contabilidad = new TContabilidad();
            // The module table is not split by company, so the company number is appended to the
            // name to keep runs apart.
            string modulo = "CXC" + _Empresa;
            // Guardar answers the module name.
            Assert.Equal(modulo, contabilidad.ModulosConcilia_Guardar(_Llave, new TRegModulosConcilia { Modulo_Nombre = modulo, Modulo_Constante = 1, Modulo_Despliegue = "Facturas" }));
            contabilidad.ModulosConcilia_Guardar(_Llave, new TRegModulosConcilia { Modulo_Nombre = modulo, Modulo_Constante = 2, Modulo_Despliegue = "Notas" });
            // Only constant 1 changes; the key is module name plus constant.
            Assert.Equal("", contabilidad.ModulosConcilia_Modificar(_Llave, new TRegModulosConcilia { Modulo_Nombre = modulo, Modulo_Constante = 1, Modulo_Despliegue = "Recibos" }));

            Assert.Equal("Recibos", contabilidad.ModulosConcilia_Consulta(_Llave, modulo, 1).Modulo_Despliegue);
            Assert.Equal("Notas", contabilidad.ModulosConcilia_Consulta(_Llave, modulo, 2).Modulo_Despliegue);
            Assert.Equal("", contabilidad.ModulosConcilia_Eliminar(_Llave, modulo, 1));
            Assert.Equal("", contabilidad.ModulosConcilia_Eliminar(_Llave, modulo, 2));
            // After deletion Consulta returns a record whose Modulo_Despliegue is empty.
            Assert.Equal("", contabilidad.ModulosConcilia_Consulta(_Llave, modulo, 2).Modulo_Despliegue);
        }

        /// <summary>Replaces the rows of pTabla of the run's company with pFilas (pairs of column and value).</summary>
        void Filas(string pTabla, params object[][] pFilas)
        {
            // Opens a connection of its own and closes it at the end, apart from the façade's
            // connections.
            TTransaction t = new TTransaction(new Acceso_MSSQLServer(Registro.Cadena, TipoBaseDatos.MSSQL));
            TDelete borrar = new TDelete(t.Conexion) { Table = pTabla };
            // Every row of the table for the company goes first, so rows of an earlier run with
            // the same number don't linger.
            borrar.Where(new TField("Empresa"), OperadoresFiltros.Igual, new TValue(_Empresa));
            Assert.True(borrar.Execute(), borrar.MSG_Error);
            foreach (object[] fila in pFilas)
            {
                TInsert smt = new TInsert(t.Conexion) { Table = pTabla };
                // Empresa is always added here, so the pairs must not name it again.
                smt.Into("Empresa", new TValue(_Empresa));
                // Each row alternates column name and value, e.g. { "Moneda", 2, "TipoCambio",
                // 540.5 } sets two columns.
                for (int i = 0; i < fila.Length; i += 2)
                    smt.Into((string)fila[i], new TValue(fila[i + 1]));
                Assert.True(smt.Execute(), smt.MSG_Error);
            }
            t.Conexion.Close();
        }
    }
}

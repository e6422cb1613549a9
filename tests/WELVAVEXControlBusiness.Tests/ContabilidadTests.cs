/*
 * Tests the entry, monthly and fiscal close, budget, template and payroll interface jobs of
 * TContabilidad against SQL Server. The static helpers Empresa, Cuenta and Filas write companies,
 * accounts and rows straight into tables with connections of their own. Each test then drives the
 * façade and reads the outcome back through it. Exportar switches the ExportarSAP flag around the
 * payroll interface call and puts it back in a finally block. xUnit builds a new instance for each
 * test, so company and type numbers are drawn from the clock for every test, and tests sharing a
 * base add fixed offsets to it.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using WELVAVEX.AccesoDatos;
using WELVAVEX.AccesoTablas;
using Xunit;

namespace WELVAVEX.ControlBusiness.Tests
{
    /// <summary>Jobs of the accounting façade (TContabilidad); companies 14200-14299, 14600-14699 and 14900-14949.</summary>
    public class ContabilidadTests : IClassFixture<Registro>
    {
        /// <summary>
        /// Key passed to every façade call, taken from the shared Registro fixture.
        /// </summary>
        readonly string _Llave;
        // Each run works with companies and numbers of its own, so rows of earlier runs don't overlap.
        readonly int _Empresa = 14200 + (int)(DateTime.Now.Ticks % 100);
        /// <summary>
        /// A number from 1 to 100000, used as entry type, counter-name suffix and cost-centre ID.
        /// </summary>
        readonly int _Numero = (int)(DateTime.Now.Ticks % 100000) + 1;
        // A company (Empresas row) of its own for each test of the posting, closing and planning jobs.
        readonly int _Compania = 14600 + (int)(DateTime.Now.Ticks % 20) * 5;
        // A company of its own for the fiscal close and for the payroll interface.
        readonly int _Propia = 14900 + (int)(DateTime.Now.Ticks % 25) * 2;

        public ContabilidadTests(Registro pRegistro)
        {
            _Llave = pRegistro.Llave;
        }

        [Fact]
        public void Asiento_GuardarNumeraPorTipoYLaConsultaLoLee()
        {
            // A balanced entry: 250 debit on account 10 against 250 credit on account 20.
            var asiento = new TRegAsientoEncabezado
            {
                Empresa = _Empresa, Tipo = _Numero, Fecha = new DateTime(2024, 3, 10), Descripcion = "Compra de equipo",
                Detalle = new List<TRegAsientoDetalle>
                {
                    new TRegAsientoDetalle { Linea = 1, Cuenta = 10, MontoDebito = 250 },
                    new TRegAsientoDetalle { Linea = 2, Cuenta = 20, MontoCredito = 250 }
                }
            };
            // The same record is saved twice; each save gets its own ID and number.
            string primero = new TContabilidad().Asiento_Guardar(_Llave, asiento);
            string segundo = new TContabilidad().Asiento_Guardar(_Llave, asiento);

            // The answer is "ID:" and the new ID; Substring(3) strips the prefix, e.g. "ID:812"
            // gives 812.
            Assert.StartsWith("ID:", primero);
            var leido = new TContabilidad().EncabezadoAsiento_Consulta(_Llave, new ParamFilter { Empresa = _Empresa, Id = int.Parse(primero.Substring(3)) });
            Assert.Equal("Compra de equipo", leido.Descripcion);
            // Debitos carries the sum of the debit lines, 250.
            Assert.Equal(250m, leido.Debitos);
            // Numbering runs per type; Tipo is this run's fresh _Numero, so the first save is 1
            // and the second 2.
            Assert.Equal(1, leido.Numero);
            var otro = new TContabilidad().EncabezadoAsiento_Consulta(_Llave, new ParamFilter { Empresa = _Empresa, Id = int.Parse(segundo.Substring(3)) });
            Assert.Equal(2, otro.Numero);
        }

        [Fact]
        public void EncabezadoAsiento_ObtenerContadorAvanzaElContadorDeCadaNombre()
        {
            string nombre = "PRUEBA_" + _Numero;
            var fecha = new DateTime(2024, 1, 1);

            // Each call advances the counter of its name: first 1, then 2.
            Assert.Equal(1, new TContabilidad().EncabezadoAsiento_ObtenerContador(_Llave, _Empresa, fecha, nombre).Numero);
            Assert.Equal(2, new TContabilidad().EncabezadoAsiento_ObtenerContador(_Llave, _Empresa, fecha, nombre).Numero);
            // A name not yet used starts its own counter at 1.
            Assert.Equal(1, new TContabilidad().EncabezadoAsiento_ObtenerContador(_Llave, _Empresa, fecha, nombre + "_OTRO").Numero);
        }

        [Fact]
        public void CentroCostos_Consulta_CXCC_LeeElCentroLigadoALaCuenta()
        {
            var centro = new TRegCentroCosto { Empresa = _Empresa, ID = _Numero.ToString(), Centro_Costo = _Numero.ToString(), Nombre = "Ventas", Padres = "", Nivel = 1, Estado = 1, Actualizacion = DateTime.Now };
            // CatalogoCentroCosto_Guardar answers the centre's ID.
            Assert.Equal(_Numero.ToString(), new TContabilidad().CatalogoCentroCosto_Guardar(_Llave, centro));
            // Links account 77 to the centre.
            new TContabilidad().CatalogoXCentroCosto_Guardar(_Llave, new TRegCatalogoXCentroCosto { Empresa = _Empresa, ID = 77, Centro_Costo = _Numero, Estado = "A" });

            // The lookup takes account and centre and returns the centre's data with the linked
            // account.
            var ligado = new TContabilidad().CentroCostos_Consulta_CXCC(_Llave, _Empresa, 77, _Numero);
            Assert.Equal("Ventas", ligado.Nombre);
            Assert.Equal(77, ligado.Cuenta);
            // Account 78 is not linked, so the answer is a record carrying MsgError.
            var otraCuenta = new TContabilidad().CentroCostos_Consulta_CXCC(_Llave, _Empresa, 78, _Numero);
            Assert.Equal("No hay datos por mostrar", otraCuenta.MsgError);
        }

        [Fact]
        public void Asiento_GuardarConLlaveInvalidaNoGuarda()
        {
            // A key that names no connection is answered with a message, not an exception, and
            // nothing is saved.
            Assert.Equal("Conexión inválida", new TContabilidad().Asiento_Guardar("llave-falsa", new TRegAsientoEncabezado { Empresa = _Empresa }));
        }
    
        [Fact]
        public void AplicarAsiento_LlevaElAsientoAlSaldoDelMesYReversarLoDesaplica()
        {
            int empresa = _Compania;
            // Working month March 2024; Cuenta gives each account zero balances for Saldo_00
            // through Saldo_12.
            Empresa(empresa, new DateTime(2024, 3, 1));
            Cuenta(empresa, 1, "1");
            Cuenta(empresa, 2, "2");
            var fecha = new DateTime(2024, 3, 10);
            // An entry of Estado 2, balanced at 100; the credit line carries Haber and Credito set
            // to true.
            string id = new TContabilidad().EncabezadoAsiento_Guardar(_Llave,
                new TRegEncabezadoAsiento { empresa = empresa, Tipo = 1, Numero = 1, Fecha = fecha, Estado = 2, Debitos = 100, Creditos = 100 },
                new List<TRegDetalleAsiento>
                {
                    new TRegDetalleAsiento { Linea = 1, Cuenta = 1, Debe = 100 },
                    new TRegDetalleAsiento { Linea = 2, Cuenta = 2, Haber = 100, Credito = true }
                });
            // EncabezadoAsiento_Guardar answers the bare ID, without the "ID:" prefix of
            // Asiento_Guardar.
            int asiento = int.Parse(id);

            // The entry is dated March, so it lands in Saldo_03; the test expects Estado to move
            // from 2 to 3.
            Assert.Equal("", new TContabilidad().AplicarAsiento(_Llave, empresa, asiento, true, false, false, fecha, 0, 0, 0, "admin"));
            Assert.Equal(100m, new TContabilidad().Catalogo_Consulta(_Llave, empresa, 1).Saldo_03);
            // Balances are debit minus credit: account 1 gains 100, and account 2, credited 100,
            // ends at -100.
            Assert.Equal(-100m, new TContabilidad().Catalogo_Consulta(_Llave, empresa, 2).Saldo_03);
            Assert.Equal(3, new TContabilidad().EncabezadoAsiento_Consulta(_Llave, new ParamFilter { Empresa = empresa, Id = asiento }).Estado);

            // Reversal takes the amounts back out of Saldo_03 and returns Estado to 2.
            Assert.Equal("", new TContabilidad().ReversarAsiento(_Llave, empresa, asiento, true, fecha, "admin"));
            Assert.Equal(0m, new TContabilidad().Catalogo_Consulta(_Llave, empresa, 1).Saldo_03);
            Assert.Equal(2, new TContabilidad().EncabezadoAsiento_Consulta(_Llave, new ParamFilter { Empresa = empresa, Id = asiento }).Estado);
        }

        [Fact]
        public void Contabilidad_CerrarMes_EsperaLaInterfazYLosAsientosDelMesYAvanzaElPeriodo()
        {
            int empresa = _Compania + 1;
            var marzo = new DateTime(2024, 3, 1);
            Empresa(empresa, marzo);
            // An interface batch dated in the working month and not yet finished.
            var interfaz = new TRegInterfazAuxiliares { Empresa = empresa, Tipo = 1, Fecha = new DateTime(2024, 3, 20), Descripcion = "Planilla", Terminado = false };
            interfaz.ID = int.Parse(new TContabilidad().InterfazAuxiliares_Guardar(_Llave, interfaz));

            // The close is refused while an unfinished interface batch of the month remains.
            Assert.StartsWith("Aún hay asientos en la interfaz", new TContabilidad().Contabilidad_CerrarMes(_Llave, empresa, "admin"));
            interfaz.Terminado = true;
            new TContabilidad().InterfazAuxiliares_ModificarTerminado(_Llave, interfaz);
            // Once the batch is finished the close succeeds and records the month with the user.
            Assert.Equal("", new TContabilidad().Contabilidad_CerrarMes(_Llave, empresa, "admin"));
            Assert.Equal("admin", new TContabilidad().MesesCerrados_Consulta(_Llave, empresa, marzo).Usuario);

            // The working month is now April: an entry of April not applied stops its close.
            new TContabilidad().EncabezadoAsiento_Guardar(_Llave, new TRegEncabezadoAsiento { empresa = empresa, Tipo = 1, Numero = 1, Fecha = new DateTime(2024, 4, 5), Estado = 1 },
                                                          new List<TRegDetalleAsiento>());
            // April now blocks on its entry of Estado 1, which shows the working month moved on.
            Assert.StartsWith("Aún hay asientos sin aplicar", new TContabilidad().Contabilidad_CerrarMes(_Llave, empresa, "admin"));
        }

        [Fact]
        public void Catalogo_GuardarCuelgaLaSubcuentaDeSuPadre()
        {
            int empresa = _Compania + 2;
            Empresa(empresa, new DateTime(2024, 3, 1));
            // A root account with no parent; Catalogo_Guardar answers an empty string on success.
            Assert.Empty(new TContabilidad().Catalogo_Guardar(_Llave, new TRegCatalogo { Empresa = empresa, ID = 5, Cuenta = "1", Nombre = "Activo" }, ""));
            // The child gives only its own code segment "01" and names its parent by IdPadre.
            Assert.Empty(new TContabilidad().Catalogo_Guardar(_Llave, new TRegCatalogo { Empresa = empresa, ID = 6, IdPadre = 5, Cuenta = "01", Nombre = "Caja" }, ""));

            var hija = new TContabilidad().Catalogo_Consulta(_Llave, empresa, 6);
            // The full code joins the parent's code and the child's segment: "1" + "-" + "01" =
            // "1-01".
            Assert.Equal("1-01", hija.Cuenta);
            // Nivel is one more than the parent's level 1.
            Assert.Equal(2, hija.Nivel);
            // Padres holds the parent's ID as six digits, 5 becoming "000005".
            Assert.Equal("000005", hija.Padres);
        }

        [Fact]
        public void Presupuesto_GuardarYConsultarLosMontosDeLaCuentaYCentro()
        {
            int empresa = _Compania + 3;
            // Guardar answers the account number as text.
            Assert.Equal("40", new TContabilidad().Presupuesto_Guardar(_Llave, new TRegPresupuesto { Empresa = empresa, Cuenta = 40, Centro_Costo = 7, Saldo_05 = 1500 }));

            Assert.Equal(1500m, new TContabilidad().Presupuesto_Consulta(_Llave, empresa, 40, 7).Saldo_05);
            // A centre with no budget reads as a zero amount rather than an error.
            Assert.Equal(0m, new TContabilidad().Presupuesto_Consulta(_Llave, empresa, 40, 8).Saldo_05);
        }

        [Fact]
        public void EncaPlantillas_LaRecurrenteSeOfreceHastaUsarseEnElMes()
        {
            int empresa = _Compania + 4;
            // A recurring template that starts in January and has not been used yet.
            var plantilla = new TRegEncaPlantillas { Empresa = empresa, Nombre = "Alquiler", Recurrencia = true, FechaIni = new DateTime(2024, 1, 1) };
            plantilla.ID = int.Parse(new TContabilidad().EncaPlantillas_Guardar(_Llave, plantilla, new List<TRegDetallePlantillas>
            {
                new TRegDetallePlantillas { Linea = 1, Cuenta = 10, Debito = 800 },
                new TRegDetallePlantillas { Linea = 2, Cuenta = 20, Credito = 800 }
            }));
            var marzo = new DateTime(2024, 3, 1);

            // Queried for March, the template is offered because it has not been used in that
            // month.
            Assert.Contains(new TContabilidad().EncaPlantillas_ListarPlantillasRecurentesNoUsadas(_Llave, empresa, marzo), x => x.ID == plantilla.ID);
            Assert.Equal(2, new TContabilidad().DetallePlantillas_Listar(_Llave, plantilla.ID).Count);
            // A FechaAct inside March marks the template as used in that month.
            plantilla.FechaAct = new DateTime(2024, 3, 15);
            Assert.Equal("", new TContabilidad().EncaPlantillas_ModificarFechaAct(_Llave, plantilla));
            // The listing for March no longer offers the template.
            Assert.DoesNotContain(new TContabilidad().EncaPlantillas_ListarPlantillasRecurentesNoUsadas(_Llave, empresa, marzo), x => x.ID == plantilla.ID);
        }

        [Fact]
        public void Contabilidad_CerrarPeriodo_LlevaLaUtilidadALaCuentaDePerdidasYGananciasYAbreElAnoSiguiente()
        {
            int empresa = _Propia;
            // Working month January 2024 of the fiscal year opened in January 2023; profit and loss: account 3, cost centre 9.
            Empresa(empresa, new DateTime(2024, 1, 1), new DateTime(2023, 1, 1), 3, 9);
            // Subtype 41 has Tipo 1; account 2 uses it and carries -500 in Saldo_03.
            Filas("CB_SubTiposCuentas", empresa, new object[] { "ID", 41, "Tipo", 1, "Nombre", "Ingresos" });
            // Account 3 is the company's profit and loss account, starting at zero.
            Filas("Catalogo", empresa, new object[] { "ID", 2, "Cuenta", "4", "Padres", "", "Tipo", 41, "Saldo_03", -500m },
                                       new object[] { "ID", 3, "Cuenta", "3", "Padres", "", "Tipo", 0, "Saldo_00", 0m });
            Filas("Catalogo_Centro_Costo", empresa, new object[] { "ID", 9, "Centro_Costo", "9", "Nombre", "General" });
            // The cost-centre balances mirror the accounts on centre 9.
            Filas("CB_CatalogoXCentroCosto", empresa, new object[] { "ID", 2, "Centro_Costo", 9, "Saldo_03", -500m },
                                                      new object[] { "ID", 3, "Centro_Costo", 9, "Saldo_00", 0m });
            // Clears earlier fiscal closes and histories of the company so the close starts from
            // empty tables.
            foreach (string tabla in new[] { "CB_CierreFiscal", "CB_CatalogoHist", "CB_PresupuestoHist", "CB_CatalogoXCentroCostoHist" })
                Filas(tabla, empresa);

            Assert.Equal("", new TContabilidad().Contabilidad_CerrarPeriodo(_Llave, empresa, "admin"));
            // The -500 of account 2 is carried into the opening balance of account 3.
            Assert.Equal(-500m, new TContabilidad().Catalogo_Consulta(_Llave, empresa, 3).Saldo_00);
            // The month balance of the closed account is cleared.
            Assert.Equal(0m, new TContabilidad().Catalogo_Consulta(_Llave, empresa, 2).Saldo_03);
            // The same carry happens on cost centre 9.
            Assert.Equal(-500m, new TContabilidad().CatalogoXCentroCosto_Consulta(_Llave, empresa, 3, 9).Saldo_00);
            // The close is recorded under the fiscal year that began in January 2023 and account
            // 2, with -500 in Monto2.
            Assert.Equal(-500m, new TContabilidad().CierreFiscal_Consulta(_Llave, empresa, new DateTime(2023, 1, 1), 2).Monto2);
            // The fiscal year 2024 is now open and its months are not over.
            Assert.Equal("No se puede hacer un cierre fiscal de un periodo que no ha finalizado.",
                         new TContabilidad().Contabilidad_CerrarPeriodo(_Llave, empresa, "admin"));
        }

        [Fact]
        public void GenerarAsientosIntAux_PasaElAsientoDePlanillaALaInterfazYLoMarcaEnviado()
        {
            int empresa = _Propia + 1;
            // Payroll type 1 supplies the name that appears in the batch description.
            Filas("Pl_TipoPlanilla", empresa, new object[] { "TipoPlanilla", 1, "Descripcion", "Quincenal" });
            // The payroll entry header starts with Estado "P".
            Filas("PL_Asiento", empresa, new object[] { "TipoPlanilla", 1, "NumNomina", 12, "Mes", 3, "Ano", 2023, "Estado", "P",
                                                        "Desde", new DateTime(2023, 3, 1), "Hasta", new DateTime(2023, 3, 15) });
            // Columns shared by both detail lines; the line-specific ones are appended to them.
            object[] linea = { "TipoPlanilla", 1, "NumNomina", 12, "Mes", 3, "Ano", 2023, "Monto", 1000m, "Documento", "N12", "Centro_Costo", 9 };
            Filas("Pl_AsientoDeta", empresa, linea.Concat(new object[] { "Linea", 1, "CtaContable", 10, "Descripcion", "Salarios" }).ToArray(),
                                             linea.Concat(new object[] { "Linea", 2, "CtaContable", 20, "Descripcion", "Bancos", "Credito", true }).ToArray());
            // Both interface tables are cleared for the company, so the listing below finds only
            // the new batch.
            Filas("CB_InterfazAuxiliares", empresa);
            Filas("CB_DetalleInterfazAuxiliares", empresa);
            // CB_DatosGenerales is the system's one row of flags: export is switched on for this run and put back after it.
            TTransaction t = new TTransaction(new Acceso_MSSQLServer(Registro.Cadena, TipoBaseDatos.MSSQL));
            // Reads the current ExportarSAP flag, so it can be restored afterwards.
            TQuery flags = new TQuery(t.Conexion);
            flags.Selected(new TField("A", "ExportarSAP"));
            flags.From(new TFrom("CB_DatosGenerales", "A", true));
            Assert.True(flags.Open(), flags.MSG_Error);
            t.Conexion.Close();
            // Null means the table had no row; otherwise it holds the flag's earlier value.
            bool? antes = flags.Data.Rows.Count == 0 ? (bool?)null : Convert.ToBoolean(flags.Data.Rows[0][0]);
            Exportar(antes, true);
            // The finally block restores the flag even when the call throws.
            try
            {
                // Type 1, payroll 12, March 2023 match the seeded rows.
                Assert.Equal("", new TContabilidad().GenerarAsientosIntAux(_Llave, empresa, 1, 12, 3, 2023, 4, 2));
            }
            finally
            {
                // Passing antes twice writes the old value back, or removes the row when there was
                // none.
                Exportar(antes, antes);
            }

            var encabezado = Assert.Single(new TContabilidad().InterfazAuxiliares_Listar(_Llave, new ParamFilter { Empresa = empresa }));
            // The description joins the payroll type name, the payroll number and both dates as
            // dd/MM/yyyy.
            Assert.Equal("Planilla: Quincenal Nomina #12, desde el 01/03/2023, hasta 15/03/2023", encabezado.Descripcion);
            Assert.True(encabezado.Terminado);
            var detalle = new TContabilidad().DetalleInterfazAuxiliares_Listar(_Llave, new ParamFilter { Empresa = empresa, Id = encabezado.ID });
            // Detail lines keep the payroll accounts in line order: 10, then 20.
            Assert.Equal(new[] { 10, 20 }, detalle.OrderBy(x => x.Linea).Select(x => x.Cuenta));
            Assert.True(detalle.Single(x => x.Linea == 2).Credito);
            t = new TTransaction(new Acceso_MSSQLServer(Registro.Cadena, TipoBaseDatos.MSSQL));
            // Reads the payroll entry back by its full key, through its own table class.
            var asiento = new WELVAVEX.Planillas.TAsiento(t.Conexion);
            asiento.Cols = new TRegAsiento { Empresa = empresa, TipoPlanilla = 1, NumNomina = 12, Mes = 3, Ano = 2023 };
            Assert.True(asiento.ListKey(), asiento.MsgError);
            t.Conexion.Close();
            // The payroll entry is marked "S" once its batch has been generated.
            Assert.Equal("S", asiento.Cols.Estado);
        }

        /// <summary>Sets ExportarSAP of the row of CB_DatosGenerales; with no row before (pAntes null), adds it and with pValor null takes it away.</summary>
        static void Exportar(bool? pAntes, bool? pValor)
        {
            TTransaction t = new TTransaction(new Acceso_MSSQLServer(Registro.Cadena, TipoBaseDatos.MSSQL));
            // Three cases: a row existed, so it is updated; no row and a value, so a row is added;
            // no row and no value, so the table is emptied.
            if (pAntes != null)
            {
                TUpdate cambiar = new TUpdate(t.Conexion) { Table = "CB_DatosGenerales" };
                // No Where is set, so every row of the table takes the value.
                cambiar.SetValue("ExportarSAP", new TValue(pValor.Value));
                Assert.True(cambiar.Execute(), cambiar.MSG_Error);
            }
            else if (pValor != null)
            {
                TInsert agregar = new TInsert(t.Conexion) { Table = "CB_DatosGenerales" };
                agregar.Into("ExportarSAP", new TValue(pValor.Value));
                Assert.True(agregar.Execute(), agregar.MSG_Error);
            }
            else
            {
                TDelete quitar = new TDelete(t.Conexion) { Table = "CB_DatosGenerales" };
                Assert.True(quitar.Execute(), quitar.MSG_Error);
            }
            t.Conexion.Close();
        }

        /// <summary>Replaces the rows of pTabla of company pEmpresa with pFilas (pairs of column and value).</summary>
        static void Filas(string pTabla, int pEmpresa, params object[][] pFilas)
        {
            TTransaction t = new TTransaction(new Acceso_MSSQLServer(Registro.Cadena, TipoBaseDatos.MSSQL));
            // Same as the other file's Filas, but static and with the company passed in.
            TDelete borrar = new TDelete(t.Conexion);
            borrar.Table = pTabla;
            borrar.Where(new TField("Empresa"), OperadoresFiltros.Igual, new TValue(pEmpresa));
            Assert.True(borrar.Execute(), borrar.MSG_Error);
            foreach (object[] fila in pFilas)
            {
                TInsert smt = new TInsert(t.Conexion);
                smt.Table = pTabla;
                smt.Into("Empresa", new TValue(pEmpresa));
                for (int i = 0; i < fila.Length; i += 2)
                    smt.Into((string)fila[i], new TValue(fila[i + 1]));
                Assert.True(smt.Execute(), smt.MSG_Error);
            }
            t.Conexion.Close();
        }

        /// <summary>A company whose working month is pPeriodo, whose fiscal year starts in January (or at pInicioPeriodo) and whose profit and loss go to pPerdGanan and pPerdGananCC.</summary>
        static void Empresa(int pEmpresa, DateTime pPeriodo, DateTime? pInicioPeriodo = null, int pPerdGanan = 0, int pPerdGananCC = 0)
        {
            TTransaction t = new TTransaction(new Acceso_MSSQLServer(Registro.Cadena, TipoBaseDatos.MSSQL));
            // Deleting first lets a rerun that draws the same number start from a fresh company.
            TDelete borrar = new TDelete(t.Conexion);
            borrar.Table = "Empresas";
            borrar.Where(new TField("ID"), OperadoresFiltros.Igual, new TValue(pEmpresa));
            Assert.True(borrar.Execute(), borrar.MSG_Error);
            TInsert smt = new TInsert(t.Conexion);
            smt.Table = "Empresas";
            smt.Into("ID", new TValue(pEmpresa));
            smt.Into("Nombre", new TValue("Empresa " + pEmpresa));
            smt.Into("Periodo", new TValue(pPeriodo));
            // Without pInicioPeriodo the fiscal year starts on 1 January of pPeriodo's year, e.g.
            // March 2024 gives 1 January 2024.
            smt.Into("InicioPeriodo", new TValue(pInicioPeriodo ?? new DateTime(pPeriodo.Year, 1, 1)));
            smt.Into("PerdGanan", new TValue(pPerdGanan));
            smt.Into("PerdGananCC", new TValue(pPerdGananCC));
            smt.Into("UtilizaCentroCosto", new TValue(true));
            Assert.True(smt.Execute(), smt.MSG_Error);
            t.Conexion.Close();
        }

        /// <summary>An account of the catalogue with no balance.</summary>
        static void Cuenta(int pEmpresa, int pId, string pCuenta)
        {
            TTransaction t = new TTransaction(new Acceso_MSSQLServer(Registro.Cadena, TipoBaseDatos.MSSQL));
            TInsert smt = new TInsert(t.Conexion);
            smt.Table = "Catalogo";
            smt.Into("Empresa", new TValue(pEmpresa));
            smt.Into("ID", new TValue(pId));
            smt.Into("Cuenta", new TValue(pCuenta));
            smt.Into("Nombre", new TValue("Cuenta " + pCuenta));
            smt.Into("Padres", new TValue(""));
            smt.Into("Nivel", new TValue(1));
            // Writes 13 zero balances, Saldo_00 to Saldo_12; the "00" format gives two digits.
            for (int mes = 0; mes <= 12; mes++)
                smt.Into("Saldo_" + mes.ToString("00"), new TValue(0m));
            Assert.True(smt.Execute(), smt.MSG_Error);
            t.Conexion.Close();
        }
    }
}

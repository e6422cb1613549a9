/*
 * Integration tests of TPlanilla's catalog methods. Each test clears its own rows with Ejecutar,
 * saves through TPlanilla, and checks the result through the matching TPlanilla read or list.
 * Several tests save twice with one field changed, to check that the second save replaces the
 * first rather than adding a row. Tests use company offsets from 16100, with offset 5 shared by
 * two tests that write different tables. The income-tax ranges and the liquidation table are keyed
 * by a fixed Desde value and type 16151 instead of a company.
 */
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Linq;
using WELVAVEX.AccesoTablas;
using Xunit;

namespace WELVAVEX.ControlBusiness.Tests
{
    /// <summary>Payroll catalog jobs of the payroll façade (TPlanilla); companies 16100-16199.</summary>
    public class PlanillaCatalogosTests : IClassFixture<Registro>
    {
        const int Empresa = 16100;
        readonly string _Llave;

        public PlanillaCatalogosTests(Registro pRegistro)
        {
            _Llave = pRegistro.Llave;
        }

        static void Ejecutar(string pSql, params object[] pValores)
        {
            using (SqlConnection vConexion = new SqlConnection(Registro.Cadena))
            {
                vConexion.Open();
                SqlCommand vComando = new SqlCommand(pSql, vConexion);
                for (int i = 0; i < pValores.Length; i++)
                    vComando.Parameters.AddWithValue("@p" + i, pValores[i]);
                vComando.ExecuteNonQuery();
            }
        }

        [Fact]
        public void Empresas_ModificarGuardaLosParametrosYEliminarQuitaLaEmpresa()
        {
            // Clears the company and its data-string parameters, then inserts the company under
            // the old name so Empresas_Consulta has a record to edit.
            Ejecutar("Delete From Empresas Where ID = @p0", Empresa);
            Ejecutar("Delete From GE_ParametroCadenaDatos Where Emp_Id = @p0", Empresa);
            Ejecutar("Insert Into Empresas (ID, Nombre, Cedula_Juridica) Values (@p0, 'Vieja', '3-101')", Empresa);
            TRegEmpresas vEmpresa = new TPlanilla().Empresas_Consulta(_Llave, new TRegEmpresas { ID = Empresa });
            vEmpresa.Nombre = "Nueva";

            // Saves the renamed company together with its data-string parameters in one call; the
            // next read must show the new name.
            Assert.Equal("", new TPlanilla().Empresas_Modificar(_Llave, vEmpresa, new TRegParametroCadenaDatos { Emp_Id = Empresa, Cadena_Id = 1, SAPServer = "sap", SAPPassword = "clave" }));
            Assert.Equal("Nueva", new TPlanilla().Empresas_Consulta(_Llave, new TRegEmpresas { ID = Empresa }).Nombre);

            Assert.Equal("", new TPlanilla().Empresas_Eliminar(_Llave, vEmpresa));
            // After Eliminar the lookup is expected to return null rather than an empty record.
            Assert.Null(new TPlanilla().Empresas_Consulta(_Llave, new TRegEmpresas { ID = Empresa }));
        }

        [Fact]
        public void CatalogoCentroCosto_GuardarYConsultarPorEmpresaEId()
        {
            Ejecutar("Delete From Catalogo_Centro_Costo Where Empresa = @p0", Empresa + 1);
            // The test expects the save to return the ID it was given, here "5", which
            // CentroCostos_Consulta then takes as the number 5.
            Assert.Equal("5", new TPlanilla().CatalogoCentroCosto_Guardar(_Llave, new TRegCentroCosto { Empresa = Empresa + 1, ID = "5", Centro_Costo = "10", Nombre = "Produccion",
                Padres = "", Nivel = 1, Estado = 1, Actualizacion = DateTime.Now }));

            Assert.Equal("Produccion", new TPlanilla().CentroCostos_Consulta(_Llave, Empresa + 1, 5).Nombre);
        }

        [Fact]
        public void HorarioMarcas_GuardarNumeraElHorarioYSuDetalle()
        {
            Ejecutar("Delete From PLMarca_Horario_Encabezado Where Empresa = @p0", Empresa + 2);
            TRegHorarioMarcas vHorario = new TRegHorarioMarcas { Empresa = Empresa + 2, Descripcion = "Diurno", Activo = true, UsuarioModifica = "test",
                Detalle = new List<TRegHorarioMarcasDetalle> { new TRegHorarioMarcasDetalle { Hora = "08:00", Lunes = true, Viernes = true } } };

            // This save reports success as the text "Proceso Exitoso" rather than an empty string.
            Assert.Equal("Proceso Exitoso", new TPlanilla().HorarioMarcas_Guardar(_Llave, vHorario));

            // The list call with true must return exactly this one schedule for the company. Its
            // HorarioID, set by the save, is then the key for reading the detail lines.
            TRegHorarioMarcas vLeido = Assert.Single(new TPlanilla().HorarioMarcas_Listar(_Llave, Empresa + 2, true));
            Assert.Equal("Diurno", vLeido.Descripcion);
            Assert.Equal("08:00", Assert.Single(new TPlanilla().HorarioMarcasDeta_Listar(_Llave, Empresa + 2, vLeido.HorarioID)).Hora);
        }

        [Fact]
        public void HorarioMarcasParametro_GuardarReemplazaLosParametrosDeLaEmpresa()
        {
            Ejecutar("Delete From PLMarca_Parametro Where Empresa = @p0", Empresa + 3);
            List<TRegHorarioMarcasParametro> vParametros = new List<TRegHorarioMarcasParametro> {
                new TRegHorarioMarcasParametro { Empresa = Empresa + 3, ParametroNombre = "Tolerancia", ParametroValor = "10", UsuarioModifica = "test", FechaActualizacion = DateTime.Now } };
            // The list is saved twice, with the value changed from 10 to 15. A single listed row
            // holding 15 shows the second save replaced the company's parameters rather than
            // adding to them.
            Assert.Equal("Proceso Exitoso", new TPlanilla().HorarioMarcasParametro_Guardar(_Llave, Empresa + 3, vParametros));
            vParametros[0].ParametroValor = "15";
            Assert.Equal("Proceso Exitoso", new TPlanilla().HorarioMarcasParametro_Guardar(_Llave, Empresa + 3, vParametros));

            Assert.Equal("15", Assert.Single(new TPlanilla().HorarioMarcasParametro_Listar(_Llave, Empresa + 3)).ParametroValor);
        }

        [Fact]
        public void CtasProvision_GuardarListaInsertaYLuegoModificaLaCuenta()
        {
            Ejecutar("Delete From PL_CtasProvision Where Empresa = @p0", Empresa + 4);
            TRegCtasProvision vCuenta = new TRegCtasProvision { Empresa = Empresa + 4, Area = 1, Depto = 2, Seccion = 3, Oficina = 4, Provision = 5,
                CtaContable = 100, Centro_Costo = 1, Usuario_Modifica = "test" };
            // The first save inserts account 100 for area 1, department 2, section 3, office 4,
            // provision 5. The second save, with 200, must update that row, as Consulta with the
            // same five numbers shows.
            Assert.Equal("", new TPlanilla().CtasProvision_GuardarLista(_Llave, new List<TRegCtasProvision> { vCuenta }));
            vCuenta.CtaContable = 200;
            Assert.Equal("", new TPlanilla().CtasProvision_GuardarLista(_Llave, new List<TRegCtasProvision> { vCuenta }));

            Assert.Equal(200, new TPlanilla().CtasProvision_Consulta(_Llave, Empresa + 4, 1, 2, 3, 4, 5).CtaContable);
        }

        // An office with no account saved for a provision still lists it: account -1, the provision's expense account shown.
        [Fact]
        public void CtasProvisionContables_ListaLaProvisionSinCuentaGuardada()
        {
            int vEmpresa = Empresa + 5;
            // Clears accounts, offices, provisions and catalog rows for the company, so the
            // inserts below leave exactly one office, one provision and one catalog account.
            Ejecutar("Delete From PL_CtasProvision Where Empresa = @p0", vEmpresa);
            Ejecutar("Delete From PL_Oficinas Where Empresa = @p0", vEmpresa);
            Ejecutar("Delete From PL_Provisiones Where Empresa = @p0", vEmpresa);
            Ejecutar("Delete From Catalogo Where Empresa = @p0", vEmpresa);
            Ejecutar("Insert Into Catalogo (Empresa, Cuenta, Nombre) Values (@p0, '5-01', 'Gasto vacaciones')", vEmpresa);
            Ejecutar("Insert Into PL_Oficinas (Empresa, Area, Depto, Seccion, id, Descripcion) Values (@p0, 1, 2, 3, 4, 'Oficina')", vEmpresa);
            // The provision's expense account is the catalog row's id, selected from the one
            // catalog row just inserted for the company, so no key is hard-coded.
            Ejecutar("Insert Into PL_Provisiones (id, Descripcion, Empresa, Cuenta_Gasto) Select 7, 'Vacaciones', @p0, id From Catalogo Where Empresa = @p0", vEmpresa);

            // The office key (area 1, department 2, section 3, office 4) matches the inserted
            // office, and Single requires the one provision to be listed.
            TRegCtasProvision vCuenta = Assert.Single(new TPlanilla().Listar_CtasProvisionContables(_Llave, vEmpresa, 1, 2, 3, 4));

            Assert.Equal(7, vCuenta.Provision);
            Assert.Equal(-1, vCuenta.CtaContable);
            // CtaContableStr carries the catalog account code of the provision's expense account.
            Assert.Equal("5-01", vCuenta.CtaContableStr);
        }

        [Fact]
        public void IngresosTempoDist_ListGuardarReemplazaElRepartoDelEmpleado()
        {
            Ejecutar("Delete From PL_IngresosTempoDist Where Empresa = @p0", Empresa + 5);
            TRegIngresosTempoDist vReparto = new TRegIngresosTempoDist { Empresa = Empresa + 5, Area = 1, Depto = 1, Seccion = 1, oficina = 1, Empleado = 7,
                Ingreso = 3, Tipo = "I", IndPorcMonto = "P", Porcentaje = 60, Usuario_Modifica = "test" };
            // The last four arguments name the distribution being replaced: company, employee 7,
            // income 3 and type 'I'.
            Assert.Equal("", new TPlanilla().IngresosTempoDist_ListGuardar(_Llave, new List<TRegIngresosTempoDist> { vReparto }, Empresa + 5, 7, 3, "I"));
            // Moving the row from department 1 to department 2 and saving again tests replacement.
            vReparto.Depto = 2;
            Assert.Equal("", new TPlanilla().IngresosTempoDist_ListGuardar(_Llave, new List<TRegIngresosTempoDist> { vReparto }, Empresa + 5, 7, 3, "I"));

            Assert.Equal(60m, new TPlanilla().IngresosTempoDist_Consulta(_Llave, Empresa + 5, 1, 2, 1, 1, 7, 3, "I").Porcentaje);
            // The old department-1 row is gone; the test expects a record with Porcentaje 0 for it
            // rather than null.
            Assert.Equal(0m, new TPlanilla().IngresosTempoDist_Consulta(_Llave, Empresa + 5, 1, 1, 1, 1, 7, 3, "I").Porcentaje);
        }

        [Fact]
        public void ParametrosPlanillaGral_GuardaLosDeLaEmpresaYModificaLosGenerales()
        {
            Ejecutar("Delete From PL_ParametrosPlanilla Where Empresa = @p0", Empresa + 6);
            Ejecutar("Delete From PL_ParametrosGenerales Where ID = @p0", Empresa + 6);
            // The general-parameters row must exist before the combined save, which modifies it.
            // The finally block removes it again.
            Ejecutar("Insert Into PL_ParametrosGenerales (ID, Muestra_DiasVacaciones, Tipo_Cambio, Usuario_Fecha_Actualiza) Values (@p0, 0, 0, GetDate())", Empresa + 6);
            try
            {
                // One call saves the company's payroll parameters and modifies the general ones;
                // each is then read back on its own.
                Assert.Equal("", new TPlanilla().ParametrosPlanillaGral_Guardar(_Llave, new TRegParametrosPlanilla { Empresa = Empresa + 6, CtaContable = 2101, Usuario_Modifica = "test" },
                    new TRegParametrosGenerales { ID = Empresa + 6, MontoHijo = 1500, UbicacionFotos = "fotos", Usuario_Modifica = "test" }));

                Assert.Equal(2101, new TPlanilla().ParametrosPlanilla_Consulta(_Llave, Empresa + 6).CtaContable);
                Assert.Equal(1500m, new TPlanilla().ParametrosGenerales_Consulta(_Llave, Empresa + 6).MontoHijo);
            }
            finally
            {
                Ejecutar("Delete From PL_ParametrosGenerales Where ID = @p0", Empresa + 6);
            }
        }

        [Fact]
        public void ParametrosGenerales_GuardarNumeraLaFilaQueSeLista()
        {
            // A 12-character marker, "pg" plus the first ten hex digits of a Guid, is used to find
            // the new row, since the test expects "0" from the save rather than the new ID.
            string vMarca = "pg" + Guid.NewGuid().ToString("N").Substring(0, 10);
            Assert.Equal("0", new TPlanilla().ParametrosGenerales_Guardar(_Llave, new TRegParametrosGenerales { UbicacionFotos = vMarca, Usuario_Modifica = "test" }));
            int vId;
            using (SqlConnection vConexion = new SqlConnection(Registro.Cadena))
            {
                vConexion.Open();
                SqlCommand vComando = new SqlCommand("Select ID From PL_ParametrosGenerales Where UbicacionFotos = @p0", vConexion);
                vComando.Parameters.AddWithValue("@p0", vMarca);
                vId = Convert.ToInt32(vComando.ExecuteScalar());
            }
            Assert.Equal(vMarca, new TPlanilla().ParametrosGenerales_Consulta(_Llave, vId).UbicacionFotos);
            // Eliminar is expected to return an empty string for the ID just found.
            Assert.Equal("", new TPlanilla().ParametrosGenerales_Eliminar(_Llave, vId));
        }

        [Fact]
        public void RangosRentaYTablaLiquidacion_LoGuardadoSeListaYSeElimina()
        {
            // The range is identified by its Desde value, 16150001; a row left by an earlier run
            // is deleted first.
            decimal vDesde = 16150001m;
            Ejecutar("Delete From Pl_RangosRenta Where Desde = @p0", vDesde);
            // The save's result is not checked. The list must then contain the row with a positive
            // Consecutivo, and after Eliminar by Desde it must not.
            new TPlanilla().RangosRenta_Guardar(_Llave, new TRegRangosRenta { Desde = vDesde, Hasta = vDesde + 1000, Porcentaje = 10, Base = 0, Exceso = vDesde, Usuario_Modifica = "test" });
            Assert.Contains(new TPlanilla().RangosRenta_Listar(_Llave, new ParamFilter()), r => r.Desde == vDesde && r.Consecutivo > 0);
            Assert.Equal("", new TPlanilla().RangosRenta_Eliminar(_Llave, vDesde));
            Assert.DoesNotContain(new TPlanilla().RangosRenta_Listar(_Llave, new ParamFilter()), r => r.Desde == vDesde);

            Ejecutar("Delete From PL_TablaLiquidacion Where Tipo = 16151");
            // Type 16151 is filtered through ParamFilter.TipoDoc. Single requires exactly one
            // range of that type, and its id then drives Eliminar.
            new TPlanilla().TablaLiquidacion_Guardar(_Llave, new TRegTablaLiquidacion { Tipo = 16151, Desde = 0, Hasta = 365, Valor = 20, BasePromedioDias = 6, Usuario_Modifica = "test" });
            TRegTablaLiquidacion vRango = new TPlanilla().TablaLiquidacion_Listar(_Llave, new ParamFilter { TipoDoc = 16151 }).Single();
            Assert.Equal("", new TPlanilla().TablaLiquidacion_Eliminar(_Llave, vRango.id));
            Assert.DoesNotContain(new TPlanilla().TablaLiquidacion_Listar(_Llave, new ParamFilter { TipoDoc = 16151 }), r => r.Tipo == 16151);
        }

        [Fact]
        public void EmpleadoImagen_GuardarYConsultarLaImagenDelEmpleado()
        {
            Ejecutar("Delete From PL_Empleado_Imagen Where Empresa = @p0", Empresa + 7);
            // The save returns a consecutive as text, used below to build the expected stored
            // name.
            string vConsecutivo = new TPlanilla().EmpleadoImagen_Guardar(_Llave, new TRegEmpleadoImagen { Empresa = Empresa + 7, Empleado = 7, Nombre = "foto7.jpg" });

            TRegEmpleadoImagen vLeida = new TPlanilla().EmpleadoImagen_Consulta(_Llave, Empresa + 7, 7);
            // The stored name replaces foto7.jpg with employee--company--consecutive and keeps the
            // .jpg extension; for consecutive "1" that is "7--16107--1.jpg".
            Assert.Equal("7--" + (Empresa + 7) + "--" + vConsecutivo + ".jpg", vLeida.Nombre);
        }
    }
}

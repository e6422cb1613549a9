/*
 * Exercises the payroll façade TPlanilla against a live SQL Server database for corporations,
 * countries, area links, employees, offices, cost distributions, employee locations, the org chart
 * and salary lookups. Each test first clears and seeds the rows it depends on through Escalar,
 * which opens its own connection from Registro.Cadena. It then calls a façade method with the
 * session key from the shared Registro fixture and checks the return value or the rows read back.
 * Estructura builds an area, department, section and office tree, and Empleado writes one employee
 * row; several tests build on these. Each test adds its own offset to Empresa, so runs work on
 * separate companies and don't read each other's rows.
 */
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Linq;
using WELVAVEX.AccesoDatos;
using WELVAVEX.AccesoTablas;
using Xunit;

namespace WELVAVEX.ControlBusiness.Tests
{
    /// <summary>Employee and organisation jobs of the payroll façade (TPlanilla); companies 15000-15099.</summary>
    public class PlanillaEmpleadosTests : IClassFixture<Registro>
    {
        /// <summary>
        /// Tests add 0 to 9 to this base, so each test owns a different company number.
        /// </summary>
        const int Empresa = 15000;
        // Areas are numbered across companies: this class uses the same numbers as its companies.
        const int Area = 15000;
        /// <summary>
        /// Key of the session opened by the Registro fixture; every façade call here except the
        /// login test passes it as the first argument.
        /// </summary>
        readonly string _Llave;

        /// <summary>
        /// Through IClassFixture, xUnit builds one Registro for the whole class and hands that same
        /// instance to each test's constructor.
        /// </summary>
        public PlanillaEmpleadosTests(Registro pRegistro)
        {
            _Llave = pRegistro.Llave;
        }

        static object Escalar(string pSql, params object[] pValores)
        {
            using (SqlConnection vConexion = new SqlConnection(Registro.Cadena))
            {
                vConexion.Open();
                SqlCommand vComando = new SqlCommand(pSql, vConexion);
                for (int i = 0; i < pValores.Length; i++)
                    vComando.Parameters.AddWithValue("@p" + i, pValores[i]);
                return vComando.ExecuteScalar();
            }
        }

        /// <summary>A company's structure, every column filled as the program saves it: area, department 1,
        /// section 1 and offices 1 and 2 (3 places each).</summary>
        static void Estructura(int pEmpresa, int pArea)
        {
            // Deletes go from offices up to the area, the reverse of the inserts below, so a rerun
            // rebuilds the same rows from nothing.
            Escalar("Delete From PL_Oficinas Where Empresa = @p0", pEmpresa);
            Escalar("Delete From PL_Secciones Where Empresa = @p0", pEmpresa);
            Escalar("Delete From PL_Departamentos Where Empresa = @p0", pEmpresa);
            // Also drops any other company's link to this area, so afterwards the area belongs
            // only to pEmpresa.
            Escalar("Delete From PL_Area_Empresa Where Empresa = @p0 Or Area = @p1", pEmpresa, pArea);
            Escalar("Delete From PL_Areas Where Id = @p0", pArea);
            Escalar("Insert Into PL_Areas (Id, Descripcion, Usuario_Modifica, Usuario_Fecha_Actualiza) Values (@p0, 'Operaciones', 'test', @p1)", pArea, DateTime.Now);
            Escalar("Insert Into PL_Area_Empresa (Empresa, Area) Values (@p0, @p1)", pEmpresa, pArea);
            Escalar("Insert Into PL_Departamentos (Empresa, Area, Id, Descripcion, Usuario_Modifica, Usuario_Fecha_Actualiza) Values (@p0, @p1, 1, 'Bodega', 'test', @p2)", pEmpresa, pArea, DateTime.Now);
            Escalar("Insert Into PL_Secciones (Empresa, Area, Depto, id, Descripcion, Usuario_Modifica, Usuario_Fecha_Actualiza) Values (@p0, @p1, 1, 1, 'Despacho', 'test', @p2)", pEmpresa, pArea, DateTime.Now);
            // Each string supplies an office id and its description, spliced into the values list;
            // both offices get cost centre 0 and 3 places.
            foreach (string vOficina in new[] { "1, 'Turno A'", "2, 'Turno B'" })
                Escalar("Insert Into PL_Oficinas (Empresa, Area, Depto, Seccion, id, Descripcion, Centro_Costo, Cantidad_Plazas, Usuario_Modifica, Usuario_Fecha_Actualiza, Control_Marcas, Centro_Costo2, Centro_Costo3, Centro_Costo4, Centro_Costo5) " +
                    "Values (@p0, @p1, 1, 1, " + vOficina + ", 0, 3, 'test', @p2, 0, 0, 0, 0, 0)", pEmpresa, pArea, DateTime.Now);
        }

        /// <summary>
        /// Replaces one employee row, always placed in the constant Area, department 1, section 1,
        /// whatever company is passed.
        /// </summary>
        static void Empleado(int pEmpresa, int pEmpleado, string pEstado, int pOficina)
        {
            Escalar("Delete From PL_Empleados Where Empresa = @p0 And Empleado = @p1", pEmpresa, pEmpleado);
            Escalar("Insert Into PL_Empleados (Empresa, Empleado, Nombre, Estado, Categoria, Area, Depto, Seccion, Oficina) Values (@p0, @p1, 'Ana', @p2, 1, @p3, 1, 1, @p4)",
                pEmpresa, pEmpleado, pEstado, Area, pOficina);
        }

        [Fact]
        public void Corporacion_GuardaModificaYElimina()
        {
            // A random 8-character suffix from a GUID keeps this run's name unique, so listing by
            // name finds only this corporation.
            string vNombre = "Corporación " + Guid.NewGuid().ToString("N").Substring(0, 8);
            // The save methods return the empty string on success, which is what each of these
            // asserts expects.
            Assert.Equal("", new TPlanilla().Corporacion_Guardar(_Llave, new TRegCorporacion { Corporacion_Nombre = vNombre, Corporacion_CedulaJuridica = "3-101-15000" }));

            TRegCorporacion vCorporacion = Assert.Single(new TPlanilla().Corporacion_Listar(_Llave, new TRegCorporacion { Corporacion_Nombre = vNombre }));
            Assert.Equal("3-101-15000", vCorporacion.Corporacion_CedulaJuridica);

            vCorporacion.Corporacion_Telefono = "2222-1500";
            Assert.Equal("", new TPlanilla().Corporacion_Modificar(_Llave, vCorporacion));
            // Reads the record back by the Id that Listar returned, to show the modified phone was
            // stored.
            Assert.Equal("2222-1500", new TPlanilla().Corporacion_Consulta(_Llave, new TRegCorporacion { Corporacion_Id = vCorporacion.Corporacion_Id }).Corporacion_Telefono);

            Assert.Equal("", new TPlanilla().Corporacion_Eliminar(_Llave, vCorporacion));
            Assert.Empty(new TPlanilla().Corporacion_Listar(_Llave, new TRegCorporacion { Corporacion_Nombre = vNombre }));
        }

        [Fact]
        public void Pais_GuardaConsultaModificaYElimina()
        {
            // Deletes any P15 left by an earlier run; its result is not checked, because there may
            // be nothing to delete.
            new TPlanilla().Pais_Eliminar(_Llave, "P15");
            Assert.Equal("", new TPlanilla().Pais_Guardar(_Llave, new TRegPais { codigo = "P15", Nombre = "Pais quince", Usuario_Modifica = "test" }));
            Assert.Equal("Pais quince", new TPlanilla().Pais_Consulta(_Llave, "P15").Nombre);

            Assert.Equal("", new TPlanilla().Pais_Modificar(_Llave, new TRegPais { codigo = "P15", Nombre = "Pais XV", Usuario_Modifica = "test" }));
            // Listing by the new description finds exactly one country, and it is P15.
            Assert.Equal("P15", Assert.Single(new TPlanilla().Pais_Listar(_Llave, new ParamFilter { Descripcion = "Pais XV" })).codigo);

            Assert.Equal("", new TPlanilla().Pais_Eliminar(_Llave, "P15"));
            // After the delete, Consulta still returns a record, with an empty or null Nombre, so
            // the test can read the property.
            Assert.True(string.IsNullOrEmpty(new TPlanilla().Pais_Consulta(_Llave, "P15").Nombre));
        }

        [Fact]
        public void AreaEmpresa_Guardar_AgregaYQuitaEmpresasDelArea()
        {
            // Estructura links company 15001 to area 15001; the Delete then clears any links of
            // companies 15002 and 15003.
            Estructura(Empresa + 1, Area + 1);
            Escalar("Delete From PL_Area_Empresa Where Empresa In (@p0, @p1)", Empresa + 2, Empresa + 3);
            List<TRegAreaEmpresa> vEmpresas = new List<TRegAreaEmpresa>
            {
                new TRegAreaEmpresa { Area = Area + 1, Empresa = Empresa + 2 },
                new TRegAreaEmpresa { Area = Area + 1, Empresa = Empresa + 3 }
            };

            // The list names only companies 15002 and 15003 for area 15001.
            Assert.Equal("", new TPlanilla().AreaEmpresa_Guardar(_Llave, vEmpresas));

            // Only 15002 and 15003 remain, so the link to 15001 made by Estructura is gone:
            // Guardar replaces the area's companies rather than adding to them.
            Assert.Equal(new[] { Empresa + 2, Empresa + 3 },
                new TPlanilla().Areas_ListarEmpresa(_Llave, new ParamFilter { Area = Area + 1 }).Select(a => a.Empresa).OrderBy(e => e));
            // Listing by company 15003 gives its one area, with the description saved in PL_Areas.
            Assert.Equal("Operaciones", Assert.Single(new TPlanilla().Areas_ListarEmpresa(_Llave, new ParamFilter { Empresa = Empresa + 3 })).Descripcion);
        }

        [Fact]
        public void Empleados_CambiarEstadoYCategoria()
        {
            // Employee 1 of company 15000 starts active ("A") in office 1.
            Empleado(Empresa, 1, "A", 1);

            // These two change methods return "1" here, not the empty string that the save methods
            // return.
            Assert.Equal("1", new TPlanilla().Empleados_CambiarEstado(_Llave, new TRegEmpleado { Empresa = Empresa, Empleado = 1, Estado = "I", Usuario_Modifica = "test" }));
            Assert.Equal("1", new TPlanilla().Empleados_CambiarCategoria(_Llave, new TRegEmpleado { Empresa = Empresa, Empleado = 1, Categoria = 4, Usuario_Modifica = "test" }));

            // State and category are read straight from the table, not through the façade.
            Assert.Equal("I", Convert.ToString(Escalar("Select Estado From PL_Empleados Where Empresa = @p0 And Empleado = 1", Empresa)));
            Assert.Equal(4, Convert.ToInt32(Escalar("Select Categoria From PL_Empleados Where Empresa = @p0 And Empleado = 1", Empresa)));
        }

        [Fact]
        public void LoginEmpleado_ConLaCuentaFijaSinAjuste_NoAbreSesion()
        {
            // Login passes account, password and an empty third argument. The outcome checked is
            // an empty Llave and a name other than "Administrador", which means no session was
            // opened.
            TRegEmpleado vSesion = new TPlanilla().Login_ConsultaEmpleadoConexion("AdminMarcas", "<ADMIN_PASSWORD>", "");
            Assert.Equal("", vSesion.Llave);
            Assert.NotEqual("Administrador", vSesion.Nombre);
        }

        [Fact]
        public void Oficinas_PlazasDisponibles_DescuentaLosEmpleadosActivos()
        {
            // Company 15004 gets offices 1 and 2 with 3 places each.
            Estructura(Empresa + 4, Area + 4);
            Escalar("Delete From PL_Empleados Where Empresa = @p0", Empresa + 4);
            // Office 1 holds active employee 1 and inactive employee 2; office 2 holds active
            // employee 3.
            Escalar("Insert Into PL_Empleados (Empresa, Empleado, Estado, Area, Depto, Seccion, Oficina) Values (@p0, 1, 'A', @p1, 1, 1, 1), (@p0, 2, 'I', @p1, 1, 1, 1), (@p0, 3, 'A', @p1, 1, 1, 2)",
                Empresa + 4, Area + 4);

            // The arguments are company 15004, area 15004, then department, section and office 1.
            // Office 1's 3 places minus its 1 active employee gives 2; the inactive employee and
            // office 2's employee are not subtracted.
            Assert.Equal(2, new TPlanilla().Oficinas_PlzasDisponibles(_Llave, Empresa + 4, Area + 4, 1, 1, 1));
        }

        [Fact]
        public void EmpleadosDistribucion_GuardaElimina_ReemplazaLaDistribucion()
        {
            // Seeds one 100 % row in office 9, which the save must remove.
            Escalar("Delete From PL_Empleados_Distribucion Where Empresa = @p0", Empresa + 5);
            Escalar("Insert Into PL_Empleados_Distribucion (Empresa, Empleado, Area, Depto, Seccion, Oficina, Porcentaje) Values (@p0, 1, @p1, 1, 1, 9, 100)", Empresa + 5, Area);
            List<TRegEmpleadosDistribucion> vDistribucion = new List<TRegEmpleadosDistribucion>
            {
                new TRegEmpleadosDistribucion { Area = Area, Depto = 1, Seccion = 1, Oficina = 1, Porcentaje = 60 },
                new TRegEmpleadosDistribucion { Area = Area, Depto = 1, Seccion = 1, Oficina = 2, Porcentaje = 40 }
            };

            // Employee 1 of company 15005 is saved with offices 1 and 2 at 60 % and 40 %.
            Assert.Equal("", new TPlanilla().EmpleadosDistribucion_GuardaElimina(_Llave, Empresa + 5, 1, "test", vDistribucion));

            List<TRegEmpleadosDistribucion> vGuardada = new TPlanilla().EmpleadosDistribucion_Listar(_Llave, new ParamFilter { Empresa = Empresa + 5, Empleado = 1 });
            // Office 9 is gone, so the save replaced the employee's distribution; 60 + 40 gives
            // the 100 checked next.
            Assert.Equal(new[] { 1, 2 }, vGuardada.Select(d => d.Oficina).OrderBy(o => o));
            Assert.Equal(100m, vGuardada.Sum(d => d.Porcentaje));
        }

        [Fact]
        public void EmpleadosUbicacion_GuardaElimina_ReemplazaLasOficinasDelEmpleado()
        {
            // Company 15006 gets offices "Turno A" (1) and "Turno B" (2); the employee starts
            // placed in office 1, written by 'antes'.
            Estructura(Empresa + 6, Area + 6);
            Escalar("Delete From PL_Empleados_Ubicacion Where Empresa = @p0", Empresa + 6);
            Escalar("Insert Into PL_Empleados_Ubicacion (Empresa, Empleado, Area, Depto, Seccion, Oficina, Usuario_Modifica, Usuario_Fecha_Actualiza) Values (@p0, 1, @p1, 1, 1, 1, 'antes', @p2)", Empresa + 6, Area + 6, DateTime.Now);
            List<TRegEmpleadosUbicacion> vUbicacion = new List<TRegEmpleadosUbicacion>
            {
                new TRegEmpleadosUbicacion { Area = Area + 6, Depto = 1, Seccion = 1, Oficina = 2 }
            };

            // The new location list holds only office 2.
            Assert.Equal("", new TPlanilla().EmpleadosUbicacion_GuardaElimina(_Llave, Empresa + 6, 1, "test", vUbicacion));

            // Every office of the company is listed; Disponible marks the ones the employee is placed in.
            List<TRegEmpleadosUbicacion> vOficinas = new TPlanilla().EmpleadosUbicacion_ListarAsociado(_Llave, new ParamFilter { Empresa = Empresa + 6, Empleado = 1 });
            Assert.Equal(new[] { 1, 2 }, vOficinas.Select(o => o.Oficina).OrderBy(o => o));
            // Exactly one office is marked, office 2 ("Turno B"). Its user is "test", not 'antes',
            // so the save rewrote the location rather than keeping the seeded row.
            TRegEmpleadosUbicacion vOficina = Assert.Single(vOficinas.Where(o => o.Disponible));
            Assert.Equal("Turno B", vOficina.OficinaD);
            Assert.Equal("test", vOficina.Usuario_Modifica);
        }

        [Fact]
        public void Organigrama_Listar_ArmaElArbolDeLaEmpresa()
        {
            Estructura(Empresa + 7, Area + 7);
            // The company's own row supplies the name at the root of the tree.
            Escalar("Delete From Empresas Where ID = @p0", Empresa + 7);
            Escalar("Insert Into Empresas (ID, Nombre) Values (@p0, 'Empresa organigrama')", Empresa + 7);

            List<TRegOrganigrama> vArbol = new TPlanilla().Organigrama_Listar(_Llave, Empresa + 7);

            // Nodes come parent first: company, area, department, section, then both offices in id
            // order.
            Assert.Equal(new[] { "Empresa organigrama", "Operaciones", "Bodega", "Despacho", "Turno A", "Turno B" }, vArbol.Select(n => n.Nombre));
            // Index 3 is section "Despacho" and index 5 is office "Turno B", so offices hang under
            // their section.
            Assert.Equal(vArbol[3].ID, vArbol[5].PadreID);
        }

        [Fact]
        public void Promedio50SemanasYSalario_PromedianLosIngresosDeLasPlanillasYDanElSalarioBase()
        {
            int vEmpresa = Empresa + 8;
            // Clears the salary history of company 15008 so only the rows inserted below count.
            Escalar("Delete From PL_SalarioHisto Where empresa = @p0", vEmpresa);
            Empleado(vEmpresa, 1, "A", 1);
            // SalarioBase is set to 700000 for the "SB" lookup at the end.
            Escalar("Update PL_Empleados Set SalarioBase = 700000 Where Empresa = @p0 And Empleado = 1", vEmpresa);
            // Two payrolls inside the 50 weeks up to 2024-06-30; a deduction and a payroll of the year before don't count.
            Escalar("Insert Into PL_SalarioHisto (empresa, empleado, TipoPlanilla, NumNomina, IngresoDeduccion, Tipo, Monto, Hasta) Values "
                + "(@p0, 1, 1, 1, 1, 'I', 99999, '20230615'), (@p0, 1, 1, 2, 1, 'I', 200000, '20240115'), (@p0, 1, 1, 3, 1, 'I', 150000, '20240615'), (@p0, 1, 1, 3, 2, 'D', 50000, '20240615')", vEmpresa);
            // One façade instance serves both calls.
            TPlanilla vPlanilla = new TPlanilla();

            // 350000 over 350 days, for 7 days.
            Assert.Equal(7000m, vPlanilla.ObtenerPromedio50Semanas(_Llave, vEmpresa, 1, 7, new DateTime(2024, 6, 30), false, 0, 1).MontoPromedio50Sem);
            // With "SB", the lookup returns the employee's SalarioBase.
            Assert.Equal(700000m, vPlanilla.Empleado_Consultar_Salario(_Llave, vEmpresa, 1, "SB"));
        }

        [Fact]
        public void ConsultarBono14_SumaLosIngresosDeJulioAJunio_YCierraLaConexion()
        {
            int vEmpresa = Empresa + 9;
            Escalar("Delete From PL_LibroSalarios Where Empresa = @p0", vEmpresa);
            Empleado(vEmpresa, 1, "A", 1);
            // Only July 2023 (1000) and June 2024 (2000) fall between July and June, adding to the
            // 3000 checked below; June 2023 and July 2024 are outside.
            Escalar("Insert Into PL_LibroSalarios (Empresa, Empleado, Ano, Mes, Ingresos) Values (@p0, 1, 2023, 6, 100), (@p0, 1, 2023, 7, 1000), (@p0, 1, 2024, 6, 2000), (@p0, 1, 2024, 7, 5000)", vEmpresa);
            // The test builds its own data access object so it can read its Open flag after the
            // façade call.
            Acceso_MSSQLServer vAcceso = new Acceso_MSSQLServer(Registro.Cadena, TipoBaseDatos.MSSQL);

            // Bono14 returns the total as text, so it is parsed before it is compared.
            Assert.Equal(3000m, decimal.Parse(new TPlanilla(vAcceso).Empleados_ConsultarBono14(_Llave, vEmpresa, 1, 2023, 2024)));
            // The lookup ran on the façade's transaction, which the close then ended.
            Assert.False(vAcceso.Open);
        }
    }
}

/*
 * Tests the HR façade TRH, plus one TPlanilla listing, on annulling incapacities in two modes,
 * applying vacations, generating batch raises and the receivable-type and document catalogs,
 * against the live database named by Registro.Cadena. Scenarios that list or scan employees use a
 * company of their own between 16300 and 16304, so other tests' rows stay out of their results.
 * Employees come from EmpleadoActivo, which fills every column named in Ceros and Fechas, or from
 * short raw inserts; Escalar both seeds rows and reads results back.
 */
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using WELVAVEX.AccesoTablas;
using Xunit;

namespace WELVAVEX.ControlBusiness.Tests
{
    /// <summary>Jobs of the HR façade (TRH) on annulling sick leaves, vacations applied by filter, batch raises and the document and receivable-type catalogs (companies 16300-16399).</summary>
    public class RHMasTests : IClassFixture<Registro>
    {
        const int Empresa = 16300;
        readonly string _Llave;
        // Each run works with an employee of its own, so rows of earlier runs don't overlap.
        readonly int _Empleado = (int)(DateTime.Now.Ticks % 1000000) + 1;

        public RHMasTests(Registro pRegistro)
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

        // The number, flag and date columns the employee listings of Planillas read without a null check.
        const string Ceros = "Area, Depto, Seccion, Oficina, TipoPlanilla, TipoPoliza, Puesto, Categoria, TipoSeguro, TipoJornada, Est_Civil, Cant_hijos, SalHora, SalDia, TipoSangre, IndAdelPorc, MontoAdelPorc, TipoCtaBanco, Marca_Tarjeta, Asociado, Cotiza_caja, IndPensionado, TipoPago, Lista_Negra, TipoCedula, Preliquidado, Prestamo_Pendiente, MontoMensualPC, Ahorro_escolar, ReportarA, ApruebaAcciones, CambiaPassword, Usuario_Bloqueado, AportaMagisterio, TipoSalario, ReportarARelojMarcador, Magisterio_Reparto, Adelanto_Cesantia, Moneda_Salario, Salario_Base_Extranjera, Acumula_Vacaciones, Acumula_Antiguedad, Antiguedad_Reconocida, ReportaAJefe";
        /// <summary>
        /// Each listed date column is filled with 6 January 2020.
        /// </summary>
        const string Fechas = "Fec_ingreso, Fec_nacimiento, Fec_IniCesantia, Usuario_Fecha_Actualiza, Fecha_Antiguedad";

        /// <summary>
        /// Builds one insert: the fixed columns, then each name in Ceros with the literal 0 and
        /// each in Fechas with '20200106'; the values are counted by splitting the same lists on
        /// commas, so a name added to either list gets its value too. Fechas has five names, so
        /// five date literals follow.
        /// </summary>
        static void EmpleadoActivo(int pEmpresa, int pEmpleado, decimal pSalario, decimal pDiasVac)
        {
            Escalar("Insert Into PL_Empleados (Empresa, Empleado, Nombre, Apellido1, Apellido2, Cedula, Estado, SalarioBase, DiasVac, " + Ceros + ", " + Fechas + ") Values (@p0, @p1, 'Ana', 'Mora', 'Solís', '1-0101-0101', 'A', @p2, @p3, "
                + string.Join(", ", Array.ConvertAll(Ceros.Split(','), c => "0")) + ", " + string.Join(", ", Array.ConvertAll(Fechas.Split(','), c => "'20200106'")) + ")", pEmpresa, pEmpleado, pSalario, pDiasVac);
        }

        [Fact]
        public void AnularIncapacidadPeriodica_AnulaEncabezadoYLineasYBorraSoloLasIncapacidadesDeEsasLineas()
        {
            // A one-day incapacity header saved with the plain Guardar, then one line for it.
            var encabezado = new TRegAccionPeriodicoEncabezado { Empresa = Empresa, Empleado = _Empleado, TipoAccion = "IN", Tipo = "1", Estado = "A", Desde = new DateTime(2024, 8, 5), Hasta = new DateTime(2024, 8, 5), DiasAAplicar = 1, Usuario_Modifica = "test" };
            Assert.Equal("", new TRH().AccionPeriodicoEncabezado_Guardar(_Llave, encabezado));
            var linea = new TRegAccionPeriodicoDetalle { Empresa = Empresa, Empleado = _Empleado, Numero = encabezado.Numero, Estado = "A", Desde = encabezado.Desde, Hasta = encabezado.Hasta };
            Assert.Equal("", new TRH().AccionPeriodicoDetalle_Guardar(_Llave, linea));
            // Both numbers are written back by the save calls.
            int numero = encabezado.Numero, idDetalle = linea.IdDetalle;
            // Incapacity 1 points at this line's IdDetalle and incapacity 2 at an id 100000
            // higher, not this line's; before annulling, their numbers sum to 3.
            Escalar("Insert Into RH_Incapacidad (Empresa, Empleado, Numero, Estado, IdDetalleAP) Values (@p0, @p1, 1, 'A', @p2), (@p0, @p1, 2, 'A', @p3)", Empresa, _Empleado, idDetalle, idDetalle + 100000);

            // Mode P; mode V is tested below with rows in other tables.
            Assert.Equal("", new TRH().Incapacidad_Anular(_Llave, Empresa, _Empleado, numero, "P", "test"));

            Assert.Equal("N", new TRH().AccionPeriodicoEncabezado_Consulta(_Llave, Empresa, _Empleado, numero).Estado);
            Assert.Equal("N", Escalar("Select Estado From RH_AccionPeriodicoDetalle Where Empresa = @p0 And IdDetalle = @p1", Empresa, idDetalle));
            // A sum of 2 means incapacity 1 was deleted and incapacity 2, tied to another line,
            // was kept.
            Assert.Equal(2, Convert.ToInt32(Escalar("Select Sum(Numero) From RH_Incapacidad Where Empresa = @p0 And Empleado = @p1", Empresa, _Empleado)));
        }

        [Fact]
        public void EmpleadosValidaCese_ListaLosActivosSinCeseDeLaEmpresa()
        {
            // Employee _Empleado + 1 gets an active CE action, so only _Empleado is expected in
            // the listing.
            const int EmpresaCese = 16304;
            EmpleadoActivo(EmpresaCese, _Empleado, 500000, 0);
            EmpleadoActivo(EmpresaCese, _Empleado + 1, 500000, 0);
            Escalar("Insert Into RH_AccionPersonal (Empresa, Empleado, Numero, Tipo, Estado) Values (@p0, @p1, 1, 'CE', 'A')", EmpresaCese, _Empleado + 1);

            List<TRegEmpleado> vLista = new TPlanilla().Empleados_ListarValidaCese(_Llave, new ParamFilter { Empresa = EmpresaCese });

            Assert.Equal(_Empleado, Assert.Single(vLista).Empleado);
        }

        [Fact]
        public void AnularIncapacidadVersionV_AnulaLaIncapacidadYSuAccionYDesmarcaAlEmpleado()
        {
            // Mode V works on RH_Incapacidad and RH_AccionPersonal rows numbered 7 and an employee
            // marked M.
            Escalar("Insert Into PL_Empleados (Empresa, Empleado, Estado, Incapacitado) Values (@p0, @p1, 'A', 'M')", Empresa, _Empleado);
            Escalar("Insert Into RH_AccionPersonal (Empresa, Empleado, Numero, Tipo, Estado) Values (@p0, @p1, 7, 'IN', 'A')", Empresa, _Empleado);
            Escalar("Insert Into RH_Incapacidad (Empresa, Empleado, Numero, Estado) Values (@p0, @p1, 7, 'A')", Empresa, _Empleado);

            Assert.Equal("", new TRH().Incapacidad_Anular(_Llave, Empresa, _Empleado, 7, "V", "test"));

            // Expected: incapacity and action annulled to N and the employee's flag set to X, read
            // into one string.
            Assert.Equal("N N X", Escalar("Select Estado From RH_Incapacidad Where Empresa = @p0 And Empleado = @p1", Empresa, _Empleado) + " "
                + Escalar("Select Estado From RH_AccionPersonal Where Empresa = @p0 And Empleado = @p1", Empresa, _Empleado) + " "
                + Escalar("Select Incapacitado From PL_Empleados Where Empresa = @p0 And Empleado = @p1", Empresa, _Empleado));
        }

        [Fact]
        public void AplicarVacaciones_PorEmpleadoCreaLaAccionVAConSusLineasYRebajaElSaldo()
        {
            const int EmpresaVacaciones = 16301;
            // Salary 600000 with a balance of 12 vacation days.
            EmpleadoActivo(EmpresaVacaciones, _Empleado, 600000, 12);
            // TipoAccion is left unset; the VA row found below shows the call saves it with that
            // type.
            var encabezado = new TRegAccionPeriodicoEncabezado { Empresa = EmpresaVacaciones, Empleado = _Empleado, Desde = new DateTime(2024, 9, 2), Hasta = new DateTime(2024, 9, 4), DiasAAplicar = 3, Comentario = "Vacaciones", Usuario_Modifica = "test" };
            var lineas = new List<TRegAccionPeriodicoDetalle> { new TRegAccionPeriodicoDetalle { Estado = "A", Desde = encabezado.Desde, Hasta = encabezado.Hasta, DiasAAplicar = 3 } };

            // Mode E for one employee, with the five numeric arguments at 0.
            Assert.Equal("", new TRH().AccionPeriodicoEncabezado_AplicarVacaciones(_Llave, "E", 0, 0, 0, 0, 0, encabezado, lineas));

            Assert.Equal(9m, Convert.ToDecimal(Escalar("Select DiasVac From PL_Empleados Where Empresa = @p0 And Empleado = @p1", EmpresaVacaciones, _Empleado)));
            // The balance 12 − 3 = 9 is expected on the employee and as CantPendienteVac on the
            // new header, which is how the header is found.
            int numero = Convert.ToInt32(Escalar("Select Numero From RH_AccionPeriodicoEncabezado Where Empresa = @p0 And Empleado = @p1 And TipoAccion = 'VA' And CantPendienteVac = 9", EmpresaVacaciones, _Empleado));
            // One line given, one line expected saved.
            Assert.Equal(1, Convert.ToInt32(Escalar("Select Count(*) From RH_AccionPeriodicoDetalle Where Empresa = @p0 And Empleado = @p1 And Numero = @p2", EmpresaVacaciones, _Empleado, numero)));
        }

        [Fact]
        public void CargaAumentoExcel_GenerarDetalle_SugiereElPorcentajeSoloAEmpleadosActivosSinAccionDelTipo()
        {
            const int EmpresaAumento = 16302;
            // Salaries 800000 and 900000; the second employee already has an active AU action and
            // is expected to be left out.
            EmpleadoActivo(EmpresaAumento, _Empleado, 800000, 0);
            EmpleadoActivo(EmpresaAumento, _Empleado + 1, 900000, 0);
            Escalar("Insert Into RH_AccionPersonal (Empresa, Empleado, Numero, Tipo, Estado) Values (@p0, @p1, 1, 'AU', 'A')", EmpresaAumento, _Empleado + 1);

            // 10 percent: 800000 × 0.10 = 80000 suggested for the first employee.
            var detalle = new TRH().CargaAumentoExcel_GenerarDetalle(_Llave, EmpresaAumento, "P", 0, 10, "Aumento anual", "AU", "test");

            Assert.Null(detalle.Find(d => d.Empleado == _Empleado + 1));
            var linea = detalle.Find(d => d.Empleado == _Empleado);
            // If the employee is missing, the first entry's MsgError is shown as the reason.
            Assert.True(linea != null, detalle[0].MsgError);
            // Nombre joins the first name and both surnames.
            Assert.Equal("Ana Mora Solís 80000", linea.Nombre + " " + linea.MontoAplicaSug.ToString("0"));
            // The suggestion is also stored in the detail table under the Id the call put on the
            // line.
            Assert.Equal(80000m, Convert.ToDecimal(Escalar("Select MontoAplicaSug From RH_CargaAumento_Excel_Detalle Where Empresa = @p0 And Id = @p1 And Empleado = @p2", EmpresaAumento, linea.Id, _Empleado)));
        }

        [Fact]
        public void CatalogosDeCxCYDocumentos_GuardarYConsultar_ElDocumentoSeLeePorSuNombre()
        {
            const int EmpresaCatalogos = 16303;
            // Both catalogs are cleared for this company so the saves insert fresh rows.
            Escalar("Delete From USP_Cnf_TipoCXC Where Empresa = @p0; Delete From USP_Cnf_TipoDocumento Where Empresa = @p0", EmpresaCatalogos);
            Assert.Equal("", new TRH().TipoCxC_Guardar(_Llave, new TRegTipoCxC { Empresa = EmpresaCatalogos, id = 3, Nombre = "Préstamo", Usuario_Modifica = "test" }));
            Assert.Equal("", new TRH().TipoDocumentos_Guardar(_Llave, new TRegTipoDocumentos { Empresa = EmpresaCatalogos, Id = 4, Descripcion = "Título", Usuario_Modifica = "test" }));
            // Two documents share type 4 and differ only by Nombre.
            foreach (string nombre in new[] { "bachiller.pdf", "licenciatura.pdf" })
                Assert.Equal("", new TRH().DocumentosxEmpleado_Guardar(_Llave, new TRegDocumentosxEmpleado { Empresa = EmpresaCatalogos, Empleado = _Empleado, IdTipoDocumento = 4, Nombre = nombre, Estado = "A", Descripcion = "Copia de " + nombre }));

            // TipoCxC_Consulta and TipoDocumentos_Consulta take the id before the company, unlike
            // the document query that follows.
            Assert.Equal("Préstamo", new TRH().TipoCxC_Consulta(_Llave, 3, EmpresaCatalogos).Nombre);
            Assert.Equal("Título", new TRH().TipoDocumentos_Consulta(_Llave, 4, EmpresaCatalogos).Descripcion);
            // Lookup by name returns the second document's description, so Nombre picks between
            // documents of the same type.
            Assert.Equal("Copia de licenciatura.pdf", new TRH().DocumentosxEmpleado_Consulta(_Llave, EmpresaCatalogos, _Empleado, 4, "licenciatura.pdf").Descripcion);
        }
    }
}

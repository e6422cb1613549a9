/*
 * Integration tests of TPlanilla's employee reads, personal-action annulments and self-service
 * approvals. Each test calls Empleado to recreate one employee under its own company offset from
 * 16000. It then inserts the history rows the read needs with Escalar and compares what TPlanilla
 * returns or writes. Catalog rows behind the employee are created once per company, and job,
 * category and schedule 16000 once for all companies. _Dato serves as both the employee number and
 * the run key.
 */
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Linq;
using WELVAVEX.AccesoTablas;
using Xunit;

namespace WELVAVEX.ControlBusiness.Tests
{
    /// <summary>The employee's pay reads, personal-action reads and annulments, and self-service approvals of the
    /// payroll façade (TPlanilla); companies 16000-16099.</summary>
    public class PlanillaConsultasTests : IClassFixture<Registro>
    {
        const int Empresa = 16000;
        readonly string _Llave;
        // Each run keys its rows by a number of its own, so rows of earlier runs don't collide.
        readonly int _Dato = (int)(DateTime.Now.Ticks / 10000000 % 1000000);

        public PlanillaConsultasTests(Registro pRegistro)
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

        /// <summary>An active employee of company pEmpresa in area/department/section/office 1 (named after the company),
        /// job 16000, payroll type 1 (period 7 from 1 to 15 March 2024) and work schedule 16000.</summary>
        void Empleado(int pEmpresa, string pEstado = "A")
        {
            // The employee row is deleted and reinserted on each call, so the state pEstado and
            // any fields a test later updates start fresh.
            Escalar("Delete From PL_Empleados Where Empresa = @p0 And Empleado = @p1", pEmpresa, _Dato);
            // Area takes the company number (the @p0 after Categoria), which is why the area row
            // below has Id pEmpresa. Salary 480000 over the schedule's 30 days gives the daily
            // 16000.
            Escalar("Insert Into PL_Empleados (Empresa, Empleado, TipoPlanilla, Nombre, Apellido1, Apellido2, Estado, Cedula, Profesion, Puesto, Categoria, Area, Depto, Seccion, Oficina, " +
                "SalarioBase, SalHora, SalDia, DiasVac, TipoJornada, Moneda_Salario, Fec_nacimiento, Fec_ingreso, Sexo, Cant_hijos, ReportarA) " +
                "Values (@p0, @p1, 1, 'Ana', 'Mora', 'Solís', @p2, '1-111-111', 'Contadora', 16000, 16000, @p0, 1, 1, 1, 480000, 2000, 16000, 10, 16000, 0, '19900102', '20200106', 'F', 2, 0)",
                pEmpresa, _Dato, pEstado);
            // Only the area row is checked. If it exists, the department, section, office, payroll
            // type and general parameters are taken as already present for this company and are
            // not inserted again.
            if (Escalar("Select Count(*) From PL_Areas Where Id = @p0", pEmpresa).ToString() != "0")
                return;
            Escalar("Insert Into PL_Areas (Id, Descripcion) Values (@p0, 'Finanzas')", pEmpresa);
            Escalar("Insert Into PL_Departamentos (Empresa, Area, Id, Descripcion) Values (@p0, @p0, 1, 'Contabilidad')", pEmpresa);
            Escalar("Insert Into PL_Secciones (Empresa, Area, Depto, id, Descripcion) Values (@p0, @p0, 1, 1, 'Planillas')", pEmpresa);
            Escalar("Insert Into PL_Oficinas (Empresa, Area, Depto, Seccion, id, Descripcion) Values (@p0, @p0, 1, 1, 1, 'Central')", pEmpresa);
            Escalar("Insert Into Pl_TipoPlanilla (Empresa, TipoPlanilla, NumNomina, Descripcion, Desde, Hasta) Values (@p0, 1, 7, 'Quincenal', '20240301', '20240315')", pEmpresa);
            // The company's general-parameters row, with exchange rate 500, is created alongside
            // the other per-company catalog rows.
            Escalar("Insert Into PL_ParametrosGenerales (ID, Muestra_DiasVacaciones, Tipo_Cambio) Values (@p0, 1, 500)", pEmpresa);
            // Job, category and schedule 16000 are shared by all companies, so they are created
            // only when the job row is missing.
            if (Escalar("Select Count(*) From PL_Puestos Where id = 16000").ToString() == "0")
            {
                Escalar("Insert Into PL_Puestos (id, Descripcion) Values (16000, 'Analista')");
                Escalar("Insert Into PL_Categoria (id, Descripcion) Values (16000, 'Profesional')");
                Escalar("Insert Into PL_TipoJornada (Id, Descripcion, HorasPeriodo, DiasPeriodo) Values (16000, 'Diurna', 240, 30)");
            }
        }

        [Fact]
        public void ColillaSalario_EncabezadoPeriodosYLineasDelEmpleado()
        {
            Empleado(Empresa);
            Escalar("Delete From pl_TipoPlanillaHisto Where Empresa = @p0", Empresa);
            // Two history periods, 5 and 6, where period 6 covers the same days as the payroll
            // type's current range.
            Escalar("Insert Into pl_TipoPlanillaHisto (Empresa, TipoPlanilla, NumNomina, Mes, Ano, Desde, Hasta) Values (@p0, 1, 5, 2, 2024, '20240216', '20240229'), (@p0, 1, 6, 3, 2024, '20240301', '20240315')", Empresa);
            Escalar("Delete From PL_Ingresos_Deducciones Where Empresa = @p0", Empresa);
            Escalar("Insert Into PL_Ingresos_Deducciones (Empresa, Id, Tipo, Descripcion) Values (@p0, 1, 'I', 'Horas extra'), (@p0, 2, 'D', 'CCSS')", Empresa);
            // Period 6 gets an income line of 8 units for 24000 and a deduction of 25000 with
            // quantity 0.
            Escalar("Insert Into PL_SalarioHisto (Empresa, Empleado, TipoPlanilla, NumNomina, IngresoDeduccion, Tipo, Prioridad, Cantidad, Monto) Values (@p0, @p1, 1, 6, 1, 'I', 1, 8, 24000), (@p0, @p1, 1, 6, 2, 'D', 2, 0, 25000)", Empresa, _Dato);

            TPlanilla vPlanilla = new TPlanilla();
            TRegColilla vColilla = vPlanilla.Consulta_InfoColilla(_Llave, Empresa, 1, _Dato, 1);
            // Location is area, department, office, then section, joined by " - ".
            Assert.Equal("Finanzas - Contabilidad - Central - Planillas", vColilla.Ubicacion);
            // The range is shown day/month/year, with the two ends joined by "al".
            Assert.Equal("01/03/2024 al 15/03/2024", vColilla.RangoFecha);
            // Kind 1 lists the salary periods newest first: 6, then 5.
            Assert.Equal(new[] { 6, 5 }, new TPlanilla().Consulta_Periodos(_Llave, Empresa, 1, _Dato, 1).Select(p => p.NumNomina));
            List<TRegDetalleSalario> vLineas = new TPlanilla().Consulta_DetalleSalario(Empresa, _Dato, 1, "6");
            // The income line shows its quantity with two decimals after the name; the deduction
            // shows only its name.
            Assert.Equal(new[] { "Horas extra (8.00)", "CCSS" }, vLineas.Select(l => l.Nombre));
            // Consulta_DetalleSalario takes no _Llave and receives the payroll number as text; the
            // deduction amount is in Deduccion of the second line.
            Assert.Equal(25000m, vLineas[1].Deduccion);
        }

        [Fact]
        public void ColillaSalario_EmpleadoSinOficinaNiPuesto_TieneEncabezado()
        {
            int vEmpresa = Empresa + 8;
            Empleado(vEmpresa);
            // Office 0 and job 0 match no catalog rows.
            Escalar("Update PL_Empleados Set Oficina = 0, Puesto = 0 Where Empresa = @p0 And Empleado = @p1", vEmpresa, _Dato);

            TRegColilla vColilla = new TPlanilla().Consulta_InfoColilla(_Llave, vEmpresa, 1, _Dato, 1);
            Assert.NotNull(vColilla);
            // The missing office leaves an empty slot between the separators instead of dropping
            // the header, and the job comes back as an empty string.
            Assert.Equal("Finanzas - Contabilidad -  - Planillas", vColilla.Ubicacion);
            Assert.Equal("", vColilla.Puesto);
        }

        [Fact]
        public void Aguinaldo_DetalleMensualAcumuladoYPeriodos()
        {
            Empleado(Empresa + 1);
            // Three consecutive months in the salary book, the first of them in the previous year.
            Escalar("Insert Into Pl_LibroSalarios (Empresa, Empleado, Ano, Mes, Ingresos, Ingresos_Moneda_Extranjera) Values (@p0, @p1, 2023, 12, 400000, 0), (@p0, @p1, 2024, 1, 500000, 0), (@p0, @p1, 2024, 2, 480000, 0)", Empresa + 1, _Dato);
            Escalar("Insert Into Pl_Aguinaldo (Empresa, Empleado, TipoPlanilla, Ano, Meses, Acumulado, Monto) Values (@p0, @p1, 1, 2024, 12, 980000, 81666.67)", Empresa + 1, _Dato);

            // The test expects only the two months of the later year, so the first book month,
            // which equals the range start, is left out.
            List<TRegDetalleAguinaldo> vMeses = new TPlanilla().Consulta_DetalleAguinaldo(_Llave, Empresa + 1, _Dato, "202312", "202411");
            Assert.Equal(new[] { 500000m, 480000m }, vMeses.OrderBy(m => m.Mes).Select(m => m.Monto));
            // Each month carries the year's aguinaldo amount, 81666.67, which is 980000 / 12
            // rounded to cents.
            Assert.All(vMeses, m => Assert.Equal(81666.67m, m.Aguinaldo));
            // The accumulated 980000 equals 500000 + 480000, the two months listed above.
            Assert.Equal(980000m, new TPlanilla().Consulta_AcumuladoAguinaldo(_Llave, Empresa + 1, _Dato, 2023, 2024).Acumulado);
            // Kind 3 lists aguinaldo periods; the single one ends in 2024.
            Assert.Equal(2024, Assert.Single(new TPlanilla().Consulta_Periodos(_Llave, Empresa + 1, 1, _Dato, 3)).AnoHasta);
        }

        [Fact]
        public void AdelantoCesantia_DetalleDiasYSalariosDeLaEjecucion()
        {
            int vEmpresa = Empresa + 2;
            Empleado(vEmpresa);
            Escalar("Delete From Pl_Encabezado_AdelantoCesantia Where Empresa = @p0", vEmpresa);
            Escalar("Delete From Pl_AdelantoCesantia Where Empresa = @p0", vEmpresa);
            Escalar("Insert Into Pl_Encabezado_AdelantoCesantia (Empresa, Id, TipoPlanilla, Fecha_Ejecucion, Estado) Values (@p0, 3, 1, '20240430', 'A')", vEmpresa);
            // The figures agree: 6 × 480000 = 2880000 in total salaries, and 19.5 days × the daily
            // 16000 (480000 / 30) = 312000.
            Escalar("Insert Into Pl_AdelantoCesantia (Empresa, Id, Empleado, Dias_Cesantia, Total_Salarios, Promedio_Salario, Total_Cesantia) Values (@p0, 3, @p1, 19.5, 2880000, 480000, 312000)", vEmpresa, _Dato);

            Assert.Equal(312000m, new TPlanilla().Consulta_AdelantoCesantia(_Llave, vEmpresa, 1, _Dato, 3).Total_Cesantia);
            Assert.Equal(19.5m, new TPlanilla().Consulta_DiasAdelantoCesantia(_Llave, vEmpresa, 1, _Dato).Dias_Cesantia);
            // The run's salaries are found by payroll type 1 and the run's Fecha_Ejecucion.
            Assert.Equal(480000m, Assert.Single(new TPlanilla().Consulta_AdelantoCesantiaSal(_Llave, vEmpresa, 1, new DateTime(2024, 4, 30))).Promedio_Salario);
            // Kind 4 lists severance-advance runs; its single entry is run 3, the one inserted.
            Assert.Equal(3, Assert.Single(new TPlanilla().Consulta_Periodos(_Llave, vEmpresa, 1, _Dato, 4)).id);
        }

        [Fact]
        public void InfoGeneral_YLibroSalariosDelEmpleado()
        {
            int vEmpresa = Empresa + 3;
            Empleado(vEmpresa);
            Escalar("Insert Into Pl_LibroSalarios (Empresa, Empleado, Ano, Mes, Ingresos, Deducciones, Renta, DiasLaborados, CreditoFiscal, DeduccionExcluyente) Values (@p0, @p1, 2024, 1, 480000, 50000, 0, 30, 0, 0)", vEmpresa, _Dato);

            TRegInfoGeneral vInfo = new TPlanilla().Consulta_InfoGeneral(_Llave, vEmpresa, _Dato);
            // The job name comes from PL_Puestos 16000 and the department from the department row.
            // The hire date, stored as yyyyMMdd text, is shown day/month/year.
            Assert.Equal("Analista", vInfo.Puesto);
            Assert.Equal("Contabilidad", vInfo.Departamento);
            Assert.Equal("06/01/2020", vInfo.FecIngreso);
            TRegLibroSalario vMes = Assert.Single(new TPlanilla().Consulta_LibroSalarios(_Llave, vEmpresa, _Dato));
            Assert.Equal(50000m, vMes.Deducciones);
        }

        [Fact]
        public void AccionesPersonal_ConsultaUnaYListaLasSimplesYPeriodicasDelPeriodo()
        {
            int vEmpresa = Empresa + 4;
            Empleado(vEmpresa);
            // Action 1 is active, action 2 is a cease with state 'N', and action 3 is a periodic
            // vacation header.
            Escalar("Insert Into RH_AccionPersonal (Empresa, Empleado, Numero, Tipo, Fecha, Comentario, Estado, TipoAccionInformativa) Values (@p0, @p1, 1, 'AM', '20240105', 'Llegada tardía', 'A', 0), (@p0, @p1, 2, 'CE', '20240110', 'Cese', 'N', 0)", vEmpresa, _Dato);
            Escalar("Insert Into RH_AccionPeriodicoEncabezado (Empresa, Empleado, Numero, TipoAccion, Fecha, Comentario, Estado) Values (@p0, @p1, 3, 'VA', '20240120', 'Vacaciones', 'A')", vEmpresa, _Dato);

            TRegAccionPersonal vAccion = new TPlanilla().Consulta_AccionPersonal(_Llave, vEmpresa, _Dato, 1);
            Assert.Equal("Llegada tardía", vAccion.Comentario);
            List<TRegAccionPersonal> vLista = new TPlanilla().Consulta_AccionesPersonal(_Llave, vEmpresa, _Dato, "", "20240101", "20240131");
            // List ids read version-type-number: V marks a simple action and N a periodic one, the
            // same letters passed as Version to AccionPersonal_Anular. The cease in state 'N' is
            // not listed.
            Assert.Equal(new[] { "N-VA-3", "V-AM-1" }, vLista.Select(a => a.id).OrderBy(i => i));
            // The cease list is empty; the only CE action has state 'N'.
            Assert.Empty(new TPlanilla().Consulta_AccionesPersonalCese(_Llave, vEmpresa, _Dato));
        }

        [Fact]
        public void AccionPersonal_Anular_InclusionCesaAlEmpleado_PermisoPeriodicoYAmonestacionQuedanAnulados()
        {
            int vEmpresa = Empresa + 5;
            Empleado(vEmpresa);
            Escalar("Insert Into RH_AccionPersonal (Empresa, Empleado, Numero, Tipo, Fecha, Comentario, Estado, TipoAccionInformativa) Values (@p0, @p1, 1, 'IC', '20240105', 'Ingreso', 'A', 0), (@p0, @p1, 2, 'AM', '20240106', 'Llegada tardía', 'A', 0)", vEmpresa, _Dato);

            // Annulling the inclusion 'IC' must set the employee's state to 'C'.
            Assert.Equal("", new TPlanilla().AccionPersonal_Anular(_Llave, new TRegAccionPersonal { Empresa = vEmpresa, Empleado_id = _Dato, Numero = 1, Tipo = "IC", Version = "V", Usuario_Modifica = "test" }));
            // The periodic permission and its one active detail are inserted only after the first
            // annulment, then annulled with version 'N'.
            Escalar("Insert Into RH_AccionPeriodicoEncabezado (Empresa, Empleado, Numero, TipoAccion, Fecha, Estado) Values (@p0, @p1, 3, 'PE', '20240110', 'A')", vEmpresa, _Dato);
            Escalar("Insert Into RH_AccionPeriodicoDetalle (Empresa, Empleado, Numero, IdDetalle, Estado, DiasAAplicar) Values (@p0, @p1, 3, 1, 'A', 1)", vEmpresa, _Dato);
            Assert.Equal("", new TPlanilla().AccionPersonal_Anular(_Llave, new TRegAccionPersonal { Empresa = vEmpresa, Empleado_id = _Dato, Numero = 3, Tipo = "PE", Version = "N", Usuario_Modifica = "test" }));
            Assert.Equal("", new TPlanilla().AccionPersonal_Amonestaciones_Anular(_Llave, new TRegAccionPersonal { Empresa = vEmpresa, Empleado_id = _Dato, Numero = 2, Tipo = "AM", Usuario_Modifica = "test" }));

            Assert.Equal("C", Convert.ToString(Escalar("Select Estado From PL_Empleados Where Empresa = @p0 And Empleado = @p1", vEmpresa, _Dato)));
            // Min and Max of Estado concatenated give "NN" only if every action row of the
            // employee is 'N'.
            Assert.Equal("NN", Convert.ToString(Escalar("Select Min(Estado) + Max(Estado) From RH_AccionPersonal Where Empresa = @p0 And Empleado = @p1", vEmpresa, _Dato)));
            Assert.Equal("N", Convert.ToString(Escalar("Select Estado From RH_AccionPeriodicoEncabezado Where Empresa = @p0 And Empleado = @p1 And Numero = 3", vEmpresa, _Dato)));
            // No detail line of the periodic action may stay in state 'A'.
            Assert.Equal(0, Convert.ToInt32(Escalar("Select Count(*) From RH_AccionPeriodicoDetalle Where Empresa = @p0 And Empleado = @p1 And Estado = 'A'", vEmpresa, _Dato)));
        }

        [Fact]
        public void RechazarSolicitud_GuardaElRechazoEnLaBitacoraYEnLaSolicitud()
        {
            int vEmpresa = Empresa + 6;
            Empleado(vEmpresa);
            // A pending vacation request; its @@IDENTITY key comes back as a decimal and is
            // converted to long.
            long vGestion = Convert.ToInt64(Escalar("Insert Into RH_Autogestion (Empresa, Empleado, Gestion_Tipo, Gestion_Estado, Gestion_FechaSolicitud) Values (@p0, @p1, 'VA', 'PE', GetDate()); Select @@IDENTITY", vEmpresa, _Dato));

            // Arguments: request ids, company, approver, comment, and the new state 'RE'.
            Assert.Equal("", new TPlanilla().Rechazar_Solicitud(_Llave, new[] { (int)vGestion }, vEmpresa, "Jefe", "Sin personal", "RE"));

            Assert.Equal("RE", Convert.ToString(Escalar("Select Gestion_Estado From RH_Autogestion Where Gestion_id = @p0", vGestion)));
            // The rejection comment is logged in RH_Autogestion_Aprobaciones under the request's
            // id.
            Assert.Equal("Sin personal", Convert.ToString(Escalar("Select Gestion_Comentario From RH_Autogestion_Aprobaciones Where Gestion_id = @p0", vGestion)));
        }

        [Fact]
        public void AutogestionAprobar_Permiso_AplicaLaAccionPeriodicaConSusPlanillas()
        {
            int vEmpresa = Empresa + 7;
            Empleado(vEmpresa);
            long vGestion = Convert.ToInt64(Escalar("Insert Into RH_Autogestion (Empresa, Empleado, Gestion_Tipo, Gestion_Estado, Gestion_FechaSolicitud) Values (@p0, @p1, 'PE', 'PE', GetDate()); Select @@IDENTITY", vEmpresa, _Dato));
            // A three-day permission of subtype 'CG'.
            TRegAutogestion vSolicitud = new TRegAutogestion
            {
                Gestion_id = vGestion, Empresa = vEmpresa, Empleado = _Dato, Gestion_Tipo = "PE", Gestion_SubTipo = "CG", Gestion_DiasSolicitado = 3, Gestion_Comentario = "Cita médica", EmpleadoNombre = "Ana Mora",
                Gestion_FechaDesde = new DateTime(2024, 3, 4), Gestion_FechaHasta = new DateTime(2024, 3, 6)
            };
            // One breakdown line covers the whole request with 3 days, matching
            // Gestion_DiasSolicitado, and is marked as the last payroll.
            List<TRegDesglocePlanillas> vDesglose = new List<TRegDesglocePlanillas>
            {
                new TRegDesglocePlanillas { Id = (int)vGestion, Desde = new DateTime(2024, 3, 4), Hasta = new DateTime(2024, 3, 6), Dias = 3, UltimaPlanilla = true, Activo = "A" }
            };

            Assert.Equal("", new TPlanilla().Autogestion_Aprobar(_Llave, new List<TRegAutogestion> { vSolicitud }, vDesglose, "test", "Jefe"));

            // The periodic header for the permission is expected to get Tipo 'CGS' for subtype
            // 'CG'.
            Assert.Equal("CGS", Convert.ToString(Escalar("Select Tipo From RH_AccionPeriodicoEncabezado Where Empresa = @p0 And Empleado = @p1 And TipoAccion = 'PE'", vEmpresa, _Dato)));
            // Its detail lines must add up to the 3 days of the breakdown.
            Assert.Equal(3m, Convert.ToDecimal(Escalar("Select Sum(D.DiasAAplicar) From RH_AccionPeriodicoEncabezado E Join RH_AccionPeriodicoDetalle D On D.Empresa = E.Empresa And D.Empleado = E.Empleado And D.Numero = E.Numero Where E.Empresa = @p0 And E.Empleado = @p1 And E.TipoAccion = 'PE'", vEmpresa, _Dato)));
            // The approval is logged as finished ("FI") with the text of what was applied.
            Assert.Equal("Aplicación de Permiso con goce", Convert.ToString(Escalar("Select Gestion_Comentario From RH_Autogestion_Aprobaciones Where Gestion_id = @p0 And Gestion_Estado = 'FI'", vGestion)));
        }
    }
}

/*
 * Integration tests for the payroll table classes, run against a SQL Server database. Most tests
 * first delete and reinsert their own rows through TDelete and TInsert. Each then calls one class
 * method and checks either the table, read back with TQuery, or the list the class loaded. Rows
 * are kept apart by company number (26 in the first class, 2655 and 2698 in the listing class) and
 * by distinct employee, id and range values, so a rerun starts from the same data. Every class
 * builds its connection the same way, from an environment variable or a fixed local connection
 * string.
 */
using System;
using System.Data;
using System.Linq;
using WELVAVEX.AccesoDatos;
using WELVAVEX.AccesoTablas;
using WELVAVEX.Planillas;
using Xunit;

namespace WELVAVEX.Planillas.Tests
{
    /// <summary>
    /// Tests of the employee key methods and of several table classes for company 26; each test
    /// seeds the rows it reads, so none depends on another running first.
    /// </summary>
    public class PlanillasTests
    {
        /// <summary>
        /// Read once per class: the environment variable wins, and the literal is used only when it
        /// is unset, so pointing the tests at another server needs no code change.
        /// </summary>
        static readonly string Cadena = Environment.GetEnvironmentVariable("SQLSTANDIN_CONNECTION")
            ?? "Data Source=127.0.0.1,1433;Initial Catalog=WELVAVEX;User ID=sa;Password=StandIn1;Connect Timeout=5";

        // The connection as the program makes it: a TTransaction over Acceso_MSSQLServer, whose Conexion goes to the class.
        static Acceso_Generico Conexion() => new TTransaction(new Acceso_MSSQLServer(Cadena, TipoBaseDatos.MSSQL)).Conexion;

        // Part 026's ids start at 26000; each test takes its own employee.
        static TEmpleado Empleado_Nuevo(int pEmpleado)
        {
            var vConexion = Conexion();
            // Delete first so a rerun starts from the same single row; without it the insert would
            // find the row the previous run left.
            var vBorrar = new TDelete(vConexion) { Table = "PL_Empleados" };
            vBorrar.Where(new TField("Empresa"), OperadoresFiltros.Igual, new TValue(26));
            vBorrar.Where(new TField("Empleado"), OperadoresFiltros.Igual, new TValue(pEmpleado));
            Assert.True(vBorrar.Execute(), vBorrar.MSG_Error);
            var vInsert = new TInsert(vConexion) { Table = "PL_Empleados" };
            vInsert.Into("Empresa", new TValue(26));
            vInsert.Into("Empleado", new TValue(pEmpleado));
            // Password empty and CambiaPassword 0 give each test a known start: no stored key and
            // no forced change, so the flag checks afterwards show what the methods under test
            // wrote.
            vInsert.Into("Estado", new TValue("A"));
            vInsert.Into("Password", new TValue(""));
            vInsert.Into("CambiaPassword", new TValue(0));
            Assert.True(vInsert.Execute(), vInsert.MSG_Error);
            // Only Empresa and Empleado are set on cols, the same pair the seeded row was inserted
            // with.
            var vEmpleado = new TEmpleado(vConexion);
            vEmpleado.cols.Empresa = 26;
            vEmpleado.cols.Empleado = pEmpleado;
            return vEmpleado;
        }

        /// <summary>
        /// Reads the stored CambiaPassword flag for one employee of company 26 on a fresh
        /// connection; if the row is missing, Rows[0] throws and the test fails there instead of
        /// returning false.
        /// </summary>
        static bool CambiaPassword(int pEmpleado)
        {
            var vQuery = new TQuery(Conexion());
            vQuery.Selected(new TField("A", "CambiaPassword"));
            vQuery.From(new TFrom("PL_Empleados", "A", true));
            vQuery.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(26));
            vQuery.Where(new TField("A", "Empleado"), OperadoresFiltros.Igual, new TValue(pEmpleado));
            Assert.True(vQuery.Open(), vQuery.MSG_Error);
            return vQuery.Data.Rows[0].Field<bool>("CambiaPassword");
        }

        // As 014 TPlanilla recovers a password: GeneraClave gives six digits, keeps their AES form and forces a change.
        [Fact]
        public void GeneraClave_GuardaSeisDigitosCifradosQueVerificaClaveAcepta()
        {
            // Employee 26001 is used only here, so the flag and the stored key belong to this test
            // alone.
            TEmpleado vEmpleado = Empleado_Nuevo(26001);
            var vUsuario = new TRegSegUsuario();

            string vClave = vEmpleado.GeneraClave(vUsuario);

            // Exactly six characters, all digits; a leading zero has to survive, so the key is
            // handled as a string, not a number.
            Assert.Matches("^[0-9]{6}$", vClave);
            // The employee started with the flag at 0, so a true here was set by GeneraClave.
            Assert.True(CambiaPassword(26001));
            // VerificaClave compares against the stored form, so it accepts the encrypted key and
            // rejects the plain six digits; together the two asserts show the key is not stored as
            // typed.
            Assert.True(vEmpleado.VerificaClave(vUsuario.Encriptar(vClave, true)));
            Assert.False(vEmpleado.VerificaClave(vClave));
        }

        // As 014 TPlanilla changes a password: ActualizaClave keeps the new one and lifts the forced change.
        [Fact]
        public void ActualizaClave_CambiaLaClaveYQuitaElCambioObligado()
        {
            TEmpleado vEmpleado = Empleado_Nuevo(26002);
            var vUsuario = new TRegSegUsuario();
            // GeneraClave runs first so the forced-change flag is set and there is an old key to
            // reject; vAnterior holds that key in its encrypted form.
            string vAnterior = vUsuario.Encriptar(vEmpleado.GeneraClave(vUsuario), true);
            // ActualizaClave receives a value already encrypted, the same form VerificaClave
            // takes.
            string vNueva = vUsuario.Encriptar("nueva-26002", true);

            Assert.True(vEmpleado.ActualizaClave(vNueva));

            // The flag that GeneraClave set must be false again after the change.
            Assert.False(CambiaPassword(26002));
            Assert.True(vEmpleado.VerificaClave(vNueva));
            // The old key must stop verifying, showing the stored value was replaced rather than
            // kept alongside the new one.
            Assert.False(vEmpleado.VerificaClave(vAnterior));
        }

        // An employee that is not in PL_Empleados: no row changes, so neither call reports success.
        [Fact]
        public void UnEmpleadoQueNoExiste_NoRecibeClave()
        {
            // Nothing here inserts employee 26999, so the test relies on no such row existing for
            // company 26.
            var vEmpleado = new TEmpleado(Conexion());
            vEmpleado.cols.Empresa = 26;
            vEmpleado.cols.Empleado = 26999;

            // On a failed update GeneraClave answers this message in place of a key; the
            // comparison is exact, so any change to the text breaks this test.
            Assert.Equal("Error al actualizar el empleado", vEmpleado.GeneraClave(new TRegSegUsuario()));
            Assert.False(vEmpleado.ActualizaClave("x"));
        }

        // Desde and Hasta together are the key of a vacation range: Modificar and Eliminar touch only the row with both.
        [Fact]
        public void RangosVacaciones_ElParDesdeHastaEsLaLlave()
        {
            // One instance is reused for every step; each step replaces Cols, so no value carries
            // over from the step before.
            var vRangos = new TRangosVacacionesAcumuladas(Conexion());
            // Both ranges share Desde 26000 and differ only in Hasta, so a method that filtered on
            // Desde alone would touch both.
            foreach (var (vDesde, vHasta) in new[] { (26000m, 26001m), (26000m, 26002m) })
            {
                vRangos.Cols = new TRegRangosVacacionesAcumuladas { Desde = vDesde, Hasta = vHasta };
                // Clears what a previous run left; its result is not checked because on a first
                // run there is nothing to delete.
                vRangos.Eliminar();
                vRangos.Cols.Dias = 2;
                Assert.True(vRangos.Guardar(), vRangos.MsgError);
            }

            // Only the second range is changed, to 9 days.
            vRangos.Cols = new TRegRangosVacacionesAcumuladas { Desde = 26000m, Hasta = 26002m, Dias = 9 };
            Assert.True(vRangos.Modificar(), vRangos.MsgError);

            // A fresh record with Dias unset, so the 2 checked below can only come from ListKey
            // loading the row.
            vRangos.Cols = new TRegRangosVacacionesAcumuladas { Desde = 26000m, Hasta = 26001m };
            Assert.True(vRangos.ListKey());
            // Still 2: Modificar on (26000, 26002) left (26000, 26001) alone.
            Assert.Equal(2m, vRangos.Cols.Dias);
            Assert.True(vRangos.Eliminar());
            // Gone after Eliminar, while the next check shows (26000, 26002) still there with its
            // 9 days.
            Assert.False(vRangos.ListKey());

            vRangos.Cols = new TRegRangosVacacionesAcumuladas { Desde = 26000m, Hasta = 26002m };
            Assert.True(vRangos.ListKey());
            Assert.Equal(9m, vRangos.Cols.Dias);
        }

        // A leave from 15 March to 10 May 2024 is one of April's, with its action's comment.
        [Fact]
        public void PermisoDeVariosMeses_SeListaEnElMesDelMedio()
        {
            var vConexion = Conexion();
            // Both tables are cleared for employee 26004 so the listing sees exactly one permit
            // and one action.
            foreach (string vTabla in new[] { "RH_Permisos", "RH_AccionPersonal" })
            {
                var vBorrar = new TDelete(vConexion) { Table = vTabla };
                vBorrar.Where(new TField("Empresa"), OperadoresFiltros.Igual, new TValue(26));
                vBorrar.Where(new TField("Empleado"), OperadoresFiltros.Igual, new TValue(26004));
                Assert.True(vBorrar.Execute(), vBorrar.MSG_Error);
            }
            var vPermiso = new TInsert(vConexion) { Table = "RH_Permisos" };
            vPermiso.Into("Empresa", new TValue(26));
            vPermiso.Into("Empleado", new TValue(26004));
            vPermiso.Into("Numero", new TValue(1));
            vPermiso.Into("Tipo", new TValue("PG"));
            // Dates are given as yyyyMMdd text: 15 March to 10 May 2024.
            vPermiso.Into("Desde", new TValue("20240315"));
            vPermiso.Into("Hasta", new TValue("20240510"));
            vPermiso.Into("DiasAAplicar", new TValue(40m));
            vPermiso.Into("Estado", new TValue("A"));
            Assert.True(vPermiso.Execute(), vPermiso.MSG_Error);
            // The action row repeats the permit's Empresa, Empleado and Numero 1; the Comentario
            // check below expects the listing to reach it through those values.
            var vAccion = new TInsert(vConexion) { Table = "RH_AccionPersonal" };
            vAccion.Into("Empresa", new TValue(26));
            vAccion.Into("Empleado", new TValue(26004));
            vAccion.Into("Numero", new TValue(1));
            vAccion.Into("Comentario", new TValue("permiso 26004"));
            Assert.True(vAccion.Execute(), vAccion.MSG_Error);

            var vDetalle = new TDetalleAccion(vConexion);

            // Arguments as passed: company 26, state 'A' and type "PG" as inserted, month 4, year
            // 2024. April is neither the start month (3) nor the end month (5), so the permit is
            // found only through a month lying wholly inside its range.
            Assert.True(vDetalle.getDetallePermisoPorAnioyMes(26, 'A', "PG", 4, 2024));
            // Other employees of company 26 may appear in colsList; only 26004 must appear, and
            // exactly once.
            TRegDetalleAccion vLeido = Assert.Single(vDetalle.colsList, d => d.Empleado == 26004);
            Assert.Equal(40m, vLeido.DiasAplicar);
            Assert.Equal("permiso 26004", vLeido.Comentario);
        }

        // Excluding one concept from the social-security base leaves the company's other concepts as they are.
        [Fact]
        public void IngresosDeducciones_ExcluidoCS_CambiaSoloElConceptoDado()
        {
            var vConexion = Conexion();
            // Deletes every concept of company 26, leaving only the two inserted below.
            var vBorrar = new TDelete(vConexion) { Table = "PL_Ingresos_Deducciones" };
            vBorrar.Where(new TField("Empresa"), OperadoresFiltros.Igual, new TValue(26));
            Assert.True(vBorrar.Execute(), vBorrar.MSG_Error);
            foreach (int vId in new[] { 26101, 26102 })
            {
                var vInsert = new TInsert(vConexion) { Table = "PL_Ingresos_Deducciones" };
                vInsert.Into("Empresa", new TValue(26));
                vInsert.Into("Id", new TValue(vId));
                vInsert.Into("Tipo", new TValue("I"));
                // Both start with Excluido_CS false, so after the call any true value was written
                // by it.
                vInsert.Into("Excluido_CS", new TValue(false));
                Assert.True(vInsert.Execute(), vInsert.MSG_Error);
            }

            var vConceptos = new TIngresosDeducciones(vConexion);
            // Cols names concept 26101 only; if the update filtered on Empresa alone, 26102 would
            // also turn true and the final assert would get { 26101, 26102 }.
            vConceptos.Cols = new TRegIngresosDeducciones { Empresa = 26, Id = 26101, Tipo = "I", Excluido_CS = true };
            Assert.True(vConceptos.Modificar_ExculidoCS(), vConceptos.MsgError);

            var vQuery = new TQuery(Conexion());
            vQuery.Selected(new TField("A", "Id"));
            vQuery.Selected(new TField("A", "Excluido_CS"));
            vQuery.From(new TFrom("PL_Ingresos_Deducciones", "A", true));
            vQuery.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(26));
            Assert.True(vQuery.Open(), vQuery.MSG_Error);
            // Keeps the Ids whose Excluido_CS is true; the expected sequence is exactly { 26101 }.
            Assert.Equal(new[] { 26101 }, vQuery.Data.Rows.Cast<DataRow>().Where(r => r.Field<bool>("Excluido_CS")).Select(r => r.Field<int>("Id")));
        }

        // A clock-in after record 40000 gets the next record number, not -1.
        [Fact]
        public void HorarioMarcasIngreso_Guardar_NumeraPasadoEl32767()
        {
            var vConexion = Conexion();
            // All marks of company 26 are removed, so 40000 is the highest RegistroID when Guardar
            // runs.
            var vBorrar = new TDelete(vConexion) { Table = "PLMarca_Registro_Marcas" };
            vBorrar.Where(new TField("Empresa"), OperadoresFiltros.Igual, new TValue(26));
            Assert.True(vBorrar.Execute(), vBorrar.MSG_Error);
            var vInsert = new TInsert(vConexion) { Table = "PLMarca_Registro_Marcas" };
            // 40000 is past 32767, the largest value a 16-bit short holds, so a count kept in a
            // short could not continue from it.
            vInsert.Into("RegistroID", new TValue(40000));
            vInsert.Into("Empresa", new TValue(26));
            vInsert.Into("Empleado", new TValue(26004));
            vInsert.Into("FechaMarca", new TValue(new DateTime(2024, 6, 3, 8, 0, 0)));
            vInsert.Into("Dia", new TValue("1"));
            Assert.True(vInsert.Execute(), vInsert.MSG_Error);

            var vMarcas = new THorarioMarcasIngreso(vConexion);
            // Only Empresa, Empleado and Dia are set; the record number is left for Guardar to
            // assign.
            vMarcas.Cols = new TRegHorarioMarcasIngreso { Empresa = 26, Empleado = 26004, Dia = "1" };
            Assert.True(vMarcas.Guardar(), vMarcas.MsgError);

            var vQuery = new TQuery(Conexion());
            vQuery.Selected(new TField("A", "RegistroID"));
            vQuery.From(new TFrom("PLMarca_Registro_Marcas", "A", true));
            vQuery.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(26));
            Assert.True(vQuery.Open(), vQuery.MSG_Error);
            // With the table emptied for company 26 and seeded at 40000, a highest value above
            // 40000 can only be the row Guardar added.
            Assert.True(vQuery.Data.Rows.Cast<DataRow>().Select(r => r.Field<int>("RegistroID")).OrderBy(i => i).Last() > 40000);
        }
    }

    // Next_Identity of the classes that take their number from PL_Consecutivo: each call answers the next number, not -1.
    public class PlanillasNextIdentityTests
    {
        /// <summary>
        /// Same lookup as the first class: environment variable first, fixed local string
        /// otherwise.
        /// </summary>
        static readonly string Cadena = Environment.GetEnvironmentVariable("SQLSTANDIN_CONNECTION")
            ?? "Data Source=127.0.0.1,1433;Initial Catalog=WELVAVEX;User ID=sa;Password=StandIn1;Connect Timeout=5";

        /// <summary>
        /// Each call builds a new transaction and connection, so each test's instance has its own.
        /// </summary>
        static Acceso_Generico Conexion() => new TTransaction(new Acceso_MSSQLServer(Cadena, TipoBaseDatos.MSSQL)).Conexion;

        // Two calls on one instance: both give a number, the second a larger one.
        static void DosNumeros(Func<int> pNext_Identity)
        {
            // Both calls go to the same instance, so the second sees whatever state the first
            // left; for example 5 then 6 passes, while 5 then 5 fails.
            int vPrimero = pNext_Identity();
            int vSegundo = pNext_Identity();
            // The messages carry the numbers received, so a failure shows which call went wrong.
            Assert.True(vPrimero > 0, "primero " + vPrimero);
            Assert.True(vSegundo > vPrimero, "segundo " + vSegundo + " tras " + vPrimero);
        }

        [Fact]
        public void Aguinaldo_Next_Identity_DaElSiguienteNumero()
        {
            // Each test builds its class on its own connection and hands the method group to
            // DosNumeros.
            var vTabla = new TAguinaldo(Conexion());
            DosNumeros(vTabla.Next_Identity);
        }

        [Fact]
        public void Asiento_Next_Identity_DaElSiguienteNumero()
        {
            var vTabla = new TAsiento(Conexion());
            DosNumeros(vTabla.Next_Identity);
        }

        [Fact]
        public void Audit_Next_Identity_DaElSiguienteNumero()
        {
            var vTabla = new TAudit(Conexion());
            DosNumeros(vTabla.Next_Identity);
        }

        [Fact]
        public void Auditoria_Next_Identity_DaElSiguienteNumero()
        {
            var vTabla = new TAuditoria(Conexion());
            DosNumeros(vTabla.Next_Identity);
        }

        [Fact]
        public void DeducNoAplicadas_Next_Identity_DaElSiguienteNumero()
        {
            var vTabla = new TDeducNoAplicadas(Conexion());
            DosNumeros(vTabla.Next_Identity);
        }
    }

    // Cases of issue 96 (helper h5): company 2655 is theirs alone.
    public class PlanillasListadosTests
    {
        static readonly string Cadena = Environment.GetEnvironmentVariable("SQLSTANDIN_CONNECTION")
            ?? "Data Source=127.0.0.1,1433;Initial Catalog=WELVAVEX;User ID=sa;Password=StandIn1;Connect Timeout=5";

        static Acceso_Generico Conexion() => new TTransaction(new Acceso_MSSQLServer(Cadena, TipoBaseDatos.MSSQL)).Conexion;

        /// <summary>
        /// Deletes every row of company 2655 from the named table and fails the test if the delete
        /// fails; tests call it before seeding so reruns start empty.
        /// </summary>
        static void Borrar(Acceso_Generico pConexion, string pTabla)
        {
            var vBorrar = new TDelete(pConexion) { Table = pTabla };
            vBorrar.Where(new TField("Empresa"), OperadoresFiltros.Igual, new TValue(2655));
            Assert.True(vBorrar.Execute(), vBorrar.MSG_Error);
        }

        // A debit line of -120.00 is a credit of 120.00: ListarCredDeb flags it as credit, as it puts the amount under Creditos.
        [Fact]
        public void AsientoDeta_ListarCredDeb_DebitoNegativoSeMarcaCredito()
        {
            var vConexion = Conexion();
            Borrar(vConexion, "Pl_AsientoDeta");
            var vDeta = new TAsientoDeta(vConexion);
            // The line is stored as a debit (Credito false) with a negative amount.
            vDeta.Cols = new TRegAsientoDeta { Empresa = 2655, TipoPlanilla = 1, NumNomina = 1, Mes = 6, Ano = 2024, Linea = 1, Credito = false, Monto = -120m, Descripcion = "", Documento = "" };
            Assert.True(vDeta.Guardar(), vDeta.MsgError);

            // A new instance with only the listing's filter fields, so the values checked come
            // from the database, not from the saved record.
            vDeta = new TAsientoDeta(vConexion);
            vDeta.Cols = new TRegAsientoDeta { Empresa = 2655, TipoPlanilla = 1, NumNomina = 1, Mes = 6, Ano = 2024 };
            Assert.True(vDeta.ListarCredDeb(), vDeta.MsgError);
            TRegAsientoDeta vLinea = Assert.Single(vDeta.ColsList);
            // Trace: Monto -120 with Credito false lands as 120 under Creditos and 0 under
            // Debitos, and the Credito flag follows the column the amount went to.
            Assert.Equal(120m, vLinea.Creditos);
            Assert.Equal(0m, vLinea.Debitos);
            Assert.True(vLinea.Credito);
        }

        // Listing twice on one instance (a screen refresh) gives the rows once, not twice.
        [Fact]
        public void ControlEntradasEncabezado_ListarDosVeces_NoDuplica()
        {
            var vConexion = Conexion();
            Borrar(vConexion, "RM_Control_Entradas_Encabezado");
            var vEncabezado = new TControlEntradasEncabezado(vConexion);
            // After Borrar this is the only header for company 2655, so one row is the right count
            // for each listing.
            vEncabezado.Cols = new TRegControlEntradasEncabezado { Empresa = 2655, Sucursal = 1, Empleado = 26551, Estado = "P" };
            Assert.True(vEncabezado.Guardar(), vEncabezado.MsgError);

            var vFiltro = new ParamFilter { Empresa = 2655 };
            // The same filter twice on one instance; Single below fails if the second call
            // appended to the list the first had filled.
            Assert.True(vEncabezado.Listar(vFiltro), vEncabezado.MsgError);
            Assert.True(vEncabezado.Listar(vFiltro), vEncabezado.MsgError);
            Assert.Single(vEncabezado.ColsList);
        }

        // An office with one mapped item and one without a mapping lists both; the unmapped one with -1 and the item's own account.
        [Fact]
        public void CtasOficinas_ListarContables_IncluyeConceptoSinCuentaDeOficina()
        {
            var vConexion = Conexion();
            // Every table the listing reads is emptied for company 2655 before seeding.
            foreach (string vTabla in new[] { "Pl_CtasOficinas", "PL_Oficinas", "PL_Ingresos_Deducciones", "Catalogo", "Catalogo_Centro_Costo" })
                Borrar(vConexion, vTabla);
            var vCuenta = new TInsert(vConexion) { Table = "Catalogo" };
            vCuenta.Into("Empresa", new TValue(2655));
            vCuenta.Into("Cuenta", new TValue("2655-01"));
            vCuenta.Into("Nombre", new TValue("Salarios 2655"));
            Assert.True(vCuenta.Execute(), vCuenta.MSG_Error);
            // Catalogo's id is not inserted above, so it is read back; Rows[0] is that account
            // because Borrar left no other Catalogo row for 2655.
            var vQuery = new TQuery(vConexion);
            vQuery.Selected(new TField("A", "id"));
            vQuery.From(new TFrom("Catalogo", "A", true));
            vQuery.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(2655));
            Assert.True(vQuery.Open(), vQuery.MSG_Error);
            int vCtaId = vQuery.Data.Rows[0].Field<int>("id");
            var vCentro = new TInsert(vConexion) { Table = "Catalogo_Centro_Costo" };
            vCentro.Into("Empresa", new TValue(2655));
            // Cost center ID 7 is what the mapping stores; CC7 is the text the listing is expected
            // to show for it.
            vCentro.Into("ID", new TValue(7));
            vCentro.Into("Centro_Costo", new TValue("CC7"));
            vCentro.Into("Nombre", new TValue("Centro 7"));
            Assert.True(vCentro.Execute(), vCentro.MSG_Error);
            var vOficina = new TInsert(vConexion) { Table = "PL_Oficinas" };
            vOficina.Into("Empresa", new TValue(2655));
            vOficina.Into("Area", new TValue(1));
            vOficina.Into("Depto", new TValue(1));
            vOficina.Into("Seccion", new TValue(1));
            vOficina.Into("id", new TValue(1));
            Assert.True(vOficina.Execute(), vOficina.MSG_Error);
            // Two concepts, both pointing at the same catalog account; only concept 1 gets an
            // office mapping below.
            foreach (int vId in new[] { 1, 2 })
            {
                var vConcepto = new TInsert(vConexion) { Table = "PL_Ingresos_Deducciones" };
                vConcepto.Into("Empresa", new TValue(2655));
                vConcepto.Into("Id", new TValue(vId));
                vConcepto.Into("Tipo", new TValue("I"));
                vConcepto.Into("Nombre", new TValue("Concepto " + vId));
                vConcepto.Into("CtaContable", new TValue(vCtaId));
                Assert.True(vConcepto.Execute(), vConcepto.MSG_Error);
            }
            var vCtas = new TCtasOficinas(vConexion);
            // Maps concept 1 to the account and cost center 7 for office 1 in area 1, department
            // 1, section 1.
            vCtas.Cols = new TRegCtasOficinas { Empresa = 2655, Area = 1, Depto = 1, Seccion = 1, Oficina = 1, Ingreso = 1, Tipo = "I", CtaContable = vCtaId, Centro_Costo = 7, Usuario_Modifica = "" };
            Assert.True(vCtas.Guardar(), vCtas.MsgError);

            vCtas = new TCtasOficinas(vConexion);
            // Filter fields only, on a new instance, so nothing carries over from the save.
            vCtas.Cols = new TRegCtasOficinas { Empresa = 2655, Area = 1, Depto = 1, Seccion = 1, Oficina = 1, Tipo = "I" };
            Assert.True(vCtas.Listar_CtasOficinasContables(), vCtas.MsgError);
            Assert.Equal(new[] { 1, 2 }, vCtas.ColsList.Select(c => c.Ingreso).OrderBy(i => i));
            TRegCtasOficinas vSinCuenta = vCtas.ColsList.Single(c => c.Ingreso == 2);
            // Concept 2 has no row in Pl_CtasOficinas, and its -1 values mark that; its account
            // text matches the account its CtaContable points to in PL_Ingresos_Deducciones.
            Assert.Equal(-1, vSinCuenta.CtaContable);
            Assert.Equal(-1, vSinCuenta.DebeGuardar);
            Assert.Equal("2655-01", vSinCuenta.CtaContableStr);
            // Concept 1's cost center text matches ID 7 in Catalogo_Centro_Costo.
            Assert.Equal("CC7", vCtas.ColsList.Single(c => c.Ingreso == 1).Centro_CostoStr);
        }

        // Filtering the severance-advance headers by Estado returns only the headers in that state.
        [Fact]
        public void EncabezadoAdelantoCesantia_Listar_FiltraPorEstado()
        {
            var vConexion = Conexion();
            Borrar(vConexion, "Pl_Encabezado_AdelantoCesantia");
            var vEncabezado = new TEncabezadoAdelantoCesantia(vConexion);
            // The two headers share company, type and date and differ in Id and Estado, so Estado
            // is the only filtered field that can separate them.
            foreach (var (vId, vEstado) in new[] { (1, "P"), (2, "A") })
            {
                vEncabezado.Cols = new TRegEncabezadoAdelantoCesantia { Id = vId, Empresa = 2655, TipoPlanilla = 1, Fecha_Ejecucion = new DateTime(2024, 6, 30), Estado = vEstado, Usuario_Modifica = "" };
                Assert.True(vEncabezado.Guardar(), vEncabezado.MsgError);
            }

            vEncabezado = new TEncabezadoAdelantoCesantia(vConexion);
            // The expected { 2 } is the header saved with "A".
            Assert.True(vEncabezado.Listar(new ParamFilter { Empresa = 2655, Fecha = new DateTime(1900, 1, 1), Estado = "A" }), vEncabezado.MsgError);
            Assert.Equal(new[] { 2 }, vEncabezado.ColsList.Select(c => c.Id));
        }

        // Listing the holiday exceptions twice on one instance, the second time for another month, gives only that month's rows.
        [Fact]
        public void ExcepcionesFeriados_ListarDosVeces_SoloLaUltimaLista()
        {
            var vConexion = Conexion();
            var vBorrar = new TDelete(vConexion) { Table = "PL_ExcepcionesFeriados" };
            // This test uses company 2698 rather than 2655, so Borrar does not fit and the delete
            // is written out.
            vBorrar.Where(new TField("Empresa"), OperadoresFiltros.Igual, new TValue(2698));
            Assert.True(vBorrar.Execute(), vBorrar.MSG_Error);
            var vExcepciones = new TExcepcionesFeriados(vConexion);
            // Months 4 and 12, both on day 1, saved through one instance.
            foreach (int vMes in new[] { 4, 12 })
            {
                vExcepciones.Cols = new TRegExcepcionesFeriados { Empresa = 2698, Dia = 1, Mes = vMes, Nombre = "Feriado " + vMes, Usuario = "", Estado = true, Usuario_Modifica = "" };
                Assert.True(vExcepciones.Guardar(), vExcepciones.MsgError);
            }

            // A fresh instance lists April, then December; the expected { 12 } shows the second
            // call replaced the first list instead of adding to it.
            vExcepciones = new TExcepcionesFeriados(vConexion);
            Assert.True(vExcepciones.Listar(new ParamFilter { Empresa = 2698, Mes = 4 }), vExcepciones.MsgError);
            Assert.True(vExcepciones.Listar(new ParamFilter { Empresa = 2698, Mes = 12 }), vExcepciones.MsgError);
            Assert.Equal(new[] { 12 }, vExcepciones.ColsList.Select(c => c.Mes));
        }

        /// <summary>
        /// Resets company 2698's justification lines to one: employee 26981, Monday 3 June 2024, 8
        /// hours due and 6 worked. The line is added to ColsList and Guardar(98) saves the list;
        /// the ListKey test reads 98 back as JustificacionID, which the record itself never sets.
        /// </summary>
        static void JustificacionDetalle_Nuevo(Acceso_Generico pConexion)
        {
            var vBorrar = new TDelete(pConexion) { Table = "PLMarca_Justificacion_Horario_Detalle" };
            vBorrar.Where(new TField("Empresa"), OperadoresFiltros.Igual, new TValue(2698));
            Assert.True(vBorrar.Execute(), vBorrar.MSG_Error);
            var vDetalle = new THorarioMarcasJustificacionDeta(pConexion);
            vDetalle.ColsList.Add(new TRegHorarioMarcasJustificacionDeta { Empresa = 2698, Empleado = 26981, JustificacionDetalleID = 1, Semana = 23, Dia = "Lunes", FechaMarca = new DateTime(2024, 6, 3), Estado = "P", HorasLaborables = 8, HorasLaboradas = 6, Justificacion = "Cita medica" });
            Assert.True(vDetalle.Guardar(98), vDetalle.MsgError);
        }

        // A justification line that is stored is found by ListKey, with its own values.
        [Fact]
        public void HorarioMarcasJustificacionDeta_ListKey_LeeLaLineaGuardada()
        {
            var vConexion = Conexion();
            JustificacionDetalle_Nuevo(vConexion);

            var vDetalle = new THorarioMarcasJustificacionDeta(vConexion);
            vDetalle.Cols.Empresa = 2698;
            // Only Empresa is set on Cols; the helper leaves one line for 2698, so the values
            // checked are that line's.
            Assert.True(vDetalle.ListKey(), vDetalle.MsgError);
            Assert.Equal(26981, vDetalle.Cols.Empleado);
            // 98 was the argument to Guardar, not a field of the record added.
            Assert.Equal(98, vDetalle.Cols.JustificacionID);
            Assert.Equal("Lunes", vDetalle.Cols.Dia);
            Assert.Equal(6, vDetalle.Cols.HorasLaboradas);
        }

        // Listing the justification lines twice on one instance gives each line once.
        [Fact]
        public void HorarioMarcasJustificacionDeta_ListarDosVeces_NoDuplica()
        {
            var vConexion = Conexion();
            JustificacionDetalle_Nuevo(vConexion);

            var vDetalle = new THorarioMarcasJustificacionDeta(vConexion);
            // Listar takes no filter, so the count covers every company's lines in the table.
            Assert.True(vDetalle.Listar(), vDetalle.MsgError);
            int vLineas = vDetalle.ColsList.Count;
            Assert.True(vDetalle.Listar(), vDetalle.MsgError);
            // The second call must give the same count, not double it.
            Assert.Equal(vLineas, vDetalle.ColsList.Count);
            // Company 2698 still has only the one line the helper saved.
            Assert.Single(vDetalle.ColsList, c => c.Empresa == 2698);
        }
    }
}

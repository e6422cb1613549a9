/*
 * Tests the HR façade TRH on periodic personnel actions (incapacities, suspensions, permits,
 * vacations) and on surcharges, category revaluation, transfers, terminations, settlements,
 * children and informative action types, against the live database named by Registro.Cadena. Most
 * tests use company 15300 with one employee number per test; Escalar seeds rows the façade reads
 * or clears catalog ids before saving. Headers and lines come from Encabezado and Lineas, and the
 * save and apply calls write Numero back into the header object, which later calls and queries
 * then use.
 */
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using WELVAVEX.AccesoTablas;
using Xunit;

namespace WELVAVEX.ControlBusiness.Tests
{
    /// <summary>Jobs of the HR façade (TRH) on incapacities, suspensions, permits, vacations, surcharges, categories, transfers, terminations, settlements, children and informative action types (companies 15300-15399).</summary>
    public class RHAccionesTests : IClassFixture<Registro>
    {
        /// <summary>
        /// Also used as the catalog id for the incapacity type, category and informative action
        /// type these tests write.
        /// </summary>
        const int Empresa = 15300;
        readonly string _Llave;
        // Each run works with an employee of its own, so rows of earlier runs don't overlap.
        readonly int _Empleado = (int)(DateTime.Now.Ticks % 1000000) + 1;

        public RHAccionesTests(Registro pRegistro)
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

        /// <summary>
        /// Numero is left unset: the save and apply calls write the assigned number back into this
        /// object, and tests copy it into a second header to change the same action.
        /// </summary>
        TRegAccionPeriodicoEncabezado Encabezado(string pTipoAccion, string pTipo)
        {
            return new TRegAccionPeriodicoEncabezado
            {
                Empresa = Empresa, Empleado = _Empleado, TipoAccion = pTipoAccion, Tipo = pTipo, Estado = "A",
                Desde = new DateTime(2024, 2, 5), Hasta = new DateTime(2024, 2, 6), DiasAAplicar = 2, Motivo = "Inicial", Usuario_Modifica = "test"
            };
        }

        /// <summary>
        /// Two one-day lines covering the header's two days; Empresa, Empleado and Numero stay
        /// unset, and the vacation test sets them itself before saving each line.
        /// </summary>
        List<TRegAccionPeriodicoDetalle> Lineas()
        {
            return new List<TRegAccionPeriodicoDetalle>
            {
                new TRegAccionPeriodicoDetalle { Estado = "A", Desde = new DateTime(2024, 2, 5), Hasta = new DateTime(2024, 2, 5) },
                new TRegAccionPeriodicoDetalle { Estado = "A", Desde = new DateTime(2024, 2, 6), Hasta = new DateTime(2024, 2, 6) }
            };
        }

        [Fact]
        public void AplicarIncapacidad_GuardaElEncabezadoYMarcaAlEmpleadoSegunElTipo()
        {
            // Cleared first so Guardar writes this type afresh; the header's Tipo is Empresa as
            // text, tying the action to this type.
            Escalar("Delete From RH_TipoIncapacidad Where id = @p0", Empresa);
            Assert.Equal("", new TRH().TipoIncapacidad_Guardar(_Llave, new TRegTipoIncapacidad { id = Empresa, Tipo = "MAT", Descripcion = "Maternidad", Usuario_Modifica = "test" }));
            // The employee row is inserted directly so the apply call has an employee to mark.
            Escalar("Insert Into PL_Empleados (Empresa, Empleado, Nombre, Estado) Values (@p0, @p1, 'Ana', 'A')", Empresa, _Empleado);

            var encabezado = Encabezado("IN", Empresa.ToString());
            Assert.Equal("", new TRH().AccionPeriodicoEncabezado_AplicarIncapacidad(_Llave, true, encabezado, Lineas()));

            // With type MAT the employee's Incapacitado flag is expected to become M.
            Assert.Equal("M", Escalar("Select Incapacitado From PL_Empleados Where Empresa = @p0 And Empleado = @p1", Empresa, _Empleado));
            Assert.Contains(new TRH().Incapacidad_ConsultaIncapacidadEncabezado(_Llave, Empresa, "A", "IN"), i => i.Empleado == _Empleado && i.Numero == encabezado.Numero);
            // Both lines are expected saved in a state other than N.
            Assert.Equal(2, new TRH().AccionPeriodicoDetalle_ListarPorEstadoDistintoDe(_Llave, Empresa, encabezado.Numero, "N").Count);
        }

        [Fact]
        public void AplicarSuspension_ConNuevasFechasReemplazaLasLineas()
        {
            var encabezado = Encabezado("SU", "S");
            Assert.Equal("", new TRH().AccionPeriodicoEncabezado_AplicarSuspension(_Llave, true, encabezado, Lineas()));
            // Same Numero with a one-day range and only the first line: the second apply is
            // expected to replace the two lines, leaving one not in state N.
            var cambio = Encabezado("SU", "S");
            cambio.Numero = encabezado.Numero;
            cambio.Hasta = cambio.Desde;
            cambio.DiasAAplicar = 1;
            Assert.Equal("", new TRH().AccionPeriodicoEncabezado_AplicarSuspension(_Llave, true, cambio, Lineas().GetRange(0, 1)));

            Assert.Single(new TRH().AccionPeriodicoDetalle_ListarPorEstadoDistintoDe(_Llave, Empresa, encabezado.Numero, "N"));
            Assert.Contains(new TRH().Suspension_ConsultarSuspensionEncabezado(_Llave, Empresa, "A", "SU"), s => s.Empleado == _Empleado && s.Numero == encabezado.Numero);
        }

        [Fact]
        public void AplicarPermiso_SinCambioDeFechasSoloCambiaElMotivoYConservaLasLineas()
        {
            var encabezado = Encabezado("PE", "C");
            Assert.Equal("", new TRH().AccionPeriodicoEncabezado_AplicarPermiso(_Llave, true, encabezado, Lineas()));
            // Same Numero and dates but a new motive and 9 days, passed with false and no lines.
            var cambio = Encabezado("PE", "C");
            cambio.Numero = encabezado.Numero;
            cambio.Motivo = "Cita médica";
            cambio.DiasAAplicar = 9;
            Assert.Equal("", new TRH().AccionPeriodicoEncabezado_AplicarPermiso(_Llave, false, cambio, new List<TRegAccionPeriodicoDetalle>()));

            var guardado = new TRH().AccionPeriodicoEncabezado_Consulta(_Llave, Empresa, _Empleado, encabezado.Numero);
            // Motive and days go in one string so one assertion checks both: the motive changes
            // but DiasAAplicar stays 2, and the two lines remain.
            Assert.Equal("Cita médica 2", guardado.Motivo + " " + guardado.DiasAAplicar.ToString("0"));
            Assert.Equal(2, new TRH().AccionPeriodicoDetalle_ListarPorEstadoDistintoDe(_Llave, Empresa, encabezado.Numero, "N").Count);
        }

        [Fact]
        public void AnularVacaciones_AnulaElEncabezadoYSusLineasActivas()
        {
            // Saved through the plain Guardar calls rather than an apply call, with Tipo -1.
            var encabezado = Encabezado("VA", "-1");
            Assert.Equal("", new TRH().AccionPeriodicoEncabezado_Guardar(_Llave, encabezado));
            foreach (var linea in Lineas())
            {
                // Lines saved one by one need the header's company, employee and number set by
                // hand.
                linea.Empresa = Empresa; linea.Empleado = _Empleado; linea.Numero = encabezado.Numero;
                Assert.Equal("", new TRH().AccionPeriodicoDetalle_Guardar(_Llave, linea));
            }

            Assert.Equal("", new TRH().AnularVacaciones(_Llave, Empresa, _Empleado, encabezado.Numero, encabezado.Desde, encabezado.Hasta, "P"));

            Assert.Equal("N", new TRH().AccionPeriodicoEncabezado_Consulta(_Llave, Empresa, _Empleado, encabezado.Numero).Estado);
            // An empty result comes back as a single entry whose MsgError is No hay datos por
            // mostrar, so Single here means no line remains outside state N.
            Assert.Equal("No hay datos por mostrar", Assert.Single(new TRH().AccionPeriodicoDetalle_ListarPorEstadoDistintoDe(_Llave, Empresa, encabezado.Numero, "N")).MsgError);
        }

        [Fact]
        public void Recargos_SeConsultanPorElEstadoDeSuAccionPersonal()
        {
            // Company 15301 holds personnel action 1 active and 2 annulled (N); each gets a
            // surcharge, and the query by state A is expected to return only number 1.
            const int EmpresaRecargos = 15301;
            Escalar("Insert Into RH_AccionPersonal (Empresa, Empleado, Numero, Tipo, Estado) Values (@p0, @p1, 1, 'RE', 'A'), (@p0, @p1, 2, 'RE', 'N')", EmpresaRecargos, _Empleado);
            foreach (int numero in new[] { 1, 2 })
                Assert.Equal("", new TRH().Recargos_Guardar(_Llave, new TRegRecargos { empresa = EmpresaRecargos, empleado = _Empleado, numero = numero, Desde = new DateTime(2024, 4, 1), Planillas = 2, Tipo = "M", Monto = 5000, Usuario_Modifica = "test" }));

            var activos = new TRH().Recargos_ConsultarDetalleRecargos(_Llave, EmpresaRecargos, "A").FindAll(r => r.empleado == _Empleado);
            Assert.Equal(1, Assert.Single(activos).numero);
        }

        [Fact]
        public void RevaluacionCategoria_SubeElMinimoEnPorcentajeSinTocarElMaximo()
        {
            Escalar("Delete From PL_Categoria Where id = @p0; Insert Into PL_Categoria (id, Descripcion, SalMinimo, SalRecomendado, SalMaximo, Usuario_Modifica, Usuario_Fecha_Actualiza) Values (@p0, 'Operario', 1000, 1500, 2000, 'test', GetDate())", Empresa);

            // Percentage P of 10 on category id Empresa: minimum 1000 × 1.10 = 1100, while the
            // maximum is expected to stay 2000.
            Assert.Equal("", new TRH().RevaluacionCategoria(_Llave, Empresa, Empresa, "P", 10, true, false, "", "test"));

            Assert.Equal("1100 2000", Convert.ToDecimal(Escalar("Select SalMinimo From PL_Categoria Where id = @p0", Empresa)).ToString("0") + " " + Convert.ToDecimal(Escalar("Select SalMaximo From PL_Categoria Where id = @p0", Empresa)).ToString("0"));
        }

        [Fact]
        public void Traslado_GuardarYConsultarPorNumero()
        {
            // AreaDestino is numero + 1, so action 1 goes to area 2 and action 2 to area 3;
            // reading 3 back shows the query picked by number.
            foreach (int numero in new[] { 1, 2 })
                Assert.Equal("", new TRH().Traslado_Guardar(_Llave, new TRegTraslado { Empresa = Empresa, Empleado = _Empleado, Numero = numero, AreaOrigen = 1, AreaDestino = numero + 1, Usuario_Modifica = "test" }));

            var traslado = new TRH().Traslados_Consulta(_Llave, Empresa, _Empleado, 2);
            Assert.Equal(3, traslado.AreaDestino);
        }

        [Fact]
        public void Cese_GuardarYConsultarPorNumero()
        {
            // Tipo R1 and R2 differ per number, so R2 shows the query returned action 2.
            foreach (int numero in new[] { 1, 2 })
                Assert.Equal("", new TRH().Cese_Guardar(_Llave, new TRegCese { Empresa = Empresa, Empleado = _Empleado, Numero = numero, Tipo = "R" + numero, Fecha = new DateTime(2024, 6, 30), DiasAplicar = numero, Usuario_Modifica = "test" }));

            var cese = new TRH().Cese_Consulta(_Llave, Empresa, _Empleado, 2);
            Assert.Equal("R2", cese.Tipo);
        }

        [Fact]
        public void LiquidarEmpleado_PasaLaPreliquidacionALaLiquidacionNumerada()
        {
            // Preliquidation amounts the settlement is expected to carry over.
            Assert.Equal("", new TRH().PreLiquidacion_Guardar(_Llave, new TRegPreLiquidacion { Empresa = Empresa, Empleado = _Empleado, Tipo = 1, Fecha_Ingreso = new DateTime(2020, 1, 6), TotalCesantia = 300000, MontoLiq = 450000, Motivo = "Renuncia" }));

            // Success here is the text True, not the empty string the other calls return.
            Assert.Equal("True", new TRH().LiquidarEmpleado(_Llave, Empresa, _Empleado, "Ana", new DateTime(2024, 6, 30), false, "test"));

            // The settlement number is read from the table, since the call returns only the flag.
            int numero = Convert.ToInt32(Escalar("Select Numero From USP_Cnf_Liquidacion Where Empresa = @p0 And Empleado = @p1", Empresa, _Empleado));
            var liquidacion = new TRH().Liquidacion_Consulta(_Llave, Empresa, _Empleado, numero);
            // Amounts come from the preliquidation and Fecha_Salida from the date passed to
            // LiquidarEmpleado.
            Assert.Equal("450000 300000 2024-06-30", liquidacion.MontoLiq.ToString("0") + " " + liquidacion.TotalCesantia.ToString("0") + " " + liquidacion.Fecha_Salida.ToString("yyyy-MM-dd"));
        }

        [Fact]
        public void Hijos_GuardarReemplazaLosHijosDelEmpleado()
        {
            var primeros = new List<TRegHijos> { new TRegHijos { Empresa = Empresa, Empleado = _Empleado, Linea = 1, Nombre = "Luis", Fec_Nacimiento = new DateTime(2015, 3, 1) }, new TRegHijos { Empresa = Empresa, Empleado = _Empleado, Linea = 2, Nombre = "Eva", Fec_Nacimiento = new DateTime(2018, 7, 9) } };
            Assert.Equal("", new TRH().Hijos_Guardar(_Llave, Empresa, _Empleado, primeros));
            // Saving a list with only Eva is expected to drop Luis, so the save replaces the
            // employee's whole set rather than adding to it.
            Assert.Equal("", new TRH().Hijos_Guardar(_Llave, Empresa, _Empleado, primeros.GetRange(1, 1)));

            var hijos = new TRH().Hijos_Lista(_Llave, new ParamFilter { Empresa = Empresa, Empleado = _Empleado });
            Assert.Equal("Eva", Assert.Single(hijos).Nombre);
        }

        [Fact]
        public void TipoAccionInformativa_GuardarYListar()
        {
            // Cleared first so the save writes id Empresa afresh and the consult reads that row.
            Escalar("Delete From RH_TipoAccionInformativa Where id = @p0", Empresa);
            Assert.Equal("", new TRH().TipoAccionInformativa_Guardar(_Llave, new TRegTipoAccionInformativa { id = Empresa, nombre = "Felicitación", Usuario_Modifica = "test" }));

            Assert.Equal("Felicitación", new TRH().TipoAccionInformativa_Consulta(_Llave, Empresa).nombre);
        }
    }
}

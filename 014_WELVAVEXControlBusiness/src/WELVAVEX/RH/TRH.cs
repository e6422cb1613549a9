using System;
using System.Linq;
using System.Collections.Generic;
using System.Data;
using WELVAVEX.AccesoTablas;
using WELVAVEX.Planillas;

namespace WELVAVEX.RH
{
    /// <summary>
    /// Processes of human resources over several tables: cancelling vacations, revaluing a salary
    /// category, retroactive raises and the severance calculation. Each answers true or false and
    /// leaves the reason of a failure in MsgError; ColsList holds the rows of the calculation.
    /// </summary>
    public class TRH : TManagerTable
    {
        public List<TRegCalculoLiquidacion> ColsList { get; set; }

        public TRH(Acceso_Generico pConexion) : base(pConexion)
        {
            ColsList = new List<TRegCalculoLiquidacion>();
            MsgError = "";
        }

        bool Fallo(string pMensaje)
        {
            MsgError = pMensaje;
            return false;
        }

        /// <summary>
        /// Cancels ("N") a vacation action: with Version "V" the personnel action itself, otherwise
        /// the periodic header and its lines that are still active ("A").
        /// </summary>
        public bool AnularVacaciones(int pEmpresa, int pEmpleado, int pNumero, DateTime pDesde, DateTime pHasta, string pVersion)
        {
            if (pVersion == "V")
            {
                TAccionPersonal accion = new TAccionPersonal(_Transaccion.Conexion);
                accion.cols.Empresa = pEmpresa;
                accion.cols.Empleado_id = pEmpleado;
                accion.cols.Numero = pNumero;
                accion.cols.Estado = "N";
                return accion.ActualizarEstado() || Fallo(accion.MsgError);
            }
            TAccionPeriodicoEncabezado encabezado = new TAccionPeriodicoEncabezado(_Transaccion.Conexion);
            encabezado.Cols.Empresa = pEmpresa;
            encabezado.Cols.Empleado = pEmpleado;
            encabezado.Cols.Numero = pNumero;
            encabezado.Cols.Estado = "N";
            if (!encabezado.Anular()) return Fallo(encabezado.MsgError);
            TAccionPeriodicoDetalle detalle = new TAccionPeriodicoDetalle(_Transaccion.Conexion);
            detalle.Cols.Empresa = pEmpresa;
            detalle.Cols.Empleado = pEmpleado;
            detalle.Cols.Numero = pNumero;
            detalle.Cols.Estado = "N";
            detalle.Cols.EstadoAct = "A";
            return detalle.AnularGral() || Fallo(detalle.MsgError);
        }

        /// <summary>
        /// Raises the minimum (pChkMin) and the maximum (pChkMax) salary of the category by pValor:
        /// an amount when pIndMontoPorc is "M", a percentage otherwise.
        /// </summary>
        public bool RevaluacionCategoria(int pEmpresa, int pCategoria, string pIndMontoPorc, decimal pValor, bool pChkMin, bool pChkMax, string pMsg, string pUsuario)
        {
            TCategoria categoria = new TCategoria(_Transaccion.Conexion);
            categoria.Cols.id = pCategoria;
            if (!categoria.ListKey()) return Fallo(categoria.MsgError);
            Func<decimal, decimal> revaluar = salario => pIndMontoPorc == "M" ? salario + pValor : salario + salario * pValor / 100;
            if (pChkMin) categoria.Cols.SalMinimo = revaluar(categoria.Cols.SalMinimo);
            if (pChkMax) categoria.Cols.SalMaximo = revaluar(categoria.Cols.SalMaximo);
            categoria.Cols.Usuario_Modifica = pUsuario;
            return categoria.Modificar() || Fallo(categoria.MsgError);
        }

        /// <summary>The employee's row of PL_Empleados with the named columns, or null when it is not there.</summary>
        DataRow Empleado(int pEmpresa, int pEmpleado, params string[] pCampos)
        {
            TQuery smt = new TQuery(_Transaccion.Conexion);
            foreach (string campo in pCampos)
                smt.Selected(new TField("A", campo));
            smt.From(new TFrom("PL_Empleados", "A", true));
            smt.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(pEmpresa));
            smt.Where(new TField("A", "Empleado"), OperadoresFiltros.Igual, new TValue(pEmpleado));
            if (!smt.Open())
                throw new Exception(smt.MSG_Error);
            return smt.Data.Rows.Count > 0 ? smt.Data.Rows[0] : null;
        }

        /// <summary>
        /// Raises the employee's salary back to pDesde, as a raise of Tipo "R": the new salary is the
        /// current one plus pValor percent (pIndPorcMontoSal "P"), plus the amount pValor ("M"), or
        /// pValor itself (any other), as AumentoSalarial_Aplicar does. It records an "AU" personnel
        /// action (comment pProposito) and the raise under its number, writes the new salary (daily
        /// and hourly from the work-schedule type; the foreign amount at the general parameters' rate
        /// when the salary is in currency 1), and for every ordinary-salary line (concept Ordinario
        /// of the payroll parameters) of each payroll paid since pDesde a row of
        /// RH_AumentosRetroactivos: ValorAnterior what was paid, ValorActual the same in the
        /// proportion of the new salary to the old, to be paid in the payroll now open.
        /// </summary>
        public bool AumentoRetroActivo(int pEmpresa, DateTime pDesde, string pProposito, int pEmpleado, string pIndPorcMontoSal, decimal pValor, string pUsuario)
        {
            try
            {
                DataRow empleado = Empleado(pEmpresa, pEmpleado, "SalarioBase", "TipoPlanilla", "TipoJornada", "Moneda_Salario");
                if (empleado == null) return Fallo("No se encontró el empleado " + pEmpleado);
                decimal anterior = Convert.ToDecimal(empleado["SalarioBase"]);
                int tipoPlanilla = Convert.ToInt32(empleado["TipoPlanilla"]);
                decimal nuevo = pIndPorcMontoSal == "P" ? Math.Round(anterior + anterior * pValor / 100, 3) : pIndPorcMontoSal == "M" ? anterior + pValor : pValor;

                TTipoJornada jornada = new TTipoJornada(_Transaccion.Conexion);
                jornada.Cols.Id = Convert.ToInt32(empleado["TipoJornada"]);
                if (!jornada.ListKey()) return Fallo("Error en Carga de TTipoJornada " + jornada.MsgError);
                decimal extranjera = 0;
                if (Convert.ToInt32(empleado["Moneda_Salario"]) == 1)
                {
                    TParametrosGenerales generales = new TParametrosGenerales(_Transaccion.Conexion);
                    generales.Cols.ID = pEmpresa;
                    if (!generales.ListKey()) return Fallo(generales.MsgError);
                    extranjera = nuevo / generales.Cols.Tipo_Cambio;
                }

                TAccionPersonal accion = new TAccionPersonal(_Transaccion.Conexion);
                accion.cols = new TRegAccionPersonal { Empresa = pEmpresa, Empleado_id = pEmpleado, Tipo = "AU", Fecha = DateTime.Now.ToString("yyyy/MM/dd"), Comentario = pProposito, Estado = "A", Usuario_Modifica = pUsuario };
                if (!accion.Guardar()) return Fallo(accion.MsgError);
                TAumentos aumento = new TAumentos(_Transaccion.Conexion);
                aumento.Cols = new TRegAumento { Empresa = pEmpresa, Empleado = pEmpleado, Numero = accion.cols.Numero, Tipo = "R", SalarioAnterior = anterior, SalarioActual = nuevo, Usuario_Modifica = pUsuario, Usuario_Fecha_Actualiza = DateTime.Now };
                if (!aumento.Guardar()) return Fallo(aumento.MsgError);
                TEmpleado salario = new TEmpleado(_Transaccion.Conexion);
                salario.cols = new TRegEmpleado { Empresa = pEmpresa, Empleado = pEmpleado, SalarioBase = nuevo, SalDia = Math.Round(nuevo / (decimal)jornada.Cols.DiasPeriodo, 3), SalHora = Math.Round(nuevo / (decimal)jornada.Cols.HorasPeriodo, 3), Salario_Base_Extranjera = extranjera, Usuario_Modifica = pUsuario };
                if (!salario.ActualizarSalario()) return Fallo(salario.MsgError);

                TJoin pagada = new TJoin(TTipoJoin.Inner, "pl_TipoPlanillaHisto", "H");
                pagada.Where(new TField("H", "empresa"), OperadoresFiltros.Igual, new TField("S", "empresa"));
                pagada.Where(new TField("H", "TipoPlanilla"), OperadoresFiltros.Igual, new TField("S", "TipoPlanilla"));
                pagada.Where(new TField("H", "NumNomina"), OperadoresFiltros.Igual, new TField("S", "NumNomina"));
                TJoin parametros = new TJoin(TTipoJoin.Inner, "PL_ParametrosPlanilla", "P");
                parametros.Where(new TField("P", "Empresa"), OperadoresFiltros.Igual, new TField("S", "empresa"));
                parametros.Where(new TField("P", "Ordinario"), OperadoresFiltros.Igual, new TField("S", "IngresoDeduccion"));
                TJoin abierta = new TJoin(TTipoJoin.Inner, "PL_TipoPlanilla", "T");
                abierta.Where(new TField("T", "empresa"), OperadoresFiltros.Igual, new TField("S", "empresa"));
                abierta.Where(new TField("T", "tipoplanilla"), OperadoresFiltros.Igual, new TField("S", "TipoPlanilla"));
                TQuery lineas = new TQuery(_Transaccion.Conexion);
                lineas.Selected(new TField("S", "NumNomina"));
                lineas.Selected(new TField("S", "IngresoDeduccion"));
                lineas.Selected(new TField("S", "Tipo"));
                lineas.Selected(new TField("S", "Monto"));
                lineas.Selected(new TField("T", "NumNomina", "NumNominaAplica"));
                lineas.From(new TFrom("PL_SalarioHisto", "S", true));
                lineas.From(pagada);
                lineas.From(parametros);
                lineas.From(abierta);
                lineas.Where(new TField("S", "empresa"), OperadoresFiltros.Igual, new TValue(pEmpresa));
                lineas.Where(new TField("S", "empleado"), OperadoresFiltros.Igual, new TValue(pEmpleado));
                lineas.Where(new TField("S", "TipoPlanilla"), OperadoresFiltros.Igual, new TValue(tipoPlanilla));
                lineas.Where(new TField("S", "Tipo"), OperadoresFiltros.Igual, new TValue("I"));
                lineas.Where(new TField("H", "Desde"), OperadoresFiltros.MayorOIgual, new TValue(pDesde.Date));
                if (!lineas.Open()) return Fallo(lineas.MSG_Error);
                foreach (DataRow linea in lineas.Data.Rows)
                {
                    decimal pagado = Convert.ToDecimal(linea["Monto"]);
                    TAumentosRetroActivos retroactivo = new TAumentosRetroActivos(_Transaccion.Conexion);
                    retroactivo.Cols = new TRegAumentosRetroactivos
                    {
                        Empresa = pEmpresa, TipoPlanillaAplica = tipoPlanilla, NumNominaAplica = Convert.ToInt32(linea["NumNominaAplica"]),
                        Empleado = pEmpleado, NumeroAP = accion.cols.Numero, TipoPlanilla = tipoPlanilla, NumNomina = Convert.ToInt32(linea["NumNomina"]),
                        IngresoDeduccion = Convert.ToInt32(linea["IngresoDeduccion"]), Tipo = Convert.ToString(linea["Tipo"]),
                        ValorAnterior = pagado, ValorActual = Math.Round(pagado * nuevo / anterior, 2)
                    };
                    if (!retroactivo.Guardar()) return Fallo(retroactivo.MsgError);
                }
                return true;
            }
            catch (Exception ex)
            {
                return Fallo(ex.Message);
            }
        }

        /// <summary>
        /// The months of the salary book (Pl_LibroSalarios) of the employee from the month of
        /// fec_IniCesantia to that of pFecha, oldest first: Monto what the month earned (for a salary
        /// in currency 1 its foreign amount at pTipoCambio), its days worked and MontoDia = Monto / 30,
        /// the daily salary TEmpleado.ConsultarSalarioPorDia takes from the book. Each row also carries
        /// MontoVaca, the vacation balance (DiasVac) at the average daily salary, and MontoCesa, the days
        /// (Valor) of the severance range (PL_TablaLiquidacion) whose Desde-Hasta holds the days of service
        /// at the same average, taken over the last BasePromedioDias / 30 months of the range (all of
        /// them when 0). On failure ColsList holds one row with the reason.
        /// </summary>
        public bool CalcularLiquidacion(int pEmpresa, int pEmpleado, DateTime pFecha, decimal pTipoCambio)
        {
            ColsList = new List<TRegCalculoLiquidacion>();
            try
            {
                DataRow empleado = Empleado(pEmpresa, pEmpleado, "fec_IniCesantia", "Moneda_Salario", "DiasVac");
                if (empleado == null) return FalloLiquidacion("No se encontró el empleado " + pEmpleado);
                DateTime inicio = empleado["fec_IniCesantia"] == DBNull.Value ? new DateTime(1900, 1, 1) : Convert.ToDateTime(empleado["fec_IniCesantia"]);
                bool extranjera = Convert.ToInt32(empleado["Moneda_Salario"]) == 1;
                TQuery smt = new TQuery(_Transaccion.Conexion);
                smt.Selected(new TField("A", "Ano"));
                smt.Selected(new TField("A", "Mes"));
                smt.Selected(new TField("A", "Ingresos"));
                smt.Selected(new TField("A", "Ingresos_Moneda_Extranjera"));
                smt.Selected(new TField("A", "DiasLaborados"));
                smt.From(new TFrom("Pl_LibroSalarios", "A", true));
                smt.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(pEmpresa));
                smt.Where(new TField("A", "Empleado"), OperadoresFiltros.Igual, new TValue(pEmpleado));
                smt.Where(new TField("", "Ano * 100 + Mes"), OperadoresFiltros.MayorOIgual, new TValue(inicio.Year * 100 + inicio.Month));
                smt.Where(new TField("", "Ano * 100 + Mes"), OperadoresFiltros.MenorOIgual, new TValue(pFecha.Year * 100 + pFecha.Month));
                smt.OrdenBy("A", "Ano", TipoOrden.Ascendente);
                smt.OrdenBy("A", "Mes", TipoOrden.Ascendente);
                if (!smt.Open()) return FalloLiquidacion(smt.MSG_Error);
                if (smt.Data.Rows.Count == 0) return FalloLiquidacion("No hay datos por mostrar");
                foreach (DataRow mes in smt.Data.Rows)
                {
                    decimal monto = extranjera ? Convert.ToDecimal(mes["Ingresos_Moneda_Extranjera"]) * pTipoCambio : Convert.ToDecimal(mes["Ingresos"]);
                    TRegCalculoLiquidacion fila = new TRegCalculoLiquidacion { Ano = Convert.ToInt32(mes["Ano"]), Mes = Convert.ToInt32(mes["Mes"]), Monto = monto, MontoDia = Math.Round(monto / 30, 2), DiasLaborados = Convert.ToDecimal(mes["DiasLaborados"]) };
                    fila.Periodo = fila.Ano + "/" + fila.Mes.ToString("00");
                    ColsList.Add(fila);
                }
                int dias = (pFecha.Date - inicio.Date).Days;
                TQuery rango = new TQuery(_Transaccion.Conexion);
                rango.Selected(new TField("A", "Valor"));
                rango.Selected(new TField("A", "BasePromedioDias"));
                rango.From(new TFrom("PL_TablaLiquidacion", "A", true));
                rango.Where(new TField("A", "Desde"), OperadoresFiltros.MenorOIgual, new TValue(dias));
                rango.Where(new TField("A", "Hasta"), OperadoresFiltros.MayorOIgual, new TValue(dias));
                rango.OrdenBy("A", "Tipo", TipoOrden.Ascendente);
                if (!rango.Open()) return FalloLiquidacion(rango.MSG_Error);
                decimal valor = rango.Data.Rows.Count > 0 ? Convert.ToDecimal(rango.Data.Rows[0]["Valor"]) : 0;
                int meses = rango.Data.Rows.Count > 0 ? (int)(Convert.ToDecimal(rango.Data.Rows[0]["BasePromedioDias"]) / 30) : 0;
                List<TRegCalculoLiquidacion> promedio = meses > 0 ? ColsList.Skip(Math.Max(0, ColsList.Count - meses)).ToList() : ColsList;
                decimal diario = Math.Round(promedio.Average(f => f.MontoDia), 2);
                decimal vacaciones = empleado["DiasVac"] == DBNull.Value ? 0 : Convert.ToDecimal(empleado["DiasVac"]);
                foreach (TRegCalculoLiquidacion fila in ColsList)
                {
                    fila.MontoVaca = Math.Round(vacaciones * diario, 2);
                    fila.MontoCesa = Math.Round(valor * diario, 2);
                }
                return true;
            }
            catch (Exception ex)
            {
                return FalloLiquidacion(ex.Message);
            }
        }

        bool FalloLiquidacion(string pMensaje)
        {
            Fallo(pMensaje);
            ColsList = new List<TRegCalculoLiquidacion> { new TRegCalculoLiquidacion { MsgError = MsgError } };
            return false;
        }
    }
}

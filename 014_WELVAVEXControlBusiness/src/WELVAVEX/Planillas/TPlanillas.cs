using System;
using System.Collections.Generic;
using System.Data;
using System.Reflection;
using WELVAVEX.AccesoTablas;
using WELVAVEX.Mensajes;

namespace WELVAVEX.Planillas
{
    /// <summary>
    /// The payroll processes (calculation, cut, close, accounting entry, bonuses, advances,
    /// social-security report). Each one runs its database procedure with the values of Cols the
    /// façade sets; the procedures are not in the sources (README). A failure returns false and
    /// leaves the reason in MsgError.
    /// </summary>
    public class TPlanillas : TManagerTable
    {
        #region Variables
        public TRegPlanilla Cols { get; set; }
        public List<TRegErrores> ColsListE { get; set; }
        private DataTable _Resultado;
        #endregion Variables

        #region Constructor
        public TPlanillas(Acceso_Generico pConexion)
            : base(pConexion)
        {
            this.Cols = new TRegPlanilla();
            this.ColsListE = new List<TRegErrores>();
            this.MsgError = "";
        }
        #endregion

        #region Procesos
        public Boolean GenerarPlanilla()
        {
            return Ejecutar("PL_GenPlanilla", MethodBase.GetCurrentMethod().Name, false, Cols.Empresa, Cols.TipoPlanilla, Cols.Periodicidad, Cols.UltimaMes);
        }

        public Boolean GenerarCortePlanilla()
        {
            return Ejecutar("PL_GenCortePlanilla", MethodBase.GetCurrentMethod().Name, false, Cols.Empresa, Cols.TipoPlanilla, Cols.NumNomina, Cols.FechaDesde, Cols.FechaHasta, Cols.UltimaMes);
        }

        public Boolean GenerarCierrePlanilla()
        {
            return Ejecutar("PL_GenCierrePlanilla", MethodBase.GetCurrentMethod().Name, false, Cols.Empresa, Cols.TipoPlanilla, Cols.Periodicidad, Cols.NumNomina, Cols.DiasPeriodo, Cols.HrsPeriodo, Cols.FechaDesde, Cols.FechaHasta, Cols.UltimaMes);
        }

        public Boolean GenerarAsiento()
        {
            return Ejecutar("PL_GenAsiento", MethodBase.GetCurrentMethod().Name, false, Cols.Empresa, Cols.TipoPlanilla, Cols.Periodicidad, Cols.NumNomina, Cols.FechaDesde, Cols.FechaHasta, Cols.SegundaPlanilla);
        }

        public Boolean GenerarSicere()
        {
            return Ejecutar("PL_GenSicere", MethodBase.GetCurrentMethod().Name, false, Cols.Empresa, Cols.FechaDesde, Cols.FechaHasta, Cols.UltimaMes);
        }

        public Boolean GenerarAdelantoCesantia()
        {
            return Ejecutar("PL_GenAdelantoCesantia", MethodBase.GetCurrentMethod().Name, false, Cols.Empresa, Cols.TipoPlanilla, Cols.Fecha_Ejecucion);
        }

        public Boolean GenerarDedNoAplicadas()
        {
            return Ejecutar("PL_GenDedNoAplicadas", MethodBase.GetCurrentMethod().Name, false, Cols.Empresa, Cols.TipoPlanilla, Cols.NumNomina);
        }

        public Boolean GenerarAdelanto()
        {
            return Ejecutar("PL_GenAdelanto", MethodBase.GetCurrentMethod().Name, false, Cols.Empresa, Cols.TipoPlanilla, Cols.NumNomina);
        }

        public Boolean GenerarAguinaldo()
        {
            return Ejecutar("PL_GenAguinaldo", MethodBase.GetCurrentMethod().Name, false, Cols.Empresa, Cols.TipoPlanilla, Cols.NumNomina, Cols.AnoIni, Cols.MesIni, Cols.AnoFin, Cols.MesFin, Cols.Usuario_ID);
        }

        public Boolean GenerarBono14()
        {
            return Ejecutar("PL_GenBono14", MethodBase.GetCurrentMethod().Name, false, Cols.Empresa, Cols.TipoPlanilla, Cols.NumNomina, Cols.AnoIni, Cols.MesIni, Cols.AnoFin, Cols.MesFin, Cols.Usuario_ID);
        }

        /// <summary>
        /// Checks the payroll accounts of the company before the entry is made: each row the
        /// procedure returns (id, MsgError) goes to ColsListE; an empty list means nothing to report.
        /// </summary>
        public Boolean GenerarAsientoValidacion()
        {
            this.ColsListE = new List<TRegErrores>();
            if (!Ejecutar("PL_GenAsientoValidacion", MethodBase.GetCurrentMethod().Name, true, Cols.Empresa))
                return false;
            if (_Resultado != null)
            {
                foreach (DataRow Fila in _Resultado.Rows)
                {
                    TRegErrores Reg = new TRegErrores();
                    Reg.id = Convert.ToInt32(Fila[0]);
                    Reg.MsgError = Convert.ToString(Fila[1]);
                    this.ColsListE.Add(Reg);
                }
            }
            return true;
        }

        /// <summary>
        /// Average of the employee's amounts of the movement type over the last pCantidadMeses
        /// months, as the procedure's first value; 0 when it gives none.
        /// </summary>
        public Decimal ObtenerSalarioPromedioPorMesYTipoMov(int pEmpresa, int pEmpleado, int pTipoPlanilla, string pTipoMovimiento, int pCantidadMeses)
        {
            if (!Ejecutar("PL_SalarioPromedioPorMesYTipoMov", MethodBase.GetCurrentMethod().Name, true, pEmpresa, pEmpleado, pTipoPlanilla, pTipoMovimiento, pCantidadMeses))
                throw new Exception(this.MsgError);
            if (_Resultado == null || _Resultado.Rows.Count == 0 || _Resultado.Rows[0][0] == DBNull.Value)
                return 0;
            return Convert.ToDecimal(_Resultado.Rows[0][0]);
        }
        #endregion Procesos

        /// <summary>
        /// Runs pProcedimiento with the values in the given order; with pResultado its rows are
        /// left in _Resultado.
        /// </summary>
        private Boolean Ejecutar(string pProcedimiento, string pMetodo, Boolean pResultado, params object[] pValores)
        {
            try
            {
                TStoreProcedure procedure = new TStoreProcedure(_Transaccion.Conexion);
                procedure.ResultData = pResultado;
                procedure.SpName = pProcedimiento;
                foreach (object Valor in pValores)
                {
                    procedure.Param(new TValue(Valor), TTipoParamSP.Input);
                }
                if (procedure.Execute())
                {
                    _Resultado = procedure.Data;
                    this.MsgError = "";
                    return true;
                }
                Metodos.Save_Msg(this, procedure.MSG_Error, pMetodo);
                this.MsgError = procedure.MSG_Error;
                return false;
            }
            catch (Exception Ex)
            {
                Metodos.Save_Msg(this, Ex.Message, pMetodo);
                this.MsgError = Ex.Message;
                return false;
            }
        }
    }
}

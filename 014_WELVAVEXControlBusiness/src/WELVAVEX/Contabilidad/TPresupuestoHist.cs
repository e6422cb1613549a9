using System;
using WELVAVEX.AccesoTablas;
using WELVAVEX.Generales;

namespace WELVAVEX.Contabilidad
{
    /// <summary>Rows of CB_PresupuestoHist, one TRegPresupuestoHist each: the budget of a closed fiscal year.</summary>
    public partial class TPresupuestoHist : TTablaRegistros<TRegPresupuestoHist>
    {
        public TPresupuestoHist(Acceso_Generico pConexion) : base(pConexion, "CB_PresupuestoHist", "Empresa", "InicioPeriodo", "Cuenta", "Centro_Costo") { }

        /// <summary>Copies each budget row of Cols.Empresa (Saldo_01..Saldo_12, slot for slot) for the year Cols.InicioPeriodo to Cols.FinPeriodo.</summary>
        public bool GuardarDesdePresupuesto()
        {
            TRegPresupuestoHist periodo = Cols;
            var presupuesto = new TPresupuesto(_Transaccion.Conexion);
            if (!presupuesto.Listar(new ParamFilter { Empresa = periodo.Empresa }))
                return presupuesto.MsgError == "No hay datos por mostrar" || Fallo(presupuesto.MsgError, "GuardarDesdePresupuesto");
            foreach (TRegPresupuesto fila in presupuesto.ColsList)
            {
                Cols = new TRegPresupuestoHist { Empresa = periodo.Empresa, InicioPeriodo = periodo.InicioPeriodo, FinPeriodo = periodo.FinPeriodo, Cuenta = fila.Cuenta, Centro_Costo = fila.Centro_Costo, Fecha_Actualizacion = DateTime.Now };
                TSaldos.Copiar(fila, Cols);
                if (!Guardar())
                    return false;
            }
            Cols = periodo;
            return true;
        }
    }
}

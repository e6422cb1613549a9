/*
 * Copies the live cost-centre balances of one company into the history table, one history row per
 * row of CB_CatalogoXCentroCosto. The caller sets Empresa, InicioPeriodo and FinPeriodo in Cols.
 * GuardarDesdeCentroCosto then lists the live rows through a TCatalogoXCentroCosto on the same
 * connection, builds and saves each history row in turn, and finally puts the caller's period back
 * in Cols.
 */
using System;
using WELVAVEX.AccesoTablas;
using WELVAVEX.Generales;

namespace WELVAVEX.Contabilidad
{
    /// <summary>Rows of CB_CatalogoXCentroCostoHist, one TRegCatalogoxCentroCostoHist each: balances by cost centre of a closed fiscal year.</summary>
    public partial class TCatalogoxCentroCostoHist : TTablaRegistros<TRegCatalogoxCentroCostoHist>
    {
        /// <summary>
        /// The key adds InicioPeriodo to company, account and centre, so each account-centre pair
        /// gets one row per closed year.
        /// </summary>
        public TCatalogoxCentroCostoHist(Acceso_Generico pConexion) : base(pConexion, "CB_CatalogoXCentroCostoHist", "Empresa", "InicioPeriodo", "ID", "Centro_Costo") { }

        /// <summary>Copies each row of CB_CatalogoXCentroCosto of Cols.Empresa (Saldo_00..Saldo_12) for the year Cols.InicioPeriodo to Cols.FinPeriodo.</summary>
        public bool GuardarDesdeCentroCosto()
        {
            // Keeps the caller's period, because Cols is replaced for every copied row.
            TRegCatalogoxCentroCostoHist periodo = Cols;
            var centros = new TCatalogoXCentroCosto(_Transaccion.Conexion);
            // "No hay datos por mostrar" means the company has no rows and is answered as success;
            // any other listing error goes through Fallo.
            if (!centros.Listar(new ParamFilter { Empresa = periodo.Empresa }))
                return centros.MsgError == "No hay datos por mostrar" || Fallo(centros.MsgError, "GuardarDesdeCentroCosto");
            foreach (TRegCatalogoXCentroCosto fila in centros.ColsList)
            {
                Cols = new TRegCatalogoxCentroCostoHist { Empresa = periodo.Empresa, InicioPeriodo = periodo.InicioPeriodo, FinPeriodo = periodo.FinPeriodo, ID = fila.ID, Centro_Costo = fila.Centro_Costo, Fecha_Actualizacion = DateTime.Now };
                TSaldos.Copiar(fila, Cols);
                // A failed save returns false at once, with Cols still on that row and not on the
                // period.
                if (!Guardar())
                    return false;
            }
            Cols = periodo;
            return true;
        }
    }
}

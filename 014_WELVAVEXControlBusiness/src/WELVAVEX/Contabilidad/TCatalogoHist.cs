using System;
using WELVAVEX.AccesoTablas;
using WELVAVEX.Generales;

namespace WELVAVEX.Contabilidad
{
    /// <summary>Rows of CB_CatalogoHist, one TRegCatalogoHist each: the catalogue's balances of a closed fiscal year.</summary>
    public partial class TCatalogoHist : TTablaRegistros<TRegCatalogoHist>
    {
        public TCatalogoHist(Acceso_Generico pConexion) : base(pConexion, "CB_CatalogoHist", "Empresa", "InicioPeriodo", "Cuenta") { }

        /// <summary>
        /// Copies each account of Cols.Empresa with its thirteen balances (Saldo_00 to Saldo_12,
        /// slot for slot) for the year Cols.InicioPeriodo to Cols.FinPeriodo.
        /// </summary>
        public bool GuardarDesdeCatalogo()
        {
            TRegCatalogoHist periodo = Cols;
            var catalogo = new TCatalogo(_Transaccion.Conexion);
            if (!catalogo.Listar(new ParamFilter { Empresa = periodo.Empresa }))
                return catalogo.MsgError == "No hay datos por mostrar" || Fallo(catalogo.MsgError, "GuardarDesdeCatalogo");
            foreach (TRegCatalogo cuenta in catalogo.ColsList)
            {
                Cols = new TRegCatalogoHist { Empresa = periodo.Empresa, InicioPeriodo = periodo.InicioPeriodo, FinPeriodo = periodo.FinPeriodo, Cuenta = cuenta.ID, Fecha_Actualizacion = DateTime.Now };
                TSaldos.Copiar(cuenta, Cols);
                if (!Guardar())
                    return false;
            }
            Cols = periodo;
            return true;
        }

        /// <summary>The rows pParam picks, each with its total of all slots in Total.</summary>
        public bool ListarTablaSaldos(ParamFilter pParam)
        {
            if (!Listar(pParam))
                return false;
            foreach (TRegCatalogoHist c in ColsList)
            {
                c.ColumnaNombre = c.Cuenta.ToString();
                c.Total = c.Saldo_00 + c.Saldo_01 + c.Saldo_02 + c.Saldo_03 + c.Saldo_04 + c.Saldo_05 + c.Saldo_06
                        + c.Saldo_07 + c.Saldo_08 + c.Saldo_09 + c.Saldo_10 + c.Saldo_11 + c.Saldo_12;
            }
            return true;
        }
    }

    /// <summary>Copies the balance slots Saldo_00..Saldo_12 that both records have, by name: Saldo_01 to Saldo_01.</summary>
    static class TSaldos
    {
        public static void Copiar(object pOrigen, object pDestino)
        {
            for (int i = 0; i <= 12; i++)
            {
                string campo = "Saldo_" + i.ToString("00");
                var origen = pOrigen.GetType().GetProperty(campo);
                var destino = pDestino.GetType().GetProperty(campo);
                if (origen != null && destino != null)
                    destino.SetValue(pDestino, origen.GetValue(pOrigen, null), null);
            }
        }
    }
}

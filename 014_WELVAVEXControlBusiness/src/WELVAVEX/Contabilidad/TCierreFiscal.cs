using System;
using WELVAVEX.AccesoTablas;
using WELVAVEX.Generales;

namespace WELVAVEX.Contabilidad
{
    /// <summary>Rows of CB_CierreFiscal, one TRegCierreFiscal each: per account, the opening balance (Monto1) and the year's movement (Monto2) of a closed year.</summary>
    public partial class TCierreFiscal : TTablaRegistros<TRegCierreFiscal>
    {
        public TCierreFiscal(Acceso_Generico pConexion) : base(pConexion, "CB_CierreFiscal", "Empresa", "PeriodoIni", "cuenta") { }

        /// <summary>One row per account of Cols.Empresa for the year starting Cols.PeriodoIni.</summary>
        public bool GuardarDesdeCatalogo()
        {
            TRegCierreFiscal periodo = Cols;
            var catalogo = new TCatalogo(_Transaccion.Conexion);
            if (!catalogo.Listar(new ParamFilter { Empresa = periodo.Empresa }))
                return catalogo.MsgError == "No hay datos por mostrar" || Fallo(catalogo.MsgError, "GuardarDesdeCatalogo");
            foreach (TRegCatalogo c in catalogo.ColsList)
            {
                Cols = new TRegCierreFiscal
                {
                    Empresa = periodo.Empresa, PeriodoIni = periodo.PeriodoIni, cuenta = c.ID, Monto1 = c.Saldo_00, Fecha_Actualizacion = DateTime.Now,
                    Monto2 = c.Saldo_01 + c.Saldo_02 + c.Saldo_03 + c.Saldo_04 + c.Saldo_05 + c.Saldo_06 + c.Saldo_07 + c.Saldo_08 + c.Saldo_09 + c.Saldo_10 + c.Saldo_11 + c.Saldo_12
                };
                if (!Guardar())
                    return false;
            }
            Cols = periodo;
            return true;
        }
    }
}

using System;
using WELVAVEX.AccesoTablas;
using WELVAVEX.Generales;

namespace WELVAVEX.Contabilidad
{
    /// <summary>
    /// Rows of CB_BitacoraGeneral, the accounting log: of each TRegBitacoraGeneral it writes the
    /// accounting fields (record, document, comment, date, company, module, user), not the sales
    /// fields that 011 writes to Bitacora_General.
    /// </summary>
    public partial class TBitacoraGeneral : TTablaRegistros<TRegBitacoraGeneral>
    {
        public TBitacoraGeneral(Acceso_Generico pConexion) : base(pConexion, "CB_BitacoraGeneral") { }

        public override bool Guardar()
        {
            try
            {
                TInsert smt = new TInsert(_Transaccion.Conexion);
                smt.Table = _Tabla;
                foreach (string campo in new[] { "tipo_mov", "tipo_doc", "Documento", "Comentario", "Fecha", "empresa", "modulo", "Usuario" })
                    smt.Into(campo, new TValue(Valor(campo)));
                return smt.Execute() || Fallo(smt.MSG_Error, "Guardar");
            }
            catch (Exception ex)
            {
                return Fallo(ex.Message, "Guardar");
            }
        }
    }
}

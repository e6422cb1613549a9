using System;
using System.Data.SqlClient;
using WELVAVEX.AccesoDatos;

namespace WELVAVEX.AccesoTablas
{
    /// <summary>
    /// Registro de la tabla USP_Cnf_TipoDocumento
    /// </summary>
    public class TRegTipoDocumentos
    {
        /// <summary>
        /// Rows are keyed by Empresa together with Id.
        /// </summary>
        public int      Empresa                   { get; set; }
        /// <summary>
        /// Id is short, the same type as TRegDocumentosxEmpleado.IdTipoDocumento, so values pass
        /// between them without a cast.
        /// </summary>
        public short    Id                        { get; set; }
        public string   Descripcion               { get; set; }
        public string   Usuario_Modifica          { get; set; }
        public DateTime Usuario_Fecha_Actualiza   { get; set; }


        /// <summary>
        /// Starts as empty text and holds any error text for the record.
        /// </summary>
        public string   MsgError                  { get; set; }

        /// <summary>
        /// Constructor para asignar valores por defecto a las propiedades de la tabla
        /// </summary>
        public TRegTipoDocumentos()
        {

            Empresa                   = 0;
            Id                        = 0;
            Descripcion               = "";
            Usuario_Modifica          = "";
            Usuario_Fecha_Actualiza   = DateTime.Parse("1900/01/01");

            MsgError                  = "";
        }
    }
}

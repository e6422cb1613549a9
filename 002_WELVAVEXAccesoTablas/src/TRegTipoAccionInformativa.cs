using System;
using System.Data.SqlClient;
using WELVAVEX.AccesoDatos;

namespace WELVAVEX.AccesoTablas
{
    /// <summary>
    /// Registro de la tabla USP_Cnf_Tipo_Comentario
    /// </summary>
    public class TRegTipoAccionInformativa
    {
        // Automaticamente para cuando se vaya a insertar o actualizar fechas
        // si no las usa se le asigna el año 1900 fija ( 01/ 01/ 1900)

        public int      id                        { get; set; }
        /// <summary>
        /// Field names are lower case here, except the Usuario fields.
        /// </summary>
        public string   nombre                    { get; set; }
        /// <summary>
        /// fecha_Actualizacion and Usuario_Fecha_Actualiza are two separate dates, both starting at
        /// 1 January 1900.
        /// </summary>
        public DateTime fecha_Actualizacion       { get; set; }
        public string   Usuario_Modifica          { get; set; }
        public DateTime Usuario_Fecha_Actualiza   { get; set; }

        /// <summary>
        /// Starts as empty text and holds any error text for the record.
        /// </summary>
        public string   MsgError                  { get; set; }

        /// <summary>
        /// Constructor para asignar valores por defecto a las propiedades de la tabla
        /// </summary>
        public TRegTipoAccionInformativa()
        {
            id                      = 0;
            nombre                  = "";
            fecha_Actualizacion     = DateTime.Parse("1900/01/01");
            Usuario_Modifica        = "";
            Usuario_Fecha_Actualiza = DateTime.Parse("1900/01/01");
            MsgError                = "";
        }
    }
}

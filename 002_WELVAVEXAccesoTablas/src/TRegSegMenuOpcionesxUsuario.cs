using System;
using System.Data.SqlClient;
using WELVAVEX.AccesoDatos;

namespace WELVAVEX.AccesoTablas
{
    /// <summary>
    /// Registro de la tabla USP_Seg_MenuOpcionesXUsuario
    /// </summary>
    public class TRegSegMenuOpcionesxUsuario
    {
        /// <summary>
        /// The three menu ids are short but Usuario_Id is int.
        /// </summary>
        public short    Modulo_Id                    { get; set; }
        public short    Menu_Id                      { get; set; }
        public short    Opcion_Id                    { get; set; }
        public int      Usuario_Id                   { get; set; }
        /// <summary>
        /// Starts at 1 January 1900.
        /// </summary>
        public DateTime Opcion_Fec_Actualizacion     { get; set; }
        /// <summary>
        /// Consecutivo starts at zero.
        /// </summary>
        public int      Consecutivo                  { get; set; }

        // Propiedades para Msg de Error y Resultado
        public string   MsgError                     { get; set; }

        // Propiedades adicionales de SegOpcion
        public string   Opcion_Nombre                { get; set; }

        /// <summary>
        /// Constructor para asignar valores por defecto a las propiedades de la tabla
        /// </summary>
        public TRegSegMenuOpcionesxUsuario()
        {
            Modulo_Id             = 0;
            Menu_Id               = 0;
            Opcion_Id             = 0;
            Usuario_Id            = 0;
            Opcion_Fec_Actualizacion = DateTime.Parse("1900/01/01");
            Consecutivo           = 0;

            MsgError              = "";

            // Opcion_Nombre is an extra field added to this record, so it starts as empty text.
            Opcion_Nombre         = "";

        }
    }
}

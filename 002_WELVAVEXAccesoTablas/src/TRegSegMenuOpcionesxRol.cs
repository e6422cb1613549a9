using System;
using System.Data.SqlClient;
using WELVAVEX.AccesoDatos;

namespace WELVAVEX.AccesoTablas
{
    /// <summary>
    /// Registro de la tabla USP_Seg_Menu_por_Rol
    /// </summary>
    public class TRegSegMenuOpcionesxRol
    {
        /// <summary>
        /// All four ids are short, so each must stay within -32768 to 32767.
        /// </summary>
        public short    Modulo_Id                    { get; set; }
        public short    Menu_Id                      { get; set; }
        public short    Opcion_Id                    { get; set; }
        public short    Rol_Id                       { get; set; }
        /// <summary>
        /// Starts at 1 January 1900.
        /// </summary>
        public DateTime MOxR_Fec_Actualizacion       { get; set; }

        // Propiedades para Msg de Error y Resultado
        public string   MsgError                     { get; set; }

        /// <summary>
        /// Constructor para asignar valores por defecto a las propiedades de la tabla
        /// </summary>
        public TRegSegMenuOpcionesxRol()
        {
            Modulo_Id             = 0;
            Menu_Id               = 0;
            Opcion_Id             = 0;
            Rol_Id                = 0;
            MOxR_Fec_Actualizacion = DateTime.Parse("1900/01/01");

            MsgError              = "";
        }
    }
}

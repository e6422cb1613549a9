using System;
using System.Data.SqlClient;
using WELVAVEX.AccesoDatos;

namespace WELVAVEX.AccesoTablas
{
    /// <summary>
    /// Registro de la tabla USP_Seg_Horario_por_Usuario
    /// </summary>
    public class TRegSegHorarioxUsuario
    {
        /// <summary>
        /// Usuario_Id is int here, unlike the short Usuario_Id in TRegSegEmpresaxUsuario.
        /// </summary>
        public int      Usuario_Id                   { get; set; }
        public int      Horario_Id                   { get; set; }
        /// <summary>
        /// Starts at 1 January 1900.
        /// </summary>
        public DateTime HxU_Fec_Actualizacion        { get; set; }

        // Propiedades para Msg de Error y Resultado
        public string   MsgError                     { get; set; }

        /// <summary>
        /// Constructor para asignar valores por defecto a las propiedades de la tabla
        /// </summary>
        public TRegSegHorarioxUsuario()
        {
            Usuario_Id            = 0;
            Horario_Id            = 0;
            HxU_Fec_Actualizacion = DateTime.Parse("1900/01/01");

            MsgError              = "";
        }
    }
}

using System;
using System.Data.SqlClient;
using WELVAVEX.AccesoDatos;

namespace WELVAVEX.AccesoTablas
{
    /// <summary>
    /// Registro de la tabla USP_Seg_Empresa_por_Usuario
    /// </summary>
    public class TRegSegEmpresaxUsuario
    {
        /// <summary>
        /// Emp_Id is int while Usuario_Id is short; TRegSegHorarioxUsuario stores Usuario_Id as
        /// int, so passing a user id from there needs a cast.
        /// </summary>
        public int      Emp_Id                       { get; set; }
        public short    Usuario_Id                   { get; set; }
        /// <summary>
        /// Starts at 1 January 1900.
        /// </summary>
        public DateTime ExU_Fec_Actualizacion        { get; set; }

        // Propiedades para Msg de Error y Resultado
        public string   MsgError                     { get; set; }

        /// <summary>
        /// Constructor para asignar valores por defecto a las propiedades de la tabla
        /// </summary>
        public TRegSegEmpresaxUsuario()
        {
            Emp_Id                = 0;
            Usuario_Id            = 0;
            ExU_Fec_Actualizacion = DateTime.Parse("1900/01/01");

            MsgError              = "";
        }
    }
}

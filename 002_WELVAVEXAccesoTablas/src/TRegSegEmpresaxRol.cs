using System;
using System.Data.SqlClient;
using WELVAVEX.AccesoDatos;

namespace WELVAVEX.AccesoTablas
{
    /// <summary>
    /// Registro de la tabla USP_Seg_Empresa_por_Rol
    /// </summary>
    public class TRegSegEmpresaxRol
    {
        /// <summary>
        /// Rol_Id is short while Emp_Id is int.
        /// </summary>
        public short    Rol_Id                       { get; set; }
        public int      Emp_Id                       { get; set; }
        /// <summary>
        /// Starts at 1 January 1900.
        /// </summary>
        public DateTime ExR_Fec_Actualizacion        { get; set; }

        // Propiedades para Msg de Error y Resultado
        public string   MsgError                     { get; set; }

        /// <summary>
        /// Constructor para asignar valores por defecto a las propiedades de la tabla
        /// </summary>
        public TRegSegEmpresaxRol()
        {
            Rol_Id                = 0;
            Emp_Id                = 0;
            ExR_Fec_Actualizacion = DateTime.Parse("1900/01/01");

            MsgError              = "";
        }
    }
}

/*
 * Holds one close record for a company: close date, type string, user, an active flag and an
 * update date. The constructor starts both dates at 1900-01-01, strings empty and activo false.
 */
namespace WELVAVEX.AccesoTablas
{
    using System;
    using System.Data.SqlClient;
    using WELVAVEX.AccesoDatos;
    
    public class TRegCierres
    {
        public int empresa { get; set; }
        public DateTime fecha { get; set; }
        public string tipo { get; set; }
        public string usuario { get; set; }
        public bool activo { get; set; }
        public DateTime Fecha_Actualizacion { get; set; }
        public string MsgError { get; set; }

        public TRegCierres()
        {
            empresa = 0;
            fecha = new DateTime(1900, 1, 1);
            tipo = "";
            usuario = "";
            activo = false;
            Fecha_Actualizacion = new DateTime(1900, 1, 1);
            MsgError = "";
        }
    }
}

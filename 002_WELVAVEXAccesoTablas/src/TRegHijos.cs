/*
 * Holds one child row for an employee as settable properties with no methods. The constructor
 * replaces the C# defaults so that no string is null and no date is DateTime.MinValue. Numbers
 * start at 0, strings at "", and both dates at 1 January 1900.
 */
using System;
using System.Data.SqlClient;
using WELVAVEX.AccesoDatos;

namespace WELVAVEX.AccesoTablas
{
    /// <summary>
    /// Registro de la tabla USP_Cnf_Hijos
    /// </summary>
    public class TRegHijos
    {
        public int      Empresa                   { get; set; }
        public int      Empleado                  { get; set; }
        public int      Linea                     { get; set; }
        public string   Nombre                    { get; set; }
        public DateTime Fec_Nacimiento            { get; set; }
        public string   Usuario                   { get; set; }
        public string   Usuario_Modifica          { get; set; }
        public DateTime Usuario_Fecha_Actualiza   { get; set; }

        public string   MsgError                  { get; set; }

        /// <summary>
        /// Constructor para asignar valores por defecto a las propiedades de la tabla
        /// </summary>
        public TRegHijos()
        {
            Empresa                   = 0;
            Empleado                  = 0;
            Linea                     = 0;
            Nombre                    = "";
            // A record that is built but never filled reports a birth date of 1 January 1900, so
            // that value has to be treated as "not set".
            Fec_Nacimiento            = DateTime.Parse("1900/01/01");
            Usuario                   = "";
            Usuario_Modifica          = "";
            Usuario_Fecha_Actualiza   = DateTime.Parse("1900/01/01");

            MsgError = "";
        }
    }
}

using System;
using System.Data.SqlClient;
using WELVAVEX.AccesoDatos;

namespace WELVAVEX.AccesoTablas
{
    /// <summary>
    /// Registro de la tabla USP_Cnf_HorasNoLaboradas
    /// </summary>
    public class TRegHorasNoLaboradas
    {
        public int      Empresa                   { get; set; }
        public int      Empleado                  { get; set; }
        /// <summary>
        /// Numero starts at zero, so a fresh record has no number until one is assigned.
        /// </summary>
        public int      Numero                    { get; set; }
        public DateTime Fecha                     { get; set; }
        /// <summary>
        /// Hours are decimal so fractions are allowed; for example 1.5 means one and a half hours.
        /// They start at zero.
        /// </summary>
        public decimal  Horas                     { get; set; }
        public string   Motivo                    { get; set; }
        public string   Usuario_Modifica          { get; set; }
        public DateTime Usuario_Fecha_Actualiza   { get; set; }

        public string   MsgError                  { get; set; }

        // Propiedades adicionales extendidas a partir de campos de las tablas externas 

        public string NomCompleto { get; set; }       
        /// <summary>
        /// Estado is one of the fields filled from other tables, together with NomCompleto.
        /// </summary>
        public string Estado      { get; set; }       

        /// <summary>
        /// Constructor para asignar valores por defecto a las propiedades de la tabla
        /// </summary>
        public TRegHorasNoLaboradas()
        {
            Empresa                   = 0;
            Empleado                  = 0;
            Numero                    = 0;
            // An unset Fecha stays at 1 January 1900, which is earlier than any real absence date.
            Fecha                     = DateTime.Parse("1900/01/01");
            Horas                     = 0;
            Motivo                    = "";
            Usuario_Modifica          = "";
            Usuario_Fecha_Actualiza   = DateTime.Parse("1900/01/01");
            MsgError                  = "";

            NomCompleto               = "";
        }
    }
}

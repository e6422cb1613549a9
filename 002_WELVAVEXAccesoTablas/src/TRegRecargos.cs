/*
 * Holds one Recargos row as settable properties with no methods. The constructor sets numbers to
 * 0, strings to "" including MsgError and NomCompleto, and both dates to 1 January 1900.
 */
using System;
using System.Data.SqlClient;
using WELVAVEX.AccesoDatos;

namespace WELVAVEX.AccesoTablas
{
    /// <summary>
    /// Registro de la tabla USP_Cnf_Recargos
    /// </summary>
    public class TRegRecargos
    {
        /// <summary>
        /// empresa, empleado and numero are lowercase here, while the other record classes use
        /// Empresa, Empleado and Numero. Code that maps properties by name must use this exact
        /// casing.
        /// </summary>
        public int      empresa                    { get; set; }
        public int      empleado                   { get; set; }
        public int      numero                     { get; set; }
        public DateTime Desde                      { get; set; }
        /// <summary>
        /// Planillas and Planillas_aplicadas are independent ints. Nothing here keeps
        /// Planillas_aplicadas at or below Planillas.
        /// </summary>
        public int      Planillas                  { get; set; }
        public int      Planillas_aplicadas        { get; set; }
        public string   Tipo                       { get; set; }
        public decimal  Monto                      { get; set; }
        public string   Usuario_Modifica           { get; set; }
        public DateTime Usuario_Fecha_Actualiza    { get; set; }

        public string   MsgError { get; set; }

        // Propiedades extendidas a partir de campos de las tablas externas 

        public string NomCompleto { get; set; }

        /// <summary>
        /// Constructor para asignar valores por defecto a las propiedades de la tabla
        /// </summary>
        public TRegRecargos()
        {
            empresa                    = 0;
            empleado                   = 0;
            numero                     = 0;
            Desde                      = DateTime.Parse("1900/01/01");
            Planillas                  = 0;
            Planillas_aplicadas        = 0;
            Tipo                       = "";
            Monto                      = 0;
            Usuario_Modifica           = "";
            Usuario_Fecha_Actualiza    = DateTime.Parse("1900/01/01");
            MsgError                   = "";

            // Propiedades extendidas
            NomCompleto                = "";
        }
    }
}

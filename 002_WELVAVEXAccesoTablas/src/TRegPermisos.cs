/*
 * Holds one Permisos row as settable properties with no methods. The constructor gives numbers 0,
 * strings "" (including Version, MsgError and NomCompleto) and all four DateTime properties 1
 * January 1900. Its columns match those of TRegSuspension plus the string Tipo.
 */
using System;
using System.Data.SqlClient;
using WELVAVEX.AccesoDatos;

namespace WELVAVEX.AccesoTablas
{
    /// <summary>
    /// Registro de la tabla USP_Cnf_Permisos
    /// </summary>
    public class TRegPermisos
    {
        public int      Empresa                  { get; set; }
        public int      Empleado                 { get; set; }
        public int      Numero                   { get; set; }
        /// <summary>
        /// Tipo is a string here but an int in TRegIncapacidad, TRegLiquidacion and
        /// TRegPreLiquidacion, so values do not carry across between them without conversion.
        /// </summary>
        public string   Tipo                     { get; set; }
        public DateTime Desde                    { get; set; }
        public DateTime Hasta                    { get; set; }
        public decimal  DiasAAplicar             { get; set; }
        /// <summary>
        /// DiasSaldo is set separately from DiasAAplicar, and nothing here keeps one within the
        /// other.
        /// </summary>
        public decimal  DiasSaldo                { get; set; }
        public string   Motivo                   { get; set; }
        public string   Estado                   { get; set; }
        /// <summary>
        /// idDetalleAP begins with a lowercase letter, while TRegIncapacidad spells it IdDetalleAP.
        /// C# names are case-sensitive, so any mapping that names properties by text must use this
        /// exact spelling.
        /// </summary>
        public int      idDetalleAP              { get; set; }
        public DateTime Info_Desde               { get; set; }
        public DateTime Info_Hasta               { get; set; }
        public string   Version                  { get; set; }
        public string   Usuario_Modifica         { get; set; }
        public DateTime Usuario_Fecha_Actualiza  { get; set; }
        public string   MsgError { get; set; }

        // Propiedades extendidas 
        public string NomCompleto { get; set; }

        /// <summary>
        /// Constructor para asignar valores por defecto a las propiedades de la tabla
        /// </summary>
        public TRegPermisos()
        {
            Empresa                   = 0;
            Empleado                  = 0;
            Numero                    = 0;
            Tipo                      = "";
            Desde                     = DateTime.Parse("1900/01/01");
            Hasta                     = DateTime.Parse("1900/01/01");
            DiasAAplicar              = 0;
            DiasSaldo                 = 0;
            Motivo                    = "";
            Estado                    = "";
            idDetalleAP               = 0;
            Info_Desde                = DateTime.Parse("1900/01/01");
            Info_Hasta                = DateTime.Parse("1900/01/01");
            // Version is given "" here.
            Version                   = "";
            Usuario_Modifica          = "";
            Usuario_Fecha_Actualiza   = DateTime.Parse("1900/01/01");
            MsgError                  = "";

            // Propiedades extendidas 
            NomCompleto               = "";

        }
    }
}

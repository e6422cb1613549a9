/*
 * Holds one employee document row as settable properties with no methods, and nothing in the class
 * reads them after construction. The constructor gives every property a non-null starting value,
 * so any field can be read or sent before it is filled. Numbers start at 0 and strings at "". The
 * three DateTime properties start at 1 January 1900, parsed from text, so an unset date reads as
 * that fixed value rather than DateTime.MinValue.
 */
using System;
using System.Data.SqlClient;
using WELVAVEX.AccesoDatos;

namespace WELVAVEX.AccesoTablas
{
    /// <summary>
    /// Registro de la tabla USP_Cnf_DocumentosxEmpleado
    /// </summary>
    public class TRegDocumentosxEmpleado
    {
        public int          Empresa             { get; set; }
        public int          Empleado            { get; set; }
        /// <summary>
        /// IdTipoDocumento is a short, so it holds -32768 to 32767, and assigning an int to it
        /// needs an explicit cast.
        /// </summary>
        public short        IdTipoDocumento     { get; set; }
        public string       Nombre              { get; set; }
        public string       Estado              { get; set; }
        public string       Descripcion         { get; set; }
        public DateTime     FechaObtencion      { get; set; }
        public string       Ubicacion           { get; set; }
        public DateTime     Fecha_Crea          { get; set; }
        public string       Usuario_Crea        { get; set; }
        public DateTime     Fecha_Inactiva      { get; set; }
        public string       Usuario_Inactiva    { get; set; }
        public string       Motivo_Anula        { get; set; }

        // Propiedades extendidas con información adicional 
        public string NomCompleto               { get; set; }
        public string NombreTipoDoc             { get; set; }

        public string       MsgError            { get; set; }

        /// <summary>
        /// Constructor para asignar valores por defecto a las propiedades de la tabla
        /// </summary>
        public TRegDocumentosxEmpleado()
        {
            Empresa             = 0;
            Empleado            = 0;
            IdTipoDocumento     = 0;
            Nombre              = "";
            Estado              = "";
            Descripcion         = "";
            // DateTime.Parse runs again for each of the three dates on every construction. The
            // result is midnight on 1 January 1900 with Kind Unspecified, since the text carries
            // no offset.
            FechaObtencion      = DateTime.Parse("1900/01/01");
            Ubicacion           = "";
            Fecha_Crea          = DateTime.Parse("1900/01/01");
            Usuario_Crea        = "";
            Fecha_Inactiva      = DateTime.Parse("1900/01/01");
            Usuario_Inactiva    = "";
            Motivo_Anula        = "";

            // Propiedades extendidas con información adicional 
            NomCompleto         = "";
            NombreTipoDoc       = "";

            MsgError            = "";
        }
    }
}

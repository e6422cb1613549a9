/*
 * Holds one Traslados row as settable properties with no methods. It pairs four origin ints with
 * four matching destination ints. The constructor sets every int to 0, Usuario_Modifica and
 * MsgError to "", and the date to 1 January 1900.
 */
using System;
using System.Data.SqlClient;
using WELVAVEX.AccesoDatos;

namespace WELVAVEX.AccesoTablas
{
    /// <summary>
    /// Registro de la tabla USP_Cnf_Traslados
    /// </summary>
    public class TRegTraslado
    {
        public int      Empresa                   { get; set; }
        public int      Empleado                  { get; set; }
        public int      Numero                    { get; set; }
        /// <summary>
        /// Origin and destination are kept as parallel sets of Area, Depto, Seccion and Oficina.
        /// Nothing here requires the two sets to differ.
        /// </summary>
        public int      AreaOrigen                { get; set; }
        public int      DeptoOrigen               { get; set; }
        public int      SeccionOrigen             { get; set; }
        public int      OficinaOrigen             { get; set; }
        /// <summary>
        /// Each destination field mirrors the origin field four lines above it, so adding a level
        /// means adding a property to both sets and to the constructor.
        /// </summary>
        public int      AreaDestino               { get; set; }
        public int      DeptoDestino              { get; set; }
        public int      SeccionDestino            { get; set; }
        public int      OficinaDestino            { get; set; }
        public string   Usuario_Modifica          { get; set; }
        public DateTime Usuario_Fecha_Actualiza   { get; set; }

        public string   MsgError { get; set; }

        /// <summary>
        /// Constructor para asignar valores por defecto a las propiedades de la tabla
        /// </summary>
        public TRegTraslado()
        {
            Empresa                   = 0;
            Empleado                  = 0;
            Numero                    = 0;
            AreaOrigen                = 0;
            DeptoOrigen               = 0;
            SeccionOrigen             = 0;
            OficinaOrigen             = 0;
            AreaDestino               = 0;
            DeptoDestino              = 0;
            SeccionDestino            = 0;
            OficinaDestino            = 0;
            Usuario_Modifica          = "";
            Usuario_Fecha_Actualiza   = DateTime.Parse("1900/01/01");
            MsgError                  = "";
        }
    }
}

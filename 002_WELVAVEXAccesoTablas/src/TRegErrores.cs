using System;
using Microsoft.VisualBasic;

using WELVAVEX.AccesoDatos;
using WELVAVEX.AccesoTablas.Constantes;

namespace WELVAVEX.AccesoTablas
{
    /// <summary>
    /// Clase que implementa las acciones que se pueden realizar sobre la tabla de Errores
    /// </summary>
    public class TRegErrores
    {
        /// <summary>
        /// Campo que representa el código numérico del error
        /// </summary>
        public int id { get; set; }
        /// <summary>
        /// Campo que representa la descripción del error
        /// </summary>
        public String MsgError { get; set; }

        /// <summary>
        /// Error record whose numeric code starts at -1 rather than 0, so "no error code" stays
        /// apart from a real code 0.
        /// </summary>
        public TRegErrores()
        {
            this.id = -1;
            this.MsgError = "";
        }
    }
}

using System;

namespace WELVAVEX.AccesoTablas
{
    /// <summary>
    /// Lookup pair whose value is a string code, not an integer.
    /// </summary>
    public class TRegEstadoEmpleadoConst
    {
        public string Valor { get; set; }
        public String Descripcion { get; set; }

        /// <summary>
        /// Campo que representa la descripción del error
        /// </summary>
        public String MsgError { get; set; }

        public TRegEstadoEmpleadoConst()
        {
            // An empty value means no status has been chosen.
            Valor = "";
            Descripcion = "";
            MsgError = string.Empty;
        }
    }
}

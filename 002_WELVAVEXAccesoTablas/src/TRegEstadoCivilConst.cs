/*
 * Pairs an integer Valor with a Descripcion and an error text slot. Only the constructor sets
 * values.
 */
using System;
using Microsoft.VisualBasic;

using WELVAVEX.AccesoDatos;
using WELVAVEX.AccesoTablas.Constantes;

namespace WELVAVEX.AccesoTablas
{
    public class TRegEstadoCivilConst
    {
        public int Valor { get; set; }
        public String Descripcion { get; set; }

        /// <summary>
        /// Campo que representa la descripción del error
        /// </summary>
        public String MsgError { get; set; }

        /// <summary>
        /// Valor starts at -1 rather than 0. A record whose value was never set can then be told
        /// apart from one holding 0.
        /// </summary>
        public TRegEstadoCivilConst()
        {
            Valor = -1;
            Descripcion = "";
            MsgError = string.Empty;
        }
    }
}

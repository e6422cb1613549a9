/*
 * Pairs a string Valor with a Descripcion and an error text slot.
 */
using System;
using Microsoft.VisualBasic;

using WELVAVEX.AccesoDatos;
using WELVAVEX.AccesoTablas.Constantes;

namespace WELVAVEX.AccesoTablas
{
    public class TRegJornadaConst
    {
        public string Valor { get; set; }
        public String Descripcion { get; set; }

        /// <summary>
        /// Campo que representa la descripción del error
        /// </summary>
        public String MsgError { get; set; }

        /// <summary>
        /// Valor starts as an empty string, while TRegEstadoCivilConst uses an integer Valor that
        /// starts at -1.
        /// </summary>
        public TRegJornadaConst()
        {
            Valor = "";
            Descripcion = "";
            MsgError = string.Empty;
        }
    }
}

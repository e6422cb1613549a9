/*
 * Holds one row with TipoJornada, Dia and Hora as integers, a TipoPago text and an error slot.
 */
using System;
using Microsoft.VisualBasic;
using WELVAVEX.AccesoDatos;
using WELVAVEX.AccesoTablas.Constantes;

namespace WELVAVEX.AccesoTablas
{
    public class TRegHorario
    {
        public int TipoJornada { get; set; }
        public int Dia { get; set; }
        public int Hora { get; set; }
        public String TipoPago { get; set; }
        public String MsgError { get; set; } 


        /// <summary>
        /// All integers start at 0 and both strings at empty.
        /// </summary>
        public TRegHorario()
        {
            this.TipoJornada = 0;
            this.Dia = 0;
            this.Hora = 0;
            this.TipoPago = "";
            this.MsgError = "";

        }
    }
}

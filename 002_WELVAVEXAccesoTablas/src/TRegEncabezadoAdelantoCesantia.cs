/*
 * Describes one header record with an Id, company, execution date, Estado text, TipoPlanilla and
 * audit fields, plus an error text slot. Only the default constructor acts on it.
 */
using System;
using Microsoft.VisualBasic;
using WELVAVEX.AccesoDatos;
using WELVAVEX.AccesoTablas.Constantes;

namespace WELVAVEX.AccesoTablas
{
    public class TRegEncabezadoAdelantoCesantia
    {
        public int Id { get; set; }
        public int Empresa { get; set; }
        public DateTime Fecha_Ejecucion { get; set; }
        public String Estado { get; set; }
        public int TipoPlanilla { get; set; }
        public String Usuario_Modifica { get; set; }
        public DateTime Usuario_Fecha_Actualiza { get; set; }
        /// <summary>
        /// Campo que representa el mensaje de error originado por la ultima ejecución
        /// </summary>
        public String MsgError { get; set; } 


        /// <summary>
        /// Numbers start at 0, strings at empty and both dates at 1 January 1900. Fecha_Ejecucion
        /// therefore holds that fixed date, not the current time, until assigned.
        /// </summary>
        public TRegEncabezadoAdelantoCesantia()
        {
            this.Id = 0;
            this.Empresa = 0;
            this.Fecha_Ejecucion = new DateTime(1900, 1, 1);
            this.Estado = "";
            this.TipoPlanilla = 0;
            this.Usuario_Modifica = "";
            this.Usuario_Fecha_Actualiza = new DateTime(1900, 1, 1);
            this.MsgError = "";

        }
    }
}

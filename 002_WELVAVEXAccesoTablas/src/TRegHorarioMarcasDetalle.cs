/*
 * Describes one detail row of a Horario: company, HorarioID, its own HorarioDetalleID, a Hora text
 * and one flag for each day from Lunes to Domingo. The constructor clears everything, so a new row
 * applies to no day.
 */
using System;
using Microsoft.VisualBasic;
using WELVAVEX.AccesoDatos;
using WELVAVEX.AccesoTablas.Constantes;

namespace WELVAVEX.AccesoTablas
{
    public class TRegHorarioMarcasDetalle
    {
        public int Empresa { get; set; }
        public int HorarioID { get; set; }
        public int HorarioDetalleID { get; set; }
        /// <summary>
        /// Hora is a String, and this class does not enforce any time format.
        /// </summary>
        public String Hora { get; set; }
        /// <summary>
        /// The seven day flags are separate properties. A day-by-day check must read each one, and
        /// all are false on a new instance.
        /// </summary>
        public Boolean Lunes { get; set; }
        public Boolean Martes { get; set; }
        public Boolean Miercoles { get; set; }
        public Boolean Jueves { get; set; }
        public Boolean Viernes { get; set; }
        public Boolean Sabado { get; set; }
        public Boolean Domingo { get; set; }

        /// <summary>
        /// MsgError is not assigned in the constructor and starts as null.
        /// </summary>
        public String MsgError { get; set; } 

        public TRegHorarioMarcasDetalle()
        {
            this.Empresa = 0;
            this.HorarioID = 0;
            this.HorarioDetalleID = 0;
            this.Hora = "";
            this.Lunes = false;
            this.Martes = false;
            this.Miercoles = false;
            this.Jueves = false;
            this.Viernes = false;
            this.Sabado = false;
            this.Domingo = false;
        }
    }
}

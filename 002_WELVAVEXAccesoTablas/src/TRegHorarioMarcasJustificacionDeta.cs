/*
 * Holds one justification detail row: the header and detail IDs, company, employee, Semana, Dia,
 * FechaMarca, Estado, scheduled and worked hours, a Usuario code and the Justificacion text.
 */
using System;
using Microsoft.VisualBasic;
using WELVAVEX.AccesoDatos;

namespace WELVAVEX.AccesoTablas
{
    public class TRegHorarioMarcasJustificacionDeta
    {
        public int JustificacionID { get; set; }
        public int JustificacionDetalleID { get; set; }
        public int Empresa { get; set; }
        public int Empleado { get; set; }
        public int Semana { get; set; }
        public string Dia { get; set; }
        public DateTime FechaMarca { get; set; }
        public String Estado { get; set; }
        /// <summary>
        /// HorasLaborables and HorasLaboradas are int. A cast from 7.5 hours truncates to 7, so
        /// fractions are lost.
        /// </summary>
        public int HorasLaborables { get; set; }
        public int HorasLaboradas { get; set; }
        public int Usuario { get; set; }
        public String Justificacion { get; set; }
        public String MsgError { get; set; }

        /// <summary>
        /// MsgError is the only member not assigned here and starts as null. FechaMarca takes the
        /// local time at construction.
        /// </summary>
        public TRegHorarioMarcasJustificacionDeta()
        {
            this.JustificacionID = 0;
            this.JustificacionDetalleID = 0;
            this.Empresa = 0;
            this.Empleado = 0;
            this.Semana = 0;
            this.Dia = "";
            this.FechaMarca = DateTime.Now;
            this.HorasLaborables = 0;
            this.HorasLaboradas = 0;
            this.Estado = "";
            this.Usuario = 0;
            this.Justificacion = "";
        }
    }
}

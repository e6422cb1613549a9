/*
 * Links one employee to a HorarioID for a date range, with its own HorarioAsignacionID, creation
 * and update times and the modifying user. Only the constructor sets values.
 */
using System;
using Microsoft.VisualBasic;
using WELVAVEX.AccesoDatos;
using WELVAVEX.AccesoTablas.Constantes;

namespace WELVAVEX.AccesoTablas
{
    public class TRegHorarioMarcasAsignacion
    {
        public int Empresa { get; set; }
        public int HorarioID { get; set; }
        public int HorarioAsignacionID { get; set; }
        public int Empleado { get; set; }
        public DateTime FechaInicial { get; set; }
        public DateTime FechaFinal { get; set; }
        public DateTime FechaCreacion { get; set; }
        public DateTime FechaActualizacion { get; set; }
        public String UsuarioModifica { get; set; }


        public String MsgError { get; set; } 

        /// <summary>
        /// MsgError is not assigned and starts as null.
        /// </summary>
        public TRegHorarioMarcasAsignacion()
        {
            this.Empresa = 0;
            this.HorarioID = 0;
            this.HorarioAsignacionID = 0;
            this.Empleado = 0;
            // Each of the four dates reads DateTime.Now separately. FechaInicial and FechaFinal
            // therefore start at almost the same instant, giving a range of nearly zero length
            // until the caller sets real dates.
            this.FechaInicial = DateTime.Now;
            this.FechaFinal = DateTime.Now;
            this.FechaCreacion = DateTime.Now;
            this.FechaActualizacion = DateTime.Now;
            this.UsuarioModifica = "";
        }
    }
}

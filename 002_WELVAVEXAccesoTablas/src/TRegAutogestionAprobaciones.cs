/*
 * Holds one approval step of a self-service request: request id, company, employee, comment,
 * state, date and employee name.
 */
using System;

namespace WELVAVEX.AccesoTablas
{
    public class TRegAutogestionAprobaciones
    {
        public int Gestion_id { get; set; }
        public int Empresa { get; set; }
        public int Empleado { get; set; }
        public string Gestion_Comentario { get; set; }
        public string Gestion_Estado { get; set; }
        public DateTime Gestion_Fecha { get; set; }
        public string EmpleadoNombre { get; set; }
        public string MsgError { get; set; }
        public decimal DiasVacacionesPendientesRH { get; set; }

        /// <summary>
        /// DiasVacacionesPendientesRH is not set here and starts at zero by default; the other
        /// members get empty strings, zeros or 1900-01-01.
        /// </summary>
        public TRegAutogestionAprobaciones()
        {
            Gestion_id = 0;
            Empresa = 0;
            Empleado = 0;
            Gestion_Comentario = "";
            Gestion_Estado = "";
            Gestion_Fecha = new DateTime(1900, 1, 1);
            EmpleadoNombre = "";
            MsgError = "";
        }
    } 

    


}

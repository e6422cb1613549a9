/*
 * Mirrors the self-service request record with an added Empleado_Jefe field, keeping the same
 * request data, the same derived type name and the same starting values for the shared members.
 */
using System;

namespace WELVAVEX.AccesoTablas
{
    public class TRegAutogestionJefe
    {
        public Int64 Gestion_id { get; set; }
        public int Empresa { get; set; }
        public int Empleado { get; set; }
        public int Empleado_Jefe { get; set; }
        public string Gestion_Tipo { get; set; }
        /// <summary>
        /// Read-only and recomputed on every access: exact matches of "VA", "PE", "CO" or "HO"
        /// return their labels, and anything else, such as the empty default, null or different
        /// casing, returns "No identificada".
        /// </summary>
        public string Gestion_TipoNombre
        {
            get
            {
                switch (Gestion_Tipo)
                {
                    case "VA":
                        return "Vacaciones";
                    case "PE":
                        return "Permiso";
                    case "CO":
                        return "Constancia";
                    case "HO":
                        return "Horas Extras";
                    default:
                        return "No identificada";
                }
            }
        }
        public string Gestion_SubTipo { get; set; }
        public decimal Gestion_DiasSolicitado { get; set; }
        public DateTime Gestion_FechaDesde { get; set; }
        public DateTime Gestion_FechaHasta { get; set; }
        public DateTime Gestion_FechaSolicitud { get; set; }
        public string Gestion_Comentario { get; set; }
        public string Gestion_Estado { get; set; }
        public DateTime Gestion_FecActualizacion { get; set; }
        public bool Pendiente { get; set; }
        public string EmpleadoNombre { get; set; }
        public string EmpleadoUbicacion { get; set; }
        public string UbicacionAutogestion { get; set; }
        public string EmpleadoPuesto { get; set; }
        public string MsgError { get; set; }
        public decimal Gestion_DiasDisponibles { get; set; }
        /// <summary>
        /// Anterior_id and Siguiente_id are int while Gestion_id is Int64, so ids above
        /// Int32.MaxValue cannot be held in these two.
        /// </summary>
        public int Anterior_id { get; set; }
        public int Siguiente_id { get; set; }
        public decimal DiasSolicitados { get; set; }
        public decimal DiasVacacionesPendientesRH { get; set; }

        /// <summary>
        /// Gestion_FechaSolicitud keeps DateTime.MinValue, the three employee text fields stay null
        /// and Pendiente stays false, while Empleado_Jefe and the other numbers start at zero and
        /// the remaining dates at 1900-01-01.
        /// </summary>
        public TRegAutogestionJefe()
        {
            Gestion_id = 0;
            Empresa = 0;
            Empleado = 0;
            Empleado_Jefe = 0;
            Gestion_Tipo = "";
            Gestion_SubTipo = "";
            Gestion_DiasSolicitado = 0;
            Gestion_DiasDisponibles = 0;
            Gestion_FechaDesde = new DateTime(1900, 1, 1);
            Gestion_FechaHasta = new DateTime(1900, 1, 1);
            Gestion_Comentario = "";
            Gestion_Estado = "";
            Gestion_FecActualizacion = new DateTime(1900, 1, 1);
            MsgError = "";
            Anterior_id = 0;
            Siguiente_id = 0;
            DiasSolicitados = 0;
            UbicacionAutogestion = "";
            DiasVacacionesPendientesRH = 0.0m;
        }
    }
}

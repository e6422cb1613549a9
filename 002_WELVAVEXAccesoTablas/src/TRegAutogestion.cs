/*
 * Carries one self-service request of an employee: its type code, dates, days, state, and a set of
 * employee and location details kept alongside it. The only behavior is Gestion_TipoNombre, which
 * turns the two-letter Gestion_Tipo code into a display name on each read.
 */
using System;

namespace WELVAVEX.AccesoTablas
{
        public class TRegAutogestion
    {
        public Int64 Gestion_id { get; set; }
        public int Empresa { get; set; }
        public int Empleado { get; set; }
        public string Gestion_Tipo { get; set; }
        /// <summary>
        /// Computed, read-only and not stored: "VA", "PE", "CO" and "HO" map to fixed labels, and
        /// any other value, including null, the empty string the constructor sets or a lowercase
        /// "va", falls to "No identificada" because the switch compares exactly.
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
        /// <summary>
        /// Gestion_DiasSolicitado and DiasSolicitados are two distinct decimals; nothing here keeps
        /// them in step, so each is read or written on its own.
        /// </summary>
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
        public int Anterior_id { get; set; }
        public int Siguiente_id { get; set; }
        public decimal DiasSolicitados { get; set; }
        public decimal DiasVacacionesPendientesRH { get; set; }
        public decimal DiasVac { get; set; }
        public decimal SalDia { get; set; }
        public int TipoPlanilla { get; set; }
        public string email { get; set; }
        public string email2 { get; set; }
        public int Area { get; set; }
        public int Depto { get; set; }
        public int Seccion { get; set; }
        public int Oficina { get; set; }
        public string Origen { get; set; }
        public string NombreArchivo { get; set; }
        
        /// <summary>
        /// Gestion_FechaSolicitud, EmpleadoNombre, EmpleadoUbicacion and EmpleadoPuesto are not
        /// assigned and Pendiente stays false, so that date reads as DateTime.MinValue and the
        /// three names as null, unlike the 1900-01-01 and empty-string defaults used for the other
        /// members.
        /// </summary>
        public TRegAutogestion()
        {
            Gestion_id = 0;
            Empresa = 0;
            Empleado = 0;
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
            Origen = "";
            DiasVac = 0;
            SalDia = 0;
            TipoPlanilla = 0;
            email = "";
            email2 = "";
            Area = 0;
            Depto = 0;
            Seccion = 0;
            Oficina = 0;
            NombreArchivo = "";
        }
        
    }
}

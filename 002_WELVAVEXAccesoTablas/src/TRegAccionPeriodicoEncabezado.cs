/*
 * A mutable record with no behavior beyond its constructor. The constructor sets every property
 * except MsgError: integers and decimals to zero, strings to empty, and all five DateTime
 * properties to 1 January 1900. MsgError keeps its default null until a caller assigns it. Desde,
 * Hasta and DiasAAplicar share names with the detail record, but nothing here copies them across
 * or checks them against each other.
 */
namespace WELVAVEX.AccesoTablas
{
    public class TRegAccionPeriodicoEncabezado
    {
        public int Empresa { get; set; }
        public int Empleado { get; set; }
        public int Numero { get; set; }
        public string TipoAccion { get; set; }
        public System.DateTime Fecha { get; set; }
        public string Comentario { get; set; }
        public string Estado { get; set; }

        public System.DateTime Desde { get; set; }
        public System.DateTime Hasta { get; set; }
        public decimal DiasAAplicar { get; set; }
        public decimal DiasSaldo { get; set; }
        public string Motivo { get; set; }
        /// <summary>
        /// This is a double while the other day counts here are decimal, so combining it with them
        /// needs an explicit conversion.
        /// </summary>
        public double CantPendienteVac { get; set; }
        public string Tipo { get; set; }
        public decimal MontoPagoDia { get; set; }
        public System.DateTime Info_Desde { get; set; }
        public System.DateTime Info_Hasta { get; set; }

        public string Usuario_Modifica { get; set; }
        public System.DateTime Usuario_Fecha_Actualiza { get; set; }
        public string MsgError { get; set; }

        /// <summary>
        /// MsgError is not set here, so code that reads it must allow for null as well as for an
        /// empty string.
        /// </summary>
        public TRegAccionPeriodicoEncabezado()
        {
            Empresa = 0;
            Empleado = 0;
            Numero = 0;
            TipoAccion = string.Empty;
            Fecha = new System.DateTime(1900, 1, 1);
            Comentario = string.Empty;
            Estado = string.Empty;
            Desde = new System.DateTime(1900, 1, 1);
            Hasta = new System.DateTime(1900, 1, 1);
            DiasAAplicar = 0;
            DiasSaldo = 0;
            Motivo = string.Empty;
            CantPendienteVac = 0;
            Tipo = string.Empty;
            MontoPagoDia = 0;
            Info_Desde = new System.DateTime(1900, 1, 1);
            Info_Hasta = new System.DateTime(1900, 1, 1);
            Usuario_Modifica = string.Empty;
            Usuario_Fecha_Actualiza = new System.DateTime(1900, 1, 1);
        }
    }
}

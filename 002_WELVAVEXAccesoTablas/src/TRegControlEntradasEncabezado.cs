/*
 * Carries a header record of entry-control hours for a company, branch and employee: hour totals
 * plus an adjustment, a status and comment, the creating user and time, and two parallel groups
 * (RM and PL suffixes), each holding a date, a payroll number and a user. The constructor sets
 * every property, so no string is null, every number is 0 and every unset date holds the same
 * fixed early value.
 */
using System;

namespace WELVAVEX.AccesoTablas
{
    public class TRegControlEntradasEncabezado
    {
        public long ID { get; set; }
        public int Empresa { get; set; }
        public int Sucursal { get; set; }
        public int Empleado { get; set; }
        public decimal HorasExtra { get; set; }
        public decimal HorasNoLab { get; set; }
        public decimal HorasDobles { get; set; }
        public decimal Ajuste { get; set; }
        public string Estado { get; set; }
        public string Comentario { get; set; }
        public DateTime Fecha_Crea { get; set; }
        public string Usuario_Crea { get; set; }
        /// <summary>
        /// The RM and PL groups are independent: setting one leaves the other at its constructor
        /// values.
        /// </summary>
        public DateTime Fecha_AplicaRM { get; set; }
        public int NominaAplicaRM { get; set; }
        public string Usuario_AplicaRM { get; set; }
        public DateTime Fecha_AplicaPL { get; set; }
        public int NominaAplicaPL { get; set; }
        public string Usuario_AplicaPL { get; set; }
        public string MsgError { get; set; }
        /// <summary>
        /// NomCompleto, TipoPlanilla, SucNombre and SalHora describe the employee and branch rather
        /// than the hour figures, and are set separately from the header fields above.
        /// </summary>
        public string NomCompleto { get; set; }
        public int TipoPlanilla { get; set; }
        public string SucNombre { get; set; }
        public decimal SalHora { get; set; }

        public TRegControlEntradasEncabezado()
        {
            ID = 0;
            Empresa = 0;
            Sucursal = 0;
            Empleado = 0;
            HorasExtra = 0.0M;
            HorasNoLab = 0.0M;
            HorasDobles = 0.0M;
            Ajuste = 0.0M;
            Estado = "";
            Comentario = "";
            Fecha_Crea = new DateTime(1900, 1, 1);
            Usuario_Crea = "";
            Fecha_AplicaRM = new DateTime(1900, 1, 1);
            NominaAplicaRM = 0;
            Usuario_AplicaRM = "";
            Fecha_AplicaPL = new DateTime(1900, 1, 1);
            NominaAplicaPL = 0;
            Usuario_AplicaPL = "";
            MsgError = "";
            NomCompleto = "";
            TipoPlanilla = 0;
            SucNombre = "";
            SalHora = 0.0M;
        }
    }
}

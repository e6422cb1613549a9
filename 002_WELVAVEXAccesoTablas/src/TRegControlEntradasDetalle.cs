/*
 * Holds one dated row of entry-control hour figures for an employee, identified by ID, company,
 * branch and employee. The constructor sets all fifteen properties, so no string is null and every
 * date starts at one fixed early value.
 */
using System;

namespace WELVAVEX.AccesoTablas
{
    public class TRegControlEntradasDetalle
    {
        public long ID { get; set; }
        public int Empresa { get; set; }
        public int Sucursal { get; set; }
        public int Empleado { get; set; }
        public DateTime Fecha { get; set; }
        public decimal HorasExtra { get; set; }
        public decimal HorasNoLab { get; set; }
        public decimal HorasDobles { get; set; }
        public bool Feriado { get; set; }
        /// <summary>
        /// HorasCalc and HorasJornada are DateTime values, not decimals like the other hour fields,
        /// so any arithmetic mixing them with HorasExtra or Diferencia needs a conversion first.
        /// </summary>
        public DateTime HorasCalc { get; set; }
        public DateTime HorasJornada { get; set; }
        public decimal Diferencia { get; set; }
        public decimal DiferenciaMod { get; set; }
        public string Estado { get; set; }
        public string MsgError { get; set; }

        public TRegControlEntradasDetalle()
        {
            ID = 0;
            Empresa = 0;
            Sucursal = 0;
            Empleado = 0;
            Fecha = new DateTime(1900, 1, 1);
            HorasExtra = 0.0M;
            HorasNoLab = 0.0M;
            HorasDobles = 0.0M;
            Feriado = false;
            HorasCalc = new DateTime(1900, 1, 1);
            HorasJornada = new DateTime(1900, 1, 1);
            Diferencia = 0.0M;
            DiferenciaMod = 0.0M;
            Estado = "";
            MsgError = "";
        }
    }
}

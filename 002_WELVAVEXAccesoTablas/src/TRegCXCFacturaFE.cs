/*
 * Holds the data for one electronic invoice: a key, company and customer ids as text, date,
 * amount, CABYS and tax type codes, concept, seller, collector, number and numeric key.
 */
using System;

namespace WELVAVEX.AccesoTablas
{
    public class TRegCXCFacturaFE
    {
        public string Llave { get; set; } = string.Empty;
        public string Ced_Empresa { get; set; } = string.Empty;
        public string Ced_Cliente { get; set; } = string.Empty;
        /// <summary>
        /// The seven-argument form gives 1900-01-01 at midnight with zero milliseconds, the same
        /// value the three-argument form produces elsewhere.
        /// </summary>
        public DateTime Fecha_Factura { get; set; } = new DateTime(1900, 1, 1, 0, 0, 0, 0);
        public decimal Monto { get; set; } = System.Decimal.Zero;
        public int Tipo_Cabys { get; set; } = 0;
        public int Tipo_Impuesto { get; set; } = 0;
        public string Concepto { get; set; } = string.Empty;
        public int Vendedor { get; set; } = 0;
        public int Cobrador { get; set; } = 0;
        public string Numero { get; set; } = string.Empty;
        public string Clave_Numerica { get; set; } = string.Empty;
    }
}

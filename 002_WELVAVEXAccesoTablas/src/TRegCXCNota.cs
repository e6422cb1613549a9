/*
 * Holds one receivable note: type, number, customer, dates, currency, branch, linked invoice,
 * amounts with their parts, numbering fields and a state, plus MsgError.
 */
using System;

namespace WELVAVEX.AccesoTablas
{
    public class TRegCXCNota
    {
        public int Empresa { get; set; } = 0;
        public int Tipo { get; set; } = 0;
        public string Numero { get; set; } = "";
        public int Cliente { get; set; } = 0;
        public DateTime Fecha { get; set; } = new DateTime(1900, 1, 1);
        public DateTime FechaVencimiento { get; set; } = new DateTime(1900, 1, 1);
        public int Moneda { get; set; } = 0;
        public int Sucursal { get; set; } = 0;
        /// <summary>
        /// IDTipoDoc, Factura, Monto, Saldo and ClaveNumerica have no initializer. The numbers
        /// start at zero, but Factura and ClaveNumerica start null, not empty.
        /// </summary>
        public int IDTipoDoc { get; set; }
        public string Factura { get; set; }
        public decimal Monto { get; set; }
        public decimal Saldo { get; set; }
        /// <summary>
        /// This member is spelled SubTotal with a capital T, while TRegCXCFactura spells it
        /// Subtotal; code mapping between the two must use each spelling.
        /// </summary>
        public decimal SubTotal { get; set; } = decimal.Zero;
        public decimal Descuento { get; set; } = decimal.Zero;
        public decimal ImpVentas { get; set; } = decimal.Zero;
        public string NumConsecutivo { get; set; } = "";
        public string ClaveNumerica { get; set; }
        public string Serie { get; set; } = "";
        public string Resolucion { get; set; } = "";
        public int Estado { get; set; } = 0;
        public string MsgError { get; set; } = "";
    }
}

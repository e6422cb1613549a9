/*
 * Holds one payable note: supplier, currency, branch, note and invoice numbers, amounts with their
 * parts, serie, resolucion and dates. It has no MsgError member, unlike most of these record
 * types.
 */
using System;

namespace WELVAVEX.AccesoTablas
{
    public class TRegCXPNota
    {
        public int ID { get; set; } = 0;
        public int Empresa { get; set; } = 0;
        public int Proveedor { get; set; } = 0;
        public int Moneda { get; set; } = 0;
        public int Sucursal { get; set; } = 0;
        public string NumNota { get; set; } = "";
        /// <summary>
        /// NumFactura and FacturaNumero are two separate strings; nothing here links them.
        /// </summary>
        public string NumFactura { get; set; } = "";
        public string FacturaNumero { get; set; } = "";
        public decimal SubTotal { get; set; } = decimal.Zero;
        public decimal Descuento { get; set; } = decimal.Zero;
        public decimal ImpVentas { get; set; } = decimal.Zero;
        public decimal Monto { get; set; } = decimal.Zero;
        public decimal Saldo { get; set; } = decimal.Zero;
        /// <summary>
        /// Debito starts true, the only flag in these types with a true default, so a fresh note
        /// counts as debit unless a caller clears it.
        /// </summary>
        public bool Debito { get; set; } = true;
        public string Serie { get; set; } = "";
        public string Resolucion { get; set; } = "";
        public DateTime Fecha { get; set; } = new DateTime(1900, 1, 1);
        public DateTime FechaVencimiento { get; set; } = new DateTime(1900, 1, 1);
    }
}

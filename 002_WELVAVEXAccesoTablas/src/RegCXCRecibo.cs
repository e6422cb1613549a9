/*
 * Holds a receipt and the invoices it covers. TRegCXCRecibo carries the header values and a list
 * of TRegCXCReciboFacturas entries, each pairing an invoice number with an amount.
 */
using System;
using System.Collections.Generic;

namespace WELVAVEX.AccesoTablas
{
    public class TRegCXCRecibo
    {
        public int Empresa { get; set; } = 0;
        public int Cliente { get; set; } = 0;
        public int Cobrado { get; set; } = 0;
        public int Moneda { get; set; } = 0;
        public int Sucursal { get; set; } = 0;
        public int Cobrador { get; set; } = 0;
        public string Numero { get; set; } = "";
        public string Concepto { get; set; } = "";
        /// <summary>
        /// No initializer, so this is null until a caller assigns a list; every other member here
        /// gets a default.
        /// </summary>
        public List<TRegCXCReciboFacturas> Facturas { get; set; }
        public decimal Saldo { get; set; } = System.Decimal.Zero;
        public decimal Monto { get; set; } = System.Decimal.Zero;
        public DateTime Fecha { get; set; } = new DateTime(1900, 1, 1);
    }

    public class TRegCXCReciboFacturas
    {
        public string Numero { get; set; } = "";
        public decimal Monto { get; set; } = System.Decimal.Zero;

    }
}

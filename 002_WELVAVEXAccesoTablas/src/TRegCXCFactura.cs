/*
 * Holds one receivable invoice: identifiers, customer, seller, collector, dates, currency, branch
 * and amounts with their subtotal, discount and tax parts, plus numbering fields and a MsgError
 * text.
 */
namespace WELVAVEX.AccesoTablas
{
    public class TRegCXCFactura
    {
        public int ID { get; set; } = 0;
        public int Empresa { get; set; } = 0;
        public string Numero { get; set; } = "";
        public int Cliente { get; set; } = 0;
        public int Vendedor { get; set; } = 0;
        public int Cobrador { get; set; } = 0;
        public int TipoDoc { get; set; } = 0;
        public System.DateTime Fecha { get; set; } = new System.DateTime(1900, 1, 1);
        public System.DateTime FechaVencimiento { get; set; } = new System.DateTime(1900, 1, 1);
        public int Moneda { get; set; } = 0;
        public int Sucursal { get; set; } = 0;
        /// <summary>
        /// Monto and Saldo have no initializer, so they start at decimal's default of zero, the
        /// same value as the explicit zeros below.
        /// </summary>
        public decimal Monto { get; set; }
        public decimal Saldo { get; set; }
        public decimal Subtotal { get; set; } = decimal.Zero;
        public decimal Descuento { get; set; } = decimal.Zero;
        public decimal ImpVentas { get; set; } = decimal.Zero;
        public string NumConsecutivo { get; set; } = "";
        /// <summary>
        /// ClaveNumerica has no initializer and starts null, while the other strings here start
        /// empty.
        /// </summary>
        public string ClaveNumerica { get; set; }
        public string Serie { get; set; } = "";
        public string Resolucion { get; set; } = "";
        public string Concepto { get; set; } = "";
        /// <summary>
        /// Factura_Numero is a string separate from Numero; nothing in this class relates the two.
        /// </summary>
        public string Factura_Numero { get; set; } = "";
        public string MsgError { get; set; } = "";
    }
}

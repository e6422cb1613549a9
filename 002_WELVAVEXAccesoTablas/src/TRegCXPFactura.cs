/*
 * Holds one payable invoice: company, boleta, order, supplier, currency, branch, number, concept,
 * dates, and amounts split into subtotal, discount and tax. It also carries the editing user,
 * serie, resolucion and MsgError.
 */
using System;

namespace WELVAVEX.AccesoTablas
{
    public class TRegCXPFactura
    {
        public int ID { get; set; } = 0;
        public int Empresa { get; set; } = 0;
        public int Boleta { get; set; } = 0;
        public int Orden { get; set; } = 0;
        public int Proveedor { get; set; } = 0;
        public int Moneda { get; set; } = 0;
        public int Sucursal { get; set; } = 0;
        /// <summary>
        /// NumFactura is a string, while Boleta and Orden above are ints.
        /// </summary>
        public string NumFactura { get; set; } = "";
        public string Concepto { get; set; } = "";
        public DateTime Fecha { get; set; } = new DateTime(1900, 1, 1);
        public DateTime FechaVencimiento { get; set; } = new DateTime(1900, 1, 1);
        public decimal SubTotal { get; set; } = decimal.Zero;
        public decimal Descuento { get; set; } = decimal.Zero;
        public decimal ImpVentas { get; set; } = decimal.Zero;
        public decimal Monto { get; set; } = decimal.Zero;
        public decimal Saldo { get; set; } = decimal.Zero;
        public string Usuario_Modifica { get; set; } = "";
        public DateTime Usuario_Fecha_Actualiza { get; set; } = new DateTime(1900, 1, 1);
        public string Serie { get; set; } = "";
        public string Resolucion { get; set; } = "";
        /// <summary>
        /// MsgError has no initializer and starts null, while every other record type here that has
        /// this member starts it empty.
        /// </summary>
        public string MsgError { get; set; }
    }
}

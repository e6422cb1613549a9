/*
 * Holds a period snapshot of one account's balances for a company: period start and end, a numeric
 * account, thirteen decimal slots Saldo_00 to Saldo_12, an update date, and the ColumnaNombre and
 * Total pair. The constructor starts every balance and Total at 0, strings empty and all three
 * dates at 1900-01-01, so a new snapshot covers no real period until both bounds are set.
 */
namespace WELVAVEX.AccesoTablas
{
    using System;
    using System.Data.SqlClient;
    using WELVAVEX.AccesoDatos;
    
    public class TRegCatalogoHist
    {
        public int Empresa { get; set; }
        public DateTime InicioPeriodo { get; set; }
        public DateTime FinPeriodo { get; set; }
        /// <summary>
        /// An int here, whereas TRegCatalogo keeps the code in a string Cuenta and the numeric key
        /// in ID.
        /// </summary>
        public int Cuenta { get; set; }
        public decimal Saldo_00 { get; set; }
        public decimal Saldo_01 { get; set; }
        public decimal Saldo_02 { get; set; }
        public decimal Saldo_03 { get; set; }
        public decimal Saldo_04 { get; set; }
        public decimal Saldo_05 { get; set; }
        public decimal Saldo_06 { get; set; }
        public decimal Saldo_07 { get; set; }
        public decimal Saldo_08 { get; set; }
        public decimal Saldo_09 { get; set; }
        public decimal Saldo_10 { get; set; }
        public decimal Saldo_11 { get; set; }
        public decimal Saldo_12 { get; set; }
        public DateTime Fecha_Actualizacion { get; set; }
        public string MsgError { get; set; }
        public string ColumnaNombre { get; set; }
        /// <summary>
        /// Set on its own and not derived from the Saldo slots in this class.
        /// </summary>
        public decimal Total { get; set; }

        public TRegCatalogoHist()
        {
            Empresa = 0;
            InicioPeriodo = new DateTime(1900, 1, 1);
            FinPeriodo = new DateTime(1900, 1, 1);
            Cuenta = 0;
            Saldo_00 = 0.0M;
            Saldo_01 = 0.0M;
            Saldo_02 = 0.0M;
            Saldo_03 = 0.0M;
            Saldo_04 = 0.0M;
            Saldo_05 = 0.0M;
            Saldo_06 = 0.0M;
            Saldo_07 = 0.0M;
            Saldo_08 = 0.0M;
            Saldo_09 = 0.0M;
            Saldo_10 = 0.0M;
            Saldo_11 = 0.0M;
            Saldo_12 = 0.0M;
            Fecha_Actualizacion = new DateTime(1900, 1, 1);
            ColumnaNombre = string.Empty;
            Total = 0;
            MsgError = "";
        }
    }
}

/*
 * Holds one account's balances split by cost center: company, account ID, cost center, thirteen
 * decimal slots Saldo_00 to Saldo_12, a string state, an EsHijo flag, an update date and a Monto.
 * The constructor starts the amounts at 0, the strings empty, EsHijo false and the date at
 * 1900-01-01.
 */
namespace WELVAVEX.AccesoTablas
{
    using WELVAVEX.AccesoDatos;
    using System;
    using System.Data.SqlClient;
    
    public class TRegCatalogoXCentroCosto
    {
        public int Empresa { get; set; }
        public int ID { get; set; }
        public int Centro_Costo { get; set; }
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
        /// <summary>
        /// A string here, while TRegCatalogo keeps Estado as an int, so values cannot be copied
        /// between them without conversion.
        /// </summary>
        public string Estado { get; set; }
        public bool EsHijo { get; set; }
        public DateTime Fecha_Actualizacion { get; set; }
        public string MsgError { get; set; }
        /// <summary>
        /// Monto is separate from the Saldo slots and starts at 0; nothing here fills it from them.
        /// </summary>
        public decimal Monto { get; set; }

        public TRegCatalogoXCentroCosto()
        {
            Empresa = 0;
            ID = 0;
            Centro_Costo = 0;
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
            Estado = "";
            EsHijo = false;
            Fecha_Actualizacion = new DateTime(1900, 1, 1);
            MsgError = "";
            Monto = 0.0M;
        }
    }
}

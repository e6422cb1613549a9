/*
 * Holds one bank account record for a company: linked ledger account, several running balances, a
 * set of document counters, bank settings and an audit pair. The constructor starts every number
 * at 0, every string as empty and both dates at 1900-01-01, so a new object is never half-null.
 */
namespace WELVAVEX.AccesoTablas
{
    using System;
    using System.Data.SqlClient;
    using WELVAVEX.AccesoDatos;

    public class TRegCBCuentas
    {
        public int Empresa { get; set; }
        public int ID { get; set; }
        public string Nombre { get; set; }
        public int Cuenta_Conta { get; set; }
        /// <summary>
        /// The four balances are double rather than decimal, so sums built from them carry binary
        /// rounding.
        /// </summary>
        public double Saldo_Inicial { get; set; }
        public double Saldo { get; set; }
        public double Saldo_Conciliado { get; set; }
        public double Saldo_bancos { get; set; }
        public int Moneda { get; set; }
        /// <summary>
        /// Separate counters for checks, printing, notes, deposits, transfers and debit notes; all
        /// start at 0 and nothing here advances them.
        /// </summary>
        public int ConsCheque { get; set; }
        public int consecutivo_impresion { get; set; }
        public int ConsNotas { get; set; }
        public int ConsDepositos { get; set; }
        public int ConsTransferencias { get; set; }
        public int ConsNotaD { get; set; }
        public int Estado { get; set; }
        /// <summary>
        /// 1900-01-01 is this class's "not set" value for both update dates.
        /// </summary>
        public DateTime Fecha_Actualizacion { get; set; }
        public string tipoBanco { get; set; }
        public string NumPlan { get; set; }
        public int NumEnvio { get; set; }
        public int Centro_Costo { get; set; }
        public string NumCliente { get; set; }
        public string Usuario_Modifica { get; set; }
        public DateTime Usuario_Fecha_Actualiza { get; set; }
        public string MsgError { get; set; }

        public TRegCBCuentas()
        {
            Empresa = 0;
            ID = 0;
            Nombre = "";
            Cuenta_Conta = 0;
            Saldo_Inicial = 0;
            Saldo = 0;
            Saldo_Conciliado = 0;
            Saldo_bancos = 0;
            Moneda = 0;
            ConsCheque = 0;
            consecutivo_impresion = 0;
            ConsNotas = 0;
            ConsDepositos = 0;
            ConsTransferencias = 0;
            ConsNotaD = 0;
            Estado = 0;
            Fecha_Actualizacion = new DateTime(1900, 1, 1);
            tipoBanco = "";
            NumPlan = "";
            NumEnvio = 0;
            Centro_Costo = 0;
            NumCliente = "";
            Usuario_Modifica = "";
            Usuario_Fecha_Actualiza = new DateTime(1900, 1, 1);
            MsgError = "";
        }
    }
}

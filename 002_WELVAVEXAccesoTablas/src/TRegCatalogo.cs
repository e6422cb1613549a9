/*
 * Holds one chart-of-accounts entry for a company: code, name, a Padres string and IdPadre for its
 * parent, type, level and thirteen decimal balances Saldo_00 through Saldo_12. It also carries a
 * state, update dates, an external account code, and ColumnaNombre and Total, which are separate
 * from the balance slots. The constructor starts all balances and Total at 0, strings empty, both
 * dates at 1900-01-01 and CambiaTipo false.
 */
namespace WELVAVEX.AccesoTablas
{
    using System;
    using System.Data.SqlClient;
    using WELVAVEX.AccesoDatos;
    
    public class TRegCatalogo
    {
        public int Empresa { get; set; }
        public int ID { get; set; }
        /// <summary>
        /// Cuenta is the account code as text, while ID is the numeric key; the history class
        /// TRegCatalogoHist stores Cuenta as an int.
        /// </summary>
        public string Cuenta { get; set; }
        public string Nombre { get; set; }
        /// <summary>
        /// Two parent references are kept side by side, the string Padres and the numeric IdPadre,
        /// and nothing here keeps them in step.
        /// </summary>
        public string Padres { get; set; }
        public int Tipo { get; set; }
        public int Nivel { get; set; }
        /// <summary>
        /// Thirteen slots, 00 to 12, each starting at 0; any sum across them is left to the caller,
        /// since Total is set on its own and not computed here.
        /// </summary>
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
        public int Estado { get; set; }
        public DateTime Fecha_Actualizacion { get; set; }
        public string CuentaSAP { get; set; }
        public string Usuario_Modifica { get; set; }
        public DateTime Usuario_Fecha_Actualiza { get; set; }
        /// <summary>
        /// ColumnaNombre and Total form a name and amount pair apart from the numbered balances;
        /// both start empty or 0.
        /// </summary>
        public string ColumnaNombre { get; set; }
        public decimal Total { get; set; }
        public string MsgError { get; set; }
        public int IdPadre { get; set; }
        public bool CambiaTipo { get; set; }

        public TRegCatalogo()
        {
            Empresa = 0;
            ID = 0;
            Cuenta = ""; 
            Nombre = "";
            Padres = "";
            Tipo = 0;
            Nivel = 0;
            Saldo_00 = 0;
            Saldo_01 = 0;
            Saldo_02 = 0;
            Saldo_03 = 0;
            Saldo_04 = 0;
            Saldo_05 = 0;
            Saldo_06 = 0;
            Saldo_07 = 0;
            Saldo_08 = 0;
            Saldo_09 = 0;
            Saldo_10 = 0;
            Saldo_11 = 0;
            Saldo_12 = 0;
            Estado = 0;
            Fecha_Actualizacion = new DateTime(1900, 1, 1);
            CuentaSAP = "";
            Usuario_Modifica = "";
            Usuario_Fecha_Actualiza = new DateTime(1900,1,1);
            ColumnaNombre = string.Empty;
            Total = 0;
            MsgError = "";
            IdPadre = 0;
            CambiaTipo = false;
        }
    }
}

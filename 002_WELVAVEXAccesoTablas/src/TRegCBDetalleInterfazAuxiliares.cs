/*
 * Holds one line of an auxiliary interface document: account, cost center and description with a
 * single Monto and a Credito flag. The constructor starts numbers at 0, strings empty and Credito
 * as false.
 */
namespace WELVAVEX.AccesoTablas
{
    using System.Data.SqlClient;
    using WELVAVEX.AccesoDatos;
    
    public class TRegCBDetalleInterfazAuxiliares
    {
        public int Empresa { get; set; }
        public int Cheque { get; set; }
        public int Num_Linea { get; set; }
        public int Cuenta_Contable { get; set; }
        /// <summary>
        /// One amount plus a side flag, unlike TRegAsientoDetalle, which keeps separate debit and
        /// credit columns; converting between them means splitting by this flag.
        /// </summary>
        public bool Credito { get; set; }
        public double Monto { get; set; }
        public string Descripcion { get; set; }
        public int Centro_Costo { get; set; }
        public string MsgError { get; set; }

        public TRegCBDetalleInterfazAuxiliares()
        {
            Empresa = 0;
            Cheque = 0;
            Num_Linea = 0;
            Cuenta_Contable = 0;
            Credito = false;
            Monto = 0;
            Descripcion = "";
            Centro_Costo = 0;
            MsgError = "";
        }
    }
}

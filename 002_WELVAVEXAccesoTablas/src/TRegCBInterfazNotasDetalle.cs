namespace WELVAVEX.AccesoTablas
{
    using System.Data.SqlClient;
    using WELVAVEX.AccesoDatos;
    
    /// <summary>
    /// Holds one line of an interface note: account, side flag, double amount, description and cost
    /// center. Nota is a string, the same type as TRegCBInterfazNotas.ID, and everything starts at
    /// 0, empty or false.
    /// </summary>
    public class TRegCBInterfazNotasDetalle
    {
        public int Empresa { get; set; }
        public string Nota { get; set; }
        public int Linea { get; set; }
        public int CtaContable { get; set; }
        public bool Credito { get; set; }
        public double Monto { get; set; }
        public string Descripcion { get; set; }
        public int Centro_Costo { get; set; }
        public string MsgError { get; set; }

        public TRegCBInterfazNotasDetalle()
        {
            Empresa = 0;
            Nota = "";
            Linea = 0;
            CtaContable = 0;
            Credito = false;
            Monto = 0;
            Descripcion = "";
            Centro_Costo = 0;
            MsgError = "";
        }
    }
}

namespace WELVAVEX.AccesoTablas
{
    /// <summary>
    /// Salary advance that applies to one employee in one pay run. Adelanto is read as an amount
    /// or a percentage according to IndMontoPorc.
    /// </summary>
    public class TRegDetalleAdelanto
    {
        public int Empresa { get; set; }
        public int Empleado { get; set; }
        public string IndMontoPorc { get; set; }
        public decimal Adelanto { get; set; }
        public string MsgError { get; set; }

        public TRegDetalleAdelanto()
        {
            Empresa = 0;
            Empleado = 0;
            IndMontoPorc = "";
            Adelanto = 0.0M;
            MsgError = "";
        }
    }
}

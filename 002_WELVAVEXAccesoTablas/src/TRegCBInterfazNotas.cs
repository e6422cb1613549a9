namespace WELVAVEX.AccesoTablas
{
    using System;
    using WELVAVEX.AccesoDatos;
    
    /// <summary>
    /// Holds the header of an interface note: string id and type, account, date, decimal amount,
    /// concept, module and document id, plus a finished flag. The constructor starts the date at
    /// 1900-01-01 and the rest at 0, empty or false.
    /// </summary>
    public class TRegCBInterfazNotas
    {
        public int Empresa { get; set; }
        /// <summary>
        /// ID and IDDocum are strings here, while TRegCBInterfazAuxiliares uses int for both, so
        /// the two headers cannot share key handling as they are.
        /// </summary>
        public string ID { get; set; }
        public string Tipo { get; set; }
        public int Cuenta { get; set; }
        public DateTime Fecha { get; set; }
        public decimal Monto { get; set; }
        public string Concepto { get; set; }
        public bool Terminado { get; set; }
        public int Modulo { get; set; }
        public string IDDocum { get; set; }
        public string MsgError { get; set; }

        public TRegCBInterfazNotas()
        {
            Empresa = 0;
            ID = "";
            Tipo = "";
            Cuenta = 0;
            Fecha = new DateTime(1900, 1, 1);
            Monto = 0.0M;
            Concepto = "";
            Terminado = false;
            Modulo = 0;
            IDDocum = "";
            MsgError = "";
        }
    }
}

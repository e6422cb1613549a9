/*
 * Holds the header of an auxiliary interface document: account, date, payee, double amount,
 * concept, source module and document id, an exchange value and a finished flag. The constructor
 * starts the date at 1900-01-01, numbers at 0, strings empty and Terminado as false.
 */
namespace WELVAVEX.AccesoTablas
{
    using System;
    using System.Data.SqlClient;
    using WELVAVEX.AccesoDatos;
    
    public class TRegCBInterfazAuxiliares
    {
        public int Empresa { get; set; }
        public int ID { get; set; }
        public int Cuenta { get; set; }
        public DateTime Fecha { get; set; }
        public string Beneficiario { get; set; }
        public double Monto { get; set; }
        public string Concepto { get; set; }
        public bool Terminado { get; set; }
        public int Modulo { get; set; }
        public int IDDocum { get; set; }
        public double Cambio { get; set; }
        public string MsgError { get; set; }

        public TRegCBInterfazAuxiliares()
        {
            Empresa = 0;
            ID = 0;
            Cuenta = 0;
            Fecha = new DateTime(1900, 1, 1);
            Beneficiario = "";
            Monto = 0;
            Concepto = "";
            Terminado = false;
            Modulo = 0;
            IDDocum = 0;
            Cambio = 0;
            MsgError = "";
        }
    }
}

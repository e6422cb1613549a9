/*
 * Holds one bank deposit for a company and account, with cash and check parts kept apart as
 * decimals. The constructor starts the date at 1900-01-01.
 */
namespace WELVAVEX.AccesoTablas
{
    using System;
    using System.Data.SqlClient;
    using WELVAVEX.AccesoDatos;

    public class TRegCBDeposito
    {
        /// <summary>
        /// ID, NumeroCheque and MsgError are not set in the constructor, so they start as 0, null
        /// and null.
        /// </summary>
        public int ID { get; set; }
        public int Empresa { get; set; }
        public int Cuenta { get; set; }
        public string Numero { get; set; }
        public string Descripcion { get; set; }
        public DateTime Fecha { get; set; }
        public decimal DetalleEfectivo { get; set; }
        public decimal DetalleCheque { get; set; }
        public string NumeroCheque { get; set; }
        public string MsgError { get; set; }

        public TRegCBDeposito()
        {
            Empresa = 0;
            Cuenta = 0;
            Numero = "";
            Descripcion = "";
            Fecha = new DateTime(1900,1,1);
            DetalleCheque = 0;
            DetalleEfectivo = 0;
        }

    }
}

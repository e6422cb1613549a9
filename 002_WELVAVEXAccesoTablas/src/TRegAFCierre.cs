/*
 * Holds a company's year and month close with the closing user, an audit pair and error text. The
 * constructor sets the update stamp to 1900-01-01.
 */
namespace WELVAVEX.AccesoTablas
{
    using System;
    using System.Data.SqlClient;
    using WELVAVEX.AccesoDatos;
    
    public class TRegAFCierre
    {
        public int Empresa { get; set; }
        public int Ano { get; set; }
        public int Mes { get; set; }
        public string Usuario { get; set; }
        public string Usuario_Modifica { get; set; }
        public DateTime Usuario_Fecha_Actualiza { get; set; }
        public string MsgError { get; set; }
        /// <summary>
        /// Not set in the constructor, so it starts at DateTime.MinValue rather than the 1900-01-01
        /// used for Usuario_Fecha_Actualiza.
        /// </summary>
        public DateTime Fecha { get; set; }

        public TRegAFCierre()
        {
            Empresa = 0;
            Ano = 0;
            Mes = 0;
            Usuario = "";
            Usuario_Modifica = "";
            Usuario_Fecha_Actualiza = new DateTime(1900, 1, 1);
            MsgError = "";
        }
    }
}

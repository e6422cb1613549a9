/*
 * Holds connection settings for one company and chain pair: server, company, database type, user
 * name, and two password members, one plain and one encrypted.
 */
using System;

namespace WELVAVEX.AccesoTablas
{
   public class TRegParametroCadenaDatos
    {
        public Int16 Emp_Id { get; set; }
        public Int16 Cadena_Id { get; set; }
        public string SAPServer { get; set; }
        public string SAPCompany { get; set; }
        public string SAPTipoBD { get; set; }
        public string SAPUserName { get; set; }
        public string SAPPassword { get; set; }
        public string SAPPassEncrip { get; set; }
        
        public string MsgError { get; set; }
        /// <summary>
        /// Both ids are 16-bit and start at 0; all text members start empty.
        /// </summary>
        public TRegParametroCadenaDatos()
        {
            Emp_Id = 0;
            Cadena_Id = 0;
            SAPServer = "";
            SAPCompany = "";
            SAPTipoBD = "";
            SAPUserName = "";
            SAPPassword = "";
            SAPPassEncrip = "";
            MsgError = "";
        }
    }
}

/*
 * One record with a company, an id, a Provision code, a Numero, a description and audit fields;
 * numbers start at zero, strings at empty and the update date at 1 January 1900.
 */
using System;

namespace WELVAVEX.AccesoTablas
{
    public class TRegPolizas
    {
        public int Empresa { get; set; }
        public int id { get; set; }
        public int Provision { get; set; }
        /// <summary>
        /// Numero is a string, so leading zeros or letters in it are kept as given.
        /// </summary>
        public string Numero { get; set; }
        public string Descripcion { get; set; }
        public string Usuario_Modifica { get; set; }
        public DateTime Usuario_Fecha_Actualiza { get; set; }
        public string MsgError { get; set; }

        public TRegPolizas()
        {
            Empresa = 0;
            id = 0;
            Provision = 0;
            Numero = "";
            Descripcion = "";
            Usuario_Modifica = "";
            Usuario_Fecha_Actualiza = new DateTime(1900, 1, 1);
            MsgError = "";
        }
    }
}

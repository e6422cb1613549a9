/*
 * Holds a simple log entry of company, movement text, date, user and comment; the constructor
 * fills every member, with 1900-01-01 standing for a date not yet set.
 */
using System;

namespace WELVAVEX.AccesoTablas
{
    public class TRegAuditoria
    {
        public int Empresa { get; set; }
        public string Movimiento { get; set; }
        public DateTime Fecha { get; set; }
        public string Usuario { get; set; }
        public string Comentario { get; set; }
        public string MsgError { get; set; }
        public TRegAuditoria()
        {
            Empresa = 0;
            Movimiento = "";
            Fecha = new DateTime(1900, 1, 1);
            Usuario = "";
            Comentario = "";
            MsgError = "";
        }
    }
}

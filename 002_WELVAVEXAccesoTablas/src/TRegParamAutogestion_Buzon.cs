/*
 * One mailbox entry kept in TRegParamAutogestion.Buzones: company, recipient name, address and
 * audit fields. Strings start empty, and both dates start at 1 January 1900 through DateTime.Parse
 * of the text "1900/01/01".
 */
using System;

namespace WELVAVEX.AccesoTablas
{
    public class TRegParamAutogestion_Buzon
    {
        public int Empresa { get; set; }
        public string Destinatario { get; set; }
        public string Correo { get; set; }
        public DateTime FechaActualizacion { get; set; }
        public String Usuario_Modifica { get; set; }
        public DateTime Usuario_Fecha_Actualiza { get; set; }

        public TRegParamAutogestion_Buzon()
        {
            Empresa = 0;
            Destinatario = "";
            Correo = "";
            FechaActualizacion = DateTime.Parse("1900/01/01");
            Usuario_Modifica = "";
            Usuario_Fecha_Actualiza = DateTime.Parse("1900/01/01");
        }
    }
}

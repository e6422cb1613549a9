/*
 * Holds one corporation's identity and contact data, two update timestamps and the modifying user,
 * plus MsgError for reporting a failure alongside the record. Every string starts empty and both
 * dates start at the same fixed early value.
 */
using System;

namespace WELVAVEX.AccesoTablas
{
    public class TRegCorporacion
    {
        /// <summary>
        /// Corporacion_Id is Int16, so only values from -32768 to 32767 fit; an int from a caller
        /// needs an explicit cast.
        /// </summary>
        public Int16 Corporacion_Id { get; set; }
        public string Corporacion_Nombre { get; set; }
        public string Corporacion_Direccion { get; set; }
        public string Corporacion_Email { get; set; }
        public string Corporacion_Fax { get; set; }
        public string Corporacion_Telefono { get; set; }
        public string Corporacion_Site { get; set; }
        public DateTime Corporacion_Fecha_Actualizacion { get; set; }
        public string Corporacion_CedulaJuridica { get; set; }
        public string Usuario_Modifica { get; set; }
        public DateTime Usuario_Fecha_Actualiza { get; set; }
        public string MsgError { get; set; }

        public TRegCorporacion()
        {
            Corporacion_Id = 0;
            Corporacion_Nombre = "";
            Corporacion_Direccion = "";
            Corporacion_Email = "";
            Corporacion_Fax = "";
            Corporacion_Telefono = "";
            Corporacion_Site = "";
            Corporacion_Fecha_Actualizacion = new DateTime(1900, 1, 1);
            Corporacion_CedulaJuridica = "";
            Usuario_Modifica = "";
            Usuario_Fecha_Actualiza = new DateTime(1900, 1, 1);
            MsgError = "";
        }
    }
}

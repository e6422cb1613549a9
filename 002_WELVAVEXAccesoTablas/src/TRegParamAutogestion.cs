/*
 * Holds a company's self-service settings: image location, welcome text, a year count, outgoing
 * address and subject, application path, a day count, a recipient for mailings and a list of
 * mailboxes. Buzones carries TRegParamAutogestion_Buzon entries and starts as an empty list, so
 * callers can add or iterate over a new record without a null check. Strings start empty, numbers
 * at zero and both dates at 1 January 1900.
 */
using System;
using System.Collections.Generic;

namespace WELVAVEX.AccesoTablas
{
    public class TRegParamAutogestion
    {
        public int Empresa { get; set; }

        public string UbicacionImagen { get; set; }

        public string ComentarioInicio { get; set; }

        /// <summary>
        /// CantidadAnos is a short, so it holds at most 32767.
        /// </summary>
        public short CantidadAnos { get; set; }

        public string CorreoSalida { get; set; }

        public string CorreoAsunto { get; set; }

        public string RutaAplicacion { get; set; }

        public int DiasAnular { get; set; }

        public DateTime FechaActualizacion { get; set; }

        public String Usuario_Modifica { get; set; }

        public DateTime Usuario_Fecha_Actualiza { get; set; }

        public List<TRegParamAutogestion_Buzon> Buzones { get; set; }

        public string MsgError { get; set; }

        public string CorreoDestinatarioEnvios { get; set; }

        public TRegParamAutogestion()
        {
            Empresa = 0;
            UbicacionImagen = "";
            ComentarioInicio = "";
            CantidadAnos = 0;
            CorreoSalida = "";
            CorreoAsunto = "";
            RutaAplicacion = "";
            DiasAnular = 0;
            Buzones = new List<TRegParamAutogestion_Buzon>(); ;
            MsgError = "";
            Usuario_Modifica = "";
            // DateTime.Parse reads the text "1900/01/01" with the current culture to give the same
            // 1 January 1900 default that TRegParamAutogestion_Buzon uses.
            FechaActualizacion = DateTime.Parse("1900/01/01");
            Usuario_Fecha_Actualiza = DateTime.Parse("1900/01/01");
            CorreoDestinatarioEnvios = "";
        }
    }
}

/*
 * Describes one installed module: its id and name, install and update dates, a general-update
 * flag, and the database, deployment name and server it uses.
 */
using System;

namespace WELVAVEX.AccesoTablas
{
   public class TRegModulos
    {
        public int ID { get; set; }
        public string Nombre { get; set; }
        public DateTime Instalacion { get; set; }
        public bool Act_General { get; set; }
        public string BaseDeDatos { get; set; }
        public string Nom_Despliegue { get; set; }
        public DateTime Fecha_Actualizacion { get; set; }
        public string Servidor { get; set; }
        public string MsgError { get; set; }

        /// <summary>
        /// Both dates start at 1900-01-01 and Act_General at false; every text member starts empty.
        /// </summary>
        public TRegModulos()
        {
            ID = 0;
            Nombre = "";
            Instalacion = new DateTime(1900, 1, 1);
            Act_General = false;
            BaseDeDatos = "";
            Nom_Despliegue = "";
            Fecha_Actualizacion = new DateTime(1900, 1, 1);
            Servidor = "";
            MsgError = "";
        }
    }
}

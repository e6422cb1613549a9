/*
 * Holds one currency with its full and short names, description, base-currency flag, update date,
 * two codes and an Empresas number.
 */
using System;

namespace WELVAVEX.AccesoTablas
{
   public class TRegMonedas
    {
        public int ID { get; set; }
        public int? Empresa { get; set; }
        public string Nombre { get; set; }
        public string Nombre_Corto { get; set; }
        public string Descripcion { get; set; }
        public Boolean Es_Base { get; set; }
        public DateTime Fecha_Actualizacion { get; set; }
        public Int16? Codigo { get; set; }
        public int Empresas { get; set; }
        public string Codigo_Tributacion { get; set; }
        public string MsgError { get; set; }

        /// <summary>
        /// Empresa and Codigo are nullable, but the constructor sets both to 0, so null only
        /// appears when a caller assigns it; Empresa and Empresas are separate members.
        /// </summary>
        public TRegMonedas()
        {
            ID = 0;
            Empresa = 0;
            Nombre = "";
            Nombre_Corto = "";
            Descripcion = "";
            Es_Base = false;
            Fecha_Actualizacion = new DateTime(1900, 1, 1);
            Codigo = 0;
            Empresas = 0;
            Codigo_Tributacion = "";
            MsgError = "";
        }
    }
}

/*
 * Describes one area row keyed by Id and Empresa; the constructor sets every property, using empty
 * strings, zeros and 1900-01-01 for the update date, so no member starts null.
 */
using System;

namespace WELVAVEX.AccesoTablas
{
    public class TRegAreas
    {
        public int Id { get; set; }
        public int Empresa { get; set; }
        public string Descripcion { get; set; }
        public string Usuario_Modifica { get; set; }
        public DateTime Usuario_Fecha_Actualiza { get; set; }
        public string MsgError { get; set; }
        public TRegAreas()
        {
            Id = 0;
            Descripcion = "";
            Usuario_Modifica = "";
            Usuario_Fecha_Actualiza = new DateTime(1900, 1, 1);
            MsgError = "";
            Empresa = 0;
        }
    }
}

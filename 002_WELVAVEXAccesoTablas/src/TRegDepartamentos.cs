/*
 * Holds one department row keyed by company, area and Id, with its description, the last modifying
 * user and update time, and MsgError for a failure message. All strings start empty.
 */
using System;

namespace WELVAVEX.AccesoTablas
{
    public class TRegDepartamentos
    {
        public int Empresa { get; set; }
        public int Area { get; set; }
        public int Id { get; set; }
        public string Descripcion { get; set; }
        public string Usuario_Modifica { get; set; }
        public DateTime Usuario_Fecha_Actualiza { get; set; }
        public string MsgError { get; set; }

        public TRegDepartamentos()
        {
            Empresa = 0;
            Area = 0;
            Id = 0;
            Descripcion = "";
            Usuario_Modifica = "";
            Usuario_Fecha_Actualiza = new DateTime(1900, 1, 1);
            MsgError = "";
        }
    }
}

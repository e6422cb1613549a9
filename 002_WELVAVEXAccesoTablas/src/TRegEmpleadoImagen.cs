/*
 * Holds the record of one employee image, keyed by Consecutivo, company and employee, with a name
 * and last-update time. Nombre starts empty and the time starts at a fixed early value.
 */
using System;

namespace WELVAVEX.AccesoTablas
{
    public class TRegEmpleadoImagen
    {
        public int Consecutivo { get; set; }
        public int Empresa { get; set; }
        public int Empleado { get; set; }
        public string Nombre { get; set; }
        public DateTime Fecha_Ultima_Actualizacion { get; set; }
        public string MsgError { get; set; }

        public TRegEmpleadoImagen()
        {
            Consecutivo = 0;
            Empresa = 0;
            Empleado = 0;
            Nombre = "";
            Fecha_Ultima_Actualizacion = new DateTime(1900, 1, 1);
            MsgError = "";
        }
    }
}

/*
 * Holds one service-log record (service id and name, timestamp, activity text, error flag, machine
 * name); with no constructor, its strings start as null and FechaHora as DateTime.MinValue.
 */
namespace WELVAVEX.AccesoTablas
{
    using System;
    
    
    public class TREGBitacora_Servicios
    {
        public int IdServicio { get; set; }
        public string Servicio { get; set; }
        public DateTime FechaHora { get; set; }
        public string Actividad { get; set; }
        public bool EsError { get; set; }
        public string Equipo { get; set; }
    }
}

/*
 * A mutable record linking Empresa and Empleado to four integer ids, plus Ubicacion_id and
 * Ubicacion_Nombre. Every property starts at zero or empty.
 */
namespace WELVAVEX.AccesoTablas
{
    public class TRegUbicaciones
    {
        /// <summary>
        /// Ubicacion_id is a string while the four level ids are int. It is not built from them
        /// here, so a caller fills it separately.
        /// </summary>
        public string Ubicacion_id { get; set; }
        public int Empresa { get; set; }
        public int Empleado { get; set; }
        public int AreaId { get; set; }
        public int DeptoId { get; set; }
        public int SeccionId { get; set; }
        public int OficinaId { get; set; }
        public string Ubicacion_Nombre { get; set; }
        public string MsgError { get; set; }
           
         public TRegUbicaciones()
        {
            Ubicacion_id = "";
            Empresa = 0;
            Empleado = 0;
            AreaId = 0;
            DeptoId = 0;
            SeccionId = 0;
            OficinaId = 0;
            Ubicacion_Nombre = "";
            MsgError = "";
        }
    }
}

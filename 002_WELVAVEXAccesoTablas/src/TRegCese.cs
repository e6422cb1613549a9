/*
 * A mutable record whose constructor sets every property, MsgError included, to zero, empty text
 * or 1 January 1900. NomCompleto and TipoDesc hold text next to Empleado and Tipo. Nothing here
 * fills them in from those codes, so a caller must set both sides.
 */
namespace WELVAVEX.AccesoTablas
{
    public class TRegCese
    {
        public int Empresa { get; set; }
        public int Empleado { get; set; }
        public string NomCompleto { get; set; }
        public int Numero { get; set; }
        public string Tipo { get; set; }
        public System.DateTime Fecha { get; set; }
        /// <summary>
        /// DiasAplicar is a decimal, so fractional day counts are kept exactly.
        /// </summary>
        public decimal DiasAplicar { get; set; }
        public System.DateTime Desde { get; set; }
        public System.DateTime Hasta { get; set; }
        public string Usuario_Modifica { get; set; }
        public System.DateTime Usuario_Fecha_Actualiza { get; set; }        
        public string MsgError { get; set; }

        public string TipoDesc { get; set; }

        public TRegCese()
        {
            Empresa  = 0;
            Empleado  = 0;
            NomCompleto  = "";
            Numero  = 0;
            Tipo  = "";
            Fecha  = new System.DateTime(1900,1, 1);
            DiasAplicar  = 0.00M;
            Desde  = new System.DateTime(1900,1, 1);
            Hasta = new System.DateTime(1900, 1, 1);
            Usuario_Modifica  = "";
            Usuario_Fecha_Actualiza = new System.DateTime(1900,1, 1);
            MsgError  = "";

            TipoDesc = "";
        }
    }
}

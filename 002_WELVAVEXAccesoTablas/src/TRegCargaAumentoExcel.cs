/*
 * A mutable record whose constructor sets every property, MsgError included, to zero, empty text
 * or 1 January 1900. Estado is a short code and EstadoDesc is text. The two are assigned
 * separately and neither is derived from the other.
 */
namespace WELVAVEX.AccesoTablas
{

    public class TRegCargaAumentoExcel
    {
        public TRegCargaAumentoExcel()
        {

            Empresa = 0;
            Id = 0;
            Usuario_Crea = "";
            Fecha_crea = new System.DateTime(1900, 1, 1);
            Comentario = "";
            Monto = 0;
            Porcentaje = 0;
            Estado = 0;
            EstadoDesc = "";
            Usuario_Carga = "";
            // Fecha_Carga and Fecha_Aplica are nullable but start with a value. HasValue is
            // therefore true on a new instance and becomes false only after a caller assigns null.
            Fecha_Carga = new System.DateTime(1900, 1, 1);
            Usuario_aplica = "";
            Fecha_Aplica = new System.DateTime(1900, 1, 1);
            Usuario_Modifica = "";
            Usuario_Fecha_Actualiza = new System.DateTime(1900, 1, 1);
            MsgError = "";
        }

        public int Empresa { get; set; }
        public int Id { get; set; }
        public string Usuario_Crea { get; set; }
        public System.DateTime Fecha_crea { get; set; }
        public string Comentario { get; set; }
        public decimal Monto { get; set; }
        public decimal Porcentaje { get; set; }
        public short Estado { get; set; }
        public string EstadoDesc { get; set; }
        public string Usuario_Carga { get; set; }
        public System.DateTime? Fecha_Carga { get; set; }
        public string Usuario_aplica { get; set; }
        public System.DateTime? Fecha_Aplica { get; set; }
        public string Usuario_Modifica { get; set; }
        public System.DateTime Usuario_Fecha_Actualiza { get; set; }
        public string MsgError { get; set; }

    }
}

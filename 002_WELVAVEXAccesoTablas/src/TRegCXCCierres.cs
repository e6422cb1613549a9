/*
 * Carries a closing record: company, date, type, user and an activo flag, with audit fields and a
 * MsgError text. Every date defaults to 1900-01-01 and every string to empty.
 */
namespace WELVAVEX.AccesoTablas
{
    public class TRegCXCCierres
    {
        public int Empresa { get; set; } = 0;
        public System.DateTime Fecha { get; set; } = new System.DateTime(1900, 1, 1);
        public string Tipo { get; set; } = "";
        public string Usuario { get; set; } = "";
        public bool activo { get; set; } = false;
        public System.DateTime Fecha_Actualizacion { get; set; } = new System.DateTime(1900, 1, 1);
        public string Usuario_Modifica { get; set; } = "";
        public System.DateTime Usuario_Fecha_Actualiza { get; set; } = new System.DateTime(1900, 1, 1);
        public string MsgError { get; set; } = "";
    }
}

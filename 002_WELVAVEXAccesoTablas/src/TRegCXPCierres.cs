/*
 * Holds a payables closing record with the same members as TRegCXCCierres except the
 * Usuario_Modifica and Usuario_Fecha_Actualiza pair: company, date, type, user, activo flag,
 * update date and MsgError.
 */
namespace WELVAVEX.AccesoTablas
{
    public class TRegCXPCierres
    {
        public int Empresa { get; set; } = 0;
        public System.DateTime Fecha { get; set; } = new System.DateTime(1900, 1, 1);
        public string Tipo { get; set; } = "";
        public string Usuario { get; set; } = "";
        public bool activo { get; set; } = false;
        public System.DateTime Fecha_Actualizacion { get; set; } = new System.DateTime(1900, 1, 1);
        public string MsgError { get; set; } = "";
    }
}

/*
 * A plain mutable record. Its constructor gives every property except MsgError a starting value:
 * zero for numbers, empty strings, false for UltimoReg and DateTime.MinValue for all three dates.
 * MsgError stays null until a caller sets it.
 */
namespace WELVAVEX.AccesoTablas
{
    public class TRegAccionPeriodicoDetalle
    {
        public int Empresa { get; set; }
        public int Empleado { get; set; }
        public int Numero { get; set; }
        public int IdDetalle { get; set; }
        public string Estado { get; set; }
        public System.DateTime Desde { get; set; }
        public System.DateTime Hasta { get; set; }
        public decimal DiasAAplicar { get; set; }
        public bool UltimoReg { get; set; }
        public string Usuario_Modifica { get; set; }
        public System.DateTime Usuario_Fecha_Actualiza { get; set; }
        public string EstadoAct { get; set; }

        public string MsgError { get; set; }

        /// <summary>
        /// Dates start at DateTime.MinValue here, not at the 1 January 1900 used by the header
        /// record. Any check for an unset date on this type must compare against MinValue.
        /// </summary>
        public TRegAccionPeriodicoDetalle()
        {
            Empresa = 0;
            Empleado = 0;
            Numero = 0;
            IdDetalle = 0;
            Estado = "";
            Desde = System.DateTime.MinValue;
            Hasta = System.DateTime.MinValue;
            DiasAAplicar = 0;
            UltimoReg = false;
            Usuario_Modifica = "";
            Usuario_Fecha_Actualiza = System.DateTime.MinValue;
            EstadoAct = "";
        }
    }
}

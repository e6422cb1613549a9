/*
 * A mutable record holding the integer pair PuestoAnterior and PuestoActual beside Empresa,
 * Empleado and Numero. The constructor zeroes the integers, empties Usuario_Modifica and sets the
 * date to 1 January 1900. MsgError is left null.
 */
namespace WELVAVEX.AccesoTablas
{
    public class TRegCambioPuestos
    {
        public TRegCambioPuestos()
        {
            Empresa = 0;
            Empleado = 0;
            Numero = 0;
            PuestoAnterior = 0;
            PuestoActual = 0;
            Usuario_Modifica = "";
            Usuario_Fecha_Actualiza = new System.DateTime(1900, 1, 1);
        }

        public int Empresa { get; set; }
        public int Empleado { get; set; }
        public int Numero { get; set; }
        public int PuestoAnterior { get; set; }
        public int PuestoActual { get; set; }
        public string Usuario_Modifica { get; set; }
        public System.DateTime Usuario_Fecha_Actualiza { get; set; }
        public string MsgError { get; set; }
    }
}

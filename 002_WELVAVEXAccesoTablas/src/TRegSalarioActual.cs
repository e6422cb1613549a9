/*
 * A mutable record carrying Cantidad, Porcentaje and Monto together with the text flag
 * IndPorcMonto. The class stores the flag but never uses it to choose between percentage and
 * amount, so that choice falls to the reader. The constructor sets every property to zero, false
 * or empty.
 */
namespace WELVAVEX.AccesoTablas
{
    public class TRegSalarioActual
    {
        public int Empresa { get; set; }
        public int TipoPlanilla { get; set; }
        public int Empleado { get; set; }
        public int IngresoDeduccion { get; set; }
        public string Tipo { get; set; }
        public string IndPorcMonto { get; set; }
        public decimal Cantidad { get; set; }
        public decimal Porcentaje { get; set; }
        public decimal Monto { get; set; }
        public int Vigencia { get; set; }
        /// <summary>
        /// Vigencia and Prioridad are plain integers with no range check, and both start at 0.
        /// </summary>
        public int Prioridad { get; set; }
        public bool Distribuido { get; set; }
        public bool Excluido_CS { get; set; }
        public string TipoClasificacion { get; set; }
        public string MsgError { get; set; }

        public TRegSalarioActual()
        {
            Empresa  = 0;
            TipoPlanilla = 0;
            Empleado  = 0;
            IngresoDeduccion  = 0;
            Tipo  = "";
            IndPorcMonto  = "";
            Cantidad = 0;
            Porcentaje = 0;
            Monto = 0;
            Vigencia = 0;
            Prioridad = 0;
            Distribuido = false;
            Excluido_CS = false;
            TipoClasificacion = "";
            MsgError  = "";
        }
    }
}

/*
 * A mutable record of origin and destination integers, together with the salary before and after.
 * The constructor sets every member.
 */
namespace WELVAVEX.AccesoTablas
{
    public class TRegCategoriasAP
    {
        public TRegCategoriasAP()
        {

            Empresa = 0;
            Empleado = 0;
            Numero = 0;
            CategoriaOrigen = 0;
            CategoriaDestino = 0;
            SalarioAnterior = 0.00M;
            SalarioActual = 0.00M;
            Usuario_Modifica = "";
            Usuario_Fecha_Actualiza = new System.DateTime(1900, 1, 1);
            MsgError = "";

        }

        public int Empresa { get; set; }
        public int Empleado { get; set; }
        public int Numero { get; set; }
        public int CategoriaOrigen { get; set; }
        public int CategoriaDestino { get; set; }
        public decimal SalarioAnterior { get; set; }
        public decimal SalarioActual { get; set; }
        public string Usuario_Modifica { get; set; }
        public System.DateTime Usuario_Fecha_Actualiza { get; set; }
        /// <summary>
        /// MsgError is a public field, not a property, so reflection through GetProperties and
        /// property-based data binding do not see it. It receives the empty string from its
        /// initializer and then again in the constructor.
        /// </summary>
        public string MsgError = "";
    }
}

/*
 * A mutable record holding the amount pair MontoAplicaSug and MontoAplica, beside SalarioActual
 * and a second-currency base. The constructor sets every property, MsgError included.
 */
namespace WELVAVEX.AccesoTablas
{

    public class TRegCargaAumentoExcelDetalle
    {
        public TRegCargaAumentoExcelDetalle()
        {
            Id = 0;
            Empresa = 0;
            Empleado = 0;
            Nombre = "";
            Cedula = "";
            SalarioActual = 0;
            MontoAplicaSug = 0;
            MontoAplica = 0;
            // AccionGenerada and Usuario_Fecha_Actualiza are nullable but start as 0 and 1 January
            // 1900. They are null only when a caller sets them so.
            AccionGenerada = 0;
            Usuario_Modifica = "";
            Usuario_Fecha_Actualiza = new System.DateTime(1900, 1, 1);
            Moneda_Salario = 0;
            Salario_Base_Extranjera = 0.00M;
            MsgError = "";
        }
    
        public int Empresa { get; set; }
        public int Id { get; set; }
        public int Empleado { get; set; }
        public string Nombre { get; set; }
        public string Cedula { get; set; }
        public decimal SalarioActual { get; set; }
        public decimal MontoAplicaSug { get; set; }
        public decimal MontoAplica { get; set; }
        public int? AccionGenerada { get; set; }
        public string Usuario_Modifica { get; set; }
        public System.DateTime? Usuario_Fecha_Actualiza { get; set; }
        public int Moneda_Salario { get; set; }
        /// <summary>
        /// Salario_Base_Extranjera is stored independently of SalarioActual. Moneda_Salario is only
        /// a code and converts nothing here.
        /// </summary>
        public decimal Salario_Base_Extranjera { get; set; }
        public string MsgError { get; set; }

    }
}

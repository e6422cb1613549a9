/*
 * A mutable record with rates, a cap and up to five cost-center integers, Centro_Costo through
 * Centro_Costo5. The constructor sets every property except TipoPlanilla and Empleado, which still
 * start at 0 as int defaults.
 */
namespace WELVAVEX.AccesoTablas
{
    public class TRegProvisiones
    {
        public int Empresa { get; set; }
        public int id { get; set; }
        public string Descripcion { get; set; }
        public string Aplica { get; set; }
        public int CtaContable { get; set; }
        /// <summary>
        /// Porcentaje and Porcentaje_Pensionados are separate decimals. Nothing here picks one of
        /// them or applies MontoMaximoDeduccion as a limit, so that choice rests with whoever reads
        /// the record.
        /// </summary>
        public decimal Porcentaje { get; set; }
        public int Centro_Costo { get; set; }
        public int Cuenta_Gasto { get; set; }
        public decimal Porcentaje_Pensionados { get; set; }
        public decimal MontoMaximoDeduccion { get; set; }
        /// <summary>
        /// Starts as false, so a new instance excludes nothing unless a caller sets it.
        /// </summary>
        public bool Excluye_EmpleadosMagisterio { get; set; }
        public string Usuario_Modifica { get; set; }
        public System.DateTime Usuario_Fecha_Actualiza { get; set; }
        public int TipoPlanilla { get; set; }
        public int Empleado { get; set; }

        public int Centro_Costo2 { get; set; }
        public int Centro_Costo3 { get; set; }
        public int Centro_Costo4 { get; set; }
        public int Centro_Costo5 { get; set; }

        public string MsgError { get; set; }

        public TRegProvisiones()
        {
            Empresa = 0;
            id = 0;
            Descripcion = "";
            Aplica = "";
            CtaContable = 0;
            Porcentaje = 0.0M;
            Centro_Costo = 0;
            Cuenta_Gasto = 0;
            Porcentaje_Pensionados = 0.0M;
            MontoMaximoDeduccion = 0.0M;
            Excluye_EmpleadosMagisterio = false;
            Usuario_Modifica = "";
            Usuario_Fecha_Actualiza = new System.DateTime(1900,1, 1);
            Centro_Costo2 = 0;
            Centro_Costo3 = 0;
            Centro_Costo4 = 0;
            Centro_Costo5 = 0;

            MsgError = "";
        }
    }
}

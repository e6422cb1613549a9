/*
 * Holds one tax type for a company and id: name, type text, percentage, ledger account and cost
 * center, two update dates and the editing user, plus MsgError.
 */
namespace WELVAVEX.AccesoTablas
{
    public class TRegCXCTipoImpuestos
    {
        public int Empresa { get; set; } = 0;
        public int Id { get; set; } = 0;
        public string Nombre { get; set; } = "";
        public string Tipo_Impuesto { get; set; } = "";
        /// <summary>
        /// A decimal that starts at zero; nothing in this class limits its range.
        /// </summary>
        public decimal Porcentaje { get; set; } = System.Decimal.Zero;
        public int Cta_Contable { get; set; } = 0;
        public int Centro_Costo { get; set; } = 0;
        public System.DateTime Fecha_Actualizacion { get; set; } = new System.DateTime(1900, 1, 1, 0, 0, 0, 0);
        public string Usuario_Modifica { get; set; } = "";
        public System.DateTime Usuario_Fecha_Actualiza { get; set; } = new System.DateTime(1900, 1, 1, 0, 0, 0, 0);
        public string MsgError { get; set; } = "";
    }
}

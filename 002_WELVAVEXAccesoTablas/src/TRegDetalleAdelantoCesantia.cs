/*
 * Holds one employee's severance-advance calculation row: days counted, total and average salary,
 * the resulting total, the run date as text, an Id, and the employee's display name.
 */
namespace WELVAVEX.AccesoTablas
{
    public class TRegDetalleAdelantoCesantia
    {
        public int Empresa { get; set; }
        public int Empleado { get; set; }
        public decimal Dias_Cesantia { get; set; }
        /// <summary>
        /// Total_Salarios is not set in the constructor, but as a decimal it still starts at 0 like
        /// the other amounts.
        /// </summary>
        public decimal Total_Salarios { get; set; }
        public decimal Promedio_Salario { get; set; }
        public decimal Total_Cesantia { get; set; }
        public string Fecha_Ejecucion { get; set; }
        public int Id { get; set; }
        public string MsgError { get; set; }
        public string NomCompleto { get; set; }

        public TRegDetalleAdelantoCesantia()
        {
            Empresa = 0;
            Empleado = 0;
            Dias_Cesantia = 0.0M;
            Promedio_Salario = 0.0M;
            Total_Cesantia = 0.0M;
            Id = 0;
            MsgError = "";
            Fecha_Ejecucion = "";
            NomCompleto = "";
        }
    }
}

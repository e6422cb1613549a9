/*
 * A mutable record of amounts, a day count, a month and a year. The constructor zeroes the numbers
 * and empties Periodo, and leaves MsgError null.
 */
namespace WELVAVEX.AccesoTablas
{
    public class TRegCalculoLiquidacion
    {
        /// <summary>
        /// Periodo is a free string, and nothing here keeps it in step with Mes and Ano.
        /// </summary>
        public string Periodo { get; set; }
        public decimal MontoDia { get; set; }
        public decimal Monto { get; set; }
        public decimal DiasLaborados { get; set; }
        public decimal MontoVaca { get; set; }
        public decimal MontoCesa { get; set; }
        public int Mes { get; set; }
        public int Ano { get; set; }
        public string MsgError { get; set; }

        public TRegCalculoLiquidacion()
        {
            Periodo = "";
            MontoDia = 0;
            Monto = 0;
            DiasLaborados = 0;
            MontoVaca = 0;
            MontoCesa = 0;
            Mes = 0;
            Ano = 0;
        }
    }
}

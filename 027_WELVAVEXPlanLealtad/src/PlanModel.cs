/*
 * Describes one plan: its id, name and Plan_Estado string, start and end dates, minimum and
 * maximum amounts, Plan_Bin, recharge and accumulation flags, a registration amount and a payment
 * form.
 */
#region Librerias

using System;

#endregion

namespace WELVAVEX.PlanLealtad
{
    public class PlanModel
    {
        public int Plan_Id { get; set; }
        public string Plan_Nombre { get; set; }
        public string Plan_Estado { get; set; }
        /// <summary>
        /// Unset dates keep DateTime.MinValue because these properties are not nullable.
        /// </summary>
        public DateTime Plan_Fecha_Inicio { get; set; }
        public DateTime Plan_Fecha_Final { get; set; }
        public Double Plan_Monto_Minimo { get; set; }
        public Double Plan_Monto_Maximo { get; set; }
        public string Plan_Bin { get; set; }
        public bool Plan_Digito_Verificador { get; set; }
        public bool Plan_Permite_Recarga { get; set; }
        public bool Plan_Permite_Acumular { get; set; }
        public double Plan_Registro_Monto { get; set; }
        public string Plan_Forma_De_Pago { get; set; }
    }
}

/*
 * Carries the fields of a DF_Id response: a code and description, Destinatario and Remitente, a
 * double Saldo, the plan's id and name, and Mensaje_Error.
 */
#region Librerias

using System;

#endregion

namespace WELVAVEX.PlanLealtad
{
    public class CodigoDobleFactorGiftCardModel
    {
        public string DF_Id { get; set; }
        public Int16 Respuesta_Id { get; set; }
        public string Respuesta_Descripcion { get; set; }
        public string Destinatario { get; set; }
        public string Remitente { get; set; }
        public double Saldo { get; set; }
        public int Plan_Id { get; set; }
        public string Plan_Nombre { get; set; }
        public string Mensaje_Error { get; set; }
    }
}

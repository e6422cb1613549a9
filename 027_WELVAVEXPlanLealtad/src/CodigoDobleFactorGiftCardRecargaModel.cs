/*
 * Carries the fields of a DF_Id response with a plan, a Tarjeta_Id and a member's id and name; it
 * has no logic of its own.
 */
#region Librerias

using System;

#endregion

namespace WELVAVEX.PlanLealtad
{
    public class CodigoDobleFactorGiftCardRecargaModel
    {
        public string DF_Id { get; set; }
        public Int16 Respuesta_Id { get; set; }
        public string Respuesta_Descripcion { get; set; }
        /// <summary>
        /// Saldo and Monto are doubles, unlike the decimal Puntos and Monto in ArticuloCanjeModel,
        /// so moving values between them needs an explicit conversion.
        /// </summary>
        public double Saldo { get; set; }
        public double Monto { get; set; }
        public int Plan_Id { get; set; }
        public string Plan_Nombre { get; set; }
        public string Tarjeta_Id { get; set; }
        public long Socio_Id { get; set; }
        public string Socio_Nombre { get; set; }
        public string Mensaje_Error { get; set; }
    }
}

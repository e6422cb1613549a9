/*
 * Defines the card data carriers. TarjetaActivaModel pairs an Auth_Code with a card's plan, type,
 * id, name and balance. TarjetaArticuloModel holds a per-article percentage and discount.
 * TarjetaModel is the full card record with plan, member, coupon, age-check and redemption fields.
 * TarjetaSocioModel is the item type of SocioDetalleModel.Tarjetas.
 */
#region Librerias

using System;
using System.Collections.Generic;

#endregion

namespace WELVAVEX.PlanLealtad
{
    public class TarjetaActivaModel
    {
        public string Auth_Code { get; set; }
        public int Plan_Id { get; set; }
        public int Tipo_Tarjeta { get; set; }
        public String Tarjeta_Id { get; set; }
        public string Nombre { get; set; }
        public double Saldo { get; set; }
        public string Msg_Error { get; set; }
    }

    public class TarjetaArticuloModel
    {
        public string Articulo_Id { get; set; }
        public double Tarjeta_Porcentaje { get; set; }
        public double Tarjeta_Descuento { get; set; }
        public string Msg_Error { get; set; }
    }

    public class TarjetaModel
    {
        public int Tipo_Tarjeta { get; set; }
        public int Plan_Id { get; set; }
        public string Plan_Nombre { get; set; }
        public bool Plan_Activo { get; set; }
        public string Plan_Estado { get; set; }
        public string Tarjeta { get; set; }
        public Int64 Socio_Id { get; set; }
        public string Socio_Nombre { get; set; }
        public double Tarjeta_Disponible { get; set; }
        public int Tipo_Giftcard { get; set; }
        public double Acumulado_24H { get; set; }
        public int Cupon_Tipo { get; set; }
        public double Cupon_Monto { get; set; }
        public double Canje_Monto { get; set; }
        public bool Tarjeta_Aplica_Validacion_Edad { get; set; }
        /// <summary>
        /// Int16 limits the minimum age to 32767, and the field is 0 when unset.
        /// </summary>
        public Int16 Tarjeta_Edad_Minima_Permitida { get; set; }
        public string Msg_Error { get; set; }
        /// <summary>
        /// This is an int here but a bool in TarjetaSocioModel, so copying between the two classes
        /// needs an explicit conversion.
        /// </summary>
        public int Acumula_FP_Monedero { get; set; }
        public double Monto_Minimo_Canje_FP_Monedero { get; set; }
        public string Cupon_Descripcion { get; set; }
        /// <summary>
        /// This list has no initializer and stays null until assigned. Its items hold decimal
        /// Puntos and Monto, while the Puntos_* fields below are double.
        /// </summary>
        public List<ArticuloCanjeModel> Canje_Articulos { get; set; }
        public double Puntos_Canjear { get; set; }
        public double Puntos_Monto_Requerido_Canjear { get; set; }
    }

    public class TarjetaSocioModel
    {
        public int Tarjeta_Tipo { get; set; }
        public string Tarjeta_Id { get; set; }
        /// <summary>
        /// Tarjeta_Principal and Tarjeta_Activa are separate flags, so a card can be principal
        /// without being active.
        /// </summary>
        public bool Tarjeta_Principal { get; set; }
        public bool Tarjeta_Activa { get; set; }
        public double Tarjeta_Disponible { get; set; }
        public bool Tarjeta_Aplica_Validacion_Edad { get; set; }
        public Int16 Tarjeta_Edad_Minima_Permitida { get; set; }
        public bool Acumula_FP_Monedero { get; set; }
        public double Monto_Minimo_Canje_FP_Monedero { get; set; }
        public int Plan_Id { get; set; }
        public string Plan_Nombre { get; set; }
    }
}

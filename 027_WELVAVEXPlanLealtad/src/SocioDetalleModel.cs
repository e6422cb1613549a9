/*
 * Carries a member's detail: the long Socio_Id, name, identification type and number, contact
 * data, birth date, five integer filters, Socio_Estado, the member's cards and Msg_Error.
 */
#region Librerias

using System;
using System.Collections.Generic;

#endregion

namespace WELVAVEX.PlanLealtad
{
    public class SocioDetalleModel
    {        
        public long Socio_Id { get; set; }
        public string Socio_Nombre { get; set; }
        public int Tipo_Identificacion { get; set; }
        public string Identificacion_Id { get; set; }
        public string Socio_Correo { get; set; }
        public string Socio_Telefono { get; set; }
        public string Socio_Telefono_Fijo { get; set; }
        /// <summary>
        /// DateTime is not nullable, so an unset birth date reads as DateTime.MinValue.
        /// </summary>
        public DateTime Socio_Fecha_Nacimiento { get; set; }
        public int Socio_Filtro1 { get; set; }
        public int Socio_Filtro2 { get; set; }
        public int Socio_Filtro3 { get; set; }
        public int Socio_Filtro4 { get; set; }
        public int Socio_Filtro5 { get; set; }
        public string Socio_Estado { get; set; }

        /// <summary>
        /// Each item is a TarjetaSocioModel. The list has no initializer and is null until
        /// assigned, so callers should check it before iterating.
        /// </summary>
        public List<TarjetaSocioModel> Tarjetas { get; set; }

        public string Msg_Error { get; set; }
    }
}

/*
 * Holds the security parameter row as settable properties: short and int counts, bool switches and
 * one date. The constructor sets every number to 0, every bool to false, the date to 1 January
 * 1900 and MsgError to "".
 */
using System;
using System.Data.SqlClient;
using WELVAVEX.AccesoDatos;

namespace WELVAVEX.AccesoTablas
{
    /// <summary>
    /// Registro de la tabla USP_Seg_Parametro_Seguridad
    /// </summary>
    public class TRegParametroSeguridad
    {
        /// <summary>
        /// Longitud, Historia and Vigencia are short, while Max_Dia_Cambio_Pw,
        /// Cantidad_Intentos_Fallidos and Tiempo_Bloqueo are int. Assigning an int to one of the
        /// short properties needs an explicit cast.
        /// </summary>
        public short    Longitud                     { get; set; }
        public short    Historia                     { get; set; }
        public short    Vigencia                     { get; set; }
        public bool     Bitacora_Exitos              { get; set; }
        public bool     Bitacora_Fallidos            { get; set; }
        public DateTime PS_Fec_Actualizacion         { get; set; }
        public int      Max_Dia_Cambio_Pw            { get; set; }
        public bool     Bloquear_Cuenta_Intentos_Fallidos { get; set; }
        public int      Cantidad_Intentos_Fallidos   { get; set; }
        public int      Tiempo_Bloqueo               { get; set; }
        public bool     Heredar_Permisos_Usuarios_Rol { get; set; }

        // Propiedades para Msg de Error y Resultado
        public string MsgError { get; set; }

        /// <summary>
        /// Constructor para asignar valores por defecto a las propiedades de la tabla
        /// </summary>
        public TRegParametroSeguridad()
        {
            Longitud                  = 0;
            Historia                  = 0;
            Vigencia                  = 0;
            Bitacora_Exitos           = false;
            Bitacora_Fallidos         = false;
            PS_Fec_Actualizacion      = DateTime.Parse("1900/01/01");
            Max_Dia_Cambio_Pw         = 0;
            // This starts false, and Cantidad_Intentos_Fallidos and Tiempo_Bloqueo start at 0.
            // Nothing here ties the three together, so any combination of values can be set.
            Bloquear_Cuenta_Intentos_Fallidos = false;
            Cantidad_Intentos_Fallidos= 0;
            Tiempo_Bloqueo            = 0;
            Heredar_Permisos_Usuarios_Rol = false;
            MsgError                  = "";
        }
    }
}

/*
 * Holds one menu option per profile as settable properties. Unlike most of these record classes it
 * has no MsgError property. The constructor sets the ints to 0, the strings to "" and
 * OpcionValidar to false.
 */
using System;
using System.Data.SqlClient;
using WELVAVEX.AccesoDatos;

namespace WELVAVEX.AccesoTablas
{
    /// <summary>
    /// Registro de la tabla USP_Seg_MenuOpcionesXPerfil
    /// </summary>
    public class TRegSegMenuOpcionesXPerfil
    {
        public int      ModuloID                     { get; set; }
        public int      MenuID                       { get; set; }
        public int      OpcionID                     { get; set; }
        public int      PerfilAccesoID               { get; set; }
        public DateTime FechaActualizacion           { get; set; }
        public string   OpcionNombre                 { get; set; }
        public string   OpcionImagen                 { get; set; }
        public bool     OpcionValidar                { get; set; }
        public int      Consecutivo                  { get; set; }

        /// <summary>
        /// Constructor para asignar valores por defecto a las propiedades de la tabla
        /// </summary>
        public TRegSegMenuOpcionesXPerfil()
        {
            ModuloID                  = 0;
            MenuID                    = 0;
            OpcionID                  = 0;
            PerfilAccesoID            = 0;
            // new DateTime() is DateTime.MinValue, midnight on 1 January 0001, not the 1 January
            // 1900 starting value used by the other record classes. A check for an unset date here
            // must compare against MinValue.
            FechaActualizacion        = new DateTime();
            OpcionNombre              = "";
            OpcionImagen              = "";
            OpcionValidar             = false;
            Consecutivo               = 0;
        }
    }
}

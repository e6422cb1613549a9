/*
 * Holds one request for user access to a menu option as settable properties, with four extra name
 * fields. The constructor sets numbers to 0, strings to "", and the three dates to 1 January 1900,
 * built with new DateTime(1900, 1, 1).
 */
using System;
using System.Data.SqlClient;
using WELVAVEX.AccesoDatos;

namespace WELVAVEX.AccesoTablas
{
    public class TRegSegMenuOpcionesxUsuarioPermiso
    {
        public int      Consecutivo                  { get; set; }
        public short    Modulo_Id                    { get; set; }
        public short    Menu_Id                      { get; set; }
        public short    Opcion_Id                    { get; set; }
        public int      Usuario_Id                   { get; set; }
        public DateTime Opcion_Fec_Solicita          { get; set; }
        /// <summary>
        /// Usuario_Autoriza is a short while Usuario_Id is an int. Copying a user id into it needs
        /// an explicit cast, and an id above 32767 wraps to a negative value under an unchecked
        /// cast.
        /// </summary>
        public short    Usuario_Autoriza             { get; set; }
        public DateTime Opcion_Fec_Autoriza          { get; set; }
        public string   Opcion_Estado                { get; set; }
        public DateTime Opcion_Fec_Actualiza         { get; set; }
        /// <summary>
        /// The three Opcion_Documento strings start as "". Nothing here requires any of them to be
        /// filled before Opcion_Estado is set.
        /// </summary>
        public string   Opcion_Documento_Llave       { get; set; }
        public string   Opcion_Documento_Referencia  { get; set; }
        public string   Opcion_Documento_Validar     { get; set; }
        public string   Comentario                   { get; set; }

        // Propiedades adicionales extendidas
        public string   Modulo_Nombre                { get; set; }
        public string   Menu_Nombre                  { get; set; }
        public string   Opcion_Nombre                { get; set; }
        public string   Usuario_Nombre               { get; set; }

        // Propiedades para Msg de Error y Resultado
        public string   MsgError                     { get; set; }

        /// <summary>
        /// Constructor para asignar valores por defecto a las propiedades de la tabla
        /// </summary>
        public TRegSegMenuOpcionesxUsuarioPermiso()
        {
            Consecutivo           = 0;
            Modulo_Id             = 0;
            Menu_Id               = 0;
            Opcion_Id             = 0;
            Usuario_Id            = 0;
            // new DateTime(1900, 1, 1) gives the same value as the DateTime.Parse("1900/01/01")
            // used in the other classes, but it involves no text parsing and so no culture
            // settings.
            Opcion_Fec_Solicita   = new DateTime(1900, 1, 1);
            Usuario_Autoriza      = 0;
            Opcion_Fec_Autoriza   = new DateTime(1900, 1, 1);
            Opcion_Estado         = "";
            Opcion_Fec_Actualiza  = new DateTime(1900, 1, 1);
            Opcion_Documento_Llave = "";
            Opcion_Documento_Referencia = "";
            Opcion_Documento_Validar = "";
            Comentario            = "";

            // The four name fields start as "", so a request built without them still gives empty
            // text rather than null.
            Modulo_Nombre = "";
            Menu_Nombre   = "";
            Opcion_Nombre = "";
            Usuario_Nombre= "";

            MsgError = "";
        }
    }
}

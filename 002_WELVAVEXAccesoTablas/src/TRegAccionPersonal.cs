/*
 * Holds one personnel-action record as a plain property bag. Every member is an auto-property with
 * no validation, and the constructor only sets starting values, so most text fields read as empty
 * strings and numbers as zero rather than null.
 */
using System;

namespace WELVAVEX.AccesoTablas
{
    public class TRegAccionPersonal
    {
        public int Empresa { get; set; }
        public string id { get; set; }
        public int Empleado_id { get; set; }
        public string NomCompleto { get; set; }
        public int Numero { get; set; }
        public string Tipo_Accion { get; set; }
        public string AccionPersonal { get; set; }
        public string Fecha { get; set; }
        public string Desde { get; set; }
        public string Hasta { get; set; }
        public string Comentario { get; set; }
        public string Estado { get; set; }
        public string Motivo { get; set; }
        public string Tipo { get; set; }
        public string Version { get; set; }
        public int TipoAccionInformativa { get; set; }
        public string Usuario_Modifica { get; set; }
        public DateTime Usuario_Fecha_Actualiza { get; set; }
        public string MsgError { get; set; }
        /// <summary>
        /// Usuario_Modifica is not assigned here, so it stays null, and Usuario_Fecha_Actualiza
        /// keeps DateTime.MinValue rather than a 1900-01-01 marker; readers should not treat these
        /// two as empty-string or sentinel-date defaults.
        /// </summary>
        public TRegAccionPersonal()
        {
            Empresa = 0;
            id = "";
            Empleado_id = 0;
            NomCompleto = "";
            Numero = 0;
            Tipo_Accion = "";
            Fecha = "";
            Desde = "";
            Hasta = "";
            Comentario = "";
            Estado = "";
            Motivo = "";
            Tipo = "";
            AccionPersonal = "";
            Version = "";
            MsgError = "";
            TipoAccionInformativa = 0;
        }
    }
}

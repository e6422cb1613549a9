/*
 * Represents one queued mail message, built either by hand for a new queue entry or from a DataRow
 * already read from the queue table. Subject and body are stored as integer codes from
 * EnumCorreoEstructura, while AsuntoCorreo and CuerpoCorreo hold text, and attachments go in two
 * lists, one of paths and one of streams.
 */
using System;
using System.Collections.Generic;
using System.Data;

namespace WELVAVEX.AccesoTablas
{
   public class TRegColaCorreo
    {
        public long Consecutivo { get; set; }
        public int Empresa { get; set; }
        public long Id_Dato { get; set; }
        public string Correo_Destinatario { get; set; }
        public string Correo_Remitente { get; set; }
        public string Correo_Copia { get; set; }
        public int Correo_Subject { get; set; }
        public int Correo_Body { get; set; }
        public string Cola_MSG_Error { get; set; }
        public int Cola_Intento { get; set; }
        public DateTime Cola_Fecha { get; set; }
        public DateTime Cola_Ultimo_Envio { get; set; }
        public string CuerpoCorreo { get; set; }
        public string AsuntoCorreo { get; set; }
        public string Cola_Tipo { get; set; }
        public string Cola_NombreArchivo { get; set; }

        public List<string> Adjunto    { get; set; }
        public List<ArchivosStream> AdjuntoStream { get; set; }

        /// <summary>
        /// Builds a new entry: the subject and body enums are cast to int, Cola_Tipo gets the text
        /// "CO" from EnumTipoCola.CO, and both attachment lists start empty; Consecutivo,
        /// Cola_Intento, Correo_Remitente and the dates keep their defaults.
        /// </summary>
        public TRegColaCorreo(int pEmpresa, long pidDato, string pCorreoDestinatario, string pCorreoCopia, EnumCorreoEstructura pSubject, EnumCorreoEstructura pBody, string pCola_NombreArchivo)
        {
            Empresa = pEmpresa;
            Id_Dato = pidDato;
            Correo_Destinatario = pCorreoDestinatario;
            Correo_Copia = pCorreoCopia;
            Correo_Subject = (int)pSubject;
            Correo_Body = (int)pBody;
            Cola_Tipo = EnumTipoCola.CO.ToString();
            Cola_NombreArchivo = "";
            Cola_NombreArchivo = pCola_NombreArchivo;
            Adjunto = new List<string>();
            AdjuntoStream = new List<ArchivosStream>();
        }

        /// <summary>
        /// Reads typed columns with Field&lt;T&gt;, which throws if a column is missing or its type
        /// differs; for example, Correo_Subject must be a 16-bit column because it is read as Int16
        /// and then widened to int. Both dates are set to DateTime.Now rather than read from the
        /// row, and CuerpoCorreo and AsuntoCorreo stay null.
        /// </summary>
        public TRegColaCorreo(DataRow registroColaCorreo)
        {
            Correo_Remitente = "";
            Consecutivo = registroColaCorreo.Field<Int64>("Consecutivo");
            Empresa = registroColaCorreo.Field<int>("Empresa");
            Id_Dato = registroColaCorreo.Field<Int64>("Id");
            Correo_Destinatario = registroColaCorreo.Field<string>("Correo_Destinatario");
            Correo_Copia = registroColaCorreo.Field<string>("Correo_Copia");
            Correo_Subject = registroColaCorreo.Field<Int16>("Correo_Subject");
            Correo_Body = registroColaCorreo.Field<Int16>("Correo_Body");
            Cola_MSG_Error = registroColaCorreo.Field<string>("Cola_MSG_Error");
            Cola_Intento = registroColaCorreo.Field<Int32>("Cola_Intento");
            Cola_Ultimo_Envio = DateTime.Now;
            Cola_Fecha = DateTime.Now;
            Cola_Tipo = registroColaCorreo.Field<string>("Cola_Tipo");
            Cola_NombreArchivo = registroColaCorreo.Field<string>("Cola_NombreArchivo");
            Adjunto = new List<string>();
            AdjuntoStream = new List<ArchivosStream>();
        }
    }
}

/*
 * Describes one document attached to an employee's embargo or pension case, identified by company,
 * employee and Numero_Pension. It records name, status, description, two location strings, who
 * created and who inactivated it and when, and the annulment reason. Every string starts empty and
 * both dates start at the same fixed early value.
 */
using System;

namespace WELVAVEX.AccesoTablas
{
    public class TRegDocumentosEmbPension
    {
        public int Empresa { get; set; }
        public int Empleado { get; set; }
        public string Documento_Nombre { get; set; }
        public int Numero_Pension { get; set; }
        public string Documento_Estado { get; set; }
        public string Documento_Descripcion { get; set; }
        /// <summary>
        /// Documento_Ubicacion and Documento_Ubicacion_Guardado are two separate location strings,
        /// and nothing here keeps them consistent.
        /// </summary>
        public string Documento_Ubicacion { get; set; }
        public DateTime Documento_Fecha_Creacion { get; set; }
        public string Documento_Usuario_Creacion { get; set; }
        public DateTime Documento_Fecha_Inactiva { get; set; }
        public string Documento_Usuario_Inactiva { get; set; }
        public string Documento_Motivo_Anula { get; set; }
        public string Documento_Ubicacion_Guardado { get; set; }
        public string NomCompleto { get; set; }

        public string MsgError { get; set; }

        public TRegDocumentosEmbPension()
        {
            Empresa = 0;
            Empleado = 0;
            Documento_Nombre = "";
            Numero_Pension = 0;
            Documento_Estado = "";
            Documento_Descripcion = "";
            Documento_Ubicacion = "";
            Documento_Fecha_Creacion = new DateTime(1900, 1, 1);
            Documento_Usuario_Creacion = "";
            Documento_Fecha_Inactiva = new DateTime(1900, 1, 1);
            Documento_Usuario_Inactiva = "";
            Documento_Motivo_Anula = "";
            Documento_Ubicacion_Guardado = "";
            NomCompleto = "";

            MsgError = "";
        }
    }
}

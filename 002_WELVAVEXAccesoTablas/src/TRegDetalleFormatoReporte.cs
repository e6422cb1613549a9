/*
 * Holds one detail row of a report format. Within a company and format Id, it ties a Movimiento_Id
 * to a Tipo and a NombreCampo. Every int starts at 0 and every string starts empty.
 */
using System;

namespace WELVAVEX.AccesoTablas
{
    public class TRegDetalleFormatoReporte
    {
        // Tabla: Detalle_FormatoReporte
        // Campos Llave
        public int Empresa { get; set; }                    // Empresa (Int32)                 
        public int Id { get; set; }                         // Id (Int32)                      
        public int Movimiento_Id { get; set; }              // Movimiento_Id (Int32)           
        /// <summary>
        /// Tipo and NombreCampo are free strings whose content is not checked here.
        /// </summary>
        public string Tipo { get; set; }                    // Tipo (String)                   
        public string NombreCampo { get; set; }             // NombreCampo (String)            
        public string MsgError { get; set; }                // Mensaje de error                

        public TRegDetalleFormatoReporte()
        {
            Empresa = 0;
            Id = 0;
            Movimiento_Id = 0;
            Tipo = "";
            NombreCampo = "";
            MsgError = "";
        }
    }
}

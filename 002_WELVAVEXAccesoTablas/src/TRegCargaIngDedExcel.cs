/*
 * Represents one bulk-load header with its detail rows in IngDedExcelDetalle, plus who created and
 * applied it and when, and a short Estado code with a text form in EstadoStr.
 */
using System;
using System.Collections.Generic;

namespace WELVAVEX.AccesoTablas
{
    public class TRegCargaIngDedExcel
    {
        public int Empresa { get; set; }
        public int ID { get; set; }
        public string Usuario_Crea { get; set; }
        public DateTime Fecha_crea { get; set; }
        public int IngDed { get; set; }
        public string Tipo { get; set; }
        public short Estado { get; set; }
        public string Usuario_aplica { get; set; }
        /// <summary>
        /// Fecha_Aplica is nullable, yet the constructor sets it to 1900-01-01, so a new instance
        /// never reads null until a caller clears it.
        /// </summary>
        public DateTime? Fecha_Aplica { get; set; }
        public List<TRegCargaIngDedExceldetalle> IngDedExcelDetalle { get; set; }
        public string MsgError { get; set; }
        public string IngDedNombre { get; set; }
        public string EstadoStr { get; set; }
        
                   
        public TRegCargaIngDedExcel()
        {
            Empresa = 0;
            ID = 0;
            Usuario_Crea = "";
            Fecha_crea = new DateTime(1900, 1, 1);
            IngDed = 0;
            Tipo = "";                            
            Estado = 0;
            Usuario_aplica = "";    
            Fecha_Aplica = new DateTime(1900, 1, 1);            
            // The detail list starts empty rather than null, so callers can add rows straight
            // away.
            IngDedExcelDetalle = new List<TRegCargaIngDedExceldetalle>();
            MsgError = "";
            IngDedNombre = "";
            EstadoStr = "";
        }
    }
}

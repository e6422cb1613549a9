/*
 * Holds one report format header: company, Id, name, description, a date and an error text slot.
 * It only sets defaults.
 */
using System;
using Microsoft.VisualBasic;
using WELVAVEX.AccesoDatos;
using WELVAVEX.AccesoTablas.Constantes;

namespace WELVAVEX.AccesoTablas
{
    public class TRegEncabezadoFormatoReporte
    {
        public int Empresa { get; set; }
        public int Id { get; set; }
        public String NombreFormato { get; set; }
        public String DescripcionFormato { get; set; }
        public DateTime Fecha { get; set; }
        /// <summary>
        /// Campo que representa el mensaje de error originado por la ultima ejecución
        /// </summary>
        public String MsgError { get; set; } 


        /// <summary>
        /// Both numeric keys start at 0 and Fecha at 1 January 1900. None of the string members are
        /// left null.
        /// </summary>
        public TRegEncabezadoFormatoReporte()
        {
            this.Empresa = 0;
            this.Id = 0;
            this.NombreFormato = "";
            this.DescripcionFormato = "";
            this.Fecha = new DateTime(1900, 1, 1);
            this.MsgError = "";
        }
    }
}

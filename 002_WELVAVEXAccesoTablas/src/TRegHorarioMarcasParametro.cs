/*
 * Stores one named parameter value for a company as a ParametroNombre and ParametroValor string
 * pair, with update time and modifying user.
 */
using System;
using Microsoft.VisualBasic;
using WELVAVEX.AccesoDatos;

namespace WELVAVEX.AccesoTablas
{
    public class TRegHorarioMarcasParametro
    {
        
        public int Empresa { get; set; }
        public String ParametroNombre { get; set; }
        public String ParametroValor { get; set; }
        public DateTime FechaActualizacion { get; set; }
        public String UsuarioModifica { get; set; }
        public String MsgError { get; set; }

        /// <summary>
        /// FechaActualizacion takes the local time at construction. MsgError is not assigned and
        /// starts as null.
        /// </summary>
        public TRegHorarioMarcasParametro()
        {
            this.Empresa = 0;
            this.ParametroNombre = "";
            this.ParametroValor = "";
            this.FechaActualizacion = DateTime.Now;
            this.UsuarioModifica = "";
        }
    }
}

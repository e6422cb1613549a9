using System;
using Microsoft.VisualBasic;
using WELVAVEX.AccesoDatos;
using WELVAVEX.AccesoTablas.Constantes;

namespace WELVAVEX.AccesoTablas
{
    /// <summary>
    /// Holiday entry identified by company, day and month, with no year, so it applies every year.
    /// </summary>
    public class TRegExcepcionesFeriados
    {
        public int Empresa { get; set; }
        public int Dia { get; set; }
        public int Mes { get; set; }
        public String Nombre { get; set; }
        public String Usuario { get; set; }
        public DateTime Fecha_Creacion { get; set; }
        public DateTime Fecha_Modificacion { get; set; }
        /// <summary>
        /// Estado defaults to false, so a new entry starts inactive.
        /// </summary>
        public Boolean Estado { get; set; }
        /// <summary>
        /// Campo que representa el código del Usuario que modifica por última vez la tabla
        /// </summary>
        public String Usuario_Modifica { get; set; }
        /// <summary>
        /// Campo que representa la fecha en la cual la tabla fue modificada por última vez
        /// </summary>
        public DateTime Usuario_Fecha_Actualiza { get; set; }
        /// <summary>
        /// Campo que representa el mensaje de error originado por la ultima ejecución
        /// </summary>
        public String MsgError { get; set; }
        /// <summary>
        /// DiaAnt and MesAnt hold the earlier day and month of the entry, so an update can find the
        /// row to change when its key fields change.
        /// </summary>
        public int DiaAnt { get; set; }
        public int MesAnt { get; set; }

        /// <summary>
        /// Day and month start at 0, which is not a valid calendar value; both must be set before
        /// the entry is used.
        /// </summary>
        public TRegExcepcionesFeriados()
        {
            Empresa = 0;
            Dia = 0;
            Mes = 0;
            Nombre = "";
            Usuario = "";
            Fecha_Creacion = new DateTime(1900, 1, 1);
            Fecha_Modificacion = new DateTime(1900, 1, 1);
            Estado = false;
            Usuario_Modifica = "";
            Usuario_Fecha_Actualiza = new DateTime(1900, 1, 1);
            MsgError = "";
            DiaAnt = 0;
            MesAnt = 0;
        }
    }
}

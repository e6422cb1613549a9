/*
 * Holds one entry row for an employee and company: a Dia text, one String per weekday, FechaMarca,
 * the employee's name and a Justificacion. Only the constructor sets values.
 */
using WELVAVEX.AccesoDatos;
using WELVAVEX.AccesoTablas.Constantes;
using Microsoft.VisualBasic;
using System;

namespace WELVAVEX.AccesoTablas
{
    public class TRegHorarioMarcasIngreso
    {
        #region Atributos
        /// <summary>
        /// RegistroID is not assigned by the constructor and keeps the int default of 0.
        /// </summary>
        public int RegistroID { get; set; }
        public int Empleado { get; set; }
        public int Empresa { get; set; }
        public String Dia { get; set; }
        /// <summary>
        /// The weekday members are strings, not booleans or times. The constructor sets each one to
        /// empty.
        /// </summary>
        public String Lunes { get; set; }
        public String Martes { get; set; }
        public String Miercoles { get; set; }
        public String Jueves { get; set; }
        public String Viernes { get; set; }
        public String Sabado { get; set; }
        public String Domingo { get; set; }
        public DateTime FechaMarca { get; set; }
        public String EmpleadoNombre { get; set; }
        public string Justificacion { get; set; }
        /// <summary>
        /// EmpleadoNombre and MsgError are not assigned by the constructor and start as null.
        /// </summary>
        public String MsgError { get; set; }
        #endregion

        public TRegHorarioMarcasIngreso()
        {
            Empresa = 0;
            Empleado = 0;
            // FechaMarca takes the local time at construction until a caller replaces it.
            FechaMarca = DateTime.Now;
            Dia="";
            Lunes="";
            Martes="";
            Miercoles="";
            Jueves="";
            Viernes="";
            Sabado="";
            Domingo="";
            Justificacion = "";
        }
    }
}

/*
 * Holds an employee's company, number and name parts, two stored full-name strings, and one full
 * name computed from the parts.
 */
using System;

namespace WELVAVEX.AccesoTablas
{
    public class TRegEmpleadosJefe
    {
        public int Empresa { get; set; }
        public int Empleado { get; set; }
        public string Nombre { get; set; }
        /// <summary>
        /// Joins the trimmed parts with single spaces: "X ", "Y" and "" give "X Y " with a trailing
        /// space. A null part throws NullReferenceException.
        /// </summary>
        public string NombreCompleto { get { return Nombre.Trim() + " " + Apellido1.Trim() + " " + Apellido2.Trim(); } }
        /// <summary>
        /// NomCompleto and NomCompleto2 are not set in the constructor and stay null until
        /// assigned.
        /// </summary>
        public string NomCompleto { get; set; }
        public string NomCompleto2 { get; set; }
        public string Apellido1 { get; set; }
        public string Apellido2 { get; set; }
        public string MsgError { get; set; }

        public TRegEmpleadosJefe()
        {
            Empresa = 0;
            Empleado = 0;
            Nombre = "";
            Apellido1 = "";
            Apellido2 = "";
            MsgError = "";
        }
    }
}

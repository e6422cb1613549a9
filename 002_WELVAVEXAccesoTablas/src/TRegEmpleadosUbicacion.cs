/*
 * Holds one employee's placement inside a company as numeric codes for Area, Depto, Seccion and
 * Oficina, plus the strings AreaD, DeptoD, SeccionD and OficinaD, a Disponible flag, audit fields
 * and an error text slot. It has no behaviour beyond its default constructor.
 */
using System;
using Microsoft.VisualBasic;
using WELVAVEX.AccesoDatos;
using WELVAVEX.AccesoTablas.Constantes;

namespace WELVAVEX.AccesoTablas
{
    /// <summary>
    /// Clase que implementa las acciones que se pueden realizar sobre la tabla de EmpleadosUbicacion
    /// </summary>
    public class TRegEmpleadosUbicacion
    {
        public int Empresa { get; set; }
        public int Empleado { get; set; }
        public int Area { get; set; }
        public int Depto { get; set;}
        public int Seccion { get; set; }
        public int Oficina { get; set; }
        public String Usuario_Modifica { get; set; }
        public DateTime Usuario_Fecha_Actualiza { get; set; }
        public String MsgError { get; set; } 
        public String AreaD { get; set; }
        public String DeptoD { get; set; }
        public String SeccionD { get; set; }
        public String OficinaD { get; set; }
        public Boolean Disponible { get; set;}
        

        /// <summary>
        /// Every member gets an explicit value. Codes start at 0, strings at empty, Disponible at
        /// false, and the audit date at 1 January 1900 rather than DateTime.MinValue. As a result,
        /// no string on a new instance is null.
        /// </summary>
        public TRegEmpleadosUbicacion()
        {
            this.Empresa = 0;
            this.Empleado = 0;
            this.Area = 0;
            this.Depto = 0;
            this.Seccion = 0;
            this.Oficina = 0;
            this.Usuario_Modifica = "";
            this.Usuario_Fecha_Actualiza = new DateTime(1900, 1, 1);
            this.MsgError = "";
            this.AreaD = "";
            this.DeptoD = "";
            this.SeccionD = "";
            this.OficinaD = "";
            this.Disponible = false;
        }
    }
}

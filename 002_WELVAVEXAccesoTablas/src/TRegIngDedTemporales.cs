using System;
using Microsoft.VisualBasic;
using WELVAVEX.AccesoDatos;
using WELVAVEX.AccesoTablas.Constantes;

namespace WELVAVEX.AccesoTablas
{
    /// <summary>
    /// Clase que implementa las acciones que se pueden realizar sobre la tabla de Ingresos_Deducciones
    /// </summary>
    public class TRegIngDedTemporales
    {
        /// <summary>
        /// Campo que representa el código de la empresa
        /// </summary>
        public int Empresa { get; set; }
        /// <summary>
        /// Campo que representa el código del empleado
        /// </summary>
        public int Empleado { get; set; }
         /// <summary>
        /// Campo que representa el código del ingreso y/o deducción
        /// </summary>
        public int IngresoDeduccion { get; set; }
        /// <summary>
        /// Campo que representa el tipo del ingreso y/o deducción (Ingreso o Deducción)
        /// </summary>
        public String Tipo { get; set; }
        /// <summary>
        /// Campo que representa si el ingreso y/o deducción es en porcentaje o monto
        /// </summary>
        public String IndPorcMonto { get; set; }
        /// <summary>
        /// Campo que representa el porcentaje fijo del ingreso y/o deducción
        /// </summary>
        public Decimal Porcentaje { get; set; }
        /// <summary>
        /// Campo que representa el monto base o máximo
        /// </summary>
        public Decimal Cantidad { get; set; }
        /// <summary>
        /// Campo que representa el monto fijo temporal
        /// </summary>
        public Decimal Monto { get; set; }
        /// <summary>
        /// Campo que representa la prioridad de este ingreso
        /// </summary>
        public int Prioridad { get; set; }
        /// <summary>
        /// Campo que representa la vigencia de este ingreso y/o deducción temporal
        /// </summary>
        public int Vigencia { get; set; }
        /// <summary>
        /// Campo que representa si el ingreso y/o deducción temporal se le corte ya se le aplicó
        /// </summary>
        public Boolean Corte_Realizado { get; set; }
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
        /// Campo que representa si el ingreso y/o deducción es para un empleado o todos
        /// </summary>
        public Boolean PorEmpleado { get; set; }
        /// <summary>
        /// Campo que representa el nombre completo del empleado
        /// </summary>
        public String NomCompleto { get; set; }
        /// <summary>
        /// Display fields: NomIngreso and Clase start empty.
        /// </summary>
        public String NomIngreso { get; set; }
        public String Clase { get; set; }

        /// <summary>
        /// IdGrid and NombreGrid start at 0 and empty.
        /// </summary>
        public int IdGrid { get; set; }

        public String NombreGrid { get; set; }
        /// <summary>
        /// Amounts start at 0m and Corte_Realizado at false, so a new temporary entry counts as not
        /// yet applied.
        /// </summary>
        public TRegIngDedTemporales()
        {
            this.Empresa = 0;
            this.Empleado = 0;
            this.IngresoDeduccion = 0;
            this.Tipo = "";
            this.IndPorcMonto = "";
            this.Porcentaje = 0.0m;
            this.Cantidad = 0.0m;
            this.Monto = 0.0m;
            this.Prioridad = 0;
            this.Vigencia = 0;
            this.Corte_Realizado = false;
            this.Usuario_Modifica = "";
            this.Usuario_Fecha_Actualiza = new DateTime(1900, 1, 1);
            this.MsgError = "";
            // PorEmpleado false means the entry is not tied to a single employee.
            PorEmpleado = false;
            NomCompleto = "";
            NomIngreso = "";
            Clase = "";
            IdGrid = 0;
            NombreGrid = "";
        }
    }
}

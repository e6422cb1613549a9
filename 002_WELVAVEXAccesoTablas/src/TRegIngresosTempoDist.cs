using System;
using Microsoft.VisualBasic;
using WELVAVEX.AccesoDatos;
using WELVAVEX.AccesoTablas.Constantes;

namespace WELVAVEX.AccesoTablas
{
    /// <summary>
    /// Clase que implementa las acciones que se pueden realizar sobre la tabla de Ingresos_Deducciones
    /// </summary>
    public class TRegIngresosTempoDist
    {
        /// <summary>
        /// Campo que representa el código de la empresa
        /// </summary>
        public int Empresa { get; set; }
        /// <summary>
        /// Campo que representa el código del Area
        /// </summary>
        public int Area { get; set; }
        /// <summary>
        /// Campo que representa el código del Departamento
        /// </summary>
        public int Depto { get; set; }
        /// <summary>
        /// Campo que representa el código de la sección
        /// </summary>
        public int Seccion { get; set; }
        /// <summary>
        /// Campo que representa el código de la Ubicación Oficina
        /// </summary>
        public int oficina { get; set; }
        /// <summary>
        /// Campo que representa el código del Empleado
        /// </summary>
        public int Empleado { get; set; }
        /// <summary>
        /// Campo que representa el código del ingreso y/o deducción
        /// </summary>
        public int Ingreso { get; set; }
        /// <summary>
        /// Campo que representa el tipo del ingreso y/o deducción (I ó D)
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
        /// Campo que representa el monto fijo
        /// </summary>
        public Decimal Monto { get; set; }
        /// <summary>
        /// Campo que representa el estado del ingreso y/o deducción temporal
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
        /// Descriptions of the location codes; the constructor does not set them.
        /// </summary>
        public String AreaNom { get; set; }
        public String DeptoNom { get; set; }
        public String SeccionNom { get; set; }
        public String OficinaNom { get; set; }

        /// <summary>
        /// Codes start at 0 and amounts at 0m. Corte_Realizado starts false, so a new distribution
        /// counts as not yet applied.
        /// </summary>
        public TRegIngresosTempoDist()
        {
            this.Empresa = 0;
            this.Area = 0;
            this.Depto = 0;
            this.Seccion = 0;
            // The property name is lowercase here, unlike Oficina in TRegEmpleadosUbicacion.
            this.oficina = 0;
            this.Empleado = 0;
            this.Ingreso = 0;
            this.Tipo = "";
            this.IndPorcMonto = "";
            this.Porcentaje = 0.0m;
            this.Cantidad = 0.0m;
            this.Monto = 0.0m;
            this.Corte_Realizado = false;
            this.Usuario_Modifica = "";
            this.Usuario_Fecha_Actualiza = new DateTime(1900, 1, 1);
            this.MsgError = "";
        }
    }
}

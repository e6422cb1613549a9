/*
 * Holds one line of an employee's salary detail for a payroll number and payroll type, with a
 * Prioridad. Each line has a name, separate income and deduction amounts, a Tipo, the related
 * income id and a quantity.
 */
using System;

namespace WELVAVEX.AccesoTablas
{
    public class TRegDetalleSalario
    {
        // Tabla: Detalle_Salario
        // Campos Llave
        public int NumNomina { get; set; }                  // NumNomina (Int32)                    
        public int TipoPlanilla { get; set; }               // TipoPlanilla (Int32)                 
        public int Prioridad { get; set; }                  // Prioridad (Int32)                    
        public int Empleado { get; set; }                   // Empleado (Int32)                     

        // Campos
        public string Nombre { get; set; }                  // Nombre (String)                      
        public decimal Ingreso { get; set; }                // Ingreso (Decimal)                    
        public decimal Deduccion { get; set; }              // Deduccion (Decimal)                  
        public string Tipo { get; set; }                    // Tipo (String)                        
        public string MsgError { get; set; }                // Mensaje de error                     
        /// <summary>
        /// IngresoId starts at -1 while every other int starts at 0. This lets a new line be told
        /// apart from one whose IngresoId was explicitly set to 0.
        /// </summary>
        public int IngresoId { get; set; }                  // IngresoId (Int32)                    
        /// <summary>
        /// Cantidad is decimal, so fractional quantities are kept exactly.
        /// </summary>
        public decimal Cantidad { get; set; }               // Cantidad (Decimal)                   

        public TRegDetalleSalario()
        {
            NumNomina = 0;
            Empleado = 0;
            Nombre = "";
            Ingreso = 0.0M;
            Deduccion = 0.0M;
            Tipo = "";
            TipoPlanilla = 0;
            Prioridad = 0;
            MsgError = "";
            IngresoId = -1;
            Cantidad = 0.0M;
        }
    }
}

using System;
using Microsoft.VisualBasic;
using WELVAVEX.AccesoDatos;
using WELVAVEX.AccesoTablas.Constantes;

namespace WELVAVEX.AccesoTablas
{
    /// <summary>
    /// Clase que implementa las acciones que se pueden realizar sobre la tabla de Ingresos_Deducciones
    /// </summary>
    public class TRegIngresosDeducciones
    {
        /// <summary>
        /// Campo que representa el código de la empresa
        /// </summary>
        public int Empresa { get; set; }
        /// <summary>
        /// Campo que representa el código del ingreso y/o deducción
        /// </summary>
        public int Id { get; set; }
        /// <summary>
        /// Campo que representa el tipo del ingreso y/o deducción (I ó D)
        /// </summary>
        public String Tipo { get; set; }
        /// <summary>
        /// Campo que representa el nombre del ingreso y/o deducción
        /// </summary>
        public String Nombre { get; set; }
        /// <summary>
        /// Campo que representa la descripción del ingreso y/o deducción
        /// </summary>
        public String Descripcion { get; set; }
        /// <summary>
        /// Campo que representa si el ingreso y/o deducción es Fijo ó Variable
        /// </summary>
        public String Clase { get; set; }
        /// <summary>
        /// Campo que representa si el ingreso y/o deducción se pacta en monto o porcentaje
        /// </summary>
        public Boolean IndMontoPorc { get; set; }
        /// <summary>
        /// Campo que representa si el valor del ingreso y/o deducción
        /// </summary>
        public Decimal Valor { get; set; }
        /// <summary>
        /// Campo que representa el tipo de salario en el que cae el ingreso y/o deducción
        /// </summary>
        public String TipoSalario { get; set; }
        /// <summary>
        /// Campo que representa la cuenta contable asociada al ingreso y/o deducción
        /// </summary>
        public int CtaContable { get; set; }
        /// <summary>
        /// Campo que representa si aplica para el libro de sálarios
        /// </summary>
        public Boolean AplicaLibroSal { get; set; }
        /// <summary>
        /// Campo que representa si aplica para la renta
        /// </summary>
        public Boolean AplicaRenta { get; set; }
        /// <summary>
        /// Campo que representa si aplica para asociación artística
        /// </summary>
        public Boolean AplicaAsociacion { get; set; }
        /// <summary>
        /// Campo que representa la prioridad de este ingreso y/o deducción
        /// </summary>
        public int Prioridad { get; set; }
        /// <summary>
        /// Centro de costo Principal para este monto.
        /// </summary>
         public int Centro_Costo { get; set; }
        /// <summary>
        /// Campo que representa si este ingreso y/o deduccion está excluido o no de Cierre de Semana
        /// </summary>
        public Boolean Excluido_CS { get; set; }
        /// <summary>
        /// Campo que representa si el monto a devolver por renta no puede ser mayor a la cantidad establecida
        /// </summary>
        public Decimal MontoMaximoDeduccion { get; set; }
        /// <summary>
        /// Campo que representa el tipo de clasificacion en el que cae el ingreso y/o deducción
        /// </summary>
        public String TipoClasificacion { get; set; }
        /// <summary>
        /// Campo que representa si el ingreso y/o deducción es Anual ó no
        /// </summary>
        public Boolean Anualidad { get; set; }
        /// <summary>
        /// Campo que representa la cantidad de años máximos para el ingreso y/o deducción
        /// </summary>
        public int Anos_Tope { get; set; }
        /// <summary>
        /// Campo que representa el usuario que realizó la modificación de este ingreso
        /// </summary>
        public String Usuario_Modifica { get; set; }
        /// <summary>
        /// Campo que representa la fecha en la que se hizo la modificación de este ingreso
        /// </summary>
        public DateTime Usuario_Fecha_Actualiza { get; set; }
        /// <summary>
        /// Campo que representa la cantidad de años mínimos para el ingreso y/o deducción
        /// </summary>
        public int Anos_Minimos { get; set; }
        /// <summary>
        /// Campo que representa el monto
        /// </summary>
        public Decimal Monto { get; set; }
        /// <summary>
        /// Campo que representa el mensaje de error originado por la ultima ejecución
        /// </summary>
        public String MsgError { get; set; }
        /// <summary>
        /// Campo que representa el tipo de planilla
        /// </summary>
        public int TipoPlanilla { get; set; }
        /// <summary>
        /// Campo que representa el empleado
        /// </summary>
        public int Empleado { get; set; }
        /// <summary>
        /// Centro de costo con posible compensación para este monto.
        /// </summary>
        public int Centro_Costo2 { get; set; }
        /// <summary>
        /// Centro de costo con posible compensación para este monto.
        /// </summary>
        public int Centro_Costo3 { get; set; }
        /// <summary>
        /// Centro de costo con posible compensación para este monto.
        /// </summary>
        public int Centro_Costo4 { get; set; }
        /// <summary>
        /// Centro de costo con posible compensación para este monto.
        /// </summary>
        public int Centro_Costo5 { get; set; }

        /// <summary>
        /// Company-wide defaults: codes and amounts 0, flags false, text empty and the date at the
        /// 1900 sentinel.
        /// </summary>
        public TRegIngresosDeducciones()
        {
            this.Empresa = 0;
            this.Id = 0;
            this.Tipo = "";
            this.Nombre = "";
            this.Descripcion = "";
            this.Clase = "";
            this.IndMontoPorc = false;
            this.Valor = 0.0m;
            this.TipoSalario = "";
            this.CtaContable = 0;
            this.AplicaLibroSal = false;
            this.AplicaRenta = false;
            this.AplicaAsociacion = false;
            this.Prioridad = 0;
            this.Centro_Costo = 0;
            this.Excluido_CS = false;
            this.MontoMaximoDeduccion = 0.0m;
            this.TipoClasificacion = "";
            this.Anualidad = false;
            this.Anos_Tope = 0;
            this.Usuario_Modifica = "";
            this.Usuario_Fecha_Actualiza = new DateTime(1900, 1, 1);
            this.Anos_Minimos = 0;
            this.Monto = 0;
            this.MsgError = "";
            // TipoPlanilla and Empleado start at -1 rather than 0, so "not restricted to a payroll
            // type or employee" stays apart from a real code 0.
            this.TipoPlanilla = -1;
            this.Empleado = -1;
            // The extra cost centres start at 0, like the main Centro_Costo.
            Centro_Costo2 = 0;
            Centro_Costo3 = 0;
            Centro_Costo4 = 0;
            Centro_Costo5 = 0;
        }
    }
}

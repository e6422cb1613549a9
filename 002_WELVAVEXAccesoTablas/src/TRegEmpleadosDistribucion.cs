/*
 * Assigns a Porcentaje of an employee to one area, department, section and office. For each of the
 * four levels, an int id is paired with a text description in the matching D-suffixed field.
 */
using System;

namespace WELVAVEX.AccesoTablas
{
    public class TRegEmpleadosDistribucion
    {
        public int Empresa { get; set; }
        public int Empleado { get; set; }
        public int Area { get; set; }
        public int Depto { get; set; }
        public int Seccion { get; set; }
        public int Oficina { get; set; }
        /// <summary>
        /// Porcentaje is stored per row. Nothing here checks that an employee's rows add up to any
        /// total, so callers must enforce that where it matters.
        /// </summary>
        public decimal Porcentaje { get; set; }
        public string Usuario_Modifica { get; set; }
        public DateTime Usuario_Fecha_Actualiza { get; set; }
        public string MsgError { get; set; }
        public string AreaD { get; set; }
        public string DeptoD { get; set; }
        public string SeccionD { get; set; }
        public string OficinaD { get; set; }

        public TRegEmpleadosDistribucion()
        {
            Empresa = 0;
            Empleado = 0;
            Area = 0;
            Depto = 0;
            Seccion = 0;
            Oficina = 0;
            Porcentaje = 0M;
            Usuario_Modifica = "";
            Usuario_Fecha_Actualiza = new DateTime(1900, 1, 1);
            MsgError = "";

            AreaD = "";
            DeptoD = "";
            SeccionD = "";
            OficinaD = "";
        }
    }
}

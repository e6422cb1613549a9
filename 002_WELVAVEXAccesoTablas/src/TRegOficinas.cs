/*
 * Represents one office placed under a company, area, department and section, with five
 * cost-center slots, a count of positions, an attendance-control flag and audit fields. The
 * constructor sets every number to zero, every string to empty, Control_Marcas to false and the
 * update date to 1 January 1900.
 */
using System;

namespace WELVAVEX.AccesoTablas
{
    public class TRegOficinas
    {
        public int Empresa { get; set; }
        public int Area { get; set; }
        public int Depto { get; set; }
        public int Seccion { get; set; }
        public int id { get; set; }
        public string Descripcion { get; set; }
        /// <summary>
        /// Centro_Costo and Centro_Costo2 to Centro_Costo5 are independent int slots; zero is their
        /// default.
        /// </summary>
        public int Centro_Costo { get; set; }
        public int Cantidad_Plazas { get; set; }
        public string Usuario_Modifica { get; set; }
        public DateTime Usuario_Fecha_Actualiza { get; set; }
        public bool Control_Marcas { get; set; }
        public int Centro_Costo2 { get; set; }
        public int Centro_Costo3 { get; set; }
        public int Centro_Costo4 { get; set; }
        public int Centro_Costo5 { get; set; }
        public string MsgError { get; set; }


        public TRegOficinas()
        {
            Empresa = 0;
            Area = 0;
            Depto = 0;
            Seccion = 0;
            id = 0;
            Descripcion = "";
            Centro_Costo = 0;
            Cantidad_Plazas = 0;
            Usuario_Modifica = "";
            Usuario_Fecha_Actualiza = new DateTime(1900, 1, 1);
            Control_Marcas = false;
            Centro_Costo2 = 0;
            Centro_Costo3 = 0;
            Centro_Costo4 = 0;
            Centro_Costo5 = 0;
            MsgError = "";
        }
    }
}

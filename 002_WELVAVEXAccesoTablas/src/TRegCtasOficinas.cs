/*
 * Maps an office, located by company, area, department, section and office, together with an
 * Ingreso code and a Tipo, to an accounting account and up to five cost centres. Each cost centre
 * is an int id plus a display code (Str) and name (Nom).
 */
using System;

namespace WELVAVEX.AccesoTablas
{
    public class TRegCtasOficinas
    {
        public int Empresa { get; set; }
        public int Area { get; set; }
        public int Depto { get; set; }
        public int Seccion { get; set; }
        public int Oficina { get; set; }
        public int Ingreso { get; set; }
        public string Tipo { get; set; }
        public int CtaContable { get; set; }
        public int Centro_Costo { get; set; }
        public string Usuario_Modifica { get; set; }
        public DateTime Usuario_Fecha_Actualiza { get; set; }
        public string MsgError { get; set; }
        public string Descripcion { get; set; }
        public string Centro_CostoStr { get; set; }
        public string Centro_CostoNom { get; set; }
        public string CtaContableStr { get; set; }
        public string CtaContableNom { get; set; }
        /// <summary>
        /// DebeGuardar starts at -1 while every other int starts at 0, so code that tests it must
        /// treat -1 as the value a new record carries.
        /// </summary>
        public int DebeGuardar { get; set; }
        /// <summary>
        /// Centro_Costo2 through Centro_Costo5 repeat the pattern of Centro_Costo: an int id paired
        /// with the Str and Nom strings of the same number. Keep each trio in step when filling or
        /// clearing one of them.
        /// </summary>
        public int Centro_Costo2 { get; set; }
        public int Centro_Costo3 { get; set; }
        public int Centro_Costo4 { get; set; }
        public int Centro_Costo5 { get; set; }
        public string Centro_CostoNom2 { get; set; }
        public string Centro_CostoStr2 { get; set; }
        public string Centro_CostoNom3 { get; set; }
        public string Centro_CostoStr3 { get; set; }
        public string Centro_CostoNom4 { get; set; }
        public string Centro_CostoStr4 { get; set; }
        public string Centro_CostoNom5 { get; set; }
        public string Centro_CostoStr5 { get; set; }

        public TRegCtasOficinas()
        {
            Empresa = 0;
            Area = 0;
            Depto = 0;
            Seccion = 0;
            Oficina = 0;
            Ingreso = 0;
            Tipo = "";
            CtaContable = 0;
            Centro_Costo = 0;
            Usuario_Modifica = "";
            Usuario_Fecha_Actualiza = new DateTime(1900, 1, 1);
            MsgError = "";
            Descripcion = "";
            DebeGuardar = -1;
            Centro_Costo2 = 0;
            Centro_Costo3 = 0;
            Centro_Costo4 = 0;
            Centro_Costo5 = 0;

            // The constructor sets all five Nom/Str pairs but not CtaContableStr or
            // CtaContableNom. Those two are therefore null on a new record, and calling string
            // methods on them throws until they are assigned.
            Centro_CostoNom = String.Empty;
            Centro_CostoStr = String.Empty;

            Centro_CostoNom2 = String.Empty;
            Centro_CostoStr2 = String.Empty;

            Centro_CostoNom3 = String.Empty;
            Centro_CostoStr3 = String.Empty;

            Centro_CostoNom4 = String.Empty;
            Centro_CostoStr4 = String.Empty;

            Centro_CostoNom5 = String.Empty;
            Centro_CostoStr5 = String.Empty;
        }
    }
}

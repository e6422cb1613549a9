/*
 * Maps an office, located by company, area, department, section and office, together with a
 * Provision code, to an accounting account and up to five cost centres. Each cost centre is an int
 * id plus a display code and name. The layout mirrors the office-accounts record, but it has no
 * Tipo and uses Provision where that record uses Ingreso.
 */
using System;

namespace WELVAVEX.AccesoTablas
{
    public class TRegCtasProvision
    {
        public int Empresa { get; set; }
        public int Area { get; set; }
        public int Depto { get; set; }
        public int Seccion { get; set; }
        public int Oficina { get; set; }
        public int Provision { get; set; }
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
        /// DebeGuardar starts at -1 while every other int starts at 0. Code reading it must treat
        /// -1 as the value of a new record.
        /// </summary>
        public int DebeGuardar { get; set; }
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

        public TRegCtasProvision()
        {
            Empresa = 0;
            Area = 0;
            Depto = 0;
            Seccion = 0;
            Oficina = 0;
            Provision = 0;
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

            // This block sets Centro_CostoNom and CtaContableStr. That leaves Centro_CostoStr and
            // CtaContableNom null on a new record, unlike the office-accounts record, where the
            // null pair is CtaContableStr and CtaContableNom. Code shared between the two records
            // must not assume the same fields are non-null.
            Centro_CostoNom = String.Empty;
            CtaContableStr = String.Empty;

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

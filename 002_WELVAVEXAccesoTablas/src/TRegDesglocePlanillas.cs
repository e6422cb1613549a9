/*
 * Describes one payroll period slice: a Desde–Hasta range, a day count kept as double, whether it
 * is the last slice, and an Activo flag.
 */
using System;

namespace WELVAVEX.AccesoTablas
{
    public class TRegDesglocePlanillas
    {
        // Tabla: Desgloce_Planilla
        // Campos Llave
        public int Id { get; set; }                 // Id (Int32)                    

        // Campos
        public DateTime Desde { get; set; }         // Desde (DateTime)             
        public DateTime Hasta { get; set; }         // Hasta (DateTime)             
        public double Dias { get; set; }            // Dias (Double)                
        public bool UltimaPlanilla { get; set; }    // UltimaPlanilla (Boolean)     
        public string Activo { get; set; }          // Activo (String)              

        public TRegDesglocePlanillas()
        {
            Id = 0;
            // DateTime.Parse reads this text under the current culture, unlike the DateTime
            // constructor the other records use. Activo starts as "A" rather than empty.
            Desde = DateTime.Parse("1900/01/01");
            Hasta = DateTime.Parse("1900/01/01");
            Dias = 0.00D;
            UltimaPlanilla = false;
            Activo = "A";
        }
    }
}

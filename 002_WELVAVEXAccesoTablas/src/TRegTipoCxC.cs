/*
 * Holds one TipoCXC row as settable properties with no behavior. The constructor sets every int to
 * 0, Nombre, Usuario_Modifica and MsgError to "", and the date to 1 January 1900.
 */
using System;
using System.Data.SqlClient;
using WELVAVEX.AccesoDatos;

namespace WELVAVEX.AccesoTablas
{
    /// <summary>
    /// Registro de la tabla USP_Cnf_TipoCXC
    /// </summary>
    public class TRegTipoCxC
    {
        public int      Empresa                   { get; set; }
        public int      id                        { get; set; }
        public string   Nombre                    { get; set; }
        /// <summary>
        /// CtaContable is an int, so an account code kept as text must be converted before it is
        /// assigned.
        /// </summary>
        public int      CtaContable               { get; set; }
        /// <summary>
        /// Centro_Costo through Centro_Costo5 are five separate int properties, not a collection,
        /// so code handling all of them must name each one. All five start at 0.
        /// </summary>
        public int      Centro_Costo              { get; set; }
        public string   Usuario_Modifica          { get; set; }
        public DateTime Usuario_Fecha_Actualiza   { get; set; }
        public int      Centro_Costo2             { get; set; }
        public int      Centro_Costo3             { get; set; }
        public int      Centro_Costo4             { get; set; }
        public int      Centro_Costo5             { get; set; }

        public string   MsgError                  { get; set; }

        /// <summary>
        /// Constructor para asignar valores por defecto a las propiedades de la tabla
        /// </summary>
        public TRegTipoCxC()
        {
            Empresa                   = 0;
            id                        = 0;
            Nombre                    = "";
            CtaContable               = 0;
            Centro_Costo              = 0;
            Usuario_Modifica          = "";
            Usuario_Fecha_Actualiza   = DateTime.Parse("1900/01/01");
            Centro_Costo2             = 0;
            Centro_Costo3             = 0;
            Centro_Costo4             = 0;
            Centro_Costo5             = 0;
            MsgError                  = "";
        }
    }
}

using System;
using System.Data.SqlClient;
using WELVAVEX.AccesoDatos;

namespace WELVAVEX.AccesoTablas
{
    /// <summary>
    /// Registro de la tabla USP_Cnf_Suspencion
    /// </summary>
    public class TRegSuspension
    {
        // Automaticamente para cuando se vaya a insertar o actualizar fechas
        // si no las usa se le asigna el año 1900 fija ( 01/ 01/ 1900)

        public int      Empresa                   { get; set; }
        /// <summary>
        /// Empresa, Empleado and Numero together identify the suspension and start at zero.
        /// </summary>
        public int      Empleado                  { get; set; }
        public int      Numero                    { get; set; }
        /// <summary>
        /// Desde and Hasta bound the suspension; both start at 1 January 1900.
        /// </summary>
        public DateTime Desde                     { get; set; }
        public DateTime Hasta                     { get; set; }
        /// <summary>
        /// Decimal days allow part days. With 5 days to apply and 2 taken, DiasSaldo would hold 3
        /// if it is kept that way.
        /// </summary>
        public decimal  DiasAAplicar              { get; set; }
        public decimal  DiasSaldo                 { get; set; }
        /// <summary>
        /// Estado is text and starts empty.
        /// </summary>
        public string   Estado                    { get; set; }
        public string   Motivo                    { get; set; }
        /// <summary>
        /// Spelled idDetalleAP with a lower-case i, while TRegIncapacidad uses IdDetalleAP, so
        /// mapping by name has to match each spelling.
        /// </summary>
        public int      idDetalleAP               { get; set; }
        /// <summary>
        /// Info_Desde and Info_Hasta are separate from Desde and Hasta and get the same 1900
        /// default.
        /// </summary>
        public DateTime Info_Desde                { get; set; }
        public DateTime Info_Hasta                { get; set; }
        public string   Usuario_Modifica          { get; set; }
        /// <summary>
        /// Starts at 1 January 1900 like the other dates.
        /// </summary>
        public DateTime Usuario_Fecha_Actualiza   { get; set; }

        /// <summary>
        /// Starts as empty text and holds any error text for the record.
        /// </summary>
        public string   MsgError { get; set; }

        // Propiedades extendidas a partir de campos de las tablas externas 

        public string NomCompleto { get; set; }
        public string Version     { get; set; }  // "N" No lo utiliza / "S" Utilizó y ya no lo utiliza 

        /// <summary>
        /// Constructor para asignar valores por defecto a las propiedades de la tabla
        /// </summary>
        public TRegSuspension()
        {
            Empresa                   = 0;
            Empleado                  = 0;
            Numero                    = 0;
            Desde                     = DateTime.Parse("1900/01/01");
            Hasta                     = DateTime.Parse("1900/01/01");
            DiasAAplicar              = 0;
            DiasSaldo                 = 0;
            Estado                    = "";
            Motivo                    = "";
            idDetalleAP               = 0;
            Info_Desde                = DateTime.Parse("1900/01/01");
            Info_Hasta                = DateTime.Parse("1900/01/01");
            Usuario_Modifica          = "";
            Usuario_Fecha_Actualiza   = DateTime.Parse("1900/01/01");
            MsgError                  = "";

            // Propiedades extendidas
            NomCompleto               = "";
        } 
    }

}

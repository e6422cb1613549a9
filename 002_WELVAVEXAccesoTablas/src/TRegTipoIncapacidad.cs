using System;
using System.Data.SqlClient;
using WELVAVEX.AccesoDatos;

namespace WELVAVEX.AccesoTablas
{
    /// <summary>
    /// Registro de la tabla USP_Cnf_TipoIncapacidad
    /// </summary>
    public class TRegTipoIncapacidad
    {
        // Automaticamente para cuando se vaya a insertar o actualizar fechas
        // si no las usa se le asigna el año 1900 fija ( 01/ 01/ 1900)

        public int      id                          { get; set; }
        /// <summary>
        /// Tipo is text here, while TRegIncapacidad.Tipo is an int.
        /// </summary>
        public string   Tipo                        { get; set; }
        public string   Descripcion                 { get; set; }
        public string   TipoPago                    { get; set; }
        /// <summary>
        /// AcumCompleto starts false.
        /// </summary>
        public bool     AcumCompleto                { get; set; }
        /// <summary>
        /// DiasPaga is a whole number of days; PorcentajePaga is decimal and starts at zero.
        /// </summary>
        public int      DiasPaga                    { get; set; }
        /// <summary>
        /// The scale of the percentage is not fixed here; a value of 60 and a value of 0.6 would
        /// both be stored as given.
        /// </summary>
        public decimal  PorcentajePaga              { get; set; }
        /// <summary>
        /// Stored as text and starts empty.
        /// </summary>
        public string   Tipo_CalculoDeduccion      { get; set; }
        public string   Usuario_Modifica            { get; set; }
        public DateTime Usuario_Fecha_Actualiza     { get; set; }

        /// <summary>
        /// Starts as empty text and holds any error text for the record.
        /// </summary>
        public string   MsgError { get; set; }

        /// <summary>
        /// Constructor para asignar valores por defecto a las propiedades de la tabla
        /// </summary>
        public TRegTipoIncapacidad()
        {
            id                        = 0;
            Tipo                      = "";
            Descripcion               = "";
            TipoPago                  = "";
            AcumCompleto              = false;
            DiasPaga                  = 0;
            PorcentajePaga            = 0;
            Tipo_CalculoDeduccion     = "";
            Usuario_Modifica          = "";
            Usuario_Fecha_Actualiza   = DateTime.Parse("1900/01/01");
            MsgError                  = "";
        }
    }
}

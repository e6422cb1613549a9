/*
 * Holds one Incapacidades row, plus three extra text fields, as settable properties with no
 * behavior. The constructor sets numbers to 0, strings to "", and all four DateTime properties to
 * 1 January 1900. MsgError is the one property it leaves unassigned, so MsgError starts as null
 * while every other string starts as "". Code that reads MsgError on a fresh instance has to allow
 * for null.
 */
using System;
using System.Data.SqlClient;
using WELVAVEX.AccesoDatos;

namespace WELVAVEX.AccesoTablas
{
    /// <summary>
    /// Registro de la tabla USP_Cnf_Incapacidades
    /// </summary>
    public class TRegIncapacidad
    {
        public int      Empresa                  { get; set; }
        public int      Empleado                 { get; set; }
        public int      Numero                   { get; set; }
        public int      Tipo                     { get; set; }
        /// <summary>
        /// Desde and Hasta are set separately, and nothing here checks their order, so a Hasta
        /// earlier than Desde is accepted as it is.
        /// </summary>
        public DateTime Desde                    { get; set; }
        public DateTime Hasta                    { get; set; }
        /// <summary>
        /// DiasAAplicar and DiasAplicados are decimal, so a fractional count such as 0.5 days is
        /// stored exactly. Nothing relates the two values or bounds one by the other.
        /// </summary>
        public decimal  DiasAAplicar             { get; set; }
        public decimal  DiasAplicados            { get; set; }
        public string   Motivo                   { get; set; }
        public string   Estado                   { get; set; }
        public int      IdDetalleAP              { get; set; }
        public decimal  MontoPagoDia             { get; set; }
        /// <summary>
        /// Info_Desde and Info_Hasta are independent of Desde and Hasta, and nothing in this class
        /// copies one pair into the other.
        /// </summary>
        public DateTime Info_Desde               { get; set; }
        public DateTime Info_Hasta               { get; set; }
        public string   Usuario_Modifica         { get; set; }
        public DateTime Usuario_Fecha_Actualiza  { get; set; }

        public string   MsgError { get; set; }

        // Propiedades extendidas a partir de campos de las tablas externas 

        public string NomCompleto { get; set; }
        public string TipoDesc    { get; set; }
        public string Version     { get; set; }  // "N" No lo utiliza / "S" Utilizó y ya no lo utiliza 


        /// <summary>
        /// Constructor para asignar valores por defecto a las propiedades de la tabla
        /// </summary>
        public TRegIncapacidad()
        {
            Empresa                   = 0;
            Empleado                  = 0;
            Numero                    = 0;
            Tipo                      = 0;
            Desde                     = DateTime.Parse("1900/01/01");
            Hasta                     = DateTime.Parse("1900/01/01");
            DiasAAplicar              = 0;
            DiasAplicados             = 0;
            Motivo                    = "";
            Estado                    = "";
            IdDetalleAP               = 0;
            MontoPagoDia              = 0;
            Info_Desde                = DateTime.Parse("1900/01/01");
            Info_Hasta                = DateTime.Parse("1900/01/01");
            Usuario_Modifica          = "";
            Usuario_Fecha_Actualiza   = DateTime.Parse("1900/01/01");

            // Propiedades extendidas
            NomCompleto               = "";
            TipoDesc                  = "";
            Version                   = "";
        }
    }
}

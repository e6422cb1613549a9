/*
 * Holds one PreLiquidacion row as plain properties with no behavior. The constructor covers every
 * property: 0 for numbers, "" for text including MsgError, and 1 January 1900 for the three dates.
 * It has the same fields as TRegLiquidacion except Numero, AsientoConta, Usuario_Modifica and
 * Usuario_Fecha_Actualiza, so copying field by field into a TRegLiquidacion leaves those four
 * untouched.
 */
using System;
using System.Data.SqlClient;
using WELVAVEX.AccesoDatos;

namespace WELVAVEX.AccesoTablas
{
    /// <summary>
    /// Registro de la tabla USP_Cnf_PreLiquidacion
    /// </summary>
    public class TRegPreLiquidacion
    {
        public int      Empresa                   { get; set; }
        public int      Empleado                  { get; set; }
        /// <summary>
        /// Tipo is an int, matching TRegLiquidacion.Tipo, so it copies across without conversion.
        /// </summary>
        public int      Tipo                      { get; set; }
        public DateTime Fecha_Ingreso             { get; set; }
        public DateTime Fecha_Salida              { get; set; }
        /// <summary>
        /// All amounts and most day counts are decimal, so a value such as 0.5 days or 1234.56 is
        /// stored exactly, with no floating-point rounding.
        /// </summary>
        public decimal  ProCesantia               { get; set; }
        public decimal  ProVacaciones             { get; set; }
        public decimal  DiasVacaciones            { get; set; }
        public decimal  DiasCesantia              { get; set; }
        public decimal  DiasPreaviso              { get; set; }
        public decimal  DiasLactancia             { get; set; }
        public decimal  SalarioNeto               { get; set; }
        public decimal  AcumAguinaldo             { get; set; }
        public decimal  AportePatrono             { get; set; }
        public string   Motivo                    { get; set; }
        public decimal  DiasPreavRe               { get; set; }
        public decimal  DiasOtrosRe               { get; set; }
        public decimal  MontoRebaja               { get; set; }
        public decimal  MontoLiq                  { get; set; }
        public string   Comentario                { get; set; }
        public DateTime Fecha_Cese                { get; set; }
        public decimal  TotalCesantia             { get; set; }
        public decimal  TotalPreaviso             { get; set; }
        public decimal  TotalVacaciones           { get; set; }
        public decimal  TotalAguinaldo            { get; set; }
        public decimal  TotalBono14               { get; set; }
        /// <summary>
        /// DiasAguinaldo and DiasBono14 are short. An explicit cast from a decimal drops the
        /// fraction toward zero, so 12.9 becomes 12, and values above 32767 do not fit.
        /// </summary>
        public short    DiasAguinaldo             { get; set; }
        public short    DiasBono14                { get; set; }
        public decimal  Dias_AdelantoCesantia     { get; set; }
        public decimal  Total_AdelantoCesantia    { get; set; }
        public string   Beneficiario_Liquidacion  { get; set; }
        public string   Beneficiario_Preaviso     { get; set; }
        public string   Beneficiario_OtrosDias    { get; set; }

        public string   MsgError                  { get; set; }

        /// <summary>
        /// Constructor para asignar valores por defecto a las propiedades de la tabla
        /// </summary>
        public TRegPreLiquidacion()
        {
            Empresa                   = 0;
            Empleado                  = 0;
            Tipo                      = 0;
            // Fecha_Ingreso, Fecha_Salida and Fecha_Cese all start at 1 January 1900, and nothing
            // here checks their order.
            Fecha_Ingreso             = DateTime.Parse("1900/01/01");
            Fecha_Salida              = DateTime.Parse("1900/01/01");
            ProCesantia               = 0;
            ProVacaciones             = 0;
            DiasVacaciones            = 0;
            DiasCesantia              = 0;
            DiasPreaviso              = 0;
            DiasLactancia             = 0;
            SalarioNeto               = 0;
            AcumAguinaldo             = 0;
            AportePatrono             = 0;
            Motivo                    = "";
            DiasPreavRe               = 0;
            DiasOtrosRe               = 0;
            MontoRebaja               = 0;
            MontoLiq                  = 0;
            Comentario                = "";
            Fecha_Cese                = DateTime.Parse("1900/01/01");
            TotalCesantia             = 0;
            TotalPreaviso             = 0;
            TotalVacaciones           = 0;
            TotalAguinaldo            = 0;
            TotalBono14               = 0;
            DiasAguinaldo             = 0;
            DiasBono14                = 0;
            Dias_AdelantoCesantia     = 0;
            Total_AdelantoCesantia    = 0;
            Beneficiario_Liquidacion  = "";
            Beneficiario_Preaviso     = "";
            Beneficiario_OtrosDias    = "";

            // MsgError starts as "" here, so reading it on a fresh instance never yields null.
            MsgError                  = "";
        }
    }
}

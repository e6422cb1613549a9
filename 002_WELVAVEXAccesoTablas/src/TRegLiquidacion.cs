/*
 * Carries one Liquidacion row as plain properties with no methods. The constructor gives every
 * column property a starting value: 0 for numbers, "" for text, and 1 January 1900 for the four
 * dates. MsgError is not assigned there, so it starts as null. Its fields are those of
 * TRegPreLiquidacion plus Numero, AsientoConta, Usuario_Modifica and Usuario_Fecha_Actualiza.
 * Copying from a TRegPreLiquidacion therefore fills everything except those four, which keep this
 * constructor's defaults unless they are assigned separately.
 */
using System;
using System.Data.SqlClient;
using WELVAVEX.AccesoDatos;

namespace WELVAVEX.AccesoTablas
{
    /// <summary>
    /// Registro de la tabla USP_Cnf_Liquidacion
    /// </summary>
    public class TRegLiquidacion
    {
        public int      Empresa                   { get; set; }
        public int      Empleado                  { get; set; }
        public int      Numero                    { get; set; }
        public DateTime Fecha_Ingreso             { get; set; }
        public DateTime Fecha_Salida              { get; set; }
        /// <summary>
        /// Tipo is an int here and in TRegPreLiquidacion, so the two carry across directly. In
        /// TRegPermisos, Tipo is a string.
        /// </summary>
        public int      Tipo                      { get; set; }
        /// <summary>
        /// Amounts and day counts are decimal, so a value such as 15.5 days is stored exactly, and
        /// 0.1 + 0.2 sums to exactly 0.3 with no binary rounding.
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
        /// <summary>
        /// AsientoConta starts at 0 and has no counterpart in TRegPreLiquidacion.
        /// </summary>
        public int      AsientoConta              { get; set; }
        public DateTime Fecha_Cese                { get; set; }
        public string   Usuario_Modifica          { get; set; }
        public DateTime Usuario_Fecha_Actualiza   { get; set; }
        public decimal  TotalCesantia             { get; set; }
        public decimal  TotalPreaviso             { get; set; }
        public decimal  TotalVacaciones           { get; set; }
        public decimal  TotalAguinaldo            { get; set; }
        public decimal  TotalBono14               { get; set; }
        /// <summary>
        /// DiasAguinaldo and DiasBono14 are short, unlike the decimal day counts above, so they
        /// cannot hold fractions. Assigning a decimal such as 12.5 needs an explicit cast, which
        /// truncates toward zero and gives 12.
        /// </summary>
        public short    DiasAguinaldo             { get; set; }
        public short    DiasBono14                { get; set; }
        public decimal  Dias_AdelantoCesantia     { get; set; }
        public decimal  Total_AdelantoCesantia    { get; set; }
        /// <summary>
        /// The three Beneficiario strings start as "" rather than null, so concatenating or
        /// comparing them on a fresh instance does not throw.
        /// </summary>
        public string   Beneficiario_Liquidacion  { get; set; }
        public string   Beneficiario_Preaviso     { get; set; }
        public string   Beneficiario_OtrosDias    { get; set; }

        public string   MsgError { get; set; }

        /// <summary>
        /// Constructor para asignar valores por defecto a las propiedades de la tabla
        /// </summary>
        public TRegLiquidacion()
        {
            Empresa                   = 0;
            Empleado                  = 0;
            Numero                    = 0;
            // Each date is parsed from the same text separately, so the four resulting values are
            // equal, each being midnight on 1 January 1900.
            Fecha_Ingreso             = DateTime.Parse("1900/01/01");
            Fecha_Salida              = DateTime.Parse("1900/01/01");
            Tipo                      = 0;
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
            AsientoConta              = 0;
            Fecha_Cese                = DateTime.Parse("1900/01/01");
            Usuario_Modifica          = "";
            Usuario_Fecha_Actualiza   = DateTime.Parse("1900/01/01");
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
        }
    }
}

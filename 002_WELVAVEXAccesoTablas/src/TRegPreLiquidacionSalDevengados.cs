/*
 * Holds one monthly salary row for a PreLiquidacion as settable properties. It has no constructor,
 * so it gets the C# defaults: 0 for the int and decimal fields and null for MsgError. Mes and Ano
 * are plain ints with no range check.
 */
using System.Data.SqlClient;
using WELVAVEX.AccesoDatos;

namespace WELVAVEX.AccesoTablas
{
    /// <summary>
    /// Registro de la tabla USP_Cnf_PreLiquidacionSalDevengados
    /// </summary>
    public class TRegPreLiquidacionSalDevengados
    {
        public int      Empresa            { get; set; }
        public int      Empleado           { get; set; }
        public int      Mes                { get; set; }
        public int      Ano                { get; set; }
        public decimal  SalarioDiario      { get; set; }
        public decimal  SalarioMes         { get; set; }
        public decimal  AcumCesantia       { get; set; }
        public decimal  AcumVacaciones     { get; set; }
        public decimal  DiasLaborados      { get; set; }

        public string   MsgError           { get; set; }
    }
}

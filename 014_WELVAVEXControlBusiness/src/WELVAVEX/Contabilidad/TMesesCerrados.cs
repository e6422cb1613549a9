/*
 * Gives access to the closed-months table, keyed by company and period, and adds one query that
 * lists a company's closed months, optionally limited to a single month.
 */
using System;
using WELVAVEX.AccesoTablas;
using WELVAVEX.Generales;

namespace WELVAVEX.Contabilidad
{
    /// <summary>Rows of CB_MesesCerrados, one TRegMesesCerrados each: the closed months of each company.</summary>
    public partial class TMesesCerrados : TTablaRegistros<TRegMesesCerrados>
    {
        public TMesesCerrados(Acceso_Generico pConexion) : base(pConexion, "CB_MesesCerrados", "Empresa", "Periodo") { }

        /// <summary>Closed months of pParam.Empresa; with pParam.Fecha, only its month.</summary>
        public bool MesesCerrados_Listar(ParamFilter pParam)
        {
            return Consultar("MesesCerrados_Listar", smt =>
            {
                smt.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(pParam.Empresa));
                // Any year of 1900 or earlier, such as an unset DateTime, skips the month filter
                // and returns every closed month.
                if (pParam.Fecha.Year > 1900)
                {
                    DateTime inicio = new DateTime(pParam.Fecha.Year, pParam.Fecha.Month, 1);
                    // The range is half-open: a date of 2024-03-17 keeps periods from 2024-03-01
                    // up to, but not including, 2024-04-01.
                    smt.Where(new TField("A", "Periodo"), OperadoresFiltros.MayorOIgual, new TValue(inicio));
                    smt.Where(new TField("A", "Periodo"), OperadoresFiltros.Menor, new TValue(inicio.AddMonths(1)));
                }
            });
        }
    }
}

/*
 * Carries a monedero accumulation result: an Auth_Code, the previous, added, final, committed and
 * 24-hour balances as doubles, Mensaje_Error, and a per-article breakdown in
 * MonederoArtAcumulaModel items.
 */
#region Librerias

using System;
using System.Collections.Generic;

#endregion

namespace WELVAVEX.PlanLealtad
{
    public class MonederoAcumulaModel
    {
        public String Auth_Code { get; set; }
        public Double Saldo_Anterior { get; set; }
        public Double Monto_Acumular { get; set; }
        public Double Saldo_Final { get; set; }
        public Double Saldo_Comprometido { get; set; }
        public Double Saldo_Acum24H { get; set; }
        public string Mensaje_Error { get; set; }

        /// <summary>
        /// This list has no initializer, so it stays null until it is assigned.
        /// </summary>
        public List<MonederoArtAcumulaModel> Articulo_Acum { get; set; }
    }

    public class MonederoArtAcumulaModel
    {
        public String Articulo_Id { get; set; }
        public Double Porc_Monedero { get; set; }
        public Double Acum_Monedero { get; set; }
        /// <summary>
        /// Acum_Puntos is a whole Int32, while the monedero values are doubles.
        /// </summary>
        public Int32 Acum_Puntos { get; set; }
    }
}

/*
 * Carries a journal entry as a header (TRegAsientoEncabezado) with an ordered list of lines
 * (TRegAsientoDetalle). The header's list starts empty and is filled by the caller line by line.
 * No totals or balancing are computed here; each line just carries its amounts.
 */
namespace WELVAVEX.AccesoTablas
{
    using System;
    using System.Collections.Generic;
    using System.Data.SqlClient;
    using WELVAVEX.AccesoDatos;
    
    /// <summary>
    /// One entry line: account, cost center, document, description and the amount split into debit
    /// and credit.
    /// </summary>
    public class TRegAsientoDetalle
    {
        public int Linea { get; set; }
        public int Cuenta { get; set; }
        public int CentroCosto { get; set; }
        /// <summary>
        /// Debit and credit are separate decimal columns, both starting at 0; nothing here stops
        /// both from holding a value.
        /// </summary>
        public decimal MontoDebito { get; set; }
        public decimal MontoCredito { get; set; }
        public string Documento { get; set; }
        public string Descripcion { get; set; }

        public TRegAsientoDetalle()
        {
            Linea = 0;
            Cuenta = 0;
            CentroCosto = 0;
            MontoCredito = 0;
            MontoDebito = 0;
            Documento = "";
            Descripcion = "";
        }
    }

    /// <summary>
    /// Entry header; Fecha starts at the 1900-01-01 sentinel.
    /// </summary>
    public class TRegAsientoEncabezado
    {
        /// <summary>
        /// IDAsiento and MsgError are not set in the constructor, so they start as 0 and null.
        /// </summary>
        public int IDAsiento { get; set; }
        public int Empresa { get; set; }
        public int ID { get; set; }
        public int Tipo { get; set; }
        public DateTime Fecha { get; set; }
        public string Descripcion { get; set; }
        /// <summary>
        /// Starts as an empty list so lines can be added directly.
        /// </summary>
        public List<TRegAsientoDetalle> Detalle { get; set; }
        public string MsgError { get; set; }

        public TRegAsientoEncabezado()
        {
            Empresa = 0;
            ID = 0;
            Tipo = 0;
            Fecha = new DateTime(1900, 1, 1);
            Descripcion = "";
            Detalle = new List<TRegAsientoDetalle>();
        }
    }
}

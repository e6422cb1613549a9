/*
 * Writes one entry, header plus lines, as a CB_EncabezadoAsiento row and then one
 * CB_DetalleAsiento row per line, all on this object's connection. The header's Debitos and
 * Creditos are the sums of its lines. ObtenerNumero runs before the header is saved, and the saved
 * header's id then keys each line.
 */
using System;
using System.Linq;
using WELVAVEX.AccesoTablas;
using WELVAVEX.Generales;

namespace WELVAVEX.Contabilidad
{
    /// <summary>
    /// An entry sent whole (header and lines, TRegAsientoEncabezado): InsertAsiento writes it to
    /// CB_EncabezadoAsiento and CB_DetalleAsiento, entered (state 1), and answers its id in IDAsiento.
    /// </summary>
    public partial class TCBAsiento : TTablaRegistros<TRegAsientoEncabezado>
    {
        public TCBAsiento(Acceso_Generico pConexion) : base(pConexion, "CB_EncabezadoAsiento") { }

        public bool InsertAsiento()
        {
            var encabezado = new TEncabezadoAsiento(_Transaccion.Conexion);
            // A null line list counts as empty, so the header is saved with zero totals and no
            // detail rows.
            var lineas = Cols.Detalle ?? new System.Collections.Generic.List<TRegAsientoDetalle>();
            encabezado.Cols = new TRegEncabezadoAsiento
            {
                empresa = Cols.Empresa, Tipo = Cols.Tipo, Fecha = Cols.Fecha, Descripcion = Cols.Descripcion, Estado = 1, Digitado = DateTime.Now,
                Debitos = lineas.Sum(x => x.MontoDebito), Creditos = lineas.Sum(x => x.MontoCredito), Fecha_Actualizacion = DateTime.Now
            };
            encabezado.ObtenerNumero();
            if (!encabezado.Guardar())
                return Fallo(encabezado.MsgError, "InsertAsiento");
            var detalle = new TDetalleAsiento(_Transaccion.Conexion);
            foreach (TRegAsientoDetalle linea in lineas)
            {
                // Monto is debit plus credit, and Credito is set when the credit is nonzero. For
                // example, debit 0 and credit 250 give Monto 250 and Credito true.
                detalle.Cols = new TRegDetalleAsiento
                {
                    Asiento = encabezado.Cols.id, Linea = linea.Linea, Cuenta = linea.Cuenta, Centro_Costo = linea.CentroCosto, Fecha = Cols.Fecha,
                    Debe = linea.MontoDebito, Haber = linea.MontoCredito, Credito = linea.MontoCredito != 0, Monto = linea.MontoDebito + linea.MontoCredito,
                    Documento = linea.Documento ?? "", Referencia = linea.Descripcion ?? "", Fecha_Actualizacion = DateTime.Now
                };
                if (!detalle.Guardar())
                    return Fallo(detalle.MsgError, "InsertAsiento");
            }
            // This is set only after every line has saved, so any failure leaves IDAsiento
            // unchanged.
            Cols.IDAsiento = encabezado.Cols.id;
            return true;
        }
    }
}

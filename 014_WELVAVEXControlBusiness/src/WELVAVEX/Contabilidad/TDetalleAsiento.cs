using System;
using System.Collections.Generic;
using System.Linq;
using WELVAVEX.AccesoTablas;
using WELVAVEX.Generales;

namespace WELVAVEX.Contabilidad
{
    /// <summary>Rows of CB_DetalleAsiento, one TRegDetalleAsiento each; the key is the entry, so Eliminar removes all its lines.</summary>
    public partial class TDetalleAsiento : TTablaRegistros<TRegDetalleAsiento>
    {
        public TDetalleAsiento(Acceso_Generico pConexion) : base(pConexion, "CB_DetalleAsiento", "Asiento") { }

        /// <summary>Lines of the entry pAsiento in line order.</summary>
        public bool AsientoDetalle_Listar(int pAsiento)
        {
            return Consultar("AsientoDetalle_Listar", smt =>
            {
                smt.Where(new TField("A", "Asiento"), OperadoresFiltros.Igual, new TValue(pAsiento));
                smt.OrdenBy(new TField("A", "Linea"), TipoOrden.Ascendente);
            });
        }

        /// <summary>Copies the lines of the entry Cols.Asiento under the entry pAsientoNuevo.</summary>
        public bool GuardarDuplicado(int pAsientoNuevo)
        {
            if (!AsientoDetalle_Listar(Cols.Asiento))
                return MsgError == "No hay datos por mostrar";
            foreach (TRegDetalleAsiento linea in ColsList.ToList())
            {
                Cols = linea;
                Cols.Asiento = pAsientoNuevo;
                if (!Guardar())
                    return false;
            }
            return true;
        }

        /// <summary>
        /// One row per staged entry (CB_EncabezadoAsientoMayoriza) whose debits and credits differ,
        /// with the entry number in pNumero; true when there is any.
        /// </summary>
        public bool AsientoCuadrado()
        {
            Consultar("AsientoCuadrado", smt =>
            {
                TJoin mayoriza = new TJoin(TTipoJoin.Inner, "CB_EncabezadoAsientoMayoriza", "M");
                mayoriza.Where(new TField("M", "Id"), OperadoresFiltros.Igual, new TField("A", "Asiento"));
                smt.From(mayoriza);
            });
            var encabezado = new TEncabezadoAsiento(_Transaccion.Conexion);
            ColsList = ColsList.GroupBy(x => x.Asiento)
                               .Where(g => g.Sum(x => x.Debe) != g.Sum(x => x.Haber))
                               .Select(g => g.First()).ToList();
            foreach (TRegDetalleAsiento fila in ColsList)
            {
                fila.pNumero = encabezado.ObtenerAsiento(new ParamFilter { Empresa = 0, Id = fila.Asiento }) ? encabezado.Cols.Numero.ToString() : fila.Asiento.ToString();
            }
            return ColsList.Count > 0;
        }
    }
}

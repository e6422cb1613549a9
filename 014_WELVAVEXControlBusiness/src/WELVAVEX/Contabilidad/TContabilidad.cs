using System;
using System.Collections.Generic;
using System.Linq;
using WELVAVEX.AccesoTablas;
using WELVAVEX.Generales;

namespace WELVAVEX.Contabilidad
{
    /// <summary>
    /// The ledger's processes over TRegContabilidad (no table of its own: CB_Contabilidad is
    /// never read or written): entry counters kept in CB_Contadores, and posting of the staged
    /// entries to the monthly balances of the catalogue.
    /// </summary>
    public partial class TContabilidad : TTablaRegistros<TRegContabilidad>
    {
        public TContabilidad(Acceso_Generico pConexion) : base(pConexion, "CB_Contabilidad", "Empresa") { }

        /// <summary>
        /// Advances the counter Cols.Nombre of Cols.Empresa for the period starting Cols.Inicio
        /// (a new counter starts at 1) and answers it in Numero; MsgError on failure.
        /// </summary>
        public TRegContabilidad ObtenerSiguienteContadorAsiento()
        {
            TRegContabilidad reg = new TRegContabilidad { Empresa = Cols.Empresa, Nombre = Cols.Nombre, Inicio = Cols.Inicio };
            var contadores = new TContadores(_Transaccion.Conexion);
            contadores.Cols.Empresa = Cols.Empresa;
            contadores.Cols.InicioPeriodo = Cols.Inicio;
            contadores.Cols.Nombre = Cols.Nombre;
            bool existe = contadores.ListKey();
            if (!existe && contadores.MsgError != "No hay datos por mostrar")
            {
                reg.MsgError = contadores.MsgError;
                return reg;
            }
            if (!existe)
            {
                contadores.Cols = new TRegContadores { Empresa = Cols.Empresa, InicioPeriodo = Cols.Inicio, Nombre = Cols.Nombre };
            }
            contadores.Cols.value = contadores.Cols.value + 1;
            contadores.Cols.Fecha_Actualizacion = DateTime.Now;
            if (!(existe ? contadores.Modificar() : contadores.Guardar()))
            {
                reg.MsgError = contadores.MsgError;
                return reg;
            }
            reg.Numero = contadores.Cols.value;
            return reg;
        }

        /// <summary>
        /// Adds (Cols.Aplica) or takes back the lines of the staged entries of Cols.Empresa to the
        /// balance of each account for the month of the entry: debit minus credit.
        /// </summary>
        public bool AplicarAsientoMasivo()
        {
            var mayoriza = new TEncabezadoAsientoMayoriza(_Transaccion.Conexion);
            var encabezado = new TEncabezadoAsiento(_Transaccion.Conexion);
            var detalle = new TDetalleAsiento(_Transaccion.Conexion);
            var catalogo = new TCatalogo(_Transaccion.Conexion);
            mayoriza.Listar(new ParamFilter());
            var montos = new Dictionary<Tuple<int, int>, decimal>();
            foreach (TRegEncabezadoAsientoMayoriza staged in mayoriza.ColsList)
            {
                if (!encabezado.ObtenerAsiento(new ParamFilter { Empresa = Cols.Empresa, Id = staged.Id }))
                    continue;
                detalle.AsientoDetalle_Listar(staged.Id);
                foreach (TRegDetalleAsiento linea in detalle.ColsList)
                {
                    var llave = Tuple.Create(linea.Cuenta, encabezado.Cols.Fecha.Month);
                    decimal monto;
                    montos.TryGetValue(llave, out monto);
                    montos[llave] = monto + (linea.Debe - linea.Haber) * (Cols.Aplica ? 1 : -1);
                }
            }
            foreach (var monto in montos)
            {
                catalogo.Cols = new TRegCatalogo { Empresa = Cols.Empresa, ID = monto.Key.Item1 };
                if (!catalogo.ListKey())
                    return Fallo("La cuenta " + monto.Key.Item1 + " no existe en el catálogo", "AplicarAsientoMasivo");
                catalogo.Cols.Usuario_Modifica = Cols.Usuario;
                if (!catalogo.ModificarMontoCuenta(monto.Key.Item2, monto.Value))
                    return Fallo(catalogo.MsgError, "AplicarAsientoMasivo");
            }
            return true;
        }
    }
}

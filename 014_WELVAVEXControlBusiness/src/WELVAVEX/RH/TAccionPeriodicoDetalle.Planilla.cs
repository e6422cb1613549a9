/*
 * Two payroll-side operations on action detail lines. ListarDias filters through the shared
 * Consultar helper using values the caller puts in Cols. EliminarAccionPDetaLigue first looks in
 * the header table for a header of the given type, and deletes lines in the given state only when
 * that header exists. Both run on the connection of _Transaccion.
 */
using System;
using WELVAVEX.AccesoTablas;

namespace WELVAVEX.RH
{
    /// <summary>The detail queries the payroll façade (TPlanillaNORTEDOR) uses.</summary>
    public partial class TAccionPeriodicoDetalle
    {
        /// <summary>The lines of the action (Cols.Empresa, Empleado, Numero) in state Cols.Estado, with their days.</summary>
        public bool ListarDias()
        {
            // The filters are added on alias A, and all four values come from Cols, so Empresa,
            // Empleado, Numero and Estado must be set before the call.
            return Consultar("ListarDias", smt =>
            {
                smt.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));
                smt.Where(new TField("A", "Empleado"), OperadoresFiltros.Igual, new TValue(Cols.Empleado));
                smt.Where(new TField("A", "Numero"), OperadoresFiltros.Igual, new TValue(Cols.Numero));
                smt.Where(new TField("A", "Estado"), OperadoresFiltros.Igual, new TValue(Cols.Estado));
            });
        }

        /// <summary>
        /// Deletes the lines in state pEstado of the action pNumero when its header is of type
        /// pTipo; an action of another type keeps its lines.
        /// </summary>
        public bool EliminarAccionPDetaLigue(int pEmpresa, int pEmpleado, int pNumero, string pEstado, string pTipo)
        {
            try
            {
                // The header query only tests existence. Numero is selected just to give the query
                // a column.
                TQuery encabezado = new TQuery(_Transaccion.Conexion);
                encabezado.Selected(new TField("A", "Numero"));
                encabezado.From(new TFrom("RH_AccionPeriodicoEncabezado", "A", true));
                encabezado.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(pEmpresa));
                encabezado.Where(new TField("A", "Empleado"), OperadoresFiltros.Igual, new TValue(pEmpleado));
                encabezado.Where(new TField("A", "Numero"), OperadoresFiltros.Igual, new TValue(pNumero));
                encabezado.Where(new TField("A", "Tipo"), OperadoresFiltros.Igual, new TValue(pTipo));
                // If the open fails, the method returns what Fallo returns and no delete runs.
                if (!encabezado.Open())
                    return Fallo(encabezado.MSG_Error, "EliminarAccionPDetaLigue");
                // No matching header, from another type or no header at all, is not an error: the
                // result is true and nothing is deleted.
                if (encabezado.Data.Rows.Count == 0)
                    return true;
                // The delete uses unaliased columns of _Tabla. Lines whose Estado differs from
                // pEstado stay.
                TDelete smt = new TDelete(_Transaccion.Conexion);
                smt.Table = _Tabla;
                smt.Where(new TField("Empresa"), OperadoresFiltros.Igual, new TValue(pEmpresa));
                smt.Where(new TField("Empleado"), OperadoresFiltros.Igual, new TValue(pEmpleado));
                smt.Where(new TField("Numero"), OperadoresFiltros.Igual, new TValue(pNumero));
                smt.Where(new TField("Estado"), OperadoresFiltros.Igual, new TValue(pEstado));
                // When Execute returns true, || short-circuits and Fallo is not called.
                return smt.Execute() || Fallo(smt.MSG_Error, "EliminarAccionPDetaLigue");
            }
            catch (Exception ex)
            {
                // An exception takes the same Fallo path as a failed query.
                return Fallo(ex.Message, "EliminarAccionPDetaLigue");
            }
        }
    }
}

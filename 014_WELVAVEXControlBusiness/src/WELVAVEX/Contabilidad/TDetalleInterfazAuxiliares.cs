/*
 * Imports the lines of a payroll entry as the lines of an interface entry. GuardarMasivo reads the
 * matching Pl_AsientoDeta rows with a TQuery on the transaction's connection. It maps each DataRow
 * to a new Cols record under pParam.Empresa and pParam.Id, then saves the records one by one with
 * Guardar.
 */
using System;
using System.Data;
using WELVAVEX.AccesoTablas;
using WELVAVEX.Generales;

namespace WELVAVEX.Contabilidad
{
    /// <summary>Rows of CB_DetalleInterfazAuxiliares, one TRegDetalleInterfazAuxiliares each: the lines of an interface entry.</summary>
    public partial class TDetalleInterfazAuxiliares : TTablaRegistros<TRegDetalleInterfazAuxiliares>
    {
        /// <summary>
        /// The key is company, ID and Linea, so each line's payroll Linea must be unique within the
        /// entry it is copied into.
        /// </summary>
        public TDetalleInterfazAuxiliares(Acceso_Generico pConexion) : base(pConexion, "CB_DetalleInterfazAuxiliares", "Empresa", "ID", "Linea") { }

        /// <summary>
        /// Copies the lines of the payroll entry (Pl_AsientoDeta of pParam.Empresa, TipoPlanilla,
        /// NumNomina, Mes and Anno) as the lines of the interface entry pParam.Id.
        /// </summary>
        public bool GuardarMasivo(ParamFilter pParam)
        {
            try
            {
                TQuery smt = new TQuery(_Transaccion.Conexion);
                // These seven columns are the only ones selected, and their names must match the
                // ones read from each DataRow below.
                foreach (string campo in new[] { "Linea", "CtaContable", "Monto", "Descripcion", "Credito", "Documento", "Centro_Costo" })
                    smt.Selected(new TField("A", campo));
                smt.From(new TFrom("Pl_AsientoDeta", "A", true));
                smt.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(pParam.Empresa));
                smt.Where(new TField("A", "TipoPlanilla"), OperadoresFiltros.Igual, new TValue(pParam.TipoPlanilla));
                smt.Where(new TField("A", "NumNomina"), OperadoresFiltros.Igual, new TValue(pParam.NumNomina));
                smt.Where(new TField("A", "Mes"), OperadoresFiltros.Igual, new TValue(pParam.Mes));
                smt.Where(new TField("A", "Ano"), OperadoresFiltros.Igual, new TValue(pParam.Anno));
                // A failed open is reported through Fallo before any line is saved.
                if (!smt.Open())
                    return Fallo(smt.MSG_Error, "GuardarMasivo");
                foreach (DataRow fila in smt.Data.Rows)
                {
                    // The Convert calls on the numeric and boolean columns throw on a DBNull
                    // value, while Convert.ToString gives an empty string; a throw lands in the
                    // catch.
                    Cols = new TRegDetalleInterfazAuxiliares
                    {
                        Empresa = pParam.Empresa,
                        ID = (int)pParam.Id,
                        Linea = Convert.ToInt32(fila["Linea"]),
                        Cuenta = Convert.ToInt32(fila["CtaContable"]),
                        Monto = Convert.ToDecimal(fila["Monto"]),
                        Descripcion = Convert.ToString(fila["Descripcion"]),
                        Credito = Convert.ToBoolean(fila["Credito"]),
                        documento = Convert.ToString(fila["Documento"]),
                        Centro_Costo = Convert.ToInt32(fila["Centro_Costo"]),
                        fecha = DateTime.Now
                    };
                    // The first failed save stops the copy; lines saved before it are not removed
                    // here.
                    if (!Guardar())
                        return false;
                }
                return true;
            }
            catch (Exception ex)
            {
                // Any exception, including a failed conversion, is reported through Fallo.
                return Fallo(ex.Message, "GuardarMasivo");
            }
        }
    }
}

/*
 * Reads branches from the Sucursal table into TRegSucursal records by hand, without the shared row
 * engine, because the record's property names differ from the column names. Both lookups go
 * through one query method. It selects a fixed column list and filters by company and branch when
 * those are positive. It then maps each row with null-to-default rules and leaves the first row in
 * Cols. The class only reads: it has no insert, update or delete.
 */
using System;
using System.Collections.Generic;
using System.Data;
using WELVAVEX.AccesoTablas;
using WELVAVEX.Mensajes;

namespace WELVAVEX.Operacion
{
    /// <summary>
    /// Rows of Sucursal, one TRegSucursal each. The record names the columns without their Suc_
    /// prefix (Nombre for Suc_Nombre), so each column is read under its own name here.
    /// </summary>
    public class TSucursal : TManagerTable
    {
        public TRegSucursal Cols { get; set; }
        public List<TRegSucursal> ColsList { get; set; }

        public TSucursal(Acceso_Generico pConexion) : base(pConexion)
        {
            Cols = new TRegSucursal();
            ColsList = new List<TRegSucursal>();
            MsgError = "";
        }

        /// <summary>Loads into Cols the branch of Cols.Emp_Id and Cols.Suc_Id; false when there is none.</summary>
        public override bool ListKey()
        {
            // A Cols.Suc_Id of 0 drops the branch filter, so the first branch of the company is
            // loaded; when both are 0, the first branch of the whole table is loaded.
            return Consultar("ListKey", Cols.Emp_Id, Cols.Suc_Id) && ColsList.Count > 0;
        }

        /// <summary>Lists into ColsList the branches of pParam.Empresa (and pParam.Sucursal when set).</summary>
        public bool Listar(ParamFilter pParam)
        {
            // An Empresa of 0 lists the branches of every company; "when set" means a Sucursal
            // above zero.
            return Consultar("Listar", pParam.Empresa, pParam.Sucursal);
        }

        bool Consultar(string pOrigen, int pEmp_Id, int pSuc_Id)
        {
            try
            {
                TQuery smt = new TQuery(_Transaccion.Conexion);
                foreach (string campo in new[] { "Emp_Id", "Suc_Id", "Suc_Nombre", "Cadena_Id", "Nivel1_Id", "Nivel2_Id", "Nivel3_Id", "Zona_Id", "TipoSucursal_Id", "Suc_Activo", "Suc_Cedi" })
                    smt.Selected(new TField("A", campo));
                smt.From(new TFrom("Sucursal", "A", true));
                // A zero or negative id skips its filter rather than matching id 0.
                if (pEmp_Id > 0) smt.Where(new TField("A", "Emp_Id"), OperadoresFiltros.Igual, new TValue(pEmp_Id));
                if (pSuc_Id > 0) smt.Where(new TField("A", "Suc_Id"), OperadoresFiltros.Igual, new TValue(pSuc_Id));
                // The list is cleared before the query, so a failed or empty lookup leaves no
                // stale rows, while Cols keeps its previous record.
                ColsList = new List<TRegSucursal>();
                if (!smt.Open())
                {
                    Metodos.Save_Msg(this, smt.MSG_Error, pOrigen);
                    MsgError = smt.MSG_Error;
                    return false;
                }
                foreach (DataRow fila in smt.Data.Rows)
                {
                    TRegSucursal reg = new TRegSucursal();
                    reg.Initialize();
                    // Emp_Id and Suc_Id are read without a null check; a NULL there throws, and
                    // the catch below returns false.
                    reg.Emp_Id = Convert.ToInt32(fila["Emp_Id"]);
                    reg.Suc_Id = Convert.ToInt32(fila["Suc_Id"]);
                    // Nullable columns fall back to defaults: empty text here, 0 for the numeric
                    // ids below and false for the two flags.
                    reg.Nombre = fila["Suc_Nombre"] == DBNull.Value ? "" : fila["Suc_Nombre"].ToString();
                    reg.Cadena_Id = fila["Cadena_Id"] == DBNull.Value ? 0 : Convert.ToInt32(fila["Cadena_Id"]);
                    reg.Nivel1_Id = fila["Nivel1_Id"] == DBNull.Value ? 0 : Convert.ToInt32(fila["Nivel1_Id"]);
                    reg.Nivel2_Id = fila["Nivel2_Id"] == DBNull.Value ? 0 : Convert.ToInt32(fila["Nivel2_Id"]);
                    reg.Nivel3_Id = fila["Nivel3_Id"] == DBNull.Value ? 0 : Convert.ToInt32(fila["Nivel3_Id"]);
                    reg.Zona_Id = fila["Zona_Id"] == DBNull.Value ? 0 : Convert.ToInt32(fila["Zona_Id"]);
                    // TipoSucursal_Id lands in Tipo_Sucursal, another column whose record name
                    // differs.
                    reg.Tipo_Sucursal = fila["TipoSucursal_Id"] == DBNull.Value ? 0 : Convert.ToInt32(fila["TipoSucursal_Id"]);
                    reg.Activo = fila["Suc_Activo"] != DBNull.Value && Convert.ToBoolean(fila["Suc_Activo"]);
                    reg.Cedi = fila["Suc_Cedi"] != DBNull.Value && Convert.ToBoolean(fila["Suc_Cedi"]);
                    reg.MsgError = "";
                    ColsList.Add(reg);
                }
                if (ColsList.Count == 0)
                {
                    MsgError = "No hay datos por mostrar";
                    return false;
                }
                Cols = ColsList[0];
                return true;
            }
            catch (Exception ex)
            {
                Metodos.Save_Msg(this, ex.Message, pOrigen);
                MsgError = ex.Message;
                return false;
            }
        }
    }
}

/*
 * Reads and writes department rows of the PL_Departamentos table, each keyed by the triple
 * Empresa, Area and Id. The Cols property carries the key and values into Guardar, Modificar,
 * Eliminar and ListKey, and also receives rows read back by ListKey and Listar. Guardar first
 * calls Next_Identity, which takes the new Id from the PL_ConsecutivoWeb stored procedure for the
 * company. Listar fills ColsList, and Lista_Web turns that list into TREG_DepartamentoActivo
 * items. Every public method catches its own exceptions and reports failure through its return
 * value (false, or -1 for Next_Identity) and MsgError.
 */
using System.Collections.Generic;
using WELVAVEX.Comunicaciones;
using WELVAVEX.AccesoTablas;
using WELVAVEX.Mensajes;
using System;
using System.Data;

namespace WELVAVEX.Planillas
{
    
    /// <summary>
    /// All statements run on the connection of the inherited _Transaccion, and query results are
    /// kept in the inherited _Data DataSet.
    /// </summary>
    public class TDepartamentos : TManagerTable
    {
        /// <summary>
        /// Input and output at once: callers set the key fields before a call, and ListKey, Listar
        /// and the row loaders replace this object.
        /// </summary>
        public TRegDepartamentos Cols { get; set; }
        /// <summary>
        /// Holds one new TRegDepartamentos per row of the last successful Listar.
        /// </summary>
        public List<TRegDepartamentos> ColsList { get; set; }

        /// <summary>
        /// Starts with an empty record, an empty list and a cleared MsgError.
        /// </summary>
        public TDepartamentos(Acceso_Generico pConexion) : base(pConexion)
        {
            Cols = new TRegDepartamentos();
            ColsList = new List<TRegDepartamentos>();
            MsgError = "";
        }

        /// <summary>
        /// Updates the row whose Empresa, Area and Id equal those in Cols; the key columns
        /// themselves are never changed.
        /// </summary>
        public bool Modificar()
        {
            try
            {
                bool result = true;
                TUpdate smt = new TUpdate(_Transaccion.Conexion);
                smt.Table = "PL_Departamentos";
                // Descripcion is the only business column written; the other two columns record
                // who changed the row and when.
                smt.SetValue("Descripcion", new TValue(this.Cols.Descripcion));

                smt.SetValue("Usuario_Modifica", new TValue(this.Cols.Usuario_Modifica));
                // The timestamp is a TGetDate rather than a value taken from Cols, so
                // Cols.Usuario_Fecha_Actualiza is ignored here and in Guardar.
                smt.SetValue("Usuario_Fecha_Actualiza", new TGetDate());

                smt.Where(new TField("Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));
                smt.Where(new TField("Area"), OperadoresFiltros.Igual, new TValue(Cols.Area));
                smt.Where(new TField("Id"), OperadoresFiltros.Igual, new TValue(Cols.Id));

                // A failed execute is both logged through Metodos.Save_Msg and copied to MsgError,
                // the same pattern every method here uses.
                if (!smt.Execute())
                {
                    Metodos.Save_Msg(this, smt.MSG_Error, "Modificar");
                    this.MsgError = smt.MSG_Error;
                    result = false;
                }

                return result;
            }
            catch (Exception ex)
            {
                Metodos.Save_Msg(this, ex.Message, "Modificar");
                this.MsgError = ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Deletes by the same three-column key as Modificar, so Cols.Empresa, Cols.Area and
        /// Cols.Id must be set first.
        /// </summary>
        public bool Eliminar()
        {
            try
            {
                bool result = true;
                TDelete smt = new TDelete(_Transaccion.Conexion);

                smt.Table = "PL_Departamentos";
                smt.Where(new TField("Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));
                smt.Where(new TField("Area"), OperadoresFiltros.Igual, new TValue(Cols.Area));
                smt.Where(new TField("Id"), OperadoresFiltros.Igual, new TValue(Cols.Id));

                if (!smt.Execute())
                {
                    Metodos.Save_Msg(this, smt.MSG_Error, "Eliminar");
                    this.MsgError = smt.MSG_Error;
                    result = false;
                }

                return result;
            }
            catch (Exception ex)
            {
                Metodos.Save_Msg(this, ex.Message, "Eliminar");
                this.MsgError = ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Looks up one row by the full key in Cols and, on success, replaces Cols with that row.
        /// </summary>
        public bool ListKey()
        {
            try
            {
                TRegDepartamentos Col = new TRegDepartamentos();

                TQuery smt = new TQuery(_Transaccion.Conexion);
                smt.Selected(new TField("A", "Empresa"));
                smt.Selected(new TField("A", "Area"));
                smt.Selected(new TField("A", "Id"));
                smt.Selected(new TField("A", "Descripcion"));

                smt.Selected(new TField("A", "Usuario_Modifica"));
                smt.Selected(new TField("A", "Usuario_Fecha_Actualiza"));

                smt.From(new TFrom("PL_Departamentos", "A", true));
                smt.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(this.Cols.Empresa));
                smt.Where(new TField("A", "Area"), OperadoresFiltros.Igual, new TValue(this.Cols.Area));
                smt.Where(new TField("A", "Id"), OperadoresFiltros.Igual, new TValue(this.Cols.Id));

                if (smt.Open())
                {
                    // A successful query that returns no rows is treated as a failure, and "No se
                    // encontró el registro" is logged.
                    if (smt.RowCount > 0)
                    {
                        this._Eof = false;
                        this.Clear();
                        this._Data.Tables.Add(smt.Data);
                        // Record_Load reads the first table of _Data.
                        this.Record_Load();

                        return true;
                    }
                    else
                    {
                        Metodos.Save_Msg(this, "No se encontró el registro", "ListKey");
                        this.MsgError = smt.MSG_Error;
                        return false;
                    }
                }
                else
                {
                    Metodos.Save_Msg(this, smt.MSG_Error, "ListKey");
                    this.MsgError = smt.MSG_Error;
                    return false;
                }
            }
            catch (Exception ex)
            {
                Metodos.Save_Msg(this, ex.Message, "ListKey");
                this.MsgError = ex.Message;
                return false;
            }
        }
        
        /// <summary>
        /// Inserts Cols as a new row; the caller supplies Empresa, Area, Descripcion and
        /// Usuario_Modifica, and the Id is generated.
        /// </summary>
        public bool Guardar()
        {
            try
            {
                bool result = true;
                TInsert smt = new TInsert(_Transaccion.Conexion);

                // Any Id already in Cols is overwritten by the next number for Cols.Empresa.
                Cols.Id = Next_Identity();
                // Next_Identity has already put the reason in MsgError; here it is logged again
                // under "Guardar".
                if (Cols.Id == -1)
                {
                    Metodos.Save_Msg(this, this.MsgError, "Guardar");
                    return false;
                }
                smt.Table = "PL_Departamentos";

                smt.Into("Empresa", new TValue(this.Cols.Empresa));
                smt.Into("Area", new TValue(this.Cols.Area));
                smt.Into("Id", new TValue(this.Cols.Id));
                smt.Into("Descripcion", new TValue(this.Cols.Descripcion));

                smt.Into("Usuario_Modifica", new TValue(this.Cols.Usuario_Modifica));
                smt.Into("Usuario_Fecha_Actualiza", new TGetDate());
                if (!smt.Execute())
                {
                    Metodos.Save_Msg(this, smt.MSG_Error, "Guardar");
                    this.MsgError = smt.MSG_Error;
                    result = false;
                }

                return result;
            }
            catch (Exception ex)
            {
                Metodos.Save_Msg(this, ex.Message, "Guardar");
                this.MsgError = ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Lists departments that match pParam, ordered by Descripcion.
        /// </summary>
        public bool Listar(ParamFilter pParam)
        {
            try
            {
                List<TRegDepartamentos> ListCols = new List<TRegDepartamentos>();

                TQuery smt = new TQuery(_Transaccion.Conexion);
                smt.Selected(new TField("A", "Empresa"));
                smt.Selected(new TField("A", "Area"));
                smt.Selected(new TField("A", "Id"));
                smt.Selected(new TField("A", "Descripcion"));

                smt.Selected(new TField("A", "Usuario_Modifica"));
                smt.Selected(new TField("A", "Usuario_Fecha_Actualiza"));

                smt.From(new TFrom("PL_Departamentos", "A", true));

                // A filter is added only for a positive number or a non-empty text, so a
                // ParamFilter with Empresa 1 and everything else zero or empty yields all
                // departments of company 1, and an all-zero one lists the whole table.
                if (pParam.Empresa > 0)
                    smt.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(pParam.Empresa));

                if (pParam.Area > 0)
                    smt.Where(new TField("A", "Area"), OperadoresFiltros.Igual, new TValue(pParam.Area));

                if (pParam.Id > 0)
                    smt.Where(new TField("A", "Id"), OperadoresFiltros.Igual, new TValue(pParam.Id));

                // Descripcion is matched with equality, not as a pattern.
                if (pParam.Descripcion != null && pParam.Descripcion != "")
                    smt.Where(new TField("A", "Descripcion"), OperadoresFiltros.Igual, new TValue(pParam.Descripcion));

                smt.OrdenBy("A", "Descripcion");

                if (smt.Open())
                {
                    if (smt.RowCount > 0)
                    {
                        // ColsList is reset here, so it holds only the rows from this call.
                        this._Eof = false;
                        this.Clear();
                        this._Data.Tables.Add(smt.Data);
                        this.ColsList.Clear();
                        this.Record_Load_List();

                        return true;
                    }
                    else
                    {
                        // No rows means false without a log entry, and ColsList is left as it was.
                        this.MsgError = "No hay datos por mostrar";
                        return false;
                    }
                }
                else
                {
                    Metodos.Save_Msg(this, smt.MSG_Error, "Listar");
                    this.MsgError = smt.MSG_Error;
                    return false;
                }
            }
            catch (Exception ex)
            {
                Metodos.Save_Msg(this, ex.Message, "Listar");
                this.MsgError = ex.Message;
                return false;
            }
        }

        /// <summary>
        /// The departments of area Cols.Area of company Cols.Empresa as the fixed-assets pages
        /// (part 014) show them; empty when there are none.
        /// </summary>
        public List<TREG_DepartamentoActivo> Lista_Web()
        {
            List<TREG_DepartamentoActivo> lista = new List<TREG_DepartamentoActivo>();
            ParamFilter param = new ParamFilter();
            param.Empresa = Cols.Empresa;
            param.Area = Cols.Area;
            // Only Empresa and Area are copied into the filter.
            if (Listar(param))
            {
                // The audit columns are dropped; only the four key and description fields reach
                // the web item.
                foreach (TRegDepartamentos item in ColsList)
                    lista.Add(new TREG_DepartamentoActivo { Empresa = item.Empresa, Area = item.Area, Id = item.Id, Descripcion = item.Descripcion });
            }
            return lista;
        }

        /// <summary>
        /// Walks every row of the first table of _Data; because Record_Col sets Cols, Cols ends up
        /// holding the last row.
        /// </summary>
        private void Record_Load_List()
        {
            foreach (DataRow item in this._Data.Tables[0].Rows)
            {
                TRegDepartamentos col = new TRegDepartamentos();

                col = this.Record_Col(item);
                this.ColsList.Add(col);
            }
        }

        /// <summary>
        /// Loads only the first row, which ListKey has checked exists.
        /// </summary>
        private void Record_Load()
        {
            this.Cols = new TRegDepartamentos();

            this.Cols = this.Record_Col(this._Data.Tables[0].Rows[0]);
        }

        /// <summary>
        /// Builds a fresh TRegDepartamentos from pItem, stores it in Cols and returns that same
        /// object, so each call gives a distinct object.
        /// </summary>
        private TRegDepartamentos Record_Col(DataRow pItem)
        {
            this.Cols = new TRegDepartamentos();

            // Field<int> and Field<DateTime> throw on DBNull, so Empresa, Area, Id and
            // Usuario_Fecha_Actualiza must be non-null; the string columns come back as null
            // instead.
            this.Cols.Empresa = pItem.Field<int>("Empresa");
            this.Cols.Area = pItem.Field<int>("Area");
            this.Cols.Id = pItem.Field<int>("Id");
            this.Cols.Descripcion = pItem.Field<string>("Descripcion");
            this.Cols.Usuario_Modifica = pItem.Field<string>("Usuario_Modifica");
            this.Cols.Usuario_Fecha_Actualiza = pItem.Field<DateTime>("Usuario_Fecha_Actualiza");

            return Cols;
        }

        //INFO: Es con Empresa.. XQ Una empresa puede tener varias areas
        public int Next_Identity()
        {
            try
            {
                // -1 is the failure value, which Guardar checks for.
                int result = -1;

                TStoreProcedure smt = new TStoreProcedure(this._Transaccion.Conexion);
                smt.ResultData = true;
                smt.SpName = "PL_ConsecutivoWeb";
                // The procedure gets the company and the fixed text "Deptos", so numbering is per
                // company and not per area.
                smt.Param(new TValue(Cols.Empresa), TTipoParamSP.Input);
                smt.Param(new TValue("Deptos"), TTipoParamSP.Input);

                if (smt.Execute())
                {
                    smt.Data.TableName = "Consecutivo";
                    // Any earlier "Consecutivo" table is removed first, because adding a second
                    // table with the same name to the DataSet would throw.
                    if (this._Data.Tables.Contains("Consecutivo"))
                        this._Data.Tables.Remove("Consecutivo");
                    this._Data.Tables.Add(smt.Data);
                    // The new Id is the first column of the first row; an empty result throws here
                    // and ends in the catch, which returns -1.
                    result = smt.Data.Rows[0].Field<int>(0);
                }
                else
                {
                    // This path sets MsgError without logging; Guardar does the logging.
                    this.MsgError = smt.MSG_Error;
                    result = -1;
                }

                return result;
            }
            catch (Exception ex)
            {
                Metodos.Save_Msg(this, ex.Message, "Next_Identity");
                this.MsgError = ex.Message;
                return -1;
            }
        }
    }
}

/*
 * Reads and writes rows of the RM_Control_Entradas_Encabezado table, where each row is identified
 * by ID, Empresa, Sucursal and Empleado together. Callers put the key and the values into Cols,
 * then call Guardar, Modificar, ModificarAplicar or Eliminar, each of which builds one statement
 * on this._Transaccion.Conexion and runs it. ListKey loads one row back into Cols, while Listar
 * and ListarEmpleado fill ColsList from an optionally filtered query, and the latter adds employee
 * name, payroll type and hourly pay. Every row read goes through Record_Col, which maps the
 * columns and takes branch names from ListaSuc. Failures return false or -1 with the reason in
 * MsgError, and most are also logged through Save_Msg.
 */
using WELVAVEX.AccesoTablas;
using WELVAVEX.Mensajes;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;

namespace WELVAVEX.Planillas
{
    /// <summary>
    /// Keeps the current record, the list result and the branch lookup as public state shared by
    /// all calls on one instance, so a later call can replace what an earlier one loaded.
    /// </summary>
    public class TControlEntradasEncabezado : TManagerTable
    {
        /// <summary>
        /// Works in both directions: callers set key and column values here before a write, and
        /// ListKey and the list methods replace it with a freshly built record. After a list load
        /// it refers to the same object as the last entry of ColsList, because Record_Col assigns
        /// this property.
        /// </summary>
        public TRegControlEntradasEncabezado Cols { get; set; }
        /// <summary>
        /// Holds the result of Listar and ListarEmpleado, one record per returned row in query
        /// order; either call empties it first, so a failed or empty query leaves it empty.
        /// </summary>
        public List<TRegControlEntradasEncabezado> ColsList { get; set; }
        /// <summary>
        /// Only NombreSucursal reads this branch lookup; it starts empty, and while it is empty
        /// every record read gets SucNombre Indefinido, so callers fill it before listing.
        /// </summary>
        public List<TRegSucursal> ListaSuc { get; set; }
        /// <summary>
        /// Collections start empty and MsgError starts blank, so a caller that reads them before
        /// any query gets no data rather than null.
        /// </summary>
        public TControlEntradasEncabezado(Acceso_Generico pConexion) : base(pConexion)
        {
            Cols = new TRegControlEntradasEncabezado();
            ColsList = new List<TRegControlEntradasEncabezado>();
            this.MsgError = "";
            ListaSuc = new List<TRegSucursal>();
        }

        /// <summary>
        /// Writes every non-key column from Cols onto the row that matches all four key values,
        /// including the creation fields and both sets of application fields. Cols must therefore
        /// hold the complete current record, for example one loaded by ListKey, or those columns
        /// are overwritten with whatever Cols holds. The key columns themselves are never changed.
        /// </summary>
        public bool Modificar()
        {
            try
            {
                bool valida = true;

                TUpdate update = new TUpdate(this._Transaccion.Conexion);
                update.Table = "RM_Control_Entradas_Encabezado";
                update.SetValue("HorasExtra", new TValue(Cols.HorasExtra));
                update.SetValue("HorasNoLab", new TValue(Cols.HorasNoLab));
                update.SetValue("HorasDobles", new TValue(Cols.HorasDobles));
                update.SetValue("Ajuste", new TValue(Cols.Ajuste));
                update.SetValue("Estado", new TValue(Cols.Estado));
                update.SetValue("Comentario", new TValue(Cols.Comentario));
                update.SetValue("Fecha_Crea", new TValue(Cols.Fecha_Crea));
                update.SetValue("Usuario_Crea", new TValue(Cols.Usuario_Crea));
                update.SetValue("Fecha_AplicaRM", new TValue(Cols.Fecha_AplicaRM));
                update.SetValue("NominaAplicaRM", new TValue(Cols.NominaAplicaRM));
                update.SetValue("Usuario_AplicaRM", new TValue(Cols.Usuario_AplicaRM));
                update.SetValue("Fecha_AplicaPL", new TValue(Cols.Fecha_AplicaPL));
                update.SetValue("NominaAplicaPL", new TValue(Cols.NominaAplicaPL));
                update.SetValue("Usuario_AplicaPL", new TValue(Cols.Usuario_AplicaPL));
                // The four conditions together form the key, so a Cols with a wrong branch or
                // employee matches no row.
                update.Where(new TField("ID"), OperadoresFiltros.Igual, new TValue(Cols.ID));
                update.Where(new TField("Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));
                update.Where(new TField("Sucursal"), OperadoresFiltros.Igual, new TValue(Cols.Sucursal));
                update.Where(new TField("Empleado"), OperadoresFiltros.Igual, new TValue(Cols.Empleado));

                if (!update.Execute())
                {
                    // Save_Msg gets this instance and the method name, which ties the logged text
                    // to the operation, and MsgError keeps the same text for the caller.
                    Mensajes.Metodos.Save_Msg(this, update.MSG_Error, "Modificar");
                    this.MsgError = update.MSG_Error;
                    valida = false;
                }

                return valida;
            }
            catch (Exception ex)
            {
                // Any exception in building or running the statement ends here, so the method
                // reports failure through its return value instead of throwing.
                Mensajes.Metodos.Save_Msg(this, ex.Message, "Modificar");
                this.MsgError = ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Marks a header as applied to payroll. Only Estado, the application date, the payroll
        /// number and the applying user change. The number is read from the database rather than
        /// taken from Cols, so Cols needs only the key, Estado and Usuario_AplicaPL.
        /// </summary>
        public bool ModificarAplicar()
        {
            try
            {
                // Joins header A to its employee B on company and employee, and then B to that
                // employee's payroll type C on company and payroll type, so the number applied
                // follows the type stored on the employee.
                TJoin Empleados = new TJoin(TTipoJoin.Left, "PL_Empleados", "B");
                Empleados.Where(new TField("B", "Empresa"), OperadoresFiltros.Igual, new TField("A", "Empresa"));
                Empleados.Where(new TField("B", "Empleado"), OperadoresFiltros.Igual, new TField("A", "Empleado"));

                TJoin TipoPL = new TJoin(TTipoJoin.Left, "PL_TipoPlanilla", "C");
                TipoPL.Where(new TField("C", "Empresa"), OperadoresFiltros.Igual, new TField("B", "Empresa"));
                TipoPL.Where(new TField("C", "TipoPlanilla"), OperadoresFiltros.Igual, new TField("B", "TipoPlanilla"));


                bool valida = true;

                TUpdate update = new TUpdate(this._Transaccion.Conexion);
                update.Table = "RM_Control_Entradas_Encabezado";
                update.SetValue("Estado", new TValue(Cols.Estado));
                // The date comes from TGetDate instead of Cols.Fecha_AplicaPL, so any value set
                // there is ignored by this method.
                update.SetValue("Fecha_AplicaPL", new TGetDate());
                // Copies C.NumNomina into the header. Both joins are Left, so a header whose
                // employee or payroll type is missing still matches the key and gets a null
                // number, which Record_Col later reads as 0.
                update.SetValue("NominaAplicaPL", new TField("C", "NumNomina"));
                update.SetValue("Usuario_AplicaPL", new TValue(Cols.Usuario_AplicaPL));

                // The target table is aliased A in the FROM list so that the key conditions and
                // the join conditions refer to the same row.
                update.From(new TFrom("RM_Control_Entradas_Encabezado", "A", true));
                update.From(Empleados);
                update.From(TipoPL);
                update.Where(new TField("A", "ID"), OperadoresFiltros.Igual, new TValue(Cols.ID));
                update.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));
                update.Where(new TField("A", "Sucursal"), OperadoresFiltros.Igual, new TValue(Cols.Sucursal));
                update.Where(new TField("A", "Empleado"), OperadoresFiltros.Igual, new TValue(Cols.Empleado));

                if (!update.Execute())
                {
                    Mensajes.Metodos.Save_Msg(this, update.MSG_Error, "ModificarAplicar");
                    this.MsgError = update.MSG_Error;
                    valida = false;
                }

                return valida;
            }
            catch (Exception ex)
            {
                Mensajes.Metodos.Save_Msg(this, ex.Message, "ModificarAplicar");
                this.MsgError = ex.Message;
                return false;
            }
        }
        /// <summary>
        /// Deletes by the same four-column key as Modificar; only the key fields of Cols are read,
        /// so the other values need not be loaded.
        /// </summary>
        public bool Eliminar()
        {
            try
            {
                bool valida = true;

                TDelete delete = new TDelete(this._Transaccion.Conexion);
                delete.Table = "RM_Control_Entradas_Encabezado";
                delete.Where(new TField("ID"), OperadoresFiltros.Igual, new TValue(Cols.ID));
                delete.Where(new TField("Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));
                delete.Where(new TField("Sucursal"), OperadoresFiltros.Igual, new TValue(Cols.Sucursal));
                delete.Where(new TField("Empleado"), OperadoresFiltros.Igual, new TValue(Cols.Empleado));

                if (!delete.Execute())
                {
                    Mensajes.Metodos.Save_Msg(this, delete.MSG_Error, "Eliminar");
                    this.MsgError = delete.MSG_Error;
                    valida = false;
                }

                return valida;
            }
            catch (Exception ex)
            {
                Mensajes.Metodos.Save_Msg(this, ex.Message, "Eliminar");
                this.MsgError = ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Loads the record that matches the four key values of Cols into Cols itself. The property
        /// is then pointed at a new object, so a reference the caller kept to the old Cols still
        /// holds the old values.
        /// </summary>
        public bool ListKey()
        {
            try
            {
                TQuery query = new TQuery(this._Transaccion.Conexion);
                query.Selected(new TField("A", "ID"));
                query.Selected(new TField("A", "Empresa"));
                query.Selected(new TField("A", "Sucursal"));
                query.Selected(new TField("A", "Empleado"));
                query.Selected(new TField("A", "HorasExtra"));
                query.Selected(new TField("A", "HorasNoLab"));
                query.Selected(new TField("A", "HorasDobles"));
                query.Selected(new TField("A", "Ajuste"));
                query.Selected(new TField("A", "Estado"));
                query.Selected(new TField("A", "Comentario"));
                query.Selected(new TField("A", "Fecha_Crea"));
                query.Selected(new TField("A", "Usuario_Crea"));
                query.Selected(new TField("A", "Fecha_AplicaRM"));
                query.Selected(new TField("A", "NominaAplicaRM"));
                query.Selected(new TField("A", "Usuario_AplicaRM"));
                query.Selected(new TField("A", "Fecha_AplicaPL"));
                query.Selected(new TField("A", "NominaAplicaPL"));
                query.Selected(new TField("A", "Usuario_AplicaPL"));
                // These constant columns give the result the same column set as ListarEmpleado, so
                // Record_Col can read either result; the SucNombre value is never read, because
                // Record_Col computes it.
                query.Selected(new TValue("", "NomCompleto"));
                query.Selected(new TValue(0, "TipoPlanilla"));
                query.Selected(new TValue("", "SucNombre"));
                query.Selected(new TValue(0.0m, "SalHora"));

                query.From(new TFrom("RM_Control_Entradas_Encabezado", "A", true));
                query.Where(new TField("A", "ID"), OperadoresFiltros.Igual, new TValue(Cols.ID));
                query.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));
                query.Where(new TField("A", "Sucursal"), OperadoresFiltros.Igual, new TValue(Cols.Sucursal));
                query.Where(new TField("A", "Empleado"), OperadoresFiltros.Igual, new TValue(Cols.Empleado));



                // Open succeeding with zero rows is the not-found case. Data loads only when the
                // row count is above zero, and Record_Load then takes only the first row even if
                // more rows match.
                if (query.Open())
                {
                    if (query.RowCount > 0)
                    {
                        _Eof = false;
                        // Record_Load reads Tables[0], so the query table must end up first in
                        // _Data; Clear is called right before it is added.
                        Clear();
                        _Data.Tables.Add(query.Data);
                        Record_Load();

                        return true;
                    }

                    Mensajes.Metodos.Save_Msg(this, "No se encontró el registro", "ListKey");
                    this.MsgError = query.MSG_Error;
                    return false;
                }

                Mensajes.Metodos.Save_Msg(this, query.MSG_Error, "ListKey");
                this.MsgError = query.MSG_Error;
                return false;
            }
            catch (Exception ex)
            {
                Mensajes.Metodos.Save_Msg(this, ex.Message, "ListKey");
                this.MsgError = ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Inserts a new header from Cols with every column except ID, so the new row's ID is not
        /// taken from Cols, and Cols.ID is left unchanged after the insert.
        /// </summary>
        public bool Guardar()
        {
            try
            {
                bool valida = true;

                TInsert insert = new TInsert(this._Transaccion.Conexion);
                insert.Table = "RM_Control_Entradas_Encabezado";
                insert.Into("Empresa", new TValue(Cols.Empresa));
                insert.Into("Sucursal", new TValue(Cols.Sucursal));
                insert.Into("Empleado", new TValue(Cols.Empleado));
                insert.Into("HorasExtra", new TValue(Cols.HorasExtra));
                insert.Into("HorasNoLab", new TValue(Cols.HorasNoLab));
                insert.Into("HorasDobles", new TValue(Cols.HorasDobles));
                insert.Into("Ajuste", new TValue(Cols.Ajuste));
                insert.Into("Estado", new TValue(Cols.Estado));
                insert.Into("Comentario", new TValue(Cols.Comentario));
                insert.Into("Fecha_Crea", new TValue(Cols.Fecha_Crea));
                insert.Into("Usuario_Crea", new TValue(Cols.Usuario_Crea));
                insert.Into("Fecha_AplicaRM", new TValue(Cols.Fecha_AplicaRM));
                insert.Into("NominaAplicaRM", new TValue(Cols.NominaAplicaRM));
                insert.Into("Usuario_AplicaRM", new TValue(Cols.Usuario_AplicaRM));
                insert.Into("Fecha_AplicaPL", new TValue(Cols.Fecha_AplicaPL));
                insert.Into("NominaAplicaPL", new TValue(Cols.NominaAplicaPL));
                insert.Into("Usuario_AplicaPL", new TValue(Cols.Usuario_AplicaPL));

                if (!insert.Execute())
                {
                    Mensajes.Metodos.Save_Msg(this, insert.MSG_Error, "Guardar");
                    this.MsgError = insert.MSG_Error;
                    valida = false;
                }

                return valida;
            }
            catch (Exception ex)
            {
                Mensajes.Metodos.Save_Msg(this, ex.Message, "Guardar");
                this.MsgError = ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Each filter in pParam applies only when it is above zero, so zero or a negative value
        /// means no filter, and all four at zero returns every header. Example: Empresa 2 and
        /// Empleado 15, with Id and Sucursal 0, gives conditions on A.Empresa and A.Empleado only.
        /// </summary>
        public bool Listar(ParamFilter pParam)
        {
            try
            {
                ColsList.Clear();
                TQuery query = new TQuery(this._Transaccion.Conexion);
                query.Selected(new TField("A", "ID"));
                query.Selected(new TField("A", "Empresa"));
                query.Selected(new TField("A", "Sucursal"));
                query.Selected(new TField("A", "Empleado"));
                query.Selected(new TField("A", "HorasExtra"));
                query.Selected(new TField("A", "HorasNoLab"));
                query.Selected(new TField("A", "HorasDobles"));
                query.Selected(new TField("A", "Ajuste"));
                query.Selected(new TField("A", "Estado"));
                query.Selected(new TField("A", "Comentario"));
                query.Selected(new TField("A", "Fecha_Crea"));
                query.Selected(new TField("A", "Usuario_Crea"));
                query.Selected(new TField("A", "Fecha_AplicaRM"));
                query.Selected(new TField("A", "NominaAplicaRM"));
                query.Selected(new TField("A", "Usuario_AplicaRM"));
                query.Selected(new TField("A", "Fecha_AplicaPL"));
                query.Selected(new TField("A", "NominaAplicaPL"));
                query.Selected(new TField("A", "Usuario_AplicaPL"));
                // Same constant columns as ListKey, for the same reason: Record_Col expects
                // NomCompleto, TipoPlanilla and SalHora in every result.
                query.Selected(new TValue("", "NomCompleto"));
                query.Selected(new TValue(0, "TipoPlanilla"));
                query.Selected(new TValue("", "SucNombre"));
                query.Selected(new TValue(0.0m, "SalHora"));

                query.From(new TFrom("RM_Control_Entradas_Encabezado", "A", true));

                if (pParam.Id > 0)
                {
                    query.Where(new TField("A", "ID"), OperadoresFiltros.Igual, new TValue(pParam.Id));
                }

                if (pParam.Empresa > 0)
                {
                    query.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(pParam.Empresa));
                }

                if (pParam.Sucursal > 0)
                {
                    query.Where(new TField("A", "Sucursal"), OperadoresFiltros.Igual, new TValue(pParam.Sucursal));
                }

                if (pParam.Empleado > 0)
                {
                    query.Where(new TField("A", "Empleado"), OperadoresFiltros.Igual, new TValue(pParam.Empleado));
                }


                // An empty result sets MsgError without logging through Save_Msg, unlike a failed
                // Open, so both cases return false and differ only in the message text.
                if (query.Open())
                {
                    if (query.RowCount > 0)
                    {
                        _Eof = false;
                        Clear();
                        _Data.Tables.Add(query.Data);
                        Record_Load_List();

                        return true;
                    }
                    else
                    {
                        this.MsgError = "No hay datos por mostrar";
                        return false;
                    }
                }

                Mensajes.Metodos.Save_Msg(this, query.MSG_Error, "Listar");
                this.MsgError = query.MSG_Error;
                return false;
            }
            catch (Exception ex)
            {
                Mensajes.Metodos.Save_Msg(this, ex.Message, "Listar");
                this.MsgError = ex.Message;
                return false;
            }
        }
        /// <summary>
        /// Applies the same key filters as Listar, plus Area, Depto and TipoPlanilla from the
        /// joined employee B, and Estado when EstadoHoras is neither null nor empty. The join is
        /// Left, so headers that have no matching employee row can still be returned.
        /// </summary>
        public bool ListarEmpleado(ParamFilter pParam)
        {
            try
            {
                ColsList.Clear();
                TJoin Empleados = new TJoin(TTipoJoin.Left, "PL_Empleados", "B");
                Empleados.Where(new TField("B", "Empresa"), OperadoresFiltros.Igual, new TField("A", "Empresa"));
                Empleados.Where(new TField("B", "Empleado"), OperadoresFiltros.Igual, new TField("A", "Empleado"));

                TQuery query = new TQuery(this._Transaccion.Conexion);
                query.Selected(new TField("A", "ID"));
                query.Selected(new TField("A", "Empresa"));
                query.Selected(new TField("A", "Sucursal"));
                query.Selected(new TField("A", "Empleado"));
                query.Selected(new TField("A", "HorasExtra"));
                query.Selected(new TField("A", "HorasNoLab"));
                query.Selected(new TField("A", "HorasDobles"));
                query.Selected(new TField("A", "Ajuste"));
                query.Selected(new TField("A", "Estado"));
                query.Selected(new TField("A", "Comentario"));
                query.Selected(new TField("A", "Fecha_Crea"));
                query.Selected(new TField("A", "Usuario_Crea"));
                query.Selected(new TField("A", "Fecha_AplicaRM"));
                query.Selected(new TField("A", "NominaAplicaRM"));
                query.Selected(new TField("A", "Usuario_AplicaRM"));
                query.Selected(new TField("A", "Fecha_AplicaPL"));
                query.Selected(new TField("A", "NominaAplicaPL"));
                query.Selected(new TField("A", "Usuario_AplicaPL"));
                // Builds NomCompleto from the trimmed first surname, then the trimmed second
                // surname, then the trimmed given name, with a space passed as the separator at
                // each level.
                query.Selected(new TConcat(new TConcat(new TTrim(new TField("B", "Apellido1")), new TTrim(new TField("B", "Apellido2")), " "), new TTrim(new TField("B", "Nombre")), "NomCompleto", " "));
                // Reading TipoPlanilla and SalHora from B lets them be null for a header without
                // an employee row, and Record_Col turns that null into 0.
                query.Selected(new TField("B", "TipoPlanilla", "TipoPlanilla"));
                // SucNombre stays constant here too, because Record_Col resolves the branch name
                // from ListaSuc and not from this column.
                query.Selected(new TValue("", "SucNombre"));
                query.Selected(new TField("B", "SalHora"));

                query.From(new TFrom("RM_Control_Entradas_Encabezado", "A", true));
                query.From(Empleados);

                if (pParam.Id > 0)
                {
                    query.Where(new TField("A", "ID"), OperadoresFiltros.Igual, new TValue(pParam.Id));
                }

                if (pParam.Empresa > 0)
                {
                    query.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(pParam.Empresa));
                }

                if (pParam.Sucursal > 0)
                {
                    query.Where(new TField("A", "Sucursal"), OperadoresFiltros.Igual, new TValue(pParam.Sucursal));
                }

                if (pParam.Empleado > 0)
                {
                    query.Where(new TField("A", "Empleado"), OperadoresFiltros.Igual, new TValue(pParam.Empleado));
                }

                if (pParam.Area > 0)
                {
                    query.Where(new TField("B", "Area"), OperadoresFiltros.Igual, new TValue(pParam.Area));
                }

                if (pParam.Depto > 0)
                {
                    query.Where(new TField("B", "Depto"), OperadoresFiltros.Igual, new TValue(pParam.Depto));
                }

                if (pParam.TipoPlanilla > 0)
                {
                    query.Where(new TField("B", "TipoPlanilla"), OperadoresFiltros.Igual, new TValue(pParam.TipoPlanilla));
                }

                // An EstadoHoras of null or an empty string means no state filter; any other text
                // must match A.Estado exactly.
                if (pParam.EstadoHoras != null && pParam.EstadoHoras != "")
                {
                    query.Where(new TField("A", "Estado"), OperadoresFiltros.Igual, new TValue(pParam.EstadoHoras));
                }


                if (query.Open())
                {
                    if (query.RowCount > 0)
                    {
                        _Eof = false;
                        Clear();
                        _Data.Tables.Add(query.Data);
                        Record_Load_List();

                        return true;
                    }
                    else
                    {
                        this.MsgError = "No hay datos por mostrar";
                        return false;
                    }
                }

                // Errors from this method are logged under the Listar tag, the same tag Listar
                // uses, so log entries from the two methods share one name.
                Mensajes.Metodos.Save_Msg(this, query.MSG_Error, "Listar");
                this.MsgError = query.MSG_Error;
                return false;
            }
            catch (Exception ex)
            {
                Mensajes.Metodos.Save_Msg(this, ex.Message, "Listar");
                this.MsgError = ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Builds one record per row of the first table in _Data and appends each to ColsList in
        /// row order. Each Record_Col call also reassigns Cols, so Cols ends up equal to the last
        /// appended record. An exception on any row leaves ColsList partly filled.
        /// </summary>
        private void Record_Load_List()
        {
            foreach (DataRow item in this._Data.Tables[0].Rows)
            {
                TRegControlEntradasEncabezado Cols = new TRegControlEntradasEncabezado();
                Cols = Record_Col(item);
                // Listar and ListarEmpleado empty ColsList first, so it holds only this call's rows.
                ColsList.Add(Cols);
            }
        }

        /// <summary>
        /// Reads only row 0 of the first table; both callers check RowCount above zero first, since
        /// with no rows the index would throw.
        /// </summary>
        private void Record_Load()
        {
            Cols = new TRegControlEntradasEncabezado();
            Cols = Record_Col(this._Data.Tables[0].Rows[0]);
        }

        /// <summary>
        /// Works on the Cols property directly rather than on a local variable, so every call
        /// replaces Cols and returns that same object.
        /// </summary>
        private TRegControlEntradasEncabezado Record_Col(DataRow pItem)
        {
            Cols = new TRegControlEntradasEncabezado();

            // Field<T> requires exact column types and throws on DBNull for value types, so a null
            // date in any row makes the whole read fail into the catch. The applied payroll
            // number, payroll type and hourly pay are read as nullable and default to zero.
            Cols.ID = pItem.Field<long>("ID");
            Cols.Empresa = pItem.Field<int>("Empresa");
            Cols.Sucursal = pItem.Field<int>("Sucursal");
            Cols.Empleado = pItem.Field<int>("Empleado");
            Cols.HorasExtra = pItem.Field<decimal>("HorasExtra");
            Cols.HorasNoLab = pItem.Field<decimal>("HorasNoLab");
            Cols.HorasDobles = pItem.Field<decimal>("HorasDobles");
            Cols.Ajuste = pItem.Field<decimal>("Ajuste");
            Cols.Estado = pItem.Field<string>("Estado");
            Cols.Comentario = pItem.Field<string>("Comentario");
            Cols.Fecha_Crea = pItem.Field<DateTime>("Fecha_Crea");
            Cols.Usuario_Crea = pItem.Field<string>("Usuario_Crea");
            Cols.Fecha_AplicaRM = pItem.Field<DateTime>("Fecha_AplicaRM");
            Cols.NominaAplicaRM = pItem.Field<int>("NominaAplicaRM");
            Cols.Usuario_AplicaRM = pItem.Field<string>("Usuario_AplicaRM");
            Cols.Fecha_AplicaPL = pItem.Field<DateTime>("Fecha_AplicaPL");
            Cols.NominaAplicaPL = pItem.Field<int?>("NominaAplicaPL") ?? 0;
            Cols.Usuario_AplicaPL = pItem.Field<string>("Usuario_AplicaPL");
            Cols.NomCompleto = pItem.Field<string>("NomCompleto");
            Cols.TipoPlanilla = pItem.Field<int?>("TipoPlanilla") ?? 0;
            // The row's SucNombre column is ignored; the name is looked up from Sucursal in
            // ListaSuc.
            Cols.SucNombre = NombreSucursal(Cols.Sucursal);
            Cols.SalHora = pItem.Field<decimal?>("SalHora") ?? 0;

            return Cols;
        }

        /// <summary>
        /// Returns Indefinido when the branch is zero or negative, when ListaSuc is empty, or when
        /// no entry has that Suc_Id. The Select lambda assigns _Nombre as a side effect, and the
        /// discarded FirstOrDefault call is what runs it. Because it stops at the first match,
        /// duplicate ids resolve to the first entry: entries (3, first) and (3, second) with
        /// pSucursal 3 give first.
        /// </summary>
        private string NombreSucursal(int pSucursal)
        {
            string _Nombre = "Indefinido";

            if (pSucursal > 0)
            {
                if (ListaSuc.Count > 0)
                {
                    ListaSuc.Where(x => x.Suc_Id == pSucursal).Select(x => _Nombre = x.Nombre).FirstOrDefault();
                }
            }

            return _Nombre;
        }

        /// <summary>
        /// Runs the stored procedure and returns the integer in the first column of its first row.
        /// It returns -1 when execution fails or when reading that value throws, for example when
        /// the result has no rows or the column is not an int.
        /// </summary>
        public int Next_Identity()
        {
            try
            {
                int _nextIdentity = -1;

                TStoreProcedure query = new TStoreProcedure(this._Transaccion.Conexion);

                if (query.Execute())
                {
                    // The result is kept in _Data under the name Consecutivo, and any earlier
                    // table of that name is removed first, because a DataSet rejects two tables
                    // with the same name.
                    query.Data.TableName = "Consecutivo"; 
                    if (this._Data.Tables.Contains("Consecutivo"))
                    {
                        this._Data.Tables.Remove("Consecutivo");
                    }
                    this._Data.Tables.Add(query.Data);
                    // The value is read after the table is added, so the table stays in _Data even
                    // when this read throws and the method returns -1.
                    _nextIdentity = query.Data.Rows[0].Field<int>(0);
                }
                else
                {
                    // This failure path sets MsgError but, unlike the catch below, does not log
                    // through Save_Msg.
                    this.MsgError = query.MSG_Error;
                    _nextIdentity = -1;
                }

                return _nextIdentity;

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

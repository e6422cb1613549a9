/*
 * Reads and writes the rows of PL_Empleados_Distribucion, which hold a percentage for one employee
 * in one company, area, department, section and office. Single-record operations take their key
 * and values from Cols; the list queries turn each result row into a record through Record_Col and
 * append it to ColsList. Every statement is built with the query builder types on the connection
 * of the inherited _Transaccion. Failures never throw to the caller: each method returns false or
 * -1 and leaves the reason in MsgError, and most also log it through Save_Msg.
 */
using WELVAVEX.AccesoDatos;
using WELVAVEX.AccesoTablas;
using System;
using System.Collections.Generic;
using System.Data;
namespace WELVAVEX.Planillas
{
    /// <summary>
    /// Data access for employee distribution rows, built on TManagerTable, which supplies the
    /// connection, the _Data DataSet, the _Eof flag and Clear.
    /// </summary>
    public class TEmpleadosDistribucion : TManagerTable
    {        
        /// <summary>
        /// Current record: the key and values for Modificar, Eliminar, ListKey and Guardar, and the
        /// record that ListKey fills. Record_Col replaces it on every row it reads, so after a list
        /// load it holds the last row.
        /// </summary>
        public TRegEmpleadosDistribucion Cols { get; set; }
        /// <summary>
        /// Records loaded by Listar and ListarAsociado. Record_Load_List only appends to it and
        /// never empties it.
        /// </summary>
        public List<TRegEmpleadosDistribucion> ColsList { get; set; }
        /// <summary>
        /// Starts with an empty record and list, and an empty MsgError, which means no error has
        /// been recorded yet.
        /// </summary>
        public TEmpleadosDistribucion(Acceso_Generico pConexion)
            : base(pConexion)
        {
            Cols = new TRegEmpleadosDistribucion();
            ColsList = new List<TRegEmpleadosDistribucion>();
            MsgError = "";
        }
        /// <summary>
        /// Updates only Porcentaje and the audit columns of the row whose six key columns match
        /// Cols. The key itself is never changed; moving a distribution to another office needs
        /// Eliminar followed by Guardar.
        /// </summary>
        public bool Modificar()
        {
            try
            {
                bool vRet = true;
                TUpdate sql = new TUpdate(this._Transaccion.Conexion);
                sql.Table = "PL_Empleados_Distribucion";                
                sql.SetValue("Porcentaje",new TValue(Cols.Porcentaje));
                sql.SetValue("Usuario_Modifica", new TValue(Cols.Usuario_Modifica));
                // The timestamp comes from TGetDate instead of a DateTime value taken from Cols.
                sql.SetValue("Usuario_Fecha_Actualiza", new TGetDate());
                sql.Where(new TField("Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));
                sql.Where(new TField("Empleado"), OperadoresFiltros.Igual, new TValue(Cols.Empleado));
                sql.Where(new TField("Area"), OperadoresFiltros.Igual, new TValue(Cols.Area));
                sql.Where(new TField("Depto"), OperadoresFiltros.Igual, new TValue(Cols.Depto));
                sql.Where(new TField("Seccion"), OperadoresFiltros.Igual, new TValue(Cols.Seccion));
                sql.Where(new TField("Oficina"), OperadoresFiltros.Igual, new TValue(Cols.Oficina));
                // A failed Execute is logged and copied into MsgError; an exception caught below
                // takes the same path using ex.Message.
                if (!sql.Execute())
                {
                    WELVAVEX.Mensajes.Metodos.Save_Msg(this, sql.MSG_Error,"Modificar");
                    MsgError = sql.MSG_Error;
                    vRet = false;
                }
                return vRet;
            }
            catch (Exception ex)
            {
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message,"Modificar");
                MsgError = ex.Message;
                return false;
            }
        }
        /// <summary>
        /// With pPorEmpleado true, every distribution row of the employee in the company is
        /// deleted; with the default false, only the single row matching all six key columns of
        /// Cols is deleted.
        /// </summary>
        public bool Eliminar(bool pPorEmpleado =false)
        {
            try
            {
                bool vRet = true;
                TDelete sql = new TDelete(this._Transaccion.Conexion);
                sql.Table = "PL_Empleados_Distribucion";
                sql.Where(new TField("Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));
                sql.Where(new TField("Empleado"), OperadoresFiltros.Igual, new TValue(Cols.Empleado));
                // Only the company and employee filters are applied when deleting by employee, so
                // the area, department, section and office in Cols are ignored.
                if (!pPorEmpleado)
                {
                    sql.Where(new TField("Area"), OperadoresFiltros.Igual, new TValue(Cols.Area));
                    sql.Where(new TField("Depto"), OperadoresFiltros.Igual, new TValue(Cols.Depto));
                    sql.Where(new TField("Seccion"), OperadoresFiltros.Igual, new TValue(Cols.Seccion));
                    sql.Where(new TField("Oficina"), OperadoresFiltros.Igual, new TValue(Cols.Oficina));
                }                
                if (!sql.Execute())
                {
                    WELVAVEX.Mensajes.Metodos.Save_Msg(this, sql.MSG_Error,"Eliminar");
                    MsgError = sql.MSG_Error;
                    vRet = false;
                }
                return vRet;
            }
            catch (Exception ex)
            {
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message,"Eliminar");
                MsgError = ex.Message;
                return false;
            }
        }
        /// <summary>
        /// Loads the single row matching the full key in Cols back into Cols. It returns false when
        /// no row matches, when the query fails, or when an exception occurs.
        /// </summary>
        public bool ListKey()
        {
            try
            {
                TQuery sql = new TQuery(this._Transaccion.Conexion);
                sql.Selected(new TField("A", "Empresa"));
                sql.Selected(new TField("A", "Empleado"));
                sql.Selected(new TField("A", "Area"));
                sql.Selected(new TField("A", "Depto"));
                sql.Selected(new TField("A", "Seccion"));
                sql.Selected(new TField("A", "Oficina"));
                sql.Selected(new TField("A", "Porcentaje"));
                sql.Selected(new TField("A", "Usuario_Modifica"));
                sql.Selected(new TField("A", "Usuario_Fecha_Actualiza"));
                // The four description columns are selected as empty string constants. This gives
                // the result the same shape as ListarAsociado's, so Record_Col can read either
                // result.
                sql.Selected(new TValue("", "AreaD"));
                sql.Selected(new TValue("", "DeptoD"));
                sql.Selected(new TValue("", "SeccionD"));
                sql.Selected(new TValue("", "OficinaD"));
                sql.From(new TFrom("PL_Empleados_Distribucion", "A"));
                sql.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));
                sql.Where(new TField("A", "Empleado"), OperadoresFiltros.Igual, new TValue(Cols.Empleado));
                sql.Where(new TField("A", "Area"), OperadoresFiltros.Igual, new TValue(Cols.Area));
                sql.Where(new TField("A", "Depto"), OperadoresFiltros.Igual, new TValue(Cols.Depto));
                sql.Where(new TField("A", "Seccion"), OperadoresFiltros.Igual, new TValue(Cols.Seccion));
                sql.Where(new TField("A", "Oficina"), OperadoresFiltros.Igual, new TValue(Cols.Oficina));
                if (sql.Open())
                {
                    if (sql.RowCount > 0)
                    {
                        // Record_Load reads Tables[0], so the result table is added only after
                        // Clear has run.
                        this._Eof = false;
                        this.Clear();
                        this._Data.Tables.Add(sql.Data);
                        this.Record_Load();
                        return true;
                    }
                    else
                    {
                        // A missing row is logged with a fixed message, but MsgError is taken from
                        // the query, which reported no error.
                        WELVAVEX.Mensajes.Metodos.Save_Msg(this, "No se encontró el registro","ListKey");
                        MsgError = sql.MSG_Error;
                        return false;
                    }
                }
                else
                {
                    WELVAVEX.Mensajes.Metodos.Save_Msg(this, sql.MSG_Error,"ListKey");
                    MsgError = sql.MSG_Error;
                    return false;
                }
            }
            catch (Exception ex)
            {
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message,"ListKey");
                MsgError = ex.Message;
                return false;
            }
        }
        /// <summary>
        /// Inserts a new row using all six key columns and the values in Cols, stamping the
        /// modification time through TGetDate. An existing row with the same key makes Execute
        /// fail, which is reported through MsgError.
        /// </summary>
        public bool Guardar()
        {
            try
            {
                bool vRet = true;
                TInsert sql = new TInsert(this._Transaccion.Conexion);
                sql.Table = "PL_Empleados_Distribucion";
                sql.Into("Empresa", new TValue(Cols.Empresa));
                sql.Into("Empleado", new TValue(Cols.Empleado));
                sql.Into("Area", new TValue(Cols.Area));
                sql.Into("Depto", new TValue(Cols.Depto));
                sql.Into("Seccion", new TValue(Cols.Seccion));
                sql.Into("Oficina", new TValue(Cols.Oficina));
                sql.Into("Porcentaje", new TValue(Cols.Porcentaje));
                sql.Into("Usuario_Modifica", new TValue(Cols.Usuario_Modifica));
                // The modification date is not read from Cols; it is produced at insert time.
                sql.Into("Usuario_Fecha_Actualiza", new TGetDate());
                if (!sql.Execute())
                {
                    WELVAVEX.Mensajes.Metodos.Save_Msg(this, sql.MSG_Error,"Guardar");
                    MsgError = sql.MSG_Error;
                    vRet = false;
                }                
                return vRet;
            }
            catch (Exception ex)
            {            
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message,"Guardar");
                MsgError = ex.Message;
                return false;
            }
        }        
        /// <summary>
        /// Lists distribution rows filtered by pParam, with the same column layout as ListKey,
        /// appending one record per row to ColsList.
        /// </summary>
        public bool Listar(ParamFilter pParam)
        {
            try
            {                
                TQuery sql = new TQuery(this._Transaccion.Conexion);
                sql.Selected(new TField("A", "Empresa"));
                sql.Selected(new TField("A", "Empleado"));
                sql.Selected(new TField("A", "Area"));
                sql.Selected(new TField("A", "Depto"));
                sql.Selected(new TField("A", "Seccion"));
                sql.Selected(new TField("A", "Oficina"));
                sql.Selected(new TField("A", "Porcentaje"));
                sql.Selected(new TField("A", "Usuario_Modifica"));
                sql.Selected(new TField("A", "Usuario_Fecha_Actualiza"));
                sql.Selected(new TValue("", "AreaD"));
                sql.Selected(new TValue("", "DeptoD"));
                sql.Selected(new TValue("", "SeccionD"));
                sql.Selected(new TValue("", "OficinaD"));
                sql.From(new TFrom("PL_Empleados_Distribucion", "A"));
                // A filter is added only when its value is above zero, so zero or a negative value
                // means "any". For example, Empresa 1, Empleado 0 and Area 3 yields WHERE Empresa
                // = 1 AND Area = 3 and returns every employee in that area.
                if (pParam.Empresa > 0)
                {
                    sql.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(pParam.Empresa));
                }
                if (pParam.Empleado > 0)
                {
                    sql.Where(new TField("A", "Empleado"), OperadoresFiltros.Igual, new TValue(pParam.Empleado));
                }
                if (pParam.Area > 0)
                {
                    sql.Where(new TField("A", "Area"), OperadoresFiltros.Igual, new TValue(pParam.Area));
                }
                if (pParam.Depto > 0)
                {
                    sql.Where(new TField("A", "Depto"), OperadoresFiltros.Igual, new TValue(pParam.Depto));
                }
                if (pParam.Seccion > 0)
                {
                    sql.Where(new TField("A", "Seccion"), OperadoresFiltros.Igual, new TValue(pParam.Seccion));
                }
                if (pParam.Oficina > 0)
                {
                    sql.Where(new TField("A", "Oficina"), OperadoresFiltros.Igual, new TValue(pParam.Oficina));
                }
                // Porcentaje is compared for exact equality, so a zero percentage can never be
                // selected through this filter.
                if (pParam.Porcentaje > 0)
                {
                    sql.Where(new TField("A", "Porcentaje"), OperadoresFiltros.Igual, new TValue(pParam.Porcentaje));
                }                
                // Unlike ListKey, an empty result is not logged; it only sets a fixed message in
                // MsgError.
                if (sql.Open())
                {
                    if (sql.RowCount > 0)
                    {
                        this._Eof = false;
                        this.Clear();                        
                        this._Data.Tables.Add(sql.Data);
                        // Rows go to ColsList instead of Cols. Each call to Record_Col still
                        // overwrites Cols along the way.
                        this.Record_Load_List();
                        return true;
                    }
                    else
                    {
                        MsgError = "No hay datos por mostrar";
                        return false;
                    }
                }
                else
                {
                    WELVAVEX.Mensajes.Metodos.Save_Msg(this, sql.MSG_Error,"Listar");
                    MsgError = sql.MSG_Error;
                    return false;
                }
            }
            catch (Exception ex)
            {
                WELVAVEX.Mensajes.Metodos.Save_Msg(this,ex.Message,"Listar");
                MsgError = ex.Message;
                return false;
            }
        }
        /// <summary>
        /// Devuelve los distribuidores de un empleado determinado
        /// </summary>
        public bool ListarAsociado(ParamFilter pParam)
        {
            // The query starts from the area catalogue and follows area, department, section and
            // office through right joins. The distribution table is then left-joined, so every
            // office row is listed for the requested employee, including offices where that
            // employee has no distribution row.
            try
            {
                //Joins para acceder al cat. de Area
                TJoin jArea = new TJoin(TTipoJoin.Right, "PL_Area_Empresa", "C");
                jArea.Where(new TField("B", "Id"), OperadoresFiltros.Igual, new TField("C", "Area"));
                //Joins para acceder al cat. de Depto
                TJoin jDepto = new TJoin(TTipoJoin.Right, "PL_Departamentos", "D");
                jDepto.Where(new TField("C", "Empresa"), OperadoresFiltros.Igual, new TField("D", "Empresa"));
                jDepto.Where(new TField("C", "Area"), OperadoresFiltros.Igual, new TField("D", "Area"));
                //Joins para acceder al cat. de Seccion
                TJoin jSeccion = new TJoin(TTipoJoin.Right, "PL_Secciones", "E");
                jSeccion.Where(new TField("D", "Empresa"), OperadoresFiltros.Igual, new TField("E", "Empresa"));
                jSeccion.Where(new TField("D", "Area"), OperadoresFiltros.Igual, new TField("E", "Area"));
                jSeccion.Where(new TField("D", "Id"), OperadoresFiltros.Igual, new TField("E", "Depto"));
                //Joins para acceder al cat. de Oficina
                TJoin jOficina = new TJoin(TTipoJoin.Right, "PL_Oficinas", "F");
                jOficina.Where(new TField("E", "Empresa"), OperadoresFiltros.Igual, new TField("F", "Empresa"));
                jOficina.Where(new TField("E", "Area"), OperadoresFiltros.Igual, new TField("F", "Area"));
                jOficina.Where(new TField("E", "Depto"), OperadoresFiltros.Igual, new TField("F", "Depto"));
                jOficina.Where(new TField("E", "Id"), OperadoresFiltros.Igual, new TField("F", "Seccion"));
                //Joins Distribucion
                TJoin jDist = new TJoin(TTipoJoin.Left, "PL_Empleados_Distribucion", "A");
                jDist.Where(new TField("F", "Empresa"), OperadoresFiltros.Igual, new TField("A", "Empresa"));
                jDist.Where(new TField("F", "Area"), OperadoresFiltros.Igual, new TField("A", "Area"));
                jDist.Where(new TField("F", "Depto"), OperadoresFiltros.Igual, new TField("A", "Depto"));
                jDist.Where(new TField("F", "Seccion"), OperadoresFiltros.Igual, new TField("A", "Seccion"));
                jDist.Where(new TField("F", "id"), OperadoresFiltros.Igual, new TField("A", "Oficina"));
                // The employee filter belongs to the left join's condition and not to the final
                // WHERE. This keeps offices that have no row for the employee, with A's columns
                // coming back as NULL.
                jDist.Where(new TField("A", "Empleado"), OperadoresFiltros.Igual, new TValue(pParam.Empleado));
                TQuery sql = new TQuery(this._Transaccion.Conexion);                
                sql.Selected(new TField("C", "Empresa"));
                // Empleado is selected as the constant pParam.Empleado, because A.Empleado is NULL
                // on rows without a distribution.
                sql.Selected(new TValue(pParam.Empleado,"Empleado"));
                sql.Selected(new TField("B", "id", "Area"));
                sql.Selected(new TField("D", "id", "Depto"));
                sql.Selected(new TField("E", "id", "Seccion"));
                sql.Selected(new TField("F", "id", "Oficina"));
                // The ISNULL defaults are 0 for the percentage, an empty string for the user and
                // 1900-01-01 for the date. They are needed because Record_Col reads Porcentaje and
                // the date as non-nullable decimal and DateTime, and Field<T> throws on a NULL for
                // those types.
                sql.Selected(new TIsNull(new TField("A", "Porcentaje"), new TValue(0), "Porcentaje"));
                sql.Selected(new TIsNull(new TField("A", "Usuario_Modifica"), new TValue(""), "Usuario_Modifica"));
                // A date of 1900-01-01 in a loaded record therefore marks an office with no saved
                // distribution for the employee.
                sql.Selected(new TIsNull(new TField("A", "Usuario_Fecha_Actualiza"), new TValue(new DateTime(1900, 1, 1)), "Usuario_Fecha_Actualiza"));
                sql.Selected(new TField("B", "Descripcion", "AreaD"));
                sql.Selected(new TField("D", "Descripcion", "DeptoD"));
                sql.Selected(new TField("E", "Descripcion", "SeccionD"));
                sql.Selected(new TField("F", "Descripcion", "OficinaD"));                
                // The chain of joins is added in order after PL_Areas (alias B). Each join's
                // conditions refer to the alias introduced by the join before it, so the order of
                // the From calls must stay as written.
                sql.From(new TFrom("PL_Areas", "B"));
                sql.From(jArea); sql.From(jDepto); sql.From(jSeccion); sql.From(jOficina); sql.From(jDist);
                // The company restriction applies to the area-company link C and is the only
                // condition in WHERE. Rows belonging to other companies are dropped after the
                // joins.
                sql.Where(new TField("C", "Empresa"), OperadoresFiltros.Igual, new TValue(pParam.Empresa));                
                if (sql.Open())
                {
                    if (sql.RowCount > 0)
                    {
                        this._Eof = false;
                        this.Clear();
                        this._Data.Tables.Add(sql.Data);
                        this.Record_Load_List();
                        return true;
                    }
                    else
                    {
                        MsgError = "No hay datos por mostrar";
                        return false;
                    }
                }
                else
                {
                    // Failures here are logged under the "Listar" tag, the same tag used by
                    // Listar.
                    WELVAVEX.Mensajes.Metodos.Save_Msg(this, sql.MSG_Error,"Listar");
                    MsgError = sql.MSG_Error;
                    return false;
                }
            }
            catch (Exception ex)
            {
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message,"Listar");
                MsgError = ex.Message;
                return false;
            }
        }
        /// <summary>
        /// Converts every row of the first table in _Data into a record and appends it to ColsList.
        /// It expects the table that Listar or ListarAsociado has just placed there.
        /// </summary>
        private void Record_Load_List()
        {
            foreach (DataRow item in _Data.Tables[0].Rows)
            {
                TRegEmpleadosDistribucion row = new TRegEmpleadosDistribucion();
                // The newly created record is immediately replaced by the one Record_Col returns,
                // which is the same object now held in Cols.
                row = this.Record_Col(item); ColsList.Add(row);
            }
        }
        /// <summary>
        /// Fills Cols from the first row of the first table. Callers reach it only after checking
        /// that RowCount &gt; 0.
        /// </summary>
        private void Record_Load()
        {
            Cols = new TRegEmpleadosDistribucion();
            Cols = this.Record_Col(this._Data.Tables[0].Rows[0]);
        }
        /// <summary>
        /// Builds a new record from pItem, assigns it to Cols and returns it. The row must contain
        /// all thirteen columns, including the four descriptions, or Field throws.
        /// </summary>
        private TRegEmpleadosDistribucion Record_Col(DataRow pItem)
        {
            Cols = new TRegEmpleadosDistribucion();
            // Key columns are read as non-nullable int, so a NULL key value throws. This matters
            // for ListarAsociado rows whose catalogue join found no match.
            Cols.Empresa = pItem.Field<int>("Empresa");
            Cols.Empleado = pItem.Field<int>("Empleado");
            Cols.Area = pItem.Field<int>("Area");
            Cols.Depto = pItem.Field<int>("Depto");
            Cols.Seccion = pItem.Field<int>("Seccion");
            Cols.Oficina = pItem.Field<int>("Oficina");
            Cols.Porcentaje = pItem.Field<decimal>("Porcentaje");
            // String columns may be NULL; they come back as null references instead of throwing.
            Cols.Usuario_Modifica = pItem.Field<string>("Usuario_Modifica");
            Cols.Usuario_Fecha_Actualiza = pItem.Field<DateTime>("Usuario_Fecha_Actualiza");
            Cols.AreaD = pItem.Field<string>("AreaD");
            Cols.DeptoD = pItem.Field<string>("DeptoD");
            Cols.SeccionD = pItem.Field<string>("SeccionD");
            Cols.OficinaD = pItem.Field<string>("OficinaD");
            return Cols;
        }
        /// <summary>
        /// Obtains a consecutive number from the PL_Consecutivo stored procedure, returning the int
        /// in the first column of the first returned row, or -1 on failure.
        /// </summary>
        public int Next_Identity()
        {
            try
            {
                int vRet = -1;
                TStoreProcedure sp = new TStoreProcedure(this._Transaccion.Conexion);
                // ResultData asks the procedure to return a result table, which is then read from
                // sp.Data.
                sp.ResultData = true;
                sp.SpName = "PL_Consecutivo";                                                            
                if (sp.Execute())
                {
                    sp.Data.TableName = "Consecutivo";
                    // The result is stored in _Data under the name Consecutivo. Any earlier table
                    // with that name is removed first, because a DataSet refuses two tables with
                    // the same name.
                    if (this._Data.Tables.Contains("Consecutivo"))
                    {
                        this._Data.Tables.Remove("Consecutivo");
                    }
                    this._Data.Tables.Add(sp.Data);
                    // An empty result makes Rows[0] throw, and a NULL value makes Field<int>
                    // throw. Either case ends in the catch block and returns -1.
                    vRet = sp.Data.Rows[0].Field<int>(0);
                }
                else
                {                    
                    // A failed Execute only sets MsgError and is not passed to Save_Msg, unlike
                    // the exception path below.
                    MsgError = sp.MSG_Error;
                    vRet = -1;
                }
                return vRet;
            }
            catch (Exception ex)
            {
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message,"Next_Identity");
                MsgError = ex.Message;
                return -1;
            }
        }
    }
}

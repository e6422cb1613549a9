/*
 * Reads and writes rows of the Pl_IngDedTemporales table through the query-builder objects of the
 * data-access layer, using the connection of the transaction held by the TManagerTable base. The
 * Cols record is the single exchange point. Callers fill its key and value fields before calling
 * Guardar, Modificar, Eliminar, ListKey or ExisteIngresDeduccion, and ListKey overwrites it with
 * the row it finds. Listar and ListarIngTemporales put their result table into the base _Data set,
 * and Record_Col turns each row into a record appended to ColsList. Failure is reported by
 * returning false or -1 after storing the error text in MsgError, and most paths also pass that
 * text to Mensajes.Metodos.Save_Msg.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Data;
using WELVAVEX.AccesoDatos;
using WELVAVEX.AccesoTablas;

namespace WELVAVEX.Planillas
{
    public class TIngDedTemporales : TManagerTable
    {
        /// <summary>
        /// Current record. It supplies the key and column values that the writes and key lookups
        /// read, and it is replaced by whatever Record_Col builds last, including while a list is
        /// being loaded.
        /// </summary>
        public TRegIngDedTemporales Cols { get; set; }
        /// <summary>
        /// Holds one record per row loaded by Listar or ListarIngTemporales. Rows are appended and
        /// nothing in this class empties the list, so an instance used again still holds the
        /// results of earlier list calls.
        /// </summary>
        public List<TRegIngDedTemporales> ColsList { get; set; }

        public TIngDedTemporales(Acceso_Generico pConexion) : base(pConexion)
        {
            Cols = new TRegIngDedTemporales();
            ColsList = new List<TRegIngDedTemporales>();
            // MsgError starts empty and is only written on failure, so after a later successful
            // call it can still hold the text of an earlier failure.
            MsgError = "";
        }

        /// <summary>
        /// Actualizar un Registro
        /// </summary>
        public bool Modificar()
        {
            try
            {
                bool Ok = true;
                // Only the non-key columns are set. The four key columns go into the WHERE clause
                // below, so a key cannot be changed through this method.
                TUpdate SQLQueryObject = new TUpdate(base._Transaccion.Conexion);
                SQLQueryObject.Table = "Pl_IngDedTemporales";

                SQLQueryObject.SetValue("IndPorcMonto", new TValue(Cols.IndPorcMonto));
                SQLQueryObject.SetValue("Porcentaje", new TValue(Cols.Porcentaje));
                SQLQueryObject.SetValue("Cantidad", new TValue(Cols.Cantidad));
                SQLQueryObject.SetValue("Monto", new TValue(Cols.Monto));
                SQLQueryObject.SetValue("Prioridad", new TValue(Cols.Prioridad));
                SQLQueryObject.SetValue("Vigencia", new TValue(Cols.Vigencia));
                SQLQueryObject.SetValue("Corte_Realizado", new TValue(Cols.Corte_Realizado));
                SQLQueryObject.SetValue("Usuario_Modifica", new TValue(Cols.Usuario_Modifica));
                // The update time comes from TGetDate rather than from
                // Cols.Usuario_Fecha_Actualiza, so any value the caller put in that field is not
                // written.
                SQLQueryObject.SetValue("Usuario_Fecha_Actualiza", new TGetDate());

                // All four key fields are required. Leaving out Tipo, for example, would update
                // every type of the same income or deduction for that employee.
                SQLQueryObject.Where(new TField("Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));
                SQLQueryObject.Where(new TField("Empleado"), OperadoresFiltros.Igual, new TValue(Cols.Empleado));
                SQLQueryObject.Where(new TField("IngresoDeduccion"), OperadoresFiltros.Igual, new TValue(Cols.IngresoDeduccion));                
                SQLQueryObject.Where(new TField("Tipo"), OperadoresFiltros.Igual, new TValue(Cols.Tipo));
                

                // A failed Execute is logged and stored in MsgError and turns Ok false. Exceptions
                // get the same treatment in the catch, so callers only see a boolean.
                if (!SQLQueryObject.Execute())
                {
                    Mensajes.Metodos.Save_Msg(this, SQLQueryObject.MSG_Error, "Modificar");
                    MsgError = SQLQueryObject.MSG_Error;
                    Ok = false;
                }
                return Ok;
            }
            catch (Exception ex)
            {
                Mensajes.Metodos.Save_Msg(this, ex.Message,  "Modificar");
                MsgError = ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Eliminar un Registro
        /// </summary>
        public bool Eliminar()
        {
            try
            {
                bool Ok = true;                
                TDelete SQLQueryObject = new TDelete(base._Transaccion.Conexion);
                SQLQueryObject.Table = "Pl_IngDedTemporales";

                SQLQueryObject.Where(new TField("Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));

                // PorEmpleado chooses the scope of the delete. When true, every row of this Tipo
                // for the employee goes, whatever its income or deduction. When false, this income
                // or deduction goes for every employee of the company. For example, Empresa 1,
                // Empleado 25 and PorEmpleado true delete all pending rows of employee 25 with the
                // given Tipo, whatever IngresoDeduccion holds.
                if (Cols.PorEmpleado)
                {
                    SQLQueryObject.Where(new TField("Empleado"), OperadoresFiltros.Igual, new TValue(Cols.Empleado));
                }
                else {
                    SQLQueryObject.Where(new TField("IngresoDeduccion"), OperadoresFiltros.Igual, new TValue(Cols.IngresoDeduccion));
                }                
                
                SQLQueryObject.Where(new TField("Tipo"), OperadoresFiltros.Igual, new TValue(Cols.Tipo));
                // Only rows whose Corte_Realizado equals 0 are removed, so rows already marked as
                // cut stay in the table even when they match every other filter.
                SQLQueryObject.Where(new TField("Corte_Realizado"), OperadoresFiltros.Igual, new TValue(0));   
                

                if (!SQLQueryObject.Execute())
                {
                    Mensajes.Metodos.Save_Msg(this, SQLQueryObject.MSG_Error, "Eliminar");
                    MsgError = SQLQueryObject.MSG_Error;
                    Ok = false;
                }

                return Ok;
            }
            catch (Exception ex)
            {
                Mensajes.Metodos.Save_Msg(this, ex.Message, "Eliminar");
                MsgError = ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Obtengo con un solo parametro para la llave primaria
        /// </summary>
        public bool ListKey()
        {
            try
            {
                TQuery sSQL = new TQuery(base._Transaccion.Conexion);
                sSQL.Selected(new TField("A", "Empresa"));
                sSQL.Selected(new TField("A", "Empleado"));
                sSQL.Selected(new TField("A", "IngresoDeduccion"));
                sSQL.Selected(new TField("A", "Tipo"));
                sSQL.Selected(new TField("A", "IndPorcMonto"));
                sSQL.Selected(new TField("A", "Porcentaje"));
                sSQL.Selected(new TField("A", "Cantidad"));
                sSQL.Selected(new TField("A", "Monto"));
                sSQL.Selected(new TField("A", "Prioridad"));
                sSQL.Selected(new TField("A", "Vigencia"));
                sSQL.Selected(new TField("A", "Corte_Realizado"));
                sSQL.Selected(new TField("A", "Usuario_Modifica"));
                sSQL.Selected(new TField("A", "Usuario_Fecha_Actualiza"));
                // These constant columns give the result the same shape as ListarIngTemporales.
                // Record_Col reads them by name, and DataRow.Field throws when a column is
                // missing, so they must stay in the select list even though they stay empty or -1
                // here.
                sSQL.Selected(new TValue("", "NomCompleto"));
                sSQL.Selected(new TValue("", "NomIngreso"));
                sSQL.Selected(new TValue(-1, "IdGrid"));
                sSQL.Selected(new TValue("", "NombreGrid"));
                sSQL.From(new TFrom("Pl_IngDedTemporales", "A", true));
                sSQL.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));
                sSQL.Where(new TField("A", "Empleado"), OperadoresFiltros.Igual, new TValue(Cols.Empleado));
                sSQL.Where(new TField("A", "IngresoDeduccion"), OperadoresFiltros.Igual, new TValue(Cols.IngresoDeduccion));
                sSQL.Where(new TField("A", "Tipo"), OperadoresFiltros.Igual, new TValue(Cols.Tipo));
                

                // Open returning true with zero rows means not found. Callers can tell this apart
                // from a query error only by the MsgError text.
                if (sSQL.Open())
                {
                    if (sSQL.RowCount > 0)
                    {
                        _Eof = false;
                        // Clear from the base runs before the result is added, and Record_Load
                        // reads _Data.Tables[0], so the new table has to end up as the first one.
                        Clear();
                        _Data.Tables.Add(sSQL.Data);
                        // On success Cols becomes a new record built from the first row, so any
                        // unsaved values the caller had put in Cols are lost.
                        Record_Load();
                        return true;
                    }

                    Mensajes.Metodos.Save_Msg(this, "No se encontró el registro", "ListKey");
                    MsgError = "No se encontró el registro";
                    return false;
                }

                Mensajes.Metodos.Save_Msg(this, sSQL.MSG_Error, "ListKey");
                MsgError = sSQL.MSG_Error;
                return false;
            }
            catch (Exception ex)
            {
                Mensajes.Metodos.Save_Msg(this, ex.Message, "ListKey");
                MsgError = ex.Message;
                return false;
            }
        }

        public bool ExisteIngresDeduccion()
        {
            try
            {                
                TQuery sSQL = new TQuery(base._Transaccion.Conexion);
                sSQL.Selected(new TField("A", "IngresoDeduccion"));
                sSQL.From(new TFrom("Pl_IngDedTemporales", "A", true));
                sSQL.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));
                sSQL.Where(new TField("A", "Empleado"), OperadoresFiltros.Igual, new TValue(Cols.Empleado));
                sSQL.Where(new TField("A", "IngresoDeduccion"), OperadoresFiltros.Igual, new TValue(Cols.IngresoDeduccion));
                sSQL.Where(new TField("A", "Tipo"), OperadoresFiltros.Igual, new TValue(Cols.Tipo));
                

                // Only the presence of a row matters. False covers both "no such row" and a query
                // failure, and only a failure writes MsgError and logs it under the "ListKey"
                // label.
                if (sSQL.Open())
                {
                    if (sSQL.RowCount > 0)
                    {                        
                        return true;
                    }
                    return false;                    
                }

                Mensajes.Metodos.Save_Msg(this, sSQL.MSG_Error, "ListKey");
                MsgError = sSQL.MSG_Error;
                return false;
            }
            catch (Exception ex)
            {
                Mensajes.Metodos.Save_Msg(this, ex.Message, "ListKey");
                MsgError = ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Insertar un registro
        /// </summary>
        public bool Guardar()
        {
            try
            {
                bool Ok = true;
                // Inserts the full key from Cols plus every value column. ExisteIngresDeduccion
                // filters on the same four key fields, so it can check for a row with this key
                // before the insert.
                TInsert SQLQueryObject = new TInsert(base._Transaccion.Conexion);
                SQLQueryObject.Table = "Pl_IngDedTemporales";
                SQLQueryObject.Into("Empresa", new TValue(Cols.Empresa));
                SQLQueryObject.Into("Empleado", new TValue(Cols.Empleado));
                SQLQueryObject.Into("IngresoDeduccion", new TValue(Cols.IngresoDeduccion));
                SQLQueryObject.Into("Tipo", new TValue(Cols.Tipo));
                SQLQueryObject.Into("IndPorcMonto", new TValue(Cols.IndPorcMonto));
                SQLQueryObject.Into("Porcentaje", new TValue(Cols.Porcentaje));
                SQLQueryObject.Into("Cantidad", new TValue(Cols.Cantidad));
                SQLQueryObject.Into("Monto", new TValue(Cols.Monto));
                SQLQueryObject.Into("Prioridad", new TValue(Cols.Prioridad));
                SQLQueryObject.Into("Vigencia", new TValue(Cols.Vigencia));
                SQLQueryObject.Into("Corte_Realizado", new TValue(Cols.Corte_Realizado));
                SQLQueryObject.Into("Usuario_Modifica", new TValue(Cols.Usuario_Modifica));
                // As in Modificar, the time stamp is taken from TGetDate and not from Cols.
                SQLQueryObject.Into("Usuario_Fecha_Actualiza", new TGetDate());

                if (!SQLQueryObject.Execute())
                {
                    Mensajes.Metodos.Save_Msg(this, SQLQueryObject.MSG_Error, "Guardar");
                    MsgError = SQLQueryObject.MSG_Error;
                    Ok = false;
                }

                return Ok;
            }
            catch (Exception ex)
            {
                Mensajes.Metodos.Save_Msg(this, ex.Message, "Guardar");
                MsgError = ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Listar todo
        /// </summary>
        public bool Listar(WELVAVEX.AccesoTablas.ParamFilter pParam)
        {
            try
            {
                TQuery sSQL = new TQuery(base._Transaccion.Conexion);
                sSQL.Selected(new TField("A", "Empresa"));
                sSQL.Selected(new TField("A", "Empleado"));
                sSQL.Selected(new TField("A", "IngresoDeduccion"));
                sSQL.Selected(new TField("A", "Tipo"));
                sSQL.Selected(new TField("A", "IndPorcMonto"));
                sSQL.Selected(new TField("A", "Porcentaje"));
                sSQL.Selected(new TField("A", "Cantidad"));
                sSQL.Selected(new TField("A", "Monto"));
                sSQL.Selected(new TField("A", "Prioridad"));
                sSQL.Selected(new TField("A", "Vigencia"));
                sSQL.Selected(new TField("A", "Corte_Realizado"));
                sSQL.Selected(new TField("A", "Usuario_Modifica"));
                sSQL.Selected(new TField("A", "Usuario_Fecha_Actualiza"));                
                // These are the same constant name and grid columns as in ListKey, so Record_Col
                // can read each row. In these results the names stay empty and IdGrid stays -1.
                sSQL.Selected(new TValue("", "NomCompleto"));
                sSQL.Selected(new TValue("", "NomIngreso"));
                sSQL.Selected(new TValue(-1,"IdGrid"));
                sSQL.Selected(new TValue("","NombreGrid"));
                sSQL.From(new TFrom("Pl_IngDedTemporales", "A", true));
                // Each filter is added only for a positive number or a non-empty Tipo. A
                // ParamFilter with Empresa 0, Empleado 0, Id 0 and an empty Tipo lists the whole
                // table, and Empresa 2 with everything else empty lists every row of company 2.
                if(pParam.Empresa>0) sSQL.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(pParam.Empresa));
                if (pParam.Empleado > 0) sSQL.Where(new TField("A", "Empleado"), OperadoresFiltros.Igual, new TValue(pParam.Empleado));
                if (pParam.Id > 0) sSQL.Where(new TField("A", "IngresoDeduccion"), OperadoresFiltros.Igual, new TValue(pParam.Id));
                // The single & evaluates both comparisons. This does not throw, because comparing
                // a null string with "" is allowed. A Tipo made only of spaces still becomes a
                // filter here, unlike in ListarIngTemporales.
                if (pParam.Tipo != null & pParam.Tipo != "") sSQL.Where(new TField("A", "Tipo"), OperadoresFiltros.Igual, new TValue(pParam.Tipo));
                
                if (sSQL.Open())
                {
                    if (sSQL.RowCount > 0)
                    {
                        _Eof = false;
                        Clear();
                        _Data.Tables.Add(sSQL.Data);
                        Record_Load_List();
                        return true;
                    }
                    else
                    {
                        // An empty result sets MsgError but, unlike ListKey, does not pass it to
                        // Save_Msg.
                        MsgError = "No hay datos por mostrar";
                        return false;
                    }
                }

                Mensajes.Metodos.Save_Msg(this, sSQL.MSG_Error, "Listar");
                MsgError = sSQL.MSG_Error;
                return false;
            }
            catch (Exception ex)
            {
                Mensajes.Metodos.Save_Msg(this, ex.Message, "Listar");
                MsgError = ex.Message;
                return false;
            }
        }


        public bool ListarIngTemporales()
        {
            try
            {
                // These inner joins drop any temporary row whose employee is missing from
                // Pl_Empleados, or whose income or deduction (matched on company, ID and Tipo) is
                // missing from Pl_Ingresos_deducciones.
                WELVAVEX.AccesoDatos.TJoin JoinEmpleado = new WELVAVEX.AccesoDatos.TJoin(WELVAVEX.AccesoDatos.TTipoJoin.Inner, "Pl_Empleados", "E");
                JoinEmpleado.Where(new TField("IT", "Empresa"), OperadoresFiltros.Igual, new TField("E", "Empresa"));
                JoinEmpleado.Where(new TField("IT", "Empleado"), OperadoresFiltros.Igual, new TField("E", "Empleado"));

                WELVAVEX.AccesoDatos.TJoin JoinIngDed = new WELVAVEX.AccesoDatos.TJoin(WELVAVEX.AccesoDatos.TTipoJoin.Inner, "Pl_Ingresos_deducciones", "I");
                JoinIngDed.Where(new TField("IT", "Empresa"), OperadoresFiltros.Igual, new TField("I", "Empresa"));
                JoinIngDed.Where(new TField("IT", "IngresoDeduccion"), OperadoresFiltros.Igual, new TField("I", "ID"));
                JoinIngDed.Where(new TField("IT", "Tipo"), OperadoresFiltros.Igual, new TField("I", "Tipo"));

                TQuery sSQL = new TQuery(base._Transaccion.Conexion);
                sSQL.Selected(new TField("IT", "Empresa"));
                sSQL.Selected(new TField("IT", "Empleado"));

                // Cols.Empleado is a mode switch as well as a filter. With 0 or above, the grid
                // lists that employee's lines, labelled by the income or deduction ID and name.
                // With -1, IdGrid takes the employee number and NombreGrid the full name, for
                // example IdGrid 25 for employee 25.
                if (Cols.Empleado > -1)
                {
                    sSQL.Selected(new TField("I", "ID", "IdGrid"));
                    sSQL.Selected(new TField("I", "Nombre", "NombreGrid"));                    
                }
                else {                    
                    sSQL.Selected(new TField("IT","Empleado","IdGrid"));
                    // The full name is built from trimmed Apellido1, Apellido2 and Nombre, passed
                    // through nested TConcat calls with " " as the separator argument, the same
                    // expression as NomCompleto below.
                    sSQL.Selected(new TConcat(new TConcat(new TTrim(new TField("E", "Apellido1")), new TTrim(new TField("E", "Apellido2")), " "), new TTrim(new TField("E", "Nombre")), "NombreGrid", " "));
                }

                // IngresoDeduccion is taken from I.ID, which the join condition makes equal to
                // IT.IngresoDeduccion.
                sSQL.Selected(new TField("I", "ID", "IngresoDeduccion"));
                sSQL.Selected(new TField("IT", "Tipo"));
                sSQL.Selected(new TField("IT", "IndPorcMonto"));
                sSQL.Selected(new TField("IT", "Porcentaje"));
                sSQL.Selected(new TField("IT", "Cantidad"));
                sSQL.Selected(new TField("IT", "Monto"));
                sSQL.Selected(new TField("IT", "Prioridad"));
                sSQL.Selected(new TField("IT", "Vigencia"));
                sSQL.Selected(new TField("IT", "Corte_Realizado"));
                sSQL.Selected(new TField("IT", "Usuario_Modifica"));
                sSQL.Selected(new TField("IT", "Usuario_Fecha_Actualiza"));
                sSQL.Selected(new TConcat(new TConcat(new TTrim(new TField("E", "Apellido1")), new TTrim(new TField("E", "Apellido2")), " "), new TTrim(new TField("E", "Nombre")), "NomCompleto", " "));
                sSQL.Selected(new TField("I", "Nombre", "NomIngreso"));                
                sSQL.From(new TFrom("Pl_IngDedTemporales", "IT", true));
                sSQL.From(JoinEmpleado);
                sSQL.From(JoinIngDed);
                // Empresa is always filtered, on the joined table, which the join ties to
                // IT.Empresa.
                sSQL.Where(new TField("I", "Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));

                // Empleado and IngresoDeduccion filter only when above -1, so -1 in either field
                // means "all".
                if (Cols.Empleado>-1) sSQL.Where(new TField("E", "Empleado"), OperadoresFiltros.Igual, new TValue(Cols.Empleado));                
                if (Cols.IngresoDeduccion > -1) sSQL.Where(new TField("I", "Id"), OperadoresFiltros.Igual, new TValue(Cols.IngresoDeduccion));                
                // Tipo filters only when it has non-blank text. A null Tipo makes Trim throw, and
                // the catch turns that into a false return.
                if (Cols.Tipo.Trim().Length > 0) sSQL.Where(new TField("I", "Tipo"), OperadoresFiltros.Igual, new TValue(Cols.Tipo));                
                // Clase is always filtered, so Cols.Clase must be set before this call.
                sSQL.Where(new TField("I", "Clase"), OperadoresFiltros.Igual, new TValue(Cols.Clase));

                // Ordering by the NomCompleto alias first, then by income or deduction ID and
                // name, keeps each employee's lines together.
                sSQL.OrdenBy("", "NomCompleto", TipoOrden.Ascendente);
                sSQL.OrdenBy(new TField("I", "ID"), TipoOrden.Ascendente);
                sSQL.OrdenBy(new TField("I", "Nombre"), TipoOrden.Ascendente);
                

                if (sSQL.Open())
                {
                    if (sSQL.RowCount > 0)
                    {
                        _Eof = false;
                        Clear();
                        _Data.Tables.Add(sSQL.Data);
                        Record_Load_List();
                        return true;
                    }
                    else
                    {
                        MsgError = "No hay datos por mostrar";
                        return false;
                    }
                }

                Mensajes.Metodos.Save_Msg(this, sSQL.MSG_Error, "Listar");
                MsgError = sSQL.MSG_Error;
                return false;
            }
            catch (Exception ex)
            {
                Mensajes.Metodos.Save_Msg(this, ex.Message, "Listar");
                MsgError = ex.Message;
                return false;
            }
        }


        /// <summary>
        /// Builds one record per row of the first table in _Data. Because Record_Col also assigns
        /// Cols, after the loop Cols is the same object as the last item of ColsList, so editing
        /// Cols also changes that list entry.
        /// </summary>
        private void Record_Load_List()
        {    
            foreach (DataRow item in _Data.Tables[0].Rows)
            {
                TRegIngDedTemporales vCols = new TRegIngDedTemporales();
                vCols = Record_Col(item);                    
                ColsList.Add(vCols);
            }
        }

        /// <summary>
        /// Used only by ListKey. It reads just the first row, so any further matching rows are
        /// ignored.
        /// </summary>
        private void Record_Load()
        {
            Cols = new TRegIngDedTemporales();
            Cols = Record_Col(_Data.Tables[0].Rows[0]);            
        }


        /// <summary>
        /// Each call also replaces this.Cols with the record it returns. Field with a value type
        /// throws InvalidCastException when the column holds DBNull. A null in any int, decimal,
        /// bool or DateTime column therefore aborts the whole load, and the calling method's catch
        /// returns false. String columns come back as null instead.
        /// </summary>
        private TRegIngDedTemporales Record_Col(System.Data.DataRow pItem)
        {
            Cols = new TRegIngDedTemporales();
            Cols.Empresa = pItem.Field<int>("Empresa");
            Cols.Empleado = pItem.Field<int>("Empleado");
            Cols.IngresoDeduccion = pItem.Field<int>("IngresoDeduccion");
            Cols.Tipo = pItem.Field<string>("Tipo");
            Cols.IndPorcMonto = pItem.Field<string>("IndPorcMonto");
            Cols.Porcentaje = pItem.Field<decimal>("Porcentaje");
            Cols.Cantidad = pItem.Field<decimal>("Cantidad");
            Cols.Monto = pItem.Field<decimal>("Monto");
            Cols.Prioridad = pItem.Field<int>("Prioridad");
            Cols.Vigencia = pItem.Field<int>("Vigencia");
            // Corte_Realizado is read as a bool here, while Eliminar compares the same column with
            // 0.
            Cols.Corte_Realizado = pItem.Field<bool>("Corte_Realizado");
            Cols.Usuario_Modifica = pItem.Field<string>("Usuario_Modifica");
            Cols.Usuario_Fecha_Actualiza = pItem.Field<DateTime>("Usuario_Fecha_Actualiza");
            Cols.NomCompleto = pItem.Field<string>("NomCompleto");
            Cols.NomIngreso = pItem.Field<string>("NomIngreso");                        
            Cols.IdGrid = pItem.Field<int>("IdGrid");
            Cols.NombreGrid = pItem.Field<string>("NombreGrid");

            return Cols;
        }

        /// <summary>
        /// Returns the first column of the first row of the procedure's result, or -1 on any
        /// failure. Callers must treat -1 as an error, not as a number.
        /// </summary>
        public int Next_Identity()
        {
            try
            {
                int vConsecutivo = -1;
                WELVAVEX.AccesoDatos.TStoreProcedure Proced = new WELVAVEX.AccesoDatos.TStoreProcedure(base._Transaccion.Conexion);
                // ResultData is set before Execute, and the code below reads the outcome from
                // Proced.Data.
                Proced.ResultData = true;
                if (Proced.Execute())
                {
                    Proced.Data.TableName = "Consecutivo";
                    // The result table is kept in _Data under the name Consecutivo. Table names in
                    // a DataSet must be unique, so if _Data already holds a table with that name,
                    // Add throws and the catch returns -1. An empty result also throws at Rows[0]
                    // and ends the same way.
                    _Data.Tables.Add(Proced.Data);
                    vConsecutivo = Proced.Data.Rows[0].Field<int>(0);
                }
                else
                {
                    // This path stores the error in MsgError without calling Save_Msg, unlike the
                    // catch below.
                    MsgError = Proced.MSG_Error;
                    vConsecutivo = -1;
                }
                return vConsecutivo;
            }
            catch (Exception ex)
            {
                Mensajes.Metodos.Save_Msg(this, ex.Message, "Next_Identity");
                MsgError = ex.Message;
                return -1;
            }
        }

    }
}

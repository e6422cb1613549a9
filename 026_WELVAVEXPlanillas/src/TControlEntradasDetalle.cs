/*
 * Reads and writes rows of the RM_Control_Entradas_Detalle table through the AccesoDatos query,
 * insert, update, delete and stored-procedure builders, all bound to the connection of the
 * inherited _Transaccion. Single-row operations take their values and their five-column key (ID,
 * Empresa, Sucursal, Empleado, Fecha) from Cols, so a caller fills Cols before calling Guardar,
 * Modificar, Eliminar or ListKey. Reads place the result table in the inherited _Data and map each
 * row through Record_Col, into Cols for ListKey or into ColsList for Listar. Each data method
 * catches exceptions, logs them with Mensajes.Metodos.Save_Msg under its own name, copies the text
 * to MsgError and reports failure as false or -1 instead of throwing.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;

namespace WELVAVEX.Planillas
{
    /// <summary>
    /// Uses _Transaccion, _Data, _Eof, Clear and MsgError without declaring them, so these come
    /// from TManagerTable and are shared by every method here.
    /// </summary>
    public class TControlEntradasDetalle : AccesoTablas.TManagerTable
    {
        /// <summary>
        /// Acceso al registro del Control de Entradas detalle
        /// </summary>
        public AccesoTablas.TRegControlEntradasDetalle Cols { get; set; }

        /// <summary>
        /// Acceso a la lista de registros del Control de Entradas detalle
        /// </summary>
        public List<AccesoTablas.TRegControlEntradasDetalle> ColsList { get; set; }

        /// <summary>
        /// Constructor de la clase Control de Entradas detalle
        /// </summary>
        /// <param name="pConexion">Conexión a la base de datos</param>
        public TControlEntradasDetalle(AccesoDatos.Acceso_Generico pConexion)
            : base(pConexion)
        {
            // Both holders exist from construction, so a caller can fill Cols or read ColsList
            // before any query; a new instance's ColsList stays empty until a Listar finds rows.
            Cols = new AccesoTablas.TRegControlEntradasDetalle();
            ColsList = new List<AccesoTablas.TRegControlEntradasDetalle>();
            MsgError = "";
        }

        /// <summary>
        /// Modifica los datos de un Control de Entradas detalle
        /// </summary>
        /// <returns>Verdadero si el Control de Entradas detalle es modificado satisfactoriamente</returns>
        public bool Modificar()
        {
            try
            {
                bool Resultado = true;
                // The update is built on the connection of the current _Transaccion, so it runs
                // inside whatever transaction that object holds.
                AccesoDatos.TUpdate Modificar = new AccesoDatos.TUpdate(_Transaccion.Conexion);

                Modificar.Table = "RM_Control_Entradas_Detalle";

                // Only the nine non-key columns are set; the key columns appear only in the
                // filters below, so this call cannot move a row to a different key.
                Modificar.SetValue("HorasExtra", new AccesoDatos.TValue(Cols.HorasExtra));
                Modificar.SetValue("HorasNoLab", new AccesoDatos.TValue(Cols.HorasNoLab));
                Modificar.SetValue("HorasDobles", new AccesoDatos.TValue(Cols.HorasDobles));
                Modificar.SetValue("Feriado", new AccesoDatos.TValue(Cols.Feriado));
                Modificar.SetValue("HorasCalc", new AccesoDatos.TValue(Cols.HorasCalc));
                Modificar.SetValue("HorasJornada", new AccesoDatos.TValue(Cols.HorasJornada));
                Modificar.SetValue("Diferencia", new AccesoDatos.TValue(Cols.Diferencia));
                Modificar.SetValue("DiferenciaMod", new AccesoDatos.TValue(Cols.DiferenciaMod));
                Modificar.SetValue("Estado", new AccesoDatos.TValue(Cols.Estado));

                // The row is chosen by five equality filters on ID, Empresa, Sucursal, Empleado
                // and Fecha, so every one of these must be set in Cols before calling.
                Modificar.Where(new AccesoDatos.TField("ID"), AccesoDatos.OperadoresFiltros.Igual, new AccesoDatos.TValue(Cols.ID));
                Modificar.Where(new AccesoDatos.TField("Empresa"), AccesoDatos.OperadoresFiltros.Igual, new AccesoDatos.TValue(Cols.Empresa));
                Modificar.Where(new AccesoDatos.TField("Sucursal"), AccesoDatos.OperadoresFiltros.Igual, new AccesoDatos.TValue(Cols.Sucursal));
                Modificar.Where(new AccesoDatos.TField("Empleado"), AccesoDatos.OperadoresFiltros.Igual, new AccesoDatos.TValue(Cols.Empleado));
                Modificar.Where(new AccesoDatos.TField("Fecha"), AccesoDatos.OperadoresFiltros.Igual, new AccesoDatos.TValue(Cols.Fecha));

                // When Execute reports failure, the builder's error is logged and copied to
                // MsgError; otherwise Resultado stays true.
                if (!Modificar.Execute())
                {
                    Mensajes.Metodos.Save_Msg(this, Modificar.MSG_Error, "Modificar");
                    MsgError = Modificar.MSG_Error;
                    Resultado = false;
                }

                return Resultado;
            }
            catch (Exception ex)
            {
                Mensajes.Metodos.Save_Msg(this, ex.Message, "Modificar");
                MsgError = ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Elimina los datos de un Control de Entradas detalle
        /// </summary>
        /// <returns>Verdadero si el Control de Entradas detalle es eliminado satisfactoriamente</returns>
        public bool Eliminar()
        {
            try
            {
                bool Resultado = true;
                // The delete uses the same five-column key as Modificar, taken from Cols.
                AccesoDatos.TDelete Eliminar = new AccesoDatos.TDelete(_Transaccion.Conexion);
                Eliminar.Table = "RM_Control_Entradas_Detalle";

                Eliminar.Where(new AccesoDatos.TField("ID"), AccesoDatos.OperadoresFiltros.Igual, new AccesoDatos.TValue(Cols.ID));
                Eliminar.Where(new AccesoDatos.TField("Empresa"), AccesoDatos.OperadoresFiltros.Igual, new AccesoDatos.TValue(Cols.Empresa));
                Eliminar.Where(new AccesoDatos.TField("Sucursal"), AccesoDatos.OperadoresFiltros.Igual, new AccesoDatos.TValue(Cols.Sucursal));
                Eliminar.Where(new AccesoDatos.TField("Empleado"), AccesoDatos.OperadoresFiltros.Igual, new AccesoDatos.TValue(Cols.Empleado));
                Eliminar.Where(new AccesoDatos.TField("Fecha"), AccesoDatos.OperadoresFiltros.Igual, new AccesoDatos.TValue(Cols.Fecha));

                if (!Eliminar.Execute())
                {
                    Mensajes.Metodos.Save_Msg(this, Eliminar.MSG_Error, "Eliminar");
                    MsgError = Eliminar.MSG_Error;
                    Resultado = false;
                }

                return Resultado;
            }
            catch (Exception ex)
            {
                Mensajes.Metodos.Save_Msg(this, ex.Message, "Eliminar");
                MsgError = ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Obtiene un registro de Control de Entradas detalle
        /// </summary>
        /// <returns>Verdadero si se obtiene el Control de Entradas detalle satisfactoriamente</returns>
        public bool ListKey()
        {
            try
            {
                AccesoDatos.TQuery Consulta = new AccesoDatos.TQuery(_Transaccion.Conexion);
                // These fourteen columns are the ones Record_Col reads by name; a column dropped
                // from this list makes DataRow.Field throw ArgumentException when the row is
                // mapped.
                Consulta.Selected(new AccesoDatos.TField("A", "ID"));
                Consulta.Selected(new AccesoDatos.TField("A", "Empresa"));
                Consulta.Selected(new AccesoDatos.TField("A", "Sucursal"));
                Consulta.Selected(new AccesoDatos.TField("A", "Empleado"));
                Consulta.Selected(new AccesoDatos.TField("A", "Fecha"));
                Consulta.Selected(new AccesoDatos.TField("A", "HorasExtra"));
                Consulta.Selected(new AccesoDatos.TField("A", "HorasNoLab"));
                Consulta.Selected(new AccesoDatos.TField("A", "HorasDobles"));
                Consulta.Selected(new AccesoDatos.TField("A", "Feriado"));
                Consulta.Selected(new AccesoDatos.TField("A", "HorasCalc"));
                Consulta.Selected(new AccesoDatos.TField("A", "HorasJornada"));
                Consulta.Selected(new AccesoDatos.TField("A", "Diferencia"));
                Consulta.Selected(new AccesoDatos.TField("A", "DiferenciaMod"));
                Consulta.Selected(new AccesoDatos.TField("A", "Estado"));

                Consulta.From(new AccesoDatos.TFrom("RM_Control_Entradas_Detalle", "A", true));

                // Unlike Listar, this filter includes Fecha, so Cols must carry the full key of
                // the wanted row.
                Consulta.Where(new AccesoDatos.TField("A", "ID"), AccesoDatos.OperadoresFiltros.Igual, new AccesoDatos.TValue(Cols.ID));
                Consulta.Where(new AccesoDatos.TField("A", "Empresa"), AccesoDatos.OperadoresFiltros.Igual, new AccesoDatos.TValue(Cols.Empresa));
                Consulta.Where(new AccesoDatos.TField("A", "Sucursal"), AccesoDatos.OperadoresFiltros.Igual, new AccesoDatos.TValue(Cols.Sucursal));
                Consulta.Where(new AccesoDatos.TField("A", "Empleado"), AccesoDatos.OperadoresFiltros.Igual, new AccesoDatos.TValue(Cols.Empleado));
                Consulta.Where(new AccesoDatos.TField("A", "Fecha"), AccesoDatos.OperadoresFiltros.Igual, new AccesoDatos.TValue(Cols.Fecha));

                if (Consulta.Open())
                {
                    // A query that opens but finds no rows is logged with a fixed text, while
                    // MsgError receives the builder's MSG_Error rather than that text.
                    if (Consulta.RowCount > 0)
                    {
                        // On a hit, _Eof is cleared, Clear runs, the result table is added to
                        // _Data and Record_Load copies the first row into Cols.
                        _Eof = false;
                        Clear();
                        _Data.Tables.Add(Consulta.Data);
                        Record_Load();
                        return true;
                    }
                    else
                    {
                        Mensajes.Metodos.Save_Msg(this, "No se encontró el registro", "ListKey");
                        MsgError = Consulta.MSG_Error;
                        return false;
                    }
                }
                else
                {
                    // A failure to open the query is logged and its error copied; Cols is left as
                    // it was.
                    Mensajes.Metodos.Save_Msg(this, Consulta.MSG_Error, "ListKey");
                    MsgError = Consulta.MSG_Error;
                    return false;
                }
            }
            catch (Exception ex)
            {
                Mensajes.Metodos.Save_Msg(this, ex.Message, "ListKey");
                MsgError = ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Crea un registro de Control de Entradas detalle
        /// </summary>
        /// <returns>Verdadero si el Control de Entradas detalle es guardado satisfactoriamente</returns>
        public bool Guardar()
        {
            try
            {
                bool Resultado = true;
                AccesoDatos.TInsert Agregar = new AccesoDatos.TInsert(_Transaccion.Conexion);
                Agregar.Table = "RM_Control_Entradas_Detalle";
                // ID is written exactly as found in Cols; the insert does not generate it, so the
                // caller must supply a value that is not already taken.
                Agregar.Into("ID", new AccesoDatos.TValue(Cols.ID));
                Agregar.Into("Empresa", new AccesoDatos.TValue(Cols.Empresa));
                Agregar.Into("Sucursal", new AccesoDatos.TValue(Cols.Sucursal));
                Agregar.Into("Empleado", new AccesoDatos.TValue(Cols.Empleado));
                Agregar.Into("Fecha", new AccesoDatos.TValue(Cols.Fecha));
                Agregar.Into("HorasExtra", new AccesoDatos.TValue(Cols.HorasExtra));
                Agregar.Into("HorasNoLab", new AccesoDatos.TValue(Cols.HorasNoLab));
                Agregar.Into("HorasDobles", new AccesoDatos.TValue(Cols.HorasDobles));
                Agregar.Into("Feriado", new AccesoDatos.TValue(Cols.Feriado));
                Agregar.Into("HorasCalc", new AccesoDatos.TValue(Cols.HorasCalc));
                Agregar.Into("HorasJornada", new AccesoDatos.TValue(Cols.HorasJornada));
                Agregar.Into("Diferencia", new AccesoDatos.TValue(Cols.Diferencia));
                Agregar.Into("DiferenciaMod", new AccesoDatos.TValue(Cols.DiferenciaMod));
                Agregar.Into("Estado", new AccesoDatos.TValue(Cols.Estado));

                // Same failure handling as Modificar: log, copy the builder error, return false.
                if (!Agregar.Execute())
                {
                    Mensajes.Metodos.Save_Msg(this, Agregar.MSG_Error, "Guardar");
                    MsgError = Agregar.MSG_Error;
                    Resultado = false;
                }

                return Resultado;
            }
            catch (Exception ex)
            {
                Mensajes.Metodos.Save_Msg(this, ex.Message, "Guardar");
                MsgError = ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Obtiene una lista de registros de Control de Entradas detalle
        /// </summary>
        /// <param name="pParam">Campos de relación de Control de Entradas detalle</param>
        /// <returns>Verdadero si se obtiene la lista del Control de Entradas detalle satisfactoriamente</returns>
        public bool Listar(AccesoTablas.ParamFilter pParam)
        {
            try
            {
                AccesoDatos.TQuery Consulta = new AccesoDatos.TQuery(_Transaccion.Conexion);

                Consulta.Selected(new AccesoDatos.TField("A", "ID"));
                Consulta.Selected(new AccesoDatos.TField("A", "Empresa"));
                Consulta.Selected(new AccesoDatos.TField("A", "Sucursal"));
                Consulta.Selected(new AccesoDatos.TField("A", "Empleado"));
                Consulta.Selected(new AccesoDatos.TField("A", "Fecha"));
                Consulta.Selected(new AccesoDatos.TField("A", "HorasExtra"));
                Consulta.Selected(new AccesoDatos.TField("A", "HorasNoLab"));
                Consulta.Selected(new AccesoDatos.TField("A", "HorasDobles"));
                Consulta.Selected(new AccesoDatos.TField("A", "Feriado"));
                Consulta.Selected(new AccesoDatos.TField("A", "HorasCalc"));
                Consulta.Selected(new AccesoDatos.TField("A", "HorasJornada"));
                Consulta.Selected(new AccesoDatos.TField("A", "Diferencia"));
                Consulta.Selected(new AccesoDatos.TField("A", "DiferenciaMod"));
                Consulta.Selected(new AccesoDatos.TField("A", "Estado"));

                Consulta.From(new AccesoDatos.TFrom("RM_Control_Entradas_Detalle", "A", true));

                // Each filter is added only when its value is above zero, so zero means no
                // restriction on that column. Example: Empresa = 2, Sucursal = 5, Id = 0, Empleado
                // = 0 gives every row of company 2, branch 5, for all employees and dates; all
                // four at zero returns the whole table. Fecha is never filtered here.
                if (pParam.Id > 0) Consulta.Where(new AccesoDatos.TField("A", "ID"), AccesoDatos.OperadoresFiltros.Igual, new AccesoDatos.TValue(pParam.Id));
                if (pParam.Empresa > 0) Consulta.Where(new AccesoDatos.TField("A", "Empresa"), AccesoDatos.OperadoresFiltros.Igual, new AccesoDatos.TValue(pParam.Empresa));
                if (pParam.Sucursal > 0) Consulta.Where(new AccesoDatos.TField("A", "Sucursal"), AccesoDatos.OperadoresFiltros.Igual, new AccesoDatos.TValue(pParam.Sucursal));
                if (pParam.Empleado > 0) Consulta.Where(new AccesoDatos.TField("A", "Empleado"), AccesoDatos.OperadoresFiltros.Igual, new AccesoDatos.TValue(pParam.Empleado));

                if (Consulta.Open())
                {
                    // With no rows only MsgError is set; nothing is logged and ColsList keeps
                    // whatever an earlier successful call left in it.
                    if (Consulta.RowCount > 0)
                    {
                        // The result table goes into _Data after Clear, and Record_Load_List walks
                        // Tables[0] of _Data.
                        _Eof = false;
                        Clear();
                        _Data.Tables.Add(Consulta.Data);
                        Record_Load_List();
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
                    // An open failure is logged and copied; ColsList is not touched.
                    Mensajes.Metodos.Save_Msg(this, Consulta.MSG_Error, "Listar");
                    MsgError = Consulta.MSG_Error;
                    return false;
                }
            }
            catch (Exception ex)
            {
                Mensajes.Metodos.Save_Msg(this, ex.Message, "Listar");
                MsgError = ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Lee los datos de un registro
        /// </summary>
        private void Record_Load_List()
        {
            // ColsList is cleared before the rows are appended, so a second Listar on the same
            // instance returns only the entries from its own call.
            ColsList.Clear();
            // One entry per returned row, in the order the query returned them.
            foreach (System.Data.DataRow Item in _Data.Tables[0].Rows)
            {
                AccesoTablas.TRegControlEntradasDetalle Colum = new AccesoTablas.TRegControlEntradasDetalle();
                // Record_Col returns a new object for each row, so list entries are distinct; it
                // also assigns Cols, so after a successful Listar, Cols holds the values of the
                // last row.
                Colum = Record_Col(Item);
                ColsList.Add(Colum);
            }
        }

        /// <summary>
        /// Obtiene el registro
        /// </summary>
        private void Record_Load()
        {
            // Only row 0 is mapped; if the key filters ever matched more than one row, the others
            // would be ignored.
            Cols = new AccesoTablas.TRegControlEntradasDetalle();
            Cols = Record_Col(_Data.Tables[0].Rows[0]);
        }

        /// <summary>
        /// Obtiene los datos de un registro
        /// </summary>
        /// <param name="pItem">Campos de Control de Entradas detalle</param>
        private AccesoTablas.TRegControlEntradasDetalle Record_Col(System.Data.DataRow pItem)
        {
            // Cols itself is replaced here, which is why Record_Load and Record_Load_List both
            // change Cols as a side effect.
            Cols = new AccesoTablas.TRegControlEntradasDetalle();
            // DataRow.Field needs the stored type to match exactly, for example a bigint column
            // for ID; a DBNull in any value-type column throws InvalidCastException, which the
            // calling method's catch turns into a false result.
            Cols.ID = pItem.Field<long>("ID");
            Cols.Empresa = pItem.Field<int>("Empresa");
            Cols.Sucursal = pItem.Field<int>("Sucursal");
            Cols.Empleado = pItem.Field<int>("Empleado");
            // Fecha is part of the key and is later used as an equality filter by Modificar,
            // Eliminar and ListKey, so the value read here must be kept unchanged for those calls
            // to find the row again.
            Cols.Fecha = pItem.Field<DateTime>("Fecha");
            Cols.HorasExtra = pItem.Field<decimal>("HorasExtra");
            Cols.HorasNoLab = pItem.Field<decimal>("HorasNoLab");
            Cols.HorasDobles = pItem.Field<decimal>("HorasDobles");
            Cols.Feriado = pItem.Field<bool>("Feriado");
            // HorasCalc and HorasJornada are read as DateTime, while the other hour fields are
            // decimal; the record properties and table columns must keep these types.
            Cols.HorasCalc = pItem.Field<DateTime>("HorasCalc");
            Cols.HorasJornada = pItem.Field<DateTime>("HorasJornada");
            Cols.Diferencia = pItem.Field<decimal>("Diferencia");
            Cols.DiferenciaMod = pItem.Field<decimal>("DiferenciaMod");
            // Estado is the only reference-type field, so a DBNull here becomes null instead of
            // throwing.
            Cols.Estado = pItem.Field<string>("Estado");
            return Cols;
        }

        /// <summary>
        /// Obtiene el siguiente consecutivo de las detalles de Control de Entradas
        /// </summary>
        /// <returns>Código del Control de Entradas detalle</returns>
        public int Next_Identity()
        {
            try
            {
                // -1 is the failure value returned by both the error branch and the catch.
                int Resultado = -1;
                AccesoDatos.TStoreProcedure Consulta = new AccesoDatos.TStoreProcedure(_Transaccion.Conexion);
                Consulta.ResultData = true;
                // PL_Consecutivo is run with no parameters; ResultData asks for its result set to
                // be returned in Consulta.Data.
                Consulta.SpName = "PL_Consecutivo";

                if (Consulta.Execute())
                {
                    // The result is named "Consecutivo" and kept in _Data. A table with that
                    // name left from an earlier call is removed first, so the add does not raise
                    // a duplicate-name exception.
                    Consulta.Data.TableName = "Consecutivo";
                    if (_Data.Tables.Contains("Consecutivo")) _Data.Tables.Remove("Consecutivo");
                    _Data.Tables.Add(Consulta.Data);
                    // The value is the first column of the first row read as int; an empty result
                    // throws IndexOutOfRangeException and a non-int column throws
                    // InvalidCastException, and both end in the catch returning -1.
                    Resultado = Consulta.Data.Rows[0].Field<int>(0);
                }
                else
                {
                    // This failure path only sets MsgError; unlike the catch below, it does not
                    // call Save_Msg.
                    MsgError = Consulta.MSG_Error;
                    Resultado = -1;
                }

                return Resultado;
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

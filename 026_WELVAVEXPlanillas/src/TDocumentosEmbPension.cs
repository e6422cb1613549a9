/*
 * Stores and reads documents attached to an employee's garnishment or pension record in
 * PL_DocumentosEmbPension. Rows are keyed by Empresa, Empleado, Documento_Nombre and
 * Numero_Pension. Callers fill Cols before calling Guardar, Modificar, Eliminar or ListKey.
 * ListKey loads the matching row back into Cols, and Listar applies optional filters and appends
 * the rows to ColsList. Both read methods place the query result in the inherited _Data and map
 * rows through Record_Col. Every method returns false on failure and sets MsgError; most failures
 * are also logged with Metodos.Save_Msg.
 */
using System;
using System.Collections.Generic;
using System.Data;
using WELVAVEX.AccesoDatos;
using WELVAVEX.AccesoTablas;
using WELVAVEX.Mensajes;

namespace WELVAVEX.Planillas
{
    public class TDocumentosEmbPension : TManagerTable
    {
        /// <summary>
        /// Holds the key and values used by the write and key-read methods; Record_Col also
        /// overwrites it, so after Listar it holds the last row listed.
        /// </summary>
        public TRegDocumentosEmbPension Cols { get; set; }
        /// <summary>
        /// Created only in the constructor and only ever appended to, so repeated Listar calls on
        /// one instance add to the earlier results unless the caller replaces the list.
        /// </summary>
        public List<TRegDocumentosEmbPension> ColsList { get; set; }
        public TDocumentosEmbPension(Acceso_Generico pConexion)
            : base(pConexion)
        {
            Cols = new TRegDocumentosEmbPension();
            ColsList = new List<TRegDocumentosEmbPension>();
            MsgError = "";
        }

        #region Modificar
        /// <summary>
        /// Overwrites every non-key column, including the creation date and user, with the values
        /// in Cols for the row matching all four keys. Loading the row with ListKey first keeps the
        /// creation data intact.
        /// </summary>
        public bool Modificar()
        {
            try
            {
                bool Result = true;
                TUpdate _Qry = new TUpdate(_Transaccion.Conexion);
                _Qry.Table = "PL_DocumentosEmbPension";
                _Qry.SetValue("Documento_Estado", new TValue(Cols.Documento_Estado));
                _Qry.SetValue("Documento_Descripcion", new TValue(Cols.Documento_Descripcion));
                _Qry.SetValue("Documento_Ubicacion", new TValue(Cols.Documento_Ubicacion));
                _Qry.SetValue("Documento_Fecha_Creacion", new TValue(Cols.Documento_Fecha_Creacion));
                _Qry.SetValue("Documento_Usuario_Creacion", new TValue(Cols.Documento_Usuario_Creacion));
                _Qry.SetValue("Documento_Fecha_Inactiva", new TValue(Cols.Documento_Fecha_Inactiva));
                _Qry.SetValue("Documento_Usuario_Inactiva", new TValue(Cols.Documento_Usuario_Inactiva));
                _Qry.SetValue("Documento_Motivo_Anula", new TValue(Cols.Documento_Motivo_Anula));
                _Qry.SetValue("Documento_Ubicacion_Guardado", new TValue(Cols.Documento_Ubicacion_Guardado));
                _Qry.Where(new TField("Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));
                _Qry.Where(new TField("Empleado"), OperadoresFiltros.Igual, new TValue(Cols.Empleado));
                _Qry.Where(new TField("Documento_Nombre"), OperadoresFiltros.Igual, new TValue(Cols.Documento_Nombre));
                _Qry.Where(new TField("Numero_Pension"), OperadoresFiltros.Igual, new TValue(Cols.Numero_Pension));
                // A failed execute is logged under the method name and its driver message is
                // copied to MsgError before returning false.
                if (!_Qry.Execute())
                {
                    Metodos.Save_Msg(this, _Qry.MSG_Error, "Modificar");
                    MsgError = _Qry.MSG_Error;
                    Result = false;
                }
                return Result;
            }
            catch (Exception ex)
            {
                Metodos.Save_Msg(this, ex.Message, "Modificar");
                MsgError = ex.Message;
                return false;
            }
        }
        #endregion

        #region Eliminar
        /// <summary>
        /// Deletes by the same four-column key as Modificar, so at most the rows sharing that full
        /// key are removed.
        /// </summary>
        public bool Eliminar()
        {
            try
            {
                bool Result = true;
                TDelete _Qry = new TDelete(_Transaccion.Conexion);
                _Qry.Table = "PL_DocumentosEmbPension";
                _Qry.Where(new TField("Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));
                _Qry.Where(new TField("Empleado"), OperadoresFiltros.Igual, new TValue(Cols.Empleado));
                _Qry.Where(new TField("Documento_Nombre"), OperadoresFiltros.Igual, new TValue(Cols.Documento_Nombre));
                _Qry.Where(new TField("Numero_Pension"), OperadoresFiltros.Igual, new TValue(Cols.Numero_Pension));
                if (!_Qry.Execute())
                {
                    Metodos.Save_Msg(this, _Qry.MSG_Error, "Eliminar");
                    MsgError = _Qry.MSG_Error;
                    Result = false;
                }
                return Result;
            }
            catch (Exception ex)
            {
                Metodos.Save_Msg(this, ex.Message, "Eliminar");
                MsgError = ex.Message;
                return false;
            }
        }
        #endregion

        #region ListKey
        /// <summary>
        /// Reads one document by its full key; on success Cols is replaced with the row's values,
        /// and on no match or error it returns false with Cols left as the caller set it.
        /// </summary>
        public bool ListKey()
        {
            try
            {
                TQuery _Qry = new TQuery(_Transaccion.Conexion);
                _Qry.Selected(new TField("A", "Empresa"));
                _Qry.Selected(new TField("A", "Empleado"));
                _Qry.Selected(new TField("A", "Documento_Nombre"));
                _Qry.Selected(new TField("A", "Numero_Pension"));
                _Qry.Selected(new TField("A", "Documento_Estado"));
                _Qry.Selected(new TField("A", "Documento_Descripcion"));
                _Qry.Selected(new TField("A", "Documento_Ubicacion"));
                _Qry.Selected(new TField("A", "Documento_Fecha_Creacion"));
                _Qry.Selected(new TField("A", "Documento_Usuario_Creacion"));
                _Qry.Selected(new TField("A", "Documento_Fecha_Inactiva"));
                _Qry.Selected(new TField("A", "Documento_Usuario_Inactiva"));
                _Qry.Selected(new TField("A", "Documento_Motivo_Anula"));
                _Qry.Selected(new TField("A", "Documento_Ubicacion_Guardado"));
                _Qry.From(new TFrom("PL_DocumentosEmbPension", "A", true));
                _Qry.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));
                _Qry.Where(new TField("A", "Empleado"), OperadoresFiltros.Igual, new TValue(Cols.Empleado));
                _Qry.Where(new TField("A", "Documento_Nombre"), OperadoresFiltros.Igual, new TValue(Cols.Documento_Nombre));
                _Qry.Where(new TField("A", "Numero_Pension"), OperadoresFiltros.Igual, new TValue(Cols.Numero_Pension));
                if (_Qry.Open())
                {
                    if (_Qry.RowCount > 0)
                    {
                        // Record_Load reads _Data.Tables[0], so the result table is added right
                        // after Clear and before the load; reversing these steps would map a
                        // different table or none.
                        _Eof = false;
                        Clear();
                        _Data.Tables.Add(_Qry.Data);
                        Record_Load();
                        return true;
                    }
                    else
                    {
                        // No match is logged with a fixed text, but MsgError takes the query's
                        // MSG_Error.
                        Metodos.Save_Msg(this, "No se encontró el registro", "ListKey");
						MsgError = _Qry.MSG_Error;
         	            return false; 
                    }
                }
                else
                {
                    Metodos.Save_Msg(this, _Qry.MSG_Error, "ListKey");
         	        MsgError = _Qry.MSG_Error;
                    return false;
                }
            }
            catch (Exception ex)
            {
                Metodos.Save_Msg(this, ex.Message, "ListKey");
                MsgError = ex.Message;
                return false;
            }
        }

        #endregion

        #region Guardar
        /// <summary>
        /// Inserts the key, description, locations and creation date. The date comes from TGetDate
        /// at insert time rather than from Cols, and state, creating user and inactivation columns
        /// are not written, so they get whatever the table gives them.
        /// </summary>
        public bool Guardar()
        {
            try
            {
                bool Result = true;
                TInsert _Qry = new TInsert(_Transaccion.Conexion);
                _Qry.Table = "PL_DocumentosEmbPension";
                _Qry.Into("Empresa", new TValue(Cols.Empresa));
                _Qry.Into("Empleado", new TValue(Cols.Empleado));
                _Qry.Into("Documento_Nombre", new TValue(Cols.Documento_Nombre));
                _Qry.Into("Numero_Pension", new TValue(Cols.Numero_Pension));
                _Qry.Into("Documento_Descripcion", new TValue(Cols.Documento_Descripcion));
                _Qry.Into("Documento_Ubicacion", new TValue(Cols.Documento_Ubicacion));
                _Qry.Into("Documento_Fecha_Creacion", new TGetDate());
                _Qry.Into("Documento_Ubicacion_Guardado", new TValue(Cols.Documento_Ubicacion_Guardado));
                if (!_Qry.Execute())
                {
                    Metodos.Save_Msg(this, _Qry.MSG_Error, "Guardar");
                    MsgError = _Qry.MSG_Error;
                    Result = false;
                }
                return Result;
            }
            catch (Exception ex)
            {
                Metodos.Save_Msg(this, ex.Message, "Guardar");
                MsgError = ex.Message;
                return false;
            }
        }
        #endregion

        #region Listar
        /// <summary>
        /// Lists documents joined to their employee and to PL_EmbargosPensiones, where
        /// Numero_Pension matches AP.Embargo. Both joins are inner, so a document with no matching
        /// employee or pension row is left out. Results are appended to ColsList.
        /// </summary>
        public bool Listar(ParamFilter pParam)
        {
            try
            {
                TJoin jEmpleado = new TJoin(TTipoJoin.Inner, "PL_Empleados", "E");
                jEmpleado.Where(new TField("DEP", "Empresa"), OperadoresFiltros.Igual, new TField("E", "Empresa"));
                jEmpleado.Where(new TField("DEP", "Empleado"), OperadoresFiltros.Igual, new TField("E", "Empleado"));

                TJoin jPensiones = new TJoin(TTipoJoin.Inner, "PL_EmbargosPensiones", "AP");
                jPensiones.Where(new TField("DEP", "Empresa"), OperadoresFiltros.Igual, new TField("AP", "Empresa"));
                jPensiones.Where(new TField("DEP", "Numero_Pension"), OperadoresFiltros.Igual, new TField("AP", "Embargo"));

                TQuery _Qry = new TQuery(_Transaccion.Conexion);
                _Qry.Selected(new TField("DEP", "Empresa"));
                _Qry.Selected(new TField("DEP", "Empleado"));
                _Qry.Selected(new TField("DEP", "Documento_Nombre"));
                _Qry.Selected(new TField("DEP", "Numero_Pension"));
                _Qry.Selected(new TField("DEP", "Documento_Estado"));
                _Qry.Selected(new TField("DEP", "Documento_Descripcion"));
                _Qry.Selected(new TField("DEP", "Documento_Ubicacion"));
                _Qry.Selected(new TField("DEP", "Documento_Fecha_Creacion"));
                _Qry.Selected(new TField("DEP", "Documento_Usuario_Creacion"));
                _Qry.Selected(new TField("DEP", "Documento_Fecha_Inactiva"));
                _Qry.Selected(new TField("DEP", "Documento_Usuario_Inactiva"));
                _Qry.Selected(new TField("DEP", "Documento_Motivo_Anula"));
                _Qry.Selected(new TField("DEP", "Documento_Ubicacion_Guardado"));
                // NomCompleto is the trimmed Apellido1 and Apellido2 joined by a space, then a
                // space and the trimmed Nombre, giving "Apellido1 Apellido2 Nombre".
                _Qry.Selected(new TConcat(new TConcat(new TTrim(new TField("E", "Apellido1")), new TTrim(new TField("E", "Apellido2")), " "), new TTrim(new TField("E", "Nombre")), "NomCompleto", " "));

                _Qry.From(new TFrom("PL_DocumentosEmbPension", "DEP", true));
                _Qry.From(jEmpleado);
                _Qry.From(jPensiones);

                // Numeric filters apply only when positive and text filters only when non-empty,
                // so an unset ParamFilter lists every document.
                if (pParam.Empresa > 0)
                {
                    _Qry.Where(new TField("DEP", "Empresa"), OperadoresFiltros.Igual, new TValue(pParam.Empresa));
                }

                if (pParam.Empleado > 0)
                {
                    _Qry.Where(new TField("DEP", "Empleado"), OperadoresFiltros.Igual, new TValue(pParam.Empleado));
                }

                if (pParam.Nombre != null && pParam.Nombre != "")
                {
                    _Qry.Where(new TField("DEP", "Documento_Nombre"), OperadoresFiltros.Igual, new TValue(pParam.Nombre));
                }

                // Numero is parsed with int.Parse only to test that it is positive. Text that is
                // not a number throws, which is caught and returns false, while the filter itself
                // compares with the string value.
                if (pParam.Numero != null && pParam.Numero != "" && int.Parse(pParam.Numero) > 0)
                {
                    _Qry.Where(new TField("DEP", "Numero_Pension"), OperadoresFiltros.Igual, new TValue(pParam.Numero));
                }

                if (pParam.EstadoDoc != null && pParam.EstadoDoc != "")
                {
                    _Qry.Where(new TField("DEP", "Documento_Estado"), OperadoresFiltros.Igual, new TValue(pParam.EstadoDoc));
                }

                if (pParam.Descripcion != null && pParam.Descripcion != "")
                {
                    _Qry.Where(new TField("DEP", "Documento_Descripcion"), OperadoresFiltros.Igual, new TValue(pParam.Descripcion));
                }

                // Oldest documents come first, so ColsList follows creation order.
                _Qry.OrdenBy("DEP", "Documento_Fecha_Creacion", TipoOrden.Ascendente);

                if (_Qry.Open())
                {
                    if (_Qry.RowCount > 0)
                    {
                        _Eof = false;
                        Clear();
                        _Data.Tables.Add(_Qry.Data);
                        Record_Load_List();
                        return true;
                    }
                    else
                    {
                        // An empty result sets MsgError but is not logged, unlike a query failure.
                        MsgError = "No hay datos por mostrar";
                        return false;
                    }
                }
                else
                {
                    Metodos.Save_Msg(this, _Qry.MSG_Error, "Listar");
                    MsgError = _Qry.MSG_Error;
                    return false;
                }

            }
            catch (Exception ex)
            {
                Metodos.Save_Msg(this, ex.Message, "Listar");
                MsgError = ex.Message;
                return false;
            }
        }
        /// <summary>
        /// Maps every row of the first table and appends each to ColsList; a new
        /// TRegDocumentosEmbPension comes from each Record_Col call, so the list entries are
        /// distinct objects.
        /// </summary>
        private void Record_Load_List()
        {
            foreach (DataRow R in _Data.Tables[0].Rows)
            {
                TRegDocumentosEmbPension Fila = new TRegDocumentosEmbPension();
                Fila = Record_Col(R);
                ColsList.Add(Fila);
            }
        }
        #endregion

        /// <summary>
        /// Only the first row is used, which matches ListKey's lookup by full key.
        /// </summary>
        private void Record_Load()
        {
            Cols = new TRegDocumentosEmbPension();
            Cols = Record_Col(_Data.Tables[0].Rows[0]);
        }

        /// <summary>
        /// Each column is read only if the result has it; absent columns get 0, an empty string or
        /// a fixed default DateTime. NomCompleto is present only in Listar's result, so ListKey
        /// leaves it empty. A DBNull in an int or DateTime column makes Field&lt;T&gt; throw
        /// InvalidCastException, which the calling method catches and turns into false.
        /// </summary>
        private TRegDocumentosEmbPension Record_Col(DataRow pItem)
        {
            Cols = new TRegDocumentosEmbPension();
            Cols.Empresa = pItem.Table.Columns.Contains("Empresa") ? pItem.Field<int>("Empresa") : 0;
            Cols.Empleado = pItem.Table.Columns.Contains("Empleado") ? pItem.Field<int>("Empleado") : 0;
            Cols.Documento_Nombre = pItem.Table.Columns.Contains("Documento_Nombre") ? pItem.Field<string>("Documento_Nombre") : "";
            Cols.Numero_Pension = pItem.Table.Columns.Contains("Numero_Pension") ? pItem.Field<int>("Numero_Pension") : 0;
            Cols.Documento_Estado = pItem.Table.Columns.Contains("Documento_Estado") ? pItem.Field<string>("Documento_Estado") : "";
            Cols.Documento_Descripcion = pItem.Table.Columns.Contains("Documento_Descripcion") ? pItem.Field<string>("Documento_Descripcion") : "";
            Cols.Documento_Ubicacion = pItem.Table.Columns.Contains("Documento_Ubicacion") ? pItem.Field<string>("Documento_Ubicacion") : "";
            Cols.Documento_Fecha_Creacion = pItem.Table.Columns.Contains("Documento_Fecha_Creacion") ? pItem.Field<DateTime>("Documento_Fecha_Creacion") : new DateTime(1900, 1, 1);
            Cols.Documento_Usuario_Creacion = pItem.Table.Columns.Contains("Documento_Usuario_Creacion") ? pItem.Field<string>("Documento_Usuario_Creacion") : "";
            Cols.Documento_Fecha_Inactiva = pItem.Table.Columns.Contains("Documento_Fecha_Inactiva") ? pItem.Field<DateTime>("Documento_Fecha_Inactiva") : new DateTime(1900, 1, 1);
            Cols.Documento_Usuario_Inactiva = pItem.Table.Columns.Contains("Documento_Usuario_Inactiva") ? pItem.Field<string>("Documento_Usuario_Inactiva") : "";
            Cols.Documento_Motivo_Anula = pItem.Table.Columns.Contains("Documento_Motivo_Anula") ? pItem.Field<string>("Documento_Motivo_Anula") : "";
            Cols.Documento_Ubicacion_Guardado = pItem.Table.Columns.Contains("Documento_Ubicacion_Guardado") ? pItem.Field<string>("Documento_Ubicacion_Guardado") : "";

            Cols.NomCompleto = pItem.Table.Columns.Contains("NomCompleto") ? pItem.Field<string>("NomCompleto") : "";

            return Cols;
        }
    }

}

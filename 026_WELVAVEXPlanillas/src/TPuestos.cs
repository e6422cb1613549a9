/*
 * Reads and writes rows of the PL_Puestos table, using query builders opened on the inherited
 * _Transaccion.Conexion. Cols holds the single record a caller fills before Guardar, Modificar,
 * Eliminar or ListKey, and ColsList holds the rows Listar reads. ListKey and Listar put the query
 * result into _Data after Clear, then map rows back through Record_Load or Record_Load_List, both
 * of which go through Record_Col. Guardar, Modificar, Eliminar, ListKey and Listar return false on
 * failure, copy the message into MsgError and, on most paths, log it through Save_Msg. Exceptions
 * are caught and turned into false. Guardar first draws a number from a stored procedure through
 * Next_Identity.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using WELVAVEX.AccesoTablas;

namespace WELVAVEX.Planillas
{
    public class TPuestos : TManagerTable
    {
        /// <summary>
        /// Current record. It is the input for the write methods and ListKey, and the output of
        /// ListKey. Record_Col replaces it on every row it maps, so after Listar it holds the last
        /// row read.
        /// </summary>
        public TRegPuestos Cols { get; set; } //Registro general de los campos
        /// <summary>
        /// Filled only by a successful Listar. When Listar finds nothing or fails, it keeps its
        /// earlier contents.
        /// </summary>
        public List<TRegPuestos> ColsList { get; set; }

        public TPuestos(Acceso_Generico pConexion) : base(pConexion)
        {
            Cols = new TRegPuestos();
            ColsList = new List<TRegPuestos>();
            MsgError = "";
        }

        /// <summary>
        /// Writes the editable columns of Cols to the row whose id equals Cols.id, and stamps the
        /// date with TGetDate rather than a value from Cols. Cols.id is used only as the filter, so
        /// it must already be set, for example by ListKey.
        /// </summary>
        public bool Modificar()
        {
            try
            {
                bool _Valorretorna = true;
                TUpdate qryUpdate = new TUpdate(this._Transaccion.Conexion);
                qryUpdate.Table = "PL_Puestos";
                qryUpdate.SetValue("Descripcion", new TValue(Cols.Descripcion));
                qryUpdate.SetValue("SalMinimo", new TValue(Cols.SalMinimo));
                qryUpdate.SetValue("SalMaximo", new TValue(Cols.SalMaximo));
                qryUpdate.SetValue("CodINS", new TValue(Cols.CodINS));
                qryUpdate.SetValue("CodCCSS", new TValue(Cols.CodCCSS));
                qryUpdate.SetValue("Usuario_Modifica", new TValue(Cols.Usuario_Modifica));
                qryUpdate.SetValue("Usuario_Fecha_Actualiza", new TGetDate());
                qryUpdate.SetValue("Dias_Vacaciones_Acumulados", new TValue(Cols.Dias_Vacaciones_Acumulados));
                qryUpdate.Where(new TField("id"), OperadoresFiltros.Igual, new TValue(Cols.id));

                // A failed Execute does not throw. Its message is read from MSG_Error, logged
                // under Modificar and copied into MsgError.
                if (!qryUpdate.Execute())
                {
                    WELVAVEX.Mensajes.Metodos.Save_Msg(this, qryUpdate.MSG_Error, "Modificar");
                    MsgError = qryUpdate.MSG_Error;
                    _Valorretorna = false;
                }
                return _Valorretorna;
            }
            catch (Exception Ex)
            {
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, Ex.Message, "Modificar");
                MsgError = Ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Removes the row with Cols.id in two steps. It first stamps Usuario_Modifica and the date
        /// on that row, and only if that update succeeds does it run the delete.
        /// </summary>
        public bool Eliminar()
        {
            try
            {
                bool _Valorretorna = true;
                //Si tiene campo que puedan ser modificados
                TUpdate delUpdate = new TUpdate(this._Transaccion.Conexion);
                delUpdate.Table = "PL_Puestos";
                delUpdate.SetValue("Usuario_Modifica", new TValue(Cols.Usuario_Modifica));
                delUpdate.SetValue("Usuario_Fecha_Actualiza", new TGetDate());
                delUpdate.Where(new TField("id"), OperadoresFiltros.Igual, new TValue(Cols.id));

                // If the stamping update fails, nothing is deleted and the error is logged under
                // the context "Modificar  al Eliminar". The log therefore shows which of the two
                // steps failed.
                if (delUpdate.Execute())
                {
                    //Si no tiene  campo que puedan ser modificados

                    TDelete delData = new TDelete(this._Transaccion.Conexion);
                    delData.Table = "PL_Puestos";
                    delData.Where(new TField("id"), OperadoresFiltros.Igual, new TValue(Cols.id));

                    if (!delData.Execute())
                    {
                        WELVAVEX.Mensajes.Metodos.Save_Msg(this, delData.MSG_Error, "Eliminar");
                        MsgError = delData.MSG_Error;
                        _Valorretorna = false;
                    }
                }
                else
                {
                    WELVAVEX.Mensajes.Metodos.Save_Msg(this, delUpdate.MSG_Error, "Modificar  al Eliminar");
                    MsgError = delUpdate.MSG_Error;
                    _Valorretorna = false;
                }

                return _Valorretorna;
            }
            catch (Exception Ex)
            {
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, Ex.Message, "Eliminar");
                MsgError = Ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Loads the row whose id equals Cols.id into Cols. The columns selected here must match
        /// the ones Record_Col reads, so adding a column means changing both lists.
        /// </summary>
        public bool ListKey()
        {
            try
            {
                TQuery QryDatos = new TQuery(_Transaccion.Conexion);

                QryDatos.Selected(new TField("A", "id"));
                QryDatos.Selected(new TField("A", "Descripcion"));
                QryDatos.Selected(new TField("A", "SalMinimo"));
                QryDatos.Selected(new TField("A", "SalMaximo"));
                QryDatos.Selected(new TField("A", "CodINS"));
                QryDatos.Selected(new TField("A", "CodCCSS"));
                QryDatos.Selected(new TField("A", "Usuario_Modifica"));
                QryDatos.Selected(new TField("A", "Usuario_Fecha_Actualiza"));
                QryDatos.Selected(new TField("A", "Dias_Vacaciones_Acumulados"));

                QryDatos.From(new TFrom("PL_Puestos", "A", true));
                QryDatos.Where(new TField("A", "id"), OperadoresFiltros.Igual, new TValue(Cols.id));

                if (QryDatos.Open())
                {
                    // An empty result counts as a failure, and a not-found text is logged.
                    if (QryDatos.RowCount > 0)
                    {
                        _Eof = false;
                        // Clear runs before the result is added because Record_Load reads
                        // _Data.Tables[0], which must be this query's table.
                        Clear();
                        _Data.Tables.Add(QryDatos.Data);
                        Record_Load();
                        return true;
                    }
                    else
                    {
                        WELVAVEX.Mensajes.Metodos.Save_Msg(this, "No se encontró el registro", "ListKey");
                        MsgError = QryDatos.MSG_Error;
                        return false;
                    }

                }
                else
                {
                    WELVAVEX.Mensajes.Metodos.Save_Msg(this, QryDatos.MSG_Error, "ListKey");
                    MsgError = QryDatos.MSG_Error;
                    return false;
                }
            }
            catch (Exception Ex)
            {
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, Ex.Message, "ListKey");
                MsgError = Ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Inserts Cols as a new row. Next_Identity runs first and its result is stored in Cols.id;
        /// if the stored procedure fails, that value is -1. The insert lists the data columns and
        /// uses TGetDate for the date.
        /// </summary>
        public bool Guardar()
        {
            try
            {
                bool _Valorretorna = true;
                TInsert inInsert = new TInsert(this._Transaccion.Conexion);
                //Calcula el próximo identity
                Cols.id = Next_Identity();
                inInsert.Table = "PL_Puestos";
                inInsert.Into("Descripcion", new TValue(Cols.Descripcion));
                inInsert.Into("SalMinimo", new TValue(Cols.SalMinimo));
                inInsert.Into("SalMaximo", new TValue(Cols.SalMaximo));
                inInsert.Into("CodINS", new TValue(Cols.CodINS));
                inInsert.Into("CodCCSS", new TValue(Cols.CodCCSS));
                inInsert.Into("Usuario_Modifica", new TValue(Cols.Usuario_Modifica));
                inInsert.Into("Usuario_Fecha_Actualiza", new TGetDate());
                inInsert.Into("Dias_Vacaciones_Acumulados", new TValue(Cols.Dias_Vacaciones_Acumulados));
                if (!inInsert.Execute())
                {
                    WELVAVEX.Mensajes.Metodos.Save_Msg(this, inInsert.MSG_Error, "Guardar");
                    MsgError = inInsert.MSG_Error;
                    _Valorretorna = false;
                }
                return _Valorretorna;
            }
            catch (Exception Ex)
            {
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, Ex.Message, "Guardar");
                MsgError = Ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Reads PL_Puestos into ColsList and adds a filter for each parameter that is set. Id adds
        /// an id filter only when it is above zero, and Descripcion adds an exact-match filter only
        /// when it is neither null nor empty. For example, Id = 0 with Descripcion = "" adds no
        /// filter and reads the whole table, while Id = 7 reads at most the row with id 7.
        /// </summary>
        public bool Listar(ParamFilter pParam)
        {
            try
            {
                TQuery QryDatos = new TQuery(_Transaccion.Conexion);

                QryDatos.Selected(new TField("A", "id"));
                QryDatos.Selected(new TField("A", "Descripcion"));
                QryDatos.Selected(new TField("A", "SalMinimo"));
                QryDatos.Selected(new TField("A", "SalMaximo"));
                QryDatos.Selected(new TField("A", "CodINS"));
                QryDatos.Selected(new TField("A", "CodCCSS"));
                QryDatos.Selected(new TField("A", "Usuario_Modifica"));
                QryDatos.Selected(new TField("A", "Usuario_Fecha_Actualiza"));
                QryDatos.Selected(new TField("A", "Dias_Vacaciones_Acumulados"));

                QryDatos.From(new TFrom("PL_Puestos", "A", true));
                if (pParam.Id > 0)
                {
                    QryDatos.Where(new TField("A", "id"), OperadoresFiltros.Igual, new TValue(pParam.Id));
                }
                // The & operator evaluates both comparisons. With a null Descripcion the second
                // one is still a plain string comparison and does not throw.
                if (pParam.Descripcion != null & pParam.Descripcion != "")
                {
                    QryDatos.Where(new TField("A", "Descripcion"), OperadoresFiltros.Igual, new TValue(pParam.Descripcion));
                }

                if (QryDatos.Open())
                {
                    // No rows sets MsgError but, unlike the other failure paths, logs nothing.
                    if (QryDatos.RowCount > 0)
                    {
                        _Eof = false;
                        Clear();
                        _Data.Tables.Add(QryDatos.Data);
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
                    WELVAVEX.Mensajes.Metodos.Save_Msg(this, QryDatos.MSG_Error, "Listar");
                    MsgError = QryDatos.MSG_Error;
                    return false;
                }
            }
            catch (Exception Ex)
            {
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, Ex.Message, "Listar");
                MsgError = Ex.Message;
                return false;
            }

        }

        /// <summary>
        /// Carga la lista de registros de la tabla.
        /// </summary>
        private void Record_Load_List()
        {
            // ColsList is emptied first, then each row is appended to it.
            ColsList.Clear();
            foreach (DataRow _Fila in _Data.Tables[0].Rows)
            {
                TRegPuestos _TRegPuestos = new TRegPuestos();
                // Record_Col builds and returns a new instance for each row, so every list entry
                // is a separate object. The one created on the line above is replaced before it is
                // used.
                _TRegPuestos = Record_Col(_Fila);
                ColsList.Add(_TRegPuestos);
            }
        }

        /// <summary>
        /// Muestra los detalles del registro
        /// </summary>
        private void Record_Load()
        {
            Cols = new TRegPuestos();
            // Only Rows[0] is mapped; any further rows are ignored.
            Cols = Record_Col(_Data.Tables[0].Rows[0]);
        }

        /// <summary>
        /// Copies one DataRow into a new TRegPuestos and also assigns it to Cols. Field&lt;T&gt;
        /// requires the column's stored type to match T, and it throws on DBNull for value types
        /// such as int, decimal, DateTime and double. That exception reaches the catch in ListKey
        /// or Listar, which then return false.
        /// </summary>
        private TRegPuestos Record_Col(DataRow pItem)
        {
            Cols = new TRegPuestos();
            Cols.id = pItem.Field<int>("id");
            Cols.Descripcion = pItem.Field<string>("Descripcion");
            Cols.SalMinimo = pItem.Field<decimal>("SalMinimo");
            Cols.SalMaximo = pItem.Field<decimal>("SalMaximo");
            Cols.CodINS = pItem.Field<int>("CodINS");
            Cols.CodCCSS = pItem.Field<int>("CodCCSS");
            Cols.Usuario_Modifica = pItem.Field<string>("Usuario_Modifica");
            Cols.Usuario_Fecha_Actualiza = pItem.Field<DateTime>("Usuario_Fecha_Actualiza");
            // This column is read as double while the salary columns are decimal, so each column
            // must hold exactly the type named here.
            Cols.Dias_Vacaciones_Acumulados = pItem.Field<double>("Dias_Vacaciones_Acumulados");
            return Cols;
        }

        /// <summary>
        /// Obtiene el siguiente identity de la tabla, ya que no existe en la tabla Consecutivos.
        /// </summary>
        /// <returns name="NextRec">Número del siguiente idenntity de la tabla</returns>
        public int Next_Identity()
        {
            try
            {
                // -1 is the value returned whenever the stored procedure fails or throws.
                int _NextRec = -1;
                TStoreProcedure spMax = new TStoreProcedure(this._Transaccion.Conexion);
                spMax.ResultData = true;
                spMax.SpName = "PL_ConsecutivoWeb";

                if (spMax.Execute())
                {
                    // The result is renamed and any earlier Consecutivo table is removed first,
                    // because a DataSet rejects a second table with the same name. Repeated calls
                    // therefore keep a single copy in _Data.
                    spMax.Data.TableName = "Consecutivo";
                    if (_Data.Tables.Contains("Consecutivo"))
                        _Data.Tables.Remove("Consecutivo");
                    _Data.Tables.Add(spMax.Data);
                    // The number is the first column of the first row and must be an int. For
                    // example, a result row holding 15 makes this method return 15. An empty
                    // result throws on Rows[0] and ends in the catch, which returns -1.
                    _NextRec = spMax.Data.Rows[0].Field<int>(0);
                }
                else
                {
                    // This failure path stores the message in MsgError without logging it.
                    MsgError = spMax.MSG_Error;
                    _NextRec = -1;
                }
                return _NextRec;
            }
            catch (Exception Ex)
            {
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, Ex.Message, "Next_Identity");
                MsgError = Ex.Message;
                return -1;
            }
        }
    }
}

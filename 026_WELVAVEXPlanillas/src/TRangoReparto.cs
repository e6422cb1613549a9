/*
 * Reads and writes rows of PL_RangoReparto, built from the Empresa, Tipo, Desde, Hasta, Porcentaje
 * and Consecutivo fields of Cols. Operations match rows by Empresa and Tipo plus a third column:
 * Modificar uses Consecutivo, while Eliminar and ListKey use Desde, so the caller must fill
 * whichever fields the chosen method filters on. ListKey and Listar put their results into _Data
 * after Clear and map them back into Cols or ColsList through Record_Col. Each data method returns
 * false on failure and leaves the message in MsgError, logging it through Save_Msg on most paths.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using WELVAVEX.AccesoTablas;

namespace WELVAVEX.Planillas
{
    public class TRangoReparto : TManagerTable
    {
        /// <summary>
        /// Current record, used as input for the write methods and ListKey and as the output of
        /// ListKey. Record_Col replaces it on every row it maps, so after Listar it holds the last
        /// row.
        /// </summary>
        public TRegRangoReparto Cols { get; set; } //Registro general de los campos
        public List<TRegRangoReparto> ColsList { get; set; }

        public TRangoReparto(Acceso_Generico pConexion) : base(pConexion)
        {
            Cols = new TRegRangoReparto();
            ColsList = new List<TRegRangoReparto>();
            MsgError = "";
        }

        /// <summary>
        /// Changes only Hasta and Porcentaje of the row that matches Empresa, Tipo and Consecutivo
        /// in Cols; the stored Desde stays as it is. For example, Cols with Empresa 1, Tipo "A" and
        /// Consecutivo 3 rewrites just those two values of that row.
        /// </summary>
        public bool Modificar()
        {
            try
            {
                bool _Valorretorna = true;
                TUpdate qryUpdate = new TUpdate(this._Transaccion.Conexion);
                qryUpdate.Table = "PL_RangoReparto";
                qryUpdate.SetValue("Hasta", new TValue(Cols.Hasta));
                qryUpdate.SetValue("Porcentaje", new TValue(Cols.Porcentaje));
                qryUpdate.Where(new TField("Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));
                qryUpdate.Where(new TField("Tipo"), OperadoresFiltros.Igual, new TValue(Cols.Tipo));
                qryUpdate.Where(new TField("Consecutivo"), OperadoresFiltros.Igual, new TValue(Cols.Consecutivo));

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
        /// Deletes by Empresa, Tipo and Desde, so every row sharing those three values is removed
        /// in one call. Consecutivo plays no part here.
        /// </summary>
        public bool Eliminar()
        {
            try
            {
                bool _Valorretorna = true;
                TDelete delData = new TDelete(this._Transaccion.Conexion);
                delData.Table = "PL_RangoReparto";
                delData.Where(new TField("Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));
                delData.Where(new TField("Tipo"), OperadoresFiltros.Igual, new TValue(Cols.Tipo));
                delData.Where(new TField("Desde"), OperadoresFiltros.Igual, new TValue(Cols.Desde));
                if (!delData.Execute())
                {
                    WELVAVEX.Mensajes.Metodos.Save_Msg(this, delData.MSG_Error, "Eliminar");
                    MsgError = delData.MSG_Error;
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
        /// Fetches the row that matches Empresa, Tipo and Desde, the same key Eliminar uses. The
        /// selected columns must stay in step with the ones Record_Col reads.
        /// </summary>
        public bool ListKey()
        {
            try
            {
                TQuery QryDatos = new TQuery(_Transaccion.Conexion);

                QryDatos.Selected(new TField("A", "Empresa"));
                QryDatos.Selected(new TField("A", "Tipo"));
                QryDatos.Selected(new TField("A", "Desde"));
                QryDatos.Selected(new TField("A", "Hasta"));
                QryDatos.Selected(new TField("A", "Porcentaje"));
                QryDatos.Selected(new TField("A", "Consecutivo"));

                QryDatos.From(new TFrom("PL_RangoReparto", "A", true));
                QryDatos.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));
                QryDatos.Where(new TField("A", "Tipo"), OperadoresFiltros.Igual, new TValue(Cols.Tipo));
                QryDatos.Where(new TField("A", "Desde"), OperadoresFiltros.Igual, new TValue(Cols.Desde));

                if (QryDatos.Open())
                {
                    // Zero rows is treated as a failure and a not-found text is logged.
                    if (QryDatos.RowCount > 0)
                    {
                        _Eof = false;
                        // Clear comes before the add because Record_Load reads _Data.Tables[0].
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
        /// Inserts Empresa, Tipo, Desde, Hasta and Porcentaje from Cols. Consecutivo is not among
        /// the columns written here.
        /// </summary>
        public bool Guardar()
        {
            try
            {
                bool _Valorretorna = true;
                TInsert inInsert = new TInsert(this._Transaccion.Conexion);
                inInsert.Table = "PL_RangoReparto";
                inInsert.Into("Empresa", new TValue(Cols.Empresa));
                inInsert.Into("Tipo", new TValue(Cols.Tipo));
                inInsert.Into("Desde", new TValue(Cols.Desde));
                inInsert.Into("Hasta", new TValue(Cols.Hasta));
                inInsert.Into("Porcentaje", new TValue(Cols.Porcentaje));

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
        /// Adds an optional filter for each parameter. Empresa is used when above zero, Tipo when
        /// neither null nor empty, and Id, which here is compared with Consecutivo, when above
        /// zero. For example, Empresa = 2, Tipo = null and Id = 0 filter on Empresa alone, while
        /// all three unset read the whole table.
        /// </summary>
        public bool Listar(ParamFilter pParam)
        {
            try
            {
                TQuery QryDatos = new TQuery(_Transaccion.Conexion);

                QryDatos.Selected(new TField("A", "Empresa"));
                QryDatos.Selected(new TField("A", "Tipo"));
                QryDatos.Selected(new TField("A", "Desde"));
                QryDatos.Selected(new TField("A", "Hasta"));
                QryDatos.Selected(new TField("A", "Porcentaje"));
                QryDatos.Selected(new TField("A", "Consecutivo"));

                QryDatos.From(new TFrom("PL_RangoReparto", "A", true));
                if (pParam.Empresa > 0)
                {
                    QryDatos.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(pParam.Empresa));
                }
                // The & operator evaluates both sides. With a null Tipo the second is still a
                // plain string comparison and does not throw.
                if (pParam.Tipo != null & pParam.Tipo != "")
                {
                    QryDatos.Where(new TField("A", "Tipo"), OperadoresFiltros.Igual, new TValue(pParam.Tipo));
                }
                if (pParam.Id > 0)
                {
                    QryDatos.Where(new TField("A", "Consecutivo"), OperadoresFiltros.Igual, new TValue(pParam.Id));
                }

                if (QryDatos.Open())
                {
                    // An empty result sets MsgError without logging and leaves ColsList as it was.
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
            // ColsList holds only the rows of the current result.
            ColsList.Clear();
            foreach (DataRow _Fila in _Data.Tables[0].Rows)
            {
                TRegRangoReparto _TRegRangoReparto = new TRegRangoReparto();
                // Each entry is the new instance Record_Col builds. The object created just above
                // is replaced before it is used.
                _TRegRangoReparto = Record_Col(_Fila);
                ColsList.Add(_TRegRangoReparto);
            }
        }

        /// <summary>
        /// Muestra los detalles del registro
        /// </summary>
        private void Record_Load()
        {
            Cols = new TRegRangoReparto();
            // Rows after the first are ignored.
            Cols = Record_Col(_Data.Tables[0].Rows[0]);
        }

        /// <summary>
        /// Copies one row into a new TRegRangoReparto, which is also stored in Cols. Desde, Hasta
        /// and Porcentaje are read as decimal, and Empresa and Consecutivo as int. Field&lt;T&gt;
        /// throws on a type mismatch or on DBNull in these value-type columns, and the caller's
        /// catch turns that into false.
        /// </summary>
        private TRegRangoReparto Record_Col(DataRow pItem)
        {
            Cols = new TRegRangoReparto();
            Cols.Empresa = pItem.Field<int>("Empresa");
            Cols.Tipo = pItem.Field<string>("Tipo");
            Cols.Desde = pItem.Field<decimal>("Desde");
            Cols.Hasta = pItem.Field<decimal>("Hasta");
            Cols.Porcentaje = pItem.Field<decimal>("Porcentaje");
            Cols.Consecutivo = pItem.Field<int>("Consecutivo");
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
                // -1 is returned whenever the stored procedure fails or throws.
                int _NextRec = -1;
                TStoreProcedure spMax = new TStoreProcedure(this._Transaccion.Conexion);
                spMax.ResultData = true;
                spMax.SpName = "PL_Consecutivo";

                if (spMax.Execute())
                {
                    // Any earlier Consecutivo table is removed before the add, because a DataSet
                    // refuses a duplicate table name. This keeps a single copy in _Data across
                    // calls.
                    spMax.Data.TableName = "Consecutivo";
                    if (_Data.Tables.Contains("Consecutivo"))
                        _Data.Tables.Remove("Consecutivo");
                    _Data.Tables.Add(spMax.Data);
                    // The result's first column of the first row must be an int. If the result is
                    // empty, Rows[0] throws and the catch returns -1.
                    _NextRec = spMax.Data.Rows[0].Field<int>(0);
                }
                else
                {
                    // On this path the message is only stored in MsgError, not logged.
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

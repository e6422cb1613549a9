/*
 * Maintains rows of PL_RangosEmbargo, each holding Desde, Hasta and Porcentaje values plus the
 * user and the date of the last change. Cols carries the record for Guardar, Modificar, Eliminar
 * and ListKey, and ListKey and Listar fill Cols or ColsList back from query results through
 * Record_Col. Modificar and ListKey find a row by Consecutivo, while Eliminar matches on Desde
 * alone. On failure each data method returns false, stores the message in MsgError and, on most
 * paths, logs it through Save_Msg.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using WELVAVEX.AccesoTablas;

namespace WELVAVEX.Planillas
{
    public class TRangosEmbargo : TManagerTable
    {
        /// <summary>
        /// Current record. Record_Col replaces it on every row it maps, so after Listar it holds
        /// the last row read.
        /// </summary>
        public TRegRangosEmbargo Cols { get; set; } //Registro general de los campos
        public List<TRegRangosEmbargo> ColsList { get; set; }

        public TRangosEmbargo(Acceso_Generico pConexion) : base(pConexion)
        {
            Cols = new TRegRangosEmbargo();
            ColsList = new List<TRegRangosEmbargo>();
            MsgError = "";
        }

        /// <summary>
        /// Rewrites Desde, Hasta, Porcentaje and the user of the row whose Consecutivo equals
        /// Cols.Consecutivo, and stamps the date through TGetDate. Because Desde is one of the
        /// values set, a row's Desde can change while its Consecutivo stays fixed.
        /// </summary>
        public bool Modificar()
        {
            try
            {
                bool _Valorretorna = true;
                TUpdate qryUpdate = new TUpdate(this._Transaccion.Conexion);
                qryUpdate.Table = "PL_RangosEmbargo";
                qryUpdate.SetValue("Hasta", new TValue(Cols.Hasta));
                qryUpdate.SetValue("Porcentaje", new TValue(Cols.Porcentaje));
                qryUpdate.SetValue("Usuario_Modifica", new TValue(Cols.Usuario_Modifica));
                qryUpdate.SetValue("Usuario_Fecha_Actualiza", new TGetDate());
                qryUpdate.SetValue("Desde", new TValue(Cols.Desde));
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
        /// Deletes every row whose Desde equals Cols.Desde. No other column narrows the match, so
        /// two rows with the same Desde are both removed.
        /// </summary>
        public bool Eliminar()
        {
            try
            {
                bool _Valorretorna = true;
                TDelete delData = new TDelete(this._Transaccion.Conexion);
                delData.Table = "PL_RangosEmbargo";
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
        /// Loads the row with Cols.Consecutivo into Cols. The selected columns are the ones
        /// Record_Col reads, so adding a column means changing both lists.
        /// </summary>
        public bool ListKey()
        {
            try
            {
                TQuery QryDatos = new TQuery(_Transaccion.Conexion);

                QryDatos.Selected(new TField("A", "Desde"));
                QryDatos.Selected(new TField("A", "Hasta"));
                QryDatos.Selected(new TField("A", "Porcentaje"));
                QryDatos.Selected(new TField("A", "Usuario_Modifica"));
                QryDatos.Selected(new TField("A", "Usuario_Fecha_Actualiza"));
                QryDatos.Selected(new TField("A", "Consecutivo"));

                QryDatos.From(new TFrom("PL_RangosEmbargo", "A", true));
                QryDatos.Where(new TField("A", "Consecutivo"), OperadoresFiltros.Igual, new TValue(Cols.Consecutivo));

                if (QryDatos.Open())
                {
                    // Zero rows counts as failure and logs a not-found text.
                    if (QryDatos.RowCount > 0)
                    {
                        _Eof = false;
                        // Clear runs before the add because Record_Load reads _Data.Tables[0].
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
        /// Inserts Desde, Hasta, Porcentaje and the user, with TGetDate supplying the date.
        /// Consecutivo is not written here.
        /// </summary>
        public bool Guardar()
        {
            try
            {
                bool _Valorretorna = true;
                TInsert inInsert = new TInsert(this._Transaccion.Conexion);
                inInsert.Table = "PL_RangosEmbargo";
                inInsert.Into("Desde", new TValue(Cols.Desde));
                inInsert.Into("Hasta", new TValue(Cols.Hasta));
                inInsert.Into("Porcentaje", new TValue(Cols.Porcentaje));
                inInsert.Into("Usuario_Modifica", new TValue(Cols.Usuario_Modifica));
                inInsert.Into("Usuario_Fecha_Actualiza", new TGetDate());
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

        public bool Listar(ParamFilter pParam)
        {
            try
            {
                TQuery QryDatos = new TQuery(_Transaccion.Conexion);

                QryDatos.Selected(new TField("A", "Desde"));
                QryDatos.Selected(new TField("A", "Hasta"));
                QryDatos.Selected(new TField("A", "Porcentaje"));
                QryDatos.Selected(new TField("A", "Usuario_Modifica"));
                QryDatos.Selected(new TField("A", "Usuario_Fecha_Actualiza"));
                QryDatos.Selected(new TField("A", "Consecutivo"));

                // The query has no Where clause, so every row of PL_RangosEmbargo is read into
                // ColsList.
                QryDatos.From(new TFrom("PL_RangosEmbargo", "A", true));

                if (QryDatos.Open())
                {
                    // Zero rows sets MsgError only, without logging, and ColsList keeps its
                    // earlier contents.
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
            ColsList.Clear();
            foreach (DataRow _Fila in _Data.Tables[0].Rows)
            {
                TRegRangosEmbargo _TRegRangosEmbargo = new TRegRangosEmbargo();
                // Record_Col returns a new instance for each row, so list entries do not share
                // state.
                _TRegRangosEmbargo = Record_Col(_Fila);
                ColsList.Add(_TRegRangosEmbargo);
            }
        }

        /// <summary>
        /// Muestra los detalles del registro
        /// </summary>
        private void Record_Load()
        {
            Cols = new TRegRangosEmbargo();
            // Only Rows[0] is mapped.
            Cols = Record_Col(_Data.Tables[0].Rows[0]);
        }

        /// <summary>
        /// Copies one row into a new TRegRangosEmbargo and also stores it in Cols. Field&lt;T&gt;
        /// throws on a stored-type mismatch or on DBNull in the decimal, DateTime and int columns,
        /// and that exception ends in the caller's catch, which returns false.
        /// </summary>
        private TRegRangosEmbargo Record_Col(DataRow pItem)
        {
            Cols = new TRegRangosEmbargo();
            Cols.Desde = pItem.Field<decimal>("Desde");
            Cols.Hasta = pItem.Field<decimal>("Hasta");
            Cols.Porcentaje = pItem.Field<decimal>("Porcentaje");
            Cols.Usuario_Modifica = pItem.Field<string>("Usuario_Modifica");
            Cols.Usuario_Fecha_Actualiza = pItem.Field<DateTime>("Usuario_Fecha_Actualiza");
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
                    // The earlier Consecutivo table is dropped before the add, because a DataSet
                    // rejects duplicate table names; repeated calls keep one copy.
                    spMax.Data.TableName = "Consecutivo";
                    if (_Data.Tables.Contains("Consecutivo"))
                        _Data.Tables.Remove("Consecutivo");
                    _Data.Tables.Add(spMax.Data);
                    // The value is the int in the first column of the first row. For example, a
                    // row holding 4 returns 4. An empty result throws here, and the catch then
                    // returns -1.
                    _NextRec = spMax.Data.Rows[0].Field<int>(0);
                }
                else
                {
                    // On this path the message is stored in MsgError but not logged.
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

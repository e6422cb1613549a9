/*
 * Reads and writes rows of Pl_Detalle_FormatoReporte, keyed here by Empresa, Id, Movimiento_Id and
 * Tipo, with NombreCampo as the value column. Callers fill Cols before calling Guardar, Modificar,
 * Eliminar or ListKey. ListKey refills Cols from the row it finds, and Listar fills ColsList; both
 * place the query table in the inherited _Data and map it through Record_Col. Failures return
 * false, or -1 from Next_Identity, with the text in MsgError and, in most paths, logged through
 * Metodos.Save_Msg. Next_Identity calls the PL_Consecutivo procedure and keeps its result table in
 * _Data.
 */
using WELVAVEX.Mensajes;
using System;
using System.Collections.Generic;
using System.Data;
using WELVAVEX.AccesoTablas;

namespace WELVAVEX.Planillas
{
    public class TDetalleFormatoReporte : TManagerTable
    {
        /// <summary>
        /// Input record for the CRUD methods and output of ListKey. Record_Col also overwrites it,
        /// so after Listar it holds the last listed row.
        /// </summary>
        public TRegDetalleFormatoReporte Cols { get; set; }
        /// <summary>
        /// Output of Listar; it is emptied only when a new query returns rows.
        /// </summary>
        public List<TRegDetalleFormatoReporte> ColsList { get; set; }

        public TDetalleFormatoReporte(Acceso_Generico pConexion) : base(pConexion)
        {
            Cols = new TRegDetalleFormatoReporte();
            ColsList = new List<TRegDetalleFormatoReporte>();
            MsgError = "";
        }
        #region CRUD

        /// <summary>
        /// Changes only NombreCampo of the row matching all four key values in Cols; the key
        /// columns themselves are never changed by this method.
        /// </summary>
        public bool Modificar()
        {
            try
            {
                bool valRetorno = true;
                TUpdate cmdUpdate = new TUpdate(_Transaccion.Conexion);

                cmdUpdate.Table = "Pl_Detalle_FormatoReporte";

                cmdUpdate.SetValue("NombreCampo", new TValue(Cols.NombreCampo));
                cmdUpdate.Where(new TField("Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));
                cmdUpdate.Where(new TField("Id"), OperadoresFiltros.Igual, new TValue(Cols.Id));
                cmdUpdate.Where(new TField("Movimiento_Id"), OperadoresFiltros.Igual, new TValue(Cols.Movimiento_Id));
                cmdUpdate.Where(new TField("Tipo"), OperadoresFiltros.Igual, new TValue(Cols.Tipo));

                if (!cmdUpdate.Execute())
                {
                    Metodos.Save_Msg(this, cmdUpdate.MSG_Error, "Modificar");
                    MsgError = cmdUpdate.MSG_Error;
                    valRetorno = false;
                }

                return valRetorno;
            }
            catch (Exception ex)
            {
                Metodos.Save_Msg(this, ex.Message, "Modificar");
                MsgError = ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Deletes by Empresa and Id, narrowed further by Movimiento_Id and Tipo only when they are
        /// set.
        /// </summary>
        public bool Eliminar()
        {
            try
            {
                bool valRetorno = true;
                TDelete cmdDelete = new TDelete(_Transaccion.Conexion);

                cmdDelete.Table = "Pl_Detalle_FormatoReporte";

                cmdDelete.Where(new TField("Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));
                cmdDelete.Where(new TField("Id"), OperadoresFiltros.Igual, new TValue(Cols.Id));

                // A Movimiento_Id of 0 or less and a blank Tipo widen the delete: with both unset,
                // every row of that Empresa and Id is removed. A null Tipo makes Trim throw, and
                // the catch reports it.
                if (Cols.Movimiento_Id > 0) { cmdDelete.Where(new TField("Movimiento_Id"), OperadoresFiltros.Igual, new TValue(Cols.Movimiento_Id)); }

                if (Cols.Tipo.Trim().Length > 0) { cmdDelete.Where(new TField("Tipo"), OperadoresFiltros.Igual, new TValue(Cols.Tipo)); }

                if (!cmdDelete.Execute())
                {
                    Metodos.Save_Msg(this, cmdDelete.MSG_Error, "Eliminar");
                    MsgError = cmdDelete.MSG_Error;
                    valRetorno = false;
                }

                return valRetorno;
            }
            catch (Exception ex)
            {
                Metodos.Save_Msg(this, ex.Message, "Eliminar");
                MsgError = ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Looks up one row by all four key values in Cols and, when it is found, replaces Cols
        /// with the stored row.
        /// </summary>
        public bool ListKey()
        {
            try
            {
                TRegDetalleFormatoReporte columns = new TRegDetalleFormatoReporte();
                TQuery qConsulta = new TQuery(_Transaccion.Conexion);

                qConsulta.Selected(new TField("A", "Empresa"));
                qConsulta.Selected(new TField("A", "Id"));
                qConsulta.Selected(new TField("A", "Movimiento_Id"));
                qConsulta.Selected(new TField("A", "Tipo"));
                qConsulta.Selected(new TField("A", "NombreCampo"));

                qConsulta.From(new TFrom("Pl_Detalle_FormatoReporte", "A", true));
                qConsulta.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));
                qConsulta.Where(new TField("A", "Id"), OperadoresFiltros.Igual, new TValue(Cols.Id));
                qConsulta.Where(new TField("A", "Movimiento_Id"), OperadoresFiltros.Igual, new TValue(Cols.Movimiento_Id));
                qConsulta.Where(new TField("A", "Tipo"), OperadoresFiltros.Igual, new TValue(Cols.Tipo));

                if (qConsulta.Open())
                {
                    if (qConsulta.RowCount > 0)
                    {
                        _Eof = false;
                        // Record_Load reads _Data.Tables[0], which is why the result table is
                        // added right after Clear().
                        Clear();
                        _Data.Tables.Add(qConsulta.Data);
                        Record_Load();
                        return true;
                    }
                    else
                    {
                        Metodos.Save_Msg(this, "No se encontró el registro", "ListKey");
                        MsgError = qConsulta.MSG_Error;
                        return false;
                    }
                }
                else
                {
                    Metodos.Save_Msg(this, qConsulta.MSG_Error, "ListKey");
                    MsgError = qConsulta.MSG_Error;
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

        /// <summary>
        /// Inserts Cols as a new row with all five columns, so the caller must supply every key
        /// value, Id included.
        /// </summary>
        public bool Guardar()
        {
            try
            {
                bool valRetorno = true;
                TInsert cmdInsert = new TInsert(_Transaccion.Conexion);

                cmdInsert.Table = "Pl_Detalle_FormatoReporte";

                cmdInsert.Into("Empresa", new TValue(Cols.Empresa));
                cmdInsert.Into("Id", new TValue(Cols.Id));
                cmdInsert.Into("Movimiento_Id", new TValue(Cols.Movimiento_Id));
                cmdInsert.Into("Tipo", new TValue(Cols.Tipo));
                cmdInsert.Into("NombreCampo", new TValue(Cols.NombreCampo));

                if (!cmdInsert.Execute())
                {
                    Metodos.Save_Msg(this, cmdInsert.MSG_Error, "Guardar");
                    MsgError = cmdInsert.MSG_Error;
                    valRetorno = false;
                }

                return valRetorno;
            }
            catch (Exception ex)
            {
                Metodos.Save_Msg(this, ex.Message, "Guardar");
                MsgError = ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Lists rows filtered by pParam.Empresa and pParam.Id, each applied only when above 0, so
        /// with both at 0 the whole table is returned. When nothing matches, ColsList keeps what it
        /// held before.
        /// </summary>
        public bool Listar(ParamFilter pParam)
        {
            try
            {
                List<TRegDetalleFormatoReporte> datos = new List<TRegDetalleFormatoReporte>();

                TQuery qConsulta = new TQuery(_Transaccion.Conexion);

                qConsulta.Selected(new TField("A", "Empresa"));
                qConsulta.Selected(new TField("A", "Id"));
                qConsulta.Selected(new TField("A", "Movimiento_Id"));
                qConsulta.Selected(new TField("A", "Tipo"));
                qConsulta.Selected(new TField("A", "NombreCampo"));

                qConsulta.From(new TFrom("Pl_Detalle_FormatoReporte", "A", true));

                if (pParam.Empresa > 0)
                {
                            qConsulta.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(pParam.Empresa));
                }
                if (pParam.Id > 0)
                {
                            qConsulta.Where(new TField("A", "Id"), OperadoresFiltros.Igual, new TValue(pParam.Id));
                }

                if (qConsulta.Open())
                {
                    if (qConsulta.RowCount > 0)
                    {
                        _Eof = false;
                        Clear();
                        _Data.Tables.Add(qConsulta.Data);
                        // ColsList is emptied first, so it holds only this call's rows.
                        ColsList.Clear();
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
                    Metodos.Save_Msg(this, qConsulta.MSG_Error, "Listar");
                    MsgError = qConsulta.MSG_Error;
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
        #endregion
        #region Metodos
        /// <summary>
        /// Maps every row of the first table in _Data; Record_Col creates a new object each time,
        /// so the list entries are distinct records.
        /// </summary>
        private void Record_Load_List()
        {
            foreach (DataRow item in _Data.Tables[0].Rows)
            {
                TRegDetalleFormatoReporte row = new TRegDetalleFormatoReporte();

                row = Record_Col(item);
                ColsList.Add(row);
            }
        }

        /// <summary>
        /// Uses only the first row of the result; any further matches are ignored.
        /// </summary>
        private void Record_Load()
        {
            Cols = new TRegDetalleFormatoReporte();
            Cols = Record_Col(_Data.Tables[0].Rows[0]);
        }

        /// <summary>
        /// Copies one DataRow into a new record and also leaves it in Cols. Field&lt;int&gt; throws
        /// on a null Empresa, Id or Movimiento_Id, and the callers' catch turns that into false.
        /// Null Tipo or NombreCampo values come through as null.
        /// </summary>
        private TRegDetalleFormatoReporte Record_Col(DataRow pItem)
        {
            Cols = new TRegDetalleFormatoReporte();

            Cols.Empresa = pItem.Field<int>("Empresa");
            Cols.Id = pItem.Field<int>("Id");
            Cols.Movimiento_Id = pItem.Field<int>("Movimiento_Id");
            Cols.Tipo = pItem.Field<string>("Tipo");
            Cols.NombreCampo = pItem.Field<string>("NombreCampo");

            return Cols;
        }

        /// <summary>
        /// Returns the first column of the first row that PL_Consecutivo yields. It returns -1 when
        /// the procedure fails or anything throws, for example on an empty result.
        /// </summary>
        public int Next_Identity()
        {
            try
            {
                int consecutivo = -1;
                TStoreProcedure qConsulta = new TStoreProcedure(_Transaccion.Conexion);

                qConsulta.ResultData = true;
                qConsulta.SpName = "PL_Consecutivo";

                if (qConsulta.Execute())
                {
                    qConsulta.Data.TableName = "Consecutivo";
                    // A DataSet rejects two tables with the same name, so an earlier "Consecutivo"
                    // table is removed first; this is what allows repeated calls.
                    if (_Data.Tables.Contains("Consecutivo")) { _Data.Tables.Remove("Consecutivo"); }
                    _Data.Tables.Add(qConsulta.Data);
                    consecutivo = qConsulta.Data.Rows[0].Field<int>(0);
                }
                else
                {
                    MsgError = qConsulta.MSG_Error;
                    consecutivo = -1;
                }

                return consecutivo;
            }
            catch (Exception ex)
            {
                Metodos.Save_Msg(this, ex.Message, "Next_Identity");
                MsgError = ex.Message;
                return -1;
            }
        }
        #endregion
    }
}

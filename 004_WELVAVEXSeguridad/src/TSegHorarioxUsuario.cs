/*
 * Reads and writes rows of Seg_Horario_x_Usuario, which pairs a Usuario_Id with a Horario_Id, on
 * the connection of the inherited transaction. The update, delete, key lookup and insert methods
 * take their keys and values from Cols. List takes a ParamFilter and fills ColsList. Query results
 * go into the inherited _Data and are mapped back through Record_Col, which also leaves the mapped
 * record in Cols. Public methods catch exceptions and report failure as false, with the reason in
 * MsgError.
 */
using System;
using System.Collections.Generic;
using System.Data;
using WELVAVEX.Mensajes;
using WELVAVEX.AccesoTablas;
using WELVAVEX.AccesoDatos;

namespace WELVAVEX.Seguridad
{
    public class TSegHorarioxUsuario : TManagerTable
    {
        /// <summary>
        /// Input for the single-row methods and output of ListKey. It is replaced each time
        /// Record_Col maps a row.
        /// </summary>
        public TRegSegHorarioxUsuario Cols { get; set; }
        /// <summary>
        /// Holds the rows of the latest List call that found data.
        /// </summary>
        public List<TRegSegHorarioxUsuario> ColsList { get; set; }

        public TSegHorarioxUsuario(Acceso_Generico pConexion) : base(pConexion)
        {
            this.Cols = new TRegSegHorarioxUsuario();
            this.ColsList = new List<TRegSegHorarioxUsuario>();
            base.MsgError = "";
        }

        #region Metodos Públicos

        /// <summary>
        /// Sets Horario_Id and the date for the user in Cols. The filter is Usuario_Id alone, so if
        /// that user has several schedule rows, all of them get the same Horario_Id.
        /// </summary>
        public bool Modify()
        {
            try
            {
                bool mResultado = true;

                TUpdate mConsulta = new TUpdate(this._Transaccion.Conexion);
                mConsulta.Table = "Seg_Horario_x_Usuario";

                mConsulta.SetValue("Horario_Id", new TValue(this.Cols.Horario_Id));
                mConsulta.SetValue("HxU_Fec_Actualizacion", new TValue(this.Cols.HxU_Fec_Actualizacion));
                mConsulta.Where(new TField("Usuario_Id"), OperadoresFiltros.Igual, new TValue(this.Cols.Usuario_Id));

                if (!mConsulta.Execute())
                {
                    Metodos.Save_Msg(this, mConsulta.MSG_Error, "Modificar");
                    base.MsgError = mConsulta.MSG_Error;
                    mResultado = false;
                }
                return mResultado;
            }
            catch (Exception ex)
            {
                Metodos.Save_Msg(this, ex.Message, "Modificar");
                base.MsgError = ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Unlike Modify, this matches both Usuario_Id and Horario_Id, so it removes only the rows
        /// of that one user and schedule pair.
        /// </summary>
        public bool Remove()
        {
            try
            {
                bool mResultado = true;
                TDelete mConsulta = new TDelete(this._Transaccion.Conexion);
                mConsulta.Table = "Seg_Horario_x_Usuario";
                mConsulta.Where(new TField("Usuario_Id"), OperadoresFiltros.Igual, new TValue(this.Cols.Usuario_Id));
                mConsulta.Where(new TField("Horario_Id"), OperadoresFiltros.Igual, new TValue(this.Cols.Horario_Id));

                if (!mConsulta.Execute())
                {
                    Metodos.Save_Msg(this, mConsulta.MSG_Error, "Remove");
                    base.MsgError = mConsulta.MSG_Error;
                    mResultado = false;
                }
                return mResultado;
            }
            catch (Exception ex)
            {
                // Here the exception source, not a method label, is passed as the last argument.
                Metodos.Save_Msg(this, ex.Message, ex.Source);
                base.MsgError = ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Looks up the Usuario_Id and Horario_Id pair from Cols. A found row replaces Cols, while
        /// no row or a failed query returns false and keeps Cols as it was.
        /// </summary>
        public bool ListKey()
        {
            try
            {
                var mDat = new TRegSegHorarioxUsuario();
                TQuery mConsulta = new TQuery(this._Transaccion.Conexion);
                mConsulta.Selected(new TField("A", "Usuario_Id"));
                mConsulta.Selected(new TField("A", "Horario_Id"));
                mConsulta.Selected(new TField("A", "HxU_Fec_Actualizacion"));

                mConsulta.From(new TFrom("Seg_Horario_x_Usuario", "A", true));
                mConsulta.Where(new TField("A", "Usuario_Id"), OperadoresFiltros.Igual, new TValue(this.Cols.Usuario_Id));
                mConsulta.Where(new TField("A", "Horario_Id"), OperadoresFiltros.Igual, new TValue(this.Cols.Horario_Id));
  

                if (mConsulta.Open())
                {
                    if (mConsulta.RowCount > 0)
                    {
                        base._Eof = false;
                        this.Clear();
                        // Record_Load reads _Data.Tables[0], so this relies on Clear leaving no
                        // earlier table in _Data.
                        base._Data.Tables.Add(mConsulta.Data);
                        Record_Load();
                        return true;
                    }
                    else
                    {
                        Metodos.Save_Msg(this, "No se encontró el registro", "ListKey");
                        base.MsgError = mConsulta.MSG_Error;
                        return false;
                    }
                }
                else
                {
                    Metodos.Save_Msg(this, mConsulta.MSG_Error, "ListKey");
                    base.MsgError = mConsulta.MSG_Error;
                    return false;
                }
            }
            catch (Exception ex)
            {
                Metodos.Save_Msg(this, ex.Message, "ListKey");
                base.MsgError = ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Writes the two keys from Cols. The date column is filled with TGetDate, so any
        /// HxU_Fec_Actualizacion set on Cols is not used here.
        /// </summary>
        public bool Insert()
        {
            try
            {
                bool mResultado = true;
                TInsert mConsulta = new TInsert(this._Transaccion.Conexion);
                mConsulta.Table = "Seg_Horario_x_Usuario";
                mConsulta.Into("Usuario_Id", new TValue(this.Cols.Usuario_Id));
                mConsulta.Into("Horario_Id", new TValue(this.Cols.Horario_Id));
                mConsulta.Into("HxU_Fec_Actualizacion", new TGetDate());

                if (!mConsulta.Execute())
                {
                    Metodos.Save_Msg(this, mConsulta.MSG_Error, "Insert");
                    base.MsgError = mConsulta.MSG_Error;
                    mResultado = false;
                }
                return mResultado;
            }
            catch (Exception ex)
            {
                Metodos.Save_Msg(this, ex.Message, "Insert");
                base.MsgError = ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Filters by pParam.Usuario and by pParam.Id as Horario_Id, each only when above zero. For
        /// example, Usuario = 5 with Id = 0 returns every schedule row of user 5, and both zero
        /// return the whole table.
        /// </summary>
        public bool List(ParamFilter pParam)
        {
            try
            {
                List<TRegSegHorarioxUsuario> lista = new List<TRegSegHorarioxUsuario>();

                TQuery mConsulta = new TQuery(this._Transaccion.Conexion);
                mConsulta.Selected(new TField("A", "Usuario_Id"));
                mConsulta.Selected(new TField("A", "Horario_Id"));
                mConsulta.Selected(new TField("A", "HxU_Fec_Actualizacion"));
                mConsulta.From(new TFrom("Seg_Horario_x_Usuario", "A", true));

                if (pParam.Usuario > 0)
                {
                    mConsulta.Where(new TField("A", "Usuario_Id"), OperadoresFiltros.Igual, new TValue(pParam.Usuario));
                }
                if (pParam.Id > 0)
                {
                    mConsulta.Where(new TField("A", "Horario_Id"), OperadoresFiltros.Igual, new TValue(pParam.Id));
                }
                if (mConsulta.Open())
                {
                    if (mConsulta.RowCount > 0)
                    {
                        base._Eof = false;
                        this.Clear();
                        base._Data.Tables.Add(mConsulta.Data);
                        // ColsList is cleared here, so results from earlier calls do not remain.
                        this.ColsList.Clear();
                        Record_Load_List();
                        return true;
                    }
                    else
                    {
                        // No rows means false without a Save_Msg entry, and ColsList and _Data
                        // keep the previous results.
                        base.MsgError = "No hay datos por mostrar";
                        return false;
                    }
                }
                else
                {
                    Metodos.Save_Msg(this, mConsulta.MSG_Error, "List");
                    base.MsgError = mConsulta.MSG_Error;
                    return false;
                }
            }
            catch (Exception ex)
            {
                Metodos.Save_Msg(this, ex.Message, ex.Source);
                base.MsgError = ex.Message;
                return false;
            }
        }
        #endregion

        #region Metodos Privados

        /// <summary>
        /// Appends one new record per row of the first table. Cols is left referring to the last
        /// one appended.
        /// </summary>
        private void Record_Load_List()
        {
            foreach (DataRow item in _Data.Tables[0].Rows)
            {
                TRegSegHorarioxUsuario pRegistro = new TRegSegHorarioxUsuario();
                pRegistro = Record_Col(item);
                this.ColsList.Add(pRegistro);
            }
        }

        private void Record_Load()
        {
            Cols = new TRegSegHorarioxUsuario();
            Cols = Record_Col(_Data.Tables[0].Rows[0]);
        }

        /// <summary>
        /// Field&lt;short&gt; is used for both keys, so those columns must come back as short. A
        /// null date makes the DateTime cast throw.
        /// </summary>
        private TRegSegHorarioxUsuario Record_Col(DataRow pItem)
        {
            this.Cols = new TRegSegHorarioxUsuario();
            this.Cols.Usuario_Id = pItem.Field<short>("Usuario_Id");
            this.Cols.Horario_Id = pItem.Field<short>("Horario_Id");
            this.Cols.HxU_Fec_Actualizacion = pItem.Field<DateTime>("HxU_Fec_Actualizacion");

            return Cols;
        }

        #endregion
    }
}

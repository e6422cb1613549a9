/*
 * Reads and writes rows of Seg_Empresa_x_Usuario, which links an Emp_Id to a Usuario_Id, using the
 * query builders on the connection of the inherited transaction. The update, delete, key lookup
 * and insert methods take their key and values from Cols. Listar instead takes a ParamFilter and
 * fills ColsList. Query results go into the inherited _Data and are mapped back through
 * Record_Col, which also leaves the mapped record in Cols. Every public method catches exceptions
 * and reports failure as false, with the reason in MsgError.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Data;
using WELVAVEX.Mensajes;
using WELVAVEX.AccesoTablas;
using WELVAVEX.AccesoDatos;
using Welvavex.Parametros;

namespace WELVAVEX.Seguridad
{
    public class TSegEmpresaxUsuario : TManagerTable
    {
        /// <summary>
        /// Working record: it holds the input key and values for the single-row methods and the
        /// output of ListKey. It is also replaced each time Record_Col maps a row.
        /// </summary>
        public TRegSegEmpresaxUsuario Cols { get; set; }
        /// <summary>
        /// Filled by Listar with one record per returned row. It stays empty until a Listar call
        /// finds rows.
        /// </summary>
        public List<TRegSegEmpresaxUsuario> ColsList { get; set; }

        /// <summary>
        /// Both holders start non-null and MsgError starts empty, so callers can read them before
        /// any query runs.
        /// </summary>
        public TSegEmpresaxUsuario(Acceso_Generico pConexion) : base(pConexion)
        {
            this.Cols = new TRegSegEmpresaxUsuario();
            this.ColsList = new List<TRegSegEmpresaxUsuario>();
            base.MsgError = "";
        }
        #region Metodos Públicos

        /// <summary>
        /// Updates only the date column of the row matched by both Emp_Id and Usuario_Id from Cols.
        /// The key columns are not in the SET list, so they stay unchanged. A failed Execute or an
        /// exception yields false with MsgError set.
        /// </summary>
        public bool Modificar()
        {
            try
            {
                bool mResultado = true;

                TUpdate mConsulta = new TUpdate(this._Transaccion.Conexion);
                mConsulta.Table = "Seg_Empresa_x_Usuario";
                // The new date comes from Cols, so the caller must set ExU_Fec_Actualizacion
                // before calling.
                mConsulta.SetValue("ExU_Fec_Actualizacion", new TValue(this.Cols.ExU_Fec_Actualizacion));
                mConsulta.Where(new TField("Emp_Id"), OperadoresFiltros.Igual, new TValue(this.Cols.Emp_Id));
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
        /// Both key conditions are added, so one call deletes only the rows having that exact
        /// company and user pair from Cols.
        /// </summary>
        public bool Eliminar()
        {
            try
            {
                bool mResultado = true;

                TDelete mConsulta = new TDelete(this._Transaccion.Conexion);
                mConsulta.Table = "Seg_Empresa_x_Usuario";

                mConsulta.Where(new TField("Emp_Id"), OperadoresFiltros.Igual, new TValue(this.Cols.Emp_Id));
                mConsulta.Where(new TField("Usuario_Id"), OperadoresFiltros.Igual, new TValue(this.Cols.Usuario_Id));

                if (!mConsulta.Execute())
                {
                    Metodos.Save_Msg(this, mConsulta.MSG_Error, "Eliminar");
                    base.MsgError = mConsulta.MSG_Error;
                    mResultado = false;
                }
                return mResultado;
            }
            catch (Exception ex)
            {
                Metodos.Save_Msg(this, ex.Message, "Eliminar");
                base.MsgError = ex.Message;
                return false;
            }
        }
        /// <summary>
        /// Elimina el usuario x la empresa
        /// </summary>
        public bool EliminarUsuario()
        {
            try
            {
                bool mResultado = true;

                // Builds the same two-key delete as Eliminar, and also reports failures under the
                // label "Eliminar".
                TDelete mConsulta = new TDelete(this._Transaccion.Conexion);
                mConsulta.Table = "Seg_Empresa_x_Usuario";

                mConsulta.Where(new TField("Emp_Id"), OperadoresFiltros.Igual, new TValue(this.Cols.Emp_Id));
                mConsulta.Where(new TField("Usuario_Id"), OperadoresFiltros.Igual, new TValue(this.Cols.Usuario_Id));

                if (!mConsulta.Execute())
                {
                    Metodos.Save_Msg(this, mConsulta.MSG_Error, "Eliminar");
                    base.MsgError = mConsulta.MSG_Error;
                    mResultado = false;
                }
                return mResultado;
            }
            catch (Exception ex)
            {
                Metodos.Save_Msg(this, ex.Message, "Eliminar");
                base.MsgError = ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Loads one row by the full key in Cols. On success the row is copied back into Cols. When
        /// no row exists it returns false without touching _Data or Cols.
        /// </summary>
        public bool ListKey()
        {
            try
            {
                var mDat = new TRegSegEmpresaxUsuario();

                TQuery mConsulta = new TQuery(this._Transaccion.Conexion);
                mConsulta.Selected(new TField("A", "Emp_Id"));
                mConsulta.Selected(new TField("A", "Usuario_Id"));
                mConsulta.Selected(new TField("A", "ExU_Fec_Actualizacion"));

                mConsulta.From(new TFrom("Seg_Empresa_x_Usuario", "A", true));
                mConsulta.Where(new TField("A", "Emp_Id"), OperadoresFiltros.Igual, new TValue(this.Cols.Emp_Id));
                mConsulta.Where(new TField("A", "Usuario_Id"), OperadoresFiltros.Igual, new TValue(this.Cols.Usuario_Id));

                if (mConsulta.Open())
                {
                    // A query that opens but returns nothing is treated as not found, which is
                    // separate from the Open failure branch below.
                    if (mConsulta.RowCount > 0)
                    {
                        base._Eof = false;
                        Clear();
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
        /// Inserts one row from Cols, including whatever date the caller set in
        /// ExU_Fec_Actualizacion.
        /// </summary>
        public bool Guardar()
        {
            try
            {
                bool mResultado = true;

                TInsert mConsulta = new TInsert(this._Transaccion.Conexion);
                mConsulta.Table = "Seg_Empresa_x_Usuario";
                mConsulta.Into("Emp_Id", new TValue(this.Cols.Emp_Id));
                mConsulta.Into("Usuario_Id", new TValue(this.Cols.Usuario_Id));
                mConsulta.Into("ExU_Fec_Actualizacion", new TValue(this.Cols.ExU_Fec_Actualizacion));

                if (!mConsulta.Execute())
                {
                    Metodos.Save_Msg(this, mConsulta.MSG_Error, "Guardar");
                    base.MsgError = mConsulta.MSG_Error;
                    mResultado = false;
                }
                return mResultado;
            }
            catch (Exception ex)
            {
                Metodos.Save_Msg(this, ex.Message, "Guardar");
                base.MsgError = ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Empresa and Usuario are applied as filters only when greater than zero. For example,
        /// Empresa = 3 with Usuario = 0 returns every user of company 3, and both zero return the
        /// whole table.
        /// </summary>
        public Boolean Listar(ParamFilter pParam)
        {
            try
            {
                List<TRegSegEmpresaxUsuario> lista = new List<TRegSegEmpresaxUsuario>();

                TQuery mConsulta = new TQuery(this._Transaccion.Conexion);
                mConsulta.Selected(new TField("A", "Emp_Id"));
                mConsulta.Selected(new TField("A", "Usuario_Id"));
                mConsulta.Selected(new TField("A", "ExU_Fec_Actualizacion"));
                mConsulta.From(new TFrom("Seg_Empresa_x_Usuario", "A", true));

                if (pParam.Empresa > 0)
                {
                    mConsulta.Where(new TField("A", "Emp_Id"), OperadoresFiltros.Igual, new TValue(pParam.Empresa));
                }
                if (pParam.Usuario > 0)
                {
                    mConsulta.Where(new TField("A", "Usuario_Id"), OperadoresFiltros.Igual, new TValue(pParam.Usuario));
                }
                if (mConsulta.Open())
                {
                    if (mConsulta.RowCount > 0)
                    {
                        base._Eof = false;
                        this.Clear();
                        base._Data.Tables.Add(mConsulta.Data);
                        // ColsList is emptied first, so each call to Listar holds only its own
                        // results.
                        this.ColsList.Clear();
                        Record_Load_List();
                        return true;
                    }
                    else
                    {
                        // With no rows, _Data and ColsList keep whatever an earlier call left, and
                        // nothing is passed to Save_Msg.
                        base.MsgError = "No hay datos por mostrar";
                        return false;
                    }
                }
                else
                {
                    Metodos.Save_Msg(this, mConsulta.MSG_Error, "Listar");
                    base.MsgError = mConsulta.MSG_Error;
                    return false;
                }
            }
            catch (Exception ex)
            {
                Metodos.Save_Msg(this, ex.Message, "Listar");
                base.MsgError = ex.Message;
                return false;
            }
        }

        #endregion

        #region Metodos Privados

        /// <summary>
        /// Maps every row of the first table into a fresh record and appends it. Because Record_Col
        /// works through Cols, Cols ends up referring to the last appended row.
        /// </summary>
        private void Record_Load_List()
        {
            foreach (DataRow item in _Data.Tables[0].Rows)
            {
                TRegSegEmpresaxUsuario pRegistro = new TRegSegEmpresaxUsuario();
                pRegistro = Record_Col(item);
                this.ColsList.Add(pRegistro);
            }
        }

        private void Record_Load()
        {
            Cols = new TRegSegEmpresaxUsuario();
            Cols = Record_Col(_Data.Tables[0].Rows[0]);
        }

        /// <summary>
        /// Creates a new record in Cols, fills it from pItem and returns that same object.
        /// Field&lt;T&gt; needs matching column types: Emp_Id as int, Usuario_Id as short and the
        /// date as DateTime. A null date makes the DateTime cast throw.
        /// </summary>
        private TRegSegEmpresaxUsuario Record_Col(DataRow pItem)
        {
            this.Cols = new TRegSegEmpresaxUsuario();
            this.Cols.Emp_Id = pItem.Field<int>("Emp_Id");
            this.Cols.Usuario_Id = pItem.Field<short>("Usuario_Id");
            this.Cols.ExU_Fec_Actualizacion = pItem.Field<DateTime>("ExU_Fec_Actualizacion");
            return Cols;
        }

        #endregion
    }
}

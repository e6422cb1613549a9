/*
 * Maintains the rows of Seg_Sucursal_x_Usuario, which link a user to a company and a branch
 * through the three-part key Usuario_Id, Emp_Id, Suc_Id. The key is not passed as an argument:
 * callers set the Cols property first, and Modificar, Eliminar, EliminarUsuario, ListKey and
 * Guardar read it. Reads go through the inherited _Data, where ListKey loads one row back into
 * Cols and Listar loads all matches into ColsList, both via Record_Col. The data methods catch
 * their own exceptions and report failure by returning false, with the text placed in MsgError and
 * passed to Metodos.Save_Msg.
 */
using WELVAVEX.AccesoDatos;
using WELVAVEX.AccesoTablas;
using WELVAVEX.Mensajes;
using System;
using System.Collections.Generic;
using System.Data;
using TRegSegSucursalxUsuario = WELVAVEX.AccesoTablas.TRegSegSucursalXUsuario;

namespace WELVAVEX.Seguridad
{
    public class TSegSucursalxUsuario : TManagerTable
    {
        #region "Propiedades"

        /// <summary>
        /// This is both the input and the output of the key-based methods: set Usuario_Id, Emp_Id
        /// and Suc_Id before calling them. Listar and ListKey overwrite it, so after Listar it
        /// holds the last listed row, and a following Modificar or Eliminar acts on that row unless
        /// Cols is set again.
        /// </summary>
        public TRegSegSucursalxUsuario Cols { get; set; }
        public List<TRegSegSucursalxUsuario> ColsList { get; set; }

        #endregion "Propiedades"

        #region "Constructores"

        public TSegSucursalxUsuario(Acceso_Generico pConexion) : base(pConexion)
        {
            Cols = new TRegSegSucursalxUsuario();
            ColsList = new List<TRegSegSucursalxUsuario>();
            MsgError = "";
        }

        #endregion "Constructores"

        #region "Metodos"

        /// <summary>
        /// Writes Cols.Fec_Actualizacion as the update date of the row that matches all three key
        /// parts of Cols. Unlike Guardar, it takes the date from the caller, so
        /// Cols.Fec_Actualizacion must be set before the call.
        /// </summary>
        public bool Modificar()
        {
            try
            {
                bool Rspta = true;
                TUpdate QUpdate = new TUpdate(_Transaccion.Conexion);
                QUpdate.Table = "Seg_Sucursal_x_Usuario";
                QUpdate.SetValue("SxU_Fec_Actualizacion", new TValue(Cols.Fec_Actualizacion));

                QUpdate.Where(new TField("Usuario_Id"), OperadoresFiltros.Igual, new TValue(Cols.Usuario_Id));
                QUpdate.Where(new TField("Emp_Id"), OperadoresFiltros.Igual, new TValue(Cols.Emp_Id));
                QUpdate.Where(new TField("Suc_Id"), OperadoresFiltros.Igual, new TValue(Cols.Suc_Id));

                if (!QUpdate.Execute())
                {
                    Metodos.Save_Msg(this, QUpdate.MSG_Error, "Modificar");
                    MsgError = QUpdate.MSG_Error;
                    Rspta = false;
                }
                return Rspta;
            }
            catch (Exception _Ex)
            {
                Metodos.Save_Msg(this, _Ex.Message, "Modificar");
                MsgError = _Ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Deletes the single assignment that matches all three key parts held in Cols.
        /// </summary>
        public bool Eliminar()
        {
            try
            {
                bool Rspta = true;
                TDelete _Delete = new TDelete(_Transaccion.Conexion);
                _Delete.Table = "Seg_Sucursal_x_Usuario";

                _Delete.Where(new TField("Usuario_Id"), OperadoresFiltros.Igual, new TValue(Cols.Usuario_Id));
                _Delete.Where(new TField("Emp_Id"), OperadoresFiltros.Igual, new TValue(Cols.Emp_Id));
                _Delete.Where(new TField("Suc_Id"), OperadoresFiltros.Igual, new TValue(Cols.Suc_Id));

                if (!_Delete.Execute())
                {
                    Metodos.Save_Msg(this, _Delete.MSG_Error, "Eliminar");
                    MsgError = _Delete.MSG_Error;
                    Rspta = false;
                }
                return Rspta;
            }
            catch (Exception _Ex)
            {
                Metodos.Save_Msg(this, _Ex.Message, "Eliminar");
                MsgError = _Ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Filters on Cols.Usuario_Id alone, so every company and branch assignment of that user is
        /// deleted and Emp_Id and Suc_Id are ignored. Its failures are logged with the method name
        /// Eliminar.
        /// </summary>
        public bool EliminarUsuario()
        {
            try
            {
                bool Rspta = true;
                TDelete _Delete = new TDelete(_Transaccion.Conexion);
                _Delete.Table = "Seg_Sucursal_x_Usuario";

                _Delete.Where(new TField("Usuario_Id"), OperadoresFiltros.Igual, new TValue(Cols.Usuario_Id));

                if (!_Delete.Execute())
                {
                    Metodos.Save_Msg(this, _Delete.MSG_Error, "Eliminar");
                    MsgError = _Delete.MSG_Error;
                    Rspta = false;
                }
                return Rspta;
            }
            catch (Exception _Ex)
            {
                Metodos.Save_Msg(this, _Ex.Message, "Eliminar");
                MsgError = _Ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Looks up the assignment that matches the three key parts of Cols and, when found,
        /// reloads Cols from the stored row, including its saved update date. If no row matches, it
        /// returns false and Cols keeps the values the caller set.
        /// </summary>
        public bool ListKey()
        {
            try
            {
                TRegSegSucursalxUsuario _Rg = new TRegSegSucursalxUsuario();
                TQuery _Query = new TQuery(_Transaccion.Conexion);

                _Query.Selected(new TField("A", "Usuario_Id"));
                _Query.Selected(new TField("A", "Emp_Id"));
                _Query.Selected(new TField("A", "Suc_Id"));
                _Query.Selected(new TField("A", "SxU_Fec_Actualizacion"));
                _Query.From(new TFrom("Seg_Sucursal_x_Usuario", "A", true));

                _Query.Where(new TField("A", "Usuario_Id"), OperadoresFiltros.Igual, new TValue(Cols.Usuario_Id));
                _Query.Where(new TField("A", "Emp_Id"), OperadoresFiltros.Igual, new TValue(Cols.Emp_Id));
                _Query.Where(new TField("A", "Suc_Id"), OperadoresFiltros.Igual, new TValue(Cols.Suc_Id));

                if (_Query.Open())
                {
                    if (_Query.RowCount > 0)
                    {
                        // Record_Load reads Rows[0], and the RowCount check above guarantees that
                        // this row exists.
                        _Eof = false;
                        Clear();
                        _Data.Tables.Add(_Query.Data);
                        Record_Load();
                        return true;
                    }
                    else
                    {
                        Metodos.Save_Msg(this, "No se encontró el registro", "ListKey");
                        MsgError = _Query.MSG_Error;
                        return false;
                    }
                }
                else
                {
                    Metodos.Save_Msg(this, _Query.MSG_Error, "ListKey");
                    MsgError = _Query.MSG_Error;
                    return false;
                }
            }
            catch (Exception _Ex)
            {
                Metodos.Save_Msg(this, _Ex.Message, "ListKey");
                MsgError = _Ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Inserta los campos de la tabla
        /// </summary>
        public bool Guardar()
        {
            // Inserts the three key parts from Cols. Cols.Fec_Actualizacion is ignored here, and
            // the date is set with TGetDate instead.
            try
            {
                bool Rspta = true;
                TInsert _Insert = new TInsert(_Transaccion.Conexion);
                _Insert.Table = "Seg_Sucursal_x_Usuario";

                _Insert.Into("Usuario_Id", new TValue(Cols.Usuario_Id));
                _Insert.Into("Emp_Id", new TValue(Cols.Emp_Id));
                _Insert.Into("Suc_Id", new TValue(Cols.Suc_Id));
                _Insert.Into("SxU_Fec_Actualizacion", new TGetDate());

                if (!_Insert.Execute())
                {
                    Metodos.Save_Msg(this, _Insert.MSG_Error, "Guardar");
                    MsgError = _Insert.MSG_Error;
                    Rspta = false;
                }
                return Rspta;
            }
            catch (Exception _Ex)
            {
                Metodos.Save_Msg(this, _Ex.Message, "Guardar");
                MsgError = _Ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Each filter in pParam is applied only when it is set: Usuario, Empresa and Sucursal when
        /// above 0, and Fecha when it differs from 1 January 1900. For example, Usuario 7 with the
        /// other values at 0 and Fecha at 1900-01-01 lists every assignment of user 7. The method
        /// returns false both on an error and when nothing matches, so only MsgError tells the two
        /// apart.
        /// </summary>
        public bool Listar(ParamFilter pParam)
        {
            try
            {
                List<TRegSegSucursalxUsuario> Lista = new List<TRegSegSucursalxUsuario>();
                TQuery QBusqueda = new TQuery(_Transaccion.Conexion);
                QBusqueda.Selected(new TField("A", "Usuario_Id"));
                QBusqueda.Selected(new TField("A", "Emp_Id"));
                QBusqueda.Selected(new TField("A", "Suc_Id"));
                QBusqueda.Selected(new TField("A", "SxU_Fec_Actualizacion"));

                QBusqueda.From(new TFrom("Seg_Sucursal_x_Usuario", "A", true));
                if (pParam.Usuario > 0)
                {
                    QBusqueda.Where(new TField("A", "Usuario_Id"), OperadoresFiltros.Igual, new TValue(pParam.Usuario));
                }
                if (pParam.Empresa > 0)
                {
                    QBusqueda.Where(new TField("A", "Emp_Id"), OperadoresFiltros.Igual, new TValue(pParam.Empresa));
                }
                if (pParam.Sucursal > 0)
                {
                    QBusqueda.Where(new TField("A", "Suc_Id"), OperadoresFiltros.Igual, new TValue(pParam.Sucursal));
                }
                // A date of 1900-01-01 means no date filter. Any other date must equal the stored
                // timestamp exactly, time included, to match.
                if (pParam.Fecha != new DateTime(1900, 01, 01))
                {
                    QBusqueda.Where(new TField("A", "SxU_Fec_Actualizacion"), OperadoresFiltros.Igual, new TValue(pParam.Fecha));
                }

                if (QBusqueda.Open())
                {
                    if (QBusqueda.RowCount > 0)
                    {
                        _Eof = false;
                        Clear();
                        _Data.Tables.Add(QBusqueda.Data);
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
                    Metodos.Save_Msg(this, QBusqueda.MSG_Error, "Listar");
                    MsgError = QBusqueda.MSG_Error;
                    return false;
                }
            }
            catch (Exception _Ex)
            {
                Metodos.Save_Msg(this, _Ex.Message, "Listar");
                MsgError = _Ex.Message;
                return false;
            }
        }

        /// <summary>
        /// ColsList is emptied here, so each successful Listar replaces the previous list rather
        /// than adding to it. An empty result returns before this point and leaves the old list in
        /// place.
        /// </summary>
        private void Record_Load_List()
        {
            ColsList.Clear();
            foreach (DataRow _Row in _Data.Tables[0].Rows)
            {
                TRegSegSucursalxUsuario Rg = new TRegSegSucursalxUsuario();
                Rg = Record_Col(_Row);
                ColsList.Add(Rg);
            }
        }

        private void Record_Load()
        {
            Cols = new TRegSegSucursalxUsuario();
            Cols = Record_Col(_Data.Tables[0].Rows[0]);
        }

        /// <summary>
        /// Reads the three key parts as short, so they must be smallint columns, or
        /// Field&lt;short&gt; throws InvalidCastException. The update date must not be null. The
        /// new record is also stored in Cols.
        /// </summary>
        private TRegSegSucursalxUsuario Record_Col(DataRow pItem)
        {
            Cols = new TRegSegSucursalxUsuario();
            Cols.Usuario_Id = pItem.Field<short>("Usuario_Id");
            Cols.Emp_Id = pItem.Field<short>("Emp_Id");
            Cols.Suc_Id = pItem.Field<short>("Suc_Id");
            Cols.Fec_Actualizacion = pItem.Field<DateTime>("SxU_Fec_Actualizacion");
            return Cols;
        }

        public int Next_Identity()
        {
            try
            {
                int _Rspta = -1;
                return _Rspta;
            }
            catch (Exception _Ex)
            {
                Metodos.Save_Msg(this, _Ex.Message, "Next_Identity");
                MsgError = _Ex.Message;
                return -1;
            }
        }

        #endregion "Metodos"
    }
}

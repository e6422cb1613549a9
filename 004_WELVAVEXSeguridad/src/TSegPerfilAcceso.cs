/*
 * Reads, creates, updates and deletes access profiles in the Seg_PerfilAcceso table through the
 * TQuery, TInsert, TUpdate and TDelete builders, each bound to the connection of the inherited
 * _Transaccion. The two list methods share one select and one set of filters. listPerfilAccesoN
 * loads the result into the inherited _Data and into ColsList, and reports failure by returning
 * false. listPerfilAcceso builds and returns a fresh list and throws on failure, as the write
 * methods also do. existeValidar is the duplicate-description check for inserts and updates, and
 * deletePerfilAcceso removes a profile and its rows in two menu tables inside one transaction.
 */
using WELVAVEX.AccesoDatos;
using WELVAVEX.AccesoTablas;
using WELVAVEX.Mensajes;
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Linq;

namespace WELVAVEX.Seguridad
{
    public class TSegPerfilAcceso : TManagerTable
    {
        #region "Propiedades"

        /// <summary>
        /// Every Record_Col call overwrites this, so after a list load it holds the last row read
        /// rather than a row the caller picked.
        /// </summary>
        public TRegSegPerfilAcceso Cols { get; set; }
        /// <summary>
        /// Only listPerfilAccesoN fills this; listPerfilAcceso returns its own list and leaves this
        /// property untouched.
        /// </summary>
        public List<TRegSegPerfilAcceso> ColsList { get; set; }

        #endregion "Propiedades"

        #region "Constructores"

        public TSegPerfilAcceso(Acceso_Generico pConexion) : base(pConexion)
        {
            Cols = new TRegSegPerfilAcceso();
            ColsList = new List<TRegSegPerfilAcceso>();
            MsgError = "";
        }

        #endregion "Constructores"

        #region "Metodos"

        /// <summary>
        /// Runs the profile select and, on success, replaces the contents of _Data and ColsList
        /// with the result. On a query failure it logs the query error and returns false instead of
        /// throwing, and an exception also sets MsgError.
        /// </summary>
        public bool listPerfilAccesoN(int pid, string pDescripcion)
        {
            try
            {
                List<TRegSegPerfilAcceso> Lista = new List<TRegSegPerfilAcceso>();
                TQuery QBusqueda = new TQuery(_Transaccion.Conexion);
                QBusqueda.Selected(new TField("PerfilAcceso_ID"));
                QBusqueda.Selected(new TField("PerfilAcceso_Descripcion"));
                QBusqueda.Selected(new TField("PerfilAcceso_Activo"));
                QBusqueda.Selected(new TField("Usuario_Crea"));
                QBusqueda.Selected(new TField("PerfilAcceso_Fecha_Crea"));
                QBusqueda.Selected(new TField("Usuario_Modifica"));
                QBusqueda.Selected(new TField("PerfilAcceso_Fecha_Modifica"));
                QBusqueda.From(new TFrom("Seg_PerfilAcceso", true));

                // A pid of 0 or less adds no ID filter, and an empty description adds no
                // description filter, so (0, "") returns every profile ordered by ID, while (3,
                // "") selects only profile 3.
                if (pid > 0)
                {
                    QBusqueda.Where(new TField("PerfilAcceso_ID"), OperadoresFiltros.Igual, new TValue(pid));
                }

                if (pDescripcion != "")
                {
                    QBusqueda.Where(new TField("PerfilAcceso_Descripcion"), OperadoresFiltros.Igual, new TValue(pDescripcion));
                }

                QBusqueda.OrdenBy(new TField("PerfilAcceso_ID"), TipoOrden.Ascendente);

                if (QBusqueda.Open())
                {
                    // Record_Load_List reads _Data.Tables[0], so the query table is added right
                    // after Clear().
                    Clear();
                    ColsList.Clear();
                    _Data.Tables.Add(QBusqueda.Data);
                    // Record_Load_List appends to ColsList, so ColsList is emptied first.
                    Record_Load_List();
                    return true;
                }
                Metodos.Save_Msg(this, QBusqueda.MSG_Error, "listPerfilAcceso");
                return false;
            }
            catch (Exception ex)
            {
                Metodos.Save_Msg(this, ex.Message, ex.Source);
                MsgError = ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Uses the same select, filters and order as listPerfilAccesoN but maps the rows straight
        /// into a new list. It throws with the query's message when the query cannot be opened, and
        /// no matching rows yields an empty list rather than an exception.
        /// </summary>
        public List<TRegSegPerfilAcceso> listPerfilAcceso(int pid, string pDescripcion)
        {
            List<TRegSegPerfilAcceso> Lista = new List<TRegSegPerfilAcceso>();
            TQuery QBusqueda = new TQuery(_Transaccion.Conexion);
            QBusqueda.Selected(new TField("PerfilAcceso_ID"));
            QBusqueda.Selected(new TField("PerfilAcceso_Descripcion"));
            QBusqueda.Selected(new TField("PerfilAcceso_Activo"));
            QBusqueda.Selected(new TField("Usuario_Crea"));
            QBusqueda.Selected(new TField("PerfilAcceso_Fecha_Crea"));
            QBusqueda.Selected(new TField("Usuario_Modifica"));
            QBusqueda.Selected(new TField("PerfilAcceso_Fecha_Modifica"));
            QBusqueda.From(new TFrom("Seg_PerfilAcceso", true));

            if (pid > 0)
            {
                QBusqueda.Where(new TField("PerfilAcceso_ID"), OperadoresFiltros.Igual, new TValue(pid));
            }

            if (pDescripcion != "")
            {
                QBusqueda.Where(new TField("PerfilAcceso_Descripcion"), OperadoresFiltros.Igual, new TValue(pDescripcion));
            }

            QBusqueda.OrdenBy(new TField("PerfilAcceso_ID"), TipoOrden.Ascendente);

            if (QBusqueda.Open())
            {
                if (QBusqueda.Data.Rows.Count > 0)
                {
                    foreach (DataRow Fila in QBusqueda.Data.Rows)
                    {
                        TRegSegPerfilAcceso Registro = new TRegSegPerfilAcceso();
                        Registro.ID = Fila.Field<int>("PerfilAcceso_ID");
                        Registro.Descripcion = Fila.Field<string>("PerfilAcceso_Descripcion");
                        // Field<T> with a value type throws on a database NULL, so each of these
                        // columns must hold a value. A profile that has never been modified has
                        // no modify user or date, so those are read as nullable and default.
                        Registro.Activo = Fila.Field<bool>("PerfilAcceso_Activo");
                        Registro.UsuarioCrea = Fila.Field<int>("Usuario_Crea");
                        Registro.FechaCrea = Fila.Field<DateTime>("PerfilAcceso_Fecha_Crea");
                        Registro.UsuarioModifica = Fila.Field<int?>("Usuario_Modifica").GetValueOrDefault();
                        Registro.FechaModifica = Fila.Field<DateTime?>("PerfilAcceso_Fecha_Modifica").GetValueOrDefault();
                        Lista.Add(Registro);
                    }
                }
            }
            else
            {
                throw new Exception(QBusqueda.MSG_Error);
            }

            return Lista;
        }

        /// <summary>
        /// Inserts a new profile and returns true, or throws with the insert's error text, so it
        /// never returns false. The ID comes from the base class's GetNext_Identity for this table
        /// and column rather than from the database, and the creation date is sent as a TGetDate
        /// rather than a value taken in this process.
        /// </summary>
        public bool insertPerfilAcceso(string pDescripcion, bool pActivo, int pUsuario_Crea)
        {
            TInsert QInsert = new TInsert(_Transaccion.Conexion);
            QInsert.Clear();
            QInsert.Table = "Seg_PerfilAcceso";
            QInsert.Into("PerfilAcceso_ID", new TValue(GetNext_Identity("Seg_PerfilAcceso", "PerfilAcceso_ID")));
            QInsert.Into("PerfilAcceso_Descripcion", new TValue(pDescripcion));
            QInsert.Into("PerfilAcceso_Activo", new TValue(pActivo));
            QInsert.Into("Usuario_Crea", new TValue(pUsuario_Crea));
            QInsert.Into("PerfilAcceso_Fecha_Crea", new TGetDate());

            if (QInsert.Execute())
            {
                return true;
            }
            throw new Exception(QInsert.MSG_Error);
        }

        /// <summary>
        /// Overwrites the description, active flag and modify user of profile pId and stamps the
        /// modify date with TGetDate. It returns true or throws with the update's error text.
        /// </summary>
        public bool updatePerfilAcceso(int pId, string pDescripcion, bool pActivo, int pUsuario_Modifica)
        {
            TUpdate QUpdate = new TUpdate(_Transaccion.Conexion);
            QUpdate.Clear();
            QUpdate.Table = "Seg_PerfilAcceso";
            QUpdate.SetValue("PerfilAcceso_Descripcion", new TValue(pDescripcion));
            QUpdate.SetValue("PerfilAcceso_Activo", new TValue(pActivo));
            QUpdate.SetValue("Usuario_Modifica", new TValue(pUsuario_Modifica));
            QUpdate.SetValue("PerfilAcceso_Fecha_Modifica", new TGetDate());
            QUpdate.Where(new TField("PerfilAcceso_ID"), OperadoresFiltros.Igual, new TValue(pId));

            if (QUpdate.Execute())
            {
                return true;
            }
            throw new Exception(QUpdate.MSG_Error);
        }

        /// <summary>
        /// Returns true when the description is free and false when another row already has it. For
        /// an update, pass the profile's own ID so that row is excluded: (5, "Ventas") ignores
        /// profile 5 and returns false only if another profile is named "Ventas". For an insert,
        /// pass 0 so every row is checked. A query failure throws.
        /// </summary>
        public bool existeValidar(int pId, string pDescripcion)
        {
            bool Rspta = true;
            TQuery _Query = new TQuery(_Transaccion.Conexion);
            _Query.Selected(new TValue(1));
            _Query.From(new TFrom("Seg_PerfilAcceso", true));

            if (pId > 0)
            {
                _Query.Where(new TField("PerfilAcceso_ID"), OperadoresFiltros.Diferente, new TValue(pId));
            }

            _Query.Where(new TField("PerfilAcceso_Descripcion"), OperadoresFiltros.Igual, new TValue(pDescripcion));

            if (_Query.Open())
            {
                if (_Query.RowCount > 0)
                {
                    Rspta = false;
                }
            }
            else
            {
                throw new Exception(_Query.MSG_Error);
            }
            return Rspta;
        }

        /// <summary>
        /// Deletes profile pId with its dependent rows inside one transaction. The modify user is
        /// stamped on the profile first, then the rows with that ID are removed from
        /// Seg_MenuOpcionesXPerfil and Seg_MenuXPerfil, and the profile row itself goes last. If
        /// any step fails, the method rolls back and throws an exception with a fixed text, so the
        /// step's own message does not reach the caller. On success it commits and returns true.
        /// </summary>
        public bool deletePerfilAcceso(int pId, int pUsuario_Modifica)
        {
            bool Rspta = false;
            try
            {
                _Transaccion.BeginTransaction();

                TUpdate QUpdate = new TUpdate(_Transaccion.Conexion);
                QUpdate.Clear();
                QUpdate.Table = "Seg_PerfilAcceso";
                QUpdate.SetValue("Usuario_Modifica", new TValue(pUsuario_Modifica));
                QUpdate.Where(new TField("PerfilAcceso_ID"), OperadoresFiltros.Igual, new TValue(pId));

                if (QUpdate.Execute())
                {
                    Rspta = true;
                }
                else
                {
                    _Transaccion.RollBack();
                    throw new Exception(QUpdate.MSG_Error);
                }

                // The menu rows that carry this profile's ID are removed before the profile row,
                // so the profile disappears only after its dependents.
                TDelete _Delete = new TDelete(_Transaccion.Conexion);
                _Delete.Table = "Seg_MenuOpcionesXPerfil";
                _Delete.Where(new TField("PerfilAcceso_ID"), OperadoresFiltros.Igual, new TValue(pId));

                if (_Delete.Execute())
                {
                    Rspta = true;
                }
                else
                {
                    _Transaccion.RollBack();
                    throw new Exception(_Delete.MSG_Error);
                }

                _Delete.Clear();
                _Delete.Table = "Seg_MenuXPerfil";
                _Delete.Where(new TField("PerfilAcceso_ID"), OperadoresFiltros.Igual, new TValue(pId));
                if (_Delete.Execute())
                {
                    Rspta = true;
                }
                else
                {
                    _Transaccion.RollBack();
                    throw new Exception(_Delete.MSG_Error);
                }

                _Delete.Clear();
                _Delete.Table = "Seg_PerfilAcceso";
                _Delete.Where(new TField("PerfilAcceso_ID"), OperadoresFiltros.Igual, new TValue(pId));

                if (_Delete.Execute())
                {
                    Rspta = true;
                }
                else
                {
                    _Transaccion.RollBack();
                    throw new Exception(_Delete.MSG_Error);
                }

                _Transaccion.Commit();
            }
            catch (Exception)
            {
                _Transaccion.RollBack();
                throw new Exception("Error. RollBack.");
            }
            return Rspta;
        }

        public bool deleteValidar(int pId)
        {
            return true;
        }

        /// <summary>
        /// Appends one record per row of _Data.Tables[0]. Record_Col creates a new object for each
        /// row, so the list entries are distinct, and Cols ends up referring to the last one.
        /// </summary>
        private void Record_Load_List()
        {
            foreach (DataRow _Row in _Data.Tables[0].Rows)
            {
                TRegSegPerfilAcceso Rg = new TRegSegPerfilAcceso();
                Rg = Record_Col(_Row);
                ColsList.Add(Rg);
            }
        }

        private void Record_Load()
        {
            Cols = new TRegSegPerfilAcceso();
            Cols = Record_Col(_Data.Tables[0].Rows[0]);
        }

        /// <summary>
        /// Maps one row to a new record, which is both assigned to Cols and returned.
        /// Field&lt;T&gt; throws InvalidCastException when a column's type differs from T, so the
        /// ID and creator columns must be int and the active flag bit. A missing modify user or
        /// date becomes 0 or DateTime.MinValue.
        /// </summary>
        private TRegSegPerfilAcceso Record_Col(DataRow pItem)
        {
            Cols = new TRegSegPerfilAcceso();
            Cols.ID = pItem.Field<int>("PerfilAcceso_ID");
            Cols.Descripcion = pItem.Field<string>("PerfilAcceso_Descripcion");
            Cols.Activo = pItem.Field<bool>("PerfilAcceso_Activo");
            Cols.UsuarioCrea = pItem.Field<int>("Usuario_Crea");
            Cols.FechaCrea = pItem.Field<DateTime>("PerfilAcceso_Fecha_Crea");
            Cols.UsuarioModifica = pItem.Field<int?>("Usuario_Modifica").GetValueOrDefault();
            Cols.FechaModifica = pItem.Field<DateTime?>("PerfilAcceso_Fecha_Modifica").GetValueOrDefault();
            return Cols;
        }

        #endregion "Metodos"
    }
}

/*
 * Reads and writes rows of the PL_Areas table through the base table manager's query builders,
 * using the connection held in _Transaccion. Cols is the input for Guardar, Modificar and Eliminar
 * and the output of ListKey, while Listar and ListarEmpresa append mapped rows to ColsList. Every
 * method reports failure by returning false (or -1 for Next_Identity) and putting the text in
 * MsgError, and most failure paths also log it through Metodos.Save_Msg. Guardar first draws a new
 * Id from a stored procedure via Next_Identity and only then inserts.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using WELVAVEX.Mensajes;
using WELVAVEX.AccesoTablas;
using System.Data;
using System.Data.Common;

namespace WELVAVEX.Planillas
{
    public class TAreas : TManagerTable
    {
        #region Variablos o propiedatos 

        /// <summary>
        /// Current record, filled by ListKey through Record_Load and read by the write methods.
        /// Record_Col replaces it on every row it maps, so after a listing it holds the last row
        /// read.
        /// </summary>
        public TRegAreas Cols { get; set; }
        /// <summary>
        /// Result list for Listar and ListarEmpresa, which append one record per returned row
        /// through Record_Load_List.
        /// </summary>
        public List<TRegAreas> ColsList { get; set; }
        #endregion

        #region Constructor
        /// <summary>
        /// Starts with an empty record, an empty list and an empty MsgError, so callers can set
        /// fields of Cols directly before calling a write method.
        /// </summary>
        public TAreas(Acceso_Generico pConexion) : base(pConexion)
        {
            Cols = new TRegAreas();
            ColsList = new List<TRegAreas>();
            MsgError = "";
        }
        #endregion

        #region metodos noatomicos
        /// <summary>
        /// Updates the row whose Id equals Cols.Id, writing Descripcion and Usuario_Modifica from
        /// Cols. Usuario_Fecha_Actualiza is set from TGetDate, so the value of that property in
        /// Cols is not used. Returns false with MsgError set when the statement fails or throws.
        /// </summary>
        public bool Modificar()
        {
            try
            {
                bool resultado = true;
                TUpdate consulta = new TUpdate(_Transaccion.Conexion);
                consulta.Table = "PL_Areas";
                consulta.SetValue("Descripcion", new TValue(Cols.Descripcion));
                consulta.SetValue("Usuario_Modifica", new TValue(Cols.Usuario_Modifica));
                consulta.SetValue("Usuario_Fecha_Actualiza", new TGetDate());
                consulta.Where(new TField("Id"), OperadoresFiltros.Igual, new TValue(Cols.Id));

                if (consulta.Execute() == false)
                {
                    Metodos.Save_Msg(this, consulta.MSG_Error, "Modificar");
                    MsgError = consulta.MSG_Error;
                    resultado = false;
                }
                return resultado;
            }
            catch (Exception ex)
            {
                Metodos.Save_Msg(this, ex.Message, "Modificar");
                MsgError = ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Deletes by Cols.Id alone; no other field of Cols is read. Failures are handled the same
        /// way as in Modificar.
        /// </summary>
        public bool Eliminar()
        {
            try
            {
                bool resultado = true;
                TDelete consulta = new TDelete(_Transaccion.Conexion);
                consulta.Table = "PL_Areas";
                consulta.Where(new TField("Id"), OperadoresFiltros.Igual, new TValue(Cols.Id));

                if (consulta.Execute() == false)
                {
                    Metodos.Save_Msg(this, consulta.MSG_Error, "Eliminar");
                    MsgError = consulta.MSG_Error;
                    resultado = false;
                }
                return resultado;
            }
            catch (Exception ex)
            {
                Metodos.Save_Msg(this, ex.Message, "Eliminar");
                MsgError = ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Loads the single PL_Areas row whose Id equals Cols.Id into Cols. It returns false when
        /// the query fails or matches no row.
        /// </summary>
        public bool ListKey()
        {
            try
            {
                TRegAreas regTemp = new TRegAreas();
                TQuery consulta = new TQuery(_Transaccion.Conexion);
                consulta.Selected(new TField("A", "Id"));
                consulta.Selected(new TField("A", "Descripcion"));
                consulta.Selected(new TField("A", "Usuario_Modifica"));
                consulta.Selected(new TField("A", "Usuario_Fecha_Actualiza"));
                consulta.From(new TFrom("PL_Areas", "A"));
                consulta.Where(new TField("A", "Id"), OperadoresFiltros.Igual, new TValue(Cols.Id));

                if (consulta.Open())
                {
                    if (consulta.RowCount > 0)
                    {
                        this._Eof = false;
                        this.Clear();
                        // Record_Load reads _Data.Tables[0], so this result must be the first
                        // table in _Data when it is mapped.
                        _Data.Tables.Add(consulta.Data);
                        Record_Load();
                        return true;
                    }
                    Metodos.Save_Msg(this, "No se encontró el registro", "ListKey");
                    MsgError = consulta.MSG_Error;
                    return false;
                }
                Metodos.Save_Msg(this, consulta.MSG_Error, "ListKey");
                MsgError = consulta.MSG_Error;
                return false;
            }
            catch (Exception ex)
            {
                Metodos.Save_Msg(this, ex.Message, "ListKey");
                MsgError = ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Inserts a new area under an Id taken from Next_Identity. Because the Id is stored in
        /// Cols.Id before the insert, callers can read the new key from Cols after a true result.
        /// </summary>
        public bool Guardar()
        {
            try
            {
                bool resultado = true;
                TInsert consulta = new TInsert(_Transaccion.Conexion);

                // Next_Identity returns -1 when it fails, and the insert is then not attempted;
                // MsgError already holds the reason.
                Cols.Id = Next_Identity();
                if (Cols.Id == -1)
                {
                    return false;
                }

                consulta.Table = "PL_Areas";
                consulta.Into("Id", new TValue(Cols.Id));
                consulta.Into("Descripcion", new TValue(Cols.Descripcion));
                consulta.Into("Usuario_Modifica", new TValue(Cols.Usuario_Modifica));
                // The timestamp comes from TGetDate, so Cols.Usuario_Fecha_Actualiza is ignored on
                // insert, as it is in Modificar.
                consulta.Into("Usuario_Fecha_Actualiza", new TGetDate());
                
                if (consulta.Execute() == false)
                {
                    Metodos.Save_Msg(this, consulta.MSG_Error, "Guardar");
                    MsgError = consulta.MSG_Error;
                    resultado = false;
                }
                return resultado;
            }
            catch (Exception ex)
            {
                Metodos.Save_Msg(this, ex.Message, "Guardar");
                MsgError = ex.Message;
                return false;
            }
        }
        #endregion

        #region Metodos Listar
        /// <summary>
        /// Adds a condition only for each filter that is set: Id when it is greater than zero, and
        /// Descripcion when it is neither null nor empty. With neither set, every row of PL_Areas
        /// is returned. Descripcion is an exact equality match. An empty result returns false with
        /// MsgError set but is not logged.
        /// </summary>
        public bool Listar(ParamFilter pParam)
        {
            try
            {
                List<TRegAreas> loResultado = new List<TRegAreas>();
                TQuery consulta = new TQuery(_Transaccion.Conexion);
                consulta.Selected(new TField("A", "Id"));
                consulta.Selected(new TField("A", "Descripcion"));
                consulta.Selected(new TField("A", "Usuario_Modifica"));
                consulta.Selected(new TField("A", "Usuario_Fecha_Actualiza"));
                consulta.From(new TFrom("PL_Areas", "A"));

                if (pParam.Id > 0)
                {
                    consulta.Where(new TField("A", "Id"), OperadoresFiltros.Igual, new TValue(pParam.Id));
                }

                // The single & evaluates both sides. That does not throw here, because comparing a
                // null string with != is allowed.
                if ((pParam.Descripcion != null) & (pParam.Descripcion != ""))
                {
                    consulta.Where(new TField("A", "Descripcion"), OperadoresFiltros.Igual, new TValue(pParam.Descripcion));
                }

                if (consulta.Open())
                {
                    if (consulta.RowCount > 0)
                    {
                        this._Eof = false;
                        this.Clear();
                        _Data.Tables.Add(consulta.Data);
                        Record_Load_List();
                        return true;
                    }
                    MsgError = "No hay datos por mostrar";
                    return false;
                }
                Metodos.Save_Msg(this, consulta.MSG_Error, "Listar");
                MsgError = consulta.MSG_Error;
                return false;
            }
            catch (Exception ex)
            {
                Metodos.Save_Msg(this, ex.Message, "Listar");
                MsgError = ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Joins each area to its links in PL_Area_Empresa (B.Area = A.Id) and also selects
        /// B.Empresa, which Record_Col maps into the Empresa field. Because this is an inner join,
        /// areas with no link are left out. An area with several links appears once per link unless
        /// Empresa is filtered. Results are sorted by Descripcion ascending, and errors are logged
        /// under the name Listar.
        /// </summary>
        public bool ListarEmpresa(ParamFilter pParam)
        {
            try
            {
                List<TRegAreas> loResultado = new List<TRegAreas>();

                TJoin inner = new TJoin(TTipoJoin.Inner, "PL_Area_Empresa", "B");
                inner.Where(new TField("B", "Area"), OperadoresFiltros.Igual, new TField("A", "Id"));

                TQuery consulta = new TQuery(_Transaccion.Conexion);
                consulta.Selected(new TField("A", "Id"));
                consulta.Selected(new TField("A", "Descripcion"));
                consulta.Selected(new TField("A", "Usuario_Modifica"));
                consulta.Selected(new TField("A", "Usuario_Fecha_Actualiza"));
                consulta.Selected(new TField("B", "Empresa"));
                consulta.From(new TFrom("PL_Areas", "A"));
                consulta.From(inner);

                if (pParam.Empresa > 0)
                {
                    consulta.Where(new TField("B", "Empresa"), OperadoresFiltros.Igual, new TValue(pParam.Empresa));
                }

                // pParam.Area filters on the area's own Id; the join condition makes that equal to
                // B.Area.
                if (pParam.Area > 0)
                {
                    consulta.Where(new TField("A", "Id"), OperadoresFiltros.Igual, new TValue(pParam.Area));
                }

                consulta.OrdenBy("A","Descripcion" , TipoOrden.Ascendente);

                if (consulta.Open())
                {
                    if (consulta.RowCount > 0)
                    {
                        this._Eof = false;
                        this.Clear();
                        _Data.Tables.Add(consulta.Data);
                        Record_Load_List();
                        return true;
                    }
                    MsgError = "No hay datos por mostrar";
                    return false;
                }
                Metodos.Save_Msg(this, consulta.MSG_Error, "Listar");
                MsgError = consulta.MSG_Error;
                return false;
            }
            catch (Exception ex)
            {
                Metodos.Save_Msg(this, ex.Message, "Listar");
                MsgError = ex.Message;
                return false;
            }
        }
        #endregion

        #region Metodos Privados
        /// <summary>
        /// Maps every row of the first table in _Data and appends it to ColsList. Each Record_Col
        /// call along the way also overwrites Cols.
        /// </summary>
        private void Record_Load_List()
        {
            foreach (DataRow item in _Data.Tables[0].Rows)
            {
                TRegAreas regTemp = new TRegAreas();
                regTemp = Record_Col(item);
                ColsList.Add(regTemp);
            }
        }

        /// <summary>
        /// Maps only row 0 of the first table. Callers check RowCount &gt; 0 beforehand, so that
        /// row exists.
        /// </summary>
        private void Record_Load()
        {
            Cols = new TRegAreas();
            Cols = Record_Col(_Data.Tables[0].Rows[0]);
        }

        /// <summary>
        /// Builds a new TRegAreas from the row, assigns it to Cols and returns it. Field&lt;int&gt;
        /// and Field&lt;DateTime&gt; throw on a database null, and that exception ends up in the
        /// calling method's catch. Empresa is read only when the column exists, as it does in
        /// ListarEmpresa results; otherwise it is 0.
        /// </summary>
        private TRegAreas Record_Col(DataRow pItem)
        {
            Cols = new TRegAreas();
            Cols.Id = pItem.Field<int>("Id");
            Cols.Descripcion = pItem.Field<string>("Descripcion");
            Cols.Usuario_Modifica = pItem.Field<string>("Usuario_Modifica");
            Cols.Usuario_Fecha_Actualiza = pItem.Field<DateTime>("Usuario_Fecha_Actualiza");

            Cols.Empresa = pItem.Table.Columns.Contains("Empresa") ? pItem.Field<int>("Empresa") : 0;
            return Cols;
        }

        /// <summary>
        /// Runs the PL_ConsecutivoWeb stored procedure with the two inputs shown and returns the
        /// int in the first column of the first result row, or -1 on failure. The result table is
        /// kept in _Data under the name Consecutivo. An empty result makes Rows[0] throw, and the
        /// catch turns that into -1.
        /// </summary>
        public int Next_Identity()
        {
            try
            {
                int iResul = -1;

                TStoreProcedure Qry = new TStoreProcedure(_Transaccion.Conexion);
                Qry.ResultData = true;
                Qry.SpName = "PL_ConsecutivoWeb";
                Qry.Param(new TValue(999999), TTipoParamSP.Input);
                Qry.Param(new TValue("Areas"), TTipoParamSP.Input);

                if (Qry.Execute())
                {
                    Qry.Data.TableName = "Consecutivo";
                    // A DataSet rejects two tables with the same name, so any earlier Consecutivo
                    // table is removed before the new one is added.
                    if (_Data.Tables.Contains("Consecutivo"))
                    {
                        _Data.Tables.Remove("Consecutivo");
                    }

                    _Data.Tables.Add(Qry.Data);
                    iResul = Qry.Data.Rows[0].Field<int>(0);

                }
                else
                {
                    // This branch sets MsgError without logging through Metodos.Save_Msg, unlike
                    // the catch below.
                    this.MsgError = Qry.MSG_Error;
                    iResul = -1;
                }
                return iResul;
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

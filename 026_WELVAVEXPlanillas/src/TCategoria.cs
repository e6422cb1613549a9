/*
 * Maintains rows of PL_Categoria, each holding an id, a description, minimum, recommended and
 * maximum salary amounts, and audit columns. All queries run through the access layer's builders
 * on the inherited transaction's connection. Cols works in both directions: Guardar, Modificar and
 * Eliminar read values and the id key from it, while ListKey and Listar write query results back
 * into it. Before each insert, Guardar draws a new id from the PL_ConsecutivoWeb stored procedure
 * via Next_Identity. Each data method catches exceptions, records them in MsgError and through
 * Metodos.Save_Msg, and returns false or -1.
 */
using WELVAVEX.AccesoTablas;
using WELVAVEX.Mensajes;
using System;
using System.Collections.Generic;
using System.Data;


namespace WELVAVEX.Planillas
{
	public class TCategoria : TManagerTable
	{
		/// <summary>
		/// Current record. Writes take their values and the id key from it, and result mapping
		/// replaces it, so callers must set it before calling and re-read it afterwards.
		/// </summary>
		public TRegCategoria Cols { get; set; }
		/// <summary>
		/// Filled by Listar in Descripcion order. The code here only appends to it and never resets
		/// it.
		/// </summary>
		public List<TRegCategoria> ColsList { get; set; }

		/// <summary>
		/// Starts with an empty record, an empty list and a blank MsgError so they are usable
		/// before any query. The connection is passed to the base class.
		/// </summary>
		public TCategoria(Acceso_Generico pConexion)
		: base(pConexion)
		{
			this.Cols = new TRegCategoria();
			this.ColsList = new List<TRegCategoria>();
			this.MsgError = "";
		}


		/// <summary>
		/// Updates every non-key column of the row whose id matches Cols.id. The modification date
		/// comes from TGetDate, so any value in Cols.Usuario_Fecha_Actualiza is ignored, while
		/// Usuario_Modifica is taken from Cols.
		/// </summary>
		public bool Modificar()
		{
			try
			{
				bool resultado = true;
				TUpdate _query = new TUpdate(this._Transaccion.Conexion);
				_query.Table = "PL_Categoria";
				_query.SetValue("Descripcion", new TValue(this.Cols.Descripcion));
				_query.SetValue("SalMinimo", new TValue(this.Cols.SalMinimo));
				_query.SetValue("SalRecomendado", new TValue(this.Cols.SalRecomendado));
				_query.SetValue("SalMaximo", new TValue(this.Cols.SalMaximo));
				_query.SetValue("Usuario_Modifica", new TValue(this.Cols.Usuario_Modifica));
				_query.SetValue("Usuario_Fecha_Actualiza", new TGetDate());
				//************************************
				_query.Where(new TField("id"), OperadoresFiltros.Igual, new TValue(this.Cols.id));
				if (!_query.Execute())
				{// Si la ejecución no es correcta
					Metodos.Save_Msg(this, _query.MSG_Error, "Modificar");
					this.MsgError = _query.MSG_Error;
					resultado = false;
				}
				return resultado;
			}
			catch (Exception ex)
			{
				Metodos.Save_Msg(this, ex.Message, "Modificar");
				this.MsgError = ex.Message;
				return false;
			}
		}

        /// <summary>
        /// Runs two steps on the same connection. The first stamps Usuario_Modifica and the current
        /// date on the row. The second deletes the row. If the stamp fails, the method returns at
        /// once and the delete is never attempted. If the stamp succeeds but the delete fails, the
        /// stamped row remains.
        /// </summary>
        public bool Eliminar()
        {
            try
            {
                bool resultado = true;
                TUpdate _query1 = new TUpdate(this._Transaccion.Conexion);
                _query1.Table = "PL_Categoria";
                _query1.SetValue("Usuario_Modifica", new TValue(this.Cols.Usuario_Modifica));
                _query1.SetValue("Usuario_Fecha_Actualiza", new TGetDate());
                //************************************
                _query1.Where(new TField("id"), OperadoresFiltros.Igual, new TValue(this.Cols.id));
                if (!_query1.Execute())
                {// Si la ejecución no es correcta
                    Metodos.Save_Msg(this, _query1.MSG_Error, "Modificar del eliminar");
                    this.MsgError = _query1.MSG_Error;
                    resultado = false;
                    return resultado;
                }

                // The delete runs only after the audit update above has succeeded, and it uses the
                // same id condition.
                TDelete _query = new TDelete(this._Transaccion.Conexion);
                _query.Table = "PL_Categoria";
                //************************************
                _query.Where(new TField("id"), OperadoresFiltros.Igual, new TValue(this.Cols.id));
                if (!_query.Execute())
                {// Si la ejecución no es correcta
                    Metodos.Save_Msg(this, _query.MSG_Error, "Eliminar");
                    this.MsgError = _query.MSG_Error;
					resultado = false;
                }                
                return resultado;
            }
            catch (Exception ex)
            {
                Metodos.Save_Msg(this, ex.Message, "Eliminar");
                this.MsgError = ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Looks up the category by Cols.id alone. When it is found, Record_Load replaces Cols with
        /// the first returned row, including its audit columns.
        /// </summary>
        public bool ListKey()
        {
            try
            {
                TRegCategoria _Col = new TRegCategoria();
                TQuery _query = new TQuery(this._Transaccion.Conexion);
                _query.Selected(new TField("A", "id"));
                _query.Selected(new TField("A", "Descripcion"));
                _query.Selected(new TField("A", "SalMinimo"));
                _query.Selected(new TField("A", "SalRecomendado"));
                _query.Selected(new TField("A", "SalMaximo"));
                _query.Selected(new TField("A", "Usuario_Modifica"));
                _query.Selected(new TField("A", "Usuario_Fecha_Actualiza"));
                _query.From(new TFrom("PL_Categoria", "A", true));
//************************************
				_query.Where(new TField("A","id"), OperadoresFiltros.Igual, new TValue(this.Cols.id));
                if (_query.Open())
                {
                    // No rows is reported as false with a fixed not-found log entry. This is
                    // separate from the query failing to open, which logs the query's own error.
                    if (_query.RowCount > 0)
                    {
						this._Eof = false;
						this.Clear();
                        this._Data.Tables.Add(_query.Data);
						Record_Load();
                        return true;
                    }
                    else
                    {
            			Metodos.Save_Msg(this, "No se encontró el registro", "ListKey");
                        this.MsgError = _query.MSG_Error;
                        return false;
                    }
                }
                else
                {
            		Metodos.Save_Msg(this, _query.MSG_Error, "ListKey");
                    this.MsgError = _query.MSG_Error;
                    return false;
                }

            }
            catch (Exception ex)
            {
                Metodos.Save_Msg(this, ex.Message, "ListKey");
                this.MsgError = ex.Message;
                return false;
            }

        }


        /// <summary>
        /// Any id the caller put in Cols is overwritten. Cols.id ends up holding the drawn number
        /// even when the insert fails, and -1 when the draw itself fails.
        /// </summary>
        public bool Guardar()
        {
            try
            {
                bool resultado = true;
                TInsert _query = new TInsert(this._Transaccion.Conexion);
                // Next_Identity returns -1 on failure, and then the insert is not attempted. The
                // counter is drawn before the insert, so a failed insert still uses up a number.
                Cols.id = this.Next_Identity();
                if (Cols.id == -1)
                {
                    return false;
                }
//************************************
                _query.Table = "PL_Categoria";
                _query.Into("id", new TValue(this.Cols.id));
                _query.Into("Descripcion", new TValue(this.Cols.Descripcion));
                _query.Into("SalMinimo", new TValue(this.Cols.SalMinimo));
                _query.Into("SalRecomendado", new TValue(this.Cols.SalRecomendado));
                _query.Into("SalMaximo", new TValue(this.Cols.SalMaximo));
                _query.Into("Usuario_Modifica", new TValue(this.Cols.Usuario_Modifica));
                // The insert date comes from TGetDate rather than from Cols, as it does in
                // Modificar.
                _query.Into("Usuario_Fecha_Actualiza", new TGetDate());
                if (!_query.Execute())
                {// Si la ejecución no es correcta
                    Metodos.Save_Msg(this, _query.MSG_Error, "Guardar");
                    this.MsgError = _query.MSG_Error; 
                    resultado = false; 
                }
                return resultado;
            }
            catch (Exception ex)
            {
                Metodos.Save_Msg(this, ex.Message, "Guardar");
                this.MsgError = ex.Message;
                return false;
            }

        }



		/// <summary>
		/// Filters only on id (when above zero) and on an exact Descripcion (when not null or
		/// empty). For example, Id 0 and Descripcion "" reads every category. The rows are ordered
		/// by Descripcion ascending, and ColsList keeps that order.
		/// </summary>
		public bool Listar(ParamFilter pParam)
		{
			try
			{
				List<TRegCategoria> _ColsList = new List<TRegCategoria>();
 				TQuery _query = new TQuery(this._Transaccion.Conexion);
                _query.Selected(new TField("A", "id"));
                _query.Selected(new TField("A", "Descripcion"));
                _query.Selected(new TField("A", "SalMinimo"));
                _query.Selected(new TField("A", "SalRecomendado"));
                _query.Selected(new TField("A", "SalMaximo"));
                _query.Selected(new TField("A", "Usuario_Modifica"));
                _query.Selected(new TField("A", "Usuario_Fecha_Actualiza"));
                _query.From(new TFrom("PL_Categoria", "A", true));
//************************************
                if (pParam.Id > 0)
                {
				    _query.Where(new TField("A","id"), OperadoresFiltros.Igual, new TValue(pParam.Id));
                }
                if (pParam.Descripcion != null && pParam.Descripcion != "")
                {
				    _query.Where(new TField("A","Descripcion"), OperadoresFiltros.Igual, new TValue(pParam.Descripcion));
                }
				_query.OrdenBy(new TField("A","Descripcion"), TipoOrden.Ascendente);
                if (_query.Open())
                {
                    if (_query.RowCount > 0)
                    {
						this._Eof = false;
						this.Clear();
                        this._Data.Tables.Add(_query.Data);
						Record_Load_List();
                        return true;
                    }
                    else
                    {
						// An empty result sets MsgError but is not passed to Save_Msg, unlike the
						// not-found case in ListKey.
						this.MsgError = "No hay datos por mostrar";
                        return false;
                    }
                }
                else
                {
            		Metodos.Save_Msg(this, _query.MSG_Error, "Listar");
                    this.MsgError = _query.MSG_Error;
                    return false;
                }

			}
			catch (Exception ex)
			{
            	Metodos.Save_Msg(this, ex.Message, "Listar");
                this.MsgError = ex.Message;
				return false;
			}
		}

        /// <summary>
        /// Appends one record per row of the first table in _Data. Record_Col writes through
        /// this.Cols, so after the loop Cols is the same object as the last list entry.
        /// </summary>
        private void Record_Load_List()
        {
            foreach (DataRow pItem in this._Data.Tables[0].Rows)
            {
                TRegCategoria _Col = new TRegCategoria();
                _Col = Record_Col(pItem);
                this.ColsList.Add(_Col);
            }
        }
		/// <summary>
		/// Maps only the first row. Both callers check RowCount &gt; 0 first, because Rows[0] on an
		/// empty table throws.
		/// </summary>
		private void Record_Load()
		{
			this.Cols = new TRegCategoria();
			this.Cols = Record_Col(this._Data.Tables[0].Rows[0]);
		}

		/// <summary>
		/// Creates a fresh record for each row, stores it in this.Cols and returns it, so every
		/// call replaces Cols. Field&lt;int&gt;, Field&lt;decimal&gt; and Field&lt;DateTime&gt;
		/// throw InvalidCastException on a database NULL, while the string columns come back as
		/// null.
		/// </summary>
		private TRegCategoria Record_Col(DataRow pItem)
		{
			this.Cols = new TRegCategoria();
			this.Cols.id = pItem.Field<int>("id");
			this.Cols.Descripcion = pItem.Field<string>("Descripcion");
			this.Cols.SalMinimo = pItem.Field<decimal>("SalMinimo");
			this.Cols.SalRecomendado = pItem.Field<decimal>("SalRecomendado");
			this.Cols.SalMaximo = pItem.Field<decimal>("SalMaximo");
			this.Cols.Usuario_Modifica = pItem.Field<string>("Usuario_Modifica");
			this.Cols.Usuario_Fecha_Actualiza = pItem.Field<DateTime>("Usuario_Fecha_Actualiza");
			return this.Cols;
		}
        /// <summary>
        /// Calls PL_ConsecutivoWeb with the two input values shown and returns the first column of
        /// the first result row as an int. It returns -1 with MsgError set when Execute fails or an
        /// exception is raised.
        /// </summary>
        public int Next_Identity()
        {
            try
            {
                int resultado = -1;
                TStoreProcedure _query = new TStoreProcedure(this._Transaccion.Conexion);
                _query.ResultData = true;
                _query.SpName = "PL_ConsecutivoWeb";
                _query.Param(new TValue(999999), TTipoParamSP.Input);
                _query.Param(new TValue("CATEGORIA"), TTipoParamSP.Input);
                if (_query.Execute())
                {
                    _query.Data.TableName = "Consecutivo";
                    // DataSet.Tables.Add throws DuplicateNameException when a table with the same
                    // name is already present. Removing any earlier Consecutivo table first lets
                    // Guardar run repeatedly on one instance.
                    if (this._Data.Tables.Contains("Consecutivo"))
                    {
                        this._Data.Tables.Remove("Consecutivo");
                    }
                    this._Data.Tables.Add(_query.Data);
                    // A result with no rows makes Rows[0] throw. The catch below turns that into
                    // -1, so Guardar skips the insert.
                    resultado = _query.Data.Rows[0].Field<int>(0);
                }
                else
                {
                    this.MsgError = _query.MSG_Error;
                    resultado = -1;
                }
                //***
                return resultado;
            }
            catch (Exception ex)
            {
                Metodos.Save_Msg(this, ex.Message, "Next_Identity");
                this.MsgError = ex.Message;
                return -1;
            }
        }
	}

}

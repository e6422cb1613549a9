/*
 * Maps two tables, PL_Oficinas and Pl_Pais, to manager classes that insert, update, delete and
 * read rows through query builder objects created on the connection of the transaction held in
 * _Transaccion. Each class keeps the current row in Cols and list results in ColsList. A lookup or
 * list first copies the query result into the shared _Data DataSet, then converts its rows with
 * Record_Col. Every bool operation returns false instead of throwing and leaves the error text in
 * MsgError. For offices the key has five columns, and Guardar draws the id from a stored procedure
 * before inserting.
 */
namespace WELVAVEX.Planillas
{
	using WELVAVEX.AccesoTablas;
	using System;
	using System.Data;
	using System.Collections.Generic;

	/// <summary>
	/// Before calling Modificar, Eliminar or ListKey, the caller fills the five key fields of Cols:
	/// Empresa, Area, Depto, Seccion and id. All three methods filter on the same five columns.
	/// </summary>
	public class  TOficinas : TManagerTable
	{
		/// <summary>
		/// Current record. It is the input for writes and key lookups and the output of ListKey.
		/// Record_Col also overwrites it, so after Listar it holds the last listed row.
		/// </summary>
		public TRegOficinas Cols { get; set; }
		/// <summary>
		/// Filled by Listar through Record_Load_List, which appends with Add.
		/// </summary>
		public List<TRegOficinas> ColsList { get; set; }

		/// <summary>
		/// Starts with an empty record, an empty list and an empty MsgError, so MsgError stays
		/// empty until an operation sets it.
		/// </summary>
		public TOficinas(Acceso_Generico pConexion) : base(pConexion)
		{
			Cols = new TRegOficinas();
			ColsList = new List<TRegOficinas>();
			MsgError = "";
		}

		/// <summary>
		/// Updates the non-key columns of the row that matches the five key fields of Cols.
		/// Usuario_Fecha_Actualiza is set by TGetDate, not taken from Cols. The method checks only
		/// the result of Execute, not how many rows changed, so a key that matches nothing still
		/// returns true.
		/// </summary>
		public bool Modificar()
		{
			try
			{
				bool Result = true;
				var q = new TUpdate(_Transaccion.Conexion);
				q.Table = "PL_Oficinas";
				q.SetValue("Descripcion", new TValue(Cols.Descripcion));
				q.SetValue("Centro_Costo", new TValue(Cols.Centro_Costo));
				q.SetValue("Cantidad_Plazas", new TValue(Cols.Cantidad_Plazas));
				q.SetValue("Usuario_Modifica", new TValue(Cols.Usuario_Modifica));
				q.SetValue("Usuario_Fecha_Actualiza", new TGetDate());
				q.SetValue("Control_Marcas", new TValue(Cols.Control_Marcas));
				q.SetValue("Centro_Costo2", new TValue(Cols.Centro_Costo2)); 
				q.SetValue("Centro_Costo3", new TValue(Cols.Centro_Costo3)); 
				q.SetValue("Centro_Costo4", new TValue(Cols.Centro_Costo4)); 
				q.SetValue("Centro_Costo5", new TValue(Cols.Centro_Costo5));  
				// These five conditions are the row key, the same set used by Eliminar and
				// ListKey.
				q.Where(new TField("Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));
				q.Where(new TField("Area"), OperadoresFiltros.Igual, new TValue(Cols.Area));
				q.Where(new TField("Depto"), OperadoresFiltros.Igual, new TValue(Cols.Depto));
				q.Where(new TField("Seccion"), OperadoresFiltros.Igual, new TValue(Cols.Seccion));
				q.Where(new TField("id"), OperadoresFiltros.Igual, new TValue(Cols.id));
				// On failure, the builder's message is logged under the method name and also kept
				// in MsgError for the caller.
				if ( ! q.Execute() )
				{
					WELVAVEX.Mensajes.Metodos.Save_Msg(this, q.MSG_Error, "Modificar");
					MsgError = q.MSG_Error;
					Result = false;
				}
				return Result;
			}
			catch (Exception Ex)
			{
				WELVAVEX.Mensajes.Metodos.Save_Msg(this, Ex.Message, "Modificar");
				MsgError = Ex.Message;
				return false;
			}
		}

		/// <summary>
		/// Deletes by the same five-part key as Modificar. As there, true means only that Execute
		/// succeeded.
		/// </summary>
		public bool Eliminar()
		{
			try
			{
				bool Result = true;
				var q = new TDelete(_Transaccion.Conexion);
				q.Table = "PL_Oficinas";
				q.Where(new TField("Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));
				q.Where(new TField("Area"), OperadoresFiltros.Igual, new TValue(Cols.Area));
				q.Where(new TField("Depto"), OperadoresFiltros.Igual, new TValue(Cols.Depto));
				q.Where(new TField("Seccion"), OperadoresFiltros.Igual, new TValue(Cols.Seccion));
				q.Where(new TField("id"), OperadoresFiltros.Igual, new TValue(Cols.id));
				if ( ! q.Execute() )
				{
					WELVAVEX.Mensajes.Metodos.Save_Msg(this, q.MSG_Error, "Eliminar");
					MsgError = q.MSG_Error;
					Result = false;
				}
				return Result;
			}
			catch (Exception Ex)
			{
				WELVAVEX.Mensajes.Metodos.Save_Msg(this, Ex.Message, "Eliminar");
				MsgError = Ex.Message;
				return false;
			}
		}

		/// <summary>
		/// Reads one office by its full key into Cols. On a hit it resets _Eof and calls Clear
		/// before adding the result, so the row sits in Tables[0]. Record_Load then maps that first
		/// row.
		/// </summary>
		public bool ListKey()
		{
			try
			{
				var q = new TQuery(_Transaccion.Conexion);
				q.Selected(new TField("A", "Empresa"));
				q.Selected(new TField("A", "Area"));
				q.Selected(new TField("A", "Depto"));
				q.Selected(new TField("A", "Seccion"));
				q.Selected(new TField("A", "id"));
				q.Selected(new TField("A", "Descripcion"));
				q.Selected(new TField("A", "Centro_Costo"));
				q.Selected(new TField("A", "Cantidad_Plazas"));
				q.Selected(new TField("A", "Usuario_Modifica"));
				q.Selected(new TField("A", "Usuario_Fecha_Actualiza"));
				q.Selected(new TField("A", "Control_Marcas")); 
				q.Selected(new TField("A", "Centro_Costo2")); 
				q.Selected(new TField("A", "Centro_Costo3")); 
				q.Selected(new TField("A", "Centro_Costo4")); 
				q.Selected(new TField("A", "Centro_Costo5"));  
				q.From(new TFrom("PL_Oficinas", "A", true));
				q.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));
				q.Where(new TField("A", "Area"), OperadoresFiltros.Igual, new TValue(Cols.Area));
				q.Where(new TField("A", "Depto"), OperadoresFiltros.Igual, new TValue(Cols.Depto));
				q.Where(new TField("A", "Seccion"), OperadoresFiltros.Igual, new TValue(Cols.Seccion));
				q.Where(new TField("A", "id"), OperadoresFiltros.Igual, new TValue(Cols.id));
				if ( q.Open() )
				{
					// With no match, the log gets a not-found text, but MsgError receives
					// q.MSG_Error, not that text.
					if (q.RowCount>0)
					{
						_Eof = false;
						Clear();
						_Data.Tables.Add(q.Data);
						Record_Load(); 
						return true;
					}
					else
					{
						WELVAVEX.Mensajes.Metodos.Save_Msg(this, "No se encontró el registro", "ListKey");
						MsgError = q.MSG_Error;
						return false;
					}
				}
				else
				{
					WELVAVEX.Mensajes.Metodos.Save_Msg(this, q.MSG_Error, "ListKey");
					MsgError = q.MSG_Error;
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
		/// Inserts Cols as a new office. The id comes from Next_Identity and replaces any id the
		/// caller set, and it stays in Cols.id after the save.
		/// </summary>
		public bool Guardar()
		{
			try
			{
				bool Result = true;
				var q = new TInsert(_Transaccion.Conexion);
				// Guardar requests the office number from the sequence before building the insert,
				// so Cols.Empresa must already be set. Next_Identity returns -1 on failure, and
				// the save then stops without inserting.
				Cols.id = Next_Identity();
				if (Cols.id == -1)
				{
					// Next_Identity has already set MsgError on each of its failure paths, so here
					// it is only logged.
					WELVAVEX.Mensajes.Metodos.Save_Msg(this, MsgError, "Guardar");
					return false;
				}
				q.Table = "PL_Oficinas";
				q.Into("Empresa", new TValue(Cols.Empresa));
				q.Into("Area", new TValue(Cols.Area));
				q.Into("Depto", new TValue(Cols.Depto));
				q.Into("Seccion", new TValue(Cols.Seccion));
				q.Into("id", new TValue(Cols.id));
				q.Into("Descripcion", new TValue(Cols.Descripcion));
				q.Into("Centro_Costo", new TValue(Cols.Centro_Costo));
				q.Into("Cantidad_Plazas", new TValue(Cols.Cantidad_Plazas));
				q.Into("Usuario_Modifica", new TValue(Cols.Usuario_Modifica));
				q.Into("Usuario_Fecha_Actualiza", new TGetDate());
				q.Into("Control_Marcas", new TValue(Cols.Control_Marcas));
				q.Into("Centro_Costo2", new TValue(Cols.Centro_Costo2));
				q.Into("Centro_Costo3", new TValue(Cols.Centro_Costo3));
				q.Into("Centro_Costo4", new TValue(Cols.Centro_Costo4));
				q.Into("Centro_Costo5", new TValue(Cols.Centro_Costo5)); 
				if ( ! q.Execute() )
				{
					WELVAVEX.Mensajes.Metodos.Save_Msg(this, q.MSG_Error, "Guardar");
					MsgError = q.MSG_Error;
					Result = false;
				}
				return Result;
			}
			catch (Exception Ex)
			{
				WELVAVEX.Mensajes.Metodos.Save_Msg(this, Ex.Message, "Guardar");
				MsgError = Ex.Message;
				return false;
			}
		}

		/// <summary>
		/// Filters only on the pParam fields that are set: numbers above zero, and a Descripcion
		/// that is non-null and non-empty. Example: Empresa 3, Area 0, Depto 7 filters on Empresa =
		/// 3 and Depto = 7 only. With nothing set, every office is returned, ordered by
		/// Descripcion.
		/// </summary>
		public bool Listar(ParamFilter pParam)
		{
				try
				{
					var q = new TQuery(_Transaccion.Conexion);
					q.Selected(new TField("A", "Empresa"));
					q.Selected(new TField("A", "Area"));
					q.Selected(new TField("A", "Depto"));
					q.Selected(new TField("A", "Seccion"));
					q.Selected(new TField("A", "id"));
					q.Selected(new TField("A", "Descripcion"));
					q.Selected(new TField("A", "Centro_Costo"));
					q.Selected(new TField("A", "Cantidad_Plazas"));
					q.Selected(new TField("A", "Usuario_Modifica"));
					q.Selected(new TField("A", "Usuario_Fecha_Actualiza"));
					q.Selected(new TField("A", "Control_Marcas"));
					q.Selected(new TField("A", "Centro_Costo2")); 
					q.Selected(new TField("A", "Centro_Costo3")); 
					q.Selected(new TField("A", "Centro_Costo4")); 
					q.Selected(new TField("A", "Centro_Costo5"));  
					q.From(new TFrom("PL_Oficinas", "A", true));
					if ( pParam.Empresa > 0 )
					{
						q.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(pParam.Empresa));
					}
					if ( pParam.Area > 0 )
					{
						q.Where(new TField("A", "Area"), OperadoresFiltros.Igual, new TValue(pParam.Area));
					}
					if ( pParam.Depto > 0 )
					{
						q.Where(new TField("A", "Depto"), OperadoresFiltros.Igual, new TValue(pParam.Depto));
					}
					if ( pParam.Seccion > 0 )
					{
						q.Where(new TField("A", "Seccion"), OperadoresFiltros.Igual, new TValue(pParam.Seccion));
					}
					if ( pParam.Id > 0 )
					{
						q.Where(new TField("A", "id"), OperadoresFiltros.Igual, new TValue(pParam.Id));
					}
					// The & operator evaluates both sides. That causes no error here, because
					// comparing a null string with "" does not throw.
					if ( pParam.Descripcion != null & pParam.Descripcion != "")
					{
						q.Where(new TField("A", "Descripcion"), OperadoresFiltros.Igual, new TValue(pParam.Descripcion));
					}  
					q.OrdenBy("A", "Descripcion");
					if ( q.Open() )
					{
						// An empty result sets a message but, unlike a failed Open, is not logged.
						if (q.RowCount>0)
						{
							_Eof = false;
							Clear();
							_Data.Tables.Add(q.Data);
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
						WELVAVEX.Mensajes.Metodos.Save_Msg(this, q.MSG_Error, "Listar");
						MsgError = q.MSG_Error;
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
		/// Maps each row of Tables[0] into a record and appends it to ColsList. Record_Col's result
		/// replaces the TRegOficinas created just before it.
		/// </summary>
		private void Record_Load_List()
		{
			foreach (DataRow Dr in _Data.Tables[0].Rows)
			{
			    var _with1 = new TRegOficinas();
				_with1 = Record_Col(Dr);
				ColsList.Add(_with1);
			} 
		}

		/// <summary>
		/// Uses only the first row. ListKey calls it only after checking RowCount &gt; 0.
		/// </summary>
		private void Record_Load()
        { 
            Cols = new TRegOficinas();  
    		Cols = Record_Col(_Data.Tables[0].Rows[0]); 
		}
        /// <summary>
        /// Builds a record from one row and also stores it in Cols. The int, DateTime and bool
        /// columns are read with Field&lt;T&gt;, which throws on DBNull for non-nullable types. A
        /// NULL in any of them therefore ends in the caller's catch, which returns false.
        /// </summary>
        private TRegOficinas Record_Col(DataRow pItem)
        {
            Cols = new TRegOficinas(); 
                Cols.Empresa = pItem.Field<int>("Empresa");
                Cols.Area = pItem.Field<int>("Area");
                Cols.Depto = pItem.Field<int>("Depto");
                Cols.Seccion = pItem.Field<int>("Seccion");
                Cols.id = pItem.Field<int>("id");
                Cols.Descripcion = pItem.Field<string>("Descripcion");
                Cols.Centro_Costo = pItem.Field<int>("Centro_Costo");
                Cols.Cantidad_Plazas = pItem.Field<int>("Cantidad_Plazas");
                Cols.Usuario_Modifica = pItem.Field<string>("Usuario_Modifica");
                Cols.Usuario_Fecha_Actualiza = pItem.Field<DateTime>("Usuario_Fecha_Actualiza");
                Cols.Control_Marcas = pItem.Field<bool>("Control_Marcas");
                // The Contains checks let a result without the extra cost-center columns load with
                // 0 for them. Listar and ListKey both select all four.
                Cols.Centro_Costo2 = pItem.Table.Columns.Contains("Centro_Costo2") ? pItem.Field<int>("Centro_Costo2") : 0;
                Cols.Centro_Costo3 = pItem.Table.Columns.Contains("Centro_Costo3") ? pItem.Field<int>("Centro_Costo3") : 0;
                Cols.Centro_Costo4 = pItem.Table.Columns.Contains("Centro_Costo4") ? pItem.Field<int>("Centro_Costo4") : 0;
                Cols.Centro_Costo5 = pItem.Table.Columns.Contains("Centro_Costo5") ? pItem.Field<int>("Centro_Costo5") : 0;
            return Cols;
        }

        /// <summary>
        /// Calls PL_ConsecutivoWeb with Cols.Empresa and the counter name Cont_Oficinas. It returns
        /// the first column of the first returned row as the next id, or -1 with MsgError set when
        /// Execute fails or an exception is thrown.
        /// </summary>
        public int Next_Identity()
		{
			try
			{
				int _Result = -1;
				var q = new TStoreProcedure(_Transaccion.Conexion);
				q.ResultData = true;
				q.SpName = "PL_ConsecutivoWeb";
				q.Param(new TValue(Cols.Empresa), TTipoParamSP.Input); 
				q.Param(new TValue("Cont_Oficinas"), TTipoParamSP.Input);
				if (q.Execute())
				{
					q.Data.TableName = "Consecutivo";
					// The sequence result is added to _Data as a table named "Consecutivo".
					// ListKey and Listar call Clear before adding their own data, so they read
					// their rows from Tables[0]. A "Consecutivo" table left by an earlier save is
					// removed first, as a DataSet takes no two tables of one name.
					if (_Data.Tables.Contains("Consecutivo"))
						_Data.Tables.Remove("Consecutivo");
					_Data.Tables.Add((q.Data));
					// Rows[0] needs at least one returned row. An empty result throws, is caught,
					// and gives -1.
					_Result = q.Data.Rows[0].Field<int>(0);
				}
				else
				{
					MsgError = q.MSG_Error;
					_Result = -1;
				}
				return _Result;
			}
			catch (Exception Ex)
			{
				WELVAVEX.Mensajes.Metodos.Save_Msg(this, Ex.Message, "Next_Identity");
				MsgError = Ex.Message;
				return -1;
			}
		}
	}

	/// <summary>
	/// Follows the same pattern as TOficinas for the country table, keyed by the single string
	/// column codigo. The caller supplies codigo on insert.
	/// </summary>
	public class  TPais : TManagerTable
	{
		/// <summary>
		/// Current country. Its codigo is the key for Modificar, Eliminar and ListKey.
		/// </summary>
		public TRegPais Cols { get; set; }
		public List<TRegPais> ColsList { get; set; }

		public TPais(Acceso_Generico pConexion) : base(pConexion)
		{
			Cols = new TRegPais();
			ColsList = new List<TRegPais>();
			MsgError = "";
		}

		/// <summary>
		/// Renames the country that matches Cols.codigo and stamps the user and the TGetDate date.
		/// True means only that Execute succeeded.
		/// </summary>
		public bool Modificar()
		{
			try
			{
				bool Result = true;
				var q = new TUpdate(_Transaccion.Conexion);
				q.Table = "Pl_Pais";
				q.SetValue("nombre", new TValue(Cols.Nombre));
				q.SetValue("Usuario_Modifica", new TValue(Cols.Usuario_Modifica));
				q.SetValue("Usuario_Fecha_Actualiza", new TGetDate());
				q.Where(new TField("codigo"), OperadoresFiltros.Igual, new TValue(Cols.codigo));
				if ( ! q.Execute() )
				{
					WELVAVEX.Mensajes.Metodos.Save_Msg(this, q.MSG_Error, "Modificar");
					MsgError = q.MSG_Error;
					Result = false;
				}
				return Result;
			}
			catch (Exception Ex)
			{
				WELVAVEX.Mensajes.Metodos.Save_Msg(this, Ex.Message, "Modificar");
				MsgError = Ex.Message;
				return false;
			}
		}

		/// <summary>
		/// Deletes by codigo alone. Any other field of Cols is ignored.
		/// </summary>
		public bool Eliminar()
		{
			try
			{
				bool Result = true;
				var q = new TDelete(_Transaccion.Conexion);
				q.Table = "Pl_Pais";
				q.Where(new TField("codigo"), OperadoresFiltros.Igual, new TValue(Cols.codigo));
				if ( ! q.Execute() )
				{
					WELVAVEX.Mensajes.Metodos.Save_Msg(this, q.MSG_Error, "Eliminar");
					MsgError = q.MSG_Error;
					Result = false;
				}
				return Result;
			}
			catch (Exception Ex)
			{
				WELVAVEX.Mensajes.Metodos.Save_Msg(this, Ex.Message, "Eliminar");
				MsgError = Ex.Message;
				return false;
			}
		}

		/// <summary>
		/// Loads one country by codigo into Cols, through the same Clear, Tables[0] and Record_Load
		/// steps as the office lookup.
		/// </summary>
		public bool ListKey()
		{
			try
			{
				var q = new TQuery(_Transaccion.Conexion);
				q.Selected(new TField("A", "codigo"));
				q.Selected(new TField("A", "nombre"));
				q.Selected(new TField("A", "Usuario_Modifica"));
				q.Selected(new TField("A", "Usuario_Fecha_Actualiza"));
				q.From(new TFrom("Pl_Pais", "A", true));
				q.Where(new TField("A", "codigo"), OperadoresFiltros.Igual, new TValue(Cols.codigo));
				if ( q.Open() )
				{
					if (q.RowCount>0)
					{
						_Eof = false;
						Clear();
						_Data.Tables.Add(q.Data);
						Record_Load(); 
						return true;
					}
					else
					{
						WELVAVEX.Mensajes.Metodos.Save_Msg(this, "No se encontró el registro", "ListKey");
						MsgError = q.MSG_Error;
						return false;
					}
				}
				else
				{
					WELVAVEX.Mensajes.Metodos.Save_Msg(this, q.MSG_Error, "ListKey");
					MsgError = q.MSG_Error;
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
		/// Inserts with the caller's codigo. Unlike the office insert, it requests no sequence
		/// value first.
		/// </summary>
		public bool Guardar()
		{
			try
			{
				bool Result = true;
				var q = new TInsert(_Transaccion.Conexion);
				q.Table = "Pl_Pais";
				q.Into("codigo", new TValue(Cols.codigo));
				q.Into("nombre", new TValue(Cols.Nombre));
				q.Into("Usuario_Modifica", new TValue(Cols.Usuario_Modifica));
				q.Into("Usuario_Fecha_Actualiza", new TGetDate());
				if ( ! q.Execute() )
				{
					WELVAVEX.Mensajes.Metodos.Save_Msg(this, q.MSG_Error, "Guardar");
					MsgError = q.MSG_Error;
					Result = false;
				}
				return Result;
			}
			catch (Exception Ex)
			{
				WELVAVEX.Mensajes.Metodos.Save_Msg(this, Ex.Message, "Guardar");
				MsgError = Ex.Message;
				return false;
			}
		}

		/// <summary>
		/// Filters on codigo when Numero is non-null and non-empty, and on nombre when Descripcion
		/// is. Both are equality matches, and results are ordered by nombre. With neither set,
		/// every country is listed.
		/// </summary>
		public bool Listar(ParamFilter pParam)
		{
				try
				{
					var q = new TQuery(_Transaccion.Conexion);
					q.Selected(new TField("A", "codigo"));
					q.Selected(new TField("A", "nombre"));
					q.Selected(new TField("A", "Usuario_Modifica"));
					q.Selected(new TField("A", "Usuario_Fecha_Actualiza"));
					q.From(new TFrom("Pl_Pais", "A", true));
					if ( pParam.Numero != null & pParam.Numero != "")
					{
						q.Where(new TField("A", "codigo"), OperadoresFiltros.Igual, new TValue(pParam.Numero));
					}
					if ( pParam.Descripcion != null & pParam.Descripcion != "")
					{
						q.Where(new TField("A", "nombre"), OperadoresFiltros.Igual, new TValue(pParam.Descripcion));
					}  
					q.OrdenBy("A", "nombre");
					if ( q.Open() )
					{
						if (q.RowCount>0)
						{
							_Eof = false;
							Clear();
							_Data.Tables.Add(q.Data);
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
						WELVAVEX.Mensajes.Metodos.Save_Msg(this, q.MSG_Error, "Listar");
						MsgError = q.MSG_Error;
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
		/// Appends one mapped record per row of Tables[0] to ColsList.
		/// </summary>
		private void Record_Load_List()
		{
			foreach (DataRow Dr in _Data.Tables[0].Rows)
			{
			    var _with2 = new TRegPais();
				_with2 = Record_Col(Dr);
				ColsList.Add(_with2);
			} 
		}

		/// <summary>
		/// Maps only the first row of Tables[0]. ListKey has already checked that a row exists.
		/// </summary>
		private void Record_Load()
        { 
            Cols = new TRegPais();  
    		Cols = Record_Col(_Data.Tables[0].Rows[0]); 
		}
        /// <summary>
        /// Maps the four columns into a fresh record that also becomes Cols. The column nombre
        /// feeds the property Nombre. A NULL date throws through Field&lt;DateTime&gt;.
        /// </summary>
        private TRegPais Record_Col(DataRow pItem)
        {
            Cols = new TRegPais(); 
                Cols.codigo = pItem.Field<string>("codigo");
                Cols.Nombre = pItem.Field<string>("nombre");
                Cols.Usuario_Modifica = pItem.Field<string>("Usuario_Modifica");
                Cols.Usuario_Fecha_Actualiza = pItem.Field<DateTime>("Usuario_Fecha_Actualiza");
            return Cols;
        }

		/// <summary>
		/// Calls PL_Consecutivo with no parameters and returns the first value of its first row. It
		/// returns -1 with MsgError set on failure, and only an exception is logged.
		/// </summary>
		public int Next_Identity()
		{
			try
			{
				int _Result = -1;
				var q = new TStoreProcedure(_Transaccion.Conexion);
				q.ResultData = true;
				q.SpName = "PL_Consecutivo";
				if (q.Execute())
				{
					// The result is added to _Data under the name Consecutivo, next to any table
					// already there.
					q.Data.TableName = "Consecutivo";
					_Data.Tables.Add((q.Data));
					_Result = q.Data.Rows[0].Field<int>(0);
				}
				else
				{
					MsgError = q.MSG_Error;
					_Result = -1;
				}
				return _Result;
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

/*
 * Reads and writes the Pl_TipoSeguro table through the query builders of the data-access layer,
 * using the connection of the inherited _Transaccion. Guardar, Modificar and Eliminar take their
 * values from Cols. ListKey loads one row by Cols.id into Cols, and Listar loads filtered rows
 * into ColsList. Results are stored in the inherited _Data set, whose first table the row-copying
 * helpers read. Failures return false, or -1 from Next_Identity, with the text in MsgError and
 * usually logged through Metodos.Save_Msg.
 */
namespace WELVAVEX.Planillas
{
	#region Headers Namespace

	using System;
	using System.Runtime.CompilerServices;
	using System.Data;
	using System.Collections.Generic;
	using System.Linq;
	using WELVAVEX.AccesoTablas;
	using WELVAVEX.AccesoDatos;
	using WELVAVEX.Mensajes;
	#endregion
	public class TTipoSeguro : WELVAVEX.AccesoTablas.TManagerTable
	{
		public WELVAVEX.AccesoTablas.TRegTipoSeguro Cols { get; set; }
		public List<WELVAVEX.AccesoTablas.TRegTipoSeguro> ColsList { get; set; }
		/// <summary>
		/// MsgError is not declared in this class, so it comes from TManagerTable.
		/// </summary>
		public TTipoSeguro(Acceso_Generico pConexion) : base(pConexion)
		{
			Cols = new WELVAVEX.AccesoTablas.TRegTipoSeguro();
			ColsList = new List<WELVAVEX.AccesoTablas.TRegTipoSeguro>();
			MsgError = string.Empty;
		}

		//** Manejo de Modificar
		public Boolean Modificar()
		{
			try
			{
				// Writes Descripcion, Cod_SICERE and Usuario_Modifica from Cols and sets
				// Usuario_Fecha_Actualiza to the TGetDate value. The row is picked by Cols.id,
				// which is the only filter, so the caller must set it.
				Boolean ResultOk = true;
				TUpdate SQl = new TUpdate(_Transaccion.Conexion);
				SQl.Table = "Pl_TipoSeguro";
				SQl.SetValue("Descripcion", new TValue(Cols.Descripcion));
				SQl.SetValue("Cod_SICERE", new TValue(Cols.Cod_SICERE));
				SQl.SetValue("Usuario_Modifica", new TValue(Cols.Usuario_Modifica));
				SQl.SetValue("Usuario_Fecha_Actualiza", new TGetDate());
				SQl.Where(new TField("id"), OperadoresFiltros.Igual, new TValue(Cols.id));
				if (!SQl.Execute())
				{
					Metodos.Save_Msg(this, SQl.MSG_Error, "Modificar");
					this.MsgError = SQl.MSG_Error;
					ResultOk = false;
				}
				return ResultOk;
			}
			catch (Exception ex)
			{
				Metodos.Save_Msg(this, ex.Message, "Modificar");
				this.MsgError = ex.Message;
				return false;
			}
		}

		public Boolean Eliminar()
		{
			try
			{
				Boolean ResultOk = true;
				// Removes the single row whose id equals Cols.id. Errors are handled in the same
				// way as in Modificar.
				TDelete SQl = new TDelete(_Transaccion.Conexion);
				SQl.Table = "Pl_TipoSeguro";
				SQl.Where(new TField("id"), OperadoresFiltros.Igual, new TValue(Cols.id));
				if (!SQl.Execute())
				{
					Metodos.Save_Msg(this, SQl.MSG_Error, "Eliminar");
					this.MsgError = SQl.MSG_Error;
					ResultOk = false;
				}
				return ResultOk;
			}
			catch (Exception ex)
			{
				Metodos.Save_Msg(this, ex.Message, "Eliminar");
				this.MsgError = ex.Message;
				return false;
			}
		}

		public Boolean ListKey()
		{
			try
			{
				WELVAVEX.AccesoTablas.TRegTipoSeguro Reg = new WELVAVEX.AccesoTablas.TRegTipoSeguro();
				TQuery SQl = new TQuery(_Transaccion.Conexion);
				SQl.Selected(new TField("A", "id"));
				SQl.Selected(new TField("A", "Descripcion"));
				SQl.Selected(new TField("A", "Cod_SICERE"));
				SQl.Selected(new TField("A", "Usuario_Modifica"));
				SQl.Selected(new TField("A", "Usuario_Fecha_Actualiza"));
				SQl.From(new TFrom("Pl_TipoSeguro", "A", true));
				SQl.Where(new TField("A", "id"), OperadoresFiltros.Igual, new TValue(Cols.id));
				// On a hit, _Data is cleared and given the result table, and Record_Load copies
				// its first row into Cols. With zero rows, the logged text is "No se encontró el
				// registro", but MsgError receives SQl.MSG_Error.
				if (SQl.Open())
				{
					if (SQl.RowCount > 0)
					{
						_Eof = false;
						this.Clear();
						this._Data.Tables.Add(SQl.Data);
						Record_Load();
						return true;
					}
					else
					{
						Metodos.Save_Msg(this, "No se encontró el registro", "ListKey");
						this.MsgError = SQl.MSG_Error;
						return false;
					}
				}
				else
				{
					Metodos.Save_Msg(this, SQl.MSG_Error, "ListKey");
					this.MsgError = SQl.MSG_Error;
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

		//** Manejo de Insert
		public Boolean Guardar()
		{
			try
			{
				Boolean ResultOk = true;
				// No id column is written, and Cols.id is ignored here.
				TInsert SQl = new TInsert(_Transaccion.Conexion);
				SQl.Table = "Pl_TipoSeguro";
				SQl.Into("Descripcion", new TValue(Cols.Descripcion));
				SQl.Into("Cod_SICERE", new TValue(Cols.Cod_SICERE));
				SQl.Into("Usuario_Modifica", new TValue(Cols.Usuario_Modifica));
				SQl.Into("Usuario_Fecha_Actualiza", new TGetDate());
				if (!SQl.Execute())
				{
					Metodos.Save_Msg(this, SQl.MSG_Error, "Guardar");
					this.MsgError = SQl.MSG_Error;
					ResultOk = false;
				}
				return ResultOk;
			}
			catch (Exception ex)
			{
				Metodos.Save_Msg(this, ex.Message, "Guardar");
				this.MsgError = ex.Message;
				return false;
			}
		}
		#region "Branch Listar"
		public Boolean Listar(WELVAVEX.AccesoTablas.ParamFilter pParam)
		{
			try
			{
				List<WELVAVEX.AccesoTablas.TRegTipoSeguro> Rows = new List<WELVAVEX.AccesoTablas.TRegTipoSeguro>();
				TQuery SQl = new TQuery(_Transaccion.Conexion);
				SQl.Selected(new TField("A", "id"));
				SQl.Selected(new TField("A", "Descripcion"));
				SQl.Selected(new TField("A", "Cod_SICERE"));
				SQl.Selected(new TField("A", "Usuario_Modifica"));
				SQl.Selected(new TField("A", "Usuario_Fecha_Actualiza"));
				SQl.From(new TFrom("Pl_TipoSeguro", "A", true));
				// Both filters are optional. Id is added only when it is above 0, and Descripcion
				// only when it is non-null and non-empty. With Id 0 and an empty Descripcion,
				// every row is returned, ordered by Descripcion.
				if (pParam.Id > 0)
				{
					SQl.Where(new TField("A", "id"), OperadoresFiltros.Igual, new TValue(pParam.Id));
				}
				if (pParam.Descripcion != null & pParam.Descripcion != "")
				{
					SQl.Where(new TField("A", "Descripcion"), OperadoresFiltros.Igual, new TValue(pParam.Descripcion));
				}
				SQl.OrdenBy("A", "Descripcion", TipoOrden.Ascendente);
				if (SQl.Open())
				{
					if (SQl.RowCount > 0)
					{
						_Eof = false;
						this.Clear();
						this._Data.Tables.Add(SQl.Data);
						// ColsList is emptied first so it holds only the rows of this call.
						this.ColsList.Clear();
						Record_Load_List();
						return true;
					}
					else
					{
						// With no rows, nothing is logged, and _Data and ColsList keep what
						// earlier calls left.
						this.MsgError = "No hay datos por mostrar";
						return false;
					}
				}
				else
				{
					Metodos.Save_Msg(this, SQl.MSG_Error, "Listar");
					this.MsgError = SQl.MSG_Error;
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
		#endregion "Branch Listar"

		#region "Branch Manejo de Filas"
		/// <summary>
		/// Reads Tables[0], which after Clear and Add is this query's result. Because Record_Col
		/// reassigns Cols, Cols holds the last listed row afterwards.
		/// </summary>
		private void Record_Load_List()
		{
			//** Manejando el Row del recordset y guardando en la lista
			foreach (DataRow row in this._Data.Tables[0].Rows)
			{
				WELVAVEX.AccesoTablas.TRegTipoSeguro RowData = new WELVAVEX.AccesoTablas.TRegTipoSeguro();
				RowData = Record_Col(row);
				this.ColsList.Add(RowData);
			}
		}

		//** Manejo de lectura de registros
		//-- Inicializando las columnas del registro en la lista
		private void Record_Load()
		{
			Cols = new WELVAVEX.AccesoTablas.TRegTipoSeguro();
			// Rows[0] exists here because ListKey calls this only after RowCount > 0.
			Cols = Record_Col(this._Data.Tables[0].Rows[0]);
		}

		//-- Cargando los datos del registro en la estructura de data
		private WELVAVEX.AccesoTablas.TRegTipoSeguro Record_Col(DataRow pItem)
		{
			Cols = new WELVAVEX.AccesoTablas.TRegTipoSeguro();
			// Field<int> and Field<DateTime> throw on a DBNull value, while Field<string> yields
			// null. A null id or Usuario_Fecha_Actualiza therefore throws, and the calling method
			// catches it and returns false.
			Cols.id = pItem.Field<int>("id");
			Cols.Descripcion = pItem.Field<string>("Descripcion");
			Cols.Cod_SICERE = pItem.Field<string>("Cod_SICERE");
			Cols.Usuario_Modifica = pItem.Field<string>("Usuario_Modifica");
			Cols.Usuario_Fecha_Actualiza = pItem.Field<DateTime>("Usuario_Fecha_Actualiza");
			return Cols;
		}

		#endregion "Branch Manejo de Filas"

		#region Manejo Identity

		//** Manejo de Identity
		public int Next_Identity()
		{
			try
			{
				int id = -1;
				// Runs the PL_Consecutivo procedure and takes the first column of its first row as
				// the next id, returning -1 on failure.
				TStoreProcedure SQl = new TStoreProcedure(_Transaccion.Conexion);
				SQl.ResultData = true;
				SQl.SpName = "PL_Consecutivo";
				if (SQl.Execute())
				{
					// A table named Consecutivo left by an earlier call is removed before the new
					// result is added.
					if (this._Data.Tables.Contains("Consecutivo"))
						this._Data.Tables.Remove("Consecutivo");
					SQl.Data.TableName = "Consecutivo";
					this._Data.Tables.Add(SQl.Data);
					// An empty result throws at Rows[0], and the catch turns that into -1.
					id = SQl.Data.Rows[0].Field<int>(0);
				}
				else
				{
					MsgError = SQl.MSG_Error;
					id = -1;
				}
				return id;
			}
			catch (Exception ex)
			{
				Metodos.Save_Msg(this, ex.Message, "Next_Identity");
				this.MsgError = ex.Message;
				return -1;
			}
		}

		#endregion
	}
}

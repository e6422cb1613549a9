/*
 * Maps rows of the PL_SalarioActual table to TRegSalarioActual records and back, using the query,
 * insert, update and delete builders on the base class's transaction connection. Cols is the
 * shared current record: Guardar, Modificar, Eliminar, EliminarEmpleado and ListKey read their key
 * and values from it, and ListKey and Listar overwrite it with rows read back. Listar applies only
 * the filters that are set and appends each returned row to ColsList. The public methods report
 * failure by returning false and leaving the text in MsgError rather than throwing.
 */
using System;
using System.Collections.Generic;
using System.Data;
using WELVAVEX.AccesoDatos;
using WELVAVEX.AccesoTablas;
using WELVAVEX.Mensajes;

namespace WELVAVEX.Planillas
{
	/// <summary>
	/// The five key columns are Empresa, TipoPlanilla, Empleado, IngresoDeduccion and Tipo, and
	/// Modificar, Eliminar and ListKey all match every one of them by equality.
	/// </summary>
	public class TSalarioActual : TManagerTable
	{
		/// <summary>
		/// Set this before calling a write or ListKey. Record_Col also replaces it on every row
		/// read, so after Listar it holds the last row listed.
		/// </summary>
		public TRegSalarioActual Cols { get; set; }
		/// <summary>
		/// Listar adds to this list and does not empty it first, so repeated calls accumulate rows.
		/// </summary>
		public List<TRegSalarioActual> ColsList { get; set; }

		public TSalarioActual(Acceso_Generico pConexion)
			: base(pConexion)
		{
			Cols = new TRegSalarioActual ();
			ColsList = new List<TRegSalarioActual>();
			// Starts with empty error text so a caller reading MsgError before any operation sees
			// no error.
			base.MsgError = "";
		}

		/// <summary>
		/// Rewrites the nine non-key columns of the row whose key equals Cols. The key columns
		/// themselves cannot be changed here, and the result depends only on whether Execute
		/// succeeds.
		/// </summary>
		public bool Modificar()
		{
			try
			{
				bool band = true;

				TUpdate Update = new TUpdate(_Transaccion.Conexion);
				Update.Table = "PL_SalarioActual";
				Update.SetValue ("IndPorcMonto", new TValue(Cols.IndPorcMonto));
				Update.SetValue ("Cantidad", new TValue(Cols.Cantidad));
				Update.SetValue ("Porcentaje", new TValue(Cols.Porcentaje));
				Update.SetValue ("Monto", new TValue(Cols.Monto));
				Update.SetValue ("Vigencia", new TValue(Cols.Vigencia));
				Update.SetValue ("Prioridad", new TValue(Cols.Prioridad));
				Update.SetValue ("Distribuido", new TValue(Cols.Distribuido));
				Update.SetValue ("Excluido_CS", new TValue(Cols.Excluido_CS));
				Update.SetValue ("TipoClasificacion", new TValue(Cols.TipoClasificacion));
				Update.Where (new TField ("Empresa"),OperadoresFiltros.Igual,new TValue(Cols.Empresa));
				Update.Where (new TField ("TipoPlanilla"),OperadoresFiltros.Igual,new TValue(Cols.TipoPlanilla));
				Update.Where (new TField ("Empleado"),OperadoresFiltros.Igual,new TValue(Cols.Empleado));
				Update.Where (new TField ("IngresoDeduccion"),OperadoresFiltros.Igual,new TValue(Cols.IngresoDeduccion));
				Update.Where (new TField ("Tipo"),OperadoresFiltros.Igual,new TValue(Cols.Tipo));

				// A failed statement is logged through Save_Msg and its text is also kept in
				// MsgError for the caller.
				if(!Update.Execute())
				{
					Metodos.Save_Msg(this,Update.MSG_Error,"Modificar");

					base.MsgError = Update.MSG_Error;
					band = false;
				}

				return band;
			}
			catch (Exception ex)
			{
				// Any exception while building or running the statement becomes a false return
				// with its message in MsgError, so callers must check the result.
				Metodos.Save_Msg(this,ex.Message,"Modificar");

				base.MsgError = ex.Message;
				return false;
			}
		}

		/// <summary>
		/// Deletes the single row whose full five-column key equals Cols.
		/// </summary>
		public bool Eliminar()
		{
			try
			{
				bool band = true;

				TDelete Delete = new TDelete(_Transaccion.Conexion);
				Delete.Table = "PL_SalarioActual";
				Delete.Where (new TField ("Empresa"),OperadoresFiltros.Igual,new TValue(Cols.Empresa));
				Delete.Where (new TField ("TipoPlanilla"),OperadoresFiltros.Igual,new TValue(Cols.TipoPlanilla));
				Delete.Where (new TField ("Empleado"),OperadoresFiltros.Igual,new TValue(Cols.Empleado));
				Delete.Where (new TField ("IngresoDeduccion"),OperadoresFiltros.Igual,new TValue(Cols.IngresoDeduccion));
				Delete.Where (new TField ("Tipo"),OperadoresFiltros.Igual,new TValue(Cols.Tipo));

				if(!Delete.Execute())
				{
					Metodos.Save_Msg(this,Delete.MSG_Error,"Eliminar");

					base.MsgError = Delete.MSG_Error;
					band = false;
				}

				return band;
			}
			catch (Exception ex)
			{
				Metodos.Save_Msg(this,ex.Message,"Eliminar");

				base.MsgError = ex.Message;
				return false;
			}
		}

		/// <summary>
		/// Matches only Empresa and Empleado, so it removes every row of that employee in that
		/// company, across all TipoPlanilla, IngresoDeduccion and Tipo values. Failures are logged
		/// under the name "Eliminar".
		/// </summary>
		public bool EliminarEmpleado()
		{
			try
			{
				bool band = true;

				TDelete Delete = new TDelete(_Transaccion.Conexion);
				Delete.Table = "PL_SalarioActual";
				Delete.Where (new TField ("Empresa"),OperadoresFiltros.Igual,new TValue(Cols.Empresa));
				Delete.Where (new TField ("Empleado"),OperadoresFiltros.Igual,new TValue(Cols.Empleado));

				if(!Delete.Execute())
				{
					Metodos.Save_Msg(this,Delete.MSG_Error,"Eliminar");

					base.MsgError = Delete.MSG_Error;
					band = false;
				}

				return band;
			}
			catch (Exception ex)
			{
				Metodos.Save_Msg(this,ex.Message,"Eliminar");

				base.MsgError = ex.Message;
				return false;
			}
		}

		/// <summary>
		/// Looks up the row with Cols' full key and, when found, replaces Cols with the stored
		/// values.
		/// </summary>
		public bool ListKey()
		{
			try
			{
				TQuery Query = new TQuery(_Transaccion.Conexion);

				Query.Selected(new TField ("A", "Empresa"));
				Query.Selected(new TField ("A", "TipoPlanilla"));
				Query.Selected(new TField ("A", "Empleado"));
				Query.Selected(new TField ("A", "IngresoDeduccion"));
				Query.Selected(new TField ("A", "Tipo"));
				Query.Selected(new TField ("A", "IndPorcMonto"));
				Query.Selected(new TField ("A", "Cantidad"));
				Query.Selected(new TField ("A", "Porcentaje"));
				Query.Selected(new TField ("A", "Monto"));
				Query.Selected(new TField ("A", "Vigencia"));
				Query.Selected(new TField ("A", "Prioridad"));
				Query.Selected(new TField ("A", "Distribuido"));
				Query.Selected(new TField ("A", "Excluido_CS"));
				Query.Selected(new TField ("A", "TipoClasificacion"));

				Query.From(new TFrom("PL_SalarioActual","A",true));
				Query.Where(new TField ("A", "Empresa"), OperadoresFiltros.Igual,new TValue(Cols.Empresa));
				Query.Where (new TField ("A", "TipoPlanilla"),OperadoresFiltros.Igual,new TValue(Cols.TipoPlanilla));
				Query.Where (new TField ("A", "Empleado"),OperadoresFiltros.Igual,new TValue(Cols.Empleado));
				Query.Where (new TField ("A", "IngresoDeduccion"),OperadoresFiltros.Igual,new TValue(Cols.IngresoDeduccion));
				Query.Where (new TField ("A", "Tipo"),OperadoresFiltros.Igual,new TValue(Cols.Tipo));

				if (Query.Open())
				{
					if(Query.RowCount > 0)
					{
						_Eof = false;
						// Clear() runs before the result is added, and Record_Load then reads only
						// the first row of _Data.Tables[0], so if several rows matched, only that
						// one reaches Cols.
						Clear();
						_Data.Tables.Add(Query.Data);
						Record_Load();
						return true;
					}
					else
					{
						// The log gets a fixed not-found text, while MsgError takes the query's
						// own error text.
						Metodos.Save_Msg(this, "No se encontró el registro", "ListKey");
						base.MsgError = Query.MSG_Error;
						return false;
					}
				}
				else
				{
					Metodos.Save_Msg(this, Query.MSG_Error, "ListKey");
					base.MsgError = Query.MSG_Error;
					return false;
				}
			}
			catch (Exception ex)
			{
				Metodos.Save_Msg(this,ex.Message,"ListKey");

				base.MsgError = ex.Message;
				return false;
			}
		}

		/// <summary>
		/// Inserts all fourteen columns from Cols, with the key taken as given.
		/// </summary>
		public bool Guardar()
		{
			try
			{
				bool band = true;

				TInsert Insert = new TInsert(_Transaccion.Conexion);
				Insert.Table = "PL_SalarioActual";

				Insert.Into("Empresa", new TValue(Cols.Empresa));
				Insert.Into("TipoPlanilla", new TValue(Cols.TipoPlanilla));
				Insert.Into("Empleado", new TValue(Cols.Empleado));
				Insert.Into("IngresoDeduccion", new TValue(Cols.IngresoDeduccion));
				Insert.Into("Tipo", new TValue(Cols.Tipo));
				Insert.Into("IndPorcMonto", new TValue(Cols.IndPorcMonto));
				Insert.Into("Cantidad", new TValue(Cols.Cantidad));
				Insert.Into("Porcentaje", new TValue(Cols.Porcentaje));
				Insert.Into("Monto", new TValue(Cols.Monto));
				Insert.Into("Vigencia", new TValue(Cols.Vigencia));
				Insert.Into("Prioridad", new TValue(Cols.Prioridad));
				Insert.Into("Distribuido", new TValue(Cols.Distribuido));
				Insert.Into("Excluido_CS", new TValue(Cols.Excluido_CS));
				Insert.Into("TipoClasificacion", new TValue(Cols.TipoClasificacion));

				if(!Insert.Execute())
				{
					Metodos.Save_Msg(this,Insert.MSG_Error,"Guardar");

					base.MsgError = Insert.MSG_Error;
					band = false;
				}

				return band;
			}
			catch (Exception ex)
			{
				Metodos.Save_Msg(this,ex.Message,"Guardar");

				base.MsgError = ex.Message;
				return false;
			}
		}

		/// <summary>
		/// Builds a filter from pParam. Numeric fields apply only when greater than zero and Tipo
		/// only when non-null and non-empty, so an unset field means no restriction. For example,
		/// Empresa 3 with every other field 0 lists all rows of company 3.
		/// </summary>
		public bool Listar(ParamFilter pParam)
		{
			try
			{
				TQuery Query = new TQuery(_Transaccion.Conexion);

				Query.Selected(new TField ("A", "Empresa"));
				Query.Selected(new TField ("A", "TipoPlanilla"));
				Query.Selected(new TField ("A", "Empleado"));
				Query.Selected(new TField ("A", "IngresoDeduccion"));
				Query.Selected(new TField ("A", "Tipo"));
				Query.Selected(new TField ("A", "IndPorcMonto"));
				Query.Selected(new TField ("A", "Cantidad"));
				Query.Selected(new TField ("A", "Porcentaje"));
				Query.Selected(new TField ("A", "Monto"));
				Query.Selected(new TField ("A", "Vigencia"));
				Query.Selected(new TField ("A", "Prioridad"));
				Query.Selected(new TField ("A", "Distribuido"));
				Query.Selected(new TField ("A", "Excluido_CS"));
				Query.Selected(new TField ("A", "TipoClasificacion"));

				Query.From(new TFrom("PL_SalarioActual","A",true));

				if (pParam.Empresa > 0)
				{
					// Empresa is compared with Parecido, while every other filter uses Igual.
					Query.Where (new TField ("A", "Empresa"),OperadoresFiltros.Parecido,new TValue(pParam.Empresa));
				}

				if (pParam.TipoPlanilla > 0)
				{
					Query.Where (new TField ("A", "TipoPlanilla"),OperadoresFiltros.Igual,new TValue(pParam.TipoPlanilla));
				}

				if (pParam.Empleado > 0)
				{
					Query.Where (new TField ("A", "Empleado"),OperadoresFiltros.Igual,new TValue(pParam.Empleado));
				}

				if (pParam.Ingreso > 0)
				{
					Query.Where (new TField ("A", "IngresoDeduccion"),OperadoresFiltros.Igual,new TValue(pParam.Ingreso));
				}

				if (pParam.Tipo != null && pParam.Tipo.Length > 0)
				{
					Query.Where (new TField ("A", "Tipo"),OperadoresFiltros.Igual,new TValue(pParam.Tipo));
				}

				if (Query.Open())
				{
					if(Query.RowCount > 0)
					{
						// As in ListKey, the result is placed in _Data before reading, but here
						// every row is converted into ColsList.
						_Eof = false;
						Clear();
						_Data.Tables.Add(Query.Data);
						Record_Load_List();
						return true;
					}
					else
					{
						// An empty result returns false with this message and, unlike the other
						// failures, is not logged.
						base.MsgError = "No hay datos por mostrar";
						return false;
					}
				}
				else
				{
					Metodos.Save_Msg(this, Query.MSG_Error, "Listar");
					base.MsgError = Query.MSG_Error;
					return false;
				}
			}
			catch (Exception ex)
			{
				Metodos.Save_Msg(this,ex.Message,"Listar");

				base.MsgError = ex.Message;
				return false;
			}
		}

		/// <summary>
		/// Each row goes through Record_Col, which also reassigns Cols, so after the loop Cols
		/// equals the last row added.
		/// </summary>
		private void Record_Load_List()
		{
			TRegSalarioActual Registro;
			foreach (DataRow tRow in _Data.Tables[0].Rows)
			{
				Registro = new TRegSalarioActual();
				Registro = Record_Col (tRow);
				ColsList.Add(Registro);
			}
		}

		/// <summary>
		/// Used by ListKey, which has already checked that at least one row exists, so Rows[0] is
		/// present.
		/// </summary>
		private void Record_Load()
		{
			this.Cols = new TRegSalarioActual ();
			this.Cols = Record_Col (_Data.Tables[0].Rows[0]);
		}

		/// <summary>
		/// Builds a fresh record from one row, stores it in Cols and returns it. Field&lt;T&gt;
		/// with a non-nullable type such as Int32, Decimal or Boolean throws on a DBNull column,
		/// and that exception reaches the caller's catch, which returns false. String columns
		/// simply come back null.
		/// </summary>
		private TRegSalarioActual Record_Col(DataRow pItem)
		{
			Cols = new TRegSalarioActual ();

			Cols.Empresa = pItem.Field<Int32>("Empresa");
			Cols.TipoPlanilla = pItem.Field<Int32>("TipoPlanilla");
			Cols.Empleado = pItem.Field<Int32>("Empleado");
			Cols.Tipo = pItem.Field<String>("Tipo");
			Cols.IngresoDeduccion = pItem.Field<Int32>("IngresoDeduccion");
			Cols.IndPorcMonto = pItem.Field<String>("IndPorcMonto");
			Cols.Cantidad = pItem.Field<Decimal>("Cantidad");
			Cols.Porcentaje = pItem.Field<Decimal>("Porcentaje");
			Cols.Monto = pItem.Field<Decimal>("Monto");
			Cols.Vigencia = pItem.Field<Int32>("Vigencia");
			Cols.Prioridad = pItem.Field<Int32>("Prioridad");
			Cols.Distribuido = pItem.Field<Boolean>("Distribuido");
			Cols.Excluido_CS = pItem.Field<Boolean>("Excluido_CS");
			Cols.TipoClasificacion = pItem.Field<String>("TipoClasificacion");

			return Cols;
		}
            
	}
}

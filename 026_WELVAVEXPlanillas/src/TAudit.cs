/*
 * Reads and writes rows of the Audit table. Each row records one field change: table, key field
 * and value, field name, old and new value, user, module and time. Guardar inserts the row held in
 * Cols, ListKey loads a single row into Cols, and Listar loads filtered rows into ColsList. Query
 * results pass through the inherited _Data DataSet, and Record_Col maps each DataRow to a
 * TRegAudit. Every public method reports failure by returning false or -1 with the text in
 * MsgError, instead of throwing.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using WELVAVEX.AccesoDatos;
using WELVAVEX.AccesoTablas;
using WELVAVEX.Mensajes;

namespace WELVAVEX.Planillas
{
	public class TAudit : TManagerTable
	{
		/// <summary>
		/// Current record: the input for Guardar and the output of ListKey. Record_Col replaces it
		/// for every row it maps, so after Listar it holds the last row.
		/// </summary>
		public TRegAudit Cols { get; set; }

		/// <summary>
		/// Listar appends one entry here per returned row.
		/// </summary>
		public List<TRegAudit> ColsList { get; set; }

		public TAudit(Acceso_Generico pConexion)
			: base(pConexion)
		{
			this.Cols = new TRegAudit();
			this.ColsList = new List<TRegAudit>();
			base.MsgError = "";
		}

		/// <summary>
		/// Selects every Audit column with no WHERE clause, so Cols receives the first row the
		/// database returns. Returns false when the table is empty or the query fails.
		/// </summary>
		public bool ListKey()
		{
			try
			{
				TQuery tQuery = new TQuery(base._Transaccion.Conexion);
				tQuery.Selected(new TField("A", "AuditID"));
				tQuery.Selected(new TField("A", "Type"));
				tQuery.Selected(new TField("A", "TableName"));
				tQuery.Selected(new TField("A", "PrimaryKeyField"));
				tQuery.Selected(new TField("A", "PrimaryKeyValue"));
				tQuery.Selected(new TField("A", "FieldName"));
				tQuery.Selected(new TField("A", "OldValue"));
				tQuery.Selected(new TField("A", "NewValue"));
				tQuery.Selected(new TField("A", "UpdateDate"));
				tQuery.Selected(new TField("A", "Usuario_ID"));
				tQuery.Selected(new TField("A", "UsuarioBD"));
				tQuery.Selected(new TField("A", "Module"));
				tQuery.From(new TFrom("Audit", "A", true));

				if (tQuery.Open())
				{
					if (tQuery.RowCount > 0)
					{
						base._Eof = false;

						this.Clear();
						base._Data.Tables.Add(tQuery.Data);
						this.Record_Load();
						return true;
					}
					else
					{
						Metodos.Save_Msg(this, "No se encontró el registro", "ListKey");
						base.MsgError = tQuery.MSG_Error;
						return false;
					}
				}
				else
				{
					Metodos.Save_Msg(this, tQuery.MSG_Error, "ListKey");
					base.MsgError = tQuery.MSG_Error;
					return false;
				}
			}
			catch (Exception exception)
			{
				Metodos.Save_Msg(this, exception.Message, "ListKey");
				base.MsgError = exception.Message;
				return false;
			}
		}

		/// <summary>
		/// Inserts Cols as a new Audit row. When OldValue equals NewValue and EsProceso is false,
		/// nothing is written, and the method still returns true because flag starts at true.
		/// </summary>
		public bool Guardar()
		{
			bool result;
			try
			{
				bool flag = true;
				TInsert tInsert = new TInsert(base._Transaccion.Conexion);

				// Example: OldValue "10" and NewValue "10" with EsProceso false skip the insert,
				// while EsProceso true forces it even for equal values.
				if (this.Cols.OldValue != this.Cols.NewValue || this.Cols.EsProceso)
				{
					// Any UsuarioBD the caller set in Cols is overwritten with this fixed name
					// before the insert.
					this.Cols.UsuarioBD = "LDADMIN";
					tInsert.Table = "Audit";				

					tInsert.Into("Type", new TValue(this.Cols.Type));
					tInsert.Into("TableName", new TValue(this.Cols.TableName));
					tInsert.Into("PrimaryKeyField", new TValue(this.Cols.PrimaryKeyField));
					tInsert.Into("PrimaryKeyValue", new TValue(this.Cols.PrimaryKeyValue));
					tInsert.Into("FieldName", new TValue(this.Cols.FieldName));
					tInsert.Into("OldValue", new TValue(this.Cols.OldValue));
					tInsert.Into("NewValue", new TValue(this.Cols.NewValue));
					// UpdateDate comes from a TGetDate expression, not from Cols.UpdateDate, and
					// AuditID is not inserted.
					tInsert.Into("UpdateDate", new TGetDate());
					tInsert.Into("Usuario_ID", new TValue(this.Cols.Usuario_ID));
					tInsert.Into("UsuarioBD", new TValue(this.Cols.UsuarioBD));
					tInsert.Into("Module", new TValue(this.Cols.Module));

					if (!(flag = tInsert.Execute()))
					{
						Metodos.Save_Msg(this, tInsert.MSG_Error, "Guardar");
						base.MsgError = tInsert.MSG_Error;
						result = false;
						return result;
					}
				}
				result = flag;
			}
			catch (Exception exception)
			{
				Metodos.Save_Msg(this, exception.Message, "Guardar");
				base.MsgError = exception.Message;
				result = false;
			}
			return result;
		}

		/// <summary>
		/// Loads Audit rows into ColsList, newest AuditID first, optionally filtered by module and
		/// date range. Returns false with "No hay datos por mostrar" when nothing matches.
		/// </summary>
		public bool Listar(ParamFilter pParam)
		{
			try
			{
				TQuery tQuery = new TQuery(base._Transaccion.Conexion);
				tQuery.Selected(new TField("A", "AuditID"));
				tQuery.Selected(new TField("A", "Type"));
				tQuery.Selected(new TField("A", "TableName"));
				tQuery.Selected(new TField("A", "PrimaryKeyField"));
				tQuery.Selected(new TField("A", "PrimaryKeyValue"));
				tQuery.Selected(new TField("A", "FieldName"));
				tQuery.Selected(new TField("A", "OldValue"));
				tQuery.Selected(new TField("A", "NewValue"));
				tQuery.Selected(new TField("A", "UpdateDate"));
				tQuery.Selected(new TField("A", "Usuario_ID"));
				tQuery.Selected(new TField("A", "UsuarioBD"));
				tQuery.Selected(new TField("A", "Module"));
				tQuery.From(new TFrom("Audit", "A", true));

				if (pParam.Module != null && pParam.Module != "")
				{
					tQuery.Where(new TField("A", "Module"),OperadoresFiltros.Igual, new TValue(pParam.Module));
				}

				// The date filter applies only when both dates are after the 1900 sentinel; if
				// just one is set, no date filter is used.
				if(pParam.FechaDesde.Date > new DateTime(1900,1,1) && pParam.FechaHasta.Date > new DateTime(1900, 1, 1))
                {
					// Dates are sent as yyyyMMdd strings. The lower bound is strict, so a row
					// stamped exactly at midnight of FechaDesde is excluded. The upper bound is
					// the day after FechaHasta, so everything during FechaHasta is kept.
					tQuery.Where(new TField("A", "UpdateDate"), OperadoresFiltros.Mayor, new TValue(string.Format("{0:yyyyMMdd}", pParam.FechaDesde)));
					tQuery.Where(new TField("A", "UpdateDate"), OperadoresFiltros.MenorOIgual, new TValue(string.Format("{0:yyyyMMdd}", pParam.FechaHasta.AddDays(1))));
				}

				// TableName and Usuario_ID only order rows that share an AuditID.
				tQuery.OrdenBy(new TField("A", "AuditID"), TipoOrden.Descendente);
				tQuery.OrdenBy(new TField("A", "TableName"), TipoOrden.Ascendente);
				tQuery.OrdenBy(new TField("A", "Usuario_ID"), TipoOrden.Ascendente);

				if (tQuery.Open())
				{
					if (tQuery.RowCount > 0)
					{
						base._Eof = false;						
						this.Clear();
						base._Data.Tables.Add(tQuery.Data);
						this.Record_Load_List();
						return true;
					}
					base.MsgError = "No hay datos por mostrar";
					return false;
				}
				Metodos.Save_Msg(this, tQuery.MSG_Error, "Listar");
				base.MsgError = tQuery.MSG_Error;
				return false;
			}
			catch (Exception ex)
			{
                Metodos.Save_Msg(this, ex.Message, "Listar");
				base.MsgError = ex.Message;
				return false;
			}
		}

		private void Record_Load_List()
		{
			foreach (DataRow dataRow in base._Data.Tables[0].Rows)
			{
				TRegAudit regAudit = new TRegAudit();
				regAudit = this.Record_Col(dataRow);
				this.ColsList.Add(regAudit);
			}
		}

		private void Record_Load()
		{
			this.Cols = new TRegAudit();
			this.Cols = this.Record_Col(base._Data.Tables[0].Rows[0]);
		}

		/// <summary>
		/// Field&lt;long&gt; and Field&lt;DateTime&gt; throw on a NULL AuditID or UpdateDate. That
		/// exception reaches the caller's catch and becomes a false result.
		/// </summary>
		private TRegAudit Record_Col(DataRow pItem)
		{
			this.Cols = new TRegAudit();

			this.Cols.AuditID = pItem.Field<long>("AuditID");
			this.Cols.Type = pItem.Field<string>("Type");
			this.Cols.TableName = pItem.Field<string>("TableName");
			this.Cols.PrimaryKeyField = pItem.Field<string>("PrimaryKeyField");
			this.Cols.PrimaryKeyValue = pItem.Field<string>("PrimaryKeyValue");
			this.Cols.FieldName = pItem.Field<string>("FieldName");
			this.Cols.OldValue = pItem.Field<string>("OldValue");
			this.Cols.NewValue = pItem.Field<string>("NewValue");
			this.Cols.UpdateDate = pItem.Field<DateTime>("UpdateDate");
			this.Cols.Usuario_ID = pItem.Field<string>("Usuario_ID");
			this.Cols.UsuarioBD = pItem.Field<string>("UsuarioBD");
			this.Cols.Module = pItem.Field<string>("Module");

			return this.Cols;
		}

		/// <summary>
		/// Runs PL_Consecutivo and returns the integer in the first column of its first row, or -1
		/// on failure. The result is stored in _Data as "Consecutivo" after removing any earlier
		/// table of that name, because a DataSet rejects duplicate table names. An empty result
		/// makes Rows[0] throw, which also yields -1.
		/// </summary>
		public int Next_Identity()
		{
			int result;
			try
			{
				int num = -1;
				TStoreProcedure tStoreProcedure = new TStoreProcedure(base._Transaccion.Conexion);
				tStoreProcedure.ResultData = true;
				tStoreProcedure.SpName = "PL_Consecutivo";
				if (tStoreProcedure.Execute())
				{
					tStoreProcedure.Data.TableName = "Consecutivo";
					if (base._Data.Tables.Contains("Consecutivo"))
						base._Data.Tables.Remove("Consecutivo");
					base._Data.Tables.Add(tStoreProcedure.Data);
					num = tStoreProcedure.Data.Rows[0].Field<int>(0);
				}
				else
				{
					// A failed Execute sets MsgError without calling Save_Msg.
					base.MsgError = tStoreProcedure.MSG_Error;
					num = -1;
				}
				result = num;
			}
			catch (Exception exception)
			{
				Metodos.Save_Msg(this, exception.Message, "Next_Identity");
				base.MsgError = exception.Message;
				result = -1;
			}
			return result;
		}
	}
}

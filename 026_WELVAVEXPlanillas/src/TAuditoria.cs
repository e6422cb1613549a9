/*
 * Reads and writes rows of PL_Auditoria, each holding a company, a movement, a date, a user and a
 * comment. Guardar inserts the row in Cols, ListKey reloads one row into Cols by company, movement
 * and date, and Listar loads rows matching optional filters into ColsList. Results pass through
 * the inherited _Data DataSet, and Record_Col maps each DataRow to a TRegAuditoria. Failures
 * return false or -1 with the text in MsgError, rather than throwing.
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
	public class TAuditoria : TManagerTable
	{
		public TRegAuditoria Cols { get; set; }

		public List<TRegAuditoria> ColsList { get; set; }

		public TAuditoria(Acceso_Generico pConexion)
			: base(pConexion)
		{
			this.Cols = new TRegAuditoria();
			this.ColsList = new List<TRegAuditoria>();
			base.MsgError = "";
		}

		/// <summary>
		/// Uses Cols.Empresa, Movimiento and Fecha as the key, so the caller must set them first.
		/// Fecha is compared by equality, not as a range.
		/// </summary>
		public bool ListKey()
		{
			try
			{
				TQuery tQuery = new TQuery(base._Transaccion.Conexion);
				tQuery.Selected(new TField("A", "Empresa"));
				tQuery.Selected(new TField("A", "Movimiento"));
				tQuery.Selected(new TField("A", "Fecha"));
				tQuery.Selected(new TField("A", "Usuario"));
                tQuery.Selected(new TField("A", "Comentario"));

                tQuery.From(new TFrom("PL_Auditoria", "A", true));
				tQuery.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(this.Cols.Empresa));
				tQuery.Where(new TField("A", "Movimiento"), OperadoresFiltros.Igual, new TValue(this.Cols.Movimiento));
				tQuery.Where(new TField("A", "Fecha"), OperadoresFiltros.Igual, new TValue(this.Cols.Fecha));

				if (tQuery.Open())
				{
					if (tQuery.RowCount > 0)
					{
						base._Eof = false;

						// Clear runs before the result table is added, and Record_Load then reads
						// the first row of Tables[0].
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
		/// Always inserts one row; unlike TAudit.Guardar, there is no changed-value check. Fecha
		/// comes from TGetDate, so Cols.Fecha is ignored.
		/// </summary>
		public bool Guardar()
		{
			bool result;
			try
			{
				bool flag = true;
				TInsert tInsert = new TInsert(base._Transaccion.Conexion);

				tInsert.Table = "PL_Auditoria";				

				tInsert.Into("Empresa", new TValue(this.Cols.Empresa));
				tInsert.Into("Movimiento", new TValue(this.Cols.Movimiento));
				tInsert.Into("Fecha", new TGetDate());
				tInsert.Into("Usuario", new TValue(this.Cols.Usuario));
				tInsert.Into("Comentario", new TValue(this.Cols.Comentario));

				if (!(flag = tInsert.Execute()))
				{
					Metodos.Save_Msg(this, tInsert.MSG_Error, "Guardar");
					base.MsgError = tInsert.MSG_Error;
					result = false;
					return result;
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
		/// Each filter is added only when its parameter is set. With none set, the whole table is
		/// loaded, in whatever order the database returns, since no ORDER BY is added.
		/// </summary>
		public bool Listar(ParamFilter pParam)
		{
			try
			{
				TQuery tQuery = new TQuery(base._Transaccion.Conexion);
				tQuery.Selected(new TField("A", "Empresa"));
				tQuery.Selected(new TField("A", "Movimiento"));
				tQuery.Selected(new TField("A", "Fecha"));
				tQuery.Selected(new TField("A", "Usuario"));
				tQuery.Selected(new TField("A", "Comentario"));

				tQuery.From(new TFrom("PL_Auditoria", "A", true));
				// Zero or a negative Empresa means no company filter.
				if (pParam.Empresa > 0)
				{
					tQuery.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(pParam.Empresa));
				}
				// Descripcion is matched against the Movimiento column.
				if (pParam.Descripcion != null && pParam.Descripcion != "")
				{
					tQuery.Where(new TField("A", "Movimiento"), OperadoresFiltros.Igual, new TValue(pParam.Descripcion));
				}
				// Any FechaDesde other than the 1900 sentinel filters by exact equality on Fecha,
				// not by range.
				if (pParam.FechaDesde != new DateTime(1900, 01, 01))
				{
					tQuery.Where(new TField("A", "Fecha"), OperadoresFiltros.Igual, new TValue(pParam.FechaDesde));
				}
				if (pParam.Usuario != 0)
				{
					// Usuario is numeric in the filter but is compared as text, matching the
					// string the Usuario column is read as.
					tQuery.Where(new TField("A", "Usuario"), OperadoresFiltros.Igual, new TValue(pParam.Usuario.ToString()));
				}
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
				TRegAuditoria regAudit = new TRegAuditoria();
				regAudit = this.Record_Col(dataRow);
				this.ColsList.Add(regAudit);
			}
		}

		private void Record_Load()
		{
			this.Cols = new TRegAuditoria();
			this.Cols = this.Record_Col(base._Data.Tables[0].Rows[0]);
		}

		/// <summary>
		/// Replaces Cols with a new record filled from the row and returns it, so after Listar,
		/// Cols holds the last row. A NULL Empresa or Fecha makes Field throw, which ends in the
		/// caller's catch.
		/// </summary>
		private TRegAuditoria Record_Col(DataRow pItem)
		{
			this.Cols = new TRegAuditoria();
			this.Cols.Empresa = pItem.Field<int>("Empresa");
			this.Cols.Movimiento = pItem.Field<string>("Movimiento");
			this.Cols.Fecha = pItem.Field<DateTime>("Fecha");
			this.Cols.Usuario = pItem.Field<string>("Usuario");
			this.Cols.Comentario = pItem.Field<string>("Comentario");

			return this.Cols;
		}

		/// <summary>
		/// Works like TAudit.Next_Identity: it calls PL_Consecutivo, keeps the result as the
		/// "Consecutivo" table in _Data, and returns the first column of the first row, or -1.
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

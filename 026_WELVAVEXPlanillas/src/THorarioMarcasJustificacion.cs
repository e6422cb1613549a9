/*
 * Manages the headers of weekly clock-in justifications in
 * PLMarca_Justificacion_Horario_Encabezado, each tied to a company, month, week and user and
 * carrying a state. Guardar creates a header with an id from Next_Identity and hands that id back
 * through its out parameter. Modifica and CambiarEstado then update the rows found by the company,
 * justification id and user held in Cols. ListKey and Listar load headers into the inherited _Data
 * as its first table and map them through Record_Col into Cols or ColsList, while
 * ObtenerSemanasAJustificar only adds the procedure's result table to _Data and leaves reading it
 * to the caller.
 */
using System;
using System.Collections.Generic;
using System.Data;
using WELVAVEX.AccesoTablas;
using WELVAVEX.Mensajes;

namespace WELVAVEX.Planillas
{
	public class THorarioMarcasJustificacion : TManagerTable
	{
		public TRegHorarioMarcasJustificacion Cols { get; set; }

		public List<TRegHorarioMarcasJustificacion> ColsList { get; set; }

		public THorarioMarcasJustificacion(Acceso_Generico pConexion) : 
			base(pConexion)
		{
			Cols = new TRegHorarioMarcasJustificacion();
			ColsList = new List<TRegHorarioMarcasJustificacion>();
			MsgError = "";
		}

		/// <summary>
		/// Obtiene todas las semanas pendientes a justificar
		/// </summary>
		public bool ObtenerSemanasAJustificar(int pEmpresa, int pEmpleado)
		{
			try
			{
				TStoreProcedure vQry = new TStoreProcedure(_Transaccion.Conexion);
				vQry.ResultData = true;
				vQry.SpName = "PL_ObtenerSemanasAJustificar";
				vQry.Param(new TValue(pEmpresa), TTipoParamSP.Input);
				vQry.Param(new TValue(pEmpleado), TTipoParamSP.Input);

				// No Clear runs before this Add, so the Semanas table lands at Tables[0] only when
				// _Data held no table; looking it up by the name Semanas finds it either way.
				if (vQry.Execute())
				{
					vQry.Data.TableName = "Semanas";
					_Data.Tables.Add(vQry.Data);
					return true;
				}
				else
				{
					MsgError = vQry.MSG_Error;
					return false;
				}
			}
			catch (Exception vEx)
			{
				Metodos.Save_Msg(this, vEx.Message, "Modificar");
				MsgError = vEx.Message;
				return false;
			}
		}

		/// <summary>
		/// Sets the state to AP on the headers matched by company, id and user from Cols;
		/// Cols.Estado is not read here. Cols must hold those three values first, for instance with
		/// the id that Guardar returned.
		/// </summary>
		public bool CambiarEstado()
		{
			try
			{
				bool vResult = true;
				TUpdate vQry = new TUpdate(_Transaccion.Conexion);
				vQry.Table = "PLMarca_Justificacion_Horario_Encabezado";
				vQry.SetValue("Estado", new TValue("AP"));
				vQry.Where(new TField("Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));
				vQry.Where(new TField("JustificacionID"), OperadoresFiltros.Igual, new TValue(Cols.JustificacionID));
				vQry.Where(new TField("Usuario"), OperadoresFiltros.Igual, new TValue(Cols.Usuario));
				if (!vQry.Execute())
				{
					Metodos.Save_Msg(this, vQry.MSG_Error, "Modificar");
					MsgError = vQry.MSG_Error;
					vResult = false;
				}
				return vResult;
			}
			catch (Exception vEx)
			{
				Metodos.Save_Msg(this, vEx.Message, "Modificar");
				MsgError = vEx.Message;
				return false;
			}
		}

		/// <summary>
		/// JustificacionID and Empresa are written back with the same values used to find the row,
		/// so they do not change, and Usuario serves only as a filter. Both dates are reset through
		/// TGetDate on every call, so the earlier revision date is not kept.
		/// </summary>
		public bool Modifica()
		{
			try
			{
				bool vResult = true;
				TUpdate vQry = new TUpdate(_Transaccion.Conexion);
				vQry.Table = "PLMarca_Justificacion_Horario_Encabezado";
				vQry.SetValue("JustificacionID", new TValue(Cols.JustificacionID));
				vQry.SetValue("Empresa", new TValue(Cols.Empresa));
				vQry.SetValue("Mes", new TValue(Cols.Mes));
				vQry.SetValue("Semana", new TValue(Cols.Semana));
				vQry.SetValue("FechaRevision", new TGetDate());
				vQry.SetValue("FechaJustificacion", new TGetDate());
				vQry.SetValue("Estado", new TValue(Cols.Estado));
				vQry.Where(new TField("JustificacionID"), OperadoresFiltros.Igual, new TValue(Cols.JustificacionID));
				vQry.Where(new TField("Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));
				vQry.Where(new TField("Usuario"), OperadoresFiltros.Igual, new TValue(Cols.Usuario));
				if (!vQry.Execute())
				{
					Metodos.Save_Msg(this, vQry.MSG_Error, "Modificar");
					MsgError = vQry.MSG_Error;
					vResult = false;
				}
				return vResult;
			}
			catch (Exception vEx)
			{
				Metodos.Save_Msg(this, vEx.Message, "Modificar");
				MsgError = vEx.Message;
				return false;
			}
		}

		/// <summary>
		/// Filters on company alone, so several headers may match, and Record_Load keeps only the
		/// first row returned. JustificacionID is not selected and Record_Col rebuilds Cols, so
		/// after this call Cols holds no loaded id.
		/// </summary>
		public bool ListKey()
		{
			try
			{
				TRegHorario vCol = new TRegHorario();

				TQuery vQry = new TQuery(_Transaccion.Conexion);
				vQry.Selected(new TField("A", "Empresa"));
				vQry.Selected(new TField("A", "Mes"));
				vQry.Selected(new TField("A", "Semana"));
				vQry.Selected(new TField("A", "FechaRevision"));
				vQry.Selected(new TField("A", "FechaJustificacion"));
				vQry.Selected(new TField("A", "Usuario"));
				vQry.Selected(new TField("A", "Estado"));
				vQry.From(new TFrom("PLMarca_Justificacion_Horario_Encabezado", "A", true));
				vQry.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));
				if (vQry.Open())
				{
					if (vQry.RowCount > 0)
					{
						_Eof = false;
						Clear();
						_Data.Tables.Add(vQry.Data);
						Record_Load();
						return true;
					}
					else
					{
						Metodos.Save_Msg(this, "No se encontró el registro", "ListKey");
						MsgError = vQry.MSG_Error;
						return false;
					}
				}
				else
				{
					Metodos.Save_Msg(this, vQry.MSG_Error, "ListKey");
					MsgError = vQry.MSG_Error;
					return false;
				}
			}
			catch (Exception vEx)
			{
				Metodos.Save_Msg(this, vEx.Message, "ListKey");
				MsgError = vEx.Message;
				return false;
			}
		}

		public bool Guardar(out int JustificacionID)
		{
			try
			{
				// The out parameter is set before the insert, so it holds Next_Identity's value
				// even when Execute fails; only an exception sets it to -1.
				JustificacionID = Next_Identity();
				bool vResult = true;
				TInsert vQry = new TInsert(_Transaccion.Conexion);
				vQry.Table = "PLMarca_Justificacion_Horario_Encabezado";
				vQry.Into("JustificacionID", new TValue(JustificacionID));
				vQry.Into("Empresa",			new TValue(Cols.Empresa));
				vQry.Into("Mes",				new TValue(Cols.Mes));
				vQry.Into("Semana",				new TValue(Cols.Semana));
				vQry.Into("FechaRevision",		new TGetDate());
				vQry.Into("FechaJustificacion",	new TGetDate());
				vQry.Into("Usuario",			new TValue(Cols.Usuario));
				vQry.Into("Estado",				new TValue(Cols.Estado));
				// FechaDesde and FechaHasta are stored here, but neither ListKey nor Listar
				// selects them.
				vQry.Into("FechaDesde",			new TValue(Cols.FechaDesde));
				vQry.Into("FechaHasta",			new TValue(Cols.FechaHasta));
				if (!vQry.Execute())
				{
					Metodos.Save_Msg(this, vQry.MSG_Error, "Insertar");
					MsgError = vQry.MSG_Error;
					vResult = false;
				}
				return vResult;
			}
			catch (Exception vEx)
			{
				JustificacionID = -1;
				Metodos.Save_Msg(this, vEx.Message, "Insertar");
				MsgError = vEx.Message;
				return false;
			}
		}


		/// <summary>
		/// Reads every header with no filter. An empty table returns false with a fixed message
		/// instead of the query's error text, and Record_Load_List adds to the existing ColsList,
		/// so repeated calls keep earlier entries.
		/// </summary>
		public bool Listar()
		{
			try
			{
				List<TRegHorario> lst_Horario = new List<TRegHorario>();

				TQuery vQry = new TQuery(_Transaccion.Conexion);
				vQry.Selected(new TField("A", "Empresa"));
				vQry.Selected(new TField("A", "Mes"));
				vQry.Selected(new TField("A", "Semana"));
				vQry.Selected(new TField("A", "FechaRevision"));
				vQry.Selected(new TField("A", "FechaJustificacion"));
				vQry.Selected(new TField("A", "Usuario"));
				vQry.Selected(new TField("A", "Estado"));
				vQry.From(new TFrom("PLMarca_Justificacion_Horario_Encabezado", "A", true));
				if (vQry.Open())
				{
					if (vQry.RowCount > 0)
					{
						_Eof = false;
						Clear();
						_Data.Tables.Add(vQry.Data);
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
					Metodos.Save_Msg(this, vQry.MSG_Error, "Listar");
					MsgError = vQry.MSG_Error;
					return false;
				}
			}
			catch (Exception vEx)
			{
				Metodos.Save_Msg(this, vEx.Message, "Listar");
				MsgError = vEx.Message;
				return false;
			}
		}

		private void Record_Load_List()
		{
			foreach (DataRow vItem in _Data.Tables[0].Rows)
			{
				TRegHorarioMarcasJustificacion vCol = new TRegHorarioMarcasJustificacion();
				vCol = Record_Col(vItem);
				ColsList.Add(vCol);
			}
		}

		private void Record_Load()
		{
			Cols = new TRegHorarioMarcasJustificacion();
			Cols = Record_Col(_Data.Tables[0].Rows[0]);
		}

		/// <summary>
		/// Writes into Cols and returns it, so Cols becomes the last row mapped. Field&lt;int&gt;
		/// throws on a database null, so Empresa, Mes, Semana and Usuario must be filled.
		/// </summary>
		private TRegHorarioMarcasJustificacion Record_Col(DataRow pItem)
		{
			Cols = new TRegHorarioMarcasJustificacion();
			Cols.Empresa			= pItem.Field<int>("Empresa");
			Cols.Mes				= pItem.Field<int>("Mes");
			Cols.Semana				= pItem.Field<int>("Semana");
			// The date fields are read from columns named FechaRevision and FechaJustificacion. The DataTable
			// passed in must have those columns, holding DateTime values.
			Cols.FechaRevision	= pItem.Field<DateTime>("FechaRevision");
			// The FechaJustificacion column is stored in the FechaAplicacion property, not in one
			// named after the column.
			Cols.FechaAplicacion	= pItem.Field<DateTime>("FechaJustificacion");
			Cols.Usuario			= pItem.Field<int>("Usuario");
			Cols.Estado				= pItem.Field<string>("Estado");
			return Cols;
		}


		/// <summary>
		/// Same rule as the clock-in ids: the maximum plus one, 1 when the table is empty or the
		/// query fails, and -1 on an exception. The value goes through INT.
		/// </summary>
		private int Next_Identity()
		{
			try
			{
				TQuery vQry = new TQuery(_Transaccion.Conexion);
				// The conversion makes Maximo an int column, the exact type that Field<int> below
				// reads; a maximum of 7 gives a new id of 8.
				vQry.Selected(new TMax(new TField("CONVERT(INT, A.JustificacionID)"), "Maximo"));
				vQry.From(new TFrom("PLMarca_Justificacion_Horario_Encabezado", "A", true));
				if (vQry.Open())
				{
					if (vQry.Data.Rows[0]["Maximo"] == DBNull.Value)
						return 1;
					else
						return vQry.Data.Rows[0].Field<int>("Maximo") + 1;
				}
				else
					return 1;
			}
			catch (Exception vEx)
			{
				Metodos.Save_Msg(this, vEx.Message, "Next_Identity");
				MsgError = vEx.Message;
				return -1;
			}
		}

	}
}

/*
 * Records employee clock-in marks in PLMarca_Registro_Marcas and reads them back in two shapes.
 * Guardar inserts one mark for the company, employee and weekday in Cols, with an id that
 * Next_Identity computes in a separate query just before the insert. ListKey returns only the mark
 * times of one employee and weekday within a date range. Listar runs PL_ObtenerMarcasJustificar
 * and maps its per-weekday text columns and employee name through Record_Load_List and Record_Col.
 * Eliminar deletes every mark of the employee and company in Cols, so Cols must be set before it
 * or Guardar runs.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using WELVAVEX.AccesoTablas;
using WELVAVEX.Mensajes;

namespace WELVAVEX.Planillas
{
	public class THorarioMarcasIngreso : TManagerTable
	{
		public TRegHorarioMarcasIngreso Cols { get; set; }

		public List<TRegHorarioMarcasIngreso> ColsList { get; set; }

		public THorarioMarcasIngreso(Acceso_Generico pConexion) : 
			base(pConexion)
		{
			Cols = new TRegHorarioMarcasIngreso();
			ColsList = new List<TRegHorarioMarcasIngreso>();
			MsgError = "";
		}

		public bool Modificar()
		{
			try
			{
				bool vResult = true;
				TUpdate vQry = new TUpdate(_Transaccion.Conexion);
				vQry.Table = "PLMarca_Horario_Encabezado";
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

		public bool Eliminar()
		{
			try
			{
				bool vResult = true;
				TDelete vQry = new TDelete(_Transaccion.Conexion);
				vQry.Table = "PLMarca_Registro_Marcas";
				vQry.Where(new TField("Empleado"), OperadoresFiltros.Igual, new TValue(Cols.Empleado));
				vQry.Where(new TField("Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));
				if (!vQry.Execute())
				{
					Metodos.Save_Msg(this, vQry.MSG_Error, "Eliminar");
					MsgError = vQry.MSG_Error;
					vResult = false;
				}
				return vResult;
			}
			catch (Exception vEx)
			{
				Metodos.Save_Msg(this, vEx.Message, "Eliminar");
				MsgError = vEx.Message;
				return false;
			}
		}

		/// <summary>
		/// Both date bounds are inclusive, and Dia is compared with param.Numero. Only FechaMarca
		/// is selected, so each entry of ColsList has just that field set and the rest keep their
		/// defaults; the result is never added to _Data.
		/// </summary>
		public bool ListKey(ParamFilter param)
		{
			try
			{
				List<TRegHorarioMarcasIngreso> lst_Marcas = new List<TRegHorarioMarcasIngreso>();

				TQuery vQry = new TQuery(_Transaccion.Conexion);
				vQry.Selected(new TField("A", "FechaMarca"));
				vQry.From(new TFrom("PLMarca_Registro_Marcas", "A", true));
				vQry.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(param.Empresa));
				vQry.Where(new TField("A", "Empleado"), OperadoresFiltros.Igual, new TValue(param.Empleado));
				vQry.Where(new TField("A", "FechaMarca"), OperadoresFiltros.MayorOIgual, new TValue(param.FechaDesde));
				vQry.Where(new TField("A", "FechaMarca"), OperadoresFiltros.MenorOIgual, new TValue(param.FechaHasta));
				vQry.Where(new TField("A", "Dia"), OperadoresFiltros.Igual, new TValue(param.Numero));
				if (vQry.Open())
				{
					if (vQry.RowCount > 0)
					{
						_Eof = false;
						Clear();

						lst_Marcas = vQry.Data.Rows.Cast<DataRow>().Select(dr => new TRegHorarioMarcasIngreso { FechaMarca = Convert.ToDateTime(dr["FechaMarca"])}).ToList();
						ColsList = lst_Marcas;
						return true;
					}
					else
					{
						// Every false path, an empty result included, sets ColsList to null, so
						// callers must test the return value before touching the list.
						ColsList = null;
						MsgError = vQry.MSG_Error;
						return false;
					}
				}
				else
				{
					ColsList = null;
					MsgError = vQry.MSG_Error;
					return false;
				}
			}
			catch (Exception vEx)
			{
				ColsList = null;
				MsgError = vEx.Message;
				return false;
			}
		}

		public bool Guardar()
		{
			try
			{
				// The new RegistroID comes from Next_Identity's own query, so the id is fixed
				// before the insert is built.
				int vRegistroID = Next_Identity();
				bool vResult = true;
				TInsert vQry = new TInsert(_Transaccion.Conexion);

				vQry.Table = "PLMarca_Registro_Marcas";
				vQry.Into("RegistroID", new TValue(vRegistroID));
				vQry.Into("Empresa", new TValue(Cols.Empresa));
				vQry.Into("Empleado", new TValue(Cols.Empleado));
				// FechaMarca comes from TGetDate, not from Cols, so any date the caller placed in
				// Cols is not stored.
				vQry.Into("FechaMarca", new TGetDate());
				vQry.Into("Dia", new TValue(Cols.Dia));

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
				Metodos.Save_Msg(this, vEx.Message, "Insertar");
				MsgError = vEx.Message;
				return false;
			}
		}


		/// <summary>
		/// Param takes no name, so the procedure receives its four inputs by the order they are
		/// added. The result rows must carry every column Record_Col reads: Empresa, Empleado,
		/// Nombre and the seven weekday columns as text.
		/// </summary>
		public bool Listar(ParamFilter param)
		{
			try
			{
				TStoreProcedure vQry = new TStoreProcedure(_Transaccion.Conexion);
				vQry.ResultData = true;
				vQry.SpName = "PL_ObtenerMarcasJustificar";
				vQry.Param(new TValue(param.Empresa), TTipoParamSP.Input);
				vQry.Param(new TValue(param.Empleado), TTipoParamSP.Input);
				vQry.Param(new TValue(param.FechaDesde), TTipoParamSP.Input);
				vQry.Param(new TValue(param.FechaHasta), TTipoParamSP.Input);

				if (vQry.Execute())
				{
					Clear();
					// A fresh list replaces ColsList here, so results do not pile up across calls,
					// and a null left by a failed ListKey is replaced too.
					ColsList = new List<TRegHorarioMarcasIngreso>();
					vQry.Data.TableName = "Marcas";
					// Clear is called first, so this table lands at Tables[0].
					_Data.Tables.Add(vQry.Data);
					Record_Load_List();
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
				Metodos.Save_Msg(this, vEx.Message, "Listar");
				MsgError = vEx.Message;
				return false;
			}
		}

		private void Record_Load_List()
		{
			foreach (DataRow vItem in _Data.Tables[0].Rows)
			{
				TRegHorarioMarcasIngreso vCol = new TRegHorarioMarcasIngreso();
				vCol = Record_Col(vItem);
				ColsList.Add(vCol);
			}
		}

		private void Record_Load()
		{
			Cols = new TRegHorarioMarcasIngreso();
			Cols = Record_Col(_Data.Tables[0].Rows[0]);
		}

		/// <summary>
		/// Writes into Cols and returns it, so Cols ends up as the last row mapped; the Nombre
		/// column feeds EmpleadoNombre.
		/// </summary>
		private TRegHorarioMarcasIngreso Record_Col(DataRow pItem)
		{
			Cols = new TRegHorarioMarcasIngreso();
			Cols.Empresa = pItem.Field<int>("Empresa");
			Cols.Empleado = pItem.Field<int>("Empleado");
			Cols.Lunes = pItem.Field<string>("Lunes");
			Cols.Martes = pItem.Field<string>("Martes");
			Cols.Miercoles = pItem.Field<string>("Miercoles");
			Cols.Jueves = pItem.Field<string>("Jueves");
			Cols.Viernes = pItem.Field<string>("Viernes");
			Cols.Sabado = pItem.Field<string>("Sabado");
			Cols.Domingo = pItem.Field<string>("Domingo");
			Cols.EmpleadoNombre = pItem.Field<string>("Nombre");
			return Cols;
		}
		/// <summary>
		/// Returns MAX(RegistroID)+1, 1 when the table is empty or the query fails, and -1 on an
		/// exception. For example, a maximum of 41 gives 42. The value goes through INT.
		/// </summary>
		private int Next_Identity()
		{
			try
			{
				TQuery vQry = new TQuery(_Transaccion.Conexion);
				vQry.Selected(new TMax(new TField("CONVERT(INT, A.RegistroID)"), "Maximo"));
				vQry.From(new TFrom("PLMarca_Registro_Marcas", "A", true));
				if (vQry.Open())
				{
					// MAX over an empty table yields one row holding a null, which is why this
					// check runs before Field<int>, which would throw on it.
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

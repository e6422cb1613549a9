/*
 * Reads and writes the per-hour detail rows of a clock-in schedule in PLMarca_Horario_Detalle,
 * each holding an hour text and seven day flags, keyed by company and schedule id. ListByKey puts
 * the query result into the inherited _Data as its first table, then Record_Load_List and
 * Record_Col turn each row into an entry of ColsList. Insertar goes the other way and sends every
 * entry of ColsList, while Eliminar removes the rows of a company and schedule pair. Each public
 * method reports failure by returning false, logging through Metodos.Save_Msg and setting MsgError
 * rather than throwing.
 */
using System;
using System.Collections.Generic;
using System.Data;
using WELVAVEX.AccesoTablas;
using WELVAVEX.Mensajes;

namespace WELVAVEX.Planillas
{
	public class THorarioMarcasDeta : TManagerTable
	{
		public TRegHorarioMarcasDetalle Cols { get; set; }

		public List<TRegHorarioMarcasDetalle> ColsList { get; set; }

		public THorarioMarcasDeta(Acceso_Generico pConexion) : 
			base(pConexion)
		{
			Cols = new TRegHorarioMarcasDetalle();
			ColsList = new List<TRegHorarioMarcasDetalle>();
			MsgError = "";
		}

		/// <summary>
		/// Matches on the same company and schedule pair that Insertar writes, so running it first
		/// with the same arguments clears the old detail before a new set is inserted.
		/// </summary>
		public bool Eliminar(int pEmpresa, int pHorarioID)
		{
			try
			{
				bool vResult = true;
				TDelete vQry = new TDelete(_Transaccion.Conexion);
				vQry.Table = "PLMarca_Horario_Detalle";
				vQry.Where(new TField("HorarioID"), OperadoresFiltros.Igual, new TValue(pHorarioID));
				vQry.Where(new TField("Empresa"), OperadoresFiltros.Igual, new TValue(pEmpresa));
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

		public bool ListByKey(int pEmpresa, int pHorarioID)
		{
			try
			{
				TRegHorario vCol = new TRegHorario();
				TQuery vQry = new TQuery(_Transaccion.Conexion);
				vQry.Selected(new TField("A", "Empresa"));
				vQry.Selected(new TField("A", "HorarioID"));
				vQry.Selected(new TField("A", "HorarioDetalleID"));
				vQry.Selected(new TField("A", "Hora"));
				vQry.Selected(new TField("A", "Lunes"));
				vQry.Selected(new TField("A", "Martes"));
				vQry.Selected(new TField("A", "Miercoles"));
				vQry.Selected(new TField("A", "Jueves"));
				vQry.Selected(new TField("A", "Viernes"));
				vQry.Selected(new TField("A", "Sabado"));
				vQry.Selected(new TField("A", "Domingo"));
				vQry.From(new TFrom("PLMarca_Horario_Detalle", "A", true));
				vQry.Where(new TField("A", "HorarioID"), OperadoresFiltros.Igual, new TValue(pHorarioID));
				vQry.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual,new TValue(pEmpresa));
				if (vQry.Open())
				{
					// An empty result counts as failure; the not-found text goes only to the log,
					// while MsgError takes the query's own error text.
					if (vQry.RowCount > 0)
					{
						_Eof = false;
						Clear();
						_Data.Tables.Add(vQry.Data);
						// Record_Load_List appends to ColsList without emptying it, so a second
						// call on the same object adds the new rows after the ones already there.
						Record_Load_List();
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

		/// <summary>
		/// The company and schedule id come from the arguments, not from the items, so each item's
		/// own Empresa and HorarioID are ignored. An empty ColsList inserts nothing and returns
		/// true.
		/// </summary>
		public bool Insertar(int pEmpresa, int HorarioID)
		{
			try
			{
				bool vResult = true;
				TInsert vQry = new TInsert(_Transaccion.Conexion);
				foreach (TRegHorarioMarcasDetalle item in ColsList)
				{
					vQry.Table = "PLMarca_Horario_Detalle";
					vQry.Into("Empresa", new TValue(pEmpresa));
					vQry.Into("HorarioID", new TValue(HorarioID));
					vQry.Into("HorarioDetalleID", new TValue(item.HorarioDetalleID));
					vQry.Into("Hora", new TValue(item.Hora));
					vQry.Into("Lunes", new TValue(item.Lunes));
					vQry.Into("Martes", new TValue(item.Martes));
					vQry.Into("Miercoles", new TValue(item.Miercoles));
					vQry.Into("Jueves", new TValue(item.Jueves));
					vQry.Into("Viernes", new TValue(item.Viernes));
					vQry.Into("Sabado", new TValue(item.Sabado));
					vQry.Into("Domingo", new TValue(item.Domingo));
					// A failed row does not stop the loop: later rows are still sent, and the
					// method returns false at the end with MsgError holding the last failure.
					if (!vQry.Execute())
					{
						Metodos.Save_Msg(this, vQry.MSG_Error, "Insertar");
						MsgError = vQry.MSG_Error;
						vResult = false;
					}
					vQry.Clear();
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

		private void Record_Load_List()
		{
			foreach (DataRow vItem in _Data.Tables[0].Rows)
			{
				TRegHorarioMarcasDetalle vCol = new TRegHorarioMarcasDetalle();
				vCol = Record_Col(vItem);
				ColsList.Add(vCol);
			}
		}

		private void Record_Load()
		{
			Cols = new TRegHorarioMarcasDetalle();
			Cols = Record_Col(_Data.Tables[0].Rows[0]);
		}

		/// <summary>
		/// Fills Cols itself and returns it, so Cols is replaced on every row and after a list load
		/// is the same object as the last entry of ColsList. Field&lt;int&gt; and Field&lt;bool&gt;
		/// throw on a database null, so these columns must be filled.
		/// </summary>
		private TRegHorarioMarcasDetalle Record_Col(DataRow pItem)
		{
			Cols = new TRegHorarioMarcasDetalle();
			Cols.Empresa			= pItem.Field<int>("Empresa");
			Cols.HorarioID			= pItem.Field<int>("HorarioID");
			Cols.HorarioDetalleID	= pItem.Field<int>("HorarioDetalleID");
			Cols.Hora				= pItem.Field<string>("Hora");
			Cols.Lunes				= pItem.Field<bool>("Lunes");
			Cols.Martes				= pItem.Field<bool>("Martes");
			Cols.Miercoles			= pItem.Field<bool>("Miercoles");
			Cols.Jueves				= pItem.Field<bool>("Jueves");
			Cols.Viernes			= pItem.Field<bool>("Viernes");
			Cols.Sabado				= pItem.Field<bool>("Sabado");
			Cols.Domingo			= pItem.Field<bool>("Domingo");
			return Cols;
		}
	}
}

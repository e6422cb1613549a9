/*
 * Serves a fixed in-memory list of five employee-state codes, the single letters A, I, C, S and P,
 * each with a description. Listar appends the entries to ColsList. ListKey rebuilds the list and
 * sets Cols to the entry whose Valor equals Cols.Valor, or to null when none matches, and returns
 * true in either case.
 */
using WELVAVEX.AccesoTablas;
using System;
using System.Collections.Generic;
using System.Linq;

namespace WELVAVEX.Planillas
{
	public class TEstadoEmpleadoConst
	{
		public TRegEstadoEmpleadoConst Cols { get; set; }
		public List<TRegEstadoEmpleadoConst> ColsList { get; set; }
		public String MsgError { get; set; }

		public TEstadoEmpleadoConst()
		{
			Cols = new TRegEstadoEmpleadoConst();
			ColsList = new List<TRegEstadoEmpleadoConst>();
			MsgError = "";
		}

		public bool ListKey()
		{
			try
			{
				Record_Load(Cols.Valor);
				return true;
			}
			catch (Exception ex)
			{
				MsgError = ex.Message;
				return (false);
			}
		}

		public bool Listar()
		{
			try
			{
				Record_Load_List();
				return true;
			}
			catch (Exception ex)
			{
				MsgError = ex.Message;
				return (false);
			}
		}
		/// <summary>
		/// Record_Col copies temp into a new record before each Add, which is what allows one temp
		/// object to be reused for all five entries.
		/// </summary>
		private void Record_Load_List()
		{
			TRegEstadoEmpleadoConst temp = new TRegEstadoEmpleadoConst();
			temp.Valor = "A";
			temp.Descripcion = "Activo";
			ColsList.Add(Record_Col(temp));
			temp.Valor = "I";
			temp.Descripcion = "Inactivo";
			ColsList.Add(Record_Col(temp));
			temp.Valor = "C";
			temp.Descripcion = "Contratado";
			ColsList.Add(Record_Col(temp));
			temp.Valor = "S";
			temp.Descripcion = "Suspendido";
			ColsList.Add(Record_Col(temp));
			temp.Valor = "P";
			temp.Descripcion = "Permiso";
			ColsList.Add(Record_Col(temp));
		}

		private void Record_Load(String pValor)
		{
			Record_Load_List();
			Cols = new TRegEstadoEmpleadoConst();
			// String == compares case-sensitively, so a lowercase a finds no entry and Cols
			// becomes null.
			Cols = ColsList.Where(a => a.Valor == pValor).FirstOrDefault();
		}

		private TRegEstadoEmpleadoConst Record_Col(TRegEstadoEmpleadoConst pItem)
		{
			Cols = new TRegEstadoEmpleadoConst();
			Cols.Valor = pItem.Valor;
			Cols.Descripcion = pItem.Descripcion;
			return (Cols);
		}
	}
}

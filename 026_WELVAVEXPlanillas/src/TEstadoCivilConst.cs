/*
 * Serves a fixed list of six marital-status codes, numbered 0 to 5, from memory without touching
 * the database. Listar adds the entries to ColsList. ListKey rebuilds the list and sets Cols to
 * the entry whose Valor equals Cols.Valor, or to null when none matches, and returns true in
 * either case.
 */
using WELVAVEX.AccesoTablas;
using System;
using System.Collections.Generic;
using System.Linq;

namespace WELVAVEX.Planillas
{
	public class TEstadoCivilConst
	{
		public TRegEstadoCivilConst Cols { get; set; }
		public List<TRegEstadoCivilConst> ColsList { get; set; }
		public String MsgError { get; set; }

		public TEstadoCivilConst()
		{
			Cols = new TRegEstadoCivilConst();
			ColsList = new List<TRegEstadoCivilConst>();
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
		/// One temp record is reused for every entry. Record_Col copies it into a new object each
		/// time, so the list entries do not share an instance.
		/// </summary>
		private void Record_Load_List()
		{
			TRegEstadoCivilConst temp = new TRegEstadoCivilConst();
			temp.Valor = 0;
			temp.Descripcion = "Soltero(a)";
			ColsList.Add(Record_Col(temp));
			temp.Valor = 1;
			temp.Descripcion = "Casado(a)";
			ColsList.Add(Record_Col(temp));
			temp.Valor = 2;
			temp.Descripcion = "Divorciado(a)";
			ColsList.Add(Record_Col(temp));
			temp.Valor = 3;
			temp.Descripcion = "Viudo(a)";
			ColsList.Add(Record_Col(temp));
			temp.Valor = 4;
			temp.Descripcion = "Separado(a)";
			ColsList.Add(Record_Col(temp));
			temp.Valor = 5;
			temp.Descripcion = "Union Libre";
			ColsList.Add(Record_Col(temp));
		}

		private void Record_Load(int pValor)
		{
			Record_Load_List();
			Cols = new TRegEstadoCivilConst();
			// FirstOrDefault yields null for a value outside 0 to 5, such as 7.
			Cols = ColsList.Where(a => a.Valor == pValor).FirstOrDefault();
		}

		private TRegEstadoCivilConst Record_Col(TRegEstadoCivilConst pItem)
		{
			Cols = new TRegEstadoCivilConst();
			Cols.Valor = pItem.Valor;
			Cols.Descripcion = pItem.Descripcion;
			return (Cols);
		}
	}
}

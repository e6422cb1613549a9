/*
 * Supplies a fixed in-memory list of five work-shift codes, each a three-letter Valor with its
 * Descripcion, and looks one up by code. Listar fills ColsList, and ListKey rebuilds the list and
 * sets Cols to the entry whose Valor equals the code already placed in Cols.Valor. Neither method
 * touches a database, and both report exceptions through MsgError.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;

using WELVAVEX.AccesoTablas;
using WELVAVEX.Comunicaciones;

namespace WELVAVEX.Planillas
{
	public class TJornadaConst
	{

		#region Propiedades


		public TRegJornadaConst Cols { get; set; }
		public List<TRegJornadaConst> ColsList { get; set; }
		public string MsgError { get; set; }
		#endregion

		#region Constructor

		public TJornadaConst()
		{
			Cols = new TRegJornadaConst();
			ColsList = new List<TRegJornadaConst>();
			MsgError = "";
		}

		#endregion


		#region Metodos

		

		/// <summary>
		/// Cols.Valor must be set before the call, since it is the code searched for.
		/// </summary>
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
				return false;
			}

		}

		public bool Listar()
		{
			try
			{
				//De Momento la Codificacion en memoria estática
				Record_Load_List();
				return true;

			}
			catch (Exception ex)
			{

				MsgError = ex.Message;
				return false;
			}

		}


		
		private void Record_Load_List()
		{
			// Jornada de las Constantes 
			TRegJornadaConst _TRow = new TRegJornadaConst();

			_TRow.Valor = "DIU"; _TRow.Descripcion = "DIURNA";
			// Record_Col copies _TRow into a new record, so reusing _TRow for the next entry does
			// not change the one already added.
			ColsList.Add(Record_Col(_TRow));

			_TRow.Valor = "MIX"; _TRow.Descripcion = "MIXTA";
			ColsList.Add(Record_Col(_TRow));

			_TRow.Valor = "NOC"; _TRow.Descripcion = "NOCTORNA";
			ColsList.Add(Record_Col(_TRow));

			_TRow.Valor = "PAR"; _TRow.Descripcion = "PARCIAL";
			ColsList.Add(Record_Col(_TRow));

			_TRow.Valor = "VES"; _TRow.Descripcion = "VESPERTINA";
			ColsList.Add(Record_Col(_TRow));



		}


		private void Record_Load(string pValor)
		{
			Record_Load_List();
			
			Cols = new TRegJornadaConst();
			
			// When the code is unknown or null, Cols becomes an empty record, and
			// ListKey still returns true.
			Cols = ColsList.Where(X => X.Valor == pValor).FirstOrDefault() ?? new TRegJornadaConst();

		}

		private TRegJornadaConst Record_Col(TRegJornadaConst pItem)
		{
			Cols = new TRegJornadaConst();
			Cols.Valor = pItem.Valor;
			Cols.Descripcion = pItem.Descripcion;

			return Cols;
		}


		#endregion
	}
}

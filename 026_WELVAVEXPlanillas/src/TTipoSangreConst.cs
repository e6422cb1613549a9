/*
 * Serves a blood-type catalog held in code rather than read from a database, with five entries
 * keyed 0 to 4: "O +", "O -", "A", "B" and "AB". Listar fills ColsList. ListKey finds the entry
 * whose Valor the caller set in Cols and leaves it in Cols. Any exception makes either method
 * return false with the message in MsgError.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.CompilerServices;
using WELVAVEX.AccesoDatos;
using WELVAVEX.Mensajes;
namespace WELVAVEX.Planillas
{
	#region "Branch TTipoSangreConst"
	public class TTipoSangreConst
	{
		//* Manejo de las clases de Tipos Const
		//* Const -> Catalogos
		public WELVAVEX.AccesoTablas.TRegTipoSangreConst Cols { get; set; }
		public List<WELVAVEX.AccesoTablas.TRegTipoSangreConst> ColsList { get; set; }
		public string MsgError { get; set; }

		public TTipoSangreConst()
		{
			Cols = new WELVAVEX.AccesoTablas.TRegTipoSangreConst();
			ColsList = new List<WELVAVEX.AccesoTablas.TRegTipoSangreConst>();
			MsgError = string.Empty;
		}

		/// <summary>
		/// The caller sets Cols.Valor before calling. Valor 0 is a real key here, so 0 returns "O
		/// +", while 5 leaves Cols with the default.
		/// </summary>
		public Boolean ListKey()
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

		public Boolean Listar()
		{
			try
			{
				Record_Load_List();
				return true;
			}
			//** Manejo de errores
			catch (Exception ex)
			{
				MsgError = ex.Message;
				return false;
			}
		}

		//* Listar
		private void Record_Load_List()
		{
			// One Reg object is refilled for each of the five entries. Record_Col copies it into a
			// fresh object, so the list never holds five references to the same item. Each call
			// appends to ColsList without emptying it.
			WELVAVEX.AccesoTablas.TRegTipoSangreConst Reg = new WELVAVEX.AccesoTablas.TRegTipoSangreConst();
			Reg.Valor = 0;
			Reg.Descripcion = "O +";
			ColsList.Add(Record_Col(Reg));
			Reg.Valor = 1;
			Reg.Descripcion = "O -";
			ColsList.Add(Record_Col(Reg));
			Reg.Valor = 2;
			Reg.Descripcion = "A";
			ColsList.Add(Record_Col(Reg));
			Reg.Valor = 3;
			Reg.Descripcion = "B";
			ColsList.Add(Record_Col(Reg));
			Reg.Valor = 4;
			Reg.Descripcion = "AB";
			ColsList.Add(Record_Col(Reg));
		}

		//** Manejo de lectura de registros
		//-- Inicializando las columnas del registro en la lista
		private void Record_Load(int pValor)
		{
			Record_Load_List();
			Cols = new WELVAVEX.AccesoTablas.TRegTipoSangreConst();
			// Record_Col left Cols pointing at the last entry ("AB"). This lookup overwrites Cols
			// with the entry for pValor.
			Cols = ColsList.Where(a => a.Valor == pValor).FirstOrDefault();
		}

		//-- Cargando los datos del registro en la estructura de data
		private WELVAVEX.AccesoTablas.TRegTipoSangreConst Record_Col(WELVAVEX.AccesoTablas.TRegTipoSangreConst pItem)
		{
			Cols = new WELVAVEX.AccesoTablas.TRegTipoSangreConst();
			Cols.Valor = pItem.Valor;
			Cols.Descripcion = pItem.Descripcion;
			return Cols;
		}
		#endregion "Branch TTipoSangreConst"
	}
}

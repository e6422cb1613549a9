/*
 * Serves a salary-type catalog held in code rather than read from a database, with two entries: 1
 * "Salario Fijo" and 2 "Salario Variable". Listar fills ColsList. ListKey looks up the entry whose
 * Valor the caller put in Cols and leaves that entry in Cols. Both return false and copy the
 * exception message into MsgError when anything throws.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.CompilerServices;
using WELVAVEX.AccesoDatos;
using WELVAVEX.Mensajes;
namespace WELVAVEX.Planillas
{
	#region "Branch TTipoSalarioConst"

	public class TTipoSalarioConst
	{
		//* Manejo de las clases de Tipos Const
		//* Const -> Catalogos
		public WELVAVEX.AccesoTablas.TRegTipoSalarioConst Cols { get; set; }
		public List<WELVAVEX.AccesoTablas.TRegTipoSalarioConst> ColsList { get; set; }
		public string MsgError { get; set; }

		public TTipoSalarioConst()
		{
			Cols = new WELVAVEX.AccesoTablas.TRegTipoSalarioConst();
			ColsList = new List<WELVAVEX.AccesoTablas.TRegTipoSalarioConst>();
			MsgError = string.Empty;
		}

		/// <summary>
		/// Cols.Valor is read and passed before Record_Load replaces Cols, so the caller sets
		/// Cols.Valor first. For example, Valor 2 leaves Cols holding "Salario Variable".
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
			// Reg is reused for both entries. Record_Col copies it into a new object each time, so
			// the two list items stay distinct. Entries are appended to whatever ColsList already
			// holds.
			WELVAVEX.AccesoTablas.TRegTipoSalarioConst Reg = new WELVAVEX.AccesoTablas.TRegTipoSalarioConst();
			Reg.Valor = 1;
			Reg.Descripcion = "Salario Fijo";
			ColsList.Add(Record_Col(Reg));
			Reg.Valor = 2;
			Reg.Descripcion = "Salario Variable";
			ColsList.Add(Record_Col(Reg));
		}

		//** Manejo de lectura de registros
		//-- Inicializando las columnas del registro en la lista
		private void Record_Load(int pValor)
		{
			Record_Load_List();
			Cols = new WELVAVEX.AccesoTablas.TRegTipoSalarioConst();
			// Building the list leaves Cols as its last entry. This line replaces it with the
			// matching entry, or with the default when no Valor matches, e.g. 3.
			Cols = ColsList.Where(a => a.Valor == pValor).FirstOrDefault();
		}

		//-- Cargando los datos del registro en la estructura de data
		private WELVAVEX.AccesoTablas.TRegTipoSalarioConst Record_Col(WELVAVEX.AccesoTablas.TRegTipoSalarioConst pItem)
		{
			Cols = new WELVAVEX.AccesoTablas.TRegTipoSalarioConst();
			Cols.Valor = pItem.Valor;
			Cols.Descripcion = pItem.Descripcion;
			return Cols;
		}
		#endregion "Branch TTipoSalarioConst"
	}
}

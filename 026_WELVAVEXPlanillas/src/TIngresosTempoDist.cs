/*
 * Reads and writes rows of PL_IngresosTempoDist through the query builders on the connection of
 * the inherited _Transaccion, filtering by company, area, department, section, office, employee,
 * income and type. Writes take their values from Cols. The update, the single-row lookup and the
 * delete use all eight key columns, while the per-employee delete and list use only company,
 * employee, income and type. Reads put the result table into _Data and convert it row by row
 * through Record_Col into Cols or ColsList. Every public method catches its exceptions, stores the
 * message in MsgError and reports failure through its return value instead of throwing.
 */
using System;
using System.Data;
using System.Collections.Generic;
using System.Linq;

using WELVAVEX.AccesoDatos;
using WELVAVEX.AccesoTablas;
using WELVAVEX.Comunicaciones;
using WELVAVEX.Mensajes;

namespace WELVAVEX.Planillas
{
	/// <summary>
	/// Relies on the inherited _Transaccion, _Data, _Eof, MsgError and Clear.
	/// </summary>
	public class TIngresosTempoDist : TManagerTable
	{

		#region Propiedades

		/// <summary>
		/// Holds the key and values used by every write and key-based query. Each row that
		/// Record_Col converts overwrites it, so after a list call it holds the last row read.
		/// </summary>
		public TRegIngresosTempoDist Cols { get; set; }
		/// <summary>
		/// Record_Load_List appends to this list, one entry per result row, without clearing it
		/// first.
		/// </summary>
		public List<TRegIngresosTempoDist> ColsList { get; set; }

		#endregion

		#region Constructores

		/// <summary>
		/// Starts with an empty record and an empty list, so the methods can read Cols and add to
		/// ColsList without null checks.
		/// </summary>
		public TIngresosTempoDist(Acceso_Generico pConexion) : base(pConexion)
		{
			Cols = new TRegIngresosTempoDist();
			ColsList = new List<TRegIngresosTempoDist>();
			MsgError = "";
		}

		#endregion


		#region Metodos

		/// <summary>
		/// Updates the value columns of the row matching all eight key fields in Cols, leaving the
		/// key fields unchanged. Corte_Realizado is written from Cols here, unlike the deletes,
		/// which filter on it.
		/// </summary>
		public bool  Modificar()
		{
			try
			{
					bool blnError = true;
					TUpdate _Query = new TUpdate(_Transaccion.Conexion);
					_Query.Table = "PL_IngresosTempoDist";
					_Query.SetValue("IndPorcMonto", new TValue(Cols.IndPorcMonto));
					_Query.SetValue("Porcentaje", new TValue(Cols.Porcentaje));
					_Query.SetValue("Cantidad", new TValue(Cols.Cantidad));
					_Query.SetValue("Monto", new TValue(Cols.Monto));
					_Query.SetValue("Corte_Realizado", new TValue(Cols.Corte_Realizado));
					_Query.SetValue("Usuario_Modifica", new TValue(Cols.Usuario_Modifica));
					// The modification stamp comes from TGetDate, not from a value in Cols.
					_Query.SetValue("Usuario_Fecha_Actualiza", new TGetDate());
					_Query.Where(new TField("Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));
					_Query.Where(new TField("Area"), OperadoresFiltros.Igual, new TValue(Cols.Area));
					_Query.Where(new TField("Depto"), OperadoresFiltros.Igual, new TValue(Cols.Depto));
					_Query.Where(new TField("Seccion"), OperadoresFiltros.Igual, new TValue(Cols.Seccion));
					_Query.Where(new TField("oficina"), OperadoresFiltros.Igual, new TValue(Cols.oficina));
					_Query.Where(new TField("Empleado"), OperadoresFiltros.Igual, new TValue(Cols.Empleado));
					_Query.Where(new TField("Ingreso"), OperadoresFiltros.Igual, new TValue(Cols.Ingreso));
					_Query.Where(new TField("Tipo"), OperadoresFiltros.Igual, new TValue(Cols.Tipo));

					// Returns true unless Execute reports failure; success is judged by Execute
					// alone, not by how many rows matched.
					if (!_Query.Execute())
					{
						Metodos.Save_Msg(this, _Query.MSG_Error, "Modificar");
						MsgError = _Query.MSG_Error;
						blnError = false;
					}
					return blnError;

			}
			catch (Exception ex)
			{
				Metodos.Save_Msg(this, ex.Message, "Modificar");
					MsgError = ex.Message;
					return false;
			}
		}

		/// <summary>
		/// Deletes the row matching all eight key fields, but only while its Corte_Realizado is 0.
		/// </summary>
		public bool Eliminar()
		{
			try
			{
					bool blnError = true;
					TDelete _Query = new TDelete(_Transaccion.Conexion);
					_Query.Table = "PL_IngresosTempoDist";
					_Query.Where(new TField("Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));
					_Query.Where(new TField("Area"), OperadoresFiltros.Igual, new TValue(Cols.Area));
					_Query.Where(new TField("Depto"), OperadoresFiltros.Igual, new TValue(Cols.Depto));
					_Query.Where(new TField("Seccion"), OperadoresFiltros.Igual, new TValue(Cols.Seccion));
					_Query.Where(new TField("oficina"), OperadoresFiltros.Igual, new TValue(Cols.oficina));
					_Query.Where(new TField("Empleado"), OperadoresFiltros.Igual, new TValue(Cols.Empleado));
					_Query.Where(new TField("Ingreso"), OperadoresFiltros.Igual, new TValue(Cols.Ingreso));
					_Query.Where(new TField("Tipo"), OperadoresFiltros.Igual, new TValue(Cols.Tipo));
					// A row whose Corte_Realizado flag is set is left untouched by this call even
					// when the key matches.
					_Query.Where(new TField("Corte_Realizado"), OperadoresFiltros.Igual, new TValue(0));
					if (!_Query.Execute())
					{
						Metodos.Save_Msg(this, _Query.MSG_Error, "Eliminar");
						MsgError = _Query.MSG_Error;
						blnError = false;
					}
					return blnError;

			}
			catch (Exception ex)
			{
				Metodos.Save_Msg(this, ex.Message, "Eliminar");
					MsgError = ex.Message;
					return false;
			}
		}


		/// <summary>
		/// Deletes every row not yet marked with Corte_Realizado for one employee's income and
		/// type, across all areas, departments, sections and offices of the company. This is the
		/// same filter ListarIngTempDistEmp reads with.
		/// </summary>
		public bool EliminarPorEmpleado()
		{
			try
			{
					bool blnError = true;
					TDelete _Query = new TDelete(_Transaccion.Conexion);
					_Query.Table = "PL_IngresosTempoDist";
					_Query.Where(new TField("Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));
					_Query.Where(new TField("Empleado"), OperadoresFiltros.Igual, new TValue(Cols.Empleado));
					_Query.Where(new TField("Ingreso"), OperadoresFiltros.Igual, new TValue(Cols.Ingreso));
					_Query.Where(new TField("Tipo"), OperadoresFiltros.Igual, new TValue(Cols.Tipo));
					_Query.Where(new TField("Corte_Realizado"), OperadoresFiltros.Igual, new TValue(0));
					if (!_Query.Execute())
					{
						Metodos.Save_Msg(this, _Query.MSG_Error, "Eliminar");
						MsgError = _Query.MSG_Error;
						blnError = false;
					}
					return blnError;

			}
			catch (Exception ex)
			{
				Metodos.Save_Msg(this, ex.Message, "Eliminar");
					MsgError = ex.Message;
					return false;
			}
		}



		/// <summary>
		/// Loads the row matching all eight key fields of Cols into Cols. Returns false when
		/// nothing matches or the query fails.
		/// </summary>
		public bool ListKey()
		{
			try
			{
					TRegIngresosTempoDist _TRow = new TRegIngresosTempoDist();
					TQuery _Query = new TQuery(_Transaccion.Conexion);
					_Query.Selected(new TField("A", "Empresa"));
					_Query.Selected(new TField("A", "Area"));
					_Query.Selected(new TField("A", "Depto"));
					_Query.Selected(new TField("A", "Seccion"));
					_Query.Selected(new TField("A", "oficina"));
					_Query.Selected(new TField("A", "Empleado"));
					_Query.Selected(new TField("A", "Ingreso"));
					_Query.Selected(new TField("A", "Tipo"));
					_Query.Selected(new TField("A", "IndPorcMonto"));
					_Query.Selected(new TField("A", "Porcentaje"));
					_Query.Selected(new TField("A", "Cantidad"));
					_Query.Selected(new TField("A", "Monto"));
					_Query.Selected(new TField("A", "Corte_Realizado"));
					_Query.Selected(new TField("A", "Usuario_Modifica"));
					_Query.Selected(new TField("A", "Usuario_Fecha_Actualiza"));
					// These empty placeholder columns give the result the same AreaNom, DeptoNom,
					// SeccionNom and OficinaNom columns as the joined query. Record_Col reads them
					// by name, and DataRow.Field throws when a column is missing.
					_Query.Selected(new TValue("", "AreaNom"));
					_Query.Selected(new TValue("", "DeptoNom"));
					_Query.Selected(new TValue("", "SeccionNom"));
					_Query.Selected(new TValue("", "OficinaNom"));
					_Query.From(new TFrom("PL_IngresosTempoDist", "A", true));

					_Query.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));
					_Query.Where(new TField("A", "Area"), OperadoresFiltros.Igual, new TValue(Cols.Area));
					_Query.Where(new TField("A", "Depto"), OperadoresFiltros.Igual, new TValue(Cols.Depto));
					_Query.Where(new TField("A", "Seccion"), OperadoresFiltros.Igual, new TValue(Cols.Seccion));
					_Query.Where(new TField("A", "oficina"), OperadoresFiltros.Igual, new TValue(Cols.oficina));
					_Query.Where(new TField("A", "Empleado"), OperadoresFiltros.Igual, new TValue(Cols.Empleado));
					_Query.Where(new TField("A", "Ingreso"), OperadoresFiltros.Igual, new TValue(Cols.Ingreso));
					_Query.Where(new TField("A", "Tipo"), OperadoresFiltros.Igual, new TValue(Cols.Tipo));
					if (_Query.Open())
					{
						// Record_Load converts only the first row, even if more rows match.
						if (_Query.RowCount > 0)
						{
							// Record_Load and Record_Load_List read _Data.Tables[0], so this
							// relies on Clear leaving no earlier table ahead of the one added
							// here.
							_Eof = false;
							this.Clear();
							this._Data.Tables.Add(_Query.Data);
							Record_Load();
							return true;
						}
						Metodos.Save_Msg(this, "No se encontró el registro", "ListKey");
						MsgError = _Query.MSG_Error;
						return false;

					}
					else
					{
						Metodos.Save_Msg(this, _Query.MSG_Error, "ListKey");
						MsgError = _Query.MSG_Error;
						return false;
					}

			}
			catch (Exception ex)
			{

				Metodos.Save_Msg(this, ex.Message, "ListKey");
					MsgError = ex.Message;
					return false;
			}
		}


		/// <summary>
		/// Inserts a row with every key and value column taken from Cols and the stamp from
		/// TGetDate; the name columns AreaNom through OficinaNom are not written.
		/// </summary>
		public bool Guardar()
		{
			try
			{
					bool blnError = true;
					TInsert _Query = new TInsert(_Transaccion.Conexion);
					_Query.Table = "PL_IngresosTempoDist";
					_Query.Into("Empresa", new TValue(Cols.Empresa));
					_Query.Into("Area", new TValue(Cols.Area));
					_Query.Into("Depto", new TValue(Cols.Depto));
					_Query.Into("Seccion", new TValue(Cols.Seccion));
					_Query.Into("oficina", new TValue(Cols.oficina));
					_Query.Into("Empleado", new TValue(Cols.Empleado));
					_Query.Into("Ingreso", new TValue(Cols.Ingreso));
					_Query.Into("Tipo", new TValue(Cols.Tipo));
					_Query.Into("IndPorcMonto", new TValue(Cols.IndPorcMonto));
					_Query.Into("Porcentaje", new TValue(Cols.Porcentaje));
					_Query.Into("Cantidad", new TValue(Cols.Cantidad));
					_Query.Into("Monto", new TValue(Cols.Monto));
					_Query.Into("Corte_Realizado", new TValue(Cols.Corte_Realizado));
					_Query.Into("Usuario_Modifica", new TValue(Cols.Usuario_Modifica));
					_Query.Into("Usuario_Fecha_Actualiza", new TGetDate());
					if (!_Query.Execute())
					{
						Metodos.Save_Msg(this, _Query.MSG_Error, "Guardar");
						MsgError = _Query.MSG_Error;
						blnError = false;
					}
					return blnError;

			}
			catch (Exception ex)
			{
				Metodos.Save_Msg(this, ex.Message, "Guardar");
					MsgError = ex.Message;
					return false;
			}
		}

		/// <summary>
		/// Lists rows filtered by whichever parts of pParam are set. Numeric fields count only when
		/// greater than 0, and Tipo counts only when it is neither null nor empty, so zeros with an
		/// empty Tipo list the whole table.
		/// </summary>
		public bool Listar(WELVAVEX.AccesoTablas.ParamFilter pParam)
		{
			try
			{
					List<TRegIngresosTempoDist> _List = new List<TRegIngresosTempoDist>();
					TQuery _Query = new TQuery(_Transaccion.Conexion);
					_Query.Selected(new TField("A", "Empresa"));
					_Query.Selected(new TField("A", "Area"));
					_Query.Selected(new TField("A", "Depto"));
					_Query.Selected(new TField("A", "Seccion"));
					_Query.Selected(new TField("A", "oficina"));
					_Query.Selected(new TField("A", "Empleado"));
					_Query.Selected(new TField("A", "Ingreso"));
					_Query.Selected(new TField("A", "Tipo"));
					_Query.Selected(new TField("A", "IndPorcMonto"));
					_Query.Selected(new TField("A", "Porcentaje"));
					_Query.Selected(new TField("A", "Cantidad"));
					_Query.Selected(new TField("A", "Monto"));
					_Query.Selected(new TField("A", "Corte_Realizado"));
					_Query.Selected(new TField("A", "Usuario_Modifica"));
					_Query.Selected(new TField("A", "Usuario_Fecha_Actualiza"));
					_Query.Selected(new TValue("", "AreaNom"));
					_Query.Selected(new TValue("", "DeptoNom"));
					_Query.Selected(new TValue("", "SeccionNom"));
					_Query.Selected(new TValue("", "OficinaNom"));
					_Query.From(new TFrom("PL_IngresosTempoDist", "A", true));


					// For example, Empresa 3 with Area 0 and Empleado 12 adds conditions on
					// company and employee only.
					if (pParam.Empresa > 0)
					{
						_Query.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(pParam.Empresa));
					}
					if (pParam.Area > 0)
					{
						_Query.Where(new TField("A", "Area"), OperadoresFiltros.Igual, new TValue(pParam.Area));
					}
					if (pParam.Depto > 0)
					{
						_Query.Where(new TField("A", "Depto"), OperadoresFiltros.Igual, new TValue(pParam.Depto));
					}
					if (pParam.Seccion > 0)
					{
						_Query.Where(new TField("A", "Seccion"), OperadoresFiltros.Igual, new TValue(pParam.Seccion));
					}
					if (pParam.Oficina > 0)
					{
						_Query.Where(new TField("A", "oficina"), OperadoresFiltros.Igual, new TValue(pParam.Oficina));
					}
					if (pParam.Empleado > 0)
					{
						_Query.Where(new TField("A", "Empleado"), OperadoresFiltros.Igual, new TValue(pParam.Empleado));
					}
					if (pParam.Ingreso > 0)
					{
						_Query.Where(new TField("A", "Ingreso"), OperadoresFiltros.Igual, new TValue(pParam.Ingreso));
					}
					if (pParam.Tipo !=null && pParam.Tipo !="")
					{
						_Query.Where(new TField("A", "Tipo"), OperadoresFiltros.Igual, new TValue(pParam.Tipo));
					}

					
					if (_Query.Open())
					{
						// An empty result is a failure with a fixed message but, unlike a query
						// error, is not passed to Save_Msg.
						if (_Query.RowCount > 0)
						{
							_Eof = false;
							this.Clear();
							this._Data.Tables.Add(_Query.Data);
							// Each row is appended to ColsList, and Cols ends up holding the last
							// row.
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
						Metodos.Save_Msg(this, _Query.MSG_Error, "Listar");
						MsgError = _Query.MSG_Error;
						return false;
					}

			}
			catch (Exception ex)
			{
				Metodos.Save_Msg(this, ex.Message, "Listar");
					MsgError = ex.Message;
					return false;
			}
		}

		/// <summary>
		/// Lists every row for one employee's income and type, filtered by Cols.Empresa, Empleado,
		/// Ingreso and Tipo, with the descriptions of its area, department, section and office
		/// joined in.
		/// </summary>
		public bool ListarIngTempDistEmp()
		{
			try
			{
				List<TRegIngresosTempoDist> _List = new List<TRegIngresosTempoDist>();

				

				// Each lookup table is matched on the IT hierarchy columns down to its own level:
				// areas on ID only, departments on company, area and ID, sections adding the
				// department, and offices adding the section.
				TJoin _JArea = new TJoin(TTipoJoin.Right, "PL_Areas", "A");
				_JArea.Where(new TField("A", "ID"), OperadoresFiltros.Igual, new TField("IT", "Area"));
				TJoin _JDept = new TJoin(TTipoJoin.Right, "PL_Departamentos", "D");
				_JDept.Where(new TField("D", "Empresa"), OperadoresFiltros.Igual, new TField("IT", "Empresa"));
				_JDept.Where(new TField("D", "Area"), OperadoresFiltros.Igual, new TField("IT", "Area"));
				_JDept.Where(new TField("D", "ID"), OperadoresFiltros.Igual, new TField("IT", "Depto"));
				TJoin _JSecc = new TJoin(TTipoJoin.Right, "PL_Secciones", "S");
				_JSecc.Where(new TField("S", "Empresa"), OperadoresFiltros.Igual, new TField("IT", "Empresa"));
				_JSecc.Where(new TField("S", "Area"), OperadoresFiltros.Igual, new TField("IT", "Area"));
				_JSecc.Where(new TField("S", "Depto"), OperadoresFiltros.Igual, new TField("IT", "Depto"));
				_JSecc.Where(new TField("S", "ID"), OperadoresFiltros.Igual, new TField("IT", "Seccion"));
				TJoin _JOfic = new TJoin(TTipoJoin.Right, "PL_Oficinas", "O");
				_JOfic.Where(new TField("O", "Empresa"), OperadoresFiltros.Igual, new TField("IT", "Empresa"));
				_JOfic.Where(new TField("O", "Area"), OperadoresFiltros.Igual, new TField("IT", "Area"));
				_JOfic.Where(new TField("O", "Depto"), OperadoresFiltros.Igual, new TField("IT", "Depto"));
				_JOfic.Where(new TField("O", "Seccion"), OperadoresFiltros.Igual, new TField("IT", "Seccion"));
				_JOfic.Where(new TField("O", "ID"), OperadoresFiltros.Igual, new TField("IT", "oficina"));


				TQuery _Query = new TQuery(_Transaccion.Conexion);
				_Query.Selected(new TField("IT", "Empresa"));
				_Query.Selected(new TField("IT", "Area"));
				_Query.Selected(new TField("IT", "Depto"));
				_Query.Selected(new TField("IT", "Seccion"));
				_Query.Selected(new TField("IT", "oficina"));
				_Query.Selected(new TField("IT", "Empleado"));
				_Query.Selected(new TField("IT", "Ingreso"));
				_Query.Selected(new TField("IT", "Tipo"));
				_Query.Selected(new TField("IT", "IndPorcMonto"));
				_Query.Selected(new TField("IT", "Porcentaje"));
				_Query.Selected(new TField("IT", "Cantidad"));
				_Query.Selected(new TField("IT", "Monto"));
				_Query.Selected(new TField("IT", "Corte_Realizado"));
				_Query.Selected(new TField("IT", "Usuario_Modifica"));
				_Query.Selected(new TField("IT", "Usuario_Fecha_Actualiza"));
				// The text after the space names each Descripcion column AreaNom, DeptoNom,
				// SeccionNom or OficinaNom, which are the names Record_Col reads.
				_Query.Selected(new TField("A", "Descripcion AreaNom"));
				_Query.Selected(new TField("D", "Descripcion DeptoNom"));
				_Query.Selected(new TField("S", "Descripcion SeccionNom"));
				_Query.Selected(new TField("O", "Descripcion OficinaNom"));
				
				_Query.From(new TFrom("PL_IngresosTempoDist", "IT", true));
				_Query.From(_JArea);
				_Query.From(_JDept);
				_Query.From(_JSecc);
				_Query.From(_JOfic);

				// Area, department, section and office are not filtered here, unlike in the key
				// lookup, so one row comes back for each stored combination of those four columns.
				_Query.Where(new TField("IT", "Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));
				_Query.Where(new TField("IT", "Empleado"), OperadoresFiltros.Igual, new TValue(Cols.Empleado));
				_Query.Where(new TField("IT", "Ingreso"), OperadoresFiltros.Igual, new TValue(Cols.Ingreso));
				_Query.Where(new TField("IT", "Tipo"), OperadoresFiltros.Igual, new TValue(Cols.Tipo));


				if (_Query.Open())
				{
					if (_Query.RowCount > 0)
					{
						_Eof = false;
						this.Clear();
						this._Data.Tables.Add(_Query.Data);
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
					// Failures are logged under the name Listar, which is shared with the other
					// list method.
					Metodos.Save_Msg(this, _Query.MSG_Error, "Listar");
					MsgError = _Query.MSG_Error;
					return false;
				}

			}
			catch (Exception ex)
			{
				Metodos.Save_Msg(this, ex.Message, "Listar");
				MsgError = ex.Message;
				return false;
			}
		}

		/// <summary>
		/// Converts every row of the first table into ColsList. Because Record_Col assigns Cols,
		/// Cols is left holding the last row.
		/// </summary>
		private void Record_Load_List()
		{
			foreach (DataRow item in _Data.Tables[0].Rows)
			{
				TRegIngresosTempoDist _TRow = new TRegIngresosTempoDist();
				_TRow = Record_Col(item);
				ColsList.Add(_TRow);
			}
		}


		/// <summary>
		/// Replaces Cols with the first row of the first table. The caller must check that a row
		/// exists, since Rows[0] throws on an empty table.
		/// </summary>
		private void Record_Load()
		{
			// Recorrer el primer registro del DataTem
			Cols = new TRegIngresosTempoDist();
			Cols = Record_Col(_Data.Tables[0].Rows[0]);
		}

		/// <summary>
		/// Builds a record from a row by column name and also assigns it to Cols before returning
		/// it. Field&lt;int&gt;, Field&lt;decimal&gt;, Field&lt;bool&gt; and Field&lt;DateTime&gt;
		/// throw on a DBNull cell, so those columns must hold values in every loaded row; string
		/// columns come back as null.
		/// </summary>
		private TRegIngresosTempoDist Record_Col(DataRow pItem)
		{
			Cols = new TRegIngresosTempoDist();
			Cols.Empresa = pItem.Field<int>("Empresa");
			Cols.Area = pItem.Field<int>("Area");
			Cols.Depto = pItem.Field<int>("Depto");
			Cols.Seccion = pItem.Field<int>("Seccion");
			Cols.oficina = pItem.Field<int>("oficina");
			Cols.Empleado = pItem.Field<int>("Empleado");
			Cols.Ingreso = pItem.Field<int>("Ingreso");
			Cols.Tipo = pItem.Field<string>("Tipo");
			Cols.IndPorcMonto = pItem.Field<string>("IndPorcMonto");
			Cols.Porcentaje = pItem.Field<decimal>("Porcentaje");
			Cols.Cantidad = pItem.Field<decimal>("Cantidad");
			Cols.Monto = pItem.Field<decimal>("Monto");
			Cols.Corte_Realizado = pItem.Field<bool>("Corte_Realizado");
			Cols.Usuario_Modifica = pItem.Field<string>("Usuario_Modifica");
			Cols.Usuario_Fecha_Actualiza = pItem.Field<DateTime>("Usuario_Fecha_Actualiza");
			Cols.AreaNom = pItem.Field<string>("AreaNom");
			Cols.DeptoNom = pItem.Field<string>("DeptoNom");
			Cols.SeccionNom = pItem.Field<string>("SeccionNom");
			Cols.OficinaNom = pItem.Field<string>("OficinaNom");
			return Cols;
		}

		/// <summary>
		/// Runs a stored procedure and returns the int in the first column of its first row.
		/// Returns -1 when execution fails or an exception is raised, with the reason in MsgError.
		/// </summary>
		public int Next_Identity()
		{
			// Funcion que devuelva el siguiente consecutivo, para no usar Identity 

			try
			{
				int vNextValue = -1;
				TStoreProcedure _Query = new TStoreProcedure(_Transaccion.Conexion);
				_Query.ResultData = true;
				if (_Query.Execute())
				{
					// The result stays in _Data under the name Consecutivo, next to any tables
					// already there.
					_Query.Data.TableName = "Consecutivo";
					_Data.Tables.Add(_Query.Data);
					// An empty result makes Rows[0] throw, and the catch turns that into -1.
					vNextValue = _Query.Data.Rows[0].Field<int>(0);
				}
				else
				{
					MsgError = _Query.MSG_Error;
					vNextValue = -1;
				}
				return vNextValue;
			}
			catch (Exception ex)
			{
				Metodos.Save_Msg(this, ex.Message, "Next_Identity");
				MsgError = ex.Message;
				return -1;
			}


		}



		#endregion
	}
}

/*
 * Reads and writes rows of the Seg_Menu_Opciones_x_Usuario table, which links a module, menu and
 * option to a user, through query-builder objects bound to the inherited _Transaccion connection.
 * The single-row methods Modify, Remove, ListKey and Insert take their key from Cols, while List,
 * Lista and the toggle method take parameters. Queries that find rows put their result table into
 * the inherited _Data set and map it through Record_Col into Cols or ColsList. Most methods report
 * a failure by returning false, -1 or an empty result, putting the message in MsgError and logging
 * it through Metodos.Save_Msg. Only the toggle method opens and commits a transaction of its own.
 */
using System;
using System.Collections.Generic;
using System.Data;
using WELVAVEX.AccesoTablas;
using WELVAVEX.AccesoDatos;
using WELVAVEX.Mensajes;

namespace WELVAVEX.Seguridad
{
	public class TSegMenuOpcionesxUsuario : TManagerTable
	{
		/// <summary>
		/// Holds the key used by Modify, Remove, ListKey and Insert. Record_Col overwrites it for
		/// every row it maps, so after a list load it holds the last row read.
		/// </summary>
		public TRegSegMenuOpcionesxUsuario Cols { get; set; }
		/// <summary>
		/// Holds the rows from the latest List or Lista call that found rows. Calls that find no
		/// rows leave it as it was.
		/// </summary>
		public List<TRegSegMenuOpcionesxUsuario> ColsList { get; set; }

        /// <summary>
        /// Starts with an empty record and an empty list, so callers can set the key fields of Cols
        /// before calling the single-row methods.
        /// </summary>
        public TSegMenuOpcionesxUsuario(Acceso_Generico pConexion) : base(pConexion)
        {
			Cols = new TRegSegMenuOpcionesxUsuario();
			ColsList = new List<TRegSegMenuOpcionesxUsuario>();
			MsgError = "";
        }

		/// <summary>
		/// Changes only Opcion_Fec_Actualizacion, setting it from TGetDate, on the row matching all
		/// four key fields in Cols. No other column of Cols is written. Returns false with MsgError
		/// set when the update fails or throws.
		/// </summary>
		public bool Modify()
		{
			try
			{
				bool Rt = true;

				TUpdate Qy = new TUpdate(_Transaccion.Conexion);
				Qy.Table = "Seg_Menu_Opciones_x_Usuario";
				Qy.SetValue("Opcion_Fec_Actualizacion", new TGetDate());

				// A key field left at its default still filters on that value, so all four must be
				// set to reach the intended row.
				Qy.Where(new TField("Modulo_Id"), OperadoresFiltros.Igual, new TValue(Cols.Modulo_Id));
				Qy.Where(new TField("Menu_Id"), OperadoresFiltros.Igual, new TValue(Cols.Menu_Id));
				Qy.Where(new TField("Opcion_Id"), OperadoresFiltros.Igual, new TValue(Cols.Opcion_Id));
				Qy.Where(new TField("Usuario_Id"), OperadoresFiltros.Igual, new TValue(Cols.Usuario_Id));

				if (!Qy.Execute())
				{
					Metodos.Save_Msg(this, Qy.MSG_Error, "Modificar");
					MsgError = Qy.MSG_Error;
					Rt = false;
				}

				return Rt;
			}
			catch (Exception ex)
			{
				Metodos.Save_Msg(this, ex.Message, "Modificar");
				MsgError = ex.Message;
				return false;
			}
		}

		/// <summary>
		/// Deletes the rows matching the four key fields of Cols, using the same filter as Modify.
		/// </summary>
		public bool Remove()
		{
			try
			{
				bool Rt = true;

				var Qy = new TDelete(_Transaccion.Conexion);
				Qy.Table = "Seg_Menu_Opciones_x_Usuario";

				Qy.Where(new TField("Modulo_Id"), OperadoresFiltros.Igual, new TValue(Cols.Modulo_Id));
				Qy.Where(new TField("Menu_Id"), OperadoresFiltros.Igual, new TValue(Cols.Menu_Id));
				Qy.Where(new TField("Opcion_Id"), OperadoresFiltros.Igual, new TValue(Cols.Opcion_Id));
				Qy.Where(new TField("Usuario_Id"), OperadoresFiltros.Igual, new TValue(Cols.Usuario_Id));

				if (!Qy.Execute())
				{
					Metodos.Save_Msg(this, Qy.MSG_Error, "Remove");
					MsgError = Qy.MSG_Error;
					Rt = false;
				}

				return Rt;
			}
			catch (Exception ex)
			{
                Metodos.Save_Msg(this, ex.Message, "Remove");
				MsgError = ex.Message;
				return false;
			}
		}

        /// <summary>
        /// Fetches the row for the four keys in Cols. When found, Record_Load replaces Cols with
        /// that row; when nothing is found, Cols is left as it was.
        /// </summary>
        public bool ListKey()
        {
	        try
	        {
                TQuery Qy = new TQuery(_Transaccion.Conexion);

				Qy.Selected(new TField("A", "Modulo_Id"));
				Qy.Selected(new TField("A", "Menu_Id"));
				Qy.Selected(new TField("A", "Opcion_Id"));
				Qy.Selected(new TField("A", "Usuario_Id"));
				Qy.Selected(new TField("A", "Opcion_Fec_Actualizacion"));
				Qy.Selected(new TField("A", "Consecutivo"));
				// A literal value is selected under the name Opcion_Nombre because Record_Col
				// reads that column, and this query does not join the option names.
				Qy.Selected(new TValue("", "Opcion_Nombre"));

				Qy.From(new TFrom("Seg_Menu_Opciones_x_Usuario", "A"));
                Qy.Where(new TField("A","Modulo_Id"), OperadoresFiltros.Igual, new TValue(Cols.Modulo_Id));
                Qy.Where(new TField("A","Menu_Id"), OperadoresFiltros.Igual, new TValue(Cols.Menu_Id));
                Qy.Where(new TField("A","Opcion_Id"), OperadoresFiltros.Igual, new TValue(Cols.Opcion_Id));
                Qy.Where(new TField("A","Usuario_Id"), OperadoresFiltros.Igual, new TValue(Cols.Usuario_Id));

                if (Qy.Open())
	            {
		            if (Qy.RowCount > 0)
		            {
			            _Eof = false;
			            Clear();
			            // Record_Load reads table 0 of _Data, so the result table is added right
			            // after Clear().
			            _Data.Tables.Add(Qy.Data);
			            Record_Load();
			            return true;
		            }
		            // The log gets the not-found text, while MsgError takes the query's own error
		            // text.
		            Metodos.Save_Msg(this, "No se encontró el registro", "ListKey");
		            MsgError = Qy.MSG_Error;
		            return false;
	            }
                Metodos.Save_Msg(this, Qy.MSG_Error, "ListKey");
                MsgError = Qy.MSG_Error;
                return false;
	        }
	        catch (Exception ex)
	        {
                Metodos.Save_Msg(this, ex.Message, "ListKey");
		        MsgError = ex.Message;
		        return false;
	        }
        }

		/// <summary>
		/// Adds a row with the four keys from Cols and the TGetDate stamp. Consecutivo and
		/// Opcion_Nombre are not written.
		/// </summary>
		public bool Insert()
		{
			try
			{
                bool Rt = true;

                TInsert Qy = new TInsert(_Transaccion.Conexion);
				Qy.Table = "Seg_Menu_Opciones_x_Usuario";
				Qy.Into("Modulo_Id", new TValue(Cols.Modulo_Id));
				Qy.Into("Menu_Id", new TValue(Cols.Menu_Id));
				Qy.Into("Opcion_Id", new TValue(Cols.Opcion_Id));
				Qy.Into("Usuario_Id", new TValue(Cols.Usuario_Id));
				Qy.Into("Opcion_Fec_Actualizacion", new TGetDate());

				if (!Qy.Execute())
				{
					Metodos.Save_Msg(this, Qy.MSG_Error, "Guardar");
					MsgError = Qy.MSG_Error;
					Rt = false;
				}

				return Rt;
			}
			catch (Exception ex)
			{
                Metodos.Save_Msg(this, ex.Message, "Insert");
				MsgError = ex.Message;
				return false;
			}
		}

		/// <summary>
		/// Each of Modulo, Menu, Opcion_id and Usuario adds an equality filter only when it is
		/// above zero. For example, Modulo = 2 and Usuario = 15 with the rest at 0 lists user 15's
		/// rows in module 2 across all menus and options. All four at zero lists the whole table.
		/// Found rows go to ColsList.
		/// </summary>
		public bool List(ParamFilter pParam)
		{
			try
			{
				TQuery Qy = new TQuery(_Transaccion.Conexion);
				Qy.Selected(new TField("A", "Modulo_Id"));
				Qy.Selected(new TField("A", "Menu_Id"));
				Qy.Selected(new TField("A", "Opcion_Id"));
				Qy.Selected(new TField("A", "Usuario_Id"));
				Qy.Selected(new TField("A", "Opcion_Fec_Actualizacion"));
				Qy.Selected(new TField("A", "Consecutivo"));
				Qy.Selected(new TValue("", "Opcion_Nombre"));

				Qy.From(new TFrom("Seg_Menu_Opciones_x_Usuario", "A"));
				if (pParam.Modulo > 0)
				{
				    Qy.Where(new TField("A","Modulo_Id"),OperadoresFiltros.Igual,new TValue(pParam.Modulo));
				}

				if (pParam.Menu > 0)
				{
				    Qy.Where(new TField("A","Menu_Id"),OperadoresFiltros.Igual,new TValue(pParam.Menu));
				}

				if (pParam.Opcion_id > 0)
				{
				    Qy.Where(new TField("A","Opcion_Id"),OperadoresFiltros.Igual,new TValue(pParam.Opcion_id));
				}

				if (pParam.Usuario > 0)
				{
				    Qy.Where(new TField("A","Usuario_Id"),OperadoresFiltros.Igual,new TValue(pParam.Usuario));
				}
				
				if (Qy.Open())
				{
					if (Qy.RowCount > 0)
					{
						_Eof = false;
						Clear();
						_Data.Tables.Add(Qy.Data);
						Record_Load_List();
						return true;
					}
					// An empty result sets MsgError but, unlike a failed query, is not logged.
					MsgError = "No hay datos por mostrar";
					return false;
				}
                Metodos.Save_Msg(this, Qy.MSG_Error, "List");
                MsgError = Qy.MSG_Error;
				return false;
			}
			catch (Exception Exc)
			{
                Metodos.Save_Msg(this, Exc.Message, "List");
				MsgError = Exc.Message;
				return false;
			}
		}

		/// <summary>
		/// Flips one option for a user inside its own transaction: pWasChecked false inserts the
		/// link row, and true deletes it. Any failure throws inside the try, so the catch rolls
		/// back and logs with the exception's Source. MsgError is not changed here.
		/// </summary>
		public bool Actualizar_Menu_Opciones_x_Usuario(int pModuloId, int pMenuID, int pOpcionID, int pUsuarioID, bool pWasChecked)
		{
			try
			{
				_Transaccion.BeginTransaction();
				if (!pWasChecked)
				{
					var Qi = new TInsert(_Transaccion.Conexion);
					Qi.Table = "Seg_Menu_Opciones_x_Usuario";
					
					Qi.Into("Modulo_Id", new TValue(pModuloId));
					Qi.Into("Menu_Id", new TValue(pMenuID));
					Qi.Into("Opcion_Id", new TValue(pOpcionID));
					Qi.Into("Usuario_Id", new TValue(pUsuarioID));

					Qi.Into("Opcion_Fec_Actualizacion", new TGetDate());

					if (!Qi.Execute())
					{
						Qi.Clear();
						// Throwing sends control to the catch, which rolls back the transaction
						// opened above.
						throw new Exception(MsgError);
					}
					Qi.Clear();
				}
				else
				{
					var Qd = new TDelete(_Transaccion.Conexion);
					Qd.Table = "Seg_Menu_Opciones_x_Usuario";

					Qd.Where(new TField("Modulo_Id"), OperadoresFiltros.Igual, new TValue(pModuloId));
					Qd.Where(new TField("Menu_Id"), OperadoresFiltros.Igual, new TValue(pMenuID));
					Qd.Where(new TField("Opcion_Id"), OperadoresFiltros.Igual, new TValue(pOpcionID));
					Qd.Where(new TField("Usuario_Id"), OperadoresFiltros.Igual, new TValue(pUsuarioID));

					if (!Qd.Execute())
					{
						Qd.Clear();
						throw new Exception(MsgError);
					}
					Qd.Clear();
				}
				// Commit is reached only after the insert or delete succeeded.
				_Transaccion.Commit();
				return true;
			}
			catch (Exception Exc)
			{
				_Transaccion.RollBack(); 
				Metodos.Save_Msg(this, Exc.Message, Exc.Source);
				return false;
			}
		}

		public bool Actualizar_Menu_Usuario(System.Data.DataTable dt)

		{

			return false;

		}

		/// <summary>
		/// Returns the options of menu pMenuId that user pUsuarioID has. It inner-joins
		/// Seg_Menu_Opciones to this table on module, menu and option, with the user fixed in the
		/// join, so options without a link row for that user are dropped. The result is never null:
		/// it is an empty list when there are no rows, a failure or an exception.
		/// </summary>
		public List<TRegSegMenuOpcionesxUsuario> Lista(int pUsuarioID, int pMenuId)
		{
			// This local list shadows the Cols property. It is what the method returns when no
			// rows are loaded.
			var Cols = new List<TRegSegMenuOpcionesxUsuario>();
			try
			{
				var J1 = new TJoin(TTipoJoin.Inner, "Seg_Menu_Opciones_x_Usuario", "OU");
				J1.Where(new TField("OU", "Modulo_Id"), OperadoresFiltros.Igual, new TField("MO", "Modulo_Id"));
				J1.Where(new TField("OU", "Menu_Id"), OperadoresFiltros.Igual, new TField("MO", "Menu_Id"));
				J1.Where(new TField("OU", "Opcion_Id"), OperadoresFiltros.Igual, new TField("MO", "Opcion_Id"));
				J1.Where(new TField("OU", "Usuario_Id"), OperadoresFiltros.Igual, new TValue(pUsuarioID));


				var Qy = new TQuery(_Transaccion.Conexion);
				Qy.Selected(new TField("MO", "Modulo_Id"));
				Qy.Selected(new TField("MO", "Menu_Id"));
				Qy.Selected(new TField("MO", "Opcion_Id"));
				// Here Opcion_Nombre comes from Seg_Menu_Opciones, unlike the literal selected in
				// List and ListKey.
				Qy.Selected(new TField("MO", "Opcion_Nombre"));
				Qy.Selected(new TField("OU", "Usuario_Id"));
				Qy.Selected(new TField("OU", "Opcion_Fec_Actualizacion"));
				Qy.Selected(new TField("OU", "Consecutivo"));

				Qy.From(new TFrom("Seg_Menu_Opciones", "MO"));
				Qy.From(J1);

				Qy.Where(new TField("MO", "Menu_Id"), OperadoresFiltros.Igual, new TValue(pMenuId));

				if (Qy.Open())
				{
					if (Qy.RowCount > 0)
					{
						_Eof = false;
						Clear();
						_Data.Tables.Add(Qy.Data);
						Record_Load_List();
						// Returns the list object currently held by ColsList. A later load gives
						// ColsList a new list but does not change the one already returned.
						Cols = ColsList;
					}
					else
					{
						MsgError = "No hay datos por mostrar";
					}
				}
				else
				{
                    Metodos.Save_Msg(this, Qy.MSG_Error, "List");
                    MsgError = Qy.MSG_Error;
				}
				return Cols;
			}
			catch (Exception Exc)
			{
				Metodos.Save_Msg(this, Exc.Message, Exc.Source);
				return Cols;
			}
		}

		/// <summary>
		/// Returns a DataTable of options in module pModulo_Id whose option and menu names match
		/// the given texts through the Parecido operator, with the menu name taken from Seg_Menu.
		/// It returns the query's table when it has rows, otherwise the empty table created first.
		/// Nothing is loaded into _Data, Cols or ColsList.
		/// </summary>
		public System.Data.DataTable ListKey_PickingWeb(string pMenu_Nombre, string pOpcion_Nombre, int pModulo_Id, int pUsuario_Id)
		{
			var Rt = new System.Data.DataTable();
			try
			{
				var J1 = new TJoin(TTipoJoin.Left, "Seg_Menu_Opciones_x_Usuario", "OU");
				J1.Where(new TField("OU", "Modulo_Id"), OperadoresFiltros.Igual, new TField("MO", "Modulo_Id"));
				J1.Where(new TField("OU", "Menu_Id"), OperadoresFiltros.Igual, new TField("MO", "Menu_Id"));
				J1.Where(new TField("OU", "Opcion_Id"), OperadoresFiltros.Igual, new TField("MO", "Opcion_Id"));
				J1.Where(new TField("OU", "Usuario_Id"), OperadoresFiltros.Igual, new TValue(pUsuario_Id));

				var J2 = new TJoin(TTipoJoin.Left, "Seg_Menu", "M");
				J2.Where(new TField("M", "Modulo_Id"), OperadoresFiltros.Igual, new TField("MO", "Modulo_Id"));
				J2.Where(new TField("M", "Menu_Id"), OperadoresFiltros.Igual, new TField("MO", "Menu_Id"));

		        var Qy = new TQuery(_Transaccion.Conexion);
				Qy.Selected(new TField("MO","Modulo_Id"));
				Qy.Selected(new TField("MO", "Menu_Id"));
				Qy.Selected(new TField("MO", "Opcion_Id"));
				Qy.Selected(new TField("M", "Menu_Nombre"));
				Qy.Selected(new TField("MO", "Opcion_Nombre"));
				Qy.Selected(new TField("OU", "Usuario_Id"));
				Qy.Selected(new TField("MO", "Opcion_Validar"));

				Qy.From(new TFrom("Seg_Menu_Opciones", "MO"));
				Qy.From(J1);
				Qy.From(J2);

		        Qy.Where(new TField("MO", "Modulo_Id"), OperadoresFiltros.Igual, new TValue(pModulo_Id));
                Qy.Where(new TField("MO", "Opcion_Nombre"), OperadoresFiltros.Parecido, new TConjunto(pOpcion_Nombre));
                Qy.Where(new TField("M", "Menu_Nombre"), OperadoresFiltros.Parecido, new TConjunto(pMenu_Nombre));
                // Although OU is left-joined, this condition keeps only rows where the user's link
                // row exists, because unmatched rows carry a null usuario_id that fails the
                // equality.
                Qy.Where(new TField("OU","usuario_id"), OperadoresFiltros.Igual, new TValue(pUsuario_Id));

		        if (Qy.Open())
				{
					if (Qy.Data.Rows.Count > 0)
					{
						Rt = Qy.Data;
					}
				}
		        return Rt;
			}
			catch (Exception Exc)
			{
				_Transaccion.RollBack();
				Metodos.Save_Msg(this, Exc.Message, Exc.Source);
				return Rt;
			}
		}

		/// <summary>
		/// Maps every row of _Data table 0 into ColsList. Because Record_Col assigns the Cols
		/// property, Cols ends up holding the last row mapped.
		/// </summary>
		void Record_Load_List()
		{
			// ColsList is replaced with a new list before the rows are appended, so each list
			// call holds only its own rows.
			ColsList = new List<TRegSegMenuOpcionesxUsuario>();
			foreach (System.Data.DataRow Itm in _Data.Tables[0].Rows)
			{
				TRegSegMenuOpcionesxUsuario ObjCol = new TRegSegMenuOpcionesxUsuario();
				ObjCol = Record_Col(Itm);
				ColsList.Add(ObjCol);
			}
		}

		/// <summary>
		/// Maps only the first row of table 0 into Cols. Its caller checks RowCount first, since an
		/// empty table would make Rows[0] throw.
		/// </summary>
		void Record_Load()
		{
			Cols = new TRegSegMenuOpcionesxUsuario();
			Cols = Record_Col(_Data.Tables[0].Rows[0]);
		}

        /// <summary>
        /// Builds one record from a row, writing it into the Cols property and returning that same
        /// object. Field&lt;T&gt; needs the column's exact type: the ids must be Int16 and
        /// Consecutivo Int32. A null in any of these or in the date makes Field throw, and the
        /// calling method's catch turns that into a failed result.
        /// </summary>
        TRegSegMenuOpcionesxUsuario Record_Col(System.Data.DataRow pItem)
		{
            Cols = new TRegSegMenuOpcionesxUsuario();
            Cols.Modulo_Id = pItem.Field<Int16>("Modulo_Id");
            Cols.Menu_Id = pItem.Field<Int16>("Menu_Id");
            Cols.Opcion_Id = pItem.Field<Int16>("Opcion_Id");
            // Usuario_Id is read as Int16 and then widened to int, so the column itself must hold
            // an Int16.
            Cols.Usuario_Id = Convert.ToInt32(pItem.Field<Int16>("Usuario_Id"));
            Cols.Opcion_Fec_Actualizacion = pItem.Field<DateTime>("Opcion_Fec_Actualizacion");
            Cols.Consecutivo = pItem.Field<int>("Consecutivo");
            // Field<String> returns null for a database null, so a missing name does not throw.
            Cols.Opcion_Nombre = pItem.Field<String>("Opcion_Nombre");
            return Cols;
        }

        /// <summary>
        /// Runs the PL_Consecutivo stored procedure and returns the int in the first column of its
        /// first row. It returns -1 when the call fails, when it returns no rows (Rows[0] throws
        /// and is caught), or on any other exception.
        /// </summary>
        public int Next_Identity()
        {
            try
            {
                int RtId = -1;
                var Qy = new TStoreProcedure(_Transaccion.Conexion);
                Qy.ResultData = true;
                Qy.SpName = "PL_Consecutivo";
                if (Qy.Execute())
                {
                    Qy.Data.TableName = "Consecutivo";
                    // DataTableCollection.Add throws on a duplicate table name, so an earlier
                    // Consecutivo result is removed first. This lets the method be called
                    // repeatedly.
                    if (_Data.Tables.Contains("Consecutivo"))
                        _Data.Tables.Remove("Consecutivo");
                    _Data.Tables.Add(Qy.Data);
                    RtId = Qy.Data.Rows[0].Field<int>(0);
                }
                else
                {
                    MsgError = Qy.MSG_Error;
                    RtId = -1;
                }
                return RtId;
            }
            catch (Exception ex)
            {
                Metodos.Save_Msg(this, ex.Message, "Next_Identity");
                MsgError = ex.Message;
                return -1;
            }
        }
	}
}

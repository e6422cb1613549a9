/*
 * Reads and writes rows of PL_CargaIngDed_Excel_detalle through the access layer's query builders,
 * all on the connection of the inherited _Transaccion. The record in Cols works in both
 * directions: Guardar, Modificar, Eliminar and ListKey take column values or the key (Empresa, ID,
 * Cedula) from it, and ListKey and Listar write query results back into it. Listar also appends
 * one record per returned row to ColsList. Each data method catches exceptions, logs them through
 * Metodos.Save_Msg, stores the text in MsgError and reports failure as false or -1 instead of
 * throwing.
 */
using WELVAVEX.AccesoTablas;
using WELVAVEX.Mensajes;
using System;
using System.Collections.Generic;
using System.Data;


namespace WELVAVEX.Planillas
{
	public class TCargaIngDedExceldetalle : TManagerTable
	{
		/// <summary>
		/// Current record. Writes and lookups read their values and key from it, and result mapping
		/// replaces it, so callers must set it before calling and re-read it afterwards.
		/// </summary>
		public TRegCargaIngDedExceldetalle Cols { get; set; }
		/// <summary>
		/// Filled by Listar through Record_Load_List. The code here only ever appends to it and
		/// never resets it.
		/// </summary>
		public List<TRegCargaIngDedExceldetalle> ColsList { get; set; }

		/// <summary>
		/// Starts with an empty record, an empty list and a blank MsgError, so callers can read all
		/// three before any query runs. The connection is handed to the base class.
		/// </summary>
		public TCargaIngDedExceldetalle(Acceso_Generico pConexion)
		: base(pConexion)
		{
			this.Cols = new TRegCargaIngDedExceldetalle();
			this.ColsList = new List<TRegCargaIngDedExceldetalle>();
			this.MsgError = "";
		}


		/// <summary>
		/// Updates the non-key columns of the rows that match Empresa, ID and Cedula in Cols. The
		/// key columns appear only in the filter, so changing a key value takes Eliminar followed
		/// by Guardar.
		/// </summary>
		public bool Modificar()
		{
			try
			{
				bool resultado = true;
				TUpdate _query = new TUpdate(this._Transaccion.Conexion);
				_query.Table = "PL_CargaIngDed_Excel_detalle";
				_query.SetValue("Nombre", new TValue(this.Cols.Nombre));
				_query.SetValue("Empleado", new TValue(this.Cols.Empleado));
				_query.SetValue("MontoPorc", new TValue(this.Cols.MontoPorc));
				_query.SetValue("MontoAplica", new TValue(this.Cols.MontoAplica));
				_query.SetValue("Vigencia", new TValue(this.Cols.Vigencia));
				//************************************
				_query.Where(new TField("Empresa"), OperadoresFiltros.Igual, new TValue(this.Cols.Empresa));
				_query.Where(new TField("ID"), OperadoresFiltros.Igual, new TValue(this.Cols.ID));
				_query.Where(new TField("Cedula"), OperadoresFiltros.Igual, new TValue(this.Cols.Cedula));
				// A false result from Execute is logged and copied into MsgError, and the method
				// returns false. An exception takes the catch path and gives the same outcome.
				if (!_query.Execute())
				{// Si la ejecución no es correcta
					Metodos.Save_Msg(this, _query.MSG_Error, "Modificar");
					this.MsgError = _query.MSG_Error;
					resultado = false;
				}
				return resultado;
			}
			catch (Exception ex)
			{
				Metodos.Save_Msg(this, ex.Message, "Modificar");
				this.MsgError = ex.Message;
				return false;
			}
		}

        /// <summary>
        /// Deletes by the full key Empresa, ID and Cedula taken from Cols, so those three must be
        /// set before the call. The other columns of Cols are ignored.
        /// </summary>
        public bool Eliminar()
        {
            try
            {
                bool resultado = true;                
                TDelete _query = new TDelete(this._Transaccion.Conexion);
                _query.Table = "PL_CargaIngDed_Excel_detalle";
                //************************************
                _query.Where(new TField("Empresa"), OperadoresFiltros.Igual, new TValue(this.Cols.Empresa));
                _query.Where(new TField("ID"), OperadoresFiltros.Igual, new TValue(this.Cols.ID));
                _query.Where(new TField("Cedula"), OperadoresFiltros.Igual, new TValue(this.Cols.Cedula));
                if (!_query.Execute())
                {// Si la ejecución no es correcta
                    Metodos.Save_Msg(this, _query.MSG_Error, "Eliminar");
                    this.MsgError = _query.MSG_Error;
					resultado = false;
                }                
                return resultado;
            }
            catch (Exception ex)
            {
                Metodos.Save_Msg(this, ex.Message, "Eliminar");
                this.MsgError = ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Same delete without the Cedula condition, so it removes every detail row that shares
        /// Empresa and ID. For example, Empresa 1 and ID 7 removes the rows of every Cedula under
        /// that pair. Failures are logged under the same "Eliminar" tag that Eliminar uses.
        /// </summary>
        public bool EliminarMasivo()
        {
            try
            {
                bool resultado = true;
                TDelete _query = new TDelete(this._Transaccion.Conexion);
                _query.Table = "PL_CargaIngDed_Excel_detalle";
                //************************************
                _query.Where(new TField("Empresa"), OperadoresFiltros.Igual, new TValue(this.Cols.Empresa));
                _query.Where(new TField("ID"), OperadoresFiltros.Igual, new TValue(this.Cols.ID));             
                if (!_query.Execute())
                {// Si la ejecución no es correcta
                    Metodos.Save_Msg(this, _query.MSG_Error, "Eliminar");
                    this.MsgError = _query.MSG_Error;
                    resultado = false;
                }
                return resultado;
            }
            catch (Exception ex)
            {
                Metodos.Save_Msg(this, ex.Message, "Eliminar");
                this.MsgError = ex.Message;
                return false;
            }
        }


        /// <summary>
        /// Looks up rows by the full key in Cols. On a hit, Record_Load replaces Cols with the
        /// first returned row. On a miss, Cols keeps the key values that were searched.
        /// </summary>
        public bool ListKey()
        {
            try
            {
                TRegCargaIngDedExceldetalle _Col = new TRegCargaIngDedExceldetalle();
                TQuery _query = new TQuery(this._Transaccion.Conexion);
                _query.Selected(new TField("A", "Empresa"));
                _query.Selected(new TField("A", "ID"));
                _query.Selected(new TField("A", "Cedula"));
                _query.Selected(new TField("A", "Nombre"));
                _query.Selected(new TField("A", "Empleado"));
                _query.Selected(new TField("A", "MontoPorc"));
                _query.Selected(new TField("A", "MontoAplica"));
                _query.Selected(new TField("A", "Vigencia"));
                _query.From(new TFrom("PL_CargaIngDed_Excel_detalle", "A", true));
//************************************
				_query.Where(new TField("A","Empresa"), OperadoresFiltros.Igual, new TValue(this.Cols.Empresa));
				_query.Where(new TField("A","ID"), OperadoresFiltros.Igual, new TValue(this.Cols.ID));
				_query.Where(new TField("A","Cedula"), OperadoresFiltros.Igual, new TValue(this.Cols.Cedula));
                if (_query.Open())
                {
                    // No rows is reported as false with a fixed not-found log entry. This is a
                    // different outcome from the query failing to open, which logs the query's own
                    // error.
                    if (_query.RowCount > 0)
                    {
						// Record_Load reads Tables[0], so the result table has to be added after
						// Clear and before Record_Load runs.
						this._Eof = false;
						this.Clear();
                        this._Data.Tables.Add(_query.Data);
						Record_Load();
                        return true;
                    }
                    else
                    {
            			Metodos.Save_Msg(this, "No se encontró el registro", "ListKey");
                        this.MsgError = _query.MSG_Error;
                        return false;
                    }
                }
                else
                {
            		Metodos.Save_Msg(this, _query.MSG_Error, "ListKey");
                    this.MsgError = _query.MSG_Error;
                    return false;
                }

            }
            catch (Exception ex)
            {
                Metodos.Save_Msg(this, ex.Message, "ListKey");
                this.MsgError = ex.Message;
                return false;
            }

        }


        /// <summary>
        /// Inserts all eight columns of Cols, including the whole key, exactly as the caller
        /// supplied them. Unlike the insert in TCategoria, no ID is drawn from Next_Identity here.
        /// </summary>
        public bool Guardar()
        {
            try
            {
                bool resultado = true;
                TInsert _query = new TInsert(this._Transaccion.Conexion);
//************************************
                _query.Table = "PL_CargaIngDed_Excel_detalle";
                _query.Into("Empresa", new TValue(this.Cols.Empresa));
                _query.Into("ID", new TValue(this.Cols.ID));
                _query.Into("Cedula", new TValue(this.Cols.Cedula));
                _query.Into("Nombre", new TValue(this.Cols.Nombre));
                _query.Into("Empleado", new TValue(this.Cols.Empleado));
                _query.Into("MontoPorc", new TValue(this.Cols.MontoPorc));
                _query.Into("MontoAplica", new TValue(this.Cols.MontoAplica));
                _query.Into("Vigencia", new TValue(this.Cols.Vigencia));
                if (!_query.Execute())
                {// Si la ejecución no es correcta
                    Metodos.Save_Msg(this, _query.MSG_Error, "Guardar");
                    this.MsgError = _query.MSG_Error; 
                    resultado = false; 
                }
                return resultado;
            }
            catch (Exception ex)
            {
                Metodos.Save_Msg(this, ex.Message, "Guardar");
                this.MsgError = ex.Message;
                return false;
            }

        }



		/// <summary>
		/// Each pParam field adds an equality condition only when it is set: numbers must be above
		/// zero and strings neither null nor empty. With Empresa 3 and every other field 0 or
		/// empty, only the Empresa condition is added. With nothing set, the whole table is read.
		/// MontoPorc, MontoAplica and Vigencia cannot be filtered.
		/// </summary>
		public bool Listar(ParamFilter pParam)
		{
			try
			{
				List<TRegCargaIngDedExceldetalle> _ColsList = new List<TRegCargaIngDedExceldetalle>();
 				TQuery _query = new TQuery(this._Transaccion.Conexion);
                _query.Selected(new TField("A", "Empresa"));
                _query.Selected(new TField("A", "ID"));
                _query.Selected(new TField("A", "Cedula"));
                _query.Selected(new TField("A", "Nombre"));
                _query.Selected(new TField("A", "Empleado"));
                _query.Selected(new TField("A", "MontoPorc"));
                _query.Selected(new TField("A", "MontoAplica"));
                _query.Selected(new TField("A", "Vigencia"));
                _query.From(new TFrom("PL_CargaIngDed_Excel_detalle", "A", true));
//************************************
                if (pParam.Empresa > 0)
                {
				    _query.Where(new TField("A","Empresa"), OperadoresFiltros.Igual, new TValue(pParam.Empresa));
                }
                if (pParam.Id > 0)
                {
				    _query.Where(new TField("A","ID"), OperadoresFiltros.Igual, new TValue(pParam.Id));
                }
                if (pParam.Cedula != null && pParam.Cedula != "")
                {
				    _query.Where(new TField("A","Cedula"), OperadoresFiltros.Igual, new TValue(pParam.Cedula));
                }
                if (pParam.Nombre != null && pParam.Nombre != "")
                {
				    _query.Where(new TField("A","Nombre"), OperadoresFiltros.Igual, new TValue(pParam.Nombre));
                }
                if (pParam.Empleado > 0)
                {
				    _query.Where(new TField("A","Empleado"), OperadoresFiltros.Igual, new TValue(pParam.Empleado));
                }
                if (_query.Open())
                {
                    if (_query.RowCount > 0)
                    {
						this._Eof = false;
						this.Clear();
                        this._Data.Tables.Add(_query.Data);
						Record_Load_List();
                        return true;
                    }
                    else
                    {
						// An empty result sets MsgError but, unlike the not-found case in ListKey,
						// is not passed to Save_Msg.
						this.MsgError = "No hay datos por mostrar";
                        return false;
                    }
                }
                else
                {
            		Metodos.Save_Msg(this, _query.MSG_Error, "Listar");
                    this.MsgError = _query.MSG_Error;
                    return false;
                }

			}
			catch (Exception ex)
			{
            	Metodos.Save_Msg(this, ex.Message, "Listar");
                this.MsgError = ex.Message;
				return false;
			}
		}

        /// <summary>
        /// Maps every row of the first table in _Data and appends each record to ColsList.
        /// Record_Col writes through this.Cols, so after the loop Cols is the same object as the
        /// last list entry.
        /// </summary>
        private void Record_Load_List()
        {
            foreach (DataRow pItem in this._Data.Tables[0].Rows)
            {
                TRegCargaIngDedExceldetalle _Col = new TRegCargaIngDedExceldetalle();
                _Col = Record_Col(pItem);
                this.ColsList.Add(_Col);
            }
        }
		/// <summary>
		/// Maps only the first row. Both callers check RowCount &gt; 0 first, because Rows[0] on an
		/// empty table throws.
		/// </summary>
		private void Record_Load()
		{
			this.Cols = new TRegCargaIngDedExceldetalle();
			this.Cols = Record_Col(this._Data.Tables[0].Rows[0]);
		}

		/// <summary>
		/// Creates a fresh record for each row and also stores it in this.Cols before returning it,
		/// so every call replaces Cols. Field&lt;int&gt; and Field&lt;decimal&gt; throw
		/// InvalidCastException on a database NULL, while the string columns come back as null.
		/// </summary>
		private TRegCargaIngDedExceldetalle Record_Col(DataRow pItem)
		{
			this.Cols = new TRegCargaIngDedExceldetalle();
			this.Cols.Empresa = pItem.Field<int>("Empresa");
			this.Cols.ID = pItem.Field<int>("ID");
			this.Cols.Cedula = pItem.Field<string>("Cedula");
			this.Cols.Nombre = pItem.Field<string>("Nombre");
			this.Cols.Empleado = pItem.Field<int>("Empleado");
			this.Cols.MontoPorc = pItem.Field<decimal>("MontoPorc");
			this.Cols.MontoAplica = pItem.Field<decimal>("MontoAplica");
			this.Cols.Vigencia = pItem.Field<int>("Vigencia");
			return this.Cols;
		}
        /// <summary>
        /// Runs the stored-procedure query and keeps its result table in _Data under the name
        /// Consecutivo. It returns the first column of the first row as an int, or -1 on failure
        /// with MsgError set. A failed Execute is not logged through Save_Msg; only exceptions are.
        /// </summary>
        public int Next_Identity()
        {
            try
            {
                int resultado = -1;
                TStoreProcedure _query = new TStoreProcedure(this._Transaccion.Conexion);
                _query.ResultData = true;
                if (_query.Execute())
                {
                    _query.Data.TableName = "Consecutivo";
                    this._Data.Tables.Add(_query.Data);
                    resultado = _query.Data.Rows[0].Field<int>(0);
                }
                else
                {
                    this.MsgError = _query.MSG_Error;
                    resultado = -1;
                }
                //***
                return resultado;
            }
            catch (Exception ex)
            {
                Metodos.Save_Msg(this, ex.Message, "Next_Identity");
                this.MsgError = ex.Message;
                return -1;
            }
        }
	}

}

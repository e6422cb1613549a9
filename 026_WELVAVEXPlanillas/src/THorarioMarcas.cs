/*
 * Maintains rows of PLMarca_Horario_Encabezado per company: Guardar inserts one under the next
 * free HorarioID, Modificar and Eliminar act on the row matching HorarioID and Empresa, and
 * ListKey, Listar and ListarUbicacion read rows back. Commands take their values from Cols, and
 * reads map each DataRow through Record_Col into Cols for one row or into ColsList for many.
 * Departamento is stored as a pipe-separated set whose one-digit codes demeConjunto pads to two
 * digits, and ListarUbicacion pads its filter the same way. The data methods report failure by
 * returning false, with the reason in MsgError and sent to Metodos.Save_Msg.
 */
using System;
using System.Data;
using WELVAVEX.AccesoDatos;
using WELVAVEX.AccesoTablas;
using WELVAVEX.Comunicaciones;
using WELVAVEX.Mensajes;
using System.Collections.Generic;

namespace WELVAVEX.Planillas
{
    /// <summary>
    /// Relies on the inherited members _Transaccion, _Data, _Eof, Clear and MsgError, and every
    /// query and command here runs on _Transaccion.Conexion.
    /// </summary>
    public class THorarioMarcas : TManagerTable
    {
        //********************************************************************************************
        #region Propiedades
        public TRegHorarioMarcas Cols { get; set; }
        /// <summary>
        /// ColsList receives one record per row from Listar and ListarUbicacion; it is only
        /// appended to, so rows from earlier calls stay unless the caller clears it. Cols is both
        /// the input of the commands and the output of ListKey.
        /// </summary>
        public List<TRegHorarioMarcas> ColsList { get; set; }

        #endregion
        //********************************************************************************************
        #region Constructores
        public THorarioMarcas(Acceso_Generico pConexion) : base(pConexion)
        {
            // Both start non-null, so callers can fill Cols or read ColsList before any query has
            // run.
            Cols = new TRegHorarioMarcas();
            ColsList = new List<TRegHorarioMarcas>();
            MsgError = "";
        }
        #endregion
        //********************************************************************************************
        #region fMetodos
        #region Método Modificar
        public bool Modificar()
        {
            try
            {
                bool res = true;
                // Only the columns set below change; FechaActualizacion comes from TGetDate rather
                // than from Cols, and FechaCreacion and HorarioID keep their stored values.
                TUpdate Sentencia = new TUpdate(this._Transaccion.Conexion);
                Sentencia.Table = "PLMarca_Horario_Encabezado";
                Sentencia.SetValue("Descripcion", new TValue(Cols.Descripcion));
                Sentencia.SetValue("FechaActualizacion", new TGetDate());
                Sentencia.SetValue("UsuarioModifica", new TValue(Cols.UsuarioModifica));
                Sentencia.SetValue("Activo", new TValue(Cols.Activo));
                Sentencia.SetValue("Area", new TValue(Cols.Areaid));
                // demeConjunto normalizes the set before storing, so "3|15" becomes "03|15|". A
                // null DepartamentoId makes it throw, and the catch turns that into a false
                // return.
                Sentencia.SetValue("Departamento", new TValue(demeConjunto(Cols.DepartamentoId)));
                // The key includes Empresa as well as HorarioID, so Cols.Empresa must be set along
                // with Cols.HorarioID.
                Sentencia.Where(new TField("HorarioID"), OperadoresFiltros.Igual, new TValue(Cols.HorarioID));
                Sentencia.Where(new TField("Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));

                if (!Sentencia.Execute())
                {
                    Metodos.Save_Msg(this, Sentencia.MSG_Error, "Modificar");
                    MsgError = Sentencia.MSG_Error;
                    res = false;
                }
                return res;
            }
            catch (Exception Ex)
            {
                Metodos.Save_Msg(this, Ex.Message, "Modificar");
                MsgError = Ex.Message;
                return false;
            }
        }
        #endregion
        #region Método Eliminar
        public bool Eliminar()
        {
            try
             {
                bool res = true;

                // ExisteAsignacion returns false when its own query fails or throws, so in that
                // case the delete still runs.
                if(ExisteAsignacion()) //SI existe asignación no se permite eliminar
                {
                    // Nothing is deleted on this path and no Save_Msg entry is written; only
                    // MsgError carries the reason.
                    MsgError = "El horario ya ha sido asignado a un empleado.";
                    res = false;
                }
                else
                {
                    TDelete Sentencia = new TDelete(this._Transaccion.Conexion);
                    Sentencia.Table = "PLMarca_Horario_Encabezado";
                    Sentencia.Where(new TField("HorarioID"), OperadoresFiltros.Igual, new TValue(Cols.HorarioID));
                    Sentencia.Where(new TField("Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));

                    if (!Sentencia.Execute())
                    {
                        Metodos.Save_Msg(this, Sentencia.MSG_Error, "Eliminar");
                        MsgError = Sentencia.MSG_Error;
                        res = false;
                    }
                }


                return res;
            }
            catch (Exception Ex)
            {
                Metodos.Save_Msg(this, Ex.Message, "Eliminar");
                MsgError = Ex.Message;
                return false;
            }
        }
        #endregion
        #region Método ListKey
        public bool ListKey()
        {
            try
            {
                TRegHorario _Col = new TRegHorario();
                TQuery Sentencia = new TQuery(this._Transaccion.Conexion);
                Sentencia.Selected(new TField("A", "Empresa"));
                Sentencia.Selected(new TField("A", "HorarioID"));
                Sentencia.Selected(new TField("A", "Descripcion"));
                Sentencia.Selected(new TField("A", "UsuarioModifica"));
                Sentencia.Selected(new TField("A", "FechaActualizacion"));
                Sentencia.Selected(new TField("A", "Activo"));
                Sentencia.Selected(new TField("A", "Area"));
                Sentencia.Selected(new TField("A", "Departamento"));
                Sentencia.From(new TFrom("PLMarca_Horario_Encabezado", "A", true));
                // The filter compares HorarioID with Cols.HorarioID.
                // Record_Load then reads Empresa, Area and other columns, all of which this query
                // selects.
                Sentencia.Where(new TField("A", "HorarioID"), OperadoresFiltros.Igual, new TValue(Cols.HorarioID));
                if (Sentencia.Open())
                {
                    // An Open that succeeds with zero rows is treated as not found, and Cols and
                    // _Data are left as they were.
                    if (Sentencia.RowCount > 0)
                    {
                        _Eof = false;
                        Clear();
                        // Record_Load maps only row 0 into Cols; any further rows stay in _Data
                        // but are not read.
                        _Data.Tables.Add(Sentencia.Data);
                        Record_Load();
                        return true;
                    }
                    else
                    {
                        Metodos.Save_Msg(this, "No se encontró el registro", "ListKey");
                        MsgError = Sentencia.MSG_Error;
                        return false;
                    }
                }
                Metodos.Save_Msg(this, Sentencia.MSG_Error, "ListKey");
                MsgError = Sentencia.MSG_Error;
                return false;
            }
            catch (Exception Ex)
            {
                Metodos.Save_Msg(this, Ex.Message, "ListKey");
                MsgError = Ex.Message;
                return false;
            }
        }
        #endregion

        #region convierteConjunto
        /// <summary>
        /// Splits on '|' and rebuilds the string with a '|' after every item, prefixing '0' to
        /// one-character items: "3|15" gives "03|15|", "" gives "|", and the trailing separator in
        /// "3|" gives "03||". Items of two or more characters are copied unchanged, and a null
        /// pCadena throws.
        /// </summary>
        public string demeConjunto(string pCadena)
        {
            string[] aCod;
            string Cadena;
            aCod = pCadena.Split('|');
            Cadena = "";
            foreach (string Item in aCod)
            {
                if(Item.Length == 1)
                    Cadena = Cadena + '0' + Item + '|';
                else
                    Cadena = Cadena + Item + '|';
            }
            return Cadena;
        }
        #endregion
        #region Método Guardar
        public bool Guardar(out int HorarioID)
        {
            try
            {
                // The id is computed before the duplicate check and the insert, so the out value
                // is set on every path; the catch replaces it with -1.
                HorarioID = Next_Identity();
                // Existe matches on Empresa and Descripcion, so two headers of one company cannot
                // share a description. The throw lands in the catch below, giving false, HorarioID
                // -1 and the message in MsgError.
                if(Existe())
                    throw new Exception("La plantilla ya existe");

                bool res = true;            
                
                TInsert Sentencia = new TInsert(this._Transaccion.Conexion);
                Sentencia.Table = "PLMarca_Horario_Encabezado";
                Sentencia.Into("Empresa", new TValue(Cols.Empresa));
                // The new row uses the generated id, not Cols.HorarioID, and Departamento gets the
                // same demeConjunto normalization as in Modificar.
                Sentencia.Into("HorarioID", new TValue(HorarioID));
                Sentencia.Into("FechaCreacion", new TGetDate());
                Sentencia.Into("FechaActualizacion", new TGetDate());
                Sentencia.Into("UsuarioModifica", new TValue(Cols.UsuarioModifica));
                Sentencia.Into("Activo", new TValue(Cols.Activo));
                Sentencia.Into("Descripcion", new TValue(Cols.Descripcion));
                Sentencia.Into("Area", new TValue(Cols.Areaid));
                Sentencia.Into("Departamento", new TValue(demeConjunto(Cols.DepartamentoId)));


                if (!Sentencia.Execute())
                {
                    Metodos.Save_Msg(this, Sentencia.MSG_Error, "Insertar");
                    MsgError = Sentencia.MSG_Error;
                    res = false;
                }

                return res;
            }
            catch (Exception Ex)
            {
                HorarioID = -1;
                Metodos.Save_Msg(this, Ex.Message, "Insertar");
                MsgError = Ex.Message;
                return false;
            }
        }
        #endregion
        #region Método Listar
        public bool Listar(bool All)
        {
            try
            {
                List<TRegHorario> Planillas = new List<TRegHorario>();
                TQuery Sentencia = new TQuery(this._Transaccion.Conexion);
                Sentencia.Selected(new TField("A", "Empresa"));
                Sentencia.Selected(new TField("A", "HorarioID"));
                Sentencia.Selected(new TField("A", "Descripcion"));
                Sentencia.Selected(new TField("A", "UsuarioModifica"));
                Sentencia.Selected(new TField("A", "FechaActualizacion"));
                Sentencia.Selected(new TField("A", "Activo"));
                Sentencia.Selected(new TField("A", "Area"));
                Sentencia.Selected(new TField("A", "Departamento"));
                Sentencia.From(new TFrom("PLMarca_Horario_Encabezado", "A", true));
                Sentencia.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));

                 // With All false, only rows whose Activo equals 1 are returned; with All true,
                 // the company's active and inactive rows are both listed.
                 if(!All)
                {
                    Sentencia.Where(new TField("A", "Activo"), OperadoresFiltros.Igual, new TValue(1));   
                }

                if (Sentencia.Open())
                {
                    if (Sentencia.RowCount > 0)
                    {
                        _Eof = false;
                        Clear();
                        _Data.Tables.Add(Sentencia.Data);
                        // Record_Load_List appends to ColsList, and Cols ends up holding the last
                        // row because Record_Col writes into it.
                        Record_Load_List();
                        return true;
                    }
                    else
                    {
                        // An empty result is not logged through Save_Msg, unlike a failed Open.
                        MsgError = "No hay datos por mostrar";                        
                        return false;
                    }
                }
                Metodos.Save_Msg(this, Sentencia.MSG_Error, "Listar");
                MsgError = Sentencia.MSG_Error;
                return false;
            }
            catch (Exception Ex)
            {
                Metodos.Save_Msg(this, Ex.Message, "Listar");
                MsgError = Ex.Message;
                return false;
            }
        }
        #endregion

        #region Método ListarUbicacion
        public bool ListarUbicacion(int pArea, int pDepto)
        {
            // pDepto2 becomes the zero prefix for one-digit department codes, matching
            // demeConjunto: 5 gives "05" and 12 gives "12". Codes with more digits get no prefix,
            // and negative values never reach the filter because of the pDepto > 0 check.
            string pDepto2="";
            pDepto2 = pDepto.ToString();
            if (!(pDepto2.Length > 1))
                pDepto2 = "0";
            else
                pDepto2 = "";

            try
            {
                List<TRegHorario> Planillas = new List<TRegHorario>();
                TQuery Sentencia = new TQuery(this._Transaccion.Conexion);
                Sentencia.Selected(new TField("A", "Empresa"));
                Sentencia.Selected(new TField("A", "HorarioID"));
                Sentencia.Selected(new TField("A", "Descripcion"));
                Sentencia.Selected(new TField("A", "UsuarioModifica"));
                Sentencia.Selected(new TField("A", "FechaActualizacion"));
                Sentencia.Selected(new TField("A", "Activo"));
                Sentencia.Selected(new TField("A", "Area"));
                Sentencia.Selected(new TField("A", "Departamento"));
                Sentencia.From(new TFrom("PLMarca_Horario_Encabezado", "A", true));
                Sentencia.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));

                 // A zero or negative pArea adds no area filter.
                 if(pArea>0)
                    Sentencia.Where(new TField("A", "Area"), OperadoresFiltros.Igual, new TValue(pArea));

                
                // The padded code is compared with the stored Departamento set using the Parecido
                // operator; with pDepto 0 no department filter is added.
                if (pDepto > 0)
                    Sentencia.Where(new TField("A", "Departamento"), OperadoresFiltros.Parecido, new TConjunto(pDepto2 + pDepto.ToString()));

                if (Sentencia.Open())
                {
                    if (Sentencia.RowCount > 0)
                    {
                        _Eof = false;
                        Clear();
                        _Data.Tables.Add(Sentencia.Data);
                        Record_Load_List();
                        return true;
                    }
                    else
                    {
                        MsgError = "No hay datos por mostrar";                        
                        return false;
                    }
                }
                Metodos.Save_Msg(this, Sentencia.MSG_Error, "ListarUbicacion");
                MsgError = Sentencia.MSG_Error;
                return false;
            }
            catch (Exception Ex)
            {
                Metodos.Save_Msg(this, Ex.Message, "ListarUbicacion");
                MsgError = Ex.Message;
                return false;
            }
        }
        #endregion
        #endregion Métodos
        //********************************************************************************************
        #region Métodos Privados

        #region Método Record_Load_List
        private void Record_Load_List() //Carga los registros del manager en la lista de columnas
        {
            // Creates one new record per DataRow of Tables[0]. Record_Col throws if a non-nullable
            // column is DBNull, and the calling method's catch turns that into a false return.
            foreach (DataRow Item in _Data.Tables[0].Rows)
            {
                TRegHorarioMarcas _Col = new TRegHorarioMarcas();
                _Col = Record_Col(Item);
                ColsList.Add(_Col);
            }
        }
        #endregion
        #region Método Record_Load
        private void Record_Load()
        {
            // The first assignment is replaced at once by the record Record_Col returns, which is
            // Cols itself.
            Cols = new TRegHorarioMarcas();
            Cols = Record_Col(_Data.Tables[0].Rows[0]);
        }
        #endregion
        #region Método Record_Col
        private TRegHorarioMarcas Record_Col(DataRow pItem)
        {
            // Cols is replaced here, so every call also changes the public Cols. The returned
            // object is that same instance, while each call creates a fresh one, so ColsList items
            // are distinct.
            Cols = new TRegHorarioMarcas();
            // Field<int>, Field<DateTime> and Field<bool> throw on DBNull, while Field<string>
            // returns null, so Descripcion, UsuarioModifica and DepartamentoId may come back null.
            Cols.Empresa = pItem.Field<int>("Empresa");
            Cols.HorarioID = pItem.Field<int>("HorarioID");
            Cols.Descripcion = pItem.Field<string>("Descripcion");
            Cols.UsuarioModifica = pItem.Field<string>("UsuarioModifica");
            Cols.FechaActualizacion = pItem.Field<DateTime>("FechaActualizacion");
            Cols.Activo = pItem.Field<bool>("Activo");
            Cols.Areaid = pItem.Field<int>("Area");
            Cols.DepartamentoId = pItem.Field<string>("Departamento");
            return Cols;
        }
        #endregion

        #region Método Existe
        /// <summary>
        /// Looks for any header of Cols.Empresa with exactly Cols.Descripcion. A failed Open or an
        /// exception both count as not found, so Guardar then goes on to insert.
        /// </summary>
        private bool Existe()
        {
            try
            {
                TQuery Sentencia = new TQuery(this._Transaccion.Conexion);
                Sentencia.Selected(new TField("A", "HorarioID"));
                Sentencia.From(new TFrom("PLMarca_Horario_Encabezado", "A", true));
                Sentencia.Where(new TField("Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));
                Sentencia.Where(new TField("Descripcion"), OperadoresFiltros.Igual, new TValue(Cols.Descripcion));

                if (Sentencia.Open())
                {
                    if (Sentencia.RowCount > 0)
                    {
                        return true;
                    }
                    else
                    {                      
                        return false;
                    }
                }                
                return false;
            }
            catch (Exception Ex)
            {
                Metodos.Save_Msg(this, Ex.Message, "Next_Identity");
                MsgError = Ex.Message;
                return false;
            }
        }
#endregion
        #region Método ExisteAsignacion
        /// <summary>
        /// Returns true when at least one row of PLMarca_Asignacion_Horario_x_Empleado refers to
        /// Cols.HorarioID under Cols.Empresa; as in Existe, a failure reads as false.
        /// </summary>
        private bool ExisteAsignacion()
        {
            try
            {
                TQuery Sentencia = new TQuery(this._Transaccion.Conexion);
                Sentencia.Selected(new TField("A", "HorarioID"));
                Sentencia.From(new TFrom("PLMarca_Asignacion_Horario_x_Empleado", "A", true));
                Sentencia.Where(new TField("Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));
                Sentencia.Where(new TField("HorarioID"), OperadoresFiltros.Igual, new TValue(Cols.HorarioID));

                if (Sentencia.Open())
                {
                    if (Sentencia.RowCount > 0)
                    {
                        return true;
                    }
                    else
                    {                      
                        return false;
                    }
                }                
                return false;
            }
            catch (Exception Ex)
            {
                Metodos.Save_Msg(this, Ex.Message, "Next_Identity");
                MsgError = Ex.Message;
                return false;
            }
        }
#endregion
        #region Método Next_Identity
        private int Next_Identity()
        {
            try
            {
                TQuery Sentencia = new TQuery(this._Transaccion.Conexion);
                // Takes the MAX of HorarioID converted to SMALLINT over the whole table, with no
                // Empresa filter, so ids grow as one sequence across all companies: a highest
                // value of 41 gives 42.
                Sentencia.Selected(new TMax(new TField("CONVERT(SMALLINT, A.HorarioID)"), "Maximo"));
                Sentencia.From(new TFrom("PLMarca_Horario_Encabezado", "A", true));
                if (Sentencia.Open())
                {
                    // MAX over an empty table yields DBNull, so the first id is 1; Field<short>
                    // matches the SMALLINT conversion.
                    if (DBNull.Value == Sentencia.Data.Rows[0]["Maximo"]) return 1;
                    return Sentencia.Data.Rows[0].Field<short>("Maximo") + 1;
                }
                return 1;
            }
            catch (Exception Ex)
            {
                Metodos.Save_Msg(this, Ex.Message, "Next_Identity");
                MsgError = Ex.Message;
                // -1 signals an exception, with the message left in MsgError.
                return -1;
            }
        }
#endregion
    #endregion
    }
}

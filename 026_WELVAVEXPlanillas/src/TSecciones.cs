/*
 * Reads and writes rows of PL_Secciones, keyed by company, area, department and id, using the same
 * query builders and inherited transaction connection as the other table managers. Callers set
 * Cols before a call. ListKey loads one row back into Cols, and Listar refills ColsList. Guardar
 * obtains a new id from Next_Identity, which calls PL_ConsecutivoWeb, before it inserts. Writes
 * stamp Usuario_Fecha_Actualiza with TGetDate instead of using a value from Cols, and failures
 * surface through MsgError and a false or -1 result.
 */
using System;
using WELVAVEX.AccesoDatos;
using System.Data;
using System.Collections.Generic;
using WELVAVEX.AccesoTablas;
using WELVAVEX.Mensajes;

namespace WELVAVEX.Planillas
{
    public class TSecciones:TManagerTable
    {
        public TRegSecciones Cols { get; set; }
        public List<TRegSecciones> ColsList { get; set; }

        /// <summary>
        /// Cols and ColsList are created here so that callers can fill Cols right away, and
        /// MsgError starts empty until a call fails.
        /// </summary>
        public TSecciones(Acceso_Generico pConexion) : base(pConexion)
        { 
            Cols = new TRegSecciones();
            ColsList = new List<TRegSecciones>();
            MsgError = "";
        }

        /// <summary>
        /// Changes only the description and the audit columns of the row matched by all four key
        /// fields. Because the modification date comes from TGetDate, Cols.Usuario_Fecha_Actualiza
        /// is ignored on write.
        /// </summary>
        public Boolean Modificar()
        {
            try
            {
                Boolean resp = true;

                TUpdate s = new TUpdate(_Transaccion.Conexion);

                s.Table = "PL_Secciones";
                s.SetValue("Descripcion", new TValue(Cols.Descripcion));
                s.SetValue("Usuario_Modifica", new TValue(Cols.Usuario_Modifica));
                s.SetValue("Usuario_Fecha_Actualiza", new TGetDate());
                s.Where(new TField("Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));
                s.Where(new TField("Area"), OperadoresFiltros.Igual, new TValue(Cols.Area));
                s.Where(new TField("Depto"), OperadoresFiltros.Igual, new TValue(Cols.Depto));
                s.Where(new TField("id"), OperadoresFiltros.Igual, new TValue(Cols.id));
                
                if (!s.Execute())
                {
                    Metodos.Save_Msg(this, s.MSG_Error, "Modificar");
                    MsgError = s.MSG_Error;
                    resp = false;
                }
                return resp;
            }
            catch (Exception e)
            {
                Metodos.Save_Msg(this, e.Message, "Modificar");
                MsgError = e.Message;
                return false;
            }
        }

        /// <summary>
        /// Each of the four key fields adds an equality condition, so all of them must be set in
        /// Cols to delete the intended section.
        /// </summary>
        public Boolean Eliminar()
        {
            try
            {
                Boolean resp = true;

                TDelete s = new TDelete(_Transaccion.Conexion);

                s.Table = "PL_Secciones";
                s.Where(new TField("Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));
                s.Where(new TField("Area"), OperadoresFiltros.Igual, new TValue(Cols.Area));
                s.Where(new TField("Depto"), OperadoresFiltros.Igual, new TValue(Cols.Depto));
                s.Where(new TField("id"), OperadoresFiltros.Igual, new TValue(Cols.id));
                
                if (!s.Execute())
                {
                    Metodos.Save_Msg(this, s.MSG_Error, "Eliminar");
                    MsgError = s.MSG_Error;
                    resp = false;
                }
                return resp;
            }
            catch (Exception e)
            {
                Metodos.Save_Msg(this, e.Message, "Eliminar");
                MsgError = e.Message;
                return false;
            }
        }

        /// <summary>
        /// Reads the row for the four-field key in Cols and replaces Cols with the stored record,
        /// including the audit user and audit date.
        /// </summary>
        public Boolean ListKey()
        {
            TRegSecciones Reg = new TRegSecciones();
            

            try
            {
                TQuery s = new TQuery(_Transaccion.Conexion);

                s.Selected(new TField("A", "Empresa"));
                s.Selected(new TField("A", "Area"));
                s.Selected(new TField("A", "Depto"));
                s.Selected(new TField("A", "id"));
                s.Selected(new TField("A", "Descripcion"));
                s.Selected(new TField("A", "Usuario_Modifica"));
                s.Selected(new TField("A", "Usuario_Fecha_Actualiza"));

                s.From(new TFrom("PL_Secciones", "A", true));

                s.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));
                s.Where(new TField("A", "Area"), OperadoresFiltros.Igual, new TValue(Cols.Area));
                s.Where(new TField("A", "Depto"), OperadoresFiltros.Igual, new TValue(Cols.Depto));
                s.Where(new TField("A", "id"), OperadoresFiltros.Igual, new TValue(Cols.id));

                if (s.Open())
                {
                    // RowCount is checked first because Record_Load reads Rows[0].
                    if (s.RowCount > 0)
                    {
                        _Eof = false;                        
                        Clear();
                        _Data.Tables.Add(s.Data);

                        Record_Load();

                        return true;
                    }
                    else
                    {
                        Metodos.Save_Msg(this, "No se encontró el registro", "ListKey");

                        MsgError = s.MSG_Error;
                        return false;
                    }
                }
                else
                {
                    Metodos.Save_Msg(this, s.MSG_Error, "ListKey");
                    MsgError = s.MSG_Error;
                    return false;
                }
            }
            catch (Exception e)
            {
                Metodos.Save_Msg(this, e.Message, "ListKey");
                MsgError = e.Message;
                return false;
            }
        }

        /// <summary>
        /// Creates a section. The caller sets Empresa, Area, Depto, Descripcion and
        /// Usuario_Modifica, and the id is always assigned here, overwriting any id already in
        /// Cols. Cols.Empresa must be set before the call because Next_Identity passes it to the
        /// procedure.
        /// </summary>
        public Boolean Guardar()
        {
            try
            {
                Boolean resp = true;

                TInsert s = new TInsert(_Transaccion.Conexion);

                // A failed consecutive returns -1, and the insert is not attempted.
                Cols.id = Next_Identity();
                if (Cols.id == -1)
                {
                    return false;
                }

                s.Table = "PL_Secciones";
                s.Into("Empresa", new TValue(Cols.Empresa));
                s.Into("Area", new TValue(Cols.Area));
                s.Into("Depto", new TValue(Cols.Depto));
                s.Into("id", new TValue(Cols.id));
                s.Into("Descripcion", new TValue(Cols.Descripcion));
                s.Into("Usuario_Modifica", new TValue(Cols.Usuario_Modifica));
                s.Into("Usuario_Fecha_Actualiza", new TGetDate());
                
                if (!s.Execute())
                {
                    Metodos.Save_Msg(this, s.MSG_Error, "Guardar");
                    MsgError = s.MSG_Error;
                    resp = false;
                }

                return resp;
            }
            catch (Exception e)
            {
                Metodos.Save_Msg(this, e.Message, "Guardar");
                MsgError = e.Message;
                return false;
            }
        }

        /// <summary>
        /// Numeric filters apply only when they are above zero, and Descripcion applies only when
        /// it is non-empty and matches by equality, not by pattern. For example, Empresa 1, Area 3,
        /// Depto 0, Id 0 and an empty Descripcion list every section of area 3 in company 1 across
        /// all departments.
        /// </summary>
        public Boolean Listar(ParamFilter pParam)
        {

            try
            {
                List<TRegSecciones> Lista = new List<TRegSecciones>();
                TQuery s = new TQuery(_Transaccion.Conexion);

                s.Selected(new TField("A", "Empresa"));
                s.Selected(new TField("A", "Area"));
                s.Selected(new TField("A", "Depto"));
                s.Selected(new TField("A", "id"));
                s.Selected(new TField("A", "Descripcion"));
                s.Selected(new TField("A", "Usuario_Modifica"));
                s.Selected(new TField("A", "Usuario_Fecha_Actualiza"));

                s.From(new TFrom("PL_Secciones", "A", true));

                if (pParam.Empresa > 0)
                {
                    s.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(pParam.Empresa));
                }

                if (pParam.Area > 0)
                {
                    s.Where(new TField("A", "Area"), OperadoresFiltros.Igual, new TValue(pParam.Area));
                }

                if (pParam.Depto > 0)
                {
                    s.Where(new TField("A", "Depto"), OperadoresFiltros.Igual, new TValue(pParam.Depto));
                }

                if (pParam.Id > 0)
                {
                    s.Where(new TField("A", "id"), OperadoresFiltros.Igual, new TValue(pParam.Id));
                }

                if (pParam.Descripcion != null && pParam.Descripcion != "")
                {
                    s.Where(new TField("A", "Descripcion"), OperadoresFiltros.Igual, new TValue(pParam.Descripcion));
                }


                // The sort is fixed to Descripcion ascending, so ColsList follows that order.
                s.OrdenBy("A", "Descripcion", TipoOrden.Ascendente);

                if (s.Open())
                {
                    if (s.RowCount > 0)
                    {
                        _Eof = false;                       

                        Clear();
                        _Data.Tables.Add(s.Data);

                        // ColsList is emptied first, so it holds only the rows of this call.
                        ColsList.Clear();
                        Record_Load_List();

                        return true;
                    }
                    else
                    {
                        // When no rows are found, the method returns false with a fixed message
                        // and does not log. ColsList keeps whatever it held before, since it is
                        // cleared only when rows are found.
                        MsgError = "No hay datos por mostrar";                        
                        return false;
                    }
                }
                else
                {
                    Metodos.Save_Msg(this, s.MSG_Error, "Listar");
                    MsgError = s.MSG_Error;
                    return false;
                }
            }
            catch (Exception e)
            {
                Metodos.Save_Msg(this, e.Message, "Listar");
                MsgError = e.Message;
                return false;
            }
        }

        /// <summary>
        /// Appends one record per row of the first table in _Data, in the order the query returned
        /// the rows.
        /// </summary>
        private void Record_Load_List()
        {
            foreach (DataRow Item in _Data.Tables[0].Rows)
            {
                TRegSecciones Reg = new TRegSecciones();
                Reg = Record_Col(Item);
                ColsList.Add(Reg);
            }
        }

        private void Record_Load()
        {
            Cols = new TRegSecciones();
            Cols = Record_Col(_Data.Tables[0].Rows[0]);
        }

        /// <summary>
        /// Field&lt;DateTime&gt; throws on a NULL Usuario_Fecha_Actualiza, just as the int fields
        /// do on NULL, so such a row ends the load in the caller's catch.
        /// </summary>
        private TRegSecciones Record_Col(DataRow pItem)
        {
            Cols = new TRegSecciones();

            Cols.Empresa = pItem.Field<int>("Empresa");
            Cols.Area = pItem.Field<int>("Area");
            Cols.Depto = pItem.Field<int>("Depto");
            Cols.id = pItem.Field<int>("id");
            Cols.Descripcion = pItem.Field<string>("Descripcion");
            Cols.Usuario_Modifica = pItem.Field<string>("Usuario_Modifica");
            Cols.Usuario_Fecha_Actualiza = pItem.Field<DateTime>("Usuario_Fecha_Actualiza");

            return Cols;
        }

        /// <summary>
        /// Calls PL_ConsecutivoWeb with Cols.Empresa and the text Cont_Secciones as inputs, and
        /// returns the int in the first column of the first result row. It returns -1 on a failed
        /// Execute or on an exception.
        /// </summary>
        public int Next_Identity()
        {
            try
            {
                int resp = -1;

                TStoreProcedure s = new TStoreProcedure(_Transaccion.Conexion);
                s.ResultData = true;
                s.SpName = "PL_ConsecutivoWeb";
                s.Param(new TValue(Cols.Empresa), TTipoParamSP.Input);
                s.Param(new TValue("Cont_Secciones"), TTipoParamSP.Input);
                if (s.Execute())
                {
                    s.Data.TableName = "Consecutivo";
                    // Any table named Consecutivo left by an earlier call is removed first,
                    // because DataSet.Tables.Add throws DuplicateNameException on a repeated name.
                    // This lets Guardar run more than once on the same object.
                    if (_Data.Tables.Contains("Consecutivo"))
                    {
                        _Data.Tables.Remove("Consecutivo");
                    }
                    _Data.Tables.Add(s.Data);
                    resp = s.Data.Rows[0].Field<int>(0);
                }
                else
                {
                    MsgError = s.MSG_Error;
                    resp = -1;
                }
                return resp;
            }
            catch (Exception e)
            {
                Metodos.Save_Msg(this, e.Message, "Next_Identity");
                MsgError = e.Message;
                return -1;
            }
        }

    }
}

/*
 * Reads and writes rows of Pl_Encabezado_FormatoReporte, where each row is identified by the pair
 * Empresa and Id. Cols carries keys and values in and a loaded row out, and ColsList receives list
 * results. Guardar assigns its own key: it asks Next_Identity for a number from PL_ConsecutivoWeb
 * for the company in Cols.Empresa, then inserts the row with that number. Reads keep the query
 * table in _Data and convert rows through Record_Col, which also overwrites Cols. Failures return
 * false, or -1 for Next_Identity, with MsgError set.
 */
using WELVAVEX.AccesoTablas;
using WELVAVEX.AccesoDatos;
using WELVAVEX.Mensajes;
using WELVAVEX.Planillas;
using System;
using System.Collections.Generic;
using System.Data;

namespace WELVAVEX.Planillas
{
    public class TEncabezadoFormatoReporte : TManagerTable
    {
        public TRegEncabezadoFormatoReporte Cols { get; set; }
        public List<TRegEncabezadoFormatoReporte> ColsList { get; set; }

        public TEncabezadoFormatoReporte(Acceso_Generico pConexion) : base(pConexion)
        {
            Cols = new TRegEncabezadoFormatoReporte();
            ColsList = new List<TRegEncabezadoFormatoReporte>();
            MsgError = "";
        }

        /// <summary>
        /// Changes only NombreFormato and DescripcionFormato. Empresa and Id select the row, and
        /// Fecha keeps its stored value.
        /// </summary>
        public bool Modificar()
        {
            try
            {
                bool Fg_Ok = true;
                TUpdate Updt = new TUpdate(_Transaccion.Conexion);
                Updt.Table = "Pl_Encabezado_FormatoReporte";
                Updt.SetValue("NombreFormato", new TValue(Cols.NombreFormato));
                Updt.SetValue("DescripcionFormato", new TValue(Cols.DescripcionFormato));
                Updt.Where(new TField("Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));
                Updt.Where(new TField("Id"), OperadoresFiltros.Igual, new TValue(Cols.Id));
                if (!Updt.Execute())
                {
                    Metodos.Save_Msg(this, Updt.MSG_Error, "Modificar");
                    MsgError = Updt.MSG_Error;
                    Fg_Ok = false;
                }

                return (Fg_Ok);
            }
            catch (Exception ex)
            {
                Metodos.Save_Msg(this, ex.Message, "Modificar");
                MsgError = ex.Message;
                return (false);
            }
        }


        /// <summary>
        /// Both Cols.Empresa and Cols.Id must be set, because the row is matched on the pair.
        /// </summary>
        public bool Eliminar()
        {
            try
            {
                bool Fg_Ok = true;
                TDelete Dte = new TDelete(_Transaccion.Conexion);
                Dte.Table = "Pl_Encabezado_FormatoReporte";
                Dte.Where(new TField("Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));
                Dte.Where(new TField("Id"), OperadoresFiltros.Igual, new TValue(Cols.Id));
                if (!Dte.Execute())
                {
                    Metodos.Save_Msg(this, Dte.MSG_Error, "Eliminar");
                    MsgError = Dte.MSG_Error;
                    Fg_Ok = false;
                }

                return (Fg_Ok);
            }
            catch (Exception ex)
            {
                Metodos.Save_Msg(this, ex.Message, "Eliminar");
                MsgError = ex.Message;
                return (false);
            }
        }

        /// <summary>
        /// Loads the header that matches Cols.Empresa and Cols.Id into Cols. When none matches it
        /// returns false and leaves Cols unchanged.
        /// </summary>
        public bool ListKey()
        {
            try
            {
                TRegEncabezadoFormatoReporte Row = new TRegEncabezadoFormatoReporte();
                TQuery Sql = new TQuery(_Transaccion.Conexion);
                Sql.Selected(new TField("A", "Empresa"));
                Sql.Selected(new TField("A", "Id"));
                Sql.Selected(new TField("A", "NombreFormato"));
                Sql.Selected(new TField("A", "DescripcionFormato"));
                Sql.Selected(new TField("A", "Fecha"));
                Sql.From(new TFrom("Pl_Encabezado_FormatoReporte", "A", true));
                Sql.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));
                Sql.Where(new TField("A", "Id"), OperadoresFiltros.Igual, new TValue(Cols.Id));
                if (Sql.Open())
                {
                    if (Sql.RowCount > 0)
                    {
                        _Eof = false;
                        Clear();
                        _Data.Tables.Add(Sql.Data);
                        Record_Load();
                        return true;
                    }
                    else
                    {

                        Metodos.Save_Msg(this, "No se encontró el registro", "ListKey");
                        MsgError = Sql.MSG_Error;
                        return false;
                    }
                }
                else
                {
                    Metodos.Save_Msg(this, Sql.MSG_Error, "ListKey");
                    MsgError = Sql.MSG_Error;
                    return (false);
                }
            }
            catch (Exception ex)
            {
                Metodos.Save_Msg(this, ex.Message, "ListKey");
                MsgError = ex.Message;
                return (false);
            }
        }

        /// <summary>
        /// Any Id already in Cols is overwritten by Next_Identity. Fecha is written from TGetDate,
        /// so Cols.Fecha is ignored. Cols.Empresa must be set first, because Next_Identity passes
        /// it to the procedure.
        /// </summary>
        public bool Guardar()
        {
            try
            {
                bool Fg_Ok = true;
                TInsert Ist = new TInsert(_Transaccion.Conexion);

                // If Next_Identity fails, Id becomes -1 and the save stops without inserting.
                Cols.Id = Next_Identity();
                if (Cols.Id == -1)
                {
                    // MsgError was already set by Next_Identity, so this branch only adds the log
                    // entry.
                    Metodos.Save_Msg(this, MsgError, "Guardar");
                    return (false);
                }
                Ist.Table = "Pl_Encabezado_FormatoReporte";
                Ist.Into("Empresa", new TValue(Cols.Empresa));
                Ist.Into("Id", new TValue(Cols.Id));
                Ist.Into("NombreFormato", new TValue(Cols.NombreFormato));
                Ist.Into("DescripcionFormato", new TValue(Cols.DescripcionFormato));
                Ist.Into("Fecha", new TGetDate());
                if (!Ist.Execute())
                {
                    Metodos.Save_Msg(this, Ist.MSG_Error, "Guardar");
                    MsgError = Ist.MSG_Error;
                    Fg_Ok = false;
                }

                return (Fg_Ok);
            }
            catch (Exception ex)
            {
                Metodos.Save_Msg(this, ex.Message, "Guardar");
                MsgError = ex.Message;
                return (false);
            }
        }

        /// <summary>
        /// Filters only on the ParamFilter fields Empresa and Id, and only when they are positive.
        /// For example, Empresa 5 with Id 0 lists every format of company 5, and both at zero list
        /// all rows.
        /// </summary>
        public bool Listar(ParamFilter pParam)
        {
            try
            {
                List<TRegEncabezadoFormatoReporte> Lista = new List<TRegEncabezadoFormatoReporte>();
                ColsList.Clear();

                TQuery Sql = new TQuery(_Transaccion.Conexion);
                Sql.Selected(new TField("A", "Empresa"));
                Sql.Selected(new TField("A", "Id"));
                Sql.Selected(new TField("A", "NombreFormato"));
                Sql.Selected(new TField("A", "DescripcionFormato"));
                Sql.Selected(new TField("A", "Fecha"));

                Sql.From(new TFrom("Pl_Encabezado_FormatoReporte", "A", true));
                if(pParam.Empresa > 0)
                {
                    Sql.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(pParam.Empresa));
                }

                if (pParam.Id > 0)
                {
                    Sql.Where(new TField("A", "Id"), OperadoresFiltros.Igual, new TValue(pParam.Id));
                }

                if (Sql.Open())
                {
                    if(Sql.RowCount > 0)
                    {
                        _Eof = false;
                        Clear();
                        _Data.Tables.Add(Sql.Data);
                        // Appends to ColsList, which was cleared at the start of the call.
                        Record_Load_List();
                        return true;
                    }
                    else
                    {
                        // An empty result is reported through MsgError only, with no Save_Msg
                        // entry, and ColsList stays empty.
                        MsgError = "No hay datos por mostrar";
                        return false;
                    }
                }
                else
                {
                    Metodos.Save_Msg(this, Sql.MSG_Error, "Listar");
                    MsgError = Sql.MSG_Error;
                    return (false);
                }
            }
            catch (Exception ex)
            {
                Metodos.Save_Msg(this, ex.Message, "Listar");
                MsgError = ex.Message;
                return (false);
            }
        }
        /// <summary>
        /// Appends one record per row of _Data.Tables[0]. Because Record_Col also assigns Cols,
        /// Cols ends up holding the last row.
        /// </summary>
        private void Record_Load_List()
        {
            foreach (DataRow Item in _Data.Tables[0].Rows)
            {
                TRegEncabezadoFormatoReporte Reg = new TRegEncabezadoFormatoReporte();
                Reg = Record_Col(Item);
                ColsList.Add(Reg);
            }
        }

        /// <summary>
        /// Reads row 0 only, and is called after RowCount &gt; 0 has been checked.
        /// </summary>
        private void Record_Load()
        {
            Cols = new TRegEncabezadoFormatoReporte();
            Cols = Record_Col(_Data.Tables[0].Rows[0]);
        }

        /// <summary>
        /// Field&lt;int&gt; and Field&lt;DateTime&gt; throw on DBNull, and the calling method's
        /// catch turns that into false. The two string columns become null instead.
        /// </summary>
        private TRegEncabezadoFormatoReporte Record_Col(DataRow pItem)
        {
            Cols = new TRegEncabezadoFormatoReporte();
            Cols.Empresa = pItem.Field<int>("Empresa");
            Cols.Id = pItem.Field<int>("Id");
            Cols.NombreFormato = pItem.Field<string>("NombreFormato");
            Cols.DescripcionFormato = pItem.Field<string>("DescripcionFormato");
            Cols.Fecha = pItem.Field<DateTime>("Fecha");
            return(Cols);
        }

        /// <summary>
        /// Calls PL_ConsecutivoWeb with the company in Cols.Empresa and the literal FORMATO as
        /// inputs. Returns the first column of the first row, or -1 with MsgError set.
        /// </summary>
        public int Next_Identity()
        {
            try
            {
                int Identity = -1;
                TStoreProcedure sql = new TStoreProcedure(_Transaccion.Conexion);
                sql.ResultData = true;
                sql.SpName = "PL_ConsecutivoWeb";
                sql.Param(new TValue(Cols.Empresa), TTipoParamSP.Input);
                sql.Param(new TValue("FORMATO"), TTipoParamSP.Input);
                if (sql.Execute())
                {
                    sql.Data.TableName = "Consecutivo";
                    // A Consecutivo table left by an earlier call is removed, because
                    // DataSet.Tables.Add throws on a duplicate name, for example when Guardar runs
                    // more than once on the same instance.
                    if (_Data.Tables.Contains("Consecutivo"))
                    {
                        _Data.Tables.Remove("Consecutivo");
                    }
                    _Data.Tables.Add(sql.Data);
                    // An empty result makes Rows[0] throw, and the catch returns -1, which Guardar
                    // treats as a failed save.
                    Identity = sql.Data.Rows[0].Field<int>(0);
                }
                else
                {
                    MsgError = sql.MSG_Error;
                    Identity = -1;
                }

                return Identity;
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

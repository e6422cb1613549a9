/*
 * Maintains PL_Area_Empresa rows that pair a company with an area. Guardar inserts the pair held
 * in Cols, Eliminar deletes by it, and Listar reads the matching pairs into ColsList. Failures
 * return false, put the message in MsgError and pass it to Metodos.Save_Msg; an empty Listar
 * result sets MsgError only. Record_Col rebuilds Cols for every row it maps, so after Listar, Cols
 * holds the last row listed.
 */
using System;
using System.Collections.Generic;
using System.Data;
using WELVAVEX.AccesoTablas;
using WELVAVEX.Mensajes;

namespace WELVAVEX.RH
{
    public class TAreaEmpresa : TManagerTable
    {
        public TAreaEmpresa(Acceso_Generico pConexion) : base(pConexion)
        {
            Cols = new TRegAreaEmpresa();
            ColsList = new List<TRegAreaEmpresa>();
            MsgError = "";
        }

        public TRegAreaEmpresa Cols { get; set; }

        public List<TRegAreaEmpresa> ColsList { get; set; }

        public bool Guardar()
        {
            try
            {
                bool Execute = true;
                // Inserts exactly the Empresa and Area currently in Cols; callers must set both
                // before calling.
                TInsert Sql = new TInsert(this._Transaccion.Conexion);
                Sql.Table = "PL_Area_Empresa";
                Sql.Into("Empresa", new TValue(this.Cols.Empresa));
                Sql.Into("Area", new TValue(this.Cols.Area));
                // A failed Execute reports through Sql.MSG_Error rather than an exception, so the
                // flag carries the result to the single return.
                if (!Sql.Execute())
                {
                    Metodos.Save_Msg(this, Sql.MSG_Error, "Guardar");
                    MsgError = Sql.MSG_Error;
                    Execute = false;
                }
                return Execute;
            }
            catch (Exception ex)
            {
                Metodos.Save_Msg(this, ex.Message, "Guardar");
                MsgError = ex.Message;
                return false;
            }
        }

        public bool Eliminar()
        {
            try
            {
                bool Execute = true;
                TDelete Sql = new TDelete(this._Transaccion.Conexion);
                Sql.Table = "PL_Area_Empresa";
                // With Empresa 0 or negative, only the Area filter applies, so that area is
                // deleted for every company.
                if (Cols.Empresa > 0)
                    Sql.Where(new TField("Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));
                Sql.Where(new TField("Area"), OperadoresFiltros.Igual, new TValue(Cols.Area));
                if (!Sql.Execute())
                {
                    Metodos.Save_Msg(this, Sql.MSG_Error, "Eliminar");
                    MsgError = Sql.MSG_Error;
                    Execute = false;
                }
                return Execute;
            }
            catch (Exception ex)
            {
                Metodos.Save_Msg(this, ex.Message, "Eliminar");
                MsgError = ex.Message;
                return false;
            }
        }

        public bool Listar(ParamFilter pParam)
        {
            try
            {
                TQuery qry = new TQuery(_Transaccion.Conexion);
                qry.Selected(new TField("A", "Empresa"));
                qry.Selected(new TField("A", "Area"));
                qry.From(new TFrom("PL_Area_Empresa", "A", true));

                // Filters of 0 or less are skipped; with both 0, every row in the table is listed.
                if (pParam.Empresa > 0)
                    qry.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(pParam.Empresa));

                if (pParam.Area > 0)
                    qry.Where(new TField("A", "Area"), OperadoresFiltros.Igual, new TValue(pParam.Area));

                if (qry.Open())
                {
                    if (qry.RowCount > 0)
                    {
                        // Clear resets the inherited data set before qry.Data is added as table 0,
                        // which Record_Load_List reads.
                        _Eof = false;
                        Clear();
                        _Data.Tables.Add(qry.Data);
                        // ColsList is replaced here, so repeated calls do not append to earlier
                        // results.
                        ColsList = new List<TRegAreaEmpresa>();
                        this.Record_Load_List();
                        return true;
                    }
                    // An empty result is returned as false without calling Save_Msg, unlike a
                    // failed Open.
                    MsgError = "No hay datos por mostrar";
                    return false;
                }
                Metodos.Save_Msg(this, qry.MSG_Error, "Listar");
                MsgError = qry.MSG_Error;
                return false;
            }
            catch (Exception ex)
            {
                Metodos.Save_Msg(this, ex.Message, "Listar");
                MsgError = ex.Message;
                return false;
            }
        }

        private void Record_Load_List()
        {
            // Maps every row of table 0, in query order, into ColsList.
            foreach (DataRow dr in _Data.Tables[0].Rows)
            {
                TRegAreaEmpresa _Cols = new TRegAreaEmpresa();
                _Cols = this.Record_Col(dr);
                ColsList.Add(_Cols);
            }
        }

        private void Record_Load()
        {
            Cols = new TRegAreaEmpresa();
            // Needs at least one row in table 0; an empty table makes Rows[0] throw.
            DataRow pItem = _Data.Tables[0].Rows[0];
            Cols = this.Record_Col(pItem);
        }

        private TRegAreaEmpresa Record_Col(DataRow pItem)
        {
            // Assigns a new record to Cols on each call, so mapping a row also overwrites the
            // current Cols.
            Cols = new TRegAreaEmpresa();
            Cols.Empresa = pItem.Field<int>("Empresa");
            Cols.Area = pItem.Field<int>("Area");
            return Cols;
        }

    }

}

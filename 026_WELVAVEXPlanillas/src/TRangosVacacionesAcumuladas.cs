/*
 * Reads and writes rows of PL_RangosVacacionesAcumuladas, where a range is identified by its Desde
 * and Hasta pair and carries a Dias value. Writes build a single insert, update or delete from the
 * values already in Cols and run it on the inherited transaction connection. Failures are logged
 * with Metodos.Save_Msg, copied to MsgError and reported as false. Reads place the query result in
 * the inherited _Data set and map rows through Record_Col, which reassigns Cols as it goes.
 * CantidadAcumula and Next_Identity return ints directly, using 0 and -1 respectively when the
 * query does not succeed.
 */
using WELVAVEX.AccesoDatos;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;

using WELVAVEX.AccesoTablas;

using Metodos = WELVAVEX.Mensajes.Metodos;

namespace WELVAVEX.Planillas
{
    public class TRangosVacacionesAcumuladas : TManagerTable
    {
        public TRegRangosVacacionesAcumuladas Cols { get; set; }
        public List<TRegRangosVacacionesAcumuladas> ColsList { get; set; }

        //Constructor
        public TRangosVacacionesAcumuladas(Acceso_Generico pConexion) : base(pConexion)
        {
            Cols = new TRegRangosVacacionesAcumuladas();

            ColsList = new List<TRegRangosVacacionesAcumuladas>();

            this.MsgError = "";
        }

        /// <summary>
        /// Updates only Dias for the row matching Cols.Desde and Cols.Hasta. Both bounds must
        /// therefore hold the stored values of the target range, since they are used only as
        /// filters and never written.
        /// </summary>
        public bool Modificar()
        {
            try
            {
                bool pIsOK = true;

                TUpdate lqry = new TUpdate(this._Transaccion.Conexion);
                lqry.Table = "PL_RangosVacacionesAcumuladas";


                lqry.SetValue("Dias", new TValue(Cols.Dias));
                lqry.Where(new TField("Desde"), OperadoresFiltros.Igual, new TValue(Cols.Desde));
                lqry.Where(new TField("Hasta"), OperadoresFiltros.Igual, new TValue(Cols.Hasta));


                if (!lqry.Execute())
                {
                    Metodos.Save_Msg(this, lqry.MSG_Error, "Modificar");
                    this.MsgError = lqry.MSG_Error;
                    pIsOK = false;
                }

                return pIsOK;
            }
            catch (Exception e)
            {
                Metodos.Save_Msg(this, e.Message, "Modificar");
                this.MsgError = e.Message;
                return false;
            }
        }



        /// <summary>
        /// With pTodo false, which is the default, the delete is filtered on Cols.Desde and
        /// Cols.Hasta. With pTodo true no filter is added, so the statement is not limited to one
        /// range.
        /// </summary>
        public bool Eliminar(bool pTodo = false)
        {
            try
            {
                bool pIsOK = true;

                TDelete lqry = new TDelete(this._Transaccion.Conexion);

                lqry.Table = "PL_RangosVacacionesAcumuladas";

                if (!pTodo)
                {
                    lqry.Where(new TField("Desde"), OperadoresFiltros.Igual, new TValue(Cols.Desde));
                    lqry.Where(new TField("Hasta"), OperadoresFiltros.Igual, new TValue(Cols.Hasta));
                }


                if (!lqry.Execute())
                {
                    Metodos.Save_Msg(this, lqry.MSG_Error, "Eliminar");
                    this.MsgError = lqry.MSG_Error;
                    pIsOK = false;
                }

                return pIsOK;
            }
            catch (Exception e)
            {
                Metodos.Save_Msg(this, e.Message, "Eliminar");
                this.MsgError = e.Message;
                return false;
            }
        }



        /// <summary>
        /// Looks up one range by Desde and Hasta. A match has Record_Load replace Cols, including
        /// Dias, and returns true; no match logs a not-found message and returns false.
        /// </summary>
        public bool ListKey()
        {
            try
            {
                var regCampos = new TRegRangosVacacionesAcumuladas();

                var lqry = new TQuery(this._Transaccion.Conexion);

                lqry.Selected(new TField("A", "Desde"));
                lqry.Selected(new TField("A", "Hasta"));
                lqry.Selected(new TField("A", "Dias"));
                lqry.From(new TFrom("PL_RangosVacacionesAcumuladas", "A", true));
                lqry.Where(new TField("A", "Desde"), OperadoresFiltros.Igual, new TValue(Cols.Desde));
                lqry.Where(new TField("A", "Hasta"), OperadoresFiltros.Igual, new TValue(Cols.Hasta));
         



                if (lqry.Open())
                {
                    if (lqry.RowCount > 0)
                    {

                        this._Eof = false;

                        this.Clear();

                        // Record_Load reads Tables[0], which is why the result is added right
                        // after Clear.
                        this._Data.Tables.Add(lqry.Data);

                        this.Record_Load();

                        return true;
                    }
                    else
                    {
                        Metodos.Save_Msg(this, "No se encontró el registro", "ListKey");
                        this.MsgError = lqry.MSG_Error;
                        return false;
                    }
                }
                else
                {
                    Metodos.Save_Msg(this, lqry.MSG_Error, "ListKey");
                    this.MsgError = lqry.MSG_Error;
                    return false;
                }
            }
            catch (Exception e)
            {
                Metodos.Save_Msg(this, e.Message, "ListKey");
                this.MsgError = e.Message;
                return false;
            }
        }

        /// <summary>
        /// Inserts Desde, Hasta and Dias from Cols. Nothing here generates a key, so the caller
        /// must set both bounds beforehand.
        /// </summary>
        public bool Guardar()
        {
            try
            {
                bool pIsOk = true;

               

                TInsert Qry = new TInsert(this._Transaccion.Conexion);
                Qry.Table = "PL_RangosVacacionesAcumuladas";
                Qry.Into("Desde", new TValue(Cols.Desde));
                Qry.Into("Hasta", new TValue(Cols.Hasta));
                Qry.Into("Dias", new TValue(Cols.Dias));
       

                if (!Qry.Execute())
                {
                    Metodos.Save_Msg(this, Qry.MSG_Error, "Guardar");
                    this.MsgError = Qry.MSG_Error;
                    pIsOk = false;
                }

                return pIsOk;
            }
            catch (Exception e)
            {
                Metodos.Save_Msg(this, e.Message, "Guardar");
                this.MsgError = e.Message;
                return false;
            }
        }

        /// <summary>
        /// Loads every range, with no filter, into ColsList. An empty table sets MsgError without
        /// calling Save_Msg.
        /// </summary>
        public bool Listar(ParamFilter pParam)
        {
            try
            {
                var regCampos = new List<TRegRangosVacacionesAcumuladas>();

                var lqry = new TQuery(this._Transaccion.Conexion);
                lqry.Selected(new TField("A", "Desde"));
                lqry.Selected(new TField("A", "Hasta"));
                lqry.Selected(new TField("A", "Dias"));
                lqry.From(new TFrom("PL_RangosVacacionesAcumuladas", "A", true));
                if (lqry.Open())
                {
                    if (lqry.RowCount > 0)
                    {
                        this._Eof = false;

                        this.Clear();

                        this._Data.Tables.Add(lqry.Data);

                        this.Record_Load_List();

                        return true;
                    }
                    else
                    {
                        this.MsgError = "No hay datos por mostrar";
                        return false;
                    }
                }
                else
                {
                    Metodos.Save_Msg(this, lqry.MSG_Error, "Listar");
                    this.MsgError = lqry.MSG_Error;
                    return false;
                }
            }
            catch (Exception e)
            {
                Metodos.Save_Msg(this, e.Message, "Listar");
                this.MsgError = e.Message;
                return false;
            }
        }


        /// <summary>
        /// Returns the count computed over column Dias, aliased Acumula, across the whole table.
        /// When the query does not open it returns 0. Unlike the other methods it has no try block,
        /// so exceptions reach the caller.
        /// </summary>
        public int CantidadAcumula()
        {
            var regEmpleado = new TRegEmpleado();
            var lqry = new TQuery(this._Transaccion.Conexion);
            lqry.Selected(new TCount(new TField("A", "Dias"), "Acumula"));
            lqry.From(new TFrom("Pl_RangosVacacionesAcumuladas", "A", true));

            if (lqry.Open())
            {
                if (System.Convert.IsDBNull(lqry.Data.Rows[0].Field<int>("Acumula")))
                {
                    return 0;
                }
                else
                {
                    return lqry.Data.Rows[0].Field<int>("Acumula");
                }
            }
            else
            {
                return 0;
            }
        }



        #region "Metodos"
        /// <summary>
        /// Maps every row of the first table and appends each one to ColsList. Because Record_Col
        /// reassigns Cols, Cols ends up equal to the last range listed.
        /// </summary>
        private void Record_Load_List()
        {
            foreach (DataRow item in this._Data.Tables[0].Rows)
            {
                var newCol = new TRegRangosVacacionesAcumuladas();

                newCol = this.Record_Col(item);

                this.ColsList.Add(newCol);
            }
        }

        /// <summary>
        /// Only the first row is mapped; ListKey's filters on both bounds select the one range
        /// wanted.
        /// </summary>
        private void Record_Load()
        {
            Cols = new TRegRangosVacacionesAcumuladas();

            Cols = this.Record_Col(this._Data.Tables[0].Rows[0]);

        }

        /// <summary>
        /// Desde, Hasta and Dias are all read as decimal, so a database null in any of them throws.
        /// The calling ListKey or Listar catches that exception and returns false.
        /// </summary>
        private TRegRangosVacacionesAcumuladas Record_Col(DataRow pItem)
        {
            Cols = new TRegRangosVacacionesAcumuladas();
            Cols.Desde = pItem.Field<decimal>("Desde");
            Cols.Hasta = pItem.Field<decimal>("Hasta");
            Cols.Dias = pItem.Field<decimal>("Dias");
        

            return Cols;
        }

        /// <summary>
        /// Calls PL_Consecutivo and returns the int in the first column of the first row; when that
        /// value is 15, the method returns 15. A return of -1 means failure, with the reason in
        /// MsgError, and an empty result makes Rows[0] throw, which the catch also turns into -1.
        /// </summary>
        public int Next_Identity()
        {
            try
            {
                int pCodigo = -1;

                TStoreProcedure Qry = new TStoreProcedure(this._Transaccion.Conexion);
                Qry.ResultData = true;

                Qry.SpName = "PL_Consecutivo";



                if (Qry.Execute())
                {
                    // The result is stored in _Data under the name Consecutivo, alongside whatever
                    // tables the set already holds.
                    Qry.Data.TableName = "Consecutivo";
                    this._Data.Tables.Add(Qry.Data);
                    pCodigo = Qry.Data.Rows[0].Field<int>(0);
                }
                else
                {
                    this.MsgError = Qry.MSG_Error;
                    pCodigo = -1;
                }


                return pCodigo;

            }
            catch (Exception e)
            {
                Metodos.Save_Msg(this, e.Message, "Next_Identity");
                this.MsgError = e.Message;
                return -1;
            }
        }

        #endregion

    }
}

/*
 * Reads and writes rows of the Pl_RangosRenta table through the query builders of the data-access
 * layer. The current row is kept in Cols and a full listing in ColsList. Each write method
 * (Guardar, Modificar, Eliminar) builds one statement from the values already placed in Cols and
 * runs it on the connection of the inherited transaction. On failure it logs through
 * Metodos.Save_Msg, copies the text into MsgError and returns false instead of throwing. The read
 * methods load their result into the inherited _Data set and map rows through Record_Col, which
 * itself reassigns Cols. So a caller fills Cols before a write and reads Cols or ColsList after a
 * read.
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
    public class TRangosRenta : TManagerTable
    {
        /// <summary>
        /// Shared record: the write methods take their values from it, and Record_Col overwrites it
        /// for every row it maps.
        /// </summary>
        public TRegRangosRenta Cols { get; set; }
        public List<TRegRangosRenta> ColsList { get; set; }
        
        //Constructor
        public TRangosRenta(Acceso_Generico pConexion) : base(pConexion)
        {
            Cols = new TRegRangosRenta();

            ColsList = new List<TRegRangosRenta>();

            this.MsgError = "";
        }

        /// <summary>
        /// Updates the row whose Consecutivo equals Cols.Consecutivo and writes every other column,
        /// including Desde, so Cols.Consecutivo must already be set (for example by ListKey) before
        /// the call.
        /// </summary>
        public bool Modificar()
        {
            try
            {
                bool pIsOK = true;

                TUpdate lqry = new TUpdate(this._Transaccion.Conexion);
                lqry.Table = "Pl_RangosRenta";

lqry.SetValue( "Hasta", new TValue(Cols.Hasta) );
lqry.SetValue( "Porcentaje", new TValue(Cols.Porcentaje) );
lqry.SetValue( "Base", new TValue(Cols.Base) );
lqry.SetValue( "Exceso", new TValue(Cols.Exceso) );
lqry.SetValue( "Usuario_Modifica", new TValue(Cols.Usuario_Modifica) );
// The modification stamp comes from TGetDate rather than from Cols.Usuario_Fecha_Actualiza, so a
// value a caller sets there is not written.
lqry.SetValue( "Usuario_Fecha_Actualiza", new TGetDate() );
lqry.SetValue( "Desde", new TValue(Cols.Desde) );
 lqry.Where(new TField("Consecutivo"),OperadoresFiltros.Igual ,new TValue(Cols.Consecutivo));
            
                // A false from Execute and a thrown exception end the same way: the message is
                // logged, stored in MsgError and false is returned.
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
        /// Filters the delete on Desde alone rather than on Consecutivo, so every row whose Desde
        /// equals Cols.Desde matches.
        /// </summary>
        public bool Eliminar()
        {
            try
            {
                bool pIsOK = true;

                TDelete lqry = new TDelete(this._Transaccion.Conexion);

                lqry.Table = "Pl_RangosRenta";
lqry.Where(new TField("Desde"),OperadoresFiltros.Igual ,new TValue(Cols.Desde));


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
        /// Fetches the row whose Consecutivo equals Cols.Consecutivo. A match replaces Cols and
        /// returns true; no match logs a not-found message and returns false.
        /// </summary>
        public bool ListKey()
        {
            try
            {
                var regCampos = new TRegRangosRenta();

                var lqry = new TQuery(this._Transaccion.Conexion);

 lqry.Selected(new TField("A", "Desde")); 
lqry.Selected(new TField("A", "Hasta")); 
lqry.Selected(new TField("A", "Porcentaje")); 
lqry.Selected(new TField("A", "Base")); 
lqry.Selected(new TField("A", "Exceso")); 
lqry.Selected(new TField("A", "Usuario_Modifica")); 
lqry.Selected(new TField("A", "Usuario_Fecha_Actualiza")); 
lqry.Selected(new TField("A", "Consecutivo")); 
 lqry.From(new TFrom("Pl_RangosRenta", "A", true)  ); 
 lqry.Where(new TField("A", "Consecutivo"),OperadoresFiltros.Igual ,new TValue(Cols.Consecutivo));
          



 if (lqry.Open())
                {
                    if (lqry.RowCount > 0)
                    {

                        this._Eof = false;

                        this.Clear();

                        // Record_Load reads Tables[0], which is why the query result is added
                        // right after Clear.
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
        /// Inserts a new row from Cols. Consecutivo is not part of the insert, so any value in
        /// Cols.Consecutivo is ignored here.
        /// </summary>
        public bool Guardar()
        {
            try
            {
                bool pIsOk = true;

                TInsert Qry = new TInsert(this._Transaccion.Conexion);
                Qry.Table = "Pl_RangosRenta";
Qry.Into("Desde",  new TValue(Cols.Desde) );
Qry.Into("Hasta",  new TValue(Cols.Hasta) );
Qry.Into("Porcentaje",  new TValue(Cols.Porcentaje) );
Qry.Into("Base",  new TValue(Cols.Base) );
Qry.Into("Exceso",  new TValue(Cols.Exceso) );
Qry.Into("Usuario_Modifica",  new TValue(Cols.Usuario_Modifica) );
Qry.Into("Usuario_Fecha_Actualiza",  new TGetDate() );
 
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
        /// Reads every row of Pl_RangosRenta, with no Where clause, into ColsList. An empty table
        /// sets MsgError without calling Save_Msg, unlike the other failure paths.
        /// </summary>
        public bool Listar(ParamFilter pParam)
        {
            try
            {
                var regCampos = new List<TRegRangosRenta>();

                var lqry = new TQuery(this._Transaccion.Conexion);
 lqry.Selected(new TField("A", "Desde")); 
lqry.Selected(new TField("A", "Hasta")); 
lqry.Selected(new TField("A", "Porcentaje")); 
lqry.Selected(new TField("A", "Base")); 
lqry.Selected(new TField("A", "Exceso")); 
lqry.Selected(new TField("A", "Usuario_Modifica")); 
lqry.Selected(new TField("A", "Usuario_Fecha_Actualiza")); 
lqry.Selected(new TField("A", "Consecutivo")); 
 lqry.From(new TFrom("Pl_RangosRenta", "A", true)  ); 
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

        #region "Metodos"
        /// <summary>
        /// Empties ColsList first, so calling Listar twice on the same object leaves no duplicate
        /// rows in the list.
        /// </summary>
        private void Record_Load_List()
        {
            this.ColsList.Clear();
            // Each row goes through Record_Col, which also reassigns Cols. After a listing of
            // three rows, ColsList holds three records and Cols equals the third.
            foreach (DataRow item in this._Data.Tables[0].Rows)
            {
                var newCol = new TRegRangosRenta();

                newCol = this.Record_Col(item);

                this.ColsList.Add(newCol);
            }
        }

        /// <summary>
        /// Maps only the first row of the first table. ListKey filters on Consecutivo, so that row
        /// is the one requested.
        /// </summary>
        private void Record_Load()
        {
            Cols = new TRegRangosRenta();

            Cols = this.Record_Col(this._Data.Tables[0].Rows[0]);

        }
       
        /// <summary>
        /// Field&lt;decimal&gt;, Field&lt;int&gt; and Field&lt;DateTime&gt; throw on a database
        /// null, so a null in any of those columns surfaces as an exception in the calling ListKey
        /// or Listar, which logs it and returns false. Field&lt;string&gt; accepts null for
        /// Usuario_Modifica. The object returned is the same one now stored in Cols.
        /// </summary>
        private TRegRangosRenta Record_Col(DataRow pItem)
        {
            Cols = new TRegRangosRenta();

Cols.Desde = pItem.Field<decimal>( "Desde" ); 
Cols.Hasta = pItem.Field<decimal>( "Hasta" ); 
Cols.Porcentaje = pItem.Field<decimal>( "Porcentaje" ); 
Cols.Base = pItem.Field<decimal>( "Base" ); 
Cols.Exceso = pItem.Field<decimal>( "Exceso" ); 
Cols.Usuario_Modifica = pItem.Field<string>( "Usuario_Modifica" ); 
Cols.Usuario_Fecha_Actualiza = pItem.Field<DateTime>( "Usuario_Fecha_Actualiza" ); 
Cols.Consecutivo = pItem.Field<int>( "Consecutivo" ); 


            return Cols;
        }

        /// <summary>
        /// Runs the stored procedure PL_Consecutivo and returns the int in the first column of its
        /// first row; if the procedure yields a single row holding 15, the result is 15. A return
        /// of -1 signals failure, with the reason in MsgError. An empty result makes Rows[0] throw,
        /// which the catch also turns into -1.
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
                    Qry.Data.TableName = "Consecutivo";
                    // DataTableCollection rejects a second table with the same name, so an earlier
                    // Consecutivo result is removed first. Without this, a second call would throw
                    // and return -1.
                    if (this._Data.Tables.Contains("Consecutivo"))
                        this._Data.Tables.Remove("Consecutivo");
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

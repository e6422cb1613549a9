/*
 * Reads, inserts, updates and deletes rows of the PL_Sicere table, each identified by Empresa,
 * Empleado, Ano, Mes and Linea, by building query objects on the connection of the inherited
 * _Transaccion. Cols is the shared working record: writes take their values from it, and reads
 * load the result into the inherited _Data, then copy rows into Cols or ColsList. Guardar numbers
 * a new row through GetNext_Identity before inserting it, so callers fill every key column except
 * Linea. Public methods catch failures, log them through Metodos.Save_Msg, store the text in
 * MsgError and return false instead of throwing.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using WELVAVEX.AccesoTablas;
using System.Data;
using WELVAVEX.Mensajes;

namespace WELVAVEX.Planillas
{
    /// <summary>
    /// Relies on the base class for _Transaccion, _Data, _Eof, Clear and MsgError; the constructor
    /// hands the connection to the base, so it must be set before any query method runs.
    /// </summary>
    public class TSicere : TManagerTable
    {

       #region Variables
       /// <summary>
       /// Current record: input for Guardar, Modificar, Eliminar, ListKey and GetNext_Identity, and
       /// output of the read methods. Record_Col overwrites it as a side effect on every row it
       /// converts.
       /// </summary>
       public TRegSicere Cols { get; set; }
       /// <summary>
       /// Filled only by Listar, with one record per row read; it is cleared and rebuilt on each
       /// successful call.
       /// </summary>
       public List<TRegSicere> ColsList { get; set; }
       #endregion Variables



       #region Constructor
       public TSicere(Acceso_Generico pConexion)
            :base(pConexion)
        {
            this.Cols = new TRegSicere();
            this.ColsList = new List<TRegSicere>();
            this.MsgError = "";
        }
       #endregion

       #region Metodo Guardar

       /// <summary>
       /// Updates every non-key column of the row matching all five key values in Cols. The key
       /// columns appear only in the WHERE clause, so this method cannot move a row to another
       /// employee, period or line.
       /// </summary>
       public  Boolean Modificar() 
        {
            try
            {
                Boolean mRes = true;

                TUpdate mQryUp = new TUpdate(this._Transaccion.Conexion);
                mQryUp.Table = "PL_Sicere";
                mQryUp.SetValue("OrdenCambio", new TValue(this.Cols.OrdenCambio));
                mQryUp.SetValue("TipoCambio", new TValue(this.Cols.TipoCambio));
                mQryUp.SetValue("NumJornada", new TValue(this.Cols.NumJornada));
                mQryUp.SetValue("ClaseJornada", new TValue(this.Cols.ClaseJornada));
                mQryUp.SetValue("CodigoCambio", new TValue(this.Cols.CodigoCambio));
                mQryUp.SetValue("Desde", new TValue(this.Cols.Desde));
                mQryUp.SetValue("Hasta", new TValue(this.Cols.Hasta));
                mQryUp.SetValue("TipoSeguro", new TValue(this.Cols.TipoSeguro));
                mQryUp.SetValue("TipoIdentificacion", new TValue(this.Cols.TipoIdentificacion));
                mQryUp.SetValue("Identificacion", new TValue(this.Cols.Identificacion));
                mQryUp.SetValue("Salario", new TValue(this.Cols.Salario));
                mQryUp.Where(new TField("Empresa"), OperadoresFiltros.Igual, new TValue(this.Cols.Empresa));
                mQryUp.Where(new TField("Empleado"), OperadoresFiltros.Igual, new TValue(this.Cols.Empleado));
                mQryUp.Where(new TField("Ano"), OperadoresFiltros.Igual, new TValue(this.Cols.Ano));
                mQryUp.Where(new TField("Mes"), OperadoresFiltros.Igual, new TValue(this.Cols.Mes));
                mQryUp.Where(new TField("Linea"), OperadoresFiltros.Igual, new TValue(this.Cols.Linea));


                // A failed execution is both logged and copied into MsgError, so callers can show
                // the query's own error text.
                if (!mQryUp.Execute())
                {
                    Metodos.Save_Msg(this, mQryUp.MSG_Error, MethodBase.GetCurrentMethod().Name);
                    this.MsgError = mQryUp.MSG_Error;
                    mRes = false;
                }

                return mRes;
            }
            catch (Exception Ex)
            {
                Metodos.Save_Msg(this, Ex.Message, MethodBase.GetCurrentMethod().Name);
                this.MsgError = Ex.Message;
                return false;
            }
        }

       #endregion

       #region Metodo Eliminar

       /// <summary>
       /// Deletes the single row matching all five key values in Cols. No other column of Cols is
       /// used.
       /// </summary>
       public Boolean Eliminar()
       {
            try
            {
                Boolean mRes = true;

                TDelete mQry = new TDelete(this._Transaccion.Conexion);
                mQry.Table = "PL_Sicere";
                mQry.Where(new TField("Empresa"), OperadoresFiltros.Igual, new TValue(this.Cols.Empresa));
                mQry.Where(new TField("Empleado"), OperadoresFiltros.Igual, new TValue(this.Cols.Empleado));
                mQry.Where(new TField("Ano"), OperadoresFiltros.Igual, new TValue(this.Cols.Ano));
                mQry.Where(new TField("Mes"), OperadoresFiltros.Igual, new TValue(this.Cols.Mes));
                mQry.Where(new TField("Linea"), OperadoresFiltros.Igual, new TValue(this.Cols.Linea));

                if (!mQry.Execute())
                {
                    Metodos.Save_Msg(this, mQry.MSG_Error, MethodBase.GetCurrentMethod().Name);
                    this.MsgError = mQry.MSG_Error;
                    mRes = false;
                }

                return mRes;
            }
            catch (Exception Ex)
            {
                Metodos.Save_Msg(this, Ex.Message, MethodBase.GetCurrentMethod().Name);
                this.MsgError = Ex.Message;
                return false;
            }
       }

       #endregion

       #region Metodo ListKey
  
       /// <summary>
       /// Loads one row by the full key held in Cols, joined to its employee to add NomCompleto. On
       /// success Cols is replaced by the row read, including values the caller did not set.
       /// </summary>
       public Boolean ListKey()
       {
             try
             {
                TRegSicere vEmpresaTemp = new TRegSicere();
                // Being an inner join, a PL_Sicere row whose Empresa and Empleado have no match in
                // Pl_Empleados is never returned, even when its key matches exactly.
                TJoin mJoin = new TJoin(TTipoJoin.Inner, "Pl_Empleados", "E");
                mJoin.Where(new TField("E", "Empresa"), OperadoresFiltros.Igual, new TField("A", "Empresa"));
                mJoin.Where(new TField("E", "Empleado"), OperadoresFiltros.Igual, new TField("A", "Empleado"));

                TQuery mQry = new TQuery(this._Transaccion.Conexion);

                mQry.Selected(new TField("A", "Empresa"));
                mQry.Selected(new TField("A", "Empleado"));
                mQry.Selected(new TField("A", "Ano"));
                mQry.Selected(new TField("A", "Mes"));
                mQry.Selected(new TField("A", "Linea"));
                mQry.Selected(new TField("A", "OrdenCambio"));
                mQry.Selected(new TField("A", "TipoCambio"));
                mQry.Selected(new TField("A", "NumJornada"));
                mQry.Selected(new TField("A", "ClaseJornada"));
                mQry.Selected(new TField("A", "CodigoCambio"));
                mQry.Selected(new TField("A", "Desde"));
                mQry.Selected(new TField("A", "Hasta"));
                mQry.Selected(new TField("A", "TipoSeguro"));
                mQry.Selected(new TField("A", "TipoIdentificacion"));
                mQry.Selected(new TField("A", "Identificacion"));
                mQry.Selected(new TField("A", "Salario"));
                // NomCompleto is built in the query by trimming Apellido1, Apellido2 and Nombre
                // and concatenating them with the " " argument. Record_Col reads it by that alias,
                // so the alias must stay in step.
                mQry.Selected(new TConcat(
                                new TConcat(
                                    new TTrim(new TField("E", "Apellido1")),
                                    new TTrim(new TField("E", "Apellido2")),
                                         " "
                                    ),
                                    new TTrim(new TField("E", "Nombre")),
                                    "NomCompleto", " "
                                    )
                              );


                mQry.From(new TFrom("PL_Sicere", "A", true));
                mQry.From(mJoin);

                mQry.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(this.Cols.Empresa));
                mQry.Where(new TField("A", "Empleado"), OperadoresFiltros.Igual, new TValue(this.Cols.Empleado));
                mQry.Where(new TField("A", "Ano"), OperadoresFiltros.Igual, new TValue(this.Cols.Ano));
                mQry.Where(new TField("A", "Mes"), OperadoresFiltros.Igual, new TValue(this.Cols.Mes));
                mQry.Where(new TField("A", "Linea"), OperadoresFiltros.Igual, new TValue(this.Cols.Linea));
                               

                // Open failing means the query itself did not run; an empty result is handled
                // separately below, with a fixed text saved to the log.
                if (mQry.Open())
                {

                    if (mQry.RowCount > 0)
                    {
                        this._Eof = false;
                        this.Clear();
                        // Record_Load reads Tables[0], so Clear runs first and the query result is
                        // then added as the table that gets read.
                        this._Data.Tables.Add(mQry.Data);
                        this.Record_Load();
                        return true;
                    }
                    else
                    {
                        Metodos.Save_Msg(this, "No se encontró el registro", MethodBase.GetCurrentMethod().Name);
                        this.MsgError = mQry.MSG_Error;
                        return false;
                    }
                }
                else
                {
                    Metodos.Save_Msg(this, mQry.MSG_Error, MethodBase.GetCurrentMethod().Name);
                    this.MsgError = mQry.MSG_Error;
                    return false;
                }
	        }
            catch (Exception Ex)
	        {   
                Metodos.Save_Msg(this, Ex.Message, MethodBase.GetCurrentMethod().Name);
		        this.MsgError = Ex.Message;
                return false;
	        }
       }

       #endregion

       #region Metodo Guardar

       /// <summary>
       /// Inserts Cols as a new row. Linea is always recomputed, so any value the caller put in
       /// Cols.Linea is ignored.
       /// </summary>
       public Boolean Guardar()
        {
            try
            {
                Boolean mRes = true;

                TInsert mQry = new TInsert(this._Transaccion.Conexion);
                // The computed line is written back into Cols, so after a successful insert the
                // caller can read the new key from Cols.Linea.
                this.Cols.Linea = this.GetNext_Identity(this.Cols);

                mQry.Table = "PL_Sicere";

                mQry.Into("Empresa", new TValue(this.Cols.Empresa));
                mQry.Into("Empleado", new TValue(this.Cols.Empleado));
                mQry.Into("Ano", new TValue(this.Cols.Ano));
                mQry.Into("Mes", new TValue(this.Cols.Mes));
                mQry.Into("Linea", new TValue(this.Cols.Linea));
                mQry.Into("OrdenCambio", new TValue(this.Cols.OrdenCambio));
                mQry.Into("TipoCambio", new TValue(this.Cols.TipoCambio));
                mQry.Into("NumJornada", new TValue(this.Cols.NumJornada));
                mQry.Into("ClaseJornada", new TValue(this.Cols.ClaseJornada));
                mQry.Into("CodigoCambio", new TValue(this.Cols.CodigoCambio));
                mQry.Into("Desde", new TValue(this.Cols.Desde));
                mQry.Into("Hasta", new TValue(this.Cols.Hasta));
                mQry.Into("TipoSeguro", new TValue(this.Cols.TipoSeguro));
                mQry.Into("TipoIdentificacion", new TValue(this.Cols.TipoIdentificacion));
                mQry.Into("Identificacion", new TValue(this.Cols.Identificacion));
                mQry.Into("Salario", new TValue(this.Cols.Salario));

                if (!mQry.Execute())
                {
                    Metodos.Save_Msg(this, mQry.MSG_Error, MethodBase.GetCurrentMethod().Name);
                    this.MsgError = mQry.MSG_Error;
                    mRes = false;
                }

                return mRes;
            }
            catch (Exception Ex)
            {
                Metodos.Save_Msg(this, Ex.Message, MethodBase.GetCurrentMethod().Name);
                this.MsgError = Ex.Message;
                return false;
            }
        }
        #endregion

       #region Metodo Listar

       /// <summary>
       /// Lists rows joined to their employees, filtered only by the parameters that are above
       /// zero. Every filter is optional, so with all of them at zero the query returns every row
       /// of the table.
       /// </summary>
       public  Boolean Listar(ParamFilter pParam)
        {
            try
            {
                List<TRegSicere> mList = new List<TRegSicere>();

                TJoin mJoin = new TJoin(TTipoJoin.Inner, "Pl_Empleados", "E");
                mJoin.Where(new TField("E", "Empresa"), OperadoresFiltros.Igual, new TField("A", "Empresa"));
                mJoin.Where(new TField("E", "Empleado"), OperadoresFiltros.Igual, new TField("A", "Empleado"));

                TQuery mQry = new TQuery(this._Transaccion.Conexion);

                mQry.Selected(new TField("A", "Empresa"));
                mQry.Selected(new TField("A", "Empleado"));
                mQry.Selected(new TField("A", "Ano"));
                mQry.Selected(new TField("A", "Mes"));
                mQry.Selected(new TField("A", "Linea"));
                mQry.Selected(new TField("A", "OrdenCambio"));
                mQry.Selected(new TField("A", "TipoCambio"));
                mQry.Selected(new TField("A", "NumJornada"));
                mQry.Selected(new TField("A", "ClaseJornada"));
                mQry.Selected(new TField("A", "CodigoCambio"));
                mQry.Selected(new TField("A", "Desde"));
                mQry.Selected(new TField("A", "Hasta"));
                mQry.Selected(new TField("A", "TipoSeguro"));
                mQry.Selected(new TField("A", "TipoIdentificacion"));
                mQry.Selected(new TField("A", "Identificacion"));
                mQry.Selected(new TField("A", "Salario"));
                mQry.Selected(new TConcat(
                                new TConcat(
                                    new TTrim(new TField("E", "Apellido1")),
                                    new TTrim(new TField("E", "Apellido2")),
                                         " "
                                    ),
                                    new TTrim(new TField("E", "Nombre")),
                                    "NomCompleto", " "
                                    )
                              );


                mQry.From(new TFrom("PL_Sicere", "A", true));
                mQry.From(mJoin);

                // A value of zero, or less, means no condition on that column. For example,
                // Empresa 3 with Mes 0 returns every month for company 3.
                if (pParam.Empresa > 0)
                {
                    mQry.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(pParam.Empresa));
                }

                if (pParam.Empleado > 0)
                {
                    mQry.Where(new TField("A", "Empleado"), OperadoresFiltros.Igual, new TValue(pParam.Empleado));
                }
                else
                {
                    //Si no me indica que mande filtro, no mando nada
                }

                //Si no me indica que mande filtro, no mando nada
                if (pParam.Anno > 0)
                {
                    mQry.Where(new TField("A", "Ano"), OperadoresFiltros.Igual, new TValue(pParam.Anno));
                }

                //Si no me indica que mande filtro, no mando nada
                if (pParam.Mes > 0)
                {
                    mQry.Where(new TField("A", "Mes"), OperadoresFiltros.Igual, new TValue(pParam.Mes));
                }

                if (pParam.Id > 0)
                {
                    mQry.Where(new TField("A", "Linea"), OperadoresFiltros.Igual, new TValue(pParam.Id));
                }
                else
                {
                    //Si no me indica que mande filtro, no mando nada
                }

                // Sorting uses the computed alias, so rows come out alphabetically by the
                // concatenated surnames and name, not by key.
                mQry.OrdenBy("", "NomCompleto", TipoOrden.Ascendente);

                if (mQry.Open())
                {

                    // An empty result counts as a failure for the caller, but unlike ListKey
                    // nothing is logged; only MsgError is set.
                    if (mQry.RowCount > 0)
                    {
                        this._Eof = false;
                        this.Clear();
                        this._Data.Tables.Add(mQry.Data);
                        // ColsList is filled anew, and Cols is left holding the last row read.
                        this.Record_Load_List();
                        return true;
                    }
                    else
                    {
                        // ColsList and _Data are not touched on this path, so they still hold
                        // whatever an earlier successful call left there.
                        this.MsgError = "No hay datos por mostrar";
                        return false;
                    }
                }
                else
                {
                    Metodos.Save_Msg(this, mQry.MSG_Error, MethodBase.GetCurrentMethod().Name);
                    this.MsgError = mQry.MSG_Error;
                    return false;
                }
            }
            catch (Exception Ex)
            {
                Metodos.Save_Msg(this, Ex.Message, MethodBase.GetCurrentMethod().Name);
                this.MsgError = Ex.Message;
                return false;
            }
       }

       #endregion

       #region Private Metodos

       
       /// <summary>
       /// Converts each row of the first table in _Data, in query order. Because Record_Col returns
       /// a fresh object each time, the list entries are distinct records.
       /// </summary>
       private void Record_Load_List()
       {        
               this.ColsList.Clear();
               foreach (DataRow mItem in this._Data.Tables[0].Rows)
               {
                   TRegSicere mReg = new TRegSicere();
                   mReg = this.Record_Col(mItem);
                   this.ColsList.Add(mReg);
               }
       }

       /// <summary>
       /// Assumes Tables[0] has at least one row; ListKey only calls it after checking RowCount.
       /// </summary>
       private void Record_Load()
       {
                    this.Cols = new TRegSicere();
                    this.Cols = Record_Col(this._Data.Tables[0].Rows[0]);
       }

       /// <summary>
       /// Copies one DataRow into a new TRegSicere, which becomes both Cols and the return value.
       /// Every listed column must be present in the row, so the SELECT lists above must include
       /// them all.
       /// </summary>
       private TRegSicere Record_Col(DataRow pItem)
       {

                   this.Cols = new TRegSicere();

                   // Field<T> with a value type such as int, DateTime or Decimal throws on a
                   // database null; the exception reaches the public method's catch, which then
                   // returns false. String columns simply come back as null.
                   this.Cols.Empresa = pItem.Field<int>("Empresa");
                   this.Cols.Empleado = pItem.Field<int>("Empleado");
                   this.Cols.Ano = pItem.Field<int>("Ano");
                   this.Cols.Mes = pItem.Field<int>("Mes");
                   this.Cols.Linea = pItem.Field<int>("Linea");
                   this.Cols.OrdenCambio = pItem.Field<int>("OrdenCambio");
                   this.Cols.TipoCambio = pItem.Field<String>("TipoCambio");
                   this.Cols.NumJornada = pItem.Field<String>("NumJornada");
                   this.Cols.ClaseJornada = pItem.Field<String>("ClaseJornada");
                   this.Cols.CodigoCambio = pItem.Field<String>("CodigoCambio");
                   this.Cols.Desde = pItem.Field<DateTime>("Desde");
                   this.Cols.Hasta = pItem.Field<DateTime>("Hasta");
                   this.Cols.TipoSeguro = pItem.Field<String>("TipoSeguro");
                   this.Cols.TipoIdentificacion = pItem.Field<int>("TipoIdentificacion");
                   this.Cols.Identificacion = pItem.Field<String>("Identificacion");
                   this.Cols.Salario = pItem.Field<Decimal>("Salario");
                   this.Cols.NomCompleto = pItem.Field<String>("NomCompleto");
                   
                return this.Cols;
       }

       /// <summary>
       /// Returns one more than the highest Linea already stored for the Empresa, Empleado, Ano and
       /// Mes taken from Cols, so numbering restarts for each employee and month. The pSicere
       /// argument is not read.
       /// </summary>
       public int GetNext_Identity(TRegSicere pSicere)
        {
            int vRes = -1;

            TRegSicere vTemp = new TRegSicere();
            TQuery mQry = new TQuery(this._Transaccion.Conexion);
            // MAX over no rows still yields one row with a null value, which is why the null check
            // below sees the first-line case rather than an empty result.
            mQry.Selected(new TMax(new TField("A", "Linea"), "Maximo"));
            mQry.From(new TFrom("Pl_Sicere", "A", true));
            mQry.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(this.Cols.Empresa));
            mQry.Where(new TField("A", "Empleado"), OperadoresFiltros.Igual, new TValue(this.Cols.Empleado));
            mQry.Where(new TField("A", "Ano"), OperadoresFiltros.Igual, new TValue(this.Cols.Ano));
            mQry.Where(new TField("A", "Mes"), OperadoresFiltros.Igual, new TValue(this.Cols.Mes));

            if (mQry.Open())
            {
               if (mQry.Data.Rows[0].IsNull("Maximo"))
               {
                   vRes = 1;

               }
               else
               {
                   // Gaps left by deleted lines are not reused, since only the maximum is taken.
                   vRes = mQry.Data.Rows[0].Field<Int32>("Maximo");
                   vRes++;
               }

            }
            else
            {
                // When the query cannot run, the result stays -1 and the error is left in
                // MsgError; no exception is raised here.
                Metodos.Save_Msg(this, mQry.MSG_Error, "List");
                this.MsgError = mQry.MSG_Error;
            }

            return vRes;

        }


       #endregion

    }
}

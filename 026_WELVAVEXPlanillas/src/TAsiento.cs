/*
 * Reads and writes rows of PL_Asiento through query builders on the connection in _Transaccion.
 * Each row is identified by the five-part key Empresa, TipoPlanilla, NumNomina, Mes and Ano. Cols
 * carries the key and values into Guardar, Modificar, ModificarEstado and Eliminar, and receives
 * the single row loaded by ListKey; Listar appends filtered rows to ColsList. Both read paths
 * select two computed text columns, StrEstado and AsientoContaStr, which Record_Col requires.
 * Failures return false, put the text in MsgError and are mostly logged through Metodos.Save_Msg.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using WELVAVEX.Mensajes;
using WELVAVEX.AccesoTablas;
using System.Data;
using System.Data.Common;

namespace WELVAVEX.Planillas
{
    public class TAsiento : TManagerTable
    {
        #region Variablos o propiedatos 

        /// <summary>
        /// Current record: it supplies the key and values to the write methods and receives the
        /// output of ListKey. Record_Col also replaces it with each row it maps, so after Listar it
        /// holds the last row.
        /// </summary>
        public TRegAsiento Cols { get; set; }
        /// <summary>
        /// Result list for Listar, which appends one record per returned row through
        /// Record_Load_List.
        /// </summary>
        public List<TRegAsiento> ColsList { get; set; }
        #endregion

        #region Constructor
        /// <summary>
        /// Starts with an empty record, an empty list and an empty MsgError, so callers can fill
        /// Cols before calling a write method.
        /// </summary>
        public TAsiento(Acceso_Generico pConexion) : base(pConexion)
        {
            Cols = new TRegAsiento();
            ColsList = new List<TRegAsiento>();
            MsgError = "";
        }
        #endregion

        #region metodos noatomicos
        /// <summary>
        /// Rewrites every non-key column from Cols on the row matched by all five key fields:
        /// FechaCreacion, Desde, Hasta, Estado, ConsecutivoUnico and AsientoConta. Each key field
        /// adds an equality condition, so a key field left at its default of 0 matches only rows
        /// that hold 0 there.
        /// </summary>
        public bool Modificar()
        {
            try
            {
                bool resultado = true;
                TUpdate consulta = new TUpdate(_Transaccion.Conexion);
                consulta.Table = "PL_Asiento";
                consulta.SetValue("FechaCreacion", new TValue(Cols.FechaCreacion));
                consulta.SetValue("Desde", new TValue(Cols.Desde));
                consulta.SetValue("Hasta", new TValue(Cols.Hasta));
                consulta.SetValue("Estado", new TValue(Cols.Estado));
                consulta.SetValue("ConsecutivoUnico", new TValue(Cols.ConsecutivoUnico));
                consulta.SetValue("AsientoConta", new TValue(Cols.AsientoConta));
                consulta.Where(new TField("Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));
                consulta.Where(new TField("TipoPlanilla"), OperadoresFiltros.Igual, new TValue(Cols.TipoPlanilla));
                consulta.Where(new TField("NumNomina"), OperadoresFiltros.Igual, new TValue(Cols.NumNomina));
                consulta.Where(new TField("Mes"), OperadoresFiltros.Igual, new TValue(Cols.Mes));
                consulta.Where(new TField("Ano"), OperadoresFiltros.Igual, new TValue(Cols.Ano));

                if (consulta.Execute() == false)
                {
                    Metodos.Save_Msg(this, consulta.MSG_Error, "Modificar");
                    MsgError = consulta.MSG_Error;
                    resultado = false;
                }
                return resultado;
            }
            catch (Exception ex)
            {
                Metodos.Save_Msg(this, ex.Message, "Modificar");
                MsgError = ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Uses the same five-field key match as Modificar but writes only Estado, leaving dates,
        /// ConsecutivoUnico and AsientoConta untouched in the row.
        /// </summary>
        public bool ModificarEstado()
        {
            try
            {
                bool resultado = true;
                TUpdate consulta = new TUpdate(_Transaccion.Conexion);
                consulta.Table = "PL_Asiento";
                consulta.SetValue("Estado", new TValue(Cols.Estado));
                consulta.Where(new TField("Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));
                consulta.Where(new TField("TipoPlanilla"), OperadoresFiltros.Igual, new TValue(Cols.TipoPlanilla));
                consulta.Where(new TField("NumNomina"), OperadoresFiltros.Igual, new TValue(Cols.NumNomina));
                consulta.Where(new TField("Mes"), OperadoresFiltros.Igual, new TValue(Cols.Mes));
                consulta.Where(new TField("Ano"), OperadoresFiltros.Igual, new TValue(Cols.Ano));

                if (consulta.Execute() == false)
                {
                    Metodos.Save_Msg(this, consulta.MSG_Error, "ModificarEstado");
                    MsgError = consulta.MSG_Error;
                    resultado = false;
                }
                return resultado;
            }
            catch (Exception ex)
            {
                Metodos.Save_Msg(this, ex.Message, "ModificarEstado");
                MsgError = ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Deletes the row matching the five key fields in Cols; the other fields of Cols are not
        /// read.
        /// </summary>
        public bool Eliminar()
        {
            try
            {
                bool resultado = true;
                TDelete consulta = new TDelete(_Transaccion.Conexion);
                consulta.Table = "PL_Asiento";
                consulta.Where(new TField("Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));
                consulta.Where(new TField("TipoPlanilla"), OperadoresFiltros.Igual, new TValue(Cols.TipoPlanilla));
                consulta.Where(new TField("NumNomina"), OperadoresFiltros.Igual, new TValue(Cols.NumNomina));
                consulta.Where(new TField("Mes"), OperadoresFiltros.Igual, new TValue(Cols.Mes));
                consulta.Where(new TField("Ano"), OperadoresFiltros.Igual, new TValue(Cols.Ano));

                if (consulta.Execute() == false)
                {
                    Metodos.Save_Msg(this, consulta.MSG_Error, "Eliminar");
                    MsgError = consulta.MSG_Error;
                    resultado = false;
                }
                return resultado;
            }
            catch (Exception ex)
            {
                Metodos.Save_Msg(this, ex.Message, "Eliminar");
                MsgError = ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Loads one row by the full five-part key into Cols. It selects the same columns as
        /// Listar, so that Record_Col finds every column it reads.
        /// </summary>
        public bool ListKey()
        {
            try
            {
                TRegAsiento regTemp = new TRegAsiento();

                // StrEstado is a computed label column derived from the Estado codes. Record_Col
                // reads StrEstado by name, so it must stay in the select list.
                TCase strEstado = new TCase(new TField("A", "Estado"), new TValue(""), "StrEstado");
                strEstado.AddWhen(new TValue("E"), new TValue("Enviado"));
                strEstado.AddWhen(new TValue("P"), new TValue("Pendiente"));
                strEstado.AddWhen(new TValue("N"), new TValue("Nulo"));

                TQuery consulta = new TQuery(_Transaccion.Conexion);
                consulta.Selected(new TField("A", "Empresa"));
                consulta.Selected(new TField("A", "TipoPlanilla"));
                consulta.Selected(new TField("A", "NumNomina"));
                consulta.Selected(new TField("A", "FechaCreacion"));
                consulta.Selected(new TField("A", "Desde"));
                consulta.Selected(new TField("A", "Hasta"));
                consulta.Selected(new TField("A", "Estado"));
                consulta.Selected(new TField("A", "ConsecutivoUnico"));
                consulta.Selected(new TField("A", "AsientoConta"));
                consulta.Selected(new TField("A", "Mes"));
                consulta.Selected(new TField("A", "Ano"));
                consulta.Selected(strEstado);
                // AsientoContaStr is selected here as a constant empty value. Record_Col reads
                // that column by name, and mapping would throw if it were missing.
                consulta.Selected(new TValue("", "AsientoContaStr"));
                consulta.From(new TFrom("PL_Asiento", "A"));
                consulta.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(Cols.Empresa));
                consulta.Where(new TField("A", "TipoPlanilla"), OperadoresFiltros.Igual, new TValue(Cols.TipoPlanilla));
                consulta.Where(new TField("A", "NumNomina"), OperadoresFiltros.Igual, new TValue(Cols.NumNomina));
                consulta.Where(new TField("A", "Mes"), OperadoresFiltros.Igual, new TValue(Cols.Mes));
                consulta.Where(new TField("A", "Ano"), OperadoresFiltros.Igual, new TValue(Cols.Ano));

                if (consulta.Open())
                {
                    if (consulta.RowCount > 0)
                    {
                        this._Eof = false;
                        this.Clear();
                        _Data.Tables.Add(consulta.Data);
                        Record_Load();
                        return true;
                    }
                    Metodos.Save_Msg(this, "No se encontró el registro", "ListKey");
                    MsgError = consulta.MSG_Error;
                    return false;
                }
                Metodos.Save_Msg(this, consulta.MSG_Error, "ListKey");
                MsgError = consulta.MSG_Error;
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
        /// Inserts a new row from Cols, including all five key fields. ConsecutivoUnico is not part
        /// of the insert, so its stored value is left to the database. Next_Identity is not called
        /// here.
        /// </summary>
        public bool Guardar()
        {
            try
            {
                bool resultado = true;
                TInsert consulta = new TInsert(_Transaccion.Conexion);
                consulta.Table = "PL_Asiento";
                consulta.Into("Empresa", new TValue(Cols.Empresa));
                consulta.Into("TipoPlanilla", new TValue(Cols.TipoPlanilla));
                consulta.Into("NumNomina", new TValue(Cols.NumNomina));
                consulta.Into("FechaCreacion", new TValue(Cols.FechaCreacion));
                consulta.Into("Desde", new TValue(Cols.Desde));
                consulta.Into("Hasta", new TValue(Cols.Hasta));
                consulta.Into("Estado", new TValue(Cols.Estado));
                consulta.Into("AsientoConta", new TValue(Cols.AsientoConta));
                consulta.Into("Mes", new TValue(Cols.Mes));
                consulta.Into("Ano", new TValue(Cols.Ano));

                if (consulta.Execute() == false)
                {
                    Metodos.Save_Msg(this, consulta.MSG_Error, "Guardar");
                    MsgError = consulta.MSG_Error;
                    resultado = false;
                }
                return resultado;
            }
            catch (Exception ex)
            {
                Metodos.Save_Msg(this, ex.Message, "Guardar");
                MsgError = ex.Message;
                return false;
            }
        }
        #endregion

        #region Metodos Listar
        /// <summary>
        /// Lists entries sorted by NumNomina descending. A condition is added only for each filter
        /// that is set: Empresa, TipoPlanilla, NumNomina, Mes and Anno when greater than zero, and
        /// the creation-date range when both dates are set. With nothing set, every row is
        /// returned. An empty result returns false without logging.
        /// </summary>
        public bool Listar(ParamFilter pParam)
        {
            try
            {
                List<TRegAsiento> loResultado = new List<TRegAsiento>();

                TCase strEstado = new TCase(new TField("A", "Estado"), new TValue(""), "StrEstado");
                strEstado.AddWhen(new TValue("E"), new TValue("Enviado"));
                strEstado.AddWhen(new TValue("P"), new TValue("Pendiente"));
                strEstado.AddWhen(new TValue("N"), new TValue("Nulo"));

                TQuery consulta = new TQuery(_Transaccion.Conexion);
                consulta.Selected(new TField("A", "Empresa"));
                consulta.Selected(new TField("A", "TipoPlanilla"));
                consulta.Selected(new TField("A", "NumNomina"));
                consulta.Selected(new TField("A", "FechaCreacion"));
                consulta.Selected(new TField("A", "Desde"));
                consulta.Selected(new TField("A", "Hasta"));
                consulta.Selected(new TField("A", "Estado"));
                consulta.Selected(new TField("A", "ConsecutivoUnico"));
                consulta.Selected(new TField("A", "AsientoConta"));
                consulta.Selected(new TField("A", "Mes"));
                consulta.Selected(new TField("A", "Ano"));
                consulta.Selected(strEstado);

                // With strAsientoConta set, AsientoContaStr comes from the database function
                // dbo.FNumeroAsientoConta applied to AsientoConta; otherwise it is a constant
                // empty value. Either way the column exists for Record_Col.
                if (pParam.strAsientoConta == true)
                {
                    consulta.Selected(new TField("", "dbo.FNumeroAsientoConta (AsientoConta) ", "AsientoContaStr"));
                }
                else
                {
                    consulta.Selected(new TValue("", "AsientoContaStr"));
                }

                consulta.From(new TFrom("PL_Asiento", "A"));

                if (pParam.Empresa > 0)
                {
                    consulta.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(pParam.Empresa));
                }

                if (pParam.TipoPlanilla > 0)
                {
                    consulta.Where(new TField("A", "TipoPlanilla"), OperadoresFiltros.Igual, new TValue(pParam.TipoPlanilla));
                }

                if (pParam.NumNomina > 0)
                {
                    consulta.Where(new TField("A", "NumNomina"), OperadoresFiltros.Igual, new TValue(pParam.NumNomina));
                }

                // Both bounds must be later than the cutoff date in the code. A default DateTime
                // fails that check, so a range with only one date set is ignored entirely rather
                // than applied one-sided.
                if (pParam.FechaDesde.Date > new DateTime(1900, 1, 1) && pParam.FechaHasta.Date > new DateTime(1900, 1, 1))
                {
                    consulta.Where(new TField("A", "FechaCreacion"), OperadoresFiltros.MayorOIgual, new TValue(pParam.FechaDesde));
                    // The upper bound is exclusive and one day past FechaHasta. When FechaHasta is
                    // at midnight, every row created during that day still matches; a FechaHasta
                    // of 15:30 instead extends the range to 15:30 of the following day. FechaDesde
                    // keeps its time part, even though the check above looks only at its Date.
                    consulta.Where(new TField("A", "FechaCreacion"), OperadoresFiltros.Menor, new TValue(pParam.FechaHasta.AddDays(1)));
                }

                if (pParam.Mes > 0)
                {
                    consulta.Where(new TField("A", "Mes"), OperadoresFiltros.Igual, new TValue(pParam.Mes));
                }

                // The filter property is named Anno, while the column is Ano.
                if (pParam.Anno > 0)
                {
                    consulta.Where(new TField("A", "Ano"), OperadoresFiltros.Igual, new TValue(pParam.Anno));
                }

                consulta.OrdenBy("A","NumNomina", TipoOrden.Descendente);

                if (consulta.Open())
                {
                    if (consulta.RowCount > 0)
                    {
                        this._Eof = false;
                        this.Clear();
                        _Data.Tables.Add(consulta.Data);
                        Record_Load_List();
                        return true;
                    }
                    MsgError = "No hay datos por mostrar";
                    return false;
                }
                Metodos.Save_Msg(this, consulta.MSG_Error, "Listar");
                MsgError = consulta.MSG_Error;
                return false;
            }
            catch (Exception ex)
            {
                Metodos.Save_Msg(this, ex.Message, "Listar");
                MsgError = ex.Message;
                return false;
            }
        }
        #endregion

        #region Metodos Privados
        /// <summary>
        /// Maps every row of the first table in _Data and appends it to ColsList. Each Record_Col
        /// call also overwrites Cols.
        /// </summary>
        private void Record_Load_List()
        {
            foreach (DataRow item in _Data.Tables[0].Rows)
            {
                TRegAsiento regTemp = new TRegAsiento();
                regTemp = Record_Col(item);
                ColsList.Add(regTemp);
            }
        }

        /// <summary>
        /// Maps only row 0 of the first table. ListKey calls this only after RowCount &gt; 0, so
        /// that row exists.
        /// </summary>
        private void Record_Load()
        {
            Cols = new TRegAsiento();
            Cols = Record_Col(_Data.Tables[0].Rows[0]);
        }

        /// <summary>
        /// Creates a new TRegAsiento, assigns it to Cols and fills it from the row. Int and
        /// DateTime columns are read with Field&lt;T&gt; on non-nullable types, which throws on a
        /// database null; the string columns come back as null instead. Any such exception is
        /// caught in the calling method.
        /// </summary>
        private TRegAsiento Record_Col(DataRow pItem)
        {
            Cols = new TRegAsiento();
            Cols.Empresa = pItem.Field<int>("Empresa");
            Cols.TipoPlanilla = pItem.Field<int>("TipoPlanilla");
            Cols.NumNomina = pItem.Field<int>("NumNomina");
            Cols.FechaCreacion = pItem.Field<DateTime>("FechaCreacion");
            Cols.Desde = pItem.Field<DateTime>("Desde");
            Cols.Hasta = pItem.Field<DateTime>("Hasta");
            Cols.Estado = pItem.Field<string>("Estado");
            Cols.ConsecutivoUnico = pItem.Field<int>("ConsecutivoUnico");
            Cols.AsientoConta = pItem.Field<int>("AsientoConta");
            Cols.Mes = pItem.Field<int>("Mes");
            Cols.Ano = pItem.Field<int>("Ano");
            Cols.StrEstado = pItem.Field<string>("StrEstado");
            Cols.AsientoContaStr = pItem.Field<string>("AsientoContaStr");
            return Cols;
        }

        /// <summary>
        /// Runs the PL_Consecutivo stored procedure without parameters and returns the int in the
        /// first column of its first row, or -1 with MsgError set on failure. Nothing in this class
        /// calls it. The result table stays in _Data as Consecutivo. An empty result makes Rows[0]
        /// throw, and the catch turns that into -1.
        /// </summary>
        public int Next_Identity()
        {
            try
            {
                int iResul = -1;

                TStoreProcedure Qry = new TStoreProcedure(_Transaccion.Conexion);
                Qry.ResultData = true;
                Qry.SpName = "PL_Consecutivo";
                if (Qry.Execute())
                {
                    Qry.Data.TableName = "Consecutivo";
                    // A DataSet rejects duplicate table names, so a Consecutivo table left by an
                    // earlier call is removed first.
                    if (this._Data.Tables.Contains("Consecutivo"))
                        this._Data.Tables.Remove("Consecutivo");
                    this._Data.Tables.Add(Qry.Data);
                    iResul = Qry.Data.Rows[0].Field<int>(0);

                }
                else
                {
                    // This branch sets MsgError without logging through Metodos.Save_Msg, unlike
                    // the catch below.
                    this.MsgError = Qry.MSG_Error;
                    iResul = -1;
                }
                return iResul;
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

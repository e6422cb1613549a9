/*
 * Reads and writes rows of the Bit_Tabla_Borrar table through the connection held by the base
 * TManagerTable, keyed by Bit_Id. Callers fill Cols before calling Modificar, Eliminar, ListKey or
 * Guardar. ListKey and Listar run a query, put its result into the inherited _Data set and map the
 * rows back through Record_Col into Cols or ColsList. Each public method catches its own
 * exceptions, logs them through Save_Msg with the method name and leaves the text in MsgError,
 * returning false (or -1 for Next_Identity) instead of throwing.
 */
using System;
using System.Collections.Generic;
using System.Data;
using WELVAVEX.AccesoTablas;
using WELVAVEX.AccesoDatos;
using WELVAVEX.Mensajes;
using static WELVAVEX.Mensajes.Metodos;

namespace WELVAVEX.Seguridad
{
    public class TBitTablaBorrar : TManagerTable
    {
        /// <summary>
        /// Cols is the working record. Its values feed the update, delete, insert and key lookup,
        /// and the loaders overwrite it with what was read.
        /// </summary>
        public TRegBitTablaBorrar Cols { get; set; }
        /// <summary>
        /// Filled by Listar, with one entry per row returned.
        /// </summary>
        public List<TRegBitTablaBorrar> ColsList { get; set; }

        /// <summary>
        /// Starts with an empty record, an empty list and no error text, so MsgError stays empty
        /// until a call fails.
        /// </summary>
        public TBitTablaBorrar(Acceso_Generico pConexion) : base(pConexion)
        {
            Cols = new TRegBitTablaBorrar();
            ColsList = new List<TRegBitTablaBorrar>();
            MsgError = "";
        }

        /// <summary>
        /// Modifica los datos del registro
        /// </summary>
        public bool Modificar()
        {
            try
            {
                bool Result = true;
                TUpdate DtsUpd = new TUpdate(_Transaccion.Conexion);
                DtsUpd.Table = "Bit_Tabla_Borrar";
                DtsUpd.SetValue("Tabla_Nombre", new TValue(Cols.Tabla_Nombre));
                DtsUpd.SetValue("Consecutivo", new TValue(Cols.Consecutivo));
                // Tabla_Fec_Borra is written from Cols here, unlike Guardar, which takes the date
                // from TGetDate.
                DtsUpd.SetValue("Tabla_Fec_Borra", new TValue(Cols.Tabla_Fec_Borra));
                
                // Only the row whose Bit_Id equals Cols.Bit_Id is targeted. Bit_Id itself is not
                // among the columns this update sets.
                DtsUpd.Where(new TField("Bit_Id"), OperadoresFiltros.Igual, new TValue(Cols.Bit_Id));
                // A false Execute is reported through MSG_Error and the method still returns
                // normally, so callers must check the bool.
                if (DtsUpd.Execute() == false)
                {
                    this.Save_Msg(DtsUpd.MSG_Error, "Modificar");
                    MsgError = DtsUpd.MSG_Error;
                    Result = false;
                }
                
                return Result;
            }
            catch (Exception ex)
            {
                this.Save_Msg(ex.Message, "Modificar");
                MsgError = ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Elimina el registro de acuerdo con su llave
        /// </summary>
        public bool Eliminar()
        {
            try
            {
                bool Result = true;
                TDelete DtsDel = new TDelete(_Transaccion.Conexion);
                DtsDel.Table = "Bit_Tabla_Borrar";
                // Deletes by Cols.Bit_Id alone, so Cols must hold the key before the call, for
                // example loaded by ListKey or set by the caller.
                DtsDel.Where(new TField("Bit_Id"), OperadoresFiltros.Igual, new TValue(Cols.Bit_Id));
                if (DtsDel.Execute() == false)
                {
                    this.Save_Msg(DtsDel.MSG_Error, "Eliminar");
                    MsgError = DtsDel.MSG_Error;
                    Result = false;
                }
                
                return Result;
            }
            catch (Exception ex)
            {
                this.Save_Msg(ex.Message, "Eliminar");
                MsgError = ex.Message;
                return false;
            }
        }

        public bool ListKey()
        {
            try
            {
                TRegBitTablaBorrar registro = new TRegBitTablaBorrar();

                TQuery DtsQuery = new TQuery(_Transaccion.Conexion);
                DtsQuery.Selected(new TField("A", "Bit_Id"));
                DtsQuery.Selected(new TField("A", "Tabla_Nombre"));
                DtsQuery.Selected(new TField("A", "Consecutivo"));
                DtsQuery.Selected(new TField("A", "Tabla_Fec_Borra"));
                DtsQuery.From(new TFrom("Bit_Tabla_Borrar", "A", true));
                // The lookup key is read from Cols.Bit_Id, so set it before calling. On success
                // the rest of Cols is replaced by the stored values.
                DtsQuery.Where(new TField("A", "Bit_Id"), OperadoresFiltros.Igual, new TValue(Cols.Bit_Id));
                if (DtsQuery.Open())
                {
                    // Zero rows is treated as a failure with its own message, separate from the
                    // query error handled below.
                    if (DtsQuery.RowCount > 0)
                    {
                        _Eof = false;
                        Clear();
                        // Record_Load reads row 0 of Tables[0], so it expects this result to be
                        // the first table in _Data after Clear().
                        _Data.Tables.Add(DtsQuery.Data);
                        Record_Load();
                        return true;
                    }
                    this.Save_Msg("No se encontró el registro", "ListKey");
                    MsgError = "No se encontró el registro";
                    return false;
                }
                this.Save_Msg(DtsQuery.MSG_Error, "ListKey");
                MsgError = DtsQuery.MSG_Error;
                return false;
            }
            catch (Exception ex)
            {
                this.Save_Msg(ex.Message, "ListKey");
                MsgError = ex.Message;
                return false;
            }
        }

        public bool Guardar()
        {
            try
            {
                bool Result = true;
                TInsert DtsIns = new TInsert(_Transaccion.Conexion);
                DtsIns.Table = "Bit_Tabla_Borrar";
                // Bit_Id is not among the inserted columns, so Guardar does not use Cols.Bit_Id.
                DtsIns.Into("Tabla_Nombre", new TValue(Cols.Tabla_Nombre));
                DtsIns.Into("Consecutivo", new TValue(Cols.Consecutivo));
                // The deletion date comes from TGetDate rather than from Cols.Tabla_Fec_Borra.
                DtsIns.Into("Tabla_Fec_Borra", new TGetDate());
                
                if (DtsIns.Execute() == false)
                {                    
                    this.Save_Msg(DtsIns.MSG_Error, "Guardar");
                    MsgError = DtsIns.MSG_Error;
                    Result = false;
                }
                
                return Result;
            }
            catch (Exception ex)
            {
                this.Save_Msg(ex.Message, "Guardar");
                MsgError = ex.Message;
                return false;
            }
        }

        public bool Listar(ParamFilter pParam)
        {
            try
            {
                List<TRegBitTablaBorrar> Lista = new List<TRegBitTablaBorrar>();
                
                TQuery DtsQuery = new TQuery(_Transaccion.Conexion);
                DtsQuery.Selected(new TField("A", "Bit_Id"));
                DtsQuery.Selected(new TField("A", "Tabla_Nombre"));
                DtsQuery.Selected(new TField("A", "Consecutivo"));
                DtsQuery.Selected(new TField("A", "Tabla_Fec_Borra"));
                DtsQuery.From(new TFrom("Bit_Tabla_Borrar", "A", true));
                // An Id of 0 or less lists the whole table. A positive Id narrows the result to
                // that Bit_Id; for example, Id = 7 returns only rows with Bit_Id 7.
                if (pParam.Id > 0)
                {
                    DtsQuery.Where(new TField("A", "Bit_Id"), OperadoresFiltros.Igual, new TValue(pParam.Id));
                }
                if (DtsQuery.Open())
                {
                    if (DtsQuery.RowCount > 0)
                    {
                        _Eof = false;
                        Clear();
                        _Data.Tables.Add(DtsQuery.Data);
                        // ColsList is emptied here because Record_Load_List in this class only
                        // appends.
                        ColsList.Clear();
                        Record_Load_List();
                        return true;
                    }
                    // Unlike ListKey, the empty case sets MsgError without calling Save_Msg.
                    MsgError = "No hay datos por mostrar";
                    return false;
                }
                this.Save_Msg(DtsQuery.MSG_Error, "Listar");
                MsgError = DtsQuery.MSG_Error;
                return false;
            }
            catch (Exception ex)
            {
                this.Save_Msg(ex.Message, "Listar");
                MsgError = ex.Message;
                return false;
            }
        }

        private void Record_Load_List()
        {
            // Each row goes through Record_Col, which also reassigns Cols, so after the loop Cols
            // holds the values of the last row.
            foreach (DataRow item in _Data.Tables[0].Rows)
            {
                TRegBitTablaBorrar registro = new TRegBitTablaBorrar();
                registro = Record_Col(item);
                ColsList.Add(registro);
            }
        }
        
        private void Record_Load()
        {
            Cols = new TRegBitTablaBorrar();
            Cols = Record_Col(_Data.Tables[0].Rows[0]);
        }

        /// <summary>
        /// Builds a record from one row, stores it in Cols and also returns it. Field&lt;long&gt;
        /// and Field&lt;DateTime&gt; throw if the column is DBNull or of a different type, and the
        /// caller's catch then turns that into false.
        /// </summary>
        private TRegBitTablaBorrar Record_Col(DataRow pItem)
        {
            Cols = new TRegBitTablaBorrar();
            Cols.Bit_Id = pItem.Field<long>("Bit_Id");
            Cols.Tabla_Nombre = pItem.Field<string>("Tabla_Nombre");
            Cols.Consecutivo = pItem.Field<long>("Consecutivo");
            Cols.Tabla_Fec_Borra = pItem.Field<DateTime>("Tabla_Fec_Borra");
            return Cols;
        }

        /// <summary>
        /// Runs the stored procedure PL_Consecutivo and returns the int in the first column of its
        /// first row. It returns -1 when the call fails or throws; the failure branch sets MsgError
        /// without calling Save_Msg.
        /// </summary>
        public int Next_Identity()
        {
            try
            {
                int Result = -1;

                TStoreProcedure DtsIns = new TStoreProcedure(_Transaccion.Conexion);
                DtsIns.ResultData = true;
                DtsIns.SpName = "PL_Consecutivo";
                if (DtsIns.Execute())
                {
                    DtsIns.Data.TableName = "Consecutivo";
                    // DataTableCollection.Add rejects a second table with the same name, so an
                    // earlier Consecutivo result is removed first. This keeps repeated calls from
                    // failing and leaves one such table in _Data.
                    if (_Data.Tables.Contains("Consecutivo"))
                    {
                        _Data.Tables.Remove("Consecutivo");
                    }
                    _Data.Tables.Add(DtsIns.Data);
                    // An empty result or a first column that is not an int throws here, and the
                    // catch then returns -1.
                    Result = DtsIns.Data.Rows[0].Field<int>(0);
                }
                else
                {
                    MsgError = DtsIns.MSG_Error;
                    Result = -1;
                }
                
                return Result;
            }
            catch (Exception ex)
            {
                this.Save_Msg(ex.Message, "Next_Identity");
                MsgError = ex.Message;
                return -1;
            }
        }
    }
}

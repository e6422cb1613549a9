/*
 * Manages rows of Seg_Empresa_x_Rol, each pairing a Rol_Id with an Emp_Id, through the connection
 * held by the base TManagerTable. Both key values in Cols select the row for update, delete and
 * key lookup, while Listar can narrow the result by either key through ParamFilter. Query results
 * go into the inherited _Data and are mapped by Record_Col into Cols or ColsList. Failures are
 * logged through Save_Msg, left in MsgError and returned as false rather than thrown.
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
    public class TSegEmpresaxRol : TManagerTable
    {
        /// <summary>
        /// The working record. Its Rol_Id and Emp_Id select the row for every keyed operation, and
        /// the loaders overwrite it.
        /// </summary>
        public TRegSegEmpresaxRol Cols { get; set; }
        /// <summary>
        /// Rebuilt by each successful Listar, with one entry per row.
        /// </summary>
        public List<TRegSegEmpresaxRol> ColsList { get; set; }

        public TSegEmpresaxRol(Acceso_Generico pConexion) : base(pConexion)
        {
            // Starts with an empty record, an empty list and empty error text.
            Cols = new TRegSegEmpresaxRol();
            ColsList = new List<TRegSegEmpresaxRol>();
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
                DtsUpd.Table = "Seg_Empresa_x_Rol";
                // ExR_Fec_Actualizacion is the only column this update sets, and its value is
                // taken from Cols as it is.
                DtsUpd.SetValue("ExR_Fec_Actualizacion", new TValue(Cols.ExR_Fec_Actualizacion));
                
                // Two Where conditions, one per key column, so both Cols.Rol_Id and Cols.Emp_Id
                // must be set before the call.
                DtsUpd.Where(new TField("Rol_Id"), OperadoresFiltros.Igual, new TValue(Cols.Rol_Id));
                DtsUpd.Where(new TField("Emp_Id"), OperadoresFiltros.Igual, new TValue(Cols.Emp_Id));
                // A false Execute is logged and copied to MsgError, and the method returns false
                // without throwing.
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
                DtsDel.Table = "Seg_Empresa_x_Rol";
                // Uses the same pair of key conditions as the update, both taken from Cols.
                DtsDel.Where(new TField("Rol_Id"), OperadoresFiltros.Igual, new TValue(Cols.Rol_Id));
                DtsDel.Where(new TField("Emp_Id"), OperadoresFiltros.Igual, new TValue(Cols.Emp_Id));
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
                TRegSegEmpresaxRol registro = new TRegSegEmpresaxRol();

                TQuery DtsQuery = new TQuery(_Transaccion.Conexion);
                DtsQuery.Selected(new TField("A", "Rol_Id"));
                DtsQuery.Selected(new TField("A", "Emp_Id"));
                DtsQuery.Selected(new TField("A", "ExR_Fec_Actualizacion"));
                DtsQuery.From(new TFrom("Seg_Empresa_x_Rol", "A", true));
                // The lookup uses both keys from Cols. On success Cols is replaced by the stored
                // row.
                DtsQuery.Where(new TField("A", "Rol_Id"), OperadoresFiltros.Igual, new TValue(Cols.Rol_Id));
                DtsQuery.Where(new TField("A", "Emp_Id"), OperadoresFiltros.Igual, new TValue(Cols.Emp_Id));
                if (DtsQuery.Open())
                {
                    // No matching pair counts as a failure, with a not-found message logged and
                    // stored.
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
                DtsIns.Table = "Seg_Empresa_x_Rol";
                // The whole record, including both keys and the date, is inserted from Cols. A
                // failed Execute, whatever the database reason, returns false with MSG_Error
                // saved.
                DtsIns.Into("Rol_Id", new TValue(Cols.Rol_Id));
                DtsIns.Into("Emp_Id", new TValue(Cols.Emp_Id));
                DtsIns.Into("ExR_Fec_Actualizacion", new TValue(Cols.ExR_Fec_Actualizacion));
                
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
                List<TRegSegEmpresaxRol> Lista = new List<TRegSegEmpresaxRol>();
                
                TQuery DtsQuery = new TQuery(_Transaccion.Conexion);
                DtsQuery.Selected(new TField("A", "Rol_Id"));
                DtsQuery.Selected(new TField("A", "Emp_Id"));
                DtsQuery.Selected(new TField("A", "ExR_Fec_Actualizacion"));
                DtsQuery.From(new TFrom("Seg_Empresa_x_Rol", "A", true));
                // Each filter applies only when its value is positive. For example, Id = 3 and
                // Empresa = 0 list role 3 across all companies, while both at 0 list the whole
                // table.
                if (pParam.Id > 0)
                {
                    // pParam.Id filters on Rol_Id here.
                    DtsQuery.Where(new TField("A", "Rol_Id"), OperadoresFiltros.Igual, new TValue(pParam.Id));
                }
                if (pParam.Empresa > 0)
                {
                    DtsQuery.Where(new TField("A", "Emp_Id"), OperadoresFiltros.Igual, new TValue(pParam.Empresa));
                }
                if (DtsQuery.Open())
                {
                    if (DtsQuery.RowCount > 0)
                    {
                        _Eof = false;
                        Clear();
                        _Data.Tables.Add(DtsQuery.Data);
                        Record_Load_List();
                        return true;
                    }
                    // The empty case sets MsgError but does not call Save_Msg.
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
            // Clearing first keeps repeated Listar calls from appending to earlier results.
            ColsList.Clear();
            foreach (DataRow item in _Data.Tables[0].Rows)
            {
                TRegSegEmpresaxRol registro = new TRegSegEmpresaxRol();
                // Record_Col also assigns Cols, so after the loop Cols holds the last row's
                // values.
                registro = Record_Col(item);
                ColsList.Add(registro);
            }
        }
        
        private void Record_Load()
        {
            Cols = new TRegSegEmpresaxRol();
            Cols = Record_Col(_Data.Tables[0].Rows[0]);
        }

        /// <summary>
        /// Maps one row into a new record, stores it in Cols and returns it. Field&lt;T&gt; does
        /// not convert, so Rol_Id must come back as short and Emp_Id as int. A mismatch or a DBNull
        /// throws, and the caller's catch turns that into false.
        /// </summary>
        private TRegSegEmpresaxRol Record_Col(DataRow pItem)
        {
            Cols = new TRegSegEmpresaxRol();
            Cols.Rol_Id = pItem.Field<short>("Rol_Id");
            Cols.Emp_Id = pItem.Field<int>("Emp_Id");
            Cols.ExR_Fec_Actualizacion = pItem.Field<DateTime>("ExR_Fec_Actualizacion");
            return Cols;
        }
    }
}

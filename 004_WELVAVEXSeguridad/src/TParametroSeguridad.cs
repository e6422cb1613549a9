/*
 * Reads and writes the Parametro_Seguridad table through the connection held by the base
 * TManagerTable, using the Longitud column as the key for update and delete. Callers fill Cols
 * before calling Modificar, Eliminar or Guardar. ListKey and Listar read the table without any
 * filter, add the result to the inherited _Data and map the rows through Record_Col into Cols or
 * ColsList. Every public method catches its own exceptions and reports failures through Save_Msg
 * and MsgError, returning false (or -1 for Next_Identity).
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
    public class TParametroSeguridad : TManagerTable
    {
        /// <summary>
        /// The working record that supplies values to every write and receives the values read by
        /// ListKey. Listar also overwrites it as a side effect.
        /// </summary>
        public TRegParametroSeguridad Cols { get; set; }
        /// <summary>
        /// Holds one record per row after a successful Listar, and is rebuilt on each call.
        /// </summary>
        public List<TRegParametroSeguridad> ColsList { get; set; }

        /// <summary>
        /// Starts with an empty record, an empty list and empty error text.
        /// </summary>
        public TParametroSeguridad(Acceso_Generico pConexion) : base(pConexion)
        {
            Cols = new TRegParametroSeguridad();
            ColsList = new List<TRegParametroSeguridad>();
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
                DtsUpd.Table = "Parametro_Seguridad";
                // Every column except Longitud is written from Cols here. Longitud serves only as
                // the match key below.
                DtsUpd.SetValue("Historia", new TValue(Cols.Historia));
                DtsUpd.SetValue("Vigencia", new TValue(Cols.Vigencia));
                DtsUpd.SetValue("Bitacora_Exitos", new TValue(Cols.Bitacora_Exitos));
                DtsUpd.SetValue("Bitacora_Fallidos", new TValue(Cols.Bitacora_Fallidos));
                // PS_Fec_Actualizacion is taken from Cols as it is, so the caller must set the
                // update date before calling.
                DtsUpd.SetValue("PS_Fec_Actualizacion", new TValue(Cols.PS_Fec_Actualizacion));
                DtsUpd.SetValue("Max_Dia_Cambio_Pw", new TValue(Cols.Max_Dia_Cambio_Pw));
                DtsUpd.SetValue("Bloquear_Cuenta_Intentos_Fallidos", new TValue(Cols.Bloquear_Cuenta_Intentos_Fallidos));
                DtsUpd.SetValue("Cantidad_Intentos_Fallidos", new TValue(Cols.Cantidad_Intentos_Fallidos));
                DtsUpd.SetValue("Tiempo_Bloqueo", new TValue(Cols.Tiempo_Bloqueo));
                DtsUpd.SetValue("Heredar_Permisos_Usuarios_Rol", new TValue(Cols.Heredar_Permisos_Usuarios_Rol));
                
                // Rows are chosen by Longitud. Changing Cols.Longitud changes which row is
                // updated, not the stored value.
                DtsUpd.Where(new TField("Longitud"), OperadoresFiltros.Igual, new TValue(Cols.Longitud));
                // On a false Execute the error is logged and copied to MsgError, and the method
                // returns false without throwing.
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
                DtsDel.Table = "Parametro_Seguridad";
                // Deletes every row whose Longitud equals Cols.Longitud. No other column narrows
                // the match.
                DtsDel.Where(new TField("Longitud"), OperadoresFiltros.Igual, new TValue(Cols.Longitud));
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
                // The lookup below has no Where clause, so Cols.Longitud is not consulted.
                TRegParametroSeguridad registro = new TRegParametroSeguridad();

                TQuery DtsQuery = new TQuery(_Transaccion.Conexion);
                DtsQuery.Selected(new TField("A", "Longitud"));
                DtsQuery.Selected(new TField("A", "Historia"));
                DtsQuery.Selected(new TField("A", "Vigencia"));
                DtsQuery.Selected(new TField("A", "Bitacora_Exitos"));
                DtsQuery.Selected(new TField("A", "Bitacora_Fallidos"));
                DtsQuery.Selected(new TField("A", "PS_Fec_Actualizacion"));
                DtsQuery.Selected(new TField("A", "Max_Dia_Cambio_Pw"));
                DtsQuery.Selected(new TField("A", "Bloquear_Cuenta_Intentos_Fallidos"));
                DtsQuery.Selected(new TField("A", "Cantidad_Intentos_Fallidos"));
                DtsQuery.Selected(new TField("A", "Tiempo_Bloqueo"));
                DtsQuery.Selected(new TField("A", "Heredar_Permisos_Usuarios_Rol"));
                // With no filter the query returns the whole table, and Record_Load keeps only the
                // first row returned.
                DtsQuery.From(new TFrom("Parametro_Seguridad", "A", true));
                if (DtsQuery.Open())
                {
                    // An empty table counts as a failure, with a not-found message logged and
                    // stored in MsgError.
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
                DtsIns.Table = "Parametro_Seguridad";
                // Unlike the update, the insert also writes Longitud, so all eleven columns come
                // from Cols.
                DtsIns.Into("Longitud", new TValue(Cols.Longitud));
                DtsIns.Into("Historia", new TValue(Cols.Historia));
                DtsIns.Into("Vigencia", new TValue(Cols.Vigencia));
                DtsIns.Into("Bitacora_Exitos", new TValue(Cols.Bitacora_Exitos));
                DtsIns.Into("Bitacora_Fallidos", new TValue(Cols.Bitacora_Fallidos));
                DtsIns.Into("PS_Fec_Actualizacion", new TValue(Cols.PS_Fec_Actualizacion));
                DtsIns.Into("Max_Dia_Cambio_Pw", new TValue(Cols.Max_Dia_Cambio_Pw));
                DtsIns.Into("Bloquear_Cuenta_Intentos_Fallidos", new TValue(Cols.Bloquear_Cuenta_Intentos_Fallidos));
                DtsIns.Into("Cantidad_Intentos_Fallidos", new TValue(Cols.Cantidad_Intentos_Fallidos));
                DtsIns.Into("Tiempo_Bloqueo", new TValue(Cols.Tiempo_Bloqueo));
                DtsIns.Into("Heredar_Permisos_Usuarios_Rol", new TValue(Cols.Heredar_Permisos_Usuarios_Rol));
                
                // A failed insert, whatever the database reason, comes back as false with
                // MSG_Error logged and stored.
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
                List<TRegParametroSeguridad> Lista = new List<TRegParametroSeguridad>();
                
                TQuery DtsQuery = new TQuery(_Transaccion.Conexion);
                DtsQuery.Selected(new TField("A", "Longitud"));
                DtsQuery.Selected(new TField("A", "Historia"));
                DtsQuery.Selected(new TField("A", "Vigencia"));
                DtsQuery.Selected(new TField("A", "Bitacora_Exitos"));
                DtsQuery.Selected(new TField("A", "Bitacora_Fallidos"));
                DtsQuery.Selected(new TField("A", "PS_Fec_Actualizacion"));
                DtsQuery.Selected(new TField("A", "Max_Dia_Cambio_Pw"));
                DtsQuery.Selected(new TField("A", "Bloquear_Cuenta_Intentos_Fallidos"));
                DtsQuery.Selected(new TField("A", "Cantidad_Intentos_Fallidos"));
                DtsQuery.Selected(new TField("A", "Tiempo_Bloqueo"));
                DtsQuery.Selected(new TField("A", "Heredar_Permisos_Usuarios_Rol"));
                // pParam is never read, so every row is returned whatever filter is passed.
                DtsQuery.From(new TFrom("Parametro_Seguridad", "A", true));
                if (DtsQuery.Open())
                {
                    if (DtsQuery.RowCount > 0)
                    {
                        _Eof = false;
                        Clear();
                        _Data.Tables.Add(DtsQuery.Data);
                        // Record_Load_List clears ColsList itself, so Listar does not clear it
                        // first.
                        Record_Load_List();
                        return true;
                    }
                    // The empty case sets MsgError but, unlike ListKey, does not call Save_Msg.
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
            // Clearing first keeps a second Listar from appending to the rows of the first.
            ColsList.Clear();
            foreach (DataRow item in _Data.Tables[0].Rows)
            {
                TRegParametroSeguridad registro = new TRegParametroSeguridad();
                // Record_Col also assigns Cols, so after the loop Cols holds the last row's
                // values.
                registro = Record_Col(item);
                ColsList.Add(registro);
            }
        }
        
        private void Record_Load()
        {
            Cols = new TRegParametroSeguridad();
            Cols = Record_Col(_Data.Tables[0].Rows[0]);
        }

        /// <summary>
        /// Maps one row into a new record, stores it in Cols and returns it. Field&lt;T&gt; does
        /// not convert types: smallint columns must be read as short and int columns as int. A
        /// mismatch or a DBNull in any of these value-typed columns throws, and the calling
        /// method's catch turns that into false.
        /// </summary>
        private TRegParametroSeguridad Record_Col(DataRow pItem)
        {
            Cols = new TRegParametroSeguridad();
            Cols.Longitud = (short)pItem.Field<short>("Longitud");
            Cols.Historia = (short)pItem.Field<short>("Historia");
            Cols.Vigencia = (short)pItem.Field<short>("Vigencia");
            Cols.Bitacora_Exitos = (bool)pItem.Field<bool>("Bitacora_Exitos");
            Cols.Bitacora_Fallidos = (bool)pItem.Field<bool>("Bitacora_Fallidos");
            Cols.PS_Fec_Actualizacion = (DateTime)pItem.Field<DateTime>("PS_Fec_Actualizacion");
            Cols.Max_Dia_Cambio_Pw = (int)pItem.Field<int>("Max_Dia_Cambio_Pw");
            Cols.Bloquear_Cuenta_Intentos_Fallidos = (bool)pItem.Field<bool>("Bloquear_Cuenta_Intentos_Fallidos");
            Cols.Cantidad_Intentos_Fallidos = (int)pItem.Field<int>("Cantidad_Intentos_Fallidos");
            Cols.Tiempo_Bloqueo = (int)pItem.Field<int>("Tiempo_Bloqueo");
            Cols.Heredar_Permisos_Usuarios_Rol = (bool)pItem.Field<bool>("Heredar_Permisos_Usuarios_Rol");
            return Cols;
        }

        /// <summary>
        /// Runs the stored procedure PL_Consecutivo without parameters and returns the int at row
        /// 0, column 0, or -1 on failure. Nothing in the call refers to Parametro_Seguridad.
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
                    // DataTableCollection.Add would reject a second table named Consecutivo, so
                    // any earlier result is removed before the new one is added.
                    if (_Data.Tables.Contains("Consecutivo"))
                        _Data.Tables.Remove("Consecutivo");
                    _Data.Tables.Add(DtsIns.Data);
                    // An empty result set or a first column that is not an int throws here, and
                    // the catch then returns -1.
                    Result = (int)DtsIns.Data.Rows[0].Field<int>(0);
                }
                else
                {
                    // This branch sets MsgError but does not log it through Save_Msg.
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

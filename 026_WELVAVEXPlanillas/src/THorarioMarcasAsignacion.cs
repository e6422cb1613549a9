/*
 * Maintains PLMarca_Asignacion_Horario_x_Empleado, where each row ties an Empleado of an Empresa
 * to a HorarioID over a FechaInicial to FechaFinal range. A caller fills ColsList and calls
 * ProcesarAsignacion, which asks Existe about each item and then updates it with Modificar or
 * inserts it with Guardar. Existe and Modificar identify a row by Empresa, Empleado and the
 * calendar day of both dates, compared as yyyyMMdd text, so time of day does not affect matching.
 * The data methods return false on failure and leave the reason in MsgError and Metodos.Save_Msg.
 */
using System;
using System.Data;
using WELVAVEX.AccesoDatos;
using WELVAVEX.AccesoTablas;
using WELVAVEX.Comunicaciones;
using WELVAVEX.Mensajes;
using System.Collections.Generic;

namespace WELVAVEX.Planillas
{
    //Clase asignación de Horario
    public class THorarioMarcasAsignacion : TManagerTable
    {
        //********************************************************************************************
        #region Propiedades
        public TRegHorarioMarcasAsignacion Cols { get; set; }
        /// <summary>
        /// ColsList is the input of ProcesarAsignacion, and Record_Load_List only appends to it.
        /// </summary>
        public List<TRegHorarioMarcasAsignacion> ColsList { get; set; }

        #endregion
        //********************************************************************************************
        #region Constructores
        public THorarioMarcasAsignacion(Acceso_Generico pConexion) : base(pConexion)
        {
            // Both start non-null, so ProcesarAsignacion can run on an empty list right after
            // construction and simply returns true.
            Cols = new TRegHorarioMarcasAsignacion();
            ColsList = new List<TRegHorarioMarcasAsignacion>();
            MsgError = "";
        }
        #endregion
        #region fMetodos

        #region Método ProcesarAsignacion
        public bool ProcesarAsignacion()
        {
            try
            {
                foreach(TRegHorarioMarcasAsignacion item in ColsList)
                {
                    // Existe also returns false when its query fails, so such an item goes to
                    // Guardar.
                    bool resex = Existe(item);

                    if(resex == true) //Existe la asignación
                    {
                        Modificar(item);
                    }
                    else //No exite
                    {
                        // The bool results of Modificar and Guardar are not checked: the loop
                        // continues and the method still returns true, with the text of the most
                        // recent failure left in MsgError.
                        Guardar(item);
                    }
                }
                return true;
            }
            catch (Exception Ex)
            {
                Metodos.Save_Msg(this, Ex.Message, "Modificar");
                MsgError = Ex.Message;
                return false;
            }
        }
#endregion
        #region Método Modificar
        public bool Modificar(TRegHorarioMarcasAsignacion item)
        {
            try
            {
                bool res = true;
                TUpdate Sentencia = new TUpdate(this._Transaccion.Conexion);
                Sentencia.Table = "PLMarca_Asignacion_Horario_x_Empleado";
                // Only HorarioID, the dates, FechaActualizacion and UsuarioModifica change.
                // FechaInicial and FechaFinal are rewritten with item's values, which can differ
                // from the stored ones only in time of day because the WHERE matches them by day.
                Sentencia.SetValue("HorarioID", new TValue(item.HorarioID));                
                Sentencia.SetValue("FechaActualizacion", new TGetDate());
                Sentencia.SetValue("FechaInicial", new TValue(item.FechaInicial));
                Sentencia.SetValue("FechaFinal", new TValue(item.FechaFinal));
                Sentencia.SetValue("UsuarioModifica", new TValue(item.UsuarioModifica));               
                Sentencia.Where(new TField("Empresa"), OperadoresFiltros.Igual, new TValue(item.Empresa));
                Sentencia.Where(new TField("Empleado"), OperadoresFiltros.Igual, new TValue(item.Empleado));
                // Style "112" converts the column to yyyymmdd text, which is compared with
                // item.FechaInicial formatted the same way, so the match is by calendar day; this
                // is the same key Existe uses.
                Sentencia.Where(new TConvertToString(new TField("FechaInicial"),"112",""), OperadoresFiltros.Igual, new TValue(item.FechaInicial.ToString("yyyyMMdd")));
                Sentencia.Where(new TConvertToString(new TField("FechaFinal"),"112",""), OperadoresFiltros.Igual, new TValue(item.FechaFinal.ToString("yyyyMMdd")));

                if (!Sentencia.Execute())
                {
                    Metodos.Save_Msg(this, Sentencia.MSG_Error, "Modificar");
                    MsgError = Sentencia.MSG_Error;
                    res = false;
                }
                return res;
            }
            catch (Exception Ex)
            {
                Metodos.Save_Msg(this, Ex.Message, "Modificar");
                MsgError = Ex.Message;
                return false;
            }
        }
#endregion
        #region Método Eliminar
        public bool Eliminar()
        {
            try
            {
                 return true;
            }
            catch (Exception Ex)
             {
                Metodos.Save_Msg(this, Ex.Message, "Eliminar");
                MsgError = Ex.Message;
                return false;
            }
        }
#endregion
        #region Método ListKey
        public bool ListKey()
        {
            try
            {
                TRegHorario _Col = new TRegHorario();
                TQuery Sentencia = new TQuery(this._Transaccion.Conexion);
                Sentencia.Selected(new TField("A", "HorarioID"));
                Sentencia.Selected(new TField("A", "Descripcion"));
                Sentencia.Selected(new TField("A", "UsuarioModifica"));
                Sentencia.Selected(new TField("A", "Activo"));
                Sentencia.From(new TFrom("PLMarca_Asignacion_Horario_x_Empleado", "A", true));
                Sentencia.Where(new TField("A", "TipoJornada"), OperadoresFiltros.Igual, new TValue(Cols.HorarioID));
                if (Sentencia.Open())
                {
                    if (Sentencia.RowCount > 0)
                    {
                        _Eof = false;
                        Clear();
                        _Data.Tables.Add(Sentencia.Data);
                        Record_Load();
                        return true;
                    }
                    else
                    {
                        Metodos.Save_Msg(this, "No se encontró el registro", "ListKey");
                        MsgError = Sentencia.MSG_Error;
                        return false;
                    }
                }
                Metodos.Save_Msg(this, Sentencia.MSG_Error, "ListKey");
                MsgError = Sentencia.MSG_Error;
                return false;
            }
            catch (Exception Ex)
            {
                Metodos.Save_Msg(this, Ex.Message, "ListKey");
                MsgError = Ex.Message;
                return false;
            }
        }
#endregion
        #region Método Guardar
        /// <summary>
        /// Inserts a new row with no duplicate check of its own; ProcesarAsignacion calls it only
        /// after Existe reports no row with the same Empresa, Empleado and day pair.
        /// HorarioAsignacionID is not written here.
        /// </summary>
        public bool Guardar(TRegHorarioMarcasAsignacion item)
        {
            try
            {
                bool res = true;            
                
                TInsert Sentencia = new TInsert(this._Transaccion.Conexion);
                Sentencia.Table = "PLMarca_Asignacion_Horario_x_Empleado";
                Sentencia.Into("Empresa", new TValue(item.Empresa));
                Sentencia.Into("Empleado", new TValue(item.Empleado));
                Sentencia.Into("HorarioID", new TValue(item.HorarioID));
                Sentencia.Into("FechaInicial", new TValue(item.FechaInicial));
                Sentencia.Into("FechaFinal", new TValue(item.FechaFinal));
                // FechaCreacion and FechaActualizacion both come from TGetDate at insert time
                // rather than from item.
                Sentencia.Into("FechaCreacion", new TGetDate());
                Sentencia.Into("FechaActualizacion", new TGetDate());
                Sentencia.Into("UsuarioModifica", new TValue(item.UsuarioModifica));

                if (!Sentencia.Execute())
                {
                    Metodos.Save_Msg(this, Sentencia.MSG_Error, "Insertar");
                    MsgError = Sentencia.MSG_Error;
                    res = false;
                }
                return res;
            }
            catch (Exception Ex)
            {
                Metodos.Save_Msg(this, Ex.Message, "Insertar");
                MsgError = Ex.Message;
                return false;
            }
        }
#endregion
        #region Método Listar
        public bool Listar()
        {
            try
            {
                List<TRegHorario> Planillas = new List<TRegHorario>();
                TQuery Sentencia = new TQuery(this._Transaccion.Conexion);
                Sentencia.Selected(new TField("A", "HorarioID"));
                Sentencia.Selected(new TField("A", "Descripcion"));
                Sentencia.Selected(new TField("A", "UsuarioModifica"));
                Sentencia.Selected(new TField("A", "FechaActualizacion"));
                Sentencia.Selected(new TField("A", "Activo"));
                // No company filter. Record_Col requires columns that this query does not select.
                Sentencia.From(new TFrom("PLMarca_Horario_Encabezado", "A", true));
                
                if (Sentencia.Open())
                {
                    if (Sentencia.RowCount > 0)
                    {
                        _Eof = false;
                        Clear();
                        _Data.Tables.Add(Sentencia.Data);
                        Record_Load_List();
                        return true;
                    }
                    else
                    {
                        MsgError = "No hay datos por mostrar";                        
                        return false;
                    }
                }
                Metodos.Save_Msg(this, Sentencia.MSG_Error, "Listar");
                MsgError = Sentencia.MSG_Error;
                return false;
            }
            catch (Exception Ex)
            {
                Metodos.Save_Msg(this, Ex.Message, "Listar");
                MsgError = Ex.Message;
                return false;
            }
        }
#endregion

        #endregion Métodos
        //********************************************************************************************
        #region Métodos Privados

        #region Método Record_Load_List
        private void Record_Load_List() //Carga los registros del manager en la lista de columnas
        {
            // Each row is mapped by Record_Col, which needs Empresa, Empleado, HorarioID,
            // HorarioAsignacionID, both dates, UsuarioModifica and FechaActualizacion in the
            // result. A missing column, or a DBNull in a non-nullable field, throws.
            foreach (DataRow Item in _Data.Tables[0].Rows)
            {
                TRegHorarioMarcasAsignacion _Col = new TRegHorarioMarcasAsignacion();
                _Col = Record_Col(Item);
                ColsList.Add(_Col);
            }
        }
#endregion
        #region Método Record_Load
        private void Record_Load()
        {
            // Fills Cols from row 0 only.
            Cols = new TRegHorarioMarcasAsignacion();
            Cols = Record_Col(_Data.Tables[0].Rows[0]);
        }
#endregion
        #region Método Record_Col
        private TRegHorarioMarcasAsignacion Record_Col(DataRow pItem)
        {
            // Cols is replaced on every call, so mapping a list leaves Cols holding its last row.
            Cols = new TRegHorarioMarcasAsignacion();
            Cols.Empresa = pItem.Field<int>("Empresa");
            Cols.Empleado = pItem.Field<int>("Empleado");
            Cols.HorarioID = pItem.Field<int>("HorarioID");
            Cols.HorarioAsignacionID = pItem.Field<int>("HorarioAsignacionID");
            Cols.FechaInicial = pItem.Field<DateTime>("FechaInicial");
            Cols.FechaFinal = pItem.Field<DateTime>("FechaFinal");
            Cols.UsuarioModifica = pItem.Field<string>("UsuarioModifica");
            Cols.FechaActualizacion = pItem.Field<DateTime>("FechaActualizacion");            
            return Cols;
        }
#endregion

        #region Método Existe
        /// <summary>
        /// The key is Empresa, Empleado and the yyyyMMdd day of both dates, the same as Modificar's
        /// WHERE, so a true result means Modificar's conditions match at least that row. Any row
        /// count above zero counts as existing, and a failed Open or an exception reads as false.
        /// </summary>
        private bool Existe(TRegHorarioMarcasAsignacion item)
        {
            try
            {
                TQuery Sentencia = new TQuery(this._Transaccion.Conexion);
                Sentencia.Selected(new TField("A", "HorarioID"));
                Sentencia.From(new TFrom("PLMarca_Asignacion_Horario_x_Empleado", "A", true));
                Sentencia.Where(new TField("A", "Empresa"), OperadoresFiltros.Igual, new TValue(item.Empresa));
                Sentencia.Where(new TField("A", "Empleado"), OperadoresFiltros.Igual, new TValue(item.Empleado));
                Sentencia.Where(new TConvertToString(new TField("A", "FechaInicial"),"112",""), OperadoresFiltros.Igual, new TValue(item.FechaInicial.ToString("yyyyMMdd")));
                Sentencia.Where(new TConvertToString(new TField("A", "FechaFinal"),"112",""), OperadoresFiltros.Igual, new TValue(item.FechaFinal.ToString("yyyyMMdd")));

                if(Sentencia.Open())
                {
                    if (Sentencia.RowCount == 0)
                        return false;
                    return true;
                }
                return false;
            }
            catch (Exception Ex)
            {
                Metodos.Save_Msg(this, Ex.Message, "Next_Identity");
                MsgError = Ex.Message;
                return false;
            }
        }
#endregion
    #endregion
    }
}

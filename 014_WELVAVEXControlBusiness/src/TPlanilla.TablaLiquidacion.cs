using System.Collections.Generic;
using System.Linq;
using System;
using WELVAVEX.AccesoDatos;
using WELVAVEX.AccesoTablas;

namespace WELVAVEX.ControlBusiness
{
    public partial class TPlanilla : TControlBusiness
    {
        #region TSecciones
        /// <summary>
        /// Lists sections matching pParam. Callers must check MsgError on the first element, not
        /// whether the list is empty: when nothing matches or the connection is invalid, the list
        /// holds one record whose only content is the error text.
        /// </summary>
        public List<TRegSecciones> Secciones_Listar(string pConexion, ParamFilter pParam)
        {
            // Starts empty so that every branch below can append a single error record to it.
            List<TRegSecciones> Resultado = new List<TRegSecciones>();
            try
            {
                //1- Realiza la validacion de la conexion
                if (ValidarConexion(pConexion))
                {
                    //2- Instancia la tabla que administra la clase
                    _Secciones = new Planillas.TSecciones(_Transaccion.Conexion);
                    //3- Busca los registros que cumplan con los parametros, si no existen el procedimiento retorna false
                    if (_Secciones.Listar(pParam))
                    {
                        //4- Copia la lista de registros asignandola al resultado del metodo
                        Resultado = _Secciones.ColsList;
                    }
                    else
                    {
                        //5- Si no hay registros que cumplan con los parametros, se retorna un registro con el mensaje de error..
                        TRegSecciones Registro = new TRegSecciones();
                        Registro.MsgError = _Secciones.MsgError;
                        Resultado.Add(Registro);
                    }
                }
                else
                {
                    TRegSecciones Registro = new TRegSecciones();
                    Registro.MsgError = "Conexión inválida";
                    Resultado.Add(Registro);
                }
                // No transaction is begun for a read, so only the connection is closed here.
                _Transaccion.Conexion.Close();
                return Resultado;
            }
            catch (Exception Ex)
            {
                // Runs on any exception, including one thrown before a transaction was begun in
                // this call.
                _Transaccion.RollBack();
                TRegSecciones Registro = new TRegSecciones();
                Registro.MsgError = Ex.Message;
                Resultado.Add(Registro);
                Mensajes.Metodos.Save_Msg(this, Ex.Message, "Secciones_Listar ");
                return Resultado;
            }
        }

        /// <summary>
        /// Inserts a section in its own transaction. On success it returns the id as text; on
        /// failure it returns the error message. Callers tell the two apart only by the content of
        /// the string.
        /// </summary>
        public string Secciones_Guardar(string pConexion, TRegSecciones pSecciones)
        {
            try
            {
                // The transaction is begun before the connection is validated, so every early
                // return below rolls it back first.
                _Transaccion.BeginTransaction();
                string Resultado = "";
                //1- Realiza la validacion de la conexion
                if (ValidarConexion(pConexion))
                {
                    //2- Instancia la tabla que administra la clase
                    _Secciones = new Planillas.TSecciones(_Transaccion.Conexion);
                    //3- Se asignan los datos a la tabla
                    _Secciones.Cols = pSecciones;
                    //4- Graba el registro;
                    if (!_Secciones.Guardar())
                    {
                        // Undoes whatever Guardar wrote before it failed, so no half-saved section
                        // remains.
                        _Transaccion.RollBack();
                        return Resultado = _Secciones.MsgError;
                    }
                    else
                    {
                        // Cols is read after Guardar, so this is the id as it stands after the
                        // save.
                        Resultado = _Secciones.Cols.id.ToString();
                    }
                }
                else
                {
                    // Ends the transaction opened above even though nothing was written.
                    _Transaccion.RollBack();
                    return Resultado = "Conexión inválida";
                }
                // Commit happens only after every step succeeded. Each failure path has already
                // returned after a rollback.
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return Resultado;
            }
            catch (Exception Ex)
            {
                _Transaccion.RollBack();
                Mensajes.Metodos.Save_Msg(this, Ex.Message, "Secciones_Guardar ");
                return Ex.Message;
            }
        }

        /// <summary>
        /// Updates a section. Unlike Guardar, it returns an empty string on success, so a non-empty
        /// result always means failure.
        /// </summary>
        public string Secciones_Modificar(string pConexion, TRegSecciones pSecciones)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string Resultado = "";
                //1- Realiza la validacion de la conexion
                if (ValidarConexion(pConexion))
                {
                    //2- Instancia la tabla que administra la clase
                    _Secciones = new Planillas.TSecciones(_Transaccion.Conexion);
                    //3- Se asignan los datos a la tabla
                    _Secciones.Cols = pSecciones;
                    //4- Graba el registro;
                    if (!_Secciones.Modificar())
                    {
                        // Discards partial changes before reporting the table's error text.
                        _Transaccion.RollBack();
                        return Resultado = _Secciones.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return Resultado = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return Resultado;
            }
            catch (Exception Ex)
            {
                _Transaccion.RollBack();
                Mensajes.Metodos.Save_Msg(this, Ex.Message, "Secciones_Modificar ");
                return Ex.Message;
            }
        }

        /// <summary>
        /// Deletes a section identified by the four values Empresa, Area, Depto and id together.
        /// All four must be given, because the other columns of Cols are left at their defaults.
        /// </summary>
        public string Secciones_Eliminar(string pConexion, int pEmpresa, int pArea, int pDepto, int pid)
        {
            try
            {
                // Begun before validation. The invalid-connection branch rolls it back.
                _Transaccion.BeginTransaction();
                string Resultado = "";
                //1- Realiza la validacion de la conexion
                if (ValidarConexion(pConexion))
                {
                    //2- Instancia la tabla que administra la clase
                    _Secciones = new Planillas.TSecciones(_Transaccion.Conexion);
                    //3- Se asignan los datos a la tabla
                    _Secciones.Cols.Empresa = pEmpresa;
                    // The key fields are set one by one on the fresh Cols, not by replacing the
                    // record.
                    _Secciones.Cols.Area = pArea;
                    _Secciones.Cols.Depto = pDepto;
                    _Secciones.Cols.id = pid;
                    //4- Graba el registro;
                    if (!_Secciones.Eliminar())
                    {
                        // Rolls back so a failed delete leaves the table unchanged.
                        _Transaccion.RollBack();
                        return Resultado = _Secciones.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return Resultado = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return Resultado;
            }
            catch (Exception Ex)
            {
                _Transaccion.RollBack();
                Mensajes.Metodos.Save_Msg(this, Ex.Message, "Secciones_Eliminar ");
                return Ex.Message;
            }
        }
        #endregion TSecciones

        #region TSicere
        /// <summary>
        /// Fetches one report line by Empresa, Empleado, Ano, Mes and Linea. When no row matches,
        /// an empty record with no MsgError is returned, so an absent line cannot be told apart
        /// from an existing record by MsgError alone.
        /// </summary>
        public TRegSicere Sicere_Consulta(string pConexion, int pEmpresa, int pEmpleado, int pAnio, int pMes, int pLinea)
        {
            TRegSicere Resultado = new TRegSicere();
            try
            {
                //Creación del objeto de la tabla Planilla de Sicere
                _Sicere = new Planillas.TSicere(_Transaccion.Conexion);

                //1- Realiza la validacion de la conexion
                if (ValidarConexion(pConexion))
                {
                    //2- Instancia la tabla de Planilla de Sicere
                    _Sicere = new Planillas.TSicere(_Transaccion.Conexion);
                    //3- Busca el registro que coincida con los parametros
                    _Sicere.Cols.Empresa = pEmpresa;
                    // Every key column is set before ListKey, which looks the row up by these
                    // values.
                    _Sicere.Cols.Empleado = pEmpleado;
                    _Sicere.Cols.Ano = pAnio;
                    _Sicere.Cols.Mes = pMes;
                    _Sicere.Cols.Linea = pLinea;
                    // On a miss, Resultado keeps the blank record created at the top.
                    if (_Sicere.ListKey())
                    {
                        //4- Copia el registro encontrado
                        Resultado = _Sicere.Cols;
                    }

                }
                else
                {
                    TRegSicere Registro = new TRegSicere();
                    Registro.MsgError = "Conexión inválida";
                    Resultado = Registro;
                }
                // This is a read with no transaction, so only the connection is closed.
                _Transaccion.Conexion.Close();
                return Resultado;
            }
            catch (Exception Ex)
            {
                // A fresh record replaces any partly filled result, so the caller sees only the
                // exception text.
                TRegSicere Registro = new TRegSicere();
                Registro.MsgError = Ex.Message;
                Resultado = Registro;
                Mensajes.Metodos.Save_Msg(this, Ex.Message, "Sicere_Consulta ");
                return Resultado;
            }
        }
        /// <summary>
        /// Same contract as Secciones_Listar: no matches or an invalid connection yields a
        /// one-element list carrying MsgError.
        /// </summary>
        public List<TRegSicere> Sicere_Listar(string pConexion, ParamFilter pParam)
        {
            List<TRegSicere> Resultado = new List<TRegSicere>();
            try
            {
                //1- Realiza la validacion de la conexion
                if (ValidarConexion(pConexion))
                {
                    //2- Instancia la tabla que administra la clase
                    _Sicere = new Planillas.TSicere(_Transaccion.Conexion);
                    //3- Busca los registros que cumplan con los parametros, si no existen el procedimiento retorna false
                    if (_Sicere.Listar(pParam))
                    {
                        //4- Copia la lista de registros asignandola al resultado del metodo
                        Resultado = _Sicere.ColsList;
                    }
                    else
                    {
                        //5- Si no hay registros que cumplan con los parametros, se retorna un registro con el mensaje de error..
                        TRegSicere Registro = new TRegSicere();
                        Registro.MsgError = _Sicere.MsgError;
                        Resultado.Add(Registro);
                    }
                }
                else
                {
                    TRegSicere Registro = new TRegSicere();
                    Registro.MsgError = "Conexión inválida";
                    Resultado.Add(Registro);
                }
                _Transaccion.Conexion.Close();
                return Resultado;
            }
            catch (Exception Ex)
            {
                _Transaccion.RollBack();
                TRegSicere Registro = new TRegSicere();
                Registro.MsgError = Ex.Message;
                Resultado.Add(Registro);
                Mensajes.Metodos.Save_Msg(this, Ex.Message, "Sicere_Listar ");
                return Resultado;
            }
        }
        /// <summary>
        /// Saves a report line and returns its Linea as text on success, or the error message on
        /// failure.
        /// </summary>
        public string Sicere_Guardar(string pConexion, TRegSicere pSicere)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string Resultado = "";
                //1- Realiza la validacion de la conexion
                if (ValidarConexion(pConexion))
                {
                    //2- Instancia la tabla que administra la clase
                    _Sicere = new Planillas.TSicere(_Transaccion.Conexion);
                    //3- Se asignan los datos a la tabla
                    _Sicere.Cols = pSicere;
                    //4- Graba el registro;
                    if (!_Sicere.Guardar())
                    {
                        // Rolls back so a failed insert leaves nothing behind.
                        _Transaccion.RollBack();
                        return Resultado = _Sicere.MsgError;
                    }
                    else
                    {
                        // Linea, not an id, is what identifies the saved line to the caller.
                        Resultado = _Sicere.Cols.Linea.ToString();
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return Resultado = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return Resultado;
            }
            catch (Exception Ex)
            {
                _Transaccion.RollBack();
                Mensajes.Metodos.Save_Msg(this, Ex.Message, "Sicere_Guardar ");
                return Ex.Message;
            }
        }
        /// <summary>
        /// Returns an empty string on success. Any other value is an error message.
        /// </summary>
        public string Sicere_Modificar(string pConexion, TRegSicere pSicere)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string Resultado = "";
                //1- Realiza la validacion de la conexion
                if (ValidarConexion(pConexion))
                {
                    //2- Instancia la tabla que administra la clase
                    _Sicere = new Planillas.TSicere(_Transaccion.Conexion);
                    //3- Se asignan los datos a la tabla
                    _Sicere.Cols = pSicere;
                    //4- Graba el registro;
                    if (!_Sicere.Modificar())
                    {
                        _Transaccion.RollBack();
                        return Resultado = _Sicere.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return Resultado = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return Resultado;
            }
            catch (Exception Ex)
            {
                _Transaccion.RollBack();
                Mensajes.Metodos.Save_Msg(this, Ex.Message, "Sicere_Modificar ");
                return Ex.Message;
            }
        }
        /// <summary>
        /// The five key values together select the single line to delete.
        /// </summary>
        public string Sicere_Eliminar(string pConexion, int pEmpresa, int pEmpleado, int pAnio, int pMes, int pLinea)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string Resultado = "";
                //1- Realiza la validacion de la conexion
                if (ValidarConexion(pConexion))
                {
                    //2- Instancia la tabla que administra la clase
                    _Sicere = new Planillas.TSicere(_Transaccion.Conexion);
                    //3- Se asignan los datos a la tabla
                    _Sicere.Cols.Empresa = pEmpresa;
                    // The key is filled field by field. The remaining columns stay at their
                    // defaults.
                    _Sicere.Cols.Empleado = pEmpleado;
                    _Sicere.Cols.Ano = pAnio;
                    _Sicere.Cols.Mes = pMes;
                    _Sicere.Cols.Linea = pLinea;
                    //4- Graba el registro;
                    if (!_Sicere.Eliminar())
                    {
                        // Undoes the delete attempt before reporting the error.
                        _Transaccion.RollBack();
                        return Resultado = _Sicere.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return Resultado = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return Resultado;
            }
            catch (Exception Ex)
            {
                _Transaccion.RollBack();
                Mensajes.Metodos.Save_Msg(this, Ex.Message, "Sicere_Eliminar ");
                return Ex.Message;
            }
        }
        #endregion

        #region TTablaLiquidacion
        /// <summary>
        /// Looks up a severance row by id alone. When it is not found, a blank record without
        /// MsgError is returned.
        /// </summary>
        public TRegTablaLiquidacion TablaLiquidacion_Consulta(string pConexion, int pId)
        {
            TRegTablaLiquidacion Resultado = new TRegTablaLiquidacion();

            try
            {
                //Creación del objeto de la tabla TablaLiquidacion
                _TablaLiquidacion = new Planillas.TTablaLiquidacion(_Transaccion.Conexion);

                //1- Realiza la validacion de la conexion
                if (ValidarConexion(pConexion))
                {
                    //2- Instancia la tabla de TablaLiquidacion
                    _TablaLiquidacion = new Planillas.TTablaLiquidacion(_Transaccion.Conexion);
                    //3- Busca el registro que coincida con los parametros
                    _TablaLiquidacion.Cols.id = pId;
                    // On a miss, Resultado stays the blank record created at the top.
                    if (_TablaLiquidacion.ListKey())
                    {
                        //4- Copia el registro encontrado
                        Resultado = _TablaLiquidacion.Cols;
                    }
                }
                else
                {
                    TRegTablaLiquidacion Registro = new TRegTablaLiquidacion();
                    Registro.MsgError = "Conexión inválida";
                    Resultado = Registro;
                }
                _Transaccion.Conexion.Close();
                return Resultado;
            }
            catch (Exception Ex)
            {
                TRegTablaLiquidacion Registro = new TRegTablaLiquidacion();
                Registro.MsgError = Ex.Message;
                Resultado = Registro;
                Mensajes.Metodos.Save_Msg(this, Ex.Message, "TablaLiquidacion_Consulta ");
                return Resultado;
            }
        }

        /// <summary>
        /// Same contract as the other Listar methods: the caller checks MsgError on the first
        /// element.
        /// </summary>
        public List<TRegTablaLiquidacion> TablaLiquidacion_Listar(string pConexion, ParamFilter pParam)
        {
            List<TRegTablaLiquidacion> Resultado = new List<TRegTablaLiquidacion>();
            try
            {
                //1- Realiza la validacion de la conexion
                if (ValidarConexion(pConexion))
                {
                    //2- Instancia la tabla que administra la clase
                    _TablaLiquidacion = new Planillas.TTablaLiquidacion(_Transaccion.Conexion);
                    //3- Busca los registros que cumplan con los parametros, si no existen el procedimiento retorna false
                    if (_TablaLiquidacion.Listar(pParam))
                    {
                        //4- Copia la lista de registros asignandola al resultado del metodo
                        Resultado = _TablaLiquidacion.ColsList;
                    }
                    else
                    {
                        //5- Si no hay registros que cumplan con los parametros, se retorna un registro con el mensaje de error..
                        TRegTablaLiquidacion Registro = new TRegTablaLiquidacion();
                        Registro.MsgError = _TablaLiquidacion.MsgError;
                        Resultado.Add(Registro);
                    }
                }
                else
                {
                    TRegTablaLiquidacion Registro = new TRegTablaLiquidacion();
                    Registro.MsgError = "Conexión inválida";
                    Resultado.Add(Registro);
                }
                _Transaccion.Conexion.Close();
                return Resultado;
            }
            catch (Exception Ex)
            {
                _Transaccion.RollBack();
                TRegTablaLiquidacion Registro = new TRegTablaLiquidacion();
                Registro.MsgError = Ex.Message;
                Resultado.Add(Registro);
                Mensajes.Metodos.Save_Msg(this, Ex.Message, "TablaLiquidacion_Listar ");
                return Resultado;
            }
        }

        /// <summary>
        /// Lists severance rows for a Tipo whose day range relates to Dias, as decided by
        /// ConsultarPorTipoYRangoDias. No match yields one record carrying that method's MsgError.
        /// </summary>
        public List<TRegTablaLiquidacion> TablaLiquidacion_ConsultarPorTipoYRangoDias(string pConexion, int Tipo, int Dias)
        {
            List<TRegTablaLiquidacion> Resultado = new List<TRegTablaLiquidacion>();
            try
            {
                //1- Realiza la validacion de la conexion
                if (ValidarConexion(pConexion))
                {
                    //2- Instancia la tabla que administra la clase
                    _TablaLiquidacion = new Planillas.TTablaLiquidacion(_Transaccion.Conexion);
                    //3- Busca los registros que cumplan con los parametros, si no existen el procedimiento retorna false
                    if (_TablaLiquidacion.ConsultarPorTipoYRangoDias(Tipo, Dias))
                    {
                        //4- Copia la lista de registros asignandola al resultado del metodo
                        Resultado = _TablaLiquidacion.ColsList;
                    }
                    else
                    {
                        //5- Si no hay registros que cumplan con los parametros, se retorna un registro con el mensaje de error..
                        TRegTablaLiquidacion Registro = new TRegTablaLiquidacion();
                        Registro.MsgError = _TablaLiquidacion.MsgError;
                        Resultado.Add(Registro);
                    }
                }
                else
                {
                    TRegTablaLiquidacion Registro = new TRegTablaLiquidacion();
                    Registro.MsgError = "Conexión inválida";
                    Resultado.Add(Registro);
                }
                _Transaccion.Conexion.Close();
                return Resultado;
            }
            catch (Exception Ex)
            {
                _Transaccion.RollBack();
                TRegTablaLiquidacion Registro = new TRegTablaLiquidacion();
                Registro.MsgError = Ex.Message;
                Resultado.Add(Registro);
                // This logs under the TablaLiquidacion_Listar label, so log entries from both list
                // methods share one label.
                Mensajes.Metodos.Save_Msg(this, Ex.Message, "TablaLiquidacion_Listar ");
                return Resultado;
            }
        }

        /// <summary>
        /// Inserts one severance row and returns its id as text, or the error message.
        /// </summary>
        public string TablaLiquidacion_Guardar(string pConexion, TRegTablaLiquidacion pTablaLiquidacion)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string Resultado = "";
                //1- Realiza la validacion de la conexion
                if (ValidarConexion(pConexion))
                {
                    //2- Instancia la tabla que administra la clase
                    _TablaLiquidacion = new Planillas.TTablaLiquidacion(_Transaccion.Conexion);
                    //3- Se asignan los datos a la tabla
                    _TablaLiquidacion.Cols = pTablaLiquidacion;
                    //4- Graba el registro;
                    if (!_TablaLiquidacion.Guardar())
                    {
                        _Transaccion.RollBack();
                        return Resultado = _TablaLiquidacion.MsgError;
                    }
                    else
                    {
                        // The id is taken from Cols after Guardar returns.
                        Resultado = _TablaLiquidacion.Cols.id.ToString();
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return Resultado = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return Resultado;
            }
            catch (Exception Ex)
            {
                _Transaccion.RollBack();
                Mensajes.Metodos.Save_Msg(this, Ex.Message, "TablaLiquidacion_Guardar ");
                return Ex.Message;
            }
        }
        /// <summary>
        /// Upserts every item in one transaction: the first failure rolls back all items already
        /// written and returns that item's error. An empty list commits nothing and returns an
        /// empty string.
        /// </summary>
        public string TablaLiquidacion_GuardarLista(string pConexion, List<TRegTablaLiquidacion> pListTablaLiquidacion)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string Resultado = "";
                //1- Realiza la validacion de la conexion
                if (ValidarConexion(pConexion))
                {
                    //2- Instancia la tabla que administra la clase
                    foreach (TRegTablaLiquidacion item in pListTablaLiquidacion)
                    {
                        // A new table object per item keeps state from the previous item out of
                        // the lookup.
                        _TablaLiquidacion = new Planillas.TTablaLiquidacion(_Transaccion.Conexion);
                        // Only id, Tipo, Desde and Hasta are copied for the existence check.
                        // ListKey decides from these whether the row already exists.
                        _TablaLiquidacion.Cols.id = item.id;
                        _TablaLiquidacion.Cols.Tipo = item.Tipo;
                        _TablaLiquidacion.Cols.Desde = item.Desde;
                        _TablaLiquidacion.Cols.Hasta = item.Hasta;

                        //3- Si existe actualiza sino guarda
                        if (_TablaLiquidacion.ListKey())
                        {
                            //3- Se asignan los datos a la tabla
                            _TablaLiquidacion.Cols = item;
                            //4- Graba el registro;
                            if (!_TablaLiquidacion.Modificar())
                            {
                                // Aborts the batch. Rows saved by earlier iterations are undone
                                // too.
                                _Transaccion.RollBack();
                                return Resultado = _TablaLiquidacion.MsgError;
                            }
                        }
                        else
                        {
                            //3- Se asignan los datos a la tabla
                            _TablaLiquidacion.Cols = item;
                            //4- Graba el registro;
                            if (!_TablaLiquidacion.Guardar())
                            {
                                // Same batch-wide rollback for a failed insert.
                                _Transaccion.RollBack();
                                return Resultado = _TablaLiquidacion.MsgError;
                            }
                        }
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return Resultado = "Conexión inválida";
                }
                // Reached only when every item succeeded, so the batch is all-or-nothing.
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return Resultado;
            }
            catch (Exception Ex)
            {
                _Transaccion.RollBack();
                Mensajes.Metodos.Save_Msg(this, Ex.Message, "TablaLiquidacion_GuardarLista ");
                return Ex.Message;
            }
        }

        /// <summary>
        /// Returns an empty string on success, or the error message.
        /// </summary>
        public string TablaLiquidacion_Modificar(string pConexion, TRegTablaLiquidacion pTablaLiquidacion)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string Resultado = "";
                //1- Realiza la validacion de la conexion
                if (ValidarConexion(pConexion))
                {
                    //2- Instancia la tabla que administra la clase
                    _TablaLiquidacion = new Planillas.TTablaLiquidacion(_Transaccion.Conexion);
                    //3- Se asignan los datos a la tabla
                    _TablaLiquidacion.Cols = pTablaLiquidacion;
                    //4- Graba el registro;
                    if (!_TablaLiquidacion.Modificar())
                    {
                        _Transaccion.RollBack();
                        return Resultado = _TablaLiquidacion.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return Resultado = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return Resultado;
            }
            catch (Exception Ex)
            {
                _Transaccion.RollBack();
                Mensajes.Metodos.Save_Msg(this, Ex.Message, "TablaLiquidacion_Modificar ");
                return Ex.Message;
            }
        }

        /// <summary>
        /// Deletes a severance row by id only.
        /// </summary>
        public string TablaLiquidacion_Eliminar(string pConexion, int pId)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string Resultado = "";
                //1- Realiza la validacion de la conexion
                if (ValidarConexion(pConexion))
                {
                    //2- Instancia la tabla que administra la clase
                    _TablaLiquidacion = new Planillas.TTablaLiquidacion(_Transaccion.Conexion);
                    //3- Se asignan los datos a la tabla
                    _TablaLiquidacion.Cols.id = pId;
                    //4- Graba el registro;
                    if (!_TablaLiquidacion.Eliminar())
                    {
                        _Transaccion.RollBack();
                        return Resultado = _TablaLiquidacion.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return Resultado = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return Resultado;
            }
            catch (Exception Ex)
            {
                _Transaccion.RollBack();
                Mensajes.Metodos.Save_Msg(this, Ex.Message, "TablaLiquidacion_Eliminar ");
                return Ex.Message;
            }
        }
        #endregion TablaLiquidacion





        #region TipoHoraConst
        /// <summary>
        /// Looks up a fixed hour type by Valor. No connection or transaction is used, because the
        /// table object is built without one. A miss returns a blank record with no MsgError.
        /// </summary>
        public TRegTipoHoraConst TipoHoraConst_Consulta(string pValor)        
        {
            TRegTipoHoraConst Resultado = new TRegTipoHoraConst();

            try
            {
                // Constructed without a connection, unlike the tables above.
                _TipoHoraConst = new Planillas.TTipoHoraConst();
                _TipoHoraConst.Cols.Valor = pValor;
                if (_TipoHoraConst.ListKey())
                {
                    Resultado = _TipoHoraConst.Cols;
                }

                return Resultado;
            }
            catch (Exception Ex)
            {
                TRegTipoHoraConst Registro = new TRegTipoHoraConst();
                Registro.MsgError = Ex.Message;
                Resultado = Registro;
                Mensajes.Metodos.Save_Msg(this, Ex.Message, "TipoHoraConst_Consulta");
                return Resultado;
            }
        }
        
        /// <summary>
        /// Lists all fixed hour types with no filter and no connection. Failure yields one record
        /// carrying MsgError.
        /// </summary>
        public List<TRegTipoHoraConst> TipoHoraConst_Listar()        
        {
            List<TRegTipoHoraConst> Resultado = new List<TRegTipoHoraConst>();
            try
            {
                _TipoHoraConst = new Planillas.TTipoHoraConst();
                if (_TipoHoraConst.Listar())
                {
                    //4- Copia la lista de registros asignandola al resultado del metodo
                    Resultado = _TipoHoraConst.ColsList;
                }
                else
                {
                    //5- Si no hay registros que cumplan con los parametros, se retorna un registro con el mensaje de error..
                    TRegTipoHoraConst Registro = new TRegTipoHoraConst();
                    Registro.MsgError = _TipoHoraConst.MsgError;
                    Resultado.Add(Registro);
                }
                return Resultado;
            }
            catch (Exception Ex)
            {
                // No transaction is begun in this method, yet the catch still calls RollBack on
                // the shared transaction.
                _Transaccion.RollBack();
                TRegTipoHoraConst Registro = new TRegTipoHoraConst();
                Registro.MsgError = Ex.Message;
                Resultado.Add(Registro);
                Mensajes.Metodos.Save_Msg(this, Ex.Message, "TipoHoraConst_Listar ");
                return Resultado;
            }
        }
        #endregion TipoHoraConst
        #region TipoJornada
        /// <summary>
        /// Looks up a shift type by Id. Unlike most Consulta methods, a miss copies the table's
        /// MsgError into the result, so callers can detect it.
        /// </summary>
        public TRegTipoJornada TipoJornada_Consulta(string pConexion, int pId)
        {
            TRegTipoJornada Resultado = new TRegTipoJornada();
            try
            {
                //Creación del objeto de la tabla TipoJornada
                _TipoJornada = new Planillas.TTipoJornada(_Transaccion.Conexion);

                //1- Realiza la validacion de la conexion
                if (ValidarConexion(pConexion))
                {
                    //2- Instancia la tabla de TipoJornada
                    _TipoJornada = new Planillas.TTipoJornada(_Transaccion.Conexion);
                    //3- Busca el registro que coincida con los parametros
                    _TipoJornada.Cols.Id = pId;
                    if (_TipoJornada.ListKey())
                    {
                        //4- Copia el registro encontrado
                        Resultado = _TipoJornada.Cols;
                    }
                    else
                    {
                        // Sets MsgError on the blank record that was created at the top.
                        Resultado.MsgError = _TipoJornada.MsgError;
                    }

                }
                else
                {
                    TRegTipoJornada Registro = new TRegTipoJornada();
                    Registro.MsgError = "Conexión inválida";
                    Resultado = Registro;
                }
                _Transaccion.Conexion.Close();
                return Resultado;
            }
            catch (Exception Ex)
            {
                TRegTipoJornada Registro = new TRegTipoJornada();
                Registro.MsgError = Ex.Message;
                Resultado = Registro;
                Mensajes.Metodos.Save_Msg(this, Ex.Message, "TipoJornada_Consulta ");
                return Resultado;
            }
        }

        /// <summary>
        /// Same contract as the other Listar methods: the caller checks MsgError on the first
        /// element.
        /// </summary>
        public List<TRegTipoJornada> TipoJornada_Listar(string pConexion, ParamFilter pParam)
        {
            List<TRegTipoJornada> Resultado = new List<TRegTipoJornada>();
            try
            {
                //1- Realiza la validacion de la conexion
                if (ValidarConexion(pConexion))
                {
                    //2- Instancia la tabla que administra la clase
                    _TipoJornada = new Planillas.TTipoJornada(_Transaccion.Conexion);
                    //3- Busca los registros que cumplan con los parametros, si no existen el procedimiento retorna false
                    if (_TipoJornada.Listar(pParam))
                    {
                        //4- Copia la lista de registros asignandola al resultado del metodo
                        Resultado = _TipoJornada.ColsList;
                    }
                    else
                    {
                        //5- Si no hay registros que cumplan con los parametros, se retorna un registro con el mensaje de error..
                        TRegTipoJornada Registro = new TRegTipoJornada();
                        Registro.MsgError = _TipoJornada.MsgError;
                        Resultado.Add(Registro);
                    }
                }
                else
                {
                    TRegTipoJornada Registro = new TRegTipoJornada();
                    Registro.MsgError = "Conexión inválida";
                    Resultado.Add(Registro);
                }
                _Transaccion.Conexion.Close();
                return Resultado;
            }
            catch (Exception Ex)
            {
                _Transaccion.RollBack();
                TRegTipoJornada Registro = new TRegTipoJornada();
                Registro.MsgError = Ex.Message;
                Resultado.Add(Registro);
                Mensajes.Metodos.Save_Msg(this, Ex.Message, "TipoJornada_Listar ");
                return Resultado;
            }
        }

        /// <summary>
        /// Inserts a shift type and returns its Id as text, or the error message.
        /// </summary>
        public string TipoJornada_Guardar(string pConexion, TRegTipoJornada pTipoJornada)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string Resultado = "";
                //1- Realiza la validacion de la conexion
                if (ValidarConexion(pConexion))
                {
                    //2- Instancia la tabla que administra la clase
                    _TipoJornada = new Planillas.TTipoJornada(_Transaccion.Conexion);
                    //3- Se asignan los datos a la tabla
                    _TipoJornada.Cols = pTipoJornada;
                    //4- Graba el registro;
                    if (!_TipoJornada.Guardar())
                    {
                        _Transaccion.RollBack();
                        return Resultado = _TipoJornada.MsgError;
                    }
                    else
                    {
                        Resultado = _TipoJornada.Cols.Id.ToString();
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return Resultado = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return Resultado;
            }
            catch (Exception Ex)
            {
                _Transaccion.RollBack();
                Mensajes.Metodos.Save_Msg(this, Ex.Message, "TipoJornada_Guardar ");
                return Ex.Message;
            }
        }

        /// <summary>
        /// Returns an empty string on success. Any other text is an error.
        /// </summary>
        public string TipoJornada_Modificar(string pConexion, TRegTipoJornada pTipoJornada)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string Resultado = "";
                //1- Realiza la validacion de la conexion
                if (ValidarConexion(pConexion))
                {
                    //2- Instancia la tabla que administra la clase
                    _TipoJornada = new Planillas.TTipoJornada(_Transaccion.Conexion);
                    //3- Se asignan los datos a la tabla
                    _TipoJornada.Cols = pTipoJornada;
                    //4- Graba el registro;
                    if (!_TipoJornada.Modificar())
                    {
                        _Transaccion.RollBack();
                        return Resultado = _TipoJornada.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return Resultado = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return Resultado;
            }
            catch (Exception Ex)
            {
                _Transaccion.RollBack();
                Mensajes.Metodos.Save_Msg(this, Ex.Message, "TipoJornada_Modificar ");
                return Ex.Message;
            }
        }
        /// <summary>
        /// Deletes a shift type by Id alone.
        /// </summary>
        public string TipoJornada_Eliminar(string pConexion, int pId)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string Resultado = "";
                //1- Realiza la validacion de la conexion
                if (ValidarConexion(pConexion))
                {
                    //2- Instancia la tabla que administra la clase
                    _TipoJornada = new Planillas.TTipoJornada(_Transaccion.Conexion);
                    //3- Se asignan los datos a la tabla
                    _TipoJornada.Cols.Id = pId;
                    //4- Graba el registro;
                    if (!_TipoJornada.Eliminar())
                    {
                        _Transaccion.RollBack();
                        return Resultado = _TipoJornada.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return Resultado = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return Resultado;
            }
            catch (Exception Ex)
            {
                _Transaccion.RollBack();
                Mensajes.Metodos.Save_Msg(this, Ex.Message, "TipoJornada_Eliminar ");
                return Ex.Message;
            }
        }
        #endregion TipoJornada
        #region TipoJornadaConst
        /// <summary>
        /// Looks up a fixed shift type by Valor without a connection. A miss returns the table's
        /// MsgError in the record.
        /// </summary>
        public TRegTipoJornadaConst TipoJornadaConst_Consulta(string pValor)        
        {
            TRegTipoJornadaConst Resultado = new TRegTipoJornadaConst();

            try
            {
                _TipoJornadaConst = new Planillas.TTipoJornadaConst();
                _TipoJornadaConst.Cols.Valor = pValor;
                if (_TipoJornadaConst.ListKey())
                {
                    Resultado = _TipoJornadaConst.Cols;
                }
                else
                {
                    Resultado.MsgError = _TipoJornadaConst.MsgError;
                }

                return Resultado;
            }
            catch (Exception Ex)
            {
                TRegTipoJornadaConst Registro = new TRegTipoJornadaConst();
                Registro.MsgError = Ex.Message;
                Resultado = Registro;
                Mensajes.Metodos.Save_Msg(this, Ex.Message, "TipoJornadaConst_Consulta ");
                return Resultado;
            }
        }
        
        /// <summary>
        /// Lists all fixed shift types with no filter and no connection. Failure yields one record
        /// carrying MsgError.
        /// </summary>
        public List<TRegTipoJornadaConst> TipoJornadaConst_Listar()        
        {
            List<TRegTipoJornadaConst> Resultado = new List<TRegTipoJornadaConst>();
            try
            {
                _TipoJornadaConst = new Planillas.TTipoJornadaConst();
                if (_TipoJornadaConst.Listar())
                {
                    //4- Copia la lista de registros asignandola al resultado del metodo
                    Resultado = _TipoJornadaConst.ColsList;
                }
                else
                {
                    //5- Si no hay registros que cumplan con los parametros, se retorna un registro con el mensaje de error..
                    TRegTipoJornadaConst Registro = new TRegTipoJornadaConst();
                    Registro.MsgError = _TipoJornadaConst.MsgError;
                    Resultado.Add(Registro);
                }
                return Resultado;
            }
            catch (Exception Ex)
            {
                _Transaccion.RollBack();
                TRegTipoJornadaConst Registro = new TRegTipoJornadaConst();
                Registro.MsgError = Ex.Message;
                Resultado.Add(Registro);
                Mensajes.Metodos.Save_Msg(this, Ex.Message, "TipoJornadaConst_Listar ");
                return Resultado;
            }
        }
        #endregion TipoJornadaConst
        #region TipoPlanilla
        /// <summary>
        /// Returns the first payroll type that Listar finds for the given record, or null when the
        /// list is empty. It has no connection check and no exception handling, so errors reach the
        /// caller as exceptions.
        /// </summary>
        public TRegTipoPlanilla TipoPlanilla_Consulta(string pConexion, TRegTipoPlanilla pTipoPlanilla)
        {
            _TipoPlanilla = new Planillas.TTipoPlanilla(_Transaccion.Conexion);
            var Resultado = _TipoPlanilla.Listar(pTipoPlanilla);
            // FirstOrDefault yields null, not an error record, when nothing matches.
            return Resultado.FirstOrDefault();
        }

        /// <summary>
        /// Lists payroll types filtered by the fields of pTipoPlanilla. The result is whatever
        /// Listar returns, with no error record when it is empty.
        /// </summary>
        public List<TRegTipoPlanilla> TipoPlanilla_Listar(string pConexion, TRegTipoPlanilla pTipoPlanilla)
        {
            List<TRegTipoPlanilla> Resultado = new List<TRegTipoPlanilla>();
            try
            {
                // This is a read, yet it runs inside a transaction begun here.
                _Transaccion.BeginTransaction();
                //1- Realiza la validacion de la conexion
                if (ValidarConexion(pConexion))
                {
                    //2- Instancia la tabla que administra la clase
                    _TipoPlanilla = new Planillas.TTipoPlanilla(_Transaccion.Conexion);
                    //3- Busca los registros que cumplan con los parametros, si no existen el procedimiento retorna false
                    Resultado = _TipoPlanilla.Listar(pTipoPlanilla);
                }
                else
                {
                    _Transaccion.RollBack();
                    TRegTipoPlanilla Registro = new TRegTipoPlanilla();
                    Registro.MsgError = "Conexión inválida";
                    Resultado.Add(Registro);
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return Resultado;
            }
            catch (Exception Ex)
            {
                // The catch returns the error in a one-element list and, unlike the other methods,
                // does not log it.
                _Transaccion.RollBack();
                TRegTipoPlanilla Registro = new TRegTipoPlanilla();
                Registro.MsgError = Ex.Message;
                Resultado.Add(Registro);

                return Resultado;
            }
        }



        #endregion TipoPlanilla



    }
}

using WELVAVEX.AccesoTablas;
using WELVAVEX.ActivosFijos;
using TDepartamentos = WELVAVEX.Planillas.TDepartamentos;

using WELVAVEX.Mensajes;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;

namespace WELVAVEX.ControlBusiness
{
    /// <summary>
    /// Business facade for fixed assets. Every method works through the shared _Transaccion
    /// connection from the base class, and almost every path closes that connection. A single
    /// instance therefore serves one call at a time, and the fields below hold only the latest data
    /// object used.
    /// </summary>
    public class TActivos : TControlBusiness
    {
        private TActivosFijo _Activos;
        private TAFCierre _AFCierre;
        private TContrato _Contratos;
        private TResponsable _Responsable;
        private TMonedas _Monedas;
        private TClases _Clases;
        private TTipoActivo _TipoActivo;
        private TAreaActivo _AreaActivo;
        private TDepartamentos _Departamentos;
        private TProveedor _Proveedor;
        private TSubTipoActivo _SubTipoActivo;
        private AzureStorageBLOB _Azure;

        public string MsgErrores { get; set; }

        /// <summary>
        /// The base class gets the two system identifiers this module runs under.
        /// </summary>
        public TActivos() : base(GalvoVel.AF, GalvoVel.CB)
        {
            // Starts empty; no method shown here ever sets it.
            MsgErrores = "";
        }


        #region Activos_Consulta
        /// <summary>
        /// Método para consultar registros de la tabla Activos
        /// </summary> 
        /// <param name="pConexion">Parametros de conexión </param>
        /// <param name="Empresa"></param>
        /// <param name="Numero"></param> 
        /// <returns> TRegActivos Cols </returns>
        public TREG_Contratos_Detalle Activos_Consulta(string pConexion, int Empresa, int Numero)
        {
            TREG_Contratos_Detalle response = new TREG_Contratos_Detalle();

            try
            {
                _Activos = new TActivosFijo(_Transaccion.Conexion);
                // The data object is created before the connection check, using the shared
                // connection. When no asset matches the key, the caller gets a new empty record
                // with no MsgError.
                if (ValidarConexion(pConexion))
                {
                    _Activos.Cols.id_empresa  = Empresa;
                    _Activos.Cols.Num_Activo = Numero;

                    if (_Activos.ListKey())
                    {
                        response = _Activos.Cols;
                    }
                }
                else
                {
                    response = new TREG_Contratos_Detalle { MsgError = "Conexión inválida" };
                }

                _Transaccion.Conexion.Close();
                return response;
            }
            catch (Exception ex)
            {
                response = new TREG_Contratos_Detalle { MsgError = ex.Message };
                // The logged context name is "Permisos_Consulta", not this method's name, so
                // search the log under that label.
                Metodos.Save_Msg(this, ex.Message, "Permisos_Consulta");
                return response;
            }
        }
        #endregion Activos_Consulta

        #region Activos_Consulta_NumeroInterno
        /// <summary>
        /// Método para consultar registros de la tabla Activos
        /// </summary> 
        /// <param name="pConexion">Parametros de conexión </param>
        /// <param name="Empresa"></param>
        /// <param name="Numero"></param> 
        /// <returns> TRegActivos Cols </returns>
        public TREG_Contratos_Detalle Activos_Consulta_String(string pConexion, int Empresa, string Numero)
        {
            TREG_Contratos_Detalle response = new TREG_Contratos_Detalle();

            try
            {
                _Activos = new TActivosFijo(_Transaccion.Conexion);
                if (ValidarConexion(pConexion))
                {
                    _Activos.Cols.id_empresa = Empresa;
                    // The lookup key is the company plus Num_Anterior, a text number, not the
                    // numeric Num_Activo.
                    _Activos.Cols.Num_Anterior = Numero;

                    if (_Activos.ListKey_String())
                    {
                        response = _Activos.Cols;
                    }
                }
                else
                {
                    response = new TREG_Contratos_Detalle { MsgError = "Conexión inválida" };
                }

                _Transaccion.Conexion.Close();
                return response;
            }
            catch (Exception ex)
            {
                response = new TREG_Contratos_Detalle { MsgError = ex.Message };
                // Logged under "Permisos_Consulta", the same label as the numeric lookup.
                Metodos.Save_Msg(this, ex.Message, "Permisos_Consulta");
                return response;
            }
        }
        #endregion Activos_Consulta_NumeroInterno

        #region Activos_Modificar
        /// <summary>
        /// Método para modificar registros de la tabla Activos
        /// </summary> 
        /// <param name="pConexion">Parametros de conexión</param>
        /// <param name="pActivos">Registro para modificar</param> 
        /// <returns> string Mensaje de error </returns>
        public string Activos_Modificar(string pConexion, TREG_Contratos_Detalle pActivos)
        {
            try
            {
                // Pattern used by every write method: begin the transaction, validate the
                // connection, call the data object, then roll back and return its MsgError on
                // failure, or commit and close. An empty string means success. On rollback paths
                // the connection is not closed here.
                _Transaccion.BeginTransaction();

                string msgError = "";
                if (ValidarConexion(pConexion))
                {
                    // The caller's record becomes Cols directly, so any values Modificar writes
                    // back into Cols show up in pActivos.
                    _Activos = new TActivosFijo(_Transaccion.Conexion) { Cols = pActivos };
                    if (!_Activos.Modificar())
                    {
                        _Transaccion.RollBack();
                        return msgError = _Activos.MsgError;
                    }
                    
                }
                else
                {
                    _Transaccion.RollBack();
                    return msgError = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return msgError;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "Activos_Modificar ");
                return ex.Message;
            }
        }
        #endregion ActivosModificar

        #region Activos_Guardar
        /// <summary>
        /// Método para guardar registros en la tabla Activos
        /// </summary> 
        /// <param name="pConexion">Parametros de conexión</param>
        /// <param name="pActivos">Registro a guardar</param> 
        /// <returns> string Mensaje de error </returns>
        public string Activos_Guardar(string pConexion, TREG_Contratos_Detalle pActivos)
        {
            try
            {
                _Transaccion.BeginTransaction();

                string msgError = "";
                if (ValidarConexion(pConexion))
                {
                    _Activos = new TActivosFijo(_Transaccion.Conexion) { Cols = pActivos };
                    if (!_Activos.Guardar())
                    {
                        _Transaccion.RollBack();
                        return msgError = _Activos.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return msgError = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();

                return msgError;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "Activos_Guardar");
                return ex.Message;
            }
        }
        #endregion Activos_Guardar

        #region Activos_Eliminar
        /// <summary>
        /// Método para eliminar registros en la tabla Activos
        /// </summary>  
        /// <param name="pConexion">Parametros de conexión</param>
        /// <param name="pId">Número del activo</param>
        /// <param name="pEmpresa">Empresa</param>
        /// <param name="pUsuarioM">Usuario que modifica</param>
        /// <returns> string Mensaje de error </returns>
        public string Activos_Eliminar(string pConexion, int pId, int pEmpresa, string pUsuarioM)
        {
            try
            {
                _Transaccion.BeginTransaction();

                string msgError = "";
                if (ValidarConexion(pConexion))
                {
                    _Activos = new TActivosFijo(_Transaccion.Conexion);

                    _Activos.Cols.Num_Activo = pId;
                    _Activos.Cols.id_empresa = pEmpresa;
                    // The modifying user is set along with the key, so the delete also records who
                    // made it.
                    _Activos.Cols.Usuario_Modifica = pUsuarioM;

                    if (!_Activos.Eliminar())
                    {
                        _Transaccion.RollBack();
                        return msgError = _Activos.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return msgError = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();

                return msgError;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "Activos_Eliminar ");
                return ex.Message;
            }
        }
        #endregion Activos_Eliminar
        #region Contratos_Consulta
        /// <summary>
        /// Método para consultar registros de la tabla Contratos
        /// </summary> 
        /// <param name="pConexion">Parametros de conexión </param>
        /// <param name="Empresa"></param>
        /// <param name="Numero"></param> 
        /// <returns> TRegContratos Cols </returns>
        public TREG_Contratos Contratos_Consulta(string pConexion, int Empresa, int Numero)
        {
            TREG_Contratos response = new TREG_Contratos();

            try
            {
                _Contratos = new TContrato(_Transaccion.Conexion);
                if (ValidarConexion(pConexion))
                { 
                    _Contratos.Cols.Empresa = Empresa;
                    _Contratos.Cols.Contrato_id = Numero;
                    
                    if (_Contratos.ListKey())
                    {
                        response = _Contratos.Cols;
                    }
                }
                else
                {
                    response = new TREG_Contratos { MsgError = "Conexión inválida" };
                }

                _Transaccion.Conexion.Close();
                return response;
            }
            catch (Exception ex)
            {
                response = new TREG_Contratos { MsgError = ex.Message };
                Metodos.Save_Msg(this, ex.Message, "Contratos_Consulta");
                return response;
            }
        }
        #endregion Contratos_Consulta

        #region Contratos_Modificar
        /// <summary>
        /// Método para modificar registros de la tabla Contratos
        /// </summary> 
        /// <param name="pConexion">Parametros de conexión</param>
        /// <param name="pContratos">Registro para modificar</param> 
        /// <returns> string Mensaje de error </returns>
        public string Contratos_Modificar(string pConexion, TREG_Contratos pContratos)
        {
            try
            {
                _Transaccion.BeginTransaction();

                string msgError = "";
                if (ValidarConexion(pConexion))
                {
                    _Contratos = new TContrato(_Transaccion.Conexion) { Cols = pContratos };
                    if (!_Contratos.Modificar())
                    {
                        _Transaccion.RollBack();
                        return msgError = _Contratos.MsgError;
                    }
                 
                }
                else
                {
                    _Transaccion.RollBack();
                    return msgError = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return msgError;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                // A failed update is logged under "Contratos_Consulta", so look for it under that
                // label.
                Metodos.Save_Msg(this, ex.Message, "Contratos_Consulta");
                return ex.Message;
            }
        }
        #endregion ContratosModificar

        #region Contratos_Guardar
        /// <summary>
        /// Método para guardar registros en la tabla Contratos
        /// </summary> 
        /// <param name="pConexion">Parametros de conexión</param>
        /// <param name="pContratos">Registro a guardar</param> 
        /// <returns> string Mensaje de error </returns>
        public string Contratos_Guardar(string pConexion, TREG_Contratos pContratos)
        {
            try
            {
                _Transaccion.BeginTransaction();

                string msgError = "";
                if (ValidarConexion(pConexion))
                {
                    _Contratos = new TContrato(_Transaccion.Conexion) { Cols = pContratos };
                    if (!_Contratos.Guardar())
                    {
                        _Transaccion.RollBack();
                        return msgError = _Contratos.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return msgError = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();

                // On success this returns "ID:" plus the contract id, for example "ID:57", read
                // after Guardar ran. Callers that check for an empty string as success will read a
                // new contract as a failure.
                msgError = "ID:" + _Contratos.Cols.Contrato_id.ToString();

                return msgError;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "Contratos_Guardar");
                return ex.Message;
            }
        }
        #endregion Contratos_Guardar

        #region Contratos_Eliminar
        /// <summary>
        /// Método para eliminar registros en la tabla Contratos
        /// </summary>  
        /// <param name="pConexion">Parametros de conexión</param>
        /// <param name="pId">Número del contrato</param>
        /// <param name="pEmpresa">Empresa</param>
        /// <param name="pUsuarioM">Usuario que modifica</param>
        /// <returns> string Mensaje de error </returns>
        public string Contratos_Eliminar(string pConexion, int pId, int pEmpresa, string pUsuarioM)
        {
            try
            {
                _Transaccion.BeginTransaction();

                string msgError = "";
                if (ValidarConexion(pConexion))
                {
                    _Contratos = new TContrato(_Transaccion.Conexion);

                    // Only the key and the modifying user are set; the other columns keep their
                    // defaults.
                    _Contratos.Cols.Contrato_id = pId;
                    _Contratos.Cols.Empresa = pEmpresa;
                    _Contratos.Cols.Usuario_modifica = pUsuarioM;

                    if (!_Contratos.Eliminar())
                    {
                        _Transaccion.RollBack();
                        return msgError = _Contratos.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return msgError = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();

                return msgError;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "Contratos_Eliminar ");
                return ex.Message;
            }
        }
        #endregion Contratos_Eliminar

        #region Contratos_InsertFile
        /// <summary>
        /// Método para guardar archivos en la tabla Contratos_Archivos
        /// </summary> 
        /// <param name="pConexion">Parametros de conexión</param>
        /// <param name="pArchivo">Registro a guardar</param> 
        /// <returns> string Mensaje de error </returns>
        public string Contratos_InsertFile(string pConexion, TRegContratoArchivos pArchivo)
        {
            try
            {
                _Transaccion.BeginTransaction();

                string msgError = "";
                if (ValidarConexion(pConexion))
                {
                    // The contract data object is reused if an earlier call on this instance left
                    // one in _Contratos. It is created here only when none exists, so the file
                    // insert may run on an object built from that earlier call's connection.
                    if (_Contratos == null)
                    {
                        _Contratos = new TContrato(_Transaccion.Conexion);
                    }
                    if (!_Contratos.InsertFile(pArchivo))
                    { 
                        _Transaccion.RollBack();
                        return msgError = _Contratos.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return msgError = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();

                return msgError;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "Contratos_InsertFile");
                return ex.Message;
            }
        }
        #endregion Contratos_InsertFile

        #region Contratos_DeleteFile
        /// <summary>
        /// Método para eliminar archivos de la tabla Contratos_Archivos
        /// </summary> 
        /// <param name="pConexion">Parametros de conexión</param>
        /// <param name="pParam">Filtro del archivo a eliminar</param> 
        /// <returns> string Mensaje de error </returns>
        public string Contratos_DeleteFile(string pConexion, ParamFilter pParam)
        {
            try
            {
                _Transaccion.BeginTransaction();

                string msgError = "";
                if (ValidarConexion(pConexion))
                {
                    _Contratos = new TContrato(_Transaccion.Conexion);
                    if (!_Contratos.DeleteFile(pParam))
                    {
                        _Transaccion.RollBack();
                        return msgError = _Contratos.MsgError;
                    }

                }
                else
                {
                    _Transaccion.RollBack();
                    return msgError = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return msgError;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "Contratos_DeleteFile");
                return ex.Message;
            }
        }
        #endregion Contratos_DeleteFile

        #region Contratos_GetFiles
        /// <summary>
        /// Método para obtener info de la tabla Contratos_Archivos
        /// </summary> 
        /// <param name="pConexion">Parametros de conexión</param>
        /// <param name="pParam">Filtro de consulta</param> 
        /// <returns> IEnumerable<TRegContratoArchivos> </returns>
        public IEnumerable<TRegContratoArchivos> Contratos_GetFiles(string pConexion, ParamFilter pParam)
        {
            IEnumerable<TRegContratoArchivos>  response;

            try
            {
                _Contratos = new TContrato(_Transaccion.Conexion);
                if (ValidarConexion(pConexion))
                {
                    // The sequence from GetFiles is returned after the connection is closed. If
                    // GetFiles yields rows lazily, enumerating them later will find a closed
                    // connection.
                    response = _Contratos.GetFiles(pParam);
                   
                }
                else
                {
                    // An invalid connection gives an empty sequence, not null, so the caller
                    // cannot tell it apart from a contract with no files.
                    response = Enumerable.Empty<TRegContratoArchivos>();
                }

                _Transaccion.Conexion.Close();

                return response;
            }
            catch (Exception ex)
            {
                response = Enumerable.Empty<TRegContratoArchivos>();
                // A failed file listing is logged under "Contratos_Consulta" too.
                Metodos.Save_Msg(this, ex.Message, "Contratos_Consulta");
                return response;
            }
        }
        #endregion Contratos_GetFiles

        #region Contrato_List_Web
        /// <summary>
        /// Método para consultar registros de la tabla Contratos
        /// </summary> 
        /// <param name="pConexion">Parametros de conexión </param>
        /// <param name="pEmp_Id"></param>  
        /// <returns> List<TREG_Contratos> </returns>
        public List<TREG_Contratos> Contratos_List_Web(string pConexion, int pEmp_Id)
        {
            // List methods without try/catch return null when the connection check fails. Callers
            // must test for null, not for an empty list. An exception reaches the caller, and then
            // the connection is not closed.
            List<TREG_Contratos> response = null;

            if (ValidarConexion(pConexion))
            {
                _Contratos = new TContrato(_Transaccion.Conexion);
                response = _Contratos.Lista_Web(pEmp_Id);
            }
            _Transaccion.Conexion.Close();

            return response;
        }
        #endregion Contrato_List_Web

        #region Responsable_List_Web
        /// <summary>
        /// Método para consultar registros de la tabla Responsable
        /// </summary> 
        /// <param name="pConexion">Parametros de conexión </param>
        /// <param name="pParam">Filtro de consulta</param>  
        /// <returns> List<TREG_Responsable> </returns>
        public List<TREG_Responsable> Responsable_List_Web(string pConexion, ParamFilter pParam)
        {
            List<TREG_Responsable> response = null;

            if (ValidarConexion(pConexion))
            {
                _Responsable = new TResponsable(_Transaccion.Conexion);
                response = _Responsable.Lista_Web(pParam);
            }
            _Transaccion.Conexion.Close();

            return response;
        }
        #endregion Responsable_List_Web

        #region Moneda_List_Web
        /// <summary>
        /// Método para consultar registros de la tabla Monedas
        /// </summary> 
        /// <param name="pConexion">Parametros de conexión </param>
        /// <param name="pParam">Filtro de consulta</param>  
        /// <returns> List<TREG_Monedas> </returns>
        public List<TREG_Monedas> Moneda_List_Web(string pConexion, ParamFilter pParam)
        {
            List<TREG_Monedas> response = null;

            if (ValidarConexion(pConexion))
            {
                _Monedas = new TMonedas(_Transaccion.Conexion);
                response = _Monedas.Lista_Web(pParam);
            }
            _Transaccion.Conexion.Close();

            return response;
        }
        #endregion Moneda_List_Web

        #region Clase_List_Web
        /// <summary>
        /// Método para consultar registros de la tabla Clases
        /// </summary> 
        /// <param name="pConexion">Parametros de conexión </param>
        /// <param name="pParam">Filtro de consulta</param>  
        /// <returns> List<TREG_Clase> </returns>
        public List<TREG_Clase> Clase_List_Web(string pConexion, ParamFilter pParam)
        {
            List<TREG_Clase> response = null;

            if (ValidarConexion(pConexion))
            {
                _Clases = new TClases(_Transaccion.Conexion);
                response = _Clases.Lista_Web(pParam);
            }
            _Transaccion.Conexion.Close();

            return response;
        }
        #endregion Clase_List_Web

        #region Tipo_List_Web
        /// <summary>
        /// Método para consultar registros de la tabla Tipos
        /// </summary> 
        /// <param name="pConexion">Parametros de conexión </param>
        /// <param name="pEmpresa"></param>
        /// <param name="pNumero"></param>  
        /// <returns> List<TREG_TipoActivo> </returns>
        public List<TREG_TipoActivo> Tipo_List_Web(string pConexion, int pEmpresa, int pNumero)
        {
            List<TREG_TipoActivo> response = null;
            // The data object is created before the connection check, so its Cols can be set only
            // in the valid branch. Here pNumero is used as the class id.
            _TipoActivo = new TTipoActivo(_Transaccion.Conexion);

            if (ValidarConexion(pConexion))
            {
                _TipoActivo.Cols.Id_Empresa = pEmpresa;
                _TipoActivo.Cols.Id_Clase = pNumero;

                response = _TipoActivo.Lista_Web();
            }
            _Transaccion.Conexion.Close();

            return response;
        }
        #endregion Tipo_List_Web

        #region SubTipo_List_Web
        /// <summary>
        /// Método para consultar registros de la tabla Sub_Tipos
        /// </summary> 
        /// <param name="pConexion">Parametros de conexión </param>
        /// <param name="pEmpresa"></param>
        /// <param name="pTipo"></param>  
        /// <returns> List<TREG_SubTipoActivo> </returns>
        public List<TREG_SubTipoActivo> SubTipo_List_Web(string pConexion, int pEmpresa, int pTipo)
        {
            List<TREG_SubTipoActivo> response = null;
            _SubTipoActivo = new TSubTipoActivo(_Transaccion.Conexion);

            if (ValidarConexion(pConexion))
            {
                _SubTipoActivo.Cols.id_empresa = pEmpresa;
                _SubTipoActivo.Cols.id_tipo = pTipo;

                response = _SubTipoActivo.Lista_Web();
            }
            _Transaccion.Conexion.Close();

            return response;
        }
        #endregion SubTipo_List_Web

        #region Contrato_Detalle_Insert
        /// <summary>
        /// Método para guardar registros en la tabla Contratos_Detalle
        /// </summary> 
        /// <param name="pConexion">Parametros de conexión</param>
        /// <param name="pDatos">Registro a guardar</param> 
        /// <returns> string Mensaje de error </returns>
        public string Contrato_Detalle_Insert(string pConexion, TREG_Contratos_Detalle pDatos)
        {
            // Works with no transaction, unlike the contract and asset write methods. The check
            // and the insert are not wrapped in one unit, so nothing is rolled back here if a
            // later step fails.
            string response = "";

            if (ValidarConexion(pConexion))
            {
                TContratoDetalle _ContratoDetalle = new TContratoDetalle(_Transaccion.Conexion);

                _ContratoDetalle.Cols = pDatos;
                // A detail row is inserted only when ExisteActivo returns false. A duplicate is
                // reported with the row's Num_Anterior and never written.
                if (!_ContratoDetalle.ExisteActivo())
                {
 
                    if (!_ContratoDetalle.Insert())
                    {
                        response = _ContratoDetalle.MsgError;
                    }
                    else
                    {
                        // On success this returns "ID:" plus the Contrato_id of the detail row,
                        // not an empty string. A caller must tell "ID:" results apart from error
                        // text.
                        response = "ID:" + _ContratoDetalle.Cols.Contrato_id.ToString();
                    }
                }
                else
                {
                    response = "Ya existe un activo con número " + pDatos.Num_Anterior + ".";
                }
            }
            else
            {
                response = "Conexión inválida!";
            }

            _Transaccion.Conexion.Close();

            return response;
        }
        #endregion Contrato_Detalle_Insert

        #region Contrato_Detalle_Update
        /// <summary>
        /// Método para modificar registros en la tabla Contratos_Detalle
        /// </summary> 
        /// <param name="pConexion">Parametros de conexión</param>
        /// <param name="pDatos">Registro a guardar</param> 
        /// <returns> string Mensaje de error </returns>
        public string Contrato_Detalle_Update(string pConexion, TREG_Contratos_Detalle pDatos)
        {
            string response = "";

            if (ValidarConexion(pConexion))
            {
                TContratoDetalle _TaskDetail = new TContratoDetalle(_Transaccion.Conexion);

                _TaskDetail.Cols = pDatos;

                if (!_TaskDetail.Modificar())
                {
                    response = _TaskDetail.MsgError;
                }
            }
            else
            {
                response = "Conexión inválida!";
            }

            _Transaccion.Conexion.Close();

            return response;
        }
        #endregion Contrato_Detalle_Update

        #region Contrato_Detalle_Delete
        /// <summary>
        /// Método para eliminar registros en la tabla Contratos_Detalle
        /// </summary> 
        /// <param name="pConexion">Parametros de conexión</param>
        /// <param name="pDatos">Registro a eliminar</param> 
        /// <returns> string Mensaje de error </returns>
        public string Contrato_Detalle_Delete(string pConexion, TREG_Contratos_Detalle pDatos, string pCS, string pContainer)
        {
            string response = "";

            if (ValidarConexion(pConexion))
            {
                TContratoDetalle _TaskDetail = new TContratoDetalle(_Transaccion.Conexion);

                _TaskDetail.Cols = pDatos;

                // Remove gets the blob connection string and container, so deleting a detail row
                // can also touch cloud storage. That is why they are passed through here.
                if (!_TaskDetail.Remove(pCS, pContainer))
                {
                    response = _TaskDetail.MsgError;
                }
            }
            else
            {
                response = "Conexión inválida!";
            }

            _Transaccion.Conexion.Close();

            return response;
        }
        #endregion Contrato_Detalle_Delete

        #region Empresa_Lista
        /// <summary>
        /// Método para consultar registros de la tabla Empresas_Activos
        /// </summary> 
        /// <param name="pConexion">Parametros de conexión </param>
        /// <param name="pParam">Filtro de consulta</param>  
        /// <returns> List<TRegEmpresasActivos> </returns>
        public List<TRegEmpresasActivos> Empresa_Lista(string pConexion, TRegSegUsuario pUsuario, ParamFilter pParam)
        {
            List<TRegEmpresasActivos> response = null;

            if (ValidarConexion(pConexion))
            {
                TEmpresasActivos _Empresas = new TEmpresasActivos(_Transaccion.Conexion);
                response = _Empresas.Empresa_Lista(pParam);
            }
            _Transaccion.Conexion.Close();

            return response;
        }
        #endregion Empresa_Lista
        #region Empresa_ListKey

        /// <summary>
        /// Método para consultar un registro de la tabla Empresas_Activos
        /// </summary> 
        /// <param name="pConexion">Parametros de conexión </param>
        /// <param name="pEmpresa"></param>
        /// <returns> TRegEmpresasActivos </returns> 
        public TRegEmpresasActivos Empresa_ListKey(string pConexion, int pEmpresa)
        {
            TRegEmpresasActivos response = new TRegEmpresasActivos();

            try
            {
                // This is a read, but it opens a transaction anyway, so it must be committed or
                // rolled back on every path.
                _Transaccion.BeginTransaction();

                if (ValidarConexion(pConexion))
                {
                    TEmpresasActivos _Area = new TEmpresasActivos(_Transaccion.Conexion);
                    response = _Area.ListKey(pEmpresa);
                }
                else
                {
                    _Transaccion.RollBack();
                    response = new TRegEmpresasActivos { MsgError = "Conexión inválida" };
                }

                // Commit runs even after the RollBack in the invalid-connection branch. If the
                // transaction layer rejects a commit with no open transaction, the catch block
                // replaces the "Conexión inválida" message with that exception's text.
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return response;
            }
            catch (Exception ex)
            {
                // This catch does not log through Save_Msg, unlike the other methods. The error
                // reaches the caller only through MsgError.
                _Transaccion.RollBack();
                response = new TRegEmpresasActivos { MsgError = ex.Message };
                return response;
            }
        }
        #endregion Empresa_ListKey

        #region Empresa_Consultar_X_Cedula

        public TRegEmpresasActivos Empresa_Consultar_X_Cedula(string pConexion, string pCedula)
        {
            TRegEmpresasActivos response = new TRegEmpresasActivos();

            try
            {
                // An invalid connection is raised as an exception so the catch block turns it into
                // MsgError. The finally block then closes the connection on every path, including
                // failures.
                if (!ValidarConexion(pConexion))
                {
                    throw new Exception("Conexión inválida");
                }
                var _Empresa = new TEmpresasActivos(_Transaccion.Conexion);
                response = _Empresa.Consultar_X_Cedula(pCedula);
            }
            catch (Exception ex)
            {
                response = new TRegEmpresasActivos { MsgError = ex.Message };
            }
            finally
            {
                _Transaccion.Conexion.Close();
            }

            return response;
        }
        #endregion Empresa_Consultar_X_Cedula

        #region Area_Lista
        /// <summary>
        /// Método para consultar registros de la tabla Area
        /// </summary> 
        /// <param name="pConexion">Parametros de conexión </param>
        /// <param name="pParam">Filtro de consulta</param>  
        /// <returns> List<TREG_AreaActivo> </returns>
        public List<TREG_AreaActivo> Area_Lista(string pConexion, TRegSegUsuario pUsuario, ParamFilter pParam)
        {
            List<TREG_AreaActivo> response = null;

            if (ValidarConexion(pConexion))
            {
                TAreaActivo _Area = new TAreaActivo(_Transaccion.Conexion);
                response = _Area.Area_Lista(pParam);
            }
            _Transaccion.Conexion.Close();

            return response;
        }
        #endregion Area_Lista

        #region Departamento_List_Web
        /// <summary>
        /// Método para consultar registros de la tabla Departamentos
        /// </summary> 
        /// <param name="pConexion">Parametros de conexión </param>
        /// <param name="pEmpresa"></param>
        /// <param name="pNumero"></param>  
        /// <returns> List<TREG_DepartamentoActivo> </returns>
        public List<TREG_DepartamentoActivo> Departamento_List_Web(string pConexion, int pEmpresa, int pNumero)
        {
            List<TREG_DepartamentoActivo> response = null;
            // pNumero is the area used to filter departments.
            _Departamentos = new TDepartamentos(_Transaccion.Conexion);

            if (ValidarConexion(pConexion))
            {
                _Departamentos.Cols.Empresa = pEmpresa;
                _Departamentos.Cols.Area = pNumero;

                response = _Departamentos.Lista_Web();
            }
            _Transaccion.Conexion.Close();

            return response;
        }
        #endregion Departamento_List_Web

        #region Proveedor_Lista
        /// <summary>
        /// Método para consultar registros de la tabla Proveedor
        /// </summary> 
        /// <param name="pConexion">Parametros de conexión </param>
        /// <param name="pParam">Filtro de consulta</param>  
        /// <returns> List<TREG_Proveedores> </returns>
        public List<TREG_Proveedores> Proveedor_Lista(string pConexion, TRegSegUsuario pUsuario, ParamFilter pParam)
        {
            List<TREG_Proveedores> response = null;

            if (ValidarConexion(pConexion))
            {
                TProveedor _Proveedor = new TProveedor(_Transaccion.Conexion);
                response = _Proveedor.Lista_Web(pParam);
            }
            _Transaccion.Conexion.Close();

            return response;
        }
        #endregion Proveedor_Lista

        #region Azure_Storage_UploadBlob
        /// <summary>
        /// Método para guarar el blob en Azure Storage
        /// </summary>
        /// <param name="pFileName"></param>
        /// <param name="pStream"></param>
        /// <param name="pCS_Azure"></param>
        /// <param name="pContainer"></param>
        /// <returns></returns>
        public string Azure_Storage_UploadBlob(string pFileName, System.IO.Stream pStream, string pCS_Azure, string pContainer)
        {
            string response = string.Empty;
            // Every call builds a new storage client from the given connection string and
            // container. _Azure only keeps the most recent one.
            _Azure = new AzureStorageBLOB(pCS_Azure, pContainer);
            if (!_Azure.UploadBlob(pFileName, pStream))
            {
                response = _Azure.MessageError;
            }
            // The storage helpers never use the database, but they still close the shared
            // connection, so a connection left open by another call on this instance is closed
            // too.
            _Transaccion.Conexion.Close();

            return response;
        }
        #endregion Azure_Storage_UploadBlob

        #region Azure_Storage_DeleteBlob
        /// <summary>
        /// Método para eliminar el blob en Azure Storage
        /// </summary>
        /// <param name="pFileName"></param>
        /// <param name="pCS_Azure"></param>
        /// <param name="pContainer"></param>
        /// <returns></returns>
        public string Azure_Storage_DeleteBlob(string pFileName, string pCS_Azure, string pContainer)
        {
            string response = string.Empty;
            _Azure = new AzureStorageBLOB(pCS_Azure, pContainer);
            if (!_Azure.DeleteBlob(pFileName))
            {
                response = _Azure.MessageError;
            }
            _Transaccion.Conexion.Close();

            return response;
        }
        #endregion Azure_Storage_DeleteBlob

        #region Azure_Storage_GetBlob
        /// <summary>
        /// Método para obtener el blob en Azure Storage
        /// </summary>
        /// <param name="pFileName"></param>
        /// <param name="pCS_Azure"></param>
        /// <param name="pContainer"></param>
        /// <returns></returns>
        public byte[] Azure_Storage_GetBlob(string pFileName, string pCS_Azure, string pContainer)
        {
            byte[] response;
            _Azure = new AzureStorageBLOB(pCS_Azure, pContainer);
            // The blob bytes are returned exactly as GetBlob gives them, with no error message set
            // here. A failure shows up only through what GetBlob returns.
            response = _Azure.GetBlob(pFileName);
            _Transaccion.Conexion.Close();

            return response;
        }
        #endregion Azure_Storage_GetBlob

        #region Contrato_Detalle_Validacion_Masiva
        /// <summary>
        /// Método para validar de forma masiva registros de Contratos_Detalle
        /// </summary> 
        /// <param name="pConexion">Parametros de conexión</param>
        /// <param name="pDsArticulos">Registros a validar</param> 
        /// <returns> DataSet con el resultado </returns>
        public DataSet Contrato_Detalle_Validacion_Masiva(string pConexion, DataSet pDsArticulos, int pAccion, string pUsuario)
        {
            DataSet response = null;

            if (ValidarConexion(pConexion))
            {
                TContratoDetalle _Cont_Detalle = new TContratoDetalle(_Transaccion.Conexion);
                
                if (_Cont_Detalle.Validacion_Masiva(pDsArticulos, pAccion, pUsuario))
                {
                    // The result DataSet is the Data of the detail object, filled by
                    // Validacion_Masiva from pDsArticulos, pAccion and pUsuario.
                    response = _Cont_Detalle.Data;
                }
                else
                {
                    // When validation fails, the caller still gets a DataSet, built by
                    // GenereDSError from the error message. Null is returned only when the
                    // connection check fails.
                    response = GenereDSError(_Cont_Detalle.MsgError);
                }
            }
            _Transaccion.Conexion.Close();

            return response;
        }
        #endregion Contrato_Detalle_Validacion_Masiva

        #region Cierre_Consulta
        /// <summary>
        /// Método para consultar registros de la tabla AF_Cierre
        /// </summary> 
        /// <param name="pConexion">Parametros de conexión </param>
        /// <param name="pEmpresa"></param>
        /// <param name="pAno"></param>
        /// <param name="pMes"></param> 
        /// <returns> TRegAFCierre Cols </returns> 
        public TRegAFCierre Cierre_Consulta(string pConexion, int pEmpresa, int pAno, int pMes)
        {
            TRegAFCierre response = new TRegAFCierre();

            try
            {
                _AFCierre = new TAFCierre(_Transaccion.Conexion);
                if (ValidarConexion(pConexion))
                {
                    // The object made just above is replaced here, so the one actually queried is
                    // always this second one.
                    _AFCierre = new TAFCierre(_Transaccion.Conexion);
                
                    _AFCierre.Cols.Empresa = pEmpresa;
                    _AFCierre.Cols.Ano = pAno;
                    _AFCierre.Cols.Mes = pMes;

                    if (_AFCierre.ListKey())
                    {
                        response = _AFCierre.Cols;
                    }
                }
                else
                {
                    response = new TRegAFCierre { MsgError = "Conexión inválida" };
                }

                _Transaccion.Conexion.Close();
                return response;
            }
            catch (Exception ex)
            {
                response = new TRegAFCierre { MsgError = ex.Message };
                Metodos.Save_Msg(this, ex.Message, "Cierre_Consulta ");
                return response;
            }
        }
        #endregion Cierre_Consulta

        #region Cierre_Listar
        /// <summary>
        /// Método para consultar registros de la tabla AF_Cierre
        /// </summary> 
        /// <param name="pConexion">Parametros de conexión </param>
        /// <param name="pParam">Filtro de consulta</param>
        /// <returns> List<TRegAFCierre> </returns> 
        public List<TRegAFCierre> Cierre_Listar(string pConexion, ParamFilter pParam)
        {
            var response = new List<TRegAFCierre>();
            try
            {
                
                
                // Errors come back as a one-item list whose only record has MsgError set. Callers
                // must check that record and not read the list as data.
                if (ValidarConexion(pConexion))
                {
                    _AFCierre = new TAFCierre(_Transaccion.Conexion);
                    if (_AFCierre.Listar(pParam))
                    {
                        // On success the response is replaced by the ColsList instance held by
                        // _AFCierre, not a copy. Later use of _AFCierre on this instance can
                        // affect what the caller holds.
                        response = _AFCierre.ColsList;
                    }
                    else
                    {
                         response.Add( new TRegAFCierre { MsgError = _AFCierre.MsgError });
                    }
                }
                else
                {
                    response.Add(new TRegAFCierre { MsgError = "Conexión inválida" });
                    
                }
                _Transaccion.Conexion.Close();
                return response;
            }
            catch (Exception ex)
            {
                // Listing opens no transaction, so this RollBack runs with none open. The list
                // returned carries a single record whose MsgError holds the exception text.
                _Transaccion.RollBack();
                response.Add(new TRegAFCierre { MsgError = ex.Message });
                Metodos.Save_Msg(this, ex.Message, "Cierre_Listar ");
                return response;
                
            }
        } 
        #endregion Cierre_Listar

        #region Cierre_Guardar
        /// <summary>
        /// Método para guardar registros en la tabla AF_Cierre
        /// </summary> 
        /// <param name="pConexion">Parametros de conexión</param>
        /// <param name="pCierre">Registro a guardar</param> 
        /// <returns> string Mensaje de error </returns>
        public string Cierre_Guardar(string pConexion, TRegAFCierre pCierre)
        {
            try
            {
                _Transaccion.BeginTransaction();

                string msgError = "";
                if (ValidarConexion(pConexion))
                {
                    _AFCierre = new TAFCierre(_Transaccion.Conexion);
                    _AFCierre.Cols = pCierre;
                    
                    if (!_AFCierre.Guardar())
                    {
                        _Transaccion.RollBack();
                        return msgError = _AFCierre.MsgError;
                    }
                    // On success the return text is the saved year, not an empty string. Callers
                    // must not treat a non-empty result as an error here, unlike the other write
                    // methods.
                    msgError = _AFCierre.Cols.Ano.ToString();
                }
                else
                {
                    _Transaccion.RollBack();
                    return msgError = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();

                return msgError;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "Cierre_Guardar ");
                return ex.Message;
            }
        }
        #endregion Cierre_Guardar

        #region Cierre_Modificar
        /// <summary>
        /// Método para modificar registros de la tabla AF_Cierre
        /// </summary> 
        /// <param name="pConexion">Parametros de conexión</param>
        /// <param name="pCierre">Registro a guardar</param> 
        /// <returns> string Mensaje de error </returns>
        public string Cierre_Modificar(string pConexion, TRegAFCierre pCierre)
        {
            try
            {
                _Transaccion.BeginTransaction();

                string msgError = "";
                if (ValidarConexion(pConexion))
                {
                    _AFCierre = new TAFCierre(_Transaccion.Conexion);
                    _AFCierre.Cols = pCierre;

                    if (!_AFCierre.Modificar())
                    {
                        _Transaccion.RollBack();
                        return msgError = _AFCierre.MsgError;
                    }

                }
                else
                {
                    _Transaccion.RollBack();
                    return msgError = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return msgError;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "Cierre_Modificar ");
                return ex.Message;
            }
        }
        #endregion Cierre_Modificar

        #region Cierre_Eliminar
        /// <summary>
        /// Método para eliminar registros en la tabla Cierre
        /// </summary>  
        /// <param name="pConexion">Parametros de conexión</param>
        /// <returns> string Mensaje de error </returns>
        public string Cierre_Eliminar(string pConexion, int pEmpresa, int pAno, int pMes)
        {
            try
            {
                _Transaccion.BeginTransaction();

                string msgError = "";
                if (ValidarConexion(pConexion))
                {
                    // Only the key (company, year, month) is filled in before the delete.
                    _AFCierre = new TAFCierre(_Transaccion.Conexion);

                    _AFCierre.Cols.Empresa = pEmpresa;
                    _AFCierre.Cols.Ano = pAno;
                    _AFCierre.Cols.Mes = pMes;

                    if (!_AFCierre.Eliminar())
                    {
                        _Transaccion.RollBack();
                        return msgError = _AFCierre.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return msgError = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();

                return msgError;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "Cierre_Eliminar ");
                return ex.Message;
            }
           
        }
        #endregion Cierre_Eliminar
    }
}

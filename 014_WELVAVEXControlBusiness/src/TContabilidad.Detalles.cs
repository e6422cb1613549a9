/*
 * Wraps the Contabilidad data classes TDetalleCentroCostos, TDetalleCentroUtilidad,
 * TDetalleInterfazAuxiliares, TDetallePlantillas, TEmpresasImagen and TEncaPlantillas in business
 * calls that catch every exception in their own body, log it through Mensajes.Metodos.Save_Msg and
 * hand the message back as data. Each call checks pConexion with ValidarConexion, builds a fresh
 * data object on the shared _Transaccion.Conexion, stores it in the matching instance field, fills
 * its Cols record and runs the data operation. Write methods begin the shared transaction first,
 * roll it back and return the error text on any failure, and commit and close the connection only
 * on success. A write returns one string that is either an error text or that method's success
 * value: empty, a key, or a name. Read methods begin no transaction and return records or lists
 * whose MsgError field carries any error.
 */
using System;
using System.Collections.Generic;

namespace WELVAVEX.ControlBusiness
{
    public partial class TContabilidad : TControlBusiness
    {

        #region DetalleCentroCostos

        /// <summary>
        /// Returns the rows matched by pParam from the data object's Listar call. Errors come back
        /// inside the list rather than as an exception: a single record with only MsgError set,
        /// whether the cause is Listar, an invalid connection or a caught exception.
        /// </summary>
        public List<AccesoTablas.TRegDetalleCentroCostos> DetalleCentroCostos_Listar(string pConexion, AccesoTablas.ParamFilter pParam)
        {
            // Starts empty so the error branches and the catch can append one error record; on
            // success it is replaced by the data object's own list.
            List<AccesoTablas.TRegDetalleCentroCostos> tmpList = new List<AccesoTablas.TRegDetalleCentroCostos>();
            try
            {
                // The connection is checked before the data object is built, so an invalid
                // pConexion never constructs TDetalleCentroCostos here.
                if (ValidarConexion(pConexion))
                {
                    // A new data object per call, kept in the _DetalleCentroCostos field, so the
                    // field only reflects the most recent call on this instance; it works on the
                    // shared _Transaccion.Conexion.
                    _DetalleCentroCostos = new Contabilidad.TDetalleCentroCostos(_Transaccion.Conexion);
                    if (_DetalleCentroCostos.Listar(pParam))
                    {
                        // Hands back the list the data object filled; an empty result set gives an
                        // empty list, which differs from the error shape of exactly one entry with
                        // MsgError filled.
                        tmpList = _DetalleCentroCostos.ColsList;
                    }
                    else
                    {
                        // The failure text from Listar is copied into a lone placeholder record so
                        // the return type stays a list.
                        tmpList.Add(new AccesoTablas.TRegDetalleCentroCostos { MsgError = _DetalleCentroCostos.MsgError });
                    }
                }
                else
                {
                    tmpList.Add(new AccesoTablas.TRegDetalleCentroCostos { MsgError = "Conexión inválida" });
                }

                // Close runs on the success path and on both MsgError paths, since none of them
                // returns before this line.
                _Transaccion.Conexion.Close();
                return tmpList;
            }
            catch (Exception ex)
            {
                // The catch calls RollBack on the shared transaction, logs under the tag
                // DetalleCentroCostos_Listar and appends an error record; if the exception came
                // after ColsList was assigned, for instance from Close, the error record lands at
                // the end of that returned list.
                _Transaccion.RollBack();
                tmpList.Add(new AccesoTablas.TRegDetalleCentroCostos { MsgError = ex.Message });
                Mensajes.Metodos.Save_Msg(this, ex.Message, "DetalleCentroCostos_Listar ");
                return tmpList;
            }
        }

        /// <summary>
        /// Inserts pDetalleCentroCostos through Guardar inside a transaction and returns the
        /// record's Centro as text on success, for example Centro 12 gives "12"; failures return
        /// the data object's MsgError, "Conexión inválida" or the exception message through the
        /// same string.
        /// </summary>
        public string DetalleCentroCostos_Guardar(string pConexion, AccesoTablas.TRegDetalleCentroCostos pDetalleCentroCostos)
        {
            try
            {
                // The transaction is begun before the connection is validated, which is why the
                // invalid-connection branch below also rolls back.
                _Transaccion.BeginTransaction();
                string retVal = "";

                if (ValidarConexion(pConexion))
                {
                    _DetalleCentroCostos = new Contabilidad.TDetalleCentroCostos(_Transaccion.Conexion);
                    // Cols is set from the caller's record; the Centro returned below is read from
                    // Cols after Guardar has run.
                    _DetalleCentroCostos.Cols = pDetalleCentroCostos;

                    // A false result rolls back and returns before Commit and Close, passing back
                    // the data object's own error text.
                    if (!_DetalleCentroCostos.Guardar())
                    {
                        _Transaccion.RollBack();
                        return retVal = _DetalleCentroCostos.MsgError;
                    }

                    retVal = _DetalleCentroCostos.Cols.Centro.ToString();
                }
                else
                {
                    // No data operation ran on this branch; the rollback only ends the transaction
                    // opened at the top.
                    _Transaccion.RollBack();
                    return retVal = "Conexión inválida";
                }

                // Reached only when Guardar returned true; commit first, then close the shared
                // connection.
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return retVal;
            }
            catch (Exception ex)
            {
                // Any exception, including one thrown by Commit or Close, rolls back, is logged
                // with the tag DetalleCentroCostos_Guardar and is returned as plain text in place
                // of the key.
                _Transaccion.RollBack();
                Mensajes.Metodos.Save_Msg(this, ex.Message, "DetalleCentroCostos_Guardar ");
                return ex.Message;
            }
        }

        /// <summary>
        /// Updates the row described by pDetalleCentroCostos via Modificar under the same begin,
        /// validate, roll back or commit sequence as the insert, but returns an empty string on
        /// success, so a non-empty result can only come from a failure path.
        /// </summary>
        public string DetalleCentroCostos_Modificar(string pConexion, AccesoTablas.TRegDetalleCentroCostos pDetalleCentroCostos)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string retVal = "";

                if (ValidarConexion(pConexion))
                {
                    _DetalleCentroCostos = new Contabilidad.TDetalleCentroCostos(_Transaccion.Conexion);
                    _DetalleCentroCostos.Cols = pDetalleCentroCostos;

                    // Failure rolls back and returns Modificar's MsgError; success falls through
                    // to Commit.
                    if (!_DetalleCentroCostos.Modificar())
                    {
                        _Transaccion.RollBack();
                        return retVal = _DetalleCentroCostos.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return retVal = "Conexión inválida";
                }

                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return retVal;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Mensajes.Metodos.Save_Msg(this, ex.Message, "DetalleCentroCostos_Modificar ");
                return ex.Message;
            }
        }

        /// <summary>
        /// Deletes the row keyed by pCentro and pCuenta, which are written into the Cols record of
        /// the freshly built data object; this relies on Cols being available right after
        /// construction, otherwise the resulting exception is caught and its message returned.
        /// Success returns an empty string.
        /// </summary>
        public string DetalleCentroCostos_Eliminar(string pConexion, int pCentro, int pCuenta)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string retVal = "";

                if (ValidarConexion(pConexion))
                {
                    _DetalleCentroCostos = new Contabilidad.TDetalleCentroCostos(_Transaccion.Conexion);
                    _DetalleCentroCostos.Cols.Centro = pCentro;
                    _DetalleCentroCostos.Cols.Cuenta = pCuenta;

                    // A false result from Eliminar rolls back and returns its MsgError; a true
                    // result falls through to Commit.
                    if (!_DetalleCentroCostos.Eliminar())
                    {
                        _Transaccion.RollBack();
                        return retVal = _DetalleCentroCostos.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return retVal = "Conexión inválida";
                }

                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return retVal;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Mensajes.Metodos.Save_Msg(this, ex.Message, "DetalleCentroCostos_Eliminar ");
                return ex.Message;
            }
        }


        #endregion
        #region DetalleCentroUtilidad

        /// <summary>
        /// Looks up one DetalleCentroUtilidad row by pCentro, pTipoRef and pReferencia through
        /// ListKey. A hit returns the data object's Cols; a miss returns the blank record created
        /// at the start, whose MsgError this method leaves unset, so a miss reads as an empty
        /// record rather than an error.
        /// </summary>
        public AccesoTablas.TRegDetalleCentroUtilidad DetalleCentroUtilidad_Consulta(string pConexion, int pCentro, int pTipoRef, int pReferencia)
        {
            AccesoTablas.TRegDetalleCentroUtilidad tmpRegDetalleCentroUtilidad = new AccesoTablas.TRegDetalleCentroUtilidad();
            try
            {
                _DetalleCentroUtilidad = new Contabilidad.TDetalleCentroUtilidad(_Transaccion.Conexion);
                if (ValidarConexion(pConexion))
                {
                    _DetalleCentroUtilidad = new Contabilidad.TDetalleCentroUtilidad(_Transaccion.Conexion);
                    _DetalleCentroUtilidad.Cols.Centro = pCentro;
                    _DetalleCentroUtilidad.Cols.TipoRef = pTipoRef;
                    _DetalleCentroUtilidad.Cols.Referencia = pReferencia;
                    // ListKey runs with only the three key fields set by this method; when it
                    // returns true the populated Cols becomes the result.
                    if (_DetalleCentroUtilidad.ListKey())
                    {
                        tmpRegDetalleCentroUtilidad = _DetalleCentroUtilidad.Cols;
                    }
                }
                else
                {
                    tmpRegDetalleCentroUtilidad = new AccesoTablas.TRegDetalleCentroUtilidad { MsgError = "Conexión inválida" };
                }

                // The lookup opens no transaction; the connection is just closed afterwards.
                _Transaccion.Conexion.Close();
                return tmpRegDetalleCentroUtilidad;
            }
            catch (Exception ex)
            {
                // The catch replaces whatever was found with a fresh record holding only the
                // exception text and logs it under DetalleCentroUtilidad_Consulta; it calls no
                // RollBack.
                tmpRegDetalleCentroUtilidad = new AccesoTablas.TRegDetalleCentroUtilidad { MsgError = ex.Message };
                Mensajes.Metodos.Save_Msg(this, ex.Message, "DetalleCentroUtilidad_Consulta ");
                return tmpRegDetalleCentroUtilidad;
            }
        }

        /// <summary>
        /// Same list contract as DetalleCentroCostos_Listar: the filtered rows, or a single record
        /// whose MsgError explains why there are none.
        /// </summary>
        public List<AccesoTablas.TRegDetalleCentroUtilidad> DetalleCentroUtilidad_Listar(string pConexion, AccesoTablas.ParamFilter pParam)
        {
            List<AccesoTablas.TRegDetalleCentroUtilidad> tmpList = new List<AccesoTablas.TRegDetalleCentroUtilidad>();
            try
            {
                if (ValidarConexion(pConexion))
                {
                    _DetalleCentroUtilidad = new Contabilidad.TDetalleCentroUtilidad(_Transaccion.Conexion);
                    if (_DetalleCentroUtilidad.Listar(pParam))
                    {
                        tmpList = _DetalleCentroUtilidad.ColsList;
                    }
                    else
                    {
                        tmpList.Add(new AccesoTablas.TRegDetalleCentroUtilidad { MsgError = _DetalleCentroUtilidad.MsgError });
                    }
                }
                else
                {
                    tmpList.Add(new AccesoTablas.TRegDetalleCentroUtilidad { MsgError = "Conexión inválida" });
                }

                _Transaccion.Conexion.Close();
                return tmpList;
            }
            catch (Exception ex)
            {
                // As in the other Listar methods, the catch rolls back the shared transaction and
                // appends the exception text as one more record.
                _Transaccion.RollBack();
                tmpList.Add(new AccesoTablas.TRegDetalleCentroUtilidad { MsgError = ex.Message });
                Mensajes.Metodos.Save_Msg(this, ex.Message, "DetalleCentroUtilidad_Listar ");
                return tmpList;
            }
        }

        /// <summary>
        /// Inserts a DetalleCentroUtilidad record and returns only its Centro as text on success,
        /// even though the lookup and delete key also uses TipoRef and Referencia; two inserts for
        /// Centro 5 with different references both return "5".
        /// </summary>
        public string DetalleCentroUtilidad_Guardar(string pConexion, AccesoTablas.TRegDetalleCentroUtilidad pDetalleCentroUtilidad)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string retVal = "";

                if (ValidarConexion(pConexion))
                {
                    _DetalleCentroUtilidad = new Contabilidad.TDetalleCentroUtilidad(_Transaccion.Conexion);
                    _DetalleCentroUtilidad.Cols = pDetalleCentroUtilidad;

                    if (!_DetalleCentroUtilidad.Guardar())
                    {
                        _Transaccion.RollBack();
                        return retVal = _DetalleCentroUtilidad.MsgError;
                    }

                    retVal = _DetalleCentroUtilidad.Cols.Centro.ToString();
                }
                else
                {
                    _Transaccion.RollBack();
                    return retVal = "Conexión inválida";
                }

                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return retVal;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Mensajes.Metodos.Save_Msg(this, ex.Message, "DetalleCentroUtilidad_Guardar ");
                return ex.Message;
            }
        }

        /// <summary>
        /// Updates via Modificar inside a transaction; success returns an empty string, failure
        /// returns the rollback reason.
        /// </summary>
        public string DetalleCentroUtilidad_Modificar(string pConexion, AccesoTablas.TRegDetalleCentroUtilidad pDetalleCentroUtilidad)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string retVal = "";

                if (ValidarConexion(pConexion))
                {
                    _DetalleCentroUtilidad = new Contabilidad.TDetalleCentroUtilidad(_Transaccion.Conexion);
                    _DetalleCentroUtilidad.Cols = pDetalleCentroUtilidad;

                    if (!_DetalleCentroUtilidad.Modificar())
                    {
                        _Transaccion.RollBack();
                        return retVal = _DetalleCentroUtilidad.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return retVal = "Conexión inválida";
                }

                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return retVal;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Mensajes.Metodos.Save_Msg(this, ex.Message, "DetalleCentroUtilidad_Modificar ");
                return ex.Message;
            }
        }

        /// <summary>
        /// Deletes the row selected by pCentro, pTipoRef and pReferencia, the same three fields the
        /// Consulta lookup sets, and returns an empty string on success.
        /// </summary>
        public string DetalleCentroUtilidad_Eliminar(string pConexion, int pCentro, int pTipoRef, int pReferencia)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string retVal = "";

                if (ValidarConexion(pConexion))
                {
                    _DetalleCentroUtilidad = new Contabilidad.TDetalleCentroUtilidad(_Transaccion.Conexion);
                    _DetalleCentroUtilidad.Cols.Centro = pCentro;
                    _DetalleCentroUtilidad.Cols.TipoRef = pTipoRef;
                    _DetalleCentroUtilidad.Cols.Referencia = pReferencia;

                    if (!_DetalleCentroUtilidad.Eliminar())
                    {
                        _Transaccion.RollBack();
                        return retVal = _DetalleCentroUtilidad.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return retVal = "Conexión inválida";
                }

                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return retVal;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Mensajes.Metodos.Save_Msg(this, ex.Message, "DetalleCentroUtilidad_Eliminar ");
                return ex.Message;
            }
        }


        #endregion
        #region DetalleInterfazAuxiliares

        /// <summary>
        /// Looks up one DetalleInterfazAuxiliares row by pEmpresa, pID and pLinea through ListKey,
        /// returning the filled Cols on a hit and a blank record on a miss; exceptions are logged
        /// under the tag InterfazAuxiliares_Consulta.
        /// </summary>
        public AccesoTablas.TRegDetalleInterfazAuxiliares DetalleInterfazAuxiliares_Consulta(string pConexion, int pEmpresa, int pID, int pLinea)
        {
            AccesoTablas.TRegDetalleInterfazAuxiliares tmpRegInterfazAuxiliares = new AccesoTablas.TRegDetalleInterfazAuxiliares();
            try
            {
                _DetalleInterfazAuxiliares = new Contabilidad.TDetalleInterfazAuxiliares(_Transaccion.Conexion);
                if (ValidarConexion(pConexion))
                {
                    _DetalleInterfazAuxiliares = new Contabilidad.TDetalleInterfazAuxiliares(_Transaccion.Conexion);
                    _DetalleInterfazAuxiliares.Cols.Empresa = pEmpresa;
                    _DetalleInterfazAuxiliares.Cols.ID = pID;
                    _DetalleInterfazAuxiliares.Cols.Linea = pLinea;
                    if (_DetalleInterfazAuxiliares.ListKey())
                    {
                        tmpRegInterfazAuxiliares = _DetalleInterfazAuxiliares.Cols;
                    }
                }
                else
                {
                    tmpRegInterfazAuxiliares = new AccesoTablas.TRegDetalleInterfazAuxiliares { MsgError = "Conexión inválida" };
                }

                _Transaccion.Conexion.Close();
                return tmpRegInterfazAuxiliares;
            }
            catch (Exception ex)
            {
                tmpRegInterfazAuxiliares = new AccesoTablas.TRegDetalleInterfazAuxiliares { MsgError = ex.Message };
                Mensajes.Metodos.Save_Msg(this, ex.Message, "InterfazAuxiliares_Consulta ");
                return tmpRegInterfazAuxiliares;
            }
        }

        /// <summary>
        /// Returns the rows selected by pParam, or a one-element list whose MsgError holds the
        /// Listar error, the invalid-connection text or the exception message.
        /// </summary>
        public List<AccesoTablas.TRegDetalleInterfazAuxiliares> DetalleInterfazAuxiliares_Listar(string pConexion, AccesoTablas.ParamFilter pParam)
        {
            List<AccesoTablas.TRegDetalleInterfazAuxiliares> tmpList = new List<AccesoTablas.TRegDetalleInterfazAuxiliares>();
            try
            {
                if (ValidarConexion(pConexion))
                {
                    _DetalleInterfazAuxiliares = new Contabilidad.TDetalleInterfazAuxiliares(_Transaccion.Conexion);
                    if (_DetalleInterfazAuxiliares.Listar(pParam))
                    {
                        tmpList = _DetalleInterfazAuxiliares.ColsList;
                    }
                    else
                    {
                        tmpList.Add(new AccesoTablas.TRegDetalleInterfazAuxiliares { MsgError = _DetalleInterfazAuxiliares.MsgError });
                    }
                }
                else
                {
                    tmpList.Add(new AccesoTablas.TRegDetalleInterfazAuxiliares { MsgError = "Conexión inválida" });
                }

                _Transaccion.Conexion.Close();
                return tmpList;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                tmpList.Add(new AccesoTablas.TRegDetalleInterfazAuxiliares { MsgError = ex.Message });
                Mensajes.Metodos.Save_Msg(this, ex.Message, "InterfazAuxiliares_Listar ");
                return tmpList;
            }
        }

        /// <summary>
        /// Inserts a DetalleInterfazAuxiliares record; unlike the other inserts in this file it
        /// returns no key, so the empty string is its success value.
        /// </summary>
        public string DetalleInterfazAuxiliares_Guardar(string pConexion, AccesoTablas.TRegDetalleInterfazAuxiliares pInterfazAuxiliares)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string retVal = "";

                if (ValidarConexion(pConexion))
                {
                    _DetalleInterfazAuxiliares = new Contabilidad.TDetalleInterfazAuxiliares(_Transaccion.Conexion);
                    _DetalleInterfazAuxiliares.Cols = pInterfazAuxiliares;

                    if (!_DetalleInterfazAuxiliares.Guardar())
                    {
                        _Transaccion.RollBack();
                        return retVal = _DetalleInterfazAuxiliares.MsgError;
                    }

                    // Success is the empty string, so any non-empty return from this method comes
                    // from a failure path.
                    retVal = "";
                }
                else
                {
                    _Transaccion.RollBack();
                    return retVal = "Conexión inválida";
                }

                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return retVal;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Mensajes.Metodos.Save_Msg(this, ex.Message, "InterfazAuxiliares_Guardar ");
                return ex.Message;
            }
        }

        /// <summary>
        /// Updates via Modificar; an empty string means the update was committed.
        /// </summary>
        public string DetalleInterfazAuxiliares_Modificar(string pConexion, AccesoTablas.TRegDetalleInterfazAuxiliares pInterfazAuxiliares)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string retVal = "";

                if (ValidarConexion(pConexion))
                {
                    _DetalleInterfazAuxiliares = new Contabilidad.TDetalleInterfazAuxiliares(_Transaccion.Conexion);
                    _DetalleInterfazAuxiliares.Cols = pInterfazAuxiliares;

                    if (!_DetalleInterfazAuxiliares.Modificar())
                    {
                        _Transaccion.RollBack();
                        return retVal = _DetalleInterfazAuxiliares.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return retVal = "Conexión inválida";
                }

                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return retVal;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Mensajes.Metodos.Save_Msg(this, ex.Message, "InterfazAuxiliares_Modificar ");
                return ex.Message;
            }
        }

        /// <summary>
        /// Deletes the row keyed by pEmpresa, pID and pLinea, the same three fields the Consulta
        /// above uses; success returns an empty string.
        /// </summary>
        public string DetalleInterfazAuxiliares_Eliminar(string pConexion, int pEmpresa, int pID, int pLinea)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string retVal = "";

                if (ValidarConexion(pConexion))
                {
                    _DetalleInterfazAuxiliares = new Contabilidad.TDetalleInterfazAuxiliares(_Transaccion.Conexion);
                    _DetalleInterfazAuxiliares.Cols.Empresa = pEmpresa;
                    _DetalleInterfazAuxiliares.Cols.ID = pID;
                    _DetalleInterfazAuxiliares.Cols.Linea = pLinea;

                    if (!_DetalleInterfazAuxiliares.Eliminar())
                    {
                        _Transaccion.RollBack();
                        return retVal = _DetalleInterfazAuxiliares.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return retVal = "Conexión inválida";
                }

                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return retVal;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Mensajes.Metodos.Save_Msg(this, ex.Message, "InterfazAuxiliares_Eliminar ");
                return ex.Message;
            }
        }


        #endregion
        #region DetallePlantillas

        /// <summary>
        /// Looks up by pPlantilla alone through ListKey. The data object is built once, before
        /// validation, and that same instance is used for the lookup; a miss returns the blank
        /// record.
        /// </summary>
        public AccesoTablas.TRegDetallePlantillas DetallePlantillas_Consulta(string pConexion, int pPlantilla)
        {
            AccesoTablas.TRegDetallePlantillas tmpRegDetallePlantillas = new AccesoTablas.TRegDetallePlantillas();
            try
            {
                _DetallePlantillas = new Contabilidad.TDetallePlantillas(_Transaccion.Conexion);
                if (ValidarConexion(pConexion))
                {
                    _DetallePlantillas.Cols.Plantilla = pPlantilla;
                    if (_DetallePlantillas.ListKey())
                    {
                        tmpRegDetallePlantillas = _DetallePlantillas.Cols;
                    }
                }
                else
                {
                    tmpRegDetallePlantillas = new AccesoTablas.TRegDetallePlantillas { MsgError = "Conexión inválida" };
                }

                _Transaccion.Conexion.Close();
                return tmpRegDetallePlantillas;
            }
            catch (Exception ex)
            {
                tmpRegDetallePlantillas = new AccesoTablas.TRegDetallePlantillas { MsgError = ex.Message };
                Mensajes.Metodos.Save_Msg(this, ex.Message, "DetallePlantillas_Consulta");
                return tmpRegDetallePlantillas;
            }
        }

        /// <summary>
        /// Lists the detail rows of template pPlantilla through PlantillasDetalle_Listar instead of
        /// a ParamFilter; errors come back as a list with one record whose MsgError is set.
        /// </summary>
        public List<AccesoTablas.TRegDetallePlantillas> DetallePlantillas_Listar(string pConexion, int pPlantilla)
        {
            List<AccesoTablas.TRegDetallePlantillas> tmpList = new List<AccesoTablas.TRegDetallePlantillas>();
            try
            {
                _DetallePlantillas = new Contabilidad.TDetallePlantillas(_Transaccion.Conexion);

                if (ValidarConexion(pConexion))
                {
                    // PlantillasDetalle_Listar takes the template number directly; when it returns
                    // true ColsList holds its rows.
                    if (_DetallePlantillas.PlantillasDetalle_Listar(pPlantilla))
                    {
                        tmpList = _DetallePlantillas.ColsList;
                    }
                    else
                    {
                        tmpList.Add(new AccesoTablas.TRegDetallePlantillas { MsgError = _DetallePlantillas.MsgError });
                    }
                }
                else
                {
                    // The error list is built as a new one-element list rather than appended to
                    // tmpList; the caller sees the same single-record shape the other Listar
                    // methods return.
                    AccesoTablas.TRegDetallePlantillas tmpRegDetallePlantillas = new AccesoTablas.TRegDetallePlantillas { MsgError = "Conexión inválida" };
                    tmpList = new List<AccesoTablas.TRegDetallePlantillas> { tmpRegDetallePlantillas };
                }

                _Transaccion.Conexion.Close();
                return tmpList;
            }
            catch (Exception ex)
            {
                // The catch also replaces the list outright, so rows assigned before the exception
                // are dropped; no RollBack is called here.
                AccesoTablas.TRegDetallePlantillas tmpRegDetallePlantillas = new AccesoTablas.TRegDetallePlantillas { MsgError = ex.Message };
                tmpList = new List<AccesoTablas.TRegDetallePlantillas> { tmpRegDetallePlantillas };
                Mensajes.Metodos.Save_Msg(this, ex.Message, "DetallePlantillas_Listar");
                return tmpList;
            }
        }


        #endregion
        #region EmpresasImagen

        /// <summary>
        /// Looks up the image record of company pEmpresa through ListKey; a hit returns Cols, a
        /// miss returns a blank record, and an invalid connection or exception returns a record
        /// with only MsgError set.
        /// </summary>
        public AccesoTablas.TRegEmpresasImagen EmpresasImagen_Consulta(string pConexion, int pEmpresa)
        {
            AccesoTablas.TRegEmpresasImagen tmpRegEmpresasImagen = new AccesoTablas.TRegEmpresasImagen();
            try
            {
                _EmpresasImagen = new Contabilidad.TEmpresasImagen(_Transaccion.Conexion);
                if (ValidarConexion(pConexion))
                {
                    _EmpresasImagen = new Contabilidad.TEmpresasImagen(_Transaccion.Conexion);
                    _EmpresasImagen.Cols.Empresa = pEmpresa;
                    if (_EmpresasImagen.ListKey())
                    {
                        tmpRegEmpresasImagen = _EmpresasImagen.Cols;
                    }
                }
                else
                {
                    tmpRegEmpresasImagen = new AccesoTablas.TRegEmpresasImagen { MsgError = "Conexión inválida" };
                }

                _Transaccion.Conexion.Close();
                return tmpRegEmpresasImagen;
            }
            catch (Exception ex)
            {
                tmpRegEmpresasImagen = new AccesoTablas.TRegEmpresasImagen { MsgError = ex.Message };
                Mensajes.Metodos.Save_Msg(this, ex.Message, "EmpresasImagen_Consulta ");
                return tmpRegEmpresasImagen;
            }
        }

        /// <summary>
        /// Lists image records matching pParam, with the one-record MsgError list on failure.
        /// </summary>
        public List<AccesoTablas.TRegEmpresasImagen> EmpresasImagen_Listar(string pConexion, AccesoTablas.ParamFilter pParam)
        {
            List<AccesoTablas.TRegEmpresasImagen> tmpList = new List<AccesoTablas.TRegEmpresasImagen>();
            try
            {
                if (ValidarConexion(pConexion))
                {
                    _EmpresasImagen = new Contabilidad.TEmpresasImagen(_Transaccion.Conexion);
                    if (_EmpresasImagen.Listar(pParam))
                    {
                        tmpList = _EmpresasImagen.ColsList;
                    }
                    else
                    {
                        tmpList.Add(new AccesoTablas.TRegEmpresasImagen { MsgError = _EmpresasImagen.MsgError });
                    }
                }
                else
                {
                    tmpList.Add(new AccesoTablas.TRegEmpresasImagen { MsgError = "Conexión inválida" });
                }

                _Transaccion.Conexion.Close();
                return tmpList;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                tmpList.Add(new AccesoTablas.TRegEmpresasImagen { MsgError = ex.Message });
                Mensajes.Metodos.Save_Msg(this, ex.Message, "EmpresasImagen_Listar ");
                return tmpList;
            }
        }

        /// <summary>
        /// Inserts an image record and returns Cols.Consecutivo as text, for example Consecutivo 3
        /// yields "3"; failures return their message instead.
        /// </summary>
        public string EmpresasImagen_Guardar(string pConexion, AccesoTablas.TRegEmpresasImagen pEmpresasImagen)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string retVal = "";

                if (ValidarConexion(pConexion))
                {
                    _EmpresasImagen = new Contabilidad.TEmpresasImagen(_Transaccion.Conexion);
                    _EmpresasImagen.Cols = pEmpresasImagen;

                    if (!_EmpresasImagen.Guardar())
                    {
                        _Transaccion.RollBack();
                        return retVal = _EmpresasImagen.MsgError;
                    }

                    // Consecutivo is read after Guardar, so the value Cols holds at that moment is
                    // what the caller gets.
                    retVal = _EmpresasImagen.Cols.Consecutivo.ToString();
                }
                else
                {
                    _Transaccion.RollBack();
                    return retVal = "Conexión inválida";
                }

                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return retVal;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Mensajes.Metodos.Save_Msg(this, ex.Message, "EmpresasImagen_Guardar ");
                return ex.Message;
            }
        }

        /// <summary>
        /// Replaces a company's image record with the incoming one: Eliminar first, then Guardar,
        /// both between one BeginTransaction and one Commit. On success it returns "Nombre:"
        /// followed by Cols.Nombre, for example "Nombre:logo.png"; a failure at either step rolls
        /// back and returns the data object's MsgError.
        /// </summary>
        public string EmpresasImagen_GuardarImagen(string pConexion, AccesoTablas.TRegEmpresasImagen pEmpresasImagen)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string retVal = "";

                if (ValidarConexion(pConexion))
                {
                    _EmpresasImagen = new Contabilidad.TEmpresasImagen(_Transaccion.Conexion);
                    // The same Cols record drives both the delete and the insert, so the delete
                    // uses whatever key fields Eliminar reads from the incoming record.
                    _EmpresasImagen.Cols = pEmpresasImagen;

                    //Borrar registro
                    if (!_EmpresasImagen.Eliminar())
                    {
                        // A failed delete returns here, so the insert is never tried.
                        _Transaccion.RollBack();
                        return retVal = _EmpresasImagen.MsgError;
                    }

                    //Insertar registro nuevo
                    if (!_EmpresasImagen.Guardar())
                    {
                        // The delete has already run at this point; returning before Commit means
                        // this method commits neither step.
                        _Transaccion.RollBack();
                        return retVal = _EmpresasImagen.MsgError;
                    }
                    retVal = "Nombre:" + _EmpresasImagen.Cols.Nombre;
                }
                else
                {
                    _Transaccion.RollBack();
                    return retVal = "Conexión inválida";
                }

                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return retVal;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Mensajes.Metodos.Save_Msg(this, ex.Message, "EmpresasImagen_Guardar ");
                return ex.Message;
            }
        }

        /// <summary>
        /// Updates an image record via Modificar; an empty string is returned on success.
        /// </summary>
        public string EmpresasImagen_Modificar(string pConexion, AccesoTablas.TRegEmpresasImagen pEmpresasImagen)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string retVal = "";

                if (ValidarConexion(pConexion))
                {
                    _EmpresasImagen = new Contabilidad.TEmpresasImagen(_Transaccion.Conexion);
                    _EmpresasImagen.Cols = pEmpresasImagen;

                    if (!_EmpresasImagen.Modificar())
                    {
                        _Transaccion.RollBack();
                        return retVal = _EmpresasImagen.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return retVal = "Conexión inválida";
                }

                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return retVal;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Mensajes.Metodos.Save_Msg(this, ex.Message, "EmpresasImagen_Modificar ");
                return ex.Message;
            }
        }

        /// <summary>
        /// Deletes the image record selected by the company number pEmpresa, the only key field
        /// this method sets; success returns an empty string.
        /// </summary>
        public string EmpresasImagen_Eliminar(string pConexion, int pEmpresa)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string retVal = "";

                if (ValidarConexion(pConexion))
                {
                    _EmpresasImagen = new Contabilidad.TEmpresasImagen(_Transaccion.Conexion);
                    _EmpresasImagen.Cols.Empresa = pEmpresa;

                    if (!_EmpresasImagen.Eliminar())
                    {
                        _Transaccion.RollBack();
                        return retVal = _EmpresasImagen.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return retVal = "Conexión inválida";
                }

                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return retVal;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Mensajes.Metodos.Save_Msg(this, ex.Message, "EmpresasImagen_Eliminar ");
                return ex.Message;
            }
        }

        #endregion
        #region EncaPlantillas

        /// <summary>
        /// Saves a template header and its detail lines as one unit. The header is inserted first,
        /// its ID is passed to GuardarDetallePlantilla together with pListaDetalle, and the header
        /// ID is returned as text on success.
        /// </summary>
        public string EncaPlantillas_Guardar(string pConexion, AccesoTablas.TRegEncaPlantillas pEncaPlantillas, List<AccesoTablas.TRegDetallePlantillas> pListaDetalle)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string retVal = "";
                if (ValidarConexion(pConexion))
                {
                    // The object initializer sets Cols to the caller's header right after the data
                    // object is built on the shared connection.
                    _EncaPlantillas = new Contabilidad.TEncaPlantillas(_Transaccion.Conexion) { Cols = pEncaPlantillas };
                    if (!_EncaPlantillas.Guardar())
                    {
                        _Transaccion.RollBack();
                        return retVal = _EncaPlantillas.MsgError;
                    }
                    else
                    {
                        // The detail save needs the header ID, so it can only run after the header
                        // Guardar returned true; the ID is read from Cols at that point.
                        if (!GuardarDetallePlantilla(_EncaPlantillas.Cols.ID, pListaDetalle))
                        {
                            // Throwing rather than returning sends this failure through the catch,
                            // which calls RollBack after the header insert has run, logs under
                            // EncaPlantillas_Guardar and returns "Ocurrió un error guardando el
                            // detalle de Plantilla" to the caller.
                            throw new Exception("Ocurrió un error guardando el detalle de Plantilla");
                        }

                        // On success the caller gets the header ID as text, for example ID 27
                        // gives "27".
                        retVal = _EncaPlantillas.Cols.ID.ToString();
                    }
                }
                else
                {
                    // No data object was built on this branch; the rollback only ends the
                    // transaction begun above.
                    _Transaccion.RollBack();
                    return retVal = "Conexión inválida";
                }

                // Commit runs only on the success path, because the rollback paths of this method
                // return at once instead of falling through. The caller still gets the
                // message held in retVal.
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return retVal;
            }
            catch (Exception ex)
            {
                // Exceptions from either save, from the detail-failure throw above, or from Commit
                // and Close all end here with a rollback.
                _Transaccion.RollBack();
                Mensajes.Metodos.Save_Msg(this, ex.Message, "EncaPlantillas_Guardar");
                // The caller receives the exception text through the same string that carries the
                // header ID on success.
                return ex.Message;
            }
        }

        #endregion

    }
}

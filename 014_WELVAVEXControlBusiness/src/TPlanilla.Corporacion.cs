/*
 * Exposes lookup, list and save operations over several catalog tables (centro de costo,
 * TipoAsientos, corporación, correo parameters, datos generales, monedas, DatosINS and
 * DeducNoAplicadas) by checking pConexion with ValidarConexion, building a table accessor on the
 * shared _Transaccion.Conexion, making one call on it and turning the outcome into a return value.
 * Read methods return a record or a list and put failure text in MsgError instead of throwing.
 * Write methods call _Transaccion.BeginTransaction first, call RollBack when a step fails, and
 * Commit and close on the normal path, returning a string that is empty, an ID or an error
 * message. The accessor fields such as _CentroCosto and _Correos are instance state that each call
 * replaces, so after a call they hold that call's accessor. Most catch blocks also log the
 * exception text through Metodos.Save_Msg under a method label.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using WELVAVEX.AccesoDatos;
using WELVAVEX.AccesoTablas;
using WELVAVEX.Planillas;
using WELVAVEX.Contabilidad;
using WELVAVEX.Generales;
using WELVAVEX.Mensajes;
using WELVAVEX.CuentasPorCobrar;


namespace WELVAVEX.ControlBusiness
{
    public partial class TPlanilla : TControlBusiness
    {
        /// <summary>
        /// Looks up a single cost centre by the three-part key empresa, cuenta and centro through
        /// ListKey_CXCC, and on success returns the record the accessor loaded into Cols. A failed
        /// lookup still returns a non-null record with only MsgError set, so callers tell success
        /// from failure by MsgError rather than by null.
        /// </summary>
        public TRegCentroCosto CentroCostos_Consulta_CXCC(string pConexion, int pEmpresa, int pCuenta, int pCentroC)
        {
            TRegCentroCosto _Result = new TRegCentroCosto();
            try
            {
                _CentroCosto = new TCentroCosto(_Transaccion.Conexion);
                if (ValidarConexion(pConexion))
                {
                    _CentroCosto = new TCentroCosto(_Transaccion.Conexion);
                    _CentroCosto.Cols.Empresa = pEmpresa;
                    // Cols.ID is a string, so the integer centre code is stored as its decimal
                    // text; for example pCentroC = 15 becomes "15" before the lookup.
                    _CentroCosto.Cols.ID = pCentroC.ToString();
                    _CentroCosto.Cols.Cuenta = pCuenta;
                    if (_CentroCosto.ListKey_CXCC())
                    {
                        _Result = _CentroCosto.Cols;
                    }
                    else
                    {
                        // The accessor's own error text is passed through unchanged, so the
                        // message the caller sees comes from the data layer, not from this method.
                        _Result.MsgError = _CentroCosto.MsgError;
                    }
                }
                else
                {
                    _Result = new TRegCentroCosto { MsgError = "Conexión inválida" };
                }
                // The connection is closed on both the valid and the invalid-connection paths; the
                // catch block returns without reaching this line.
                _Transaccion.Conexion.Close();
                return _Result;
            }
            catch (Exception ex)
            {
                // Any partial result is discarded and replaced by a fresh record that carries only
                // the exception text.
                _Result = new TRegCentroCosto { MsgError = ex.Message };
                Metodos.Save_Msg(this, ex.Message, "CentroCostos_Consulta_CXCC ");
                return _Result;
            }
        }
        /// <summary>
        /// Passes the caller's filter straight to Listar_CXCC and returns the accessor's ColsList
        /// on success. On failure the list holds exactly one element whose MsgError carries the
        /// reason, so a result of Count 1 can be either one real row or an error; check MsgError on
        /// the first element.
        /// </summary>
        public List<TRegCentroCosto> CentroCostos_Listar_CXCC(string pConexion, ParamFilter pParam)
        {
            List<TRegCentroCosto> _Result = new List<TRegCentroCosto>();
            try
            {
                if (ValidarConexion(pConexion))
                {
                    _CentroCosto = new TCentroCosto(_Transaccion.Conexion);
                    if (_CentroCosto.Listar_CXCC(pParam))
                    {
                        // _Result now refers to the accessor's own ColsList, so anything added to
                        // _Result later, including the error record in the catch block, lands in
                        // that same list after the real rows.
                        _Result = _CentroCosto.ColsList;
                    }
                    else
                    {
                        _Result.Add(new TRegCentroCosto { MsgError = _CentroCosto.MsgError });
                    }
                }
                else
                {
                    _Result.Add(new TRegCentroCosto { MsgError = "Conexión inválida" });
                }
                _Transaccion.Conexion.Close();
                return _Result;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                _Result.Add(new TRegCentroCosto { MsgError = ex.Message });
                Metodos.Save_Msg(this, ex.Message, "CentroCostos_Listar_CXCC");
                return _Result;
            }
        }
        /// <summary>
        /// Picks a default cost centre in two steps: list the centres matching pParam with
        /// Listar_CXCC, take the first, then load its full record with BuscarXCentroCostoStr using
        /// that row's Empresa and Centro_Costo. Which centre becomes the default depends only on
        /// the order in which Listar_CXCC returns the rows.
        /// </summary>
        public TRegCentroCosto CentroCostos_CentroDefault(string pConexion, ParamFilter pParam)
        {
            TRegCentroCosto _Result = new TRegCentroCosto();
            try
            {
                _CentroCosto = new TCentroCosto(_Transaccion.Conexion);
                TRegCentroCosto lCC = new TRegCentroCosto();
                if (ValidarConexion(pConexion))
                {
                    if (_CentroCosto.Listar_CXCC(pParam))
                    {
                        // Only the first row of the filtered list is used; later rows are ignored
                        // even if they also match pParam.
                        lCC = _CentroCosto.ColsList.FirstOrDefault();
                        // The second lookup uses Centro_Costo from the listed row, not the ID, so
                        // the returned record is the one BuscarXCentroCostoStr resolves for that
                        // code.
                        if (_CentroCosto.BuscarXCentroCostoStr(lCC.Empresa, lCC.Centro_Costo))
                        {
                            _Result = _CentroCosto.Cols;
                        }
                        else
                        {
                            // The inner lookup failed, so the caller receives a blank record
                            // carrying the accessor's MsgError from BuscarXCentroCostoStr.
                            _Result.MsgError = _CentroCosto.MsgError;
                        }
                    }
                    else
                    {
                        // The listing itself failed; the error comes from Listar_CXCC and the
                        // second lookup is never attempted.
                        _Result.MsgError = _CentroCosto.MsgError;
                    }
                }
                else
                {
                    _Result = new TRegCentroCosto { MsgError = "Conexión inválida" };
                }
                _Transaccion.Conexion.Close();
                return _Result;
            }
            catch (Exception ex)
            {
                _Result = new TRegCentroCosto { MsgError = ex.Message };
                // Errors from this method are logged under the same label as
                // CentroCostos_Consulta_CXCC, so a search of the log for that label finds both
                // methods.
                Metodos.Save_Msg(this, ex.Message, "CentroCostos_Consulta_CXCC ");
                return _Result;
            }
        }

        /// <summary>
        /// Inserts a cost-centre record inside a transaction and returns Cols.ID as text on
        /// success, or the accessor's error or exception text on failure. The same string return
        /// carries either the new ID or a message.
        /// </summary>
        public string CatalogoCentroCosto_Guardar(string pConexion, TRegCentroCosto pCatalogoCentroCosto)
        {
            try
            {
                // The transaction is started before the connection check, so the
                // invalid-connection branch also needs its own RollBack.
                _Transaccion.BeginTransaction();
                string _Result = "";
                if (ValidarConexion(pConexion))
                {
                    _CentroCosto = new TCentroCosto(_Transaccion.Conexion);
                    _CentroCosto.Cols = pCatalogoCentroCosto;
                    if (!_CentroCosto.Guardar())
                    {
                        // The method returns right after RollBack, so Commit and Close are skipped
                        // on this path.
                        _Transaccion.RollBack();
                        return _Result = _CentroCosto.MsgError;
                    }
                    // ID is read after Guardar, so whatever value Guardar wrote into Cols.ID is
                    // what the caller receives.
                    _Result = _CentroCosto.Cols.ID.ToString();
                }
                else
                {
                    _Transaccion.RollBack();
                    return _Result = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return _Result;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "CatalogoCentroCosto_Guardar ");
                return ex.Message;
            }
        }
        /// <summary>
        /// Updates the cost-centre record passed in, using the same transaction pattern as
        /// CatalogoCentroCosto_Guardar. Success returns an empty string, and any non-empty result
        /// is an error message.
        /// </summary>
        public string CatalogoCentroCosto_Modificar(string pConexion, TRegCentroCosto pCatalogoCentroCosto)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string _Result = "";
                if (ValidarConexion(pConexion))
                {
                    _CentroCosto = new TCentroCosto(_Transaccion.Conexion);
                    _CentroCosto.Cols = pCatalogoCentroCosto;
                    if (!_CentroCosto.Modificar())
                    {
                        _Transaccion.RollBack();
                        return _Result = _CentroCosto.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return _Result = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return _Result;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "CatalogoCentroCosto_Modificar ");
                return ex.Message;
            }
        }

        /// <summary>
        /// Deletes a cost centre identified only by empresa and ID inside a transaction. The other
        /// fields of Cols keep the accessor's defaults, so Eliminar works from these two values
        /// alone. Success returns an empty string.
        /// </summary>
        public string CatalogoCentroCosto_Eliminar(string pConexion, int pEmpresa, int pID)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string _Result = "";
                if (ValidarConexion(pConexion))
                {
                    _CentroCosto = new TCentroCosto(_Transaccion.Conexion);
                    // As in the lookup, the integer ID is stored in Cols as text, for example 7
                    // becomes "7".
                    _CentroCosto.Cols.ID = pID.ToString();
                    _CentroCosto.Cols.Empresa = pEmpresa;
                    if (!_CentroCosto.Eliminar())
                    {
                        _Transaccion.RollBack();
                        return _Result = _CentroCosto.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return _Result = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return _Result;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "CatalogoCentroCosto_Eliminar ");
                return ex.Message;
            }
        }

        /// <summary>
        /// Loads one TipoAsientos record by empresa and an integer ID through ListKey. Unlike the
        /// cost-centre lookup, a failed ListKey sets no MsgError, so the caller gets a blank record
        /// with no message and must treat a blank record as "not found".
        /// </summary>
        public TRegTipoAsientos TipoAsientos_Consulta(string pConexion, int pEmpresa, int pID )
        {
            TRegTipoAsientos _Result = new TRegTipoAsientos();
            try
            {
                _Asientos = new TTipoAsientos(_Transaccion.Conexion);
                if (ValidarConexion(pConexion))
                {
                    _Asientos = new TTipoAsientos(_Transaccion.Conexion);
                    // Here Cols.ID is an integer, so no text conversion is needed, unlike the
                    // cost-centre key.
                    _Asientos.Cols.ID = pID;
                    _Asientos.Cols.Empresa = pEmpresa;
                    if (_Asientos.ListKey())
                    {
                        _Result = _Asientos.Cols;
                    }
                }
                else
                {
                    _Result = new TRegTipoAsientos { MsgError = "Conexión inválida" };
                }
                _Transaccion.Conexion.Close();
                return _Result;
            }
            catch (Exception ex)
            {
                _Result = new TRegTipoAsientos { MsgError = ex.Message };
                Metodos.Save_Msg(this, ex.Message, "Asientos_Consulta ");
                return _Result;
            }
        }

        /// <summary>
        /// Returns every TipoAsientos row that Listar selects for pParam. A failure is signalled by
        /// a one-element list whose MsgError holds the accessor's message or the exception text.
        /// </summary>
        public List<TRegTipoAsientos> TipoAsientos_Listar(string pConexion, ParamFilter pParam)
        {
            List<TRegTipoAsientos> _Result = new List<TRegTipoAsientos>();
            try
            {
                if (ValidarConexion(pConexion))
                {
                    _Asientos = new TTipoAsientos(_Transaccion.Conexion);
                    if (_Asientos.Listar(pParam))
                    {
                        _Result = _Asientos.ColsList;
                    }
                    else
                    {
                        _Result.Add(new TRegTipoAsientos { MsgError = _Asientos.MsgError });
                    }
                }
                else
                {
                    _Result.Add(new TRegTipoAsientos { MsgError = "Conexión inválida" });
                }
                _Transaccion.Conexion.Close();
                return _Result;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                _Result.Add(new TRegTipoAsientos { MsgError = ex.Message });
                Metodos.Save_Msg(this, ex.Message, "Asientos_Listar ");
                return _Result;
            }
        }

        /// <summary>
        /// Inserts a TipoAsientos record in a transaction and returns Cols.ID as text once Guardar
        /// succeeds, so the caller gets the ID as it stands after Guardar.
        /// </summary>
        public string TipoAsientos_Guardar(string pConexion, TRegTipoAsientos pAsientos)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string _Result = "";
                if (ValidarConexion(pConexion))
                {
                    _Asientos = new TTipoAsientos(_Transaccion.Conexion);
                    _Asientos.Cols = pAsientos;
                    if (!_Asientos.Guardar())
                    {
                        _Transaccion.RollBack();
                        return _Result = _Asientos.MsgError;
                    }
                    // Converts the integer ID to its text form, for example 12 becomes "12"; this
                    // string is returned only if Commit and Close complete.
                    _Result = _Asientos.Cols.ID.ToString();
                }
                else
                {
                    _Transaccion.RollBack();
                    return _Result = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return _Result;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "Asientos_Guardar ");
                return ex.Message;
            }
        }

        /// <summary>
        /// Updates a TipoAsientos record in a transaction. It returns an empty string on success
        /// and the accessor's MsgError or exception text otherwise.
        /// </summary>
        public string TipoAsientos_Modificar(string pConexion, TRegTipoAsientos pAsientos)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string _Result = "";
                if (ValidarConexion(pConexion))
                {
                    _Asientos = new TTipoAsientos(_Transaccion.Conexion);
                    _Asientos.Cols = pAsientos;
                    if (!_Asientos.Modificar())
                    {
                        _Transaccion.RollBack();
                        return _Result = _Asientos.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return _Result = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return _Result;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "Asientos_Modificar ");
                return ex.Message;
            }
        }

        /// <summary>
        /// Deletes the TipoAsientos row keyed by empresa and integer ID in a transaction. Commit
        /// runs only if Eliminar reports success.
        /// </summary>
        public string TipoAsientos_Eliminar(string pConexion, int pEmpresa, int pID)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string _Result = "";
                if (ValidarConexion(pConexion))
                {
                    _Asientos = new TTipoAsientos(_Transaccion.Conexion);
                    _Asientos.Cols.ID = pID;
                    _Asientos.Cols.Empresa = pEmpresa;
                    if (!_Asientos.Eliminar())
                    {
                        _Transaccion.RollBack();
                        return _Result = _Asientos.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return _Result = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return _Result;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "Asientos_Eliminar ");
                return ex.Message;
            }
        }

        /// <summary>
        /// Uses the caller's record as the filter for Listar and returns the first match. _Result
        /// starts as null and FirstOrDefault yields null when nothing matches, so unlike the other
        /// lookups this method can return null on a valid connection.
        /// </summary>
        public TRegCorporacion Corporacion_Consulta(string pConexion, TRegCorporacion pCorporacion)
        {
            TRegCorporacion _Result = null;
            try
            {
                if (ValidarConexion(pConexion))
                {
                    _Corporacion = new TCorporacion(_Transaccion.Conexion);
                    // Listar returns the list directly and has no boolean status, so an empty
                    // list, not a MsgError, is how no match shows up here.
                    List<TRegCorporacion> lCorporacion = _Corporacion.Listar(pCorporacion);
                    _Result = lCorporacion.FirstOrDefault();
                }
                else
                {
                    _Result = new TRegCorporacion { MsgError = "Conexión inválida" };
                }
                _Transaccion.Conexion.Close();
                return _Result;
            }
            catch (Exception ex)
            {
                _Result = new TRegCorporacion { MsgError = ex.Message };
                Metodos.Save_Msg(this, ex.Message, "Corporacion_Consulta ");
                return _Result;
            }
        }
        /// <summary>
        /// Lists corporations matching the record passed as a filter, wrapping the read in
        /// BeginTransaction and Commit. Exceptions are returned as an extra list element with
        /// MsgError, and no Save_Msg log entry is written.
        /// </summary>
        public List<TRegCorporacion> Corporacion_Listar(string pConexion, TRegCorporacion pCorporacion)
        {
            List<TRegCorporacion> lCorporacion = new List<TRegCorporacion>();

            try
            {
                _Transaccion.BeginTransaction();
                if (ValidarConexion(pConexion))
                {
                    _Corporacion = new TCorporacion(_Transaccion.Conexion);
                    lCorporacion = _Corporacion.Listar(pCorporacion);
                }
                else
                {
                    _Transaccion.RollBack();
                    lCorporacion.Add(new TRegCorporacion { MsgError = "Conexión inválida" });
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return lCorporacion;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                lCorporacion.Add(new TRegCorporacion { MsgError = ex.Message });
                return lCorporacion;
            }
        }
        /// <summary>
        /// Saves a corporation by passing the record straight to Guardar rather than through Cols.
        /// Success returns an empty string, so no generated ID comes back to the caller. Exceptions
        /// are not logged.
        /// </summary>
        public string Corporacion_Guardar(string pConexion, TRegCorporacion pCorporacion)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string lRespuesta = "";
                if (ValidarConexion(pConexion))
                {
                    _Corporacion = new TCorporacion(_Transaccion.Conexion);
                    // On failure the message is kept in lRespuesta and there is no early return,
                    // so control continues to the Commit and Close lines below.
                    if (!_Corporacion.Guardar(pCorporacion))
                    {
                        _Transaccion.RollBack();
                        lRespuesta = _Corporacion.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    lRespuesta = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return lRespuesta;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                return ex.Message;
            }
        }
        /// <summary>
        /// Updates a corporation by passing the record directly to Modificar. It returns an empty
        /// string on success or the accessor's MsgError. Exceptions are rolled back and returned
        /// without logging.
        /// </summary>
        public string Corporacion_Modificar(string pConexion, TRegCorporacion pCorporacion)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string lRespuesta = "";
                if (ValidarConexion(pConexion))
                {
                    _Corporacion = new TCorporacion(_Transaccion.Conexion);
                    if (!_Corporacion.Modificar(pCorporacion))
                    {
                        _Transaccion.RollBack();
                        lRespuesta = _Corporacion.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    lRespuesta = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return lRespuesta;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                return ex.Message;
            }
        }

        /// <summary>
        /// Deletes the corporation described by the passed record through Eliminar, using the same
        /// result and transaction handling as Corporacion_Modificar.
        /// </summary>
        public string Corporacion_Eliminar(string pConexion, TRegCorporacion pCorporacion)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string lRespuesta = "";
                if (ValidarConexion(pConexion))
                {
                    _Corporacion = new TCorporacion(_Transaccion.Conexion);
                    if (!_Corporacion.Eliminar(pCorporacion))
                    {
                        _Transaccion.RollBack();
                        lRespuesta = _Corporacion.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    lRespuesta = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return lRespuesta;

            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                return ex.Message;
            }
        }
        /// <summary>
        /// Reads the mail-parameter record keyed only by empresa, so each empresa has at most one
        /// such record. When ListKey fails, the caller gets a blank record with no MsgError.
        /// </summary>
        public TRegParamCorreo Correos_Consulta(string pConexion, int pEmpresa)
        {
            TRegParamCorreo _Result = new TRegParamCorreo();
            try
            {
                _Correos = new TParamCorreo(_Transaccion.Conexion);
                if (ValidarConexion(pConexion))
                {
                    _Correos = new TParamCorreo(_Transaccion.Conexion);
                    _Correos.Cols.Empresa = pEmpresa;

                    if (_Correos.ListKey())
                    {
                        _Result = _Correos.Cols;
                    }
                }
                else
                {
                    _Result = new TRegParamCorreo { MsgError = "Conexión inválida" };
                }
                _Transaccion.Conexion.Close();
                return _Result;
            }
            catch (Exception ex)
            {
                _Result = new TRegParamCorreo { MsgError = ex.Message };
                Metodos.Save_Msg(this, ex.Message, "Correos_Consulta ");
                return _Result;
            }
        }

        /// <summary>
        /// Although it returns a list, this uses ListKey on pParam.Empresa alone, so on the normal
        /// path the list holds exactly one entry: the loaded record or an error record. Filter
        /// fields other than Empresa are ignored.
        /// </summary>
        public List<TRegParamCorreo> Correos_Listar(string pConexion, ParamFilter pParam)
        {
            List<TRegParamCorreo> _Result = new List<TRegParamCorreo>();
            try
            {
                if (ValidarConexion(pConexion))
                {
                    _Correos = new TParamCorreo(_Transaccion.Conexion);
                    _Correos.Cols.Empresa = pParam.Empresa;
                    if (_Correos.ListKey())
                    {
                        _Result.Add(_Correos.Cols);
                    }
                    else
                    {
                        _Result.Add(new TRegParamCorreo { MsgError = _Correos.MsgError });
                    }
                }
                else
                {
                    _Result.Add(new TRegParamCorreo { MsgError = "Conexión inválida" });
                }
                _Transaccion.Conexion.Close();
                return _Result;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                _Result.Add(new TRegParamCorreo { MsgError = ex.Message });
                Metodos.Save_Msg(this, ex.Message, "Correos_Listar ");
                return _Result;
            }
        }

        /// <summary>
        /// Acts as an insert-or-update keyed by empresa. ListKey checks whether a record already
        /// exists; if none is found Guardar inserts pCorreos, otherwise Modificar overwrites it.
        /// For example, the first call for empresa 3 inserts and a later call for empresa 3
        /// updates. The check and the write run in one transaction.
        /// </summary>
        public string Correos_Guardar(string pConexion, TRegParamCorreo pCorreos)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string _Result = "";
                if (ValidarConexion(pConexion))
                {
                    _Correos = new TParamCorreo(_Transaccion.Conexion);
                    // Only Empresa is set for the existence check, so the rest of pCorreos plays
                    // no part in deciding between insert and update.
                    _Correos.Cols.Empresa = pCorreos.Empresa;
                    if (!_Correos.ListKey())
                    {
                        // Cols is replaced by the caller's record after the check, so the row
                        // written comes entirely from pCorreos.
                        _Correos.Cols = pCorreos;
                        if (!_Correos.Guardar())
                        {
                            _Transaccion.RollBack();
                            return _Result = _Correos.MsgError;
                        }
                    }
                    else
                    {
                        // The record ListKey just loaded is discarded here; Modificar writes the
                        // caller's values over the existing row.
                        _Correos.Cols = pCorreos;
                        if (!_Correos.Modificar())
                        {
                            _Transaccion.RollBack();
                            return _Result = _Correos.MsgError;
                        }
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return _Result = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return _Result;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "Correos_Guardar ");
                return ex.Message;
            }
        }

        /// <summary>
        /// Updates the mail parameters directly with Modificar, with no existence check first, so
        /// whether a missing row counts as a failure depends on what Modificar reports.
        /// </summary>
        public string Correos_Modificar(string pConexion, TRegParamCorreo pCorreos)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string _Result = "";
                if (ValidarConexion(pConexion))
                {
                    _Correos = new TParamCorreo(_Transaccion.Conexion);
                    _Correos.Cols = pCorreos;
                    if (!_Correos.Modificar())
                    {
                        _Transaccion.RollBack();
                        return _Result = _Correos.MsgError;
                    }
                    
                }
                else
                {
                    _Transaccion.RollBack();
                    return _Result = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return _Result;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "Correos_Modificar ");
                return ex.Message;
            }
        }

        /// <summary>
        /// Deletes the mail-parameter record for one empresa; Empresa is the only key set before
        /// Eliminar.
        /// </summary>
        public string Correos_Eliminar(string pConexion, int pEmpresa)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string _Result = "";
                if (ValidarConexion(pConexion))
                {
                    _Correos = new TParamCorreo(_Transaccion.Conexion);
                    _Correos.Cols.Empresa = pEmpresa;
                    if (!_Correos.Eliminar())
                    {
                        _Transaccion.RollBack();
                        return _Result = _Correos.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return _Result = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return _Result;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "Correos_Eliminar ");
                return ex.Message;
            }
        }

        /// <summary>
        /// No key fields are set before ListKey, so the lookup runs on the accessor's default Cols
        /// values and returns the record it loads. A failed ListKey returns a blank record with no
        /// MsgError.
        /// </summary>
        public TRegDatosGenerales DatosGral_Consulta(string pConexion)
        {
            TRegDatosGenerales _Result = new TRegDatosGenerales();
            try
            {
                _DatosGral = new TDatosGenerales(_Transaccion.Conexion);
                if (ValidarConexion(pConexion))
                {
                    _DatosGral = new TDatosGenerales(_Transaccion.Conexion);
                    
                    if (_DatosGral.ListKey())
                    {
                        _Result = _DatosGral.Cols;
                    }
                }
                else
                {
                    _Result = new TRegDatosGenerales { MsgError = "Conexión inválida" };
                }
                _Transaccion.Conexion.Close();
                return _Result;
            }
            catch (Exception ex)
            {
                _Result = new TRegDatosGenerales { MsgError = ex.Message };
                Metodos.Save_Msg(this, ex.Message, "DatosGral_Consulta ");
                return _Result;
            }
        }

        /// <summary>
        /// Lists all currencies with an empty ParamFilter, then keeps only those whose Es_Base
        /// equals pEsBase. For example, true gives the base currency rows and false gives all the
        /// others.
        /// </summary>
        public List<TRegMonedas> Monedas_Consulta(string pConexion, bool pEsBase)
        {
            List<TRegMonedas> lResult = new List<TRegMonedas>();
            try
            {
                _Monedas = new TMonedas(_Transaccion.Conexion);
                if (ValidarConexion(pConexion))
                {
                    _Monedas = new TMonedas(_Transaccion.Conexion);
                    
                    // If Listar fails, lResult stays empty and no error record is added, so an
                    // empty list can mean either no matching currencies or a failed query.
                    if (_Monedas.Listar(new ParamFilter())){ lResult = _Monedas.ColsList.Where(c=> c.Es_Base == pEsBase).ToList(); }
                }
                else
                {
                    lResult.Add(new TRegMonedas { MsgError = "Conexión inválida" });
                }
                _Transaccion.Conexion.Close();
                return lResult;
            }
            catch (Exception ex)
            {
                lResult.Add(new TRegMonedas { MsgError = ex.Message });
                // Errors here are logged under the DatosGral_Consulta label, so a search of the
                // log by this method's name will not find them.
                Metodos.Save_Msg(this, ex.Message, "DatosGral_Consulta ");
                return lResult;
            }
        }

        /// <summary>
        /// Lists DatosINS rows for one empresa, poliza, year and month. The same values go into
        /// Cols and are also passed to Listar in pParam. Failures come back as a one-element list
        /// carrying MsgError.
        /// </summary>
        public List<TRegDatosINS> PL_DatosINS_Listar(string pConexion, ParamFilter pParam)
        {
            List<TRegDatosINS> _Result = new List<TRegDatosINS>();
            try
            {
                if (ValidarConexion(pConexion))
                {
                    _DatosINS = new TDatosINS(_Transaccion.Conexion);
                    _DatosINS.Cols.Empresa = pParam.Empresa;
                    _DatosINS.Cols.Poliza = pParam.Poliza;
                    // The filter's Anno maps to the accessor's Ano field; both hold the year used
                    // as part of the key.
                    _DatosINS.Cols.Ano = pParam.Anno;
                    _DatosINS.Cols.Mes = pParam.Mes;
                    if (_DatosINS.Listar(pParam))
                    {
                        _Result = _DatosINS.ColsList;
                    }
                    else
                    {
                        _Result.Add(new TRegDatosINS { MsgError = _DatosINS.MsgError });
                    }
                }
                else
                {
                    _Result.Add(new TRegDatosINS { MsgError = "Conexión inválida" });
                }
                _Transaccion.Conexion.Close();
                return _Result;
            }
            catch (Exception ex)
            {
                _Result.Add(new TRegDatosINS { MsgError = ex.Message });
                Metodos.Save_Msg(this, ex.Message, "PL_DatosINS_Listar");
                return _Result;
            }
        }

        /// <summary>
        /// Runs the accessor's GenerarDatosINS for the given empresa, poliza, year and month,
        /// passing pUbicacion as well, all inside one transaction. Commit happens only if the
        /// generation reports success, so a failure leaves nothing written through this
        /// transaction. Success returns an empty string.
        /// </summary>
        public string GenerarDatosINS(string pConexion, int pEmpresa, int pPoliza, int pAno, int pMes, string pUbicacion)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string _Result = "";
                if (ValidarConexion(pConexion))
                {
                    _DatosINS = new TDatosINS(_Transaccion.Conexion);
                    _DatosINS.Cols.Empresa = pEmpresa;
                    _DatosINS.Cols.Poliza = pPoliza;
                    _DatosINS.Cols.Ano = pAno;
                    _DatosINS.Cols.Mes = pMes;
                    // Ubicacion is set along with the key fields and is not used anywhere else in
                    // this class.
                    _DatosINS.Cols.Ubicacion = pUbicacion;
                    if (!_DatosINS.GenerarDatosINS())
                    {
                        _Transaccion.RollBack();
                        return _Result = _DatosINS.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return _Result = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return _Result;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "GenerarDatosINS");
                return ex.Message;
            }
        }

        /// <summary>
        /// Loads one unapplied-deduction record by a six-part key: empresa, empleado,
        /// IngresoDeduccion, tipo, TipoPlanilla and NumNomina. Every part must match for ListKey to
        /// succeed. A miss returns a blank record with no MsgError, and exceptions return a record
        /// holding the exception text.
        /// </summary>
        public TRegDeducNoAplicadas DeducNoAplicadas_Consulta(string pConexion, int pEmpresa, int pEmpleado, int pIngresoDeduccion, string pTipo, int pTipoPlanilla, int pNumNomina)
        {
            TRegDeducNoAplicadas _Result = new TRegDeducNoAplicadas();
            try
            {
                _DeducNoAplicadas = new TDeducNoAplicadas(_Transaccion.Conexion);
                if (ValidarConexion(pConexion))
                {
                    _DeducNoAplicadas = new TDeducNoAplicadas(_Transaccion.Conexion);
                    _DeducNoAplicadas.Cols.Empresa = pEmpresa;
                    _DeducNoAplicadas.Cols.Empleado = pEmpleado;
                    _DeducNoAplicadas.Cols.IngresoDeduccion = pIngresoDeduccion;
                    _DeducNoAplicadas.Cols.Tipo = pTipo;
                    _DeducNoAplicadas.Cols.TipoPlanilla = pTipoPlanilla;
                    // All six key fields are assigned before ListKey; if any one is left at its
                    // default, the lookup searches for that default value instead.
                    _DeducNoAplicadas.Cols.NumNomina = pNumNomina;
                    if (_DeducNoAplicadas.ListKey())
                    {
                        _Result = _DeducNoAplicadas.Cols;
                    }
                }
                else
                {
                    _Result = new TRegDeducNoAplicadas { MsgError = "Conexión inválida" };
                }
                _Transaccion.Conexion.Close();
                return _Result;
            }
            catch (Exception ex)
            {
                _Result = new TRegDeducNoAplicadas { MsgError = ex.Message };
                Metodos.Save_Msg(this, ex.Message, "DeducNoAplicadas_Consulta ");
                return _Result;
            }
        }

    }
}

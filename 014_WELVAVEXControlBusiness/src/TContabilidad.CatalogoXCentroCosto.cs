/*
 * Business-layer operations over five accounting catalogs: per-user account restrictions, links
 * between accounts and cost centres, the period history of those links, cost centres, and profit
 * centres. Each method first asks ValidarConexion about pConexion, then builds table objects from
 * WELVAVEX.Contabilidad on the shared _Transaccion connection and turns their results and any
 * exception into a return value. Lookups and lists report problems through a record whose MsgError
 * is set. Saves, updates and deletes open a transaction before the connection check and commit or
 * roll back before returning, giving back either error text or, for saves, a key as text. The
 * shared fields such as _CatalogoXCentroCosto are replaced on every call, so each holds only the
 * table object of the latest operation.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using WELVAVEX.AccesoTablas;
using WELVAVEX.Contabilidad;

namespace WELVAVEX.ControlBusiness
{
    public partial class TContabilidad : TControlBusiness
    {
        #region TCatalogoRestriccionFAS
        /// <summary>
        /// Looks up one restriction by company, user, role and account. Every outcome, including an
        /// exception, comes back as a record rather than a thrown error.
        /// </summary>
        public TRegCatalogoRestriccionFAS CatalogoRestriccionFAS_Consulta(string pConexion, int pEmpresa, Int16 pUsuario_Id, Int16 pRol_Id, int pCuenta)
        {
            // This blank record is what a miss returns: no data and no MsgError. Callers tell "not
            // found" from "found" by the record's content, not by MsgError.
            TRegCatalogoRestriccionFAS pRegistro = new TRegCatalogoRestriccionFAS();

            try
            {
                _CatalogoRestriccionFAS = new Contabilidad.TCatalogoRestriccionFAS(_Transaccion.Conexion);
                // The table object built just above is replaced inside this branch, so only the
                // second instance is used for the lookup.
                if (this.ValidarConexion(pConexion))
                {
                    // All four key values are written into Cols before ListKey is called; they are
                    // the only input this method gives the lookup.
                    _CatalogoRestriccionFAS = new Contabilidad.TCatalogoRestriccionFAS(_Transaccion.Conexion);
                    _CatalogoRestriccionFAS.Cols.Empresa = pEmpresa;
                    _CatalogoRestriccionFAS.Cols.Usuario_Id = pUsuario_Id;
                    _CatalogoRestriccionFAS.Cols.Rol_Id = pRol_Id;
                    _CatalogoRestriccionFAS.Cols.Cuenta = pCuenta;

                    // When ListKey reports no match, pRegistro stays the blank record from the
                    // start, with MsgError unset.
                    if (_CatalogoRestriccionFAS.ListKey())
                    {
                        pRegistro = _CatalogoRestriccionFAS.Cols;
                    }
                }
                else
                {
                    // An invalid connection is reported through a record with MsgError "Conexión
                    // inválida" and no key data, so the caller sees the same type as on success.
                    var result = new TRegCatalogoRestriccionFAS();
                    result.MsgError = "Conexión inválida";
                    pRegistro = result;
                }
                // The connection is closed on both the found or not-found path and the
                // invalid-connection path before the record is returned.
                _Transaccion.Conexion.Close();
                return pRegistro;
            }
            catch (Exception ex)
            {
                // The failure record carries only the exception text; none of the requested key
                // values are copied into it.
                var result = new TRegCatalogoRestriccionFAS();
                result.MsgError = ex.Message;
                pRegistro = result;
                // The log entry is labelled with the method name so that errors from the many
                // similar methods can be told apart.
                Mensajes.Metodos.Save_Msg(this, ex.Message, "CatalogoRestriccionFAS_Consulta ");
                return pRegistro;
            }
        }

        /// <summary>
        /// Returns the restriction records selected by pParam. A failure also yields a list, with
        /// one element whose MsgError is set, so a non-empty result does not by itself mean rows
        /// were found; check MsgError on the first element.
        /// </summary>
        public List<TRegCatalogoRestriccionFAS> CatalogoRestriccionFAS_Listar(string pConexion, ParamFilter pParam)
        {
            List<TRegCatalogoRestriccionFAS> pRegistros = new List<TRegCatalogoRestriccionFAS>();
            try
            {
                if (this.ValidarConexion(pConexion))
                {
                    _CatalogoRestriccionFAS = new Contabilidad.TCatalogoRestriccionFAS(_Transaccion.Conexion);
                    if (_CatalogoRestriccionFAS.Listar(pParam))
                    {
                        // On success the table object's ColsList is handed back as the result
                        // list.
                        pRegistros = _CatalogoRestriccionFAS.ColsList;
                    }
                    else
                    {
                        // When Listar returns false, its own MsgError is wrapped in a single
                        // record and added to the empty list.
                        var result = new TRegCatalogoRestriccionFAS();
                        result.MsgError = _CatalogoRestriccionFAS.MsgError;
                        pRegistros.Add(result);
                    }
                }
                else
                {
                    // As in the lookup, an invalid connection yields a one-element list carrying
                    // "Conexión inválida".
                    var result = new TRegCatalogoRestriccionFAS();
                    result.MsgError = "Conexión inválida";
                    pRegistros.Add(result);
                }
                _Transaccion.Conexion.Close();
                return pRegistros;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                var result = new TRegCatalogoRestriccionFAS();
                result.MsgError = ex.Message;
                pRegistros.Add(result);
                Mensajes.Metodos.Save_Msg(this, ex.Message, "CatalogoRestriccionFAS_Listar ");
                return pRegistros;
            }
        }

        /// <summary>
        /// Inserts a restriction inside a transaction. On success the result is the saved record's
        /// Cuenta as text, for example "1105". On failure the same string carries the error text,
        /// such as "Conexión inválida".
        /// </summary>
        public string CatalogoRestriccionFAS_Guardar(string pConexion, TRegCatalogoRestriccionFAS pCatalogoRestriccionFAS)
        {
            try
            {
                // The transaction begins before the connection check, which is why the
                // invalid-connection branch below also has to roll back.
                _Transaccion.BeginTransaction();
                string pResult = "";
                if (this.ValidarConexion(pConexion))
                {
                    _CatalogoRestriccionFAS = new Contabilidad.TCatalogoRestriccionFAS(_Transaccion.Conexion);
                    // Cols is set to the caller's record, so Guardar works from exactly the values
                    // the caller passed.
                    _CatalogoRestriccionFAS.Cols = pCatalogoRestriccionFAS;
                    if (!_CatalogoRestriccionFAS.Guardar())
                    {
                        // Rolling back before returning MsgError leaves no partial insert from
                        // this transaction.
                        _Transaccion.RollBack();
                        return pResult = _CatalogoRestriccionFAS.MsgError;
                    }

                    // Cuenta is read after Guardar, so the returned text reflects Cols as Guardar
                    // left it.
                    pResult = _CatalogoRestriccionFAS.Cols.Cuenta.ToString();
                }
                else
                {
                    _Transaccion.RollBack();
                    return pResult = "Conexión inválida";
                }
                // Commit runs only when the connection was valid and Guardar succeeded. Only this
                // path closes the connection.
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return pResult;
            }
            catch (Exception ex)
            {
                // Any exception, including one from BeginTransaction or Commit, rolls back, logs
                // the message and returns the raw exception text as the result.
                _Transaccion.RollBack();
                Mensajes.Metodos.Save_Msg(this, ex.Message, "CatalogoRestriccionFAS_Guardar ");
                return ex.Message;
            }
        }

        /// <summary>
        /// Deletes one restriction identified by company, user, role and account, for example (1,
        /// 5, 2, 1105). Returns an empty string on success, otherwise error text.
        /// </summary>
        public string CatalogoRestriccionFAS_Eliminar(string pConexion, int pEmpresa, Int16 pUsuario_Id, Int16 pRol_Id, int pCuenta)
        {
            try
            {
                // The same ordering as the save applies: begin first, then check the connection,
                // so every early return must roll back.
                _Transaccion.BeginTransaction();
                string pResult = "";
                if (this.ValidarConexion(pConexion))
                {
                    _CatalogoRestriccionFAS = new Contabilidad.TCatalogoRestriccionFAS(_Transaccion.Conexion);
                    // The key is assembled field by field on a fresh Cols because this method
                    // receives key values, not a record.
                    _CatalogoRestriccionFAS.Cols.Empresa = pEmpresa;
                    _CatalogoRestriccionFAS.Cols.Usuario_Id = pUsuario_Id;
                    _CatalogoRestriccionFAS.Cols.Rol_Id = pRol_Id;
                    _CatalogoRestriccionFAS.Cols.Cuenta = pCuenta;

                    if (!_CatalogoRestriccionFAS.Eliminar())
                    {
                        // A failed delete rolls back and returns the table object's MsgError in
                        // place of the empty success string.
                        _Transaccion.RollBack();
                        return pResult = _CatalogoRestriccionFAS.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return pResult = "Conexión inválida";
                }
                // pResult is still "" here, and that empty string is the success signal the caller
                // receives.
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return pResult;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Mensajes.Metodos.Save_Msg(this, ex.Message, "CatalogoRestriccionFAS_Eliminar ");
                return ex.Message;
            }
        }

        /// <summary>
        /// Reports whether the account is restricted for the user. It is restricted if a
        /// restriction row with a positive Cuenta exists for this company, user and account, or if
        /// pCuenta appears among the children that ListarHijosCuenta returns for pCuenta_Codigo.
        /// The answer is false when the connection is invalid, so callers cannot tell that case from
        /// "not restricted". If any step throws, the error is logged and the answer is true.
        /// </summary>
        public bool CatalogoRestriccionFAS_EsRestringida(string pConexion, int pEmpresa, Int16 pUsuario_Id, int pCuenta, string pCuenta_Codigo)
        {
            // This default stands unless one of the two checks below finds a match.
            bool pResultado = false;
            try
            {
                if (this.ValidarConexion(pConexion))
                {
                    _CatalogoRestriccionFAS = new Contabilidad.TCatalogoRestriccionFAS(_Transaccion.Conexion);
                    _Catalogo = new Contabilidad.TCatalogo(_Transaccion.Conexion);
                    // Rol_Id plays no part in this check. Restrictions are fetched by company,
                    // user and account only, and the decision is then read from ColsList.
                    _CatalogoRestriccionFAS.ListarRestricciones(pEmpresa, pUsuario_Id, pCuenta);
                    // Only the first row is examined. If it has Cuenta 1105 the answer is true at
                    // once. An empty list, or a first row whose Cuenta is zero or negative, sends
                    // control to the child-account search.
                    if (_CatalogoRestriccionFAS.ColsList.Count() > 0 && _CatalogoRestriccionFAS.ColsList[0].Cuenta > 0)
                    {
                        pResultado = true;
                    }
                    else
                    {
                        // Children are fetched by the code string pCuenta_Codigo, but the match
                        // below compares the numeric pCuenta with each child's ID. For pCuenta
                        // 1105 the result is true only if some returned row has ID 1105.
                        _Catalogo.ListarHijosCuenta(pEmpresa, pCuenta_Codigo);
                        foreach (TRegCatalogo pItem in _Catalogo.ColsList)
                        {
                            if (pCuenta == pItem.ID)
                            {
                                pResultado = true;
                                // The loop stops at the first match, so duplicate child rows do
                                // not change the answer.
                                break;
                            }
                        }
                    }
                }
                else
                {
                    // Explicitly sets the same false as the default, so an invalid connection
                    // reads as "not restricted".
                    pResultado = false;
                }
                return pResultado;
            }
            catch (Exception ex)
            {
                Mensajes.Metodos.Save_Msg(this, ex.Message, "CatalogoRestriccionFAS_EsRestringida ");
                return true;
            }
        }
        #endregion

        #region TCatalogoXCentroCosto
        /// <summary>
        /// Looks up the link between an account and a cost centre by company, account ID and cost
        /// centre. It follows the restriction lookup's conventions: a blank record when nothing
        /// matches, and MsgError for an invalid connection or an exception.
        /// </summary>
        public TRegCatalogoXCentroCosto CatalogoXCentroCosto_Consulta(string pConexion, int pEmpresa, int pID, int pCentro_Costo)
        {
            TRegCatalogoXCentroCosto pRegistro = new TRegCatalogoXCentroCosto();

            try
            {
                _CatalogoXCentroCosto = new Contabilidad.TCatalogoXCentroCosto(_Transaccion.Conexion);
                if (this.ValidarConexion(pConexion))
                {
                    // Company, ID and Centro_Costo together are the key placed on Cols. Leaving
                    // one unset would leave that field at the new Cols' initial value during
                    // ListKey.
                    _CatalogoXCentroCosto = new Contabilidad.TCatalogoXCentroCosto(_Transaccion.Conexion);
                    _CatalogoXCentroCosto.Cols.Empresa = pEmpresa;
                    _CatalogoXCentroCosto.Cols.ID = pID;
                    _CatalogoXCentroCosto.Cols.Centro_Costo = pCentro_Costo;

                    if (_CatalogoXCentroCosto.ListKey())
                    {
                        // On a match the table object's Cols becomes the result.
                        pRegistro = _CatalogoXCentroCosto.Cols;
                    }
                }
                else
                {
                    var result = new TRegCatalogoXCentroCosto();
                    result.MsgError = "Conexión inválida";
                    pRegistro = result;
                }
                _Transaccion.Conexion.Close();
                return pRegistro;
            }
            catch (Exception ex)
            {
                var result = new TRegCatalogoXCentroCosto();
                result.MsgError = ex.Message;
                pRegistro = result;
                Mensajes.Metodos.Save_Msg(this, ex.Message, "CatalogoXCentroCosto_Consulta ");
                return pRegistro;
            }
        }

        /// <summary>
        /// Returns the account/cost-centre links selected by pParam. Errors come back as a
        /// one-element list whose record has MsgError set.
        /// </summary>
        public List<TRegCatalogoXCentroCosto> CatalogoXCentroCosto_Listar(string pConexion, ParamFilter pParam)
        {
            List<TRegCatalogoXCentroCosto> pRegistros = new List<TRegCatalogoXCentroCosto>();
            try
            {
                if (this.ValidarConexion(pConexion))
                {
                    _CatalogoXCentroCosto = new Contabilidad.TCatalogoXCentroCosto(_Transaccion.Conexion);
                    if (_CatalogoXCentroCosto.Listar(pParam))
                    {
                        pRegistros = _CatalogoXCentroCosto.ColsList;
                    }
                    else
                    {
                        // A false result from Listar is turned into an error record carrying the
                        // table object's message.
                        var result = new TRegCatalogoXCentroCosto();
                        result.MsgError = _CatalogoXCentroCosto.MsgError;
                        pRegistros.Add(result);
                    }
                }
                else
                {
                    var result = new TRegCatalogoXCentroCosto();
                    result.MsgError = "Conexión inválida";
                    pRegistros.Add(result);
                }
                _Transaccion.Conexion.Close();
                return pRegistros;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                var result = new TRegCatalogoXCentroCosto();
                result.MsgError = ex.Message;
                pRegistros.Add(result);
                Mensajes.Metodos.Save_Msg(this, ex.Message, "CatalogoXCentroCosto_Listar ");
                return pRegistros;
            }
        }

        /// <summary>
        /// Inserts an account/cost-centre link. The result is the account ID only: a link for ID 42
        /// and cost centre 7 returns "42", so the text does not identify the cost centre.
        /// </summary>
        public string CatalogoXCentroCosto_Guardar(string pConexion, TRegCatalogoXCentroCosto pCatalogoXCentroCosto)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string pResult = "";
                if (this.ValidarConexion(pConexion))
                {
                    _CatalogoXCentroCosto = new Contabilidad.TCatalogoXCentroCosto(_Transaccion.Conexion);
                    // The caller's record supplies every field, key included, to Guardar.
                    _CatalogoXCentroCosto.Cols = pCatalogoXCentroCosto;
                    if (!_CatalogoXCentroCosto.Guardar())
                    {
                        // Failure rolls back and returns the table's MsgError, which the caller
                        // cannot distinguish from an ID by type alone.
                        _Transaccion.RollBack();
                        return pResult = _CatalogoXCentroCosto.MsgError;
                    }
                    pResult = _CatalogoXCentroCosto.Cols.ID.ToString();
                }
                else
                {
                    _Transaccion.RollBack();
                    return pResult = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return pResult;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Mensajes.Metodos.Save_Msg(this, ex.Message, "CatalogoXCentroCosto_Guardar ");
                return ex.Message;
            }
        }

        /// <summary>
        /// Updates a link from the caller's record. The key fields travel inside the record, so
        /// there are no separate key parameters. Returns "" on success, otherwise error text.
        /// </summary>
        public string CatalogoXCentroCosto_Modificar(string pConexion, TRegCatalogoXCentroCosto pCatalogoXCentroCosto)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string pResult = "";
                if (this.ValidarConexion(pConexion))
                {
                    _CatalogoXCentroCosto = new Contabilidad.TCatalogoXCentroCosto(_Transaccion.Conexion);
                    _CatalogoXCentroCosto.Cols = pCatalogoXCentroCosto;
                    // Modificar works on Cols as just assigned. On false the transaction is rolled
                    // back before the message is returned.
                    if (!_CatalogoXCentroCosto.Modificar())
                    {
                        _Transaccion.RollBack();
                        return pResult = _CatalogoXCentroCosto.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return pResult = "Conexión inválida";
                }
                // As in the other writes, the commit and the close happen only on the success
                // path.
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return pResult;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Mensajes.Metodos.Save_Msg(this, ex.Message, "CatalogoXCentroCosto_Modificar ");
                return ex.Message;
            }
        }

        /// <summary>
        /// Deletes the link identified by company, account ID and cost centre, for example (1, 42,
        /// 7). Returns "" on success.
        /// </summary>
        public string CatalogoXCentroCosto_Eliminar(string pConexion, int pEmpresa, int pID, int pCentro_Costo)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string pResult = "";
                if (this.ValidarConexion(pConexion))
                {
                    // A fresh table object is filled with the three key values, since only key
                    // values are received here.
                    _CatalogoXCentroCosto = new Contabilidad.TCatalogoXCentroCosto(_Transaccion.Conexion);
                    _CatalogoXCentroCosto.Cols.Empresa = pEmpresa;
                    _CatalogoXCentroCosto.Cols.ID = pID;
                    _CatalogoXCentroCosto.Cols.Centro_Costo = pCentro_Costo;

                    if (!_CatalogoXCentroCosto.Eliminar())
                    {
                        _Transaccion.RollBack();
                        return pResult = _CatalogoXCentroCosto.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return pResult = "Conexión inválida";
                }
                // Reached only after a successful delete. The empty pResult signals success.
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return pResult;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Mensajes.Metodos.Save_Msg(this, ex.Message, "CatalogoXCentroCosto_Eliminar ");
                return ex.Message;
            }
        }

        #endregion

        #region TCatalogoxCentroCostoHist
        /// <summary>
        /// Looks up one history entry of an account/cost-centre link. Its key has five parts:
        /// company, period start, period end, account ID and cost centre.
        /// </summary>
        public TRegCatalogoxCentroCostoHist CatalogoxCentroCostoHist_Consulta(string pConexion, int pEmpresa, DateTime pInicioPeriodo, DateTime pFinPeriodo, int pID, int pCentro_Costo)
        {
            TRegCatalogoxCentroCostoHist pRegistro = new TRegCatalogoxCentroCostoHist();

            try
            {
                _CatalogoxCentroCostoHist = new Contabilidad.TCatalogoxCentroCostoHist(_Transaccion.Conexion);
                if (this.ValidarConexion(pConexion))
                {
                    // Both period dates are written into Cols along with the other three key
                    // values before ListKey runs.
                    _CatalogoxCentroCostoHist = new Contabilidad.TCatalogoxCentroCostoHist(_Transaccion.Conexion);
                    _CatalogoxCentroCostoHist.Cols.Empresa = pEmpresa;
                    _CatalogoxCentroCostoHist.Cols.InicioPeriodo = pInicioPeriodo;
                    _CatalogoxCentroCostoHist.Cols.FinPeriodo = pFinPeriodo;
                    _CatalogoxCentroCostoHist.Cols.ID = pID;
                    _CatalogoxCentroCostoHist.Cols.Centro_Costo = pCentro_Costo;

                    if (_CatalogoxCentroCostoHist.ListKey())
                    {
                        // On a match the table object's Cols is returned; otherwise the blank
                        // record from the start is returned.
                        pRegistro = _CatalogoxCentroCostoHist.Cols;
                    }
                }
                else
                {
                    // As elsewhere, the invalid-connection record holds only the "Conexión
                    // inválida" message.
                    var result = new TRegCatalogoxCentroCostoHist();
                    result.MsgError = "Conexión inválida";
                    pRegistro = result;
                }
                _Transaccion.Conexion.Close();
                return pRegistro;
            }
            catch (Exception ex)
            {
                var result = new TRegCatalogoxCentroCostoHist();
                result.MsgError = ex.Message;
                pRegistro = result;
                Mensajes.Metodos.Save_Msg(this, ex.Message, "CatalogoxCentroCostoHist_Consulta ");
                return pRegistro;
            }
        }

        /// <summary>
        /// Returns history entries selected by pParam, with the same one-element error list on
        /// failure.
        /// </summary>
        public List<TRegCatalogoxCentroCostoHist> CatalogoxCentroCostoHist_Listar(string pConexion, ParamFilter pParam)
        {
            List<TRegCatalogoxCentroCostoHist> pRegistros = new List<TRegCatalogoxCentroCostoHist>();
            try
            {
                if (this.ValidarConexion(pConexion))
                {
                    _CatalogoxCentroCostoHist = new Contabilidad.TCatalogoxCentroCostoHist(_Transaccion.Conexion);
                    if (_CatalogoxCentroCostoHist.Listar(pParam))
                    {
                        // The table object's ColsList becomes the result when Listar succeeds.
                        pRegistros = _CatalogoxCentroCostoHist.ColsList;
                    }
                    else
                    {
                        var result = new TRegCatalogoxCentroCostoHist();
                        result.MsgError = _CatalogoxCentroCostoHist.MsgError;
                        pRegistros.Add(result);
                    }
                }
                else
                {
                    var result = new TRegCatalogoxCentroCostoHist();
                    result.MsgError = "Conexión inválida";
                    pRegistros.Add(result);
                }
                _Transaccion.Conexion.Close();
                return pRegistros;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                var result = new TRegCatalogoxCentroCostoHist();
                result.MsgError = ex.Message;
                pRegistros.Add(result);
                Mensajes.Metodos.Save_Msg(this, ex.Message, "CatalogoxCentroCostoHist_Listar ");
                return pRegistros;
            }
        }

        /// <summary>
        /// Inserts a history entry and returns its account ID as text. Two entries for ID 42 in
        /// different periods both return "42", so the result does not identify the period.
        /// </summary>
        public string CatalogoxCentroCostoHist_Guardar(string pConexion, TRegCatalogoxCentroCostoHist pCatalogoxCentroCostoHist)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string pResult = "";
                if (this.ValidarConexion(pConexion))
                {
                    _CatalogoxCentroCostoHist = new Contabilidad.TCatalogoxCentroCostoHist(_Transaccion.Conexion);
                    // The caller's record, including both period dates, is what Guardar receives.
                    _CatalogoxCentroCostoHist.Cols = pCatalogoxCentroCostoHist;
                    if (!_CatalogoxCentroCostoHist.Guardar())
                    {
                        _Transaccion.RollBack();
                        return pResult = _CatalogoxCentroCostoHist.MsgError;
                    }
                    // Only ID is returned; the period and cost centre are not part of the result
                    // text.
                    pResult = _CatalogoxCentroCostoHist.Cols.ID.ToString();
                }
                else
                {
                    _Transaccion.RollBack();
                    return pResult = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return pResult;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Mensajes.Metodos.Save_Msg(this, ex.Message, "CatalogoxCentroCostoHist_Guardar ");
                return ex.Message;
            }
        }

        /// <summary>
        /// Updates a history entry from the caller's record, whose five key fields are carried
        /// inside it. Returns "" on success.
        /// </summary>
        public string CatalogoxCentroCostoHist_Modificar(string pConexion, TRegCatalogoxCentroCostoHist pCatalogoxCentroCostoHist)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string pResult = "";
                if (this.ValidarConexion(pConexion))
                {
                    _CatalogoxCentroCostoHist = new Contabilidad.TCatalogoxCentroCostoHist(_Transaccion.Conexion);
                    _CatalogoxCentroCostoHist.Cols = pCatalogoxCentroCostoHist;
                    // A false result from Modificar rolls back and returns the table's MsgError.
                    if (!_CatalogoxCentroCostoHist.Modificar())
                    {
                        _Transaccion.RollBack();
                        return pResult = _CatalogoxCentroCostoHist.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return pResult = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return pResult;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Mensajes.Metodos.Save_Msg(this, ex.Message, "CatalogoxCentroCostoHist_Modificar ");
                return ex.Message;
            }
        }

        /// <summary>
        /// Deletes the history entry matching all five key values. Returns "" on success, otherwise
        /// error text.
        /// </summary>
        public string CatalogoxCentroCostoHist_Eliminar(string pConexion, int pEmpresa, DateTime pInicioPeriodo, DateTime pFinPeriodo, int pID, int pCentro_Costo)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string pResult = "";
                if (this.ValidarConexion(pConexion))
                {
                    // The period bounds are set alongside company, ID and cost centre, so all five
                    // key values are on Cols before Eliminar.
                    _CatalogoxCentroCostoHist = new Contabilidad.TCatalogoxCentroCostoHist(_Transaccion.Conexion);
                    _CatalogoxCentroCostoHist.Cols.Empresa = pEmpresa;
                    _CatalogoxCentroCostoHist.Cols.InicioPeriodo = pInicioPeriodo;
                    _CatalogoxCentroCostoHist.Cols.FinPeriodo = pFinPeriodo;
                    _CatalogoxCentroCostoHist.Cols.ID = pID;
                    _CatalogoxCentroCostoHist.Cols.Centro_Costo = pCentro_Costo;

                    if (!_CatalogoxCentroCostoHist.Eliminar())
                    {
                        _Transaccion.RollBack();
                        return pResult = _CatalogoxCentroCostoHist.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return pResult = "Conexión inválida";
                }
                // Commit and close run only once the delete has succeeded.
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return pResult;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Mensajes.Metodos.Save_Msg(this, ex.Message, "CatalogoxCentroCostoHist_Eliminar ");
                return ex.Message;
            }
        }

        #endregion

        #region TCentrosCost
        /// <summary>
        /// Looks up a cost centre by its ID alone. It uses the same result conventions as the other
        /// lookups.
        /// </summary>
        public TRegCentrosCost CentrosCost_Consulta(string pConexion, int pID)
        {
            TRegCentrosCost pRegistro = new TRegCentrosCost();

            try
            {
                _CentrosCost = new Contabilidad.TCentrosCost(_Transaccion.Conexion);
                if (this.ValidarConexion(pConexion))
                {
                    // Only ID is placed on Cols before ListKey, since it is the whole key for this
                    // table.
                    _CentrosCost = new Contabilidad.TCentrosCost(_Transaccion.Conexion);
                    _CentrosCost.Cols.ID = pID;

                    if (_CentrosCost.ListKey())
                    {
                        pRegistro = _CentrosCost.Cols;
                    }
                }
                else
                {
                    var result = new TRegCentrosCost();
                    result.MsgError = "Conexión inválida";
                    pRegistro = result;
                }
                // The connection is closed on both non-exception paths before the record is
                // returned.
                _Transaccion.Conexion.Close();
                return pRegistro;
            }
            catch (Exception ex)
            {
                var result = new TRegCentrosCost();
                result.MsgError = ex.Message;
                pRegistro = result;
                Mensajes.Metodos.Save_Msg(this, ex.Message, "CentrosCost_Consulta ");
                return pRegistro;
            }
        }

        /// <summary>
        /// Returns cost centres selected by pParam. A failure yields a list holding one record with
        /// MsgError set.
        /// </summary>
        public List<TRegCentrosCost> CentrosCost_Listar(string pConexion, ParamFilter pParam)
        {
            List<TRegCentrosCost> pRegistros = new List<TRegCentrosCost>();
            try
            {
                if (this.ValidarConexion(pConexion))
                {
                    _CentrosCost = new Contabilidad.TCentrosCost(_Transaccion.Conexion);
                    if (_CentrosCost.Listar(pParam))
                    {
                        // On success the table object's ColsList is returned as the result.
                        pRegistros = _CentrosCost.ColsList;
                    }
                    else
                    {
                        var result = new TRegCentrosCost();
                        result.MsgError = _CentrosCost.MsgError;
                        pRegistros.Add(result);
                    }
                }
                else
                {
                    var result = new TRegCentrosCost();
                    result.MsgError = "Conexión inválida";
                    pRegistros.Add(result);
                }
                _Transaccion.Conexion.Close();
                return pRegistros;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                var result = new TRegCentrosCost();
                result.MsgError = ex.Message;
                pRegistros.Add(result);
                Mensajes.Metodos.Save_Msg(this, ex.Message, "CentrosCost_Listar ");
                return pRegistros;
            }
        }

        /// <summary>
        /// Inserts a cost centre and returns Cols.ID as it stands after Guardar, or error text on
        /// failure.
        /// </summary>
        public string CentrosCost_Guardar(string pConexion, TRegCentrosCost pCentrosCostos)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string pResult = "";
                if (this.ValidarConexion(pConexion))
                {
                    _CentrosCost = new Contabilidad.TCentrosCost(_Transaccion.Conexion);
                    // The caller's record is assigned whole to Cols, so every field comes from the
                    // caller.
                    _CentrosCost.Cols = pCentrosCostos;
                    if (!_CentrosCost.Guardar())
                    {
                        _Transaccion.RollBack();
                        return pResult = _CentrosCost.MsgError;
                    }
                    // ID is read after Guardar runs, so the text reflects Cols as Guardar left it.
                    pResult = _CentrosCost.Cols.ID.ToString();
                }
                else
                {
                    _Transaccion.RollBack();
                    return pResult = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return pResult;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Mensajes.Metodos.Save_Msg(this, ex.Message, "CentrosCost_Guardar ");
                return ex.Message;
            }
        }

        /// <summary>
        /// Updates a cost centre from the caller's record. Returns "" on success.
        /// </summary>
        public string CentrosCost_Modificar(string pConexion, TRegCentrosCost pCentrosCostos)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string pResult = "";
                if (this.ValidarConexion(pConexion))
                {
                    _CentrosCost = new Contabilidad.TCentrosCost(_Transaccion.Conexion);
                    _CentrosCost.Cols = pCentrosCostos;
                    // If Modificar fails, the rollback happens before its MsgError is returned.
                    if (!_CentrosCost.Modificar())
                    {
                        _Transaccion.RollBack();
                        return pResult = _CentrosCost.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return pResult = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return pResult;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Mensajes.Metodos.Save_Msg(this, ex.Message, "CentrosCost_Modificar ");
                return ex.Message;
            }
        }

        /// <summary>
        /// Deletes the cost centre with the given ID. Returns "" on success, otherwise error text.
        /// </summary>
        public string CentrosCost_Eliminar(string pConexion, int pID)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string pResult = "";
                if (this.ValidarConexion(pConexion))
                {
                    _CentrosCost = new Contabilidad.TCentrosCost(_Transaccion.Conexion);
                    // ID alone identifies the row to delete.
                    _CentrosCost.Cols.ID = pID;

                    if (!_CentrosCost.Eliminar())
                    {
                        _Transaccion.RollBack();
                        return pResult = _CentrosCost.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return pResult = "Conexión inválida";
                }
                // Reached only after a successful delete.
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return pResult;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Mensajes.Metodos.Save_Msg(this, ex.Message, "CentrosCost_Eliminar ");
                return ex.Message;
            }
        }

        #endregion

        #region TCentrosUtilidad
        /// <summary>
        /// Looks up a profit centre by ID. It follows the same pattern as the cost-centre lookup: a
        /// blank record when nothing is found, and MsgError set for an invalid connection or an
        /// exception.
        /// </summary>
        public TRegCentrosUtilidad CentrosUtilidad_Consulta(string pConexion, int pID)
        {
            TRegCentrosUtilidad pRegistro = new TRegCentrosUtilidad();

            try
            {
                _CentrosUtilidad = new Contabilidad.TCentrosUtilidad(_Transaccion.Conexion);
                if (this.ValidarConexion(pConexion))
                {
                    _CentrosUtilidad = new Contabilidad.TCentrosUtilidad(_Transaccion.Conexion);
                    // ID is the sole key value placed on Cols before ListKey.
                    _CentrosUtilidad.Cols.ID = pID;

                    if (_CentrosUtilidad.ListKey())
                    {
                        pRegistro = _CentrosUtilidad.Cols;
                    }
                }
                else
                {
                    var result = new TRegCentrosUtilidad();
                    result.MsgError = "Conexión inválida";
                    pRegistro = result;
                }
                // Closes the shared connection before returning on both non-exception paths.
                _Transaccion.Conexion.Close();
                return pRegistro;
            }
            catch (Exception ex)
            {
                var result = new TRegCentrosUtilidad();
                result.MsgError = ex.Message;
                pRegistro = result;
                Mensajes.Metodos.Save_Msg(this, ex.Message, "CentrosUtilidad_Consulta ");
                return pRegistro;
            }
        }

        /// <summary>
        /// Returns profit centres selected by pParam. Only lookup and listing are offered for this
        /// table here.
        /// </summary>
        public List<TRegCentrosUtilidad> CentrosUtilidad_Listar(string pConexion, ParamFilter pParam)
        {
            List<TRegCentrosUtilidad> pRegistros = new List<TRegCentrosUtilidad>();
            try
            {
                if (this.ValidarConexion(pConexion))
                {
                    _CentrosUtilidad = new Contabilidad.TCentrosUtilidad(_Transaccion.Conexion);
                    if (_CentrosUtilidad.Listar(pParam))
                    {
                        // The table object's ColsList is passed back when Listar succeeds.
                        pRegistros = _CentrosUtilidad.ColsList;
                    }
                    else
                    {
                        // When Listar fails, its message is wrapped in a single record so the
                        // caller still receives a list.
                        var result = new TRegCentrosUtilidad();
                        result.MsgError = _CentrosUtilidad.MsgError;
                        pRegistros.Add(result);
                    }
                }
                else
                {
                    var result = new TRegCentrosUtilidad();
                    result.MsgError = "Conexión inválida";
                    pRegistros.Add(result);
                }
                _Transaccion.Conexion.Close();
                return pRegistros;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                var result = new TRegCentrosUtilidad();
                result.MsgError = ex.Message;
                pRegistros.Add(result);
                Mensajes.Metodos.Save_Msg(this, ex.Message, "CentrosUtilidad_Listar ");
                return pRegistros;
            }
        }

        #endregion
    }
}

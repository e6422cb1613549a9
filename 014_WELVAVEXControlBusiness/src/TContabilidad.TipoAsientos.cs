/*
 * Business operations for account sub-types (SubTiposCuentas), entry types (TipoAsientos) and
 * exchange rates (TipoCambio). Each method checks the caller's key with ValidarConexion, then
 * builds a new table-access object on the shared _Transaccion connection. It sets that object's
 * Cols or passes a filter, and calls one data operation. Write methods run inside a transaction: a
 * failure rolls back and returns MsgError as text, and success commits and returns an empty
 * string, or the new ID for Guardar. Read methods report failure inside the returned record or
 * list. Exceptions from the body are logged through Save_Msg and their message returned.
 */
using System;
using Welvavex.Parametros;
using WELVAVEX.Contabilidad;
using WELVAVEX.AccesoTablas;

namespace WELVAVEX.ControlBusiness
{
    public partial class TContabilidad : TControlBusiness
    {
        /// <summary>
        /// Updates one account sub-type from pCuentas in one transaction and returns "" on success,
        /// otherwise MsgError, "Conexión inválida" or the exception message.
        /// </summary>
        public String SubTiposCuentas_Modificar(string pConexion, TRegSubTiposCuentas pCuentas)
        {
            try
            {
                // The transaction is opened before the key check, so the invalid-key branch below
                // also rolls back.
                _Transaccion.BeginTransaction();
                String Msg = "";
                if (ValidarConexion(pConexion))
                {
                    _SubTiposCuentas = new TSubTiposCuentas(_Transaccion.Conexion);
                    // The caller's record replaces Cols as a whole, so Modificar works with every
                    // field pCuentas carries.
                    _SubTiposCuentas.Cols = pCuentas;
                    if (!_SubTiposCuentas.Modificar())
                    {
                        _Transaccion.RollBack();
                        return Msg = _SubTiposCuentas.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return Msg = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return Msg;
            }
            catch (Exception x)
            {
                _Transaccion.RollBack();
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, x.Message, "Cuentas_Modificar ");
                return x.Message;
            }
        }
        /// <summary>
        /// Deletes sub-type pID in one transaction: it loads the stored row, runs Modificar with
        /// it, then runs Eliminar. A failure at either step rolls back both.
        /// </summary>
        public String SubTiposCuentas_Eliminar(string pConexion, Int32 pID, string pUsuario)
        {
            try
            {
                _Transaccion.BeginTransaction();
                String Msg = "";
                if (ValidarConexion(pConexion))
                {
                    _SubTiposCuentas = new TSubTiposCuentas(_Transaccion.Conexion);
                    _SubTiposCuentas.Cols.ID = pID;
                    // If ListKey finds no row, lCuentas stays this fresh record, and Modificar
                    // then runs with it instead of the row keyed by pID.
                    TRegSubTiposCuentas lCuentas = new TRegSubTiposCuentas();
                    if (_SubTiposCuentas.ListKey())
                    { lCuentas = _SubTiposCuentas.Cols; }
                    _SubTiposCuentas.Cols = lCuentas;

                    if (!_SubTiposCuentas.Modificar())
                    {
                        _Transaccion.RollBack();
                        return Msg = _SubTiposCuentas.MsgError;
                    }

                    // Cols may have been replaced by an empty record above, so pID is set again so
                    // that Eliminar targets the requested row.
                    _SubTiposCuentas.Cols.ID = pID;
                    if (!_SubTiposCuentas.Eliminar())
                    {
                        _Transaccion.RollBack();
                        return Msg = _SubTiposCuentas.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return Msg = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return Msg;
            }
            catch (Exception x)
            {
                _Transaccion.RollBack();
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, x.Message, "Cuentas_Eliminar ");
                return x.Message;
            }
        }
        #region TipoAsientos
        /// <summary>
        /// Returns the entry type keyed by company and ID. If ListKey finds nothing, the empty
        /// record from the start is returned with MsgError unset. An invalid key or an exception
        /// returns a new record whose MsgError holds the reason.
        /// </summary>
        public TRegTipoAsientos TipoAsientos_Consulta(string pConexion, Int32 pEmpresa, Int32 pID)
        {
            TRegTipoAsientos lregistro = new TRegTipoAsientos();
            try
            {
                _TipoAsientos = new TTipoAsientos(_Transaccion.Conexion);
                if (ValidarConexion(pConexion))
                {
                    _TipoAsientos = new TTipoAsientos(_Transaccion.Conexion);
                    // Both parts of the key are set, the same pair TipoAsientos_Eliminar uses.
                    _TipoAsientos.Cols.ID = pID;
                    _TipoAsientos.Cols.Empresa = pEmpresa;
                    if (_TipoAsientos.ListKey())
                    {
                        lregistro = _TipoAsientos.Cols;
                    }
                }
                else
                {
                    lregistro = new TRegTipoAsientos();
                    lregistro.MsgError = "Conexión inválida";
                }
                // Reads open no transaction, so the only cleanup on the normal path is closing the
                // connection.
                _Transaccion.Conexion.Close();
                return lregistro;
            }
            catch (Exception x)
            {
                lregistro = new TRegTipoAsientos();
                lregistro.MsgError = x.Message;
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, x.Message, "Asientos_Consulta ");
                return lregistro;
            }
        }
        /// <summary>
        /// Lists entry types matching pParam. On success the access object's ColsList is returned
        /// as is. On failure the list holds one record whose MsgError carries the reason, so
        /// callers check the first element's MsgError to tell an error from a one-row result.
        /// </summary>
        public System.Collections.Generic.List<TRegTipoAsientos> TipoAsientos_Listar(String pConexion, ParamFilter pParam)
        {
            System.Collections.Generic.List<TRegTipoAsientos> lista = new System.Collections.Generic.List<TRegTipoAsientos>();
            try
            {
                if (ValidarConexion(pConexion))
                {
                    _TipoAsientos = new TTipoAsientos(_Transaccion.Conexion);
                    if (_TipoAsientos.Listar(pParam))
                    {
                        lista = _TipoAsientos.ColsList;
                    }
                    else
                    {
                        TRegTipoAsientos lregistro = new TRegTipoAsientos();
                        lregistro.MsgError = _TipoAsientos.MsgError;
                        lista.Add(lregistro);
                    }
                }
                else
                {
                    TRegTipoAsientos lregistro = new TRegTipoAsientos();
                    lregistro.MsgError = "Conexión inválida";
                    lista.Add(lregistro);
                }
                _Transaccion.Conexion.Close();
                return lista;
            }
            catch (Exception x)
            {
                _Transaccion.RollBack();
                TRegTipoAsientos lregistro = new TRegTipoAsientos();
                lregistro.MsgError = x.Message;
                lista.Add(lregistro);
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, x.Message, "Asientos_Listar ");
                return lista;
            }
        }
        /// <summary>
        /// Inserts an entry type and returns its ID as text. On success a caller gets something
        /// like "42"; otherwise it gets the error message after a rollback.
        /// </summary>
        public String TipoAsientos_Guardar(string pConexion, TRegTipoAsientos pAsientos)
        {
            try
            {
                _Transaccion.BeginTransaction();
                String Msg = "";
                if (ValidarConexion(pConexion))
                {
                    _TipoAsientos = new TTipoAsientos(_Transaccion.Conexion);
                    _TipoAsientos.Cols = pAsientos;
                    if (!_TipoAsientos.Guardar())
                    {
                        _Transaccion.RollBack();
                        return Msg = _TipoAsientos.MsgError;
                    }
                    // The ID is read from Cols after Guardar and before Commit, so it is the value
                    // the access object holds once the insert succeeds.
                    Msg = _TipoAsientos.Cols.ID.ToString();
                }
                else
                {
                    _Transaccion.RollBack();
                    return Msg = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return Msg;
            }
            catch (Exception x)
            {
                _Transaccion.RollBack();
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, x.Message, "Asientos_Guardar ");
                return x.Message;
            }
        }
        /// <summary>
        /// Same flow as SubTiposCuentas_Modificar, but for entry types: pAsientos replaces Cols
        /// whole before Modificar.
        /// </summary>
        public String TipoAsientos_Modificar(string pConexion, TRegTipoAsientos pAsientos)
        {
            try
            {
                _Transaccion.BeginTransaction();
                String Msg = "";
                if (ValidarConexion(pConexion))
                {
                    _TipoAsientos = new TTipoAsientos(_Transaccion.Conexion);
                    _TipoAsientos.Cols = pAsientos;
                    if (!_TipoAsientos.Modificar())
                    {
                        _Transaccion.RollBack();
                        return Msg = _TipoAsientos.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return Msg = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return Msg;
            }
            catch (Exception x)
            {
                _Transaccion.RollBack();
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, x.Message, "Asientos_Modificar ");
                return x.Message;
            }
        }
        /// <summary>
        /// Deletes by the (Empresa, ID) pair directly, without loading or rewriting the row first
        /// as SubTiposCuentas_Eliminar does.
        /// </summary>
        public String TipoAsientos_Eliminar(string pConexion, Int32 pEmpresa, Int32 pID)
        {
            try
            {
                _Transaccion.BeginTransaction();
                String Msg = "";
                if (ValidarConexion(pConexion))
                {
                    _TipoAsientos = new TTipoAsientos(_Transaccion.Conexion);
                    _TipoAsientos.Cols.ID = pID;
                    _TipoAsientos.Cols.Empresa = pEmpresa;
                    if (!_TipoAsientos.Eliminar())
                    {
                        _Transaccion.RollBack();
                        return Msg = _TipoAsientos.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return Msg = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return Msg;
            }
            catch (Exception x)
            {
                _Transaccion.RollBack();
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, x.Message, "Asientos_Eliminar ");
                return x.Message;
            }
        }
        #endregion TipoAsientos

        #region TipoCambio
        /// <summary>
        /// Mirrors TipoAsientos_Listar for exchange-rate records: the ColsList on success, or a
        /// one-element list carrying MsgError on failure.
        /// </summary>
        public System.Collections.Generic.List<TRegTipoCambio> TipoCambio_Listar(String pConexion, ParamFilter pParam)
        {
            System.Collections.Generic.List<TRegTipoCambio> lista = new System.Collections.Generic.List<TRegTipoCambio>();
            try
            {
                if (ValidarConexion(pConexion))
                {
                    _TipoCambio = new TTipoCambio(_Transaccion.Conexion);
                    if (_TipoCambio.Listar(pParam))
                    {
                        lista = _TipoCambio.ColsList;
                    }
                    else
                    {
                        TRegTipoCambio lregistro = new TRegTipoCambio();
                        lregistro.MsgError = _TipoCambio.MsgError;
                        lista.Add(lregistro);
                    }
                }
                else
                {
                    TRegTipoCambio lregistro = new TRegTipoCambio();
                    lregistro.MsgError = "Conexión inválida";
                    lista.Add(lregistro);
                }
                // The connection is closed on both the success and the error-record paths before
                // the list is returned.
                _Transaccion.Conexion.Close();
                return lista;
            }
            catch (Exception x)
            {
                _Transaccion.RollBack();
                TRegTipoCambio lregistro = new TRegTipoCambio();
                lregistro.MsgError = x.Message;
                lista.Add(lregistro);
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, x.Message, "TipoCambio_Listar ");
                return lista;
            }
        }
        #endregion TipoCambio
    }
}

/*
 * Handles accounts-payable operations for closings, suppliers, invoices and credit notes. Each
 * public method checks the connection string with ValidarConexion, builds a fresh table accessor
 * on the inherited _Transaccion connection, makes one call on it and turns the outcome into a
 * return value. Read methods (Consulta, Listar) run without an explicit transaction. Write methods
 * begin a transaction first, roll it back on any reported failure and commit before closing.
 * Exceptions raised in the try blocks are logged through Metodos.Save_Msg and come back as text,
 * either as the string result or in a record's MsgError.
 */
using System;
using System.Collections.Generic;
using WELVAVEX.AccesoTablas;
using WELVAVEX.CuentasPorPagar;
using WELVAVEX.Mensajes;

namespace WELVAVEX.ControlBusiness
{
    /// <summary>
    /// The four private accessor fields are reassigned on every call. Between calls each one holds
    /// only the accessor of the most recent operation of its kind, and no method reads a value left
    /// by an earlier call.
    /// </summary>
    public class TCuentasPorPagar : TControlBusiness
    {
        private TCXPCierres _CXPCierres;
        private TCXPProveedores _Proveedores;
        private TCXPFactura _Factura;
        private TCXPNotaCredito _Nota;

        public string MsgErrores { get; set; }
        public string LDFASLogoCorreos { get; set; }

        /// <summary>
        /// The two GalvoVel values go to the base class, which is where _Transaccion and
        /// ValidarConexion, used by every method below, are inherited from.
        /// </summary>
        public TCuentasPorPagar() : base(GalvoVel.ldCobrosPagosCxC, GalvoVel.ldCobrosPagosCxP)
        {
            MsgErrores = "";
            LDFASLogoCorreos = "/Shared/images/LDFAS-logocorreos.png";
        }

        /// <summary>
        /// Loads one closing by company, date and type. A record is returned on every path. It is
        /// the accessor's Cols when ListKey succeeds, or a record with MsgError set on an invalid
        /// connection or an exception. Otherwise it is the blank record created at the start with
        /// no MsgError, so a key that is not found looks like a blank row rather than an error.
        /// </summary>
        public TRegCXPCierres CXPCierres_Consulta(string pConexion, int pEmpresa, DateTime pFecha, string pTipo)
        {
            TRegCXPCierres lResult = new TRegCXPCierres();

            try
            {
                _CXPCierres = new TCXPCierres(_Transaccion.Conexion);

                if (ValidarConexion(pConexion))
                {
                    _CXPCierres = new TCXPCierres(_Transaccion.Conexion);
                    // Empresa, Fecha and Tipo are the only fields set before ListKey, so they are
                    // the values the lookup has to go by; CXPCierres_Eliminar sets the same three.
                    _CXPCierres.Cols.Empresa = pEmpresa;
                    _CXPCierres.Cols.Fecha = pFecha;
                    _CXPCierres.Cols.Tipo = pTipo;

                    if (_CXPCierres.ListKey())
                    {
                        lResult = _CXPCierres.Cols;
                    }
                }
                else
                {
                    // An invalid connection is reported through MsgError on an otherwise blank
                    // record, not by throwing, so callers must check MsgError on every result.
                    TRegCXPCierres lRegError = new TRegCXPCierres();
                    lRegError.MsgError = "Conexión inválida";
                    lResult = lRegError;
                }

                _Transaccion.Conexion.Close();
                return lResult;
            }
            catch (Exception ex)
            {
                TRegCXPCierres lRegError = new TRegCXPCierres();
                lRegError.MsgError = ex.Message;
                lResult = lRegError;

                // The exception is logged under this method's label, and the caller still receives
                // a record carrying the message in MsgError.
                Metodos.Save_Msg(this, ex.Message, "CXPCierres_Consulta ");
                return lResult;
            }
        }

        /// <summary>
        /// Returns the closings that the accessor's Listar selects for pParam. When the accessor
        /// fails or the connection is invalid, the result is a list holding a single record whose
        /// MsgError carries the reason. Callers therefore have to inspect MsgError on the entries
        /// instead of treating every returned item as a real row.
        /// </summary>
        public List<TRegCXPCierres> CXPCierres_Listar(string pConexion, ParamFilter pParam)
        {
            List<TRegCXPCierres> lResult = new List<TRegCXPCierres>();
            try
            {
                if (ValidarConexion(pConexion))
                {
                    _CXPCierres = new TCXPCierres(_Transaccion.Conexion);
                    if (_CXPCierres.Listar(pParam))
                    {
                        lResult = _CXPCierres.ColsList;
                    }
                    else
                    {
                        // The accessor's own MsgError is copied into the placeholder record so the
                        // reason reaches the caller through the list.
                        TRegCXPCierres lRegError = new TRegCXPCierres();
                        lRegError.MsgError = _CXPCierres.MsgError;
                        lResult.Add(lRegError);
                    }
                }
                else
                {
                    TRegCXPCierres lRegError = new TRegCXPCierres();
                    lRegError.MsgError = "Conexión inválida";
                    lResult.Add(lRegError);
                }

                _Transaccion.Conexion.Close();
                return lResult;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                TRegCXPCierres lRegError = new TRegCXPCierres();
                lRegError.MsgError = ex.Message;
                lResult.Add(lRegError);

                Metodos.Save_Msg(this, ex.Message, "CXPCierres_Listar ");
                return lResult;
            }
        }

        /// <summary>
        /// Inserts a closing inside a transaction. On success it returns the record's Tipo. On
        /// failure it returns the accessor's MsgError, the invalid-connection text or the exception
        /// message. There is no separate success flag, so callers tell the outcomes apart by
        /// comparing the result with the Tipo they sent.
        /// </summary>
        public string CXPCierres_Guardar(string pConexion, TRegCXPCierres pCXPCierres)
        {
            try
            {
                // The transaction starts before the connection check, which is why the
                // invalid-connection branch below has to roll back as well.
                _Transaccion.BeginTransaction();
                string lResult = "";

                if (ValidarConexion(pConexion))
                {
                    _CXPCierres = new TCXPCierres(_Transaccion.Conexion);
                    _CXPCierres.Cols = pCXPCierres;
                    // On failure the rollback discards whatever Guardar did, and the early return
                    // skips both Commit and Close.
                    if (!_CXPCierres.Guardar())
                    {
                        _Transaccion.RollBack();
                        return lResult = _CXPCierres.MsgError;
                    }

                    lResult = _CXPCierres.Cols.Tipo.ToString();
                }
                else
                {
                    _Transaccion.RollBack();
                    return lResult = "Conexión inválida";
                }

                // Commit is reached only after validation and the accessor call have both
                // succeeded; the connection is closed afterwards.
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return lResult;
            }
            catch (Exception ex)
            {
                // Any exception from BeginTransaction onward lands here. The transaction is rolled
                // back and the exception text becomes the return value, in the same channel as the
                // accessor's MsgError.
                _Transaccion.RollBack();

                Metodos.Save_Msg(this, ex.Message, "CXPCierres_Guardar ");
                return ex.Message;
            }
        }

        /// <summary>
        /// Updates a closing from the caller's record inside a transaction. Unlike
        /// CXPCierres_Guardar, success returns an empty string, while failures return the
        /// accessor's MsgError, the invalid-connection text or the exception message.
        /// </summary>
        public string CXPCierres_Modificar(string pConexion, TRegCXPCierres pCXPCierres)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string lResult = "";

                if (ValidarConexion(pConexion))
                {
                    _CXPCierres = new TCXPCierres(_Transaccion.Conexion);
                    _CXPCierres.Cols = pCXPCierres;
                    if (!_CXPCierres.Modificar())
                    {
                        _Transaccion.RollBack();
                        return lResult = _CXPCierres.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return lResult = "Conexión inválida";
                }

                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return lResult;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();

                Metodos.Save_Msg(this, ex.Message, "CXPCierres_Modificar ");
                return ex.Message;
            }
        }

        /// <summary>
        /// Deletes the closing identified by the same company, date and type key used by
        /// CXPCierres_Consulta. It runs under a transaction and returns an empty string on success.
        /// </summary>
        public string CXPCierres_Eliminar(string pConexion, int pEmpresa, DateTime pFecha, string pTipo)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string lResult = "";

                if (ValidarConexion(pConexion))
                {
                    _CXPCierres = new TCXPCierres(_Transaccion.Conexion);
                    _CXPCierres.Cols.Empresa = pEmpresa;
                    _CXPCierres.Cols.Fecha = pFecha;
                    _CXPCierres.Cols.Tipo = pTipo;
                    if (!_CXPCierres.Eliminar())
                    {
                        _Transaccion.RollBack();
                        return lResult = _CXPCierres.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return lResult = "Conexión inválida";
                }

                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return lResult;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();

                Metodos.Save_Msg(this, ex.Message, "CXPCierres_Eliminar ");
                return ex.Message;
            }
        }

        /// <summary>
        /// Follows the same pattern as CXPCierres_Consulta but is keyed only by ID. An ID that
        /// ListKey does not find yields the blank record with no MsgError.
        /// </summary>
        public TRegCXPProveedores Proveedores_Consulta(string pConexion, int pID)
        {
            TRegCXPProveedores lResult = new TRegCXPProveedores();

            try
            {
                _Proveedores = new TCXPProveedores(_Transaccion.Conexion);

                if (ValidarConexion(pConexion))
                {
                    _Proveedores = new TCXPProveedores(_Transaccion.Conexion);
                    _Proveedores.Cols.ID = pID;
                    if (_Proveedores.ListKey())
                    {
                        lResult = _Proveedores.Cols;
                    }
                }
                else
                {
                    TRegCXPProveedores lRegError = new TRegCXPProveedores();
                    lRegError.MsgError = "Conexión inválida";
                    lResult = lRegError;
                }

                _Transaccion.Conexion.Close();
                return lResult;
            }
            catch (Exception ex)
            {
                TRegCXPProveedores lRegError = new TRegCXPProveedores();
                lRegError.MsgError = ex.Message;
                lResult = lRegError;

                Metodos.Save_Msg(this, ex.Message, "Proveedores_Consulta ");
                return lResult;
            }
        }

        /// <summary>
        /// Has the same contract as CXPCierres_Listar: failures arrive as a record inside the list,
        /// with the reason in MsgError.
        /// </summary>
        public List<TRegCXPProveedores> Proveedores_Listar(string pConexion, ParamFilter pParam)
        {
            List<TRegCXPProveedores> lResult = new List<TRegCXPProveedores>();
            try
            {
                if (ValidarConexion(pConexion))
                {
                    _Proveedores = new TCXPProveedores(_Transaccion.Conexion);
                    if (_Proveedores.Listar(pParam))
                    {
                        lResult = _Proveedores.ColsList;
                    }
                    else
                    {
                        TRegCXPProveedores lRegError = new TRegCXPProveedores();
                        lRegError.MsgError = _Proveedores.MsgError;
                        lResult.Add(lRegError);
                    }
                }
                else
                {
                    TRegCXPProveedores lRegError = new TRegCXPProveedores();
                    lRegError.MsgError = "Conexión inválida";
                    lResult.Add(lRegError);
                }

                _Transaccion.Conexion.Close();
                return lResult;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                TRegCXPProveedores lRegError = new TRegCXPProveedores();
                lRegError.MsgError = ex.Message;
                lResult.Add(lRegError);

                Metodos.Save_Msg(this, ex.Message, "Proveedores_Listar ");
                return lResult;
            }
        }

        /// <summary>
        /// Inserts a supplier inside a transaction and returns its ID as plain text. For example, a
        /// supplier whose Cols.ID is 17 after Guardar returns "17". Failures return the error text
        /// instead.
        /// </summary>
        public string Proveedores_Guardar(string pConexion, TRegCXPProveedores pProveedores)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string lResult = "";

                if (ValidarConexion(pConexion))
                {
                    _Proveedores = new TCXPProveedores(_Transaccion.Conexion);
                    _Proveedores.Cols = pProveedores;
                    if (!_Proveedores.Guardar())
                    {
                        _Transaccion.RollBack();
                        return lResult = _Proveedores.MsgError;
                    }

                    // Read from the accessor's Cols after Guardar has run, so if the insert
                    // assigns an ID, that assigned value is the one returned.
                    lResult = _Proveedores.Cols.ID.ToString();
                }
                else
                {
                    _Transaccion.RollBack();
                    return lResult = "Conexión inválida";
                }

                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return lResult;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();

                Metodos.Save_Msg(this, ex.Message, "Proveedores_Guardar ");
                return ex.Message;
            }
        }

        /// <summary>
        /// Updates a supplier. Success returns an empty string; a failure rolls the transaction
        /// back and returns the reason text.
        /// </summary>
        public string Proveedores_Modificar(string pConexion, TRegCXPProveedores pProveedores)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string lResult = "";

                if (ValidarConexion(pConexion))
                {
                    _Proveedores = new TCXPProveedores(_Transaccion.Conexion);
                    _Proveedores.Cols = pProveedores;
                    if (!_Proveedores.Modificar())
                    {
                        _Transaccion.RollBack();
                        return lResult = _Proveedores.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return lResult = "Conexión inválida";
                }

                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return lResult;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();

                Metodos.Save_Msg(this, ex.Message, "Proveedores_Modificar ");
                return ex.Message;
            }
        }

        /// <summary>
        /// Deletes the supplier with the given ID under a transaction. Success returns an empty
        /// string, and any failure rolls back and returns the reason text.
        /// </summary>
        public string Proveedores_Eliminar(string pConexion, int pID)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string lResult = "";

                if (ValidarConexion(pConexion))
                {
                    _Proveedores = new TCXPProveedores(_Transaccion.Conexion);
                    // ID is the only field set before Eliminar, so it alone identifies the row to
                    // delete.
                    _Proveedores.Cols.ID = pID;
                    if (!_Proveedores.Eliminar())
                    {
                        _Transaccion.RollBack();
                        return lResult = _Proveedores.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return lResult = "Conexión inválida";
                }

                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return lResult;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();

                Metodos.Save_Msg(this, ex.Message, "Proveedores_Eliminar ");
                return ex.Message;
            }
        }

        /// <summary>
        /// Inserts an invoice with the same transaction steps as the other Guardar methods. Unlike
        /// the supplier insert, the ID comes back with a prefix: an invoice whose Cols.ID is 42
        /// after Guardar returns "ID:42".
        /// </summary>
        public string Factura_Guardar(string pConexion, TRegCXPFactura pFactura)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string lResult = "";

                if (ValidarConexion(pConexion))
                {
                    _Factura = new TCXPFactura(_Transaccion.Conexion);
                    _Factura.Cols = pFactura;
                    if (!_Factura.Guardar())
                    {
                        _Transaccion.RollBack();
                        return lResult = _Factura.MsgError;
                    }

                    // The "ID:" prefix separates a successful insert from the failure texts
                    // returned on the other paths.
                    lResult = string.Format("ID:{0}", _Factura.Cols.ID);
                }
                else
                {
                    _Transaccion.RollBack();
                    return lResult = "Conexión inválida";
                }

                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return lResult;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();

                Metodos.Save_Msg(this, ex.Message, "Factura_Guardar ");
                return ex.Message;
            }
        }

        /// <summary>
        /// Lists invoices for pParam with the same contract as the other Listar methods: a failure
        /// becomes a record in the list with MsgError set, not an exception.
        /// </summary>
        public List<TRegCXPFactura> Factura_Listar(string pConexion, ParamFilter pParam)
        {
            List<TRegCXPFactura> lResult = new List<TRegCXPFactura>();
            try
            {
                if (ValidarConexion(pConexion))
                {
                    _Factura = new TCXPFactura(_Transaccion.Conexion);
                    if (_Factura.Listar(pParam))
                    {
                        lResult = _Factura.ColsList;
                    }
                    else
                    {
                        TRegCXPFactura lRegError = new TRegCXPFactura();
                        lRegError.MsgError = _Factura.MsgError;
                        lResult.Add(lRegError);
                    }
                }
                else
                {
                    TRegCXPFactura lRegError = new TRegCXPFactura();
                    lRegError.MsgError = "Conexión inválida";
                    lResult.Add(lRegError);
                }

                _Transaccion.Conexion.Close();
                return lResult;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                TRegCXPFactura lRegError = new TRegCXPFactura();
                lRegError.MsgError = ex.Message;
                lResult.Add(lRegError);

                Metodos.Save_Msg(this, ex.Message, "Factura_Listar ");
                return lResult;
            }
        }

        /// <summary>
        /// Inserts a credit note with the same steps as Factura_Guardar. It uses the same "ID:n"
        /// success format, taken from _Nota.Cols.ID after Guardar, so a note whose ID is 8 returns
        /// "ID:8".
        /// </summary>
        public string NotaCredito_Guardar(string pConexion, TRegCXPNota pNC)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string lResult = "";

                if (ValidarConexion(pConexion))
                {
                    _Nota = new TCXPNotaCredito(_Transaccion.Conexion);
                    _Nota.Cols = pNC;
                    // A failed insert rolls back and returns the accessor's MsgError, leaving no
                    // partial credit note committed.
                    if (!_Nota.Guardar())
                    {
                        _Transaccion.RollBack();
                        return lResult = _Nota.MsgError;
                    }

                    lResult = string.Format("ID:{0}", _Nota.Cols.ID);
                }
                else
                {
                    _Transaccion.RollBack();
                    return lResult = "Conexión inválida";
                }

                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return lResult;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();

                Metodos.Save_Msg(this, ex.Message, "NotaCredito_Guardar ");
                return ex.Message;
            }
        }
    }
}

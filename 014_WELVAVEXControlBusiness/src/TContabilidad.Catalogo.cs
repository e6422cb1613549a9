/*
 * Implements the account-catalogue part of the accounting business layer: a bulk pre-check of
 * journal entries, a month-level date check, and wrappers that read, list, save, modify and delete
 * catalogue and catalogue-history rows through table objects bound to the shared _Transaccion
 * connection. Write methods begin a transaction, validate the connection, run one table operation,
 * roll back and return the table's message on failure, and otherwise commit and close. Read
 * methods close the connection and report problems through a MsgError field on the returned
 * record, or as a one-item list. Catalogo_Guardar derives the new account's level, ancestor chain
 * and full code from its parent, saves it, re-reads it, and copies it to other companies through
 * InsertarEnOtrasEmpresas and the recursive Catalogo_InsertarCuentaEmpresas. Exceptions are
 * caught, logged through Metodos.Save_Msg and returned as text or error records rather than
 * rethrown.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using WELVAVEX.AccesoTablas;
using WELVAVEX.AccesoDatos;
using WELVAVEX.Mensajes;

namespace WELVAVEX.ControlBusiness
{
    public partial class TContabilidad : TControlBusiness
    {
        /// <summary>
        /// Runs four checks in a fixed order on _EncabezadoAsiento and _DetalleAsiento as they
        /// stand when called; this method does not create or load them. When a check returns true,
        /// it builds one message line per row in that object's ColsList and throws a single
        /// Exception holding every line. The first check that throws stops the remaining ones, so a
        /// caller sees only one category of problem at a time.
        /// </summary>
        public void VerificarAsientoMasivo(string pListaAsientos, bool pAplica, DateTime pFecha)
        {
            // First check: entries locked by another user. Each row left in the header's ColsList
            // is reported by its pNumero.
            if(_EncabezadoAsiento.VerificarAsientoUtilizado())
            {
                StringBuilder CadenaError = new StringBuilder("");
                foreach (TRegEncabezadoAsiento fila in _EncabezadoAsiento.ColsList)
                {
                    CadenaError.Append(string.Format("El asiento {0} está siendo utilizado por otro usuario, por lo que no puede ser aplicado en este momento" + Environment.NewLine, fila.pNumero));
                }
                // If ColsList is empty, the builder stays empty and nothing is thrown, so a true
                // result with no rows lets execution continue to the next check.
                if (CadenaError.ToString() != "")
                {
                    throw new Exception(CadenaError.ToString());
                }
            }

            // A true result from AsientoCuadrado triggers the unbalanced-entry message, with one
            // line for each detail row in _DetalleAsiento.ColsList.
            if (_DetalleAsiento.AsientoCuadrado())
            {
                StringBuilder CadenaError = new StringBuilder("");
                foreach (TRegDetalleAsiento fila in _DetalleAsiento.ColsList)
                {
                    CadenaError.Append(string.Format("El asiento {0} no puede ser aplicado debito a que se encuentra desbalanceado" + Environment.NewLine, fila.pNumero));
                }
                if (CadenaError.ToString() != "")
                {
                    throw new Exception(CadenaError.ToString());
                }
            }

            // pAplica chooses the status named in the message: true reports entries not in
            // "Aprobado", false reports entries not in "Aplicado".
            if (_EncabezadoAsiento.VerificarEstadoAsientoMasivo( pAplica))
            {
                StringBuilder CadenaError = new StringBuilder("");
                foreach (TRegEncabezadoAsiento fila in _EncabezadoAsiento.ColsList)
                {
                    CadenaError.Append(string.Format("El asiento {0} no se encuentra en estado {1}" + Environment.NewLine, fila.pNumero, pAplica?"Aprobado":"Aplicado"));
                }
                if (CadenaError.ToString() != "")
                {
                    throw new Exception(CadenaError.ToString());
                }
            }

            // Last check: each row's Descripcion is copied into the message verbatim, so the
            // wording comes entirely from whatever the table object stored there.
            if (_EncabezadoAsiento.VerificaDetalleMasivo())
            {
                StringBuilder CadenaError = new StringBuilder("");
                foreach (TRegEncabezadoAsiento fila in _EncabezadoAsiento.ColsList)
                {
                    CadenaError.Append(string.Format("{0}" + Environment.NewLine, fila.Descripcion));
                }
                if (CadenaError.ToString() != "")
                {
                    throw new Exception(CadenaError.ToString());
                }
            }           
                   
        }
        /// <summary>
        ///  Verifica fecha de inicio no sea antes del inicio de los saldos
        /// </summary>
        /// <param name="pFecha"></param>
        public bool VerificarInicio(DateTime pFecha, DateTime pPeriodoInicio)
        {
            // Only year and month are compared; the day is ignored. With a start in month 4 of a
            // year, any date in month 3 of that year returns false, and any day in month 4,
            // including the first, returns true. Any earlier year also returns false.
            bool respuesta = true;
            if (pFecha.Year < pPeriodoInicio.Year) respuesta = false;
            else if ((pFecha.Year == pPeriodoInicio.Year) && (pFecha.Month<pPeriodoInicio.Month)) respuesta = false;
            return respuesta;
        }
        /// <summary>
        /// Guarda información del log de acceso a la pagina
        /// </summary>
        /// <param name="pConexion"></param>
        /// <param name="pBitacoraGeneral"></param>
        /// <returns></returns>
        public string BitacoraGeneral_Guardar(string pConexion, TRegBitacoraGeneral pBitacoraGeneral)
        {
            // The transaction is begun before the connection is validated, which is why the
            // invalid-connection branch also has to roll back.
            try
            {
                _Transaccion.BeginTransaction();
                string Msgerror = "";
                #region Conexion
                // The table object is created on the transaction's connection only after
                // ValidarConexion accepts pConexion.
                if (ValidarConexion(pConexion))
                {
                    _BitacoraGeneral = new WELVAVEX.Contabilidad.TBitacoraGeneral(_Transaccion.Conexion);
                    _BitacoraGeneral.Cols = pBitacoraGeneral;
                    if (!_BitacoraGeneral.Guardar())
                    {
                        _Transaccion.RollBack();
                        // Returns the table's own MsgError text. Callers treat an empty string as
                        // success, so a failure reported with an empty MsgError would look like
                        // success.
                        return Msgerror = _BitacoraGeneral.MsgError;
                    }
                    else Msgerror = "";
                }
                else
                {
                    _Transaccion.RollBack();
                    return Msgerror = "Conexión inválida";
                }
                #endregion
                // Commit comes before Close; the empty Msgerror returned afterwards is the success
                // signal.
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return Msgerror;
            }
            catch (Exception error)
            {
                // Exceptions roll back, are logged under this method's name, and their message is
                // returned in the same string slot as table errors, so callers cannot tell the two
                // apart.
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, error.Message, "BitacoraGeneral_Guardar");
                return error.Message;
            }
        }
        /// <summary>
        /// Consulta información de cuenta Historica
        /// </summary>
        /// <param name="pConexion"></param>
        /// <param name="pHistorico"></param>
        /// <returns></returns>
        public TRegCatalogoHist CatalogoHist_Consulta(string pConexion, int pEmpresa, DateTime pInicioPeriodo, DateTime pFinPeriodo, int pCuenta)
        {
            // Registro starts as an empty record. If ListKey finds nothing, this empty record is
            // returned with no MsgError, so "not found" cannot be detected from MsgError alone.
            TRegCatalogoHist Registro = new TRegCatalogoHist();
            try
            {
                _CatalogoHist = new WELVAVEX.Contabilidad.TCatalogoHist(_Transaccion.Conexion);
                #region Conexion
                if (ValidarConexion(pConexion))
                {
                    _CatalogoHist = new WELVAVEX.Contabilidad.TCatalogoHist(_Transaccion.Conexion);
                    // These four fields together form the lookup key: company, period start,
                    // period end and account.
                    _CatalogoHist.Cols.Empresa = pEmpresa;
                    _CatalogoHist.Cols.InicioPeriodo = pInicioPeriodo;
                    _CatalogoHist.Cols.FinPeriodo = pFinPeriodo;
                    _CatalogoHist.Cols.Cuenta = pCuenta;
                    if (_CatalogoHist.ListKey())
                    {
                        Registro = _CatalogoHist.Cols;
                    }
                }
                else
                {
                    Registro = new TRegCatalogoHist()
                    {
                        MsgError = "Conexión inválida"
                    };
                }
                #endregion
                // This read path begins no transaction. The connection is closed only on the
                // normal path, not in the catch.
                _Transaccion.Conexion.Close();
                return Registro;
            }
            catch (Exception error)
            {
                // On an exception, a fresh record carrying only the message is returned, and the
                // error is logged under the tag "Hist_Consulta ".
                Registro = new TRegCatalogoHist()
                {
                    MsgError = error.Message
                };
                Metodos.Save_Msg(this, error.Message, "Hist_Consulta ");
                return Registro;
            }
        }
        /// <summary>
        /// Lista información del historico de cuentas
        /// </summary>
        /// <param name="pConexion"></param>
        /// <param name="pParam"></param>
        /// <returns></returns>
        public List<TRegCatalogoHist> CatalogoHist_Listar(string pConexion, ParamFilter pParam)
        {
            // On success the list holds the table's rows. On any failure it holds a single record
            // whose MsgError is set, so callers must check the first element's MsgError to tell an
            // error apart from data.
            List<TRegCatalogoHist> CatalogoColsList = new List<TRegCatalogoHist>();
            try
            {
                #region Conexion
                if (ValidarConexion(pConexion))
                {
                    _CatalogoHist = new WELVAVEX.Contabilidad.TCatalogoHist(_Transaccion.Conexion);
                    if (_CatalogoHist.Listar(pParam))
                    {
                        // The local list is replaced by the table object's ColsList, not copied
                        // item by item.
                        CatalogoColsList = _CatalogoHist.ColsList;
                    }
                    else CatalogoColsList.Add(new TRegCatalogoHist { MsgError = _CatalogoHist.MsgError });
                }
                else
                {
                    CatalogoColsList.Add(new TRegCatalogoHist { MsgError = "Conexión inválida" });
                }
                #endregion
                _Transaccion.Conexion.Close();
                return CatalogoColsList;
            }
            catch (Exception error)
            {
                // The catch appends its error record to whatever the list holds at that point, so
                // an exception thrown after the assignment above adds the error to the table's own
                // list.
                _Transaccion.RollBack();
                CatalogoColsList.Add(new TRegCatalogoHist { MsgError = error.Message });
                Metodos.Save_Msg(this, error.Message, "Hist_Listar ");
                return CatalogoColsList;
            }
        }
        /// <summary>
        /// Lista información del historico de cuentas para tabla de saldos
        /// </summary>
        /// <param name="pConexion"></param>
        /// <param name="pParam"></param>
        /// <returns></returns>
        public List<TRegCatalogoHist> CatalogoHist_ListarTablaSaldos(string pConexion, ParamFilter pParam)
        {
            // Same pattern as CatalogoHist_Listar, but rows come from the table's
            // ListarTablaSaldos query.
            List<TRegCatalogoHist> CatalogoColsList = new List<TRegCatalogoHist>();
            try
            {
                #region Conexion
                if (ValidarConexion(pConexion))
                {
                    _CatalogoHist = new WELVAVEX.Contabilidad.TCatalogoHist(_Transaccion.Conexion);
                    if (_CatalogoHist.ListarTablaSaldos(pParam))
                    {
                        CatalogoColsList = _CatalogoHist.ColsList;
                    }
                    else CatalogoColsList.Add(new TRegCatalogoHist { MsgError = _CatalogoHist.MsgError });
                }
                else
                {
                    CatalogoColsList.Add(new TRegCatalogoHist { MsgError = "Conexión inválida" });
                }
                #endregion
                _Transaccion.Conexion.Close();
                return CatalogoColsList;
            }
            catch (Exception error)
            {
                _Transaccion.RollBack();
                CatalogoColsList.Add(new TRegCatalogoHist { MsgError = error.Message });
                Metodos.Save_Msg(this, error.Message, "CatalogoHist_ListarTablaSaldos");
                return CatalogoColsList;
            }
        }
        /// <summary>
        /// Guarda un registro de cuentas
        /// </summary>
        /// <param name="pHist"></param>
        /// <returns></returns>
        public string CatalogoHist_Guardar(string pConexion, TRegCatalogoHist pHist)
        {
            // Inserts one history row inside a transaction; an empty return string means it was
            // committed.
            try
            {
                _Transaccion.BeginTransaction();
                string Msgerror = "";
                #region Conexion
                if (ValidarConexion(pConexion))
                {
                    _CatalogoHist = new WELVAVEX.Contabilidad.TCatalogoHist(_Transaccion.Conexion);
                    // The caller's record is assigned wholesale, so key and values all come from
                    // pHist.
                    _CatalogoHist.Cols = pHist;
                    if (!_CatalogoHist.Guardar())
                    {
                        _Transaccion.RollBack();
                        return Msgerror = _CatalogoHist.MsgError;
                    }                    
                    else Msgerror = "";
                }
                else
                {
                    _Transaccion.RollBack();
                    return Msgerror = "Conexión inválida";
                }
                #endregion
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return Msgerror;
            }
            catch (Exception error)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, error.Message, "Hist_Guardar ");
                return error.Message;
            }
        }
        /// <summary>
        /// Modifica un registro de cuentas
        /// </summary>
        /// <param name="pHist"></param>
        /// <returns></returns>
        public string CatalogoHist_Modificar(string pConexion, TRegCatalogoHist pHist)
        {
            try
            {
                // Updates one history row. On success Msgerror keeps its initial empty value,
                // because this branch has no else that resets it.
                _Transaccion.BeginTransaction();
                string Msgerror = "";
                #region Conexion
                if (ValidarConexion(pConexion))
                {
                    _CatalogoHist = new WELVAVEX.Contabilidad.TCatalogoHist(_Transaccion.Conexion);
                    _CatalogoHist.Cols = pHist;
                    if (!_CatalogoHist.Modificar())
                    {
                        _Transaccion.RollBack();
                        return Msgerror = _CatalogoHist.MsgError;
                    }
                }                
                else
                {
                    _Transaccion.RollBack();
                    return Msgerror = "Conexión inválida";
                }
                #endregion
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return Msgerror;
            }
            catch (Exception error)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, error.Message, "Hist_Modificar ");
                return error.Message;
            }
        }
        /// <summary>
        /// Elimina un registro del historico de cuentas
        /// </summary>
        /// <param name="pHist"></param>
        /// <returns></returns>
        public string CatalogoHist_Eliminar(string pConexion, int pEmpresa, DateTime pInicioPeriodo, DateTime pFinPeriodo, int pCuenta)
        {
            // The delete key is built from the four parameters rather than from a record, matching
            // the key used by CatalogoHist_Consulta.
            try
            {
                _Transaccion.BeginTransaction();
                string Msgerror = "";
                #region Conexion
                if (ValidarConexion(pConexion))
                {
                    _CatalogoHist = new WELVAVEX.Contabilidad.TCatalogoHist(_Transaccion.Conexion);
                    _CatalogoHist.Cols.Empresa = pEmpresa;
                    _CatalogoHist.Cols.InicioPeriodo = pInicioPeriodo;
                    _CatalogoHist.Cols.FinPeriodo = pFinPeriodo;
                    _CatalogoHist.Cols.Cuenta = pCuenta;
                    // A false result rolls back and returns the table's message; nothing is
                    // committed.
                    if (!_CatalogoHist.Eliminar())
                    {
                        _Transaccion.RollBack();
                        return Msgerror = _CatalogoHist.MsgError;
                    }                   
                }
                else
                {
                    _Transaccion.RollBack();
                    return Msgerror = "Conexión inválida";
                }
                #endregion
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return Msgerror;
            }
            catch (Exception error)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, error.Message, "Hist_Eliminar ");
                return error.Message;
            }
        }
        /// <summary>
        /// Consulta información de cuenta del catalogo de cuentas
        /// </summary>
        /// <param name="pConexion"></param>
        /// <param name="pCatalogo"></param>
        /// <returns></returns>
        public TRegCatalogo Catalogo_Consulta(string pConexion, int pEmpresa, int pCuenta)
        {
            // Looks an account up by company and numeric ID. Unlike the history lookup, a miss
            // copies the table's MsgError into the returned empty record.
            TRegCatalogo Registro = new TRegCatalogo();
            try
            {
                _Catalogo = new WELVAVEX.Contabilidad.TCatalogo(_Transaccion.Conexion);
                #region Conexion
                if (ValidarConexion(pConexion))
                {
                    _Catalogo = new WELVAVEX.Contabilidad.TCatalogo(_Transaccion.Conexion);
                    _Catalogo.Cols.Empresa = pEmpresa;
                    // pCuenta is the numeric ID here, not the account code string; lookups by code
                    // go through Catalogo_ConsultaCuenta.
                    _Catalogo.Cols.ID = pCuenta;
                    if (_Catalogo.ListKey())
                    {
                        Registro = _Catalogo.Cols;
                    }
                    else
                    {
                        Registro.MsgError = _Catalogo.MsgError;
                    }
                }
                else
                {
                    Registro = new TRegCatalogo()
                    {
                        MsgError = "Conexión inválida"
                    };
                }
                #endregion
                _Transaccion.Conexion.Close();
                return Registro;
            }
            catch (Exception error)
            {
                Registro = new TRegCatalogo()
                {
                    MsgError = error.Message
                };
                Metodos.Save_Msg(this, error.Message, "Catalogo_Consulta");
                return Registro;
            }
        }
        /// <summary>
        /// Consulta información de cuenta del catalogo de cuentas por cuenta contable
        /// </summary>
        /// <param name="pConexion"></param>
        /// <param name="pCatalogo"></param>
        /// <returns></returns>
        public TRegCatalogo Catalogo_ConsultaCuenta(string pConexion, int pEmpresa,string pCuenta)
        {
            // Looks an account up by its code string within a company, using ListKeyCuenta instead
            // of ListKey.
            TRegCatalogo Registro = new TRegCatalogo();
            try
            {
                _Catalogo = new WELVAVEX.Contabilidad.TCatalogo(_Transaccion.Conexion);
                #region Conexion
                if (ValidarConexion(pConexion))
                {
                    _Catalogo = new WELVAVEX.Contabilidad.TCatalogo(_Transaccion.Conexion);
                    _Catalogo.Cols.Empresa = pEmpresa;
                    _Catalogo.Cols.Cuenta = pCuenta;
                    if (_Catalogo.ListKeyCuenta())
                    {
                        Registro = _Catalogo.Cols;
                    }
                    else
                    {
                        // On a miss, the empty record carries the table's MsgError, so callers can
                        // detect "not found" through MsgError.
                        Registro.MsgError = _Catalogo.MsgError;
                    }
                }
                else
                {
                    Registro = new TRegCatalogo()
                    {
                        MsgError = "Conexión inválida"
                    };
                }
                #endregion
                _Transaccion.Conexion.Close();
                return Registro;
            }
            catch (Exception error)
            {
                Registro = new TRegCatalogo()
                {
                    MsgError = error.Message
                };
                Metodos.Save_Msg(this, error.Message, "Catalogo_ConsultaCuenta");
                return Registro;
            }
        }
        /// <summary>
        /// Lista información del catalogo de cuentas
        /// </summary>
        /// <param name="pConexion"></param>
        /// <param name="pParam"></param>
        /// <returns></returns>
        public List<TRegCatalogo> Catalogo_Listar(string pConexion, ParamFilter pParam)
        {
            // On success the list is the table's rows; on failure it is a single record with
            // MsgError set. The connection is closed only on the normal path.
            List<TRegCatalogo> CatalogoColsList = new List<TRegCatalogo>();
            try
            {
                #region Conexion
                if (ValidarConexion(pConexion))
                {                    
                    _Catalogo = new WELVAVEX.Contabilidad.TCatalogo(_Transaccion.Conexion);
                    if (_Catalogo.Listar(pParam))
                    {
                        CatalogoColsList = _Catalogo.ColsList;
                    }
                    else CatalogoColsList.Add(new TRegCatalogo { MsgError = _Catalogo.MsgError });
                }
                else
                {
                    CatalogoColsList.Add(new TRegCatalogo { MsgError = "Conexión inválida" });
                }
                #endregion
                _Transaccion.Conexion.Close(); 
                return CatalogoColsList;
            }
            catch (Exception error)
            {
                _Transaccion.RollBack();
                CatalogoColsList.Add(new TRegCatalogo { MsgError = error.Message });
                Metodos.Save_Msg(this, error.Message, "Catalogo_Listar");
                return CatalogoColsList;
            }
        }

        /// <summary>
        /// Lista información del catalogo de cuentas para tabla de saldos
        /// </summary>
        /// <param name="pConexion"></param>
        /// <param name="pParam"></param>
        /// <returns></returns>
        public List<TRegCatalogo> Catalogo_ListarTablaSaldos(string pConexion, ParamFilter pParam)
        {
            // Same pattern as Catalogo_Listar, but rows come from the table's ListarTablaSaldos
            // query.
            List<TRegCatalogo> CatalogoColsList = new List<TRegCatalogo>();
            try
            {
                #region Conexion
                if (ValidarConexion(pConexion))
                {
                    _Catalogo = new WELVAVEX.Contabilidad.TCatalogo(_Transaccion.Conexion);
                    if (_Catalogo.ListarTablaSaldos(pParam))
                    {
                        CatalogoColsList = _Catalogo.ColsList;
                    }
                    else CatalogoColsList.Add(new TRegCatalogo { MsgError = _Catalogo.MsgError });
                }
                else
                {
                    CatalogoColsList.Add(new TRegCatalogo { MsgError = "Conexión inválida" });
                }
                #endregion
                _Transaccion.Conexion.Close();
                return CatalogoColsList;
            }
            catch (Exception error)
            {
                _Transaccion.RollBack();
                CatalogoColsList.Add(new TRegCatalogo { MsgError = error.Message });
                Metodos.Save_Msg(this, error.Message, "Catalogo_ListarTablaSaldos");
                return CatalogoColsList;
            }
        }
        /// <summary>
        /// Consulta información de cuenta del catalogo de cuentas
        /// </summary>
        /// <param name="pConexion"></param>
        /// <param name="pCatalogo"></param>
        /// <returns></returns>
        public TRegCatalogo Catalogo_Consulta(string pConexion, int pID)
        {
            // Overload that sets only the ID. Empresa keeps whatever value a new Cols holds, and a
            // miss returns an empty record with no MsgError.
            TRegCatalogo Registro = new TRegCatalogo();
            try
            {
                _Catalogo = new WELVAVEX.Contabilidad.TCatalogo(_Transaccion.Conexion);
                #region Conexion
                if (ValidarConexion(pConexion))
                {
                    _Catalogo = new WELVAVEX.Contabilidad.TCatalogo(_Transaccion.Conexion);
                    _Catalogo.Cols.ID = pID;
                    if (_Catalogo.ListKey())
                    {
                        Registro = _Catalogo.Cols;
                    }
                }
                else
                {
                    Registro = new TRegCatalogo()
                    {
                        MsgError = "Conexión inválida"
                    };
                }
                #endregion
                _Transaccion.Conexion.Close();
                return Registro;
            }
            catch (Exception error)
            {
                Registro = new TRegCatalogo()
                {
                    MsgError = error.Message
                };
                Metodos.Save_Msg(this, error.Message, "Catalogo_Consulta ");
                return Registro;
            }
        }
        /// <summary>
        /// Guarda un registro de cuentas
        /// </summary>
        /// <param name="pHist"></param>
        /// <returns></returns>
        public List<TRegMsjError> Catalogo_Guardar(string pConexion, TRegCatalogo pCatalogo, string pEmpresas)
        {
            // Creates one account and returns a list of TRegMsjError in which Campo1 is a company
            // name, Campo2 an account code or ID, and Campo3 the message; an empty list means no
            // step reported a problem. A single transaction spans the save, the copies to other
            // companies and the cost-centre and automatic-entry steps.
            List<TRegMsjError> Errores = new List<TRegMsjError>();
            try
            {
                _Transaccion.BeginTransaction();
                string Msgerror = "";
                #region Conexion
                if (ValidarConexion(pConexion))
                {
                    _Empresas = new WELVAVEX.Planillas.TEmpresas(_Transaccion.Conexion);
                    TRegEmpresas RegEmpresa = new TRegEmpresas();
                    // The company record supplies the name used in error entries and the
                    // UtilizaCentroCosto flag checked after saving.
                    RegEmpresa = _Empresas.ListKey(pCatalogo.Empresa);
                    _Catalogo = new WELVAVEX.Contabilidad.TCatalogo(_Transaccion.Conexion);
                    WELVAVEX.Contabilidad.TCatalogo CatalogoPadre = new WELVAVEX.Contabilidad.TCatalogo(_Transaccion.Conexion);
                    //Verificar nivel y estructura
                    pCatalogo.Nivel = 1;
                    // Defaults for a root account: level 1 with an empty ancestor chain. These are
                    // overwritten when a parent is given.
                    pCatalogo.Padres = "";
                    // Only a positive IdPadre makes this a child account; zero or negative saves
                    // it as a root.
                    if (pCatalogo.IdPadre > 0)
                    {
                        CatalogoPadre.Cols.Empresa = pCatalogo.Empresa;
                        CatalogoPadre.Cols.ID = pCatalogo.IdPadre;
                        // If the parent is not found, everything rolls back and the error names
                        // the parent's ID.
                        if (!CatalogoPadre.ListKey())
                        {
                            _Transaccion.RollBack();
                            Errores.Add(new TRegMsjError { Campo1 = RegEmpresa.Nombre, Campo2 = CatalogoPadre.Cols.ID.ToString(), Campo3 = CatalogoPadre.MsgError });
                            return Errores;
                        }
                        //validar nivel
                        pCatalogo.Nivel = CatalogoPadre.Cols.Nivel + 1;
                        // The child's ancestor chain is the parent's chain plus the parent's ID
                        // padded to six digits. A parent with ID 42, level 2 and chain "000007"
                        // gives the child level 3 and chain "000007000042".
                        pCatalogo.Padres = CatalogoPadre.Cols.Padres + CatalogoPadre.Cols.ID.ToString("D6");
                        // The caller passes only the last code segment, and the full code is
                        // prefixed with the parent's. A parent "1-01" and segment "05" give
                        // "1-01-05".
                        pCatalogo.Cuenta = CatalogoPadre.Cols.Cuenta + "-" + pCatalogo.Cuenta;
                    }
                    // New accounts are always saved with Estado 1, whatever the caller sent.
                    pCatalogo.Estado = 1;
                    _Catalogo.Cols = pCatalogo;
                    if (!_Catalogo.Guardar())
                    {
                        _Transaccion.RollBack();
                        Errores.Add(new TRegMsjError { Campo1 = RegEmpresa.Nombre, Campo2 = _Catalogo.Cols.Cuenta, Campo3 = _Catalogo.MsgError });
                        return Errores;
                    }
                    else
                    {
                        // After saving, the row is re-read by company and full code so that
                        // _Catalogo.Cols holds the stored record, including its ID, which the
                        // following steps use.
                        _Catalogo.Cols.Empresa = pCatalogo.Empresa;
                        _Catalogo.Cols.Cuenta = pCatalogo.Cuenta;
                        if (!_Catalogo.ListKeyCuenta())
                        {
                            _Transaccion.RollBack();
                            Errores.Add(new TRegMsjError { Campo1 = RegEmpresa.Nombre, Campo2 = _Catalogo.Cols.Cuenta, Campo3 = _Catalogo.MsgError });
                            return Errores;
                        }
                        //Insertar la cuenta en las otras empresas seleccionadas
                        InsertarEnOtrasEmpresas(_Catalogo.Cols.Empresa, _Catalogo.Cols, pEmpresas, CatalogoPadre.Cols, ref Errores);
                        // For companies that do not use cost centres, the account is associated
                        // automatically. A failure here is recorded but does not stop the save or
                        // the commit.
                        if (!RegEmpresa.UtilizaCentroCosto)
                        {
                            TRegMsjError Error = new TRegMsjError();
                            if (!Catalogo_AsociarCuenta_CentroCostoAut(_Catalogo.Cols.Empresa, _Catalogo.Cols.ID, ref Error))
                            {
                                Error.Campo1 = RegEmpresa.Nombre;
                                Error.Campo2 = pCatalogo.Cuenta;
                                Errores.Add(Error);
                            }
                        }
                        // CatalogoPadre.Cols.ID is only positive when a parent was loaded above.
                        // The parent's cost-centre rows are then updated with EsHijo false, and
                        // the result of ModificarEsHijo is not checked.
                        if (CatalogoPadre.Cols.ID > 0)
                        {
                            _CatalogoXCentroCosto = new WELVAVEX.Contabilidad.TCatalogoXCentroCosto(_Transaccion.Conexion);
                            _CatalogoXCentroCosto.Cols.Empresa = CatalogoPadre.Cols.Empresa;
                            _CatalogoXCentroCosto.Cols.ID = CatalogoPadre.Cols.ID;
                            _CatalogoXCentroCosto.Cols.EsHijo = false;
                            _CatalogoXCentroCosto.ModificarEsHijo();
                        }

                        // The new account's own Padres chain is passed to TieneHijosCuenta. When
                        // it returns false, the automatic entry set-up runs, and its failure is
                        // the only post-save step that rolls back the whole transaction.
                        var ExisteHijo = _Catalogo.TieneHijosCuenta(_Catalogo.Cols.Empresa, _Catalogo.Cols.Padres);
                        if (!ExisteHijo)
                        {
                            TRegMsjError Error = new TRegMsjError();
                            //Inserta generación de asientos automatica
                            if (!Catalogo_GenereAsiento(_Catalogo.Cols.Empresa, _Catalogo.Cols, ref Error))
                            {
                                Error.Campo1 = RegEmpresa.Nombre;
                                Error.Campo2 = pCatalogo.Cuenta;
                                Errores.Add(Error);
                                _Transaccion.RollBack();
                                return Errores;
                            }
                        }
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    // An invalid connection is reported with an empty company name and "00" in
                    // Campo2.
                    Errores.Add(new TRegMsjError { Campo1 = "", Campo2 = "00", Campo3 = "Conexión inválida" });
                    return Errores;
                }
                #endregion
                // The commit happens even when Errores already holds entries from other companies
                // or from the cost-centre step, so a non-empty result does not mean nothing was
                // saved.
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return Errores;
            }
            catch (Exception error)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, error.Message, "Catalogo_Guardar ");
                // Exceptions, including parse errors raised while copying to other companies, roll
                // back everything and are reported with "00" in Campo2.
                Errores.Add(new TRegMsjError { Campo1 = "", Campo2 = "00", Campo3 = error.Message });
                return Errores;
            }
        }
        
        /// <summary>
        /// pEmpresas is a comma-separated list of company IDs; an empty string skips all work. Each
        /// item goes through int.Parse, so a blank or non-numeric item, such as the empty item
        /// after a trailing comma in "3,4,", throws to the caller.
        /// </summary>
        public bool InsertarEnOtrasEmpresas(int pEmpresa, TRegCatalogo pCatalago, String pEmpresas, TRegCatalogo pCatalagoPadre, ref List<TRegMsjError> pErrores) {
            string Msgerror = string.Empty;
            if (pEmpresas.Length > 0)
            {
                string[] Lista = pEmpresas.Split(',');
                // A single TCatalogo is reused for every destination company; its Cols key fields
                // are overwritten at the start of each iteration.
                WELVAVEX.Contabilidad.TCatalogo Catalogo = new WELVAVEX.Contabilidad.TCatalogo(_Transaccion.Conexion);
                _EncabezadoAsiento = new WELVAVEX.Contabilidad.TEncabezadoAsiento(_Transaccion.Conexion);
                ParamFilter Param = new ParamFilter();
                _Empresas = new WELVAVEX.Planillas.TEmpresas(_Transaccion.Conexion);
                TRegEmpresas RegEmpresa = new TRegEmpresas();
                // RegEmpresa is the origin company, so the error entries added here carry the
                // origin's name, not the destination's.
                RegEmpresa = _Empresas.ListKey(pEmpresa);
                // Si la cuenta padre no existe en la empresa destino se inserta la cuenta con su estructura
                foreach (string item in Lista)
                {
                    // Looks up the parent's code in the destination company to decide how the
                    // account is copied there.
                    Catalogo.Cols.Empresa = int.Parse(item);
                    Catalogo.Cols.Cuenta = pCatalagoPadre.Cuenta;
                    if (!Catalogo.ListKeyCuenta())
                    {
                        // With the parent absent in the destination, the recursive insert starts
                        // from the account's own code and level and creates the missing ancestors
                        // first.
                        Catalogo_InsertarCuentaEmpresas(pEmpresa, int.Parse(item), pCatalago.Cuenta, pCatalago.Nivel, ref pErrores);
                    }
                    else
                    {
                        Param.Empresa = int.Parse(item);
                        // The filter targets the destination parent's ID, which can differ from
                        // the origin's because IDs belong to each company's own rows.
                        Param.CtaContable = Catalogo.Cols.ID;
                        //verificar que la cuenta padre no este referenciada en un asiento
                        if (_EncabezadoAsiento.Listar_Cuenta(Param))
                        {
                            // The message quotes the destination parent's Padres chain, and this
                            // company is skipped without inserting anything.
                            pErrores.Add(new TRegMsjError { Campo1 = RegEmpresa.Nombre, Campo2 = Catalogo.Cols.Cuenta, Campo3 = "La cuenta " + Catalogo.Cols.Padres + " está siendo referenciada en un asiento, por lo tanto no puede tener subcuentas" });
                        }
                        else
                        {
                            Catalogo_InsertarCuentaEmpresas(pEmpresa, int.Parse(item), pCatalago.Cuenta, pCatalago.Nivel, ref pErrores);
                        }
                    }                    
                }
            }
            // Always returns true; problems reach the caller only through pErrores.
            return true;
        }
        /// <summary>
        /// Recursively ensures that pCuenta and its ancestors exist in pEmpDestino, copying them
        /// from pEmpOrigen. pNivel counts down one level per call, and zero stops the recursion.
        /// Ancestors are inserted before the account itself, so each copy can take its chain and
        /// level from a parent that already exists in the destination.
        /// </summary>
        public bool Catalogo_InsertarCuentaEmpresas(int pEmpOrigen, int pEmpDestino, string pCuenta, int pNivel, ref List<TRegMsjError> pErrores)
        {
            string Msgerror = string.Empty;
            if (pNivel != 0)
            {
                WELVAVEX.Contabilidad.TCatalogo Catalogo = new WELVAVEX.Contabilidad.TCatalogo(_Transaccion.Conexion);
                WELVAVEX.Contabilidad.TCatalogo CatalogoOrigen = new WELVAVEX.Contabilidad.TCatalogo(_Transaccion.Conexion);
                WELVAVEX.Contabilidad.TCatalogo CatalogoPadreOrigen = new WELVAVEX.Contabilidad.TCatalogo(_Transaccion.Conexion);
                Catalogo.Cols.Empresa = pEmpDestino;
                Catalogo.Cols.Cuenta = pCuenta;
                string CuentaPadre = string.Empty;
                _Empresas = new WELVAVEX.Planillas.TEmpresas(_Transaccion.Conexion);
                TRegEmpresas RegEmpresa = new TRegEmpresas();
                RegEmpresa = _Empresas.ListKey(pEmpDestino);
                // Only acts when the destination lacks the code. An account that already exists is
                // left unchanged, and the method returns true.
                if (!Catalogo.ListKeyCuenta())
                {
                    // At level 1 the account is treated as its own parent, so the recursive call
                    // with level 0 returns at once and the parent lookup below searches the
                    // destination for this same code. Deeper levels get their parent code from
                    // TUtilidades.ObtenerCuentaPadre.
                    CuentaPadre = pNivel == 1 ? pCuenta : TUtilidades.ObtenerCuentaPadre(pCuenta);
                    // The recursive result is ignored; failures at higher levels show up only as
                    // entries in pErrores.
                    Catalogo_InsertarCuentaEmpresas(pEmpOrigen, pEmpDestino, CuentaPadre, pNivel - 1, ref pErrores);
                    //Obtener el registro de la cuenta actual de la empresa origen
                    CatalogoOrigen.Cols.Empresa = pEmpOrigen;
                    CatalogoOrigen.Cols.Cuenta = pCuenta;
                    // If the account is not found in the origin, nothing is added and the method
                    // returns true.
                    if (CatalogoOrigen.ListKeyCuenta())
                    {
                        // CatalogoPadreOrigen is loaded from the destination company, so it is the
                        // parent that already exists there.
                        CatalogoPadreOrigen.Cols.Empresa = pEmpDestino;
                        CatalogoPadreOrigen.Cols.Cuenta = CuentaPadre;
                        if (CatalogoPadreOrigen.ListKeyCuenta())
                        {
                            // Builds the chain the copied account will inherit: the destination
                            // parent's chain plus its ID padded to six digits.
                            CatalogoPadreOrigen.Cols.Padres = CatalogoPadreOrigen.Cols.Padres + CatalogoPadreOrigen.Cols.ID.ToString("D6");
                            WELVAVEX.Contabilidad.TSubTiposCuentas TipoCuentaOrigen = new WELVAVEX.Contabilidad.TSubTiposCuentas(_Transaccion.Conexion);
                            TRegSubTiposCuentas RegTipoCuentaOrigen = new TRegSubTiposCuentas();
                            WELVAVEX.Contabilidad.TSubTiposCuentas TipoCuenta = new WELVAVEX.Contabilidad.TSubTiposCuentas(_Transaccion.Conexion);
                            TRegSubTiposCuentas RegTipoCuenta = new TRegSubTiposCuentas();
                            // TipoCuentaOrigen holds the destination parent's sub-type and
                            // TipoCuenta holds the origin account's sub-type; their Tipo fields
                            // are compared below.
                            TipoCuentaOrigen.Cols.Empresa = pEmpDestino;
                            TipoCuentaOrigen.Cols.ID = CatalogoPadreOrigen.Cols.Tipo;
                            TipoCuenta.Cols.Empresa = pEmpOrigen;
                            TipoCuenta.Cols.ID = CatalogoOrigen.Cols.Tipo;
                            // If either ListKey misses, that record stays empty, and the
                            // comparison uses its default Tipo.
                            if (TipoCuentaOrigen.ListKey())
                            {
                                RegTipoCuentaOrigen = TipoCuentaOrigen.Cols;
                            }
                            if (TipoCuenta.ListKey())
                            {
                                RegTipoCuenta = TipoCuenta.Cols;
                            }
                            //Verificar que sean el mismo tipo para ponerle el mismo tipo
                            if (RegTipoCuentaOrigen.Tipo == RegTipoCuenta.Tipo)
                            {
                                // The origin record is rewritten for the destination: the parent's
                                // chain, the parent's level plus one, and the parent's sub-type
                                // ID, which belongs to the destination company's numbering.
                                // Catalogo_NuevaCuenta's result is not checked.
                                CatalogoOrigen.Cols.Padres = CatalogoPadreOrigen.Cols.Padres;
                                CatalogoOrigen.Cols.Nivel = CatalogoPadreOrigen.Cols.Nivel + 1;
                                CatalogoOrigen.Cols.Tipo = CatalogoPadreOrigen.Cols.Tipo;
                                Catalogo_NuevaCuenta(pEmpDestino, CatalogoOrigen.Cols, ref pErrores);
                            }
                            else {
                                // A category mismatch stops this branch with false; ancestors
                                // already inserted by the recursion stay in place.
                                pErrores.Add(new TRegMsjError { Campo1 = RegEmpresa.Nombre, Campo2 = Catalogo.Cols.Cuenta, Campo3 = "No corresponden los tipos de cuentas con la empresa origen" });
                                return false;
                            }
                        }
                        else
                        {
                            // Reached when the parent code is still missing in the destination,
                            // including the level-1 case in which the account is its own parent.
                            pErrores.Add(new TRegMsjError { Campo1 = RegEmpresa.Nombre, Campo2 = CatalogoOrigen.Cols.Cuenta, Campo3 = "No se puede ingresar una cuenta mayor porque no se puede determinar tipo de la cuenta superior" });
                            CatalogoPadreOrigen.Cols.Padres = "";
                            return false;
                        }
                    }                
                }
            }
            // True is also returned when nothing was inserted, so it does not mean a row was
            // added.
            return true;
            
        }
    }
}

/*
 * Provides business operations for areas, accounting entry headers and their detail lines, and two
 * audit tables, plus two read-only queries on a supervisor's self-service requests and locations.
 * Every method checks the connection string with ValidarConexion and then builds a fresh
 * data-access object on the shared _Transaccion.Conexion. Most methods fill that object's Cols
 * record with key fields or the caller's record and call one operation whose boolean result
 * decides the outcome. Write methods wrap that call in BeginTransaction plus Commit or RollBack
 * and return a string that is usually empty on success and otherwise holds message text. Read
 * methods open no transaction and report failures through MsgError inside the returned record or
 * list instead of throwing.
 */
using WELVAVEX.AccesoTablas;
using WELVAVEX.Contabilidad;
using WELVAVEX.Generales;
using WELVAVEX.Mensajes;
using WELVAVEX.Operacion;
using Welvavex.Parametros;
using WELVAVEX.Planillas;
using WELVAVEX.RH;
using WELVAVEX.Seguridad;
using System;
using System.Collections.Generic;

namespace WELVAVEX.ControlBusiness
{
    public partial class TPlanilla : TControlBusiness
    {
        #region 3_Metodos
        #region Areas
        /// <summary>
        /// Inserts the caller's area record inside one transaction. On success it returns the Id
        /// held in _Areas.Cols after Guardar, as text: Id 7 comes back as "7". Unlike the other
        /// save methods, a successful call therefore yields a non-empty string. A failure also
        /// returns text: the data layer's MsgError, "Conexión inválida", or an exception message. A
        /// caller has to tell an Id from an error message by its content.
        /// </summary>
        public string Areas_Guardar(string pConexion, TRegAreas pAreas)
        {
            try
            {
                // The transaction is begun before the connection check, so every exit path below,
                // including the invalid-connection branch, ends it with RollBack or Commit.
                _Transaccion.BeginTransaction();
                string vRes = "";
                if (ValidarConexion(pConexion))
                {
                    // Each call builds a new TAreas on the transaction's connection and replaces
                    // whatever the _Areas field held from an earlier call. The caller's record
                    // becomes its Cols, so Guardar takes the values to insert from that record.
                    _Areas = new TAreas(_Transaccion.Conexion);
                    _Areas.Cols = pAreas;

                    // When Guardar reports false, the transaction is rolled back and the data
                    // layer's MsgError becomes the result, so nothing from this call is committed.
                    if (!_Areas.Guardar())
                    {
                        _Transaccion.RollBack();
                        return vRes = _Areas.MsgError;
                    }

                    vRes = _Areas.Cols.Id.ToString();
                }
                else
                {
                    _Transaccion.RollBack();
                    return vRes = "Conexión inválida";
                }
                // Commit and Close run only on the success path; each early return above ends the
                // transaction with RollBack instead.
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return vRes;
            }
            catch (Exception ex)
            {
                // Every exception thrown inside the try, from the data layer or the transaction
                // calls, is rolled back and logged under the label "Areas_Guardar ". Its raw
                // message is then returned, so the caller always gets a string rather than an
                // exception.
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "Areas_Guardar ");
                return ex.Message;
            }
        }
        
        /// <summary>
        /// Updates an existing area from the caller's record inside one transaction. It returns an
        /// empty string on success. On failure it returns the data layer's MsgError, "Conexión
        /// inválida", or an exception message. Unlike Areas_Guardar, it never returns an Id.
        /// </summary>
        public string Areas_Modificar(string pConexion, TRegAreas pAreas)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string vRes = "";
                if (ValidarConexion(pConexion))
                {
                    _Areas = new TAreas(_Transaccion.Conexion);
                    _Areas.Cols = pAreas;

                    // A false result from Modificar rolls back and hands back MsgError; vRes stays
                    // empty only when the update succeeded.
                    if (!_Areas.Modificar())
                    {
                        _Transaccion.RollBack();
                        return vRes = _Areas.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return vRes = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return vRes;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "Areas_Modificar ");
                return ex.Message;
            }
        }

        /// <summary>
        /// Removes an area in two steps that share one transaction. The first step deletes the
        /// area's TAreaEmpresa link rows, and the second deletes the area itself through TAreas.
        /// Both steps run before the single Commit, so a failure in the second step also rolls back
        /// the first, and the links are not left deleted while the area remains. Returns an empty
        /// string on success.
        /// </summary>
        public string Areas_Eliminar(string pConexion, int pId)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string vRes = "";
                if (ValidarConexion(pConexion))
                {
                    // The link record is keyed by the area id, with Empresa set to -1. Which rows
                    // TAreaEmpresa.Eliminar matches with that pair is decided in the data layer.
                    _AreaEmpresa = new TAreaEmpresa(_Transaccion.Conexion);
                    _AreaEmpresa.Cols.Area = pId;
                    _AreaEmpresa.Cols.Empresa = -1;

                    // This failure is turned into an exception rather than an early return, so it
                    // lands in the catch block below. That block rolls back, logs the fixed text
                    // under "Areas_Eliminar " and returns it as the result; the TAreaEmpresa
                    // MsgError is not passed on.
                    if (!_AreaEmpresa.Eliminar())
                    {
                        throw new Exception("Imposible borrar los datos. Existen referencias");
                    }

                    // Only Id is set on this fresh TAreas, so the delete is keyed by pId alone.
                    _Areas = new TAreas(_Transaccion.Conexion);
                    _Areas.Cols.Id = pId;

                    if (!_Areas.Eliminar())
                    {
                        _Transaccion.RollBack();
                        return vRes = _Areas.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return vRes = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return vRes;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "Areas_Eliminar ");
                return ex.Message;
            }
        }
        #endregion    

        #region Asiento
        /// <summary>
        /// Reads one entry header by its full key: company, planilla type, nomina number, month and
        /// year. On a hit it returns the record that ListKey loaded into _Asiento.Cols. When
        /// ListKey finds nothing, it returns the blank TRegAsiento created at the start with no
        /// MsgError, so a caller must tell "not found" apart from a real record by its field
        /// values. An invalid connection or an exception yields a blank record whose MsgError holds
        /// the reason.
        /// </summary>
        public TRegAsiento Asiento_Consulta(string pConexion, int pEmpresa, int pTipoPlanilla, int pNumNomina, int pMes, int pAno)
        {
            TRegAsiento vTabla = new TRegAsiento();
            try
            {
                _Asiento = new TAsiento(_Transaccion.Conexion);

                if (ValidarConexion(pConexion))
                {
                    _Asiento = new TAsiento(_Transaccion.Conexion);
                    _Asiento.Cols.Empresa = pEmpresa;
                    _Asiento.Cols.TipoPlanilla = pTipoPlanilla;
                    _Asiento.Cols.NumNomina = pNumNomina;
                    _Asiento.Cols.Mes = pMes;
                    _Asiento.Cols.Ano = pAno;

                    // ListKey searches by the five fields set above and, when it returns true,
                    // leaves the loaded row in Cols for the next line to pick up.
                    if (_Asiento.ListKey())
                    {
                        vTabla = _Asiento.Cols;
                    }
                }
                else
                {
                    TRegAsiento vErr = new TRegAsiento();
                    vErr.MsgError = "Conexión inválida";
                    vTabla = vErr;
                }

                // Reads open no transaction, so only the connection is closed here.
                _Transaccion.Conexion.Close();
                return vTabla;
            }
            catch (Exception ex)
            {
                // The exception is logged under "Asiento_Consulta " and its message travels back
                // in MsgError of a new blank record rather than being rethrown.
                TRegAsiento vErr = new TRegAsiento();
                vErr.MsgError = ex.Message;
                vTabla = vErr;
                Metodos.Save_Msg(this, ex.Message, "Asiento_Consulta ");
                return vTabla;
            }
        }

        /// <summary>
        /// Returns the headers that match the caller's ParamFilter, exactly as _Asiento.ColsList
        /// holds them after Listar. Errors are returned, not thrown. An invalid connection, a false
        /// result from Listar, or an exception each add a record whose MsgError carries the reason.
        /// Callers should therefore check the records' MsgError before treating the list as data.
        /// </summary>
        public List<TRegAsiento> Asiento_Listar(string pConexion, ParamFilter pParam)
        {
            List<TRegAsiento> vLista = new List<TRegAsiento>();
            try
            {
                if (ValidarConexion(pConexion))
                {
                    _Asiento = new TAsiento(_Transaccion.Conexion);
                    if (_Asiento.Listar(pParam))
                    {
                        // vLista is replaced by the data object's own ColsList rather than filled
                        // item by item.
                        vLista = _Asiento.ColsList;
                    }
                    else
                    {
                        TRegAsiento vErr = new TRegAsiento();
                        vErr.MsgError = _Asiento.MsgError;
                        vLista.Add(vErr);
                    }
                }
                else
                {
                    TRegAsiento vErr = new TRegAsiento();
                    vErr.MsgError = "Conexión inválida";
                    vLista.Add(vErr);
                }
                _Transaccion.Conexion.Close();
                return vLista;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                // If the exception arises after ColsList was taken, for example from Close, this
                // error record is appended to the rows already fetched instead of standing alone.
                TRegAsiento vErr = new TRegAsiento();
                vErr.MsgError = ex.Message;
                vLista.Add(vErr);
                Metodos.Save_Msg(this, ex.Message, "Asiento_Listar ");
                return vLista;
            }
        }

        /// <summary>
        /// Inserts an entry header from the caller's record inside one transaction. It returns an
        /// empty string on success and, on failure, MsgError, "Conexión inválida" or the exception
        /// message.
        /// </summary>
        public string Asiento_Guardar(string pConexion, TRegAsiento pAsiento)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string vRes = "";
                if (ValidarConexion(pConexion))
                {
                    _Asiento = new TAsiento(_Transaccion.Conexion);
                    _Asiento.Cols = pAsiento;

                    // A false result from Guardar rolls back and returns the data layer's
                    // MsgError, so no partial header is committed.
                    if (!_Asiento.Guardar())
                    {
                        _Transaccion.RollBack();
                        return vRes = _Asiento.MsgError;
                    }
                    vRes = "";
                }
                else
                {
                    _Transaccion.RollBack();
                    return vRes = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return vRes;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "Asiento_Guardar ");
                return ex.Message;
            }
        }

        /// <summary>
        /// Updates an entry header from the caller's full record inside one transaction. It follows
        /// the same result convention as Asiento_Guardar: an empty string means success.
        /// </summary>
        public string Asiento_Modificar(string pConexion, TRegAsiento pAsiento)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string vRes = "";
                if (ValidarConexion(pConexion))
                {
                    _Asiento = new TAsiento(_Transaccion.Conexion);
                    _Asiento.Cols = pAsiento;

                    if (!_Asiento.Modificar())
                    {
                        _Transaccion.RollBack();
                        return vRes = _Asiento.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return vRes = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return vRes;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "Asiento_Modificar ");
                return ex.Message;
            }
        }

        /// <summary>
        /// Passes the caller's whole record to TAsiento.ModificarEstado instead of Modificar; which
        /// columns that call writes is decided in the data layer. The transaction and result
        /// handling match Asiento_Modificar.
        /// </summary>
        public string Asiento_ModificarEstado(string pConexion, TRegAsiento pAsiento)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string vRes = "";
                if (ValidarConexion(pConexion))
                {
                    _Asiento = new TAsiento(_Transaccion.Conexion);
                    _Asiento.Cols = pAsiento;

                    if (!_Asiento.ModificarEstado())
                    {
                        _Transaccion.RollBack();
                        return vRes = _Asiento.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return vRes = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return vRes;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                // Log entries from this method carry the label "Asiento_Modificar ", the same
                // label Asiento_Modificar uses, so the log label alone does not show which of the
                // two failed.
                Metodos.Save_Msg(this, ex.Message, "Asiento_Modificar ");
                return ex.Message;
            }
        }

        /// <summary>
        /// Deletes the entry header identified by the five key fields inside one transaction. This
        /// method makes no TAsientoDeta call, so any handling of that entry's detail lines happens
        /// elsewhere or in the data layer.
        /// </summary>
        public string Asiento_Eliminar(string pConexion, int pEmpresa, int pTipoPlanilla, int pNumNomina, int pMes, int pAno)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string vRes = "";
                if (ValidarConexion(pConexion))
                {
                    _Asiento = new TAsiento(_Transaccion.Conexion);
                    _Asiento.Cols.Empresa = pEmpresa;
                    _Asiento.Cols.TipoPlanilla = pTipoPlanilla;
                    _Asiento.Cols.NumNomina = pNumNomina;
                    _Asiento.Cols.Mes = pMes;
                    _Asiento.Cols.Ano = pAno;

                    // A false result from Eliminar rolls back and returns MsgError. An empty
                    // string is returned only after a successful delete and Commit.
                    if (!_Asiento.Eliminar())
                    {
                        _Transaccion.RollBack();
                        return vRes = _Asiento.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return vRes = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return vRes;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "Asiento_Eliminar ");
                return ex.Message;
            }
        }

        #endregion

        #region AsientoDeta
        /// <summary>
        /// Reads one detail line by the five header key fields plus Linea. A hit returns the loaded
        /// Cols. A miss returns a blank record with no MsgError, and a connection or exception
        /// error returns a blank record carrying MsgError, just as in Asiento_Consulta.
        /// </summary>
        public TRegAsientoDeta AsientoDeta_Consulta(string pConexion, int pEmpresa, int pTipoPlanilla, int pNumNomina, int pMes, int pAno, int pLinea)
        {
            TRegAsientoDeta vTabla = new TRegAsientoDeta();
            try
            {
                _AsientoDeta = new TAsientoDeta(_Transaccion.Conexion);

                if (ValidarConexion(pConexion))
                {
                    _AsientoDeta = new TAsientoDeta(_Transaccion.Conexion);
                    _AsientoDeta.Cols.Empresa = pEmpresa;
                    _AsientoDeta.Cols.TipoPlanilla = pTipoPlanilla;
                    _AsientoDeta.Cols.NumNomina = pNumNomina;
                    _AsientoDeta.Cols.Linea = pLinea;
                    _AsientoDeta.Cols.Mes = pMes;
                    _AsientoDeta.Cols.Ano = pAno;

                    // ListKey uses all six fields set above; the line number selects the row
                    // inside the entry named by the other five.
                    if (_AsientoDeta.ListKey())
                    {
                        vTabla = _AsientoDeta.Cols;
                    }
                }
                else
                {
                    TRegAsientoDeta vErr = new TRegAsientoDeta();
                    vErr.MsgError = "Conexión inválida";
                    vTabla = vErr;
                }

                _Transaccion.Conexion.Close();
                return vTabla;
            }
            catch (Exception ex)
            {
                TRegAsientoDeta vErr = new TRegAsientoDeta();
                vErr.MsgError = ex.Message;
                vTabla = vErr;
                Metodos.Save_Msg(this, ex.Message, "AsientoDeta_Consulta ");
                return vTabla;
            }
        }

        /// <summary>
        /// Lists detail lines matching the caller's ParamFilter. Success returns the data object's
        /// ColsList. Every error becomes a record in the list with MsgError set, which is appended
        /// after any rows already taken if the exception comes late.
        /// </summary>
        public List<TRegAsientoDeta> AsientoDeta_Listar(string pConexion, ParamFilter pParam)
        {
            List<TRegAsientoDeta> vLista = new List<TRegAsientoDeta>();
            try
            {
                if (ValidarConexion(pConexion))
                {
                    _AsientoDeta = new TAsientoDeta(_Transaccion.Conexion);
                    if (_AsientoDeta.Listar(pParam))
                    {
                        vLista = _AsientoDeta.ColsList;
                    }
                    else
                    {
                        TRegAsientoDeta vErr = new TRegAsientoDeta();
                        vErr.MsgError = _AsientoDeta.MsgError;
                        vLista.Add(vErr);
                    }
                }
                else
                {
                    TRegAsientoDeta vErr = new TRegAsientoDeta();
                    vErr.MsgError = "Conexión inválida";
                    vLista.Add(vErr);
                }
                _Transaccion.Conexion.Close();
                return vLista;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                TRegAsientoDeta vErr = new TRegAsientoDeta();
                vErr.MsgError = ex.Message;
                vLista.Add(vErr);
                Metodos.Save_Msg(this, ex.Message, "AsientoDeta_Listar ");
                return vLista;
            }
        }

        /// <summary>
        /// Lists the detail lines of one entry through TAsientoDeta.ListarCat, selecting by the
        /// five header fields only. The error convention matches AsientoDeta_Listar: failures
        /// arrive as a record with MsgError inside the returned list.
        /// </summary>
        public List<TRegAsientoDeta> AsientoDeta_ListarCat(string pConexion, int pEmpresa, int pTipoPlanilla, int pNumNomina, int pMes, int pAno)
        {
            List<TRegAsientoDeta> vLista = new List<TRegAsientoDeta>();
            try
            {
                if (ValidarConexion(pConexion))
                {
                    _AsientoDeta = new TAsientoDeta(_Transaccion.Conexion);
                    // Only the header key is set here; Linea keeps whatever value a new
                    // TAsientoDeta gives it, so the selection is per entry, not per line.
                    _AsientoDeta.Cols.Empresa = pEmpresa;
                    _AsientoDeta.Cols.TipoPlanilla = pTipoPlanilla;
                    _AsientoDeta.Cols.NumNomina = pNumNomina;
                    _AsientoDeta.Cols.Mes = pMes;
                    _AsientoDeta.Cols.Ano = pAno;

                    if (_AsientoDeta.ListarCat())
                    {
                        vLista = _AsientoDeta.ColsList;
                    }
                    else
                    {
                        TRegAsientoDeta vErr = new TRegAsientoDeta();
                        vErr.MsgError = _AsientoDeta.MsgError;
                        vLista.Add(vErr);
                    }
                }
                else
                {
                    TRegAsientoDeta vErr = new TRegAsientoDeta();
                    vErr.MsgError = "Conexión inválida";
                    vLista.Add(vErr);
                }
                _Transaccion.Conexion.Close();
                return vLista;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                TRegAsientoDeta vErr = new TRegAsientoDeta();
                vErr.MsgError = ex.Message;
                vLista.Add(vErr);
                Metodos.Save_Msg(this, ex.Message, "AsientoDeta_ListarCat");
                return vLista;
            }
        }

        /// <summary>
        /// Same shape as AsientoDeta_ListarCat, but it calls ListarCtasFaltantes on the data
        /// object. Which rows qualify is decided there from the five header fields set below.
        /// </summary>
        public List<TRegAsientoDeta> AsientoDeta_ListarCtasFaltantes(string pConexion, int pEmpresa, int pTipoPlanilla, int pNumNomina, int pMes, int pAno)
        {
            List<TRegAsientoDeta> vLista = new List<TRegAsientoDeta>();
            try
            {
                if (ValidarConexion(pConexion))
                {
                    _AsientoDeta = new TAsientoDeta(_Transaccion.Conexion);
                    _AsientoDeta.Cols.Empresa = pEmpresa;
                    _AsientoDeta.Cols.TipoPlanilla = pTipoPlanilla;
                    _AsientoDeta.Cols.NumNomina = pNumNomina;
                    _AsientoDeta.Cols.Mes = pMes;
                    _AsientoDeta.Cols.Ano = pAno;

                    if (_AsientoDeta.ListarCtasFaltantes())
                    {
                        vLista = _AsientoDeta.ColsList;
                    }
                    else
                    {
                        TRegAsientoDeta vErr = new TRegAsientoDeta();
                        vErr.MsgError = _AsientoDeta.MsgError;
                        vLista.Add(vErr);
                    }
                }
                else
                {
                    TRegAsientoDeta vErr = new TRegAsientoDeta();
                    vErr.MsgError = "Conexión inválida";
                    vLista.Add(vErr);
                }
                _Transaccion.Conexion.Close();
                return vLista;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                TRegAsientoDeta vErr = new TRegAsientoDeta();
                vErr.MsgError = ex.Message;
                vLista.Add(vErr);
                // The log label here is "AsientoDeta_ListarCat", so failures from this method and
                // from AsientoDeta_ListarCat share one label in the log.
                Metodos.Save_Msg(this, ex.Message, "AsientoDeta_ListarCat");
                return vLista;
            }
        }

        /// <summary>
        /// Same shape as AsientoDeta_ListarCat, but it calls ListarCredDeb for the entry named by
        /// the five header fields. What that call returns for each line is decided in the data
        /// layer; this method passes ColsList through unchanged.
        /// </summary>
        public List<TRegAsientoDeta> AsientoDeta_ListarCredDeb(string pConexion, int pEmpresa, int pTipoPlanilla, int pNumNomina, int pMes, int pAno)
        {
            List<TRegAsientoDeta> vLista = new List<TRegAsientoDeta>();
            try
            {
                if (ValidarConexion(pConexion))
                {
                    _AsientoDeta = new TAsientoDeta(_Transaccion.Conexion);
                    _AsientoDeta.Cols.Empresa = pEmpresa;
                    _AsientoDeta.Cols.TipoPlanilla = pTipoPlanilla;
                    _AsientoDeta.Cols.NumNomina = pNumNomina;
                    _AsientoDeta.Cols.Mes = pMes;
                    _AsientoDeta.Cols.Ano = pAno;

                    if (_AsientoDeta.ListarCredDeb())
                    {
                        vLista = _AsientoDeta.ColsList;
                    }
                    else
                    {
                        TRegAsientoDeta vErr = new TRegAsientoDeta();
                        vErr.MsgError = _AsientoDeta.MsgError;
                        vLista.Add(vErr);
                    }
                }
                else
                {
                    TRegAsientoDeta vErr = new TRegAsientoDeta();
                    vErr.MsgError = "Conexión inválida";
                    vLista.Add(vErr);
                }
                _Transaccion.Conexion.Close();
                return vLista;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                TRegAsientoDeta vErr = new TRegAsientoDeta();
                vErr.MsgError = ex.Message;
                vLista.Add(vErr);
                Metodos.Save_Msg(this, ex.Message, "AsientoDeta_ListarCredDeb");
                return vLista;
            }
        }
        
        /// <summary>
        /// Inserts one detail line from the caller's record inside one transaction. It returns an
        /// empty string on success and, on failure, the data layer's MsgError, "Conexión inválida"
        /// or the exception message.
        /// </summary>
        public string AsientoDeta_Guardar(string pConexion, TRegAsientoDeta pAsientoDeta)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string vRes = "";
                if (ValidarConexion(pConexion))
                {
                    _AsientoDeta = new TAsientoDeta(_Transaccion.Conexion);
                    _AsientoDeta.Cols = pAsientoDeta;

                    if (!_AsientoDeta.Guardar())
                    {
                        _Transaccion.RollBack();
                        return vRes = _AsientoDeta.MsgError;
                    }
                    vRes = "";
                }
                else
                {
                    _Transaccion.RollBack();
                    return vRes = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return vRes;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "AsientoDeta_Guardar ");
                return ex.Message;
            }
        }

        /// <summary>
        /// Updates one detail line from the caller's full record inside one transaction, with the
        /// same empty-on-success result convention as AsientoDeta_Guardar.
        /// </summary>
        public string AsientoDeta_Modificar(string pConexion, TRegAsientoDeta pAsientoDeta)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string vRes = "";
                if (ValidarConexion(pConexion))
                {
                    _AsientoDeta = new TAsientoDeta(_Transaccion.Conexion);
                    _AsientoDeta.Cols = pAsientoDeta;

                    if (!_AsientoDeta.Modificar())
                    {
                        _Transaccion.RollBack();
                        return vRes = _AsientoDeta.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return vRes = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return vRes;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "AsientoDeta_Modificar ");
                return ex.Message;
            }
        }

        /// <summary>
        /// Deletes a single detail line keyed by the five header fields plus Linea inside one
        /// transaction. Other lines of the same entry and the header itself are not touched by this
        /// method.
        /// </summary>
        public string AsientoDeta_Eliminar(string pConexion, int pEmpresa, int pTipoPlanilla, int pNumNomina, int pMes, int pAno, int pLinea)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string vRes = "";
                if (ValidarConexion(pConexion))
                {
                    _AsientoDeta = new TAsientoDeta(_Transaccion.Conexion);
                    _AsientoDeta.Cols.Empresa = pEmpresa;
                    _AsientoDeta.Cols.TipoPlanilla = pTipoPlanilla;
                    _AsientoDeta.Cols.NumNomina = pNumNomina;
                    _AsientoDeta.Cols.Linea = pLinea;
                    _AsientoDeta.Cols.Mes = pMes;
                    _AsientoDeta.Cols.Ano = pAno;

                    if (!_AsientoDeta.Eliminar())
                    {
                        _Transaccion.RollBack();
                        return vRes = _AsientoDeta.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return vRes = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return vRes;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "AsientoDeta_Eliminar ");
                return ex.Message;
            }
        }
        #endregion

        #region Audit
        /// <summary>
        /// Sets no key field before ListKey, so the lookup runs on the values a new TAudit's Cols
        /// starts with. A hit returns the loaded Cols. A miss returns a blank record with no
        /// MsgError. A bad connection or an exception returns a blank record with MsgError set.
        /// </summary>
        public TRegAudit Audit_Consulta(string pConexion)
        {
            TRegAudit vTabla = new TRegAudit();
            try
            {
                _Audit = new TAudit(_Transaccion.Conexion);

                if (ValidarConexion(pConexion))
                {
                    _Audit = new TAudit(_Transaccion.Conexion);

                    if (_Audit.ListKey())
                    {
                        vTabla = _Audit.Cols;
                    }
                }
                else
                {
                    TRegAudit vErr = new TRegAudit();
                    vErr.MsgError = "Conexión inválida";
                    vTabla = vErr;
                }

                _Transaccion.Conexion.Close();
                return vTabla;
            }
            catch (Exception ex)
            {
                TRegAudit vErr = new TRegAudit();
                vErr.MsgError = ex.Message;
                vTabla = vErr;
                Metodos.Save_Msg(this, ex.Message, "Audit_Consulta ");
                return vTabla;
            }
        }

        /// <summary>
        /// Lists audit rows matching the caller's ParamFilter. Success returns ColsList as is, and
        /// each error becomes a record with MsgError in the returned list.
        /// </summary>
        public List<TRegAudit> Audit_Listar(string pConexion, ParamFilter pParam)
        {
            List<TRegAudit> vLista = new List<TRegAudit>();
            try
            {
                if (ValidarConexion(pConexion))
                {
                    _Audit = new TAudit(_Transaccion.Conexion);
                    if (_Audit.Listar(pParam))
                    {
                        vLista = _Audit.ColsList;
                    }
                    else
                    {
                        TRegAudit vErr = new TRegAudit();
                        vErr.MsgError = _Audit.MsgError;
                        vLista.Add(vErr);
                    }
                }
                else
                {
                    TRegAudit vErr = new TRegAudit();
                    vErr.MsgError = "Conexión inválida";
                    vLista.Add(vErr);
                }
                _Transaccion.Conexion.Close();
                return vLista;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                TRegAudit vErr = new TRegAudit();
                vErr.MsgError = ex.Message;
                vLista.Add(vErr);
                Metodos.Save_Msg(this, ex.Message, "Audit_Listar ");
                return vLista;
            }
        }
        
        /// <summary>
        /// Inserts an audit row from the caller's record inside one transaction, returning an empty
        /// string on success or message text on failure. This is the only write operation offered
        /// here for TAudit.
        /// </summary>
        public string Audit_Guardar(string pConexion, TRegAudit pAudit)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string vRes = "";
                if (ValidarConexion(pConexion))
                {
                    _Audit = new TAudit(_Transaccion.Conexion);
                    _Audit.Cols = pAudit;

                    if (!_Audit.Guardar())
                    {
                        _Transaccion.RollBack();
                        return vRes = _Audit.MsgError;
                    }
                    vRes = "";
                }
                else
                {
                    _Transaccion.RollBack();
                    return vRes = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return vRes;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "Audit_Guardar ");
                return ex.Message;
            }
        }
        
        #endregion

        #region Auditoria
        /// <summary>
        /// Reads one auditoria row keyed by company, movement text and date. pFecha is placed in
        /// Cols exactly as given, time of day included, and how ListKey compares it is decided in
        /// the data layer. A miss returns a blank record with no MsgError.
        /// </summary>
        public TRegAuditoria Auditoria_Consulta(string pConexion, int pEmpresa, string pMovimiento, DateTime pFecha)
        {
            TRegAuditoria vTabla = new TRegAuditoria();
            try
            {
                _Auditoria = new TAuditoria(_Transaccion.Conexion);

                if (ValidarConexion(pConexion))
                {
                    _Auditoria = new TAuditoria(_Transaccion.Conexion);
                    _Auditoria.Cols.Empresa = pEmpresa;
                    _Auditoria.Cols.Movimiento = pMovimiento;
                    _Auditoria.Cols.Fecha = pFecha;

                    if (_Auditoria.ListKey())
                    {
                        vTabla = _Auditoria.Cols;
                    }
                }
                else
                {
                    TRegAuditoria vErr = new TRegAuditoria();
                    vErr.MsgError = "Conexión inválida";
                    vTabla = vErr;
                }

                _Transaccion.Conexion.Close();
                return vTabla;
            }
            catch (Exception ex)
            {
                TRegAuditoria vErr = new TRegAuditoria();
                vErr.MsgError = ex.Message;
                vTabla = vErr;
                Metodos.Save_Msg(this, ex.Message, "Auditoria_Consulta ");
                return vTabla;
            }
        }

        /// <summary>
        /// Lists auditoria rows matching the caller's ParamFilter, with errors returned as records
        /// carrying MsgError inside the list.
        /// </summary>
        public List<TRegAuditoria> Auditoria_Listar(string pConexion, ParamFilter pParam)
        {
            List<TRegAuditoria> vLista = new List<TRegAuditoria>();
            try
            {
                if (ValidarConexion(pConexion))
                {
                    _Auditoria = new TAuditoria(_Transaccion.Conexion);
                    if (_Auditoria.Listar(pParam))
                    {
                        vLista = _Auditoria.ColsList;
                    }
                    else
                    {
                        TRegAuditoria vErr = new TRegAuditoria();
                        vErr.MsgError = _Auditoria.MsgError;
                        vLista.Add(vErr);
                    }
                }
                else
                {
                    TRegAuditoria vErr = new TRegAuditoria();
                    vErr.MsgError = "Conexión inválida";
                    vLista.Add(vErr);
                }
                _Transaccion.Conexion.Close();
                return vLista;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                TRegAuditoria vErr = new TRegAuditoria();
                vErr.MsgError = ex.Message;
                vLista.Add(vErr);
                Metodos.Save_Msg(this, ex.Message, "Auditoria_Listar ");
                return vLista;
            }
        }

        /// <summary>
        /// Inserts an auditoria row from the caller's record inside one transaction. It returns an
        /// empty string on success, and MsgError, "Conexión inválida" or the exception message
        /// otherwise.
        /// </summary>
        public string Auditoria_Guardar(string pConexion, TRegAuditoria pAuditoria)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string vRes = "";
                if (ValidarConexion(pConexion))
                {
                    _Auditoria = new TAuditoria(_Transaccion.Conexion);
                    _Auditoria.Cols = pAuditoria;

                    if (!_Auditoria.Guardar())
                    {
                        _Transaccion.RollBack();
                        return vRes = _Auditoria.MsgError;
                    }
                    vRes = "";
                }
                else
                {
                    _Transaccion.RollBack();
                    return vRes = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return vRes;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "Auditoria_Guardar ");
                return ex.Message;
            }
        }
        #endregion

        /// <summary>
        /// Returns the self-service requests for one employee in one company, filtered by a date
        /// range and request type that arrive as strings and are passed to TAutogestionJefe.List
        /// unchanged. An invalid connection yields a list holding one record with MsgError. This
        /// method has no try/catch, so an exception from the data layer reaches the caller
        /// unlogged, and the Close call below is not reached.
        /// </summary>
        public List<TRegAutogestionJefe> Consulta_AutogestionJefe(string pConexion, int pEmpresa, int pEmpleado, string pFechaDesde, string pFechaHasta, string pTipoSolicitud)
        {
            List<TRegAutogestionJefe> vLista = new List<TRegAutogestionJefe>();
            if (ValidarConexion(pConexion))
            {
                // A local catalog object is used here instead of a class field, so nothing from
                // this query stays on the instance after the call.
                TAutogestionJefe vCatalogo = new TAutogestionJefe(_Transaccion.Conexion);
                vLista = vCatalogo.List(pEmpresa, pEmpleado, pFechaDesde, pFechaHasta, pTipoSolicitud);
            }
            else
            {
                TRegAutogestionJefe vErr = new TRegAutogestionJefe();
                vErr.MsgError = "Conexión inválida";
                vLista.Add(vErr);
            }
            _Transaccion.Conexion.Close();
            return vLista;
        }

        /// <summary>
        /// Returns the locations linked to one employee in one company through
        /// TAutogestionJefe.List_UbicacionesJefe. An invalid connection yields a single record with
        /// MsgError. As in Consulta_AutogestionJefe, there is no try/catch, so exceptions propagate
        /// to the caller.
        /// </summary>
        public List<TRegUbicaciones> Consulta_UbicacionesJefe(string pConexion, int pEmpresa, int pEmpleado)
        {
            List<TRegUbicaciones> vLista = new List<TRegUbicaciones>();
            if (ValidarConexion(pConexion))
            {
                TAutogestionJefe vCatalogo = new TAutogestionJefe(_Transaccion.Conexion);
                vLista = vCatalogo.List_UbicacionesJefe(pEmpresa, pEmpleado);
            }
            else
            {
                TRegUbicaciones vErr = new TRegUbicaciones();
                vErr.MsgError = "Conexión inválida";
                vLista.Add(vErr);
            }
            _Transaccion.Conexion.Close();
            return vLista;
        }
        #endregion

    }
}

/*
 * Stores and maintains one employee's pre-liquidation data: a header, accrued-salary rows,
 * current-salary rows and receivable rows. It offers connection-checked list, lookup, save, update
 * and delete calls, plus PreLiquidacion_Empleado, which rebuilds the whole set and can go on to
 * liquidate the employee and record cheques. Every method passes the connection string to
 * ValidarConexion and reports problems through data, not exceptions: string methods return an
 * empty string on success and an error text otherwise, while list and lookup methods return
 * records whose MsgError holds the error. Writing methods begin a transaction on the shared
 * _Transaccion before anything else and roll it back when a step fails; read methods open no
 * transaction and only close the connection. The helpers such as _PreLiquidacion,
 * _PreLiquidacionCXC and _PreLiquidacionSalario are class fields that each method re-creates over
 * _Transaccion.Conexion, so every call on one TRH instance shares them.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Data;

using WELVAVEX.AccesoDatos;
using WELVAVEX.AccesoTablas;
using Welvavex.Parametros;
using WELVAVEX.Seguridad;
using WELVAVEX.Mensajes;
using WELVAVEX.Planillas;
using WELVAVEX.RH;

using WELVAVEX.Generales;
using WELVAVEX.Contabilidad;
using WELVAVEX.Bancos;
using WELVAVEX.CuentasPorCobrar;
using WELVAVEX.CuentasPorPagar;

namespace WELVAVEX.ControlBusiness
{
    public partial class TRH : TControlBusiness
    {     
        /// <summary>
        /// Returns the header records matched by pParam. A successful Listar that finds nothing
        /// yields an empty list, so callers can tell a failure only by a single record whose
        /// MsgError is set; an invalid connection or an exception also produces that one-record
        /// list.
        /// </summary>
        public List<TRegPreLiquidacion> PreLiquidacion_Lista(string pConexion, ParamFilter pParam)
        {

            List<TRegPreLiquidacion> _Lista = new List<TRegPreLiquidacion>();

            try
            {
                _PreLiquidacion = new TPreLiquidacion(_Transaccion.Conexion);

                if (ValidarConexion(pConexion))
                {
                    if (_PreLiquidacion.Listar(pParam))
                    {
                        _Lista = _PreLiquidacion.ColsList;
                    }
                    else
                    {
                        // The error travels as an otherwise empty record, so every consumer of
                        // this list has to check MsgError before treating the entries as real
                        // headers.
                        TRegPreLiquidacion _PreLiquidacionError = new TRegPreLiquidacion();
                        _PreLiquidacionError.MsgError = _PreLiquidacion.MsgError;
                        _Lista.Add(_PreLiquidacionError);
                    }
                }
                else
                {
                    TRegPreLiquidacion _PreLiquidacionError = new TRegPreLiquidacion();
                    _PreLiquidacionError.MsgError = "Conexión inválida";
                    _Lista = new List<TRegPreLiquidacion>() { _PreLiquidacionError };
                }

                // No transaction was begun for a read, so closing the connection is the only
                // cleanup on this path.
                _Transaccion.Conexion.Close();

                return _Lista;
            }
            catch (Exception ex)
            {
                TRegPreLiquidacion _PreLiquidacionError = new TRegPreLiquidacion();
                _PreLiquidacionError.MsgError = ex.Message;
                _Lista = new List<TRegPreLiquidacion>() { _PreLiquidacionError };

                // The log entry is tagged with the method name, while the caller sees only the
                // message inside the returned record.
                Metodos.Save_Msg(this, ex.Message, "PreLiquidacion_Lista");

                return _Lista;
            }
        }
        /// <summary>
        /// Updates one header from pPreLiquidacion inside its own transaction. A failed Modificar
        /// or an invalid connection rolls back and returns the reason at once, before the Commit
        /// and Close below; success returns the empty string.
        /// </summary>
        public string PreLiquidacion_Modificar(string pConexion, TRegPreLiquidacion pPreLiquidacion)
        {
            try
            {
                // The transaction starts before the connection check, which is why the
                // invalid-connection branch also has to roll back.
                _Transaccion.BeginTransaction();

                String _Result = "";

                if (ValidarConexion(pConexion))
                {
                    _PreLiquidacion = new TPreLiquidacion(_Transaccion.Conexion);
                    // The caller's values are handed to Modificar as they are; nothing here reads
                    // the stored row first or merges fields.
                    _PreLiquidacion.Cols = pPreLiquidacion;

                    if (!_PreLiquidacion.Modificar())
                    {
                        _Transaccion.RollBack();
                        return _Result = _PreLiquidacion.MsgError;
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
                Metodos.Save_Msg(this, ex.Message, "PreLiquidacion_Modificar");

                return ex.Message;
            }
        }
        /// <summary>
        /// Inserts one header record inside a transaction and returns an empty string when it
        /// succeeds; on failure the returned text is the helper's MsgError, "Conexión inválida" or
        /// the exception message.
        /// </summary>
        public string PreLiquidacion_Guardar(string pConexion, TRegPreLiquidacion pPreLiquidacion)
        {
            try
            {
                _Transaccion.BeginTransaction();

                String _Result = "";

                if (ValidarConexion(pConexion))
                {
                    _PreLiquidacion = new TPreLiquidacion(_Transaccion.Conexion);
                    // The record is saved exactly as received, so the caller must already have
                    // filled Empresa, Empleado and the other fields Guardar needs.
                    _PreLiquidacion.Cols = pPreLiquidacion;

                    if (!_PreLiquidacion.Guardar())
                    {
                        _Transaccion.RollBack();
                        _Result = _PreLiquidacion.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    _Result = "Conexión inválida";
                }

                _Transaccion.Commit();
                _Transaccion.Conexion.Close();

                return _Result;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "PreLiquidacion_Guardar");

                return ex.Message;
            }
        }
        /// <summary>
        /// Deletes the header for one company and employee inside a transaction; success returns
        /// the empty string.
        /// </summary>
        public String PreLiquidacion_Eliminar(string pConexion, int Empresa, int Empleado)
        {

            try
            {
                _Transaccion.BeginTransaction();

                String _Result = "";

                if (ValidarConexion(pConexion))
                {
                    _PreLiquidacion = new TPreLiquidacion(_Transaccion.Conexion);
                    // Only these two values are set on the freshly built helper, so they are the
                    // whole key that this deletion receives.
                    _PreLiquidacion.Cols.Empresa = Empresa;
                    _PreLiquidacion.Cols.Empleado = Empleado;

                    if (!_PreLiquidacion.Eliminar())
                    {
                        _Transaccion.RollBack();
                        _Result = _PreLiquidacion.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    _Result = "Conexión inválida";
                }

                _Transaccion.Commit();
                _Transaccion.Conexion.Close();

                return _Result;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this,ex.Message,"PreLiquidacion_Eliminar ");

                return ex.Message;
            }
        }

        /// <summary>
        /// Replaces one employee's pre-liquidation data in a single transaction and, when
        /// pPreliquidar is false, also liquidates the employee and records the cheques. The order
        /// is: load the general parameters and the employee, require an active employee, delete the
        /// stored accrued, current-salary, receivable and header rows, write the new header and
        /// rows, then call LiquidarEmpleado and ActualizarReportarA and write the cheques. Any
        /// failed step rolls back everything done so far and returns that step's MsgError; an empty
        /// string means all of it was committed.
        /// </summary>
        public string PreLiquidacion_Empleado(string pConexion, bool pPreliquidar, bool pSalActual, bool pRebajoCXC,
            bool pListaNegra, String pUsuario,
            TRegPreLiquidacion pPreLiquidacion,
            List<TRegPreLiquidacionSalDevengados> pListaSalDevengados,
            List<TRegPreLiquidacionSalario> pListaSalarioAct,
            List<TRegPreLiquidacionCXC> pListaliquidacionCXC,
            TRegCBInterfazAuxiliares pCheque,
            List<TRegCBDetalleInterfazAuxiliares> pDetalleCheque,
            List<TRegCBInterfazAuxiliares> pChequeCXC, List<TRegCBDetalleInterfazAuxiliares> pDetalleChequeCXC,
            bool pMultiSolCheque)
        {
            try
            {
                _Transaccion.BeginTransaction();

                // _Result stays empty unless a step fails, and the success path returns it as the
                // empty string after Commit.
                String _Result = "";

                if (ValidarConexion(pConexion))
                {
                    // The parameters are read inside the transaction; if ListKey fails, the call
                    // stops here before any row is touched.
                    _ParametrosGenerales = new TParametrosGenerales(_Transaccion.Conexion);
                    if (!_ParametrosGenerales.ListKey())
                    {
                        _Transaccion.RollBack();
                        _Result = _ParametrosGenerales.MsgError;
                        return _Result;
                    }

                    _PreLiquidacion = new TPreLiquidacion(_Transaccion.Conexion);
                    _Empleado = new TEmpleado(_Transaccion.Conexion);
                    // The employee is looked up with the same company and employee as the
                    // pre-liquidation, and its cols supply NomCompleto2 and the key for
                    // ActualizarReportarA further down.
                    _Empleado.cols.Empresa = pPreLiquidacion.Empresa;
                    _Empleado.cols.Empleado = pPreLiquidacion.Empleado;
                    if (!_Empleado.ListKey())
                    {
                        _Transaccion.RollBack();
                        _Result = _Empleado.MsgError;
                        return _Result;
                    }

                    // Only an Estado of exactly "A" passes; any other code, a lowercase "a" or a
                    // null Estado rejects the call while nothing has yet been deleted or written.
                    if (_Empleado.cols.Estado != "A")
                    {
                        _Transaccion.RollBack();
                        _Result ="Empleado no está activo";
                        return _Result;
                    }

                    // Deletes the accrued-salary rows before the new ones are saved further down.
                    // Ano and Mes are set to 0 rather than to a period, so how Eliminar treats
                    // those zero keys decides which rows are removed.
                    _PreLiquidacionSalDevengados = new TPreLiquidacionSalDevengados(_Transaccion.Conexion);
                    _PreLiquidacionSalDevengados.Cols.Empresa = pPreLiquidacion.Empresa;
                    _PreLiquidacionSalDevengados.Cols.Empleado = pPreLiquidacion.Empleado;
                    _PreLiquidacionSalDevengados.Cols.Ano = 0;
                    _PreLiquidacionSalDevengados.Cols.Mes = 0;

                    if (!_PreLiquidacionSalDevengados.Eliminar())
                    {
                        _Transaccion.RollBack();
                        _Result = _PreLiquidacionSalDevengados.MsgError;
                        return _Result;
                    }

                    // The current-salary deletion runs with IngresoDeduccion 0 and an empty Tipo
                    // even when pSalActual is false; in that case the rows deleted here are not
                    // replaced, because the save loop below is skipped.
                    _PreLiquidacionSalario = new TPreLiquidacionSalario(_Transaccion.Conexion);
                    _PreLiquidacionSalario.Cols.Empresa = pPreLiquidacion.Empresa;
                    _PreLiquidacionSalario.Cols.Empleado = pPreLiquidacion.Empleado;
                    _PreLiquidacionSalario.Cols.IngresoDeduccion = 0;
                    _PreLiquidacionSalario.Cols.Tipo = "";

                    if (!_PreLiquidacionSalario.Eliminar())
                    {
                        _Transaccion.RollBack();
                        _Result = _PreLiquidacionSalario.MsgError;
                        return _Result;
                    }

                    // Receivable rows follow the same pattern with TipoCXC 0: they are deleted
                    // whatever pRebajoCXC is, and they are rewritten only when pRebajoCXC is true.
                    _PreLiquidacionCXC = new TPreLiquidacionCXC(_Transaccion.Conexion);
                    _PreLiquidacionCXC.Cols.Empresa = pPreLiquidacion.Empresa;
                    _PreLiquidacionCXC.Cols.Empleado = pPreLiquidacion.Empleado;
                    _PreLiquidacionCXC.Cols.TipoCXC = 0;

                    if (!_PreLiquidacionCXC.Eliminar())
                    {
                        _Transaccion.RollBack();
                        _Result = _PreLiquidacionCXC.MsgError;
                        return _Result;
                    }

                    ///Datos PreLiquidación
                    _PreLiquidacion.Cols = pPreLiquidacion;
                    // Deleting and then saving replaces any stored header with pPreLiquidacion;
                    // both steps run in the transaction, so a failed Guardar rolls the deletion
                    // back and the previous header remains.
                    if (!_PreLiquidacion.Eliminar())
                    {
                        _Transaccion.RollBack();
                        _Result = _PreLiquidacion.MsgError;
                        return _Result;
                    }

                    if (!_PreLiquidacion.Guardar())
                    {
                        _Transaccion.RollBack();
                        _Result = _PreLiquidacion.MsgError;
                        return _Result;
                    }

                    /////Salario de devengados
                    foreach(TRegPreLiquidacionSalDevengados _SalDevengados in pListaSalDevengados)
                    {
                        // A new helper is built for each row, and rows are saved in list order;
                        // the first failure aborts the whole transaction. A null
                        // pListaSalDevengados makes the foreach throw, which the catch block turns
                        // into a rollback.
                        _PreLiquidacionSalDevengados = new TPreLiquidacionSalDevengados(_Transaccion.Conexion);
                        // Rows are saved as received; their Empresa and Empleado are not copied
                        // from pPreLiquidacion, so the caller must set them to match the header.
                        _PreLiquidacionSalDevengados.Cols = _SalDevengados;

                        if (!_PreLiquidacionSalDevengados.Guardar())
                        {
                            _Transaccion.RollBack();
                            _Result = _PreLiquidacionSalDevengados.MsgError;
                            return _Result;
                        }
                    }

                    /////Salario actual
                    if (pSalActual)
                    {
                        // pListaSalarioAct is read only when pSalActual is true, so it may be null
                        // otherwise without harm.
                        foreach (TRegPreLiquidacionSalario _SalActual in pListaSalarioAct)
                        {
                            _PreLiquidacionSalario = new TPreLiquidacionSalario(_Transaccion.Conexion);
                            _PreLiquidacionSalario.Cols = _SalActual;

                            if (!_PreLiquidacionSalario.Guardar())
                            {
                                _Transaccion.RollBack();
                                _Result = _PreLiquidacionSalario.MsgError;
                                return _Result;
                            }
                        }
                    }

                    /////CXC
                    if (pRebajoCXC)
                    {
                        // pListaliquidacionCXC is enumerated only when pRebajoCXC is true; an
                        // empty list writes no receivable rows after the deletion above.
                        foreach (TRegPreLiquidacionCXC _liquidacionCXC in pListaliquidacionCXC)
                        {
                            _PreLiquidacionCXC = new TPreLiquidacionCXC(_Transaccion.Conexion);
                            _PreLiquidacionCXC.Cols = _liquidacionCXC;

                            if (!_PreLiquidacionCXC.Guardar())
                            {
                                _Transaccion.RollBack();
                                _Result = _PreLiquidacionCXC.MsgError;
                                return _Result;
                            }
                        }
                    }

                    // With pPreliquidar true the method stops after storing the pre-liquidation
                    // data; with false it continues to the liquidation and the cheques, all in the
                    // same transaction, so a cheque failure also undoes the stored rows.
                    if (!pPreliquidar)
                    {
                        _Liquidacion = new TLiquidacion(_Transaccion.Conexion);
                        // The name comes from the employee row loaded above, not from
                        // pPreLiquidacion, and the date is pPreLiquidacion.Fecha_Salida.
                        // _Liquidacion.Cols.Numero is read afterwards to link the cheques, so this
                        // call must run before any cheque is built.
                        if (!_Liquidacion.LiquidarEmpleado(pPreLiquidacion.Empresa, pPreLiquidacion.Empleado, _Empleado.cols.NomCompleto2, pPreLiquidacion.Fecha_Salida, pListaNegra,  pUsuario))
                        {
                            _Transaccion.RollBack();
                            _Result = _Liquidacion.MsgError;
                            return _Result;
                        }

                        // Called with the key read back from _Empleado.cols, which equals the
                        // pPreLiquidacion key used for ListKey, and only after LiquidarEmpleado
                        // has succeeded.
                        if (!_Empleado.ActualizarReportarA(_Empleado.cols.Empresa, _Empleado.cols.Empleado))
                        {
                            _Transaccion.RollBack();
                            _Result = _Empleado.MsgError;
                            return _Result;
                        }

                        ///Cheque
                        _CBInterfazAux = new TCBInterfazAuxiliares(_Transaccion.Conexion);
                        // The cheque header is tied to the liquidation by copying the Numero from
                        // _Liquidacion.Cols into IDDocum before the header is saved.
                        pCheque.IDDocum = _Liquidacion.Cols.Numero;
                        _CBInterfazAux.Cols = pCheque;
                        if (!_CBInterfazAux.Guardar())
                        {
                            _Transaccion.RollBack();
                            _Result = _CBInterfazAux.MsgError;
                            return _Result;
                        }

                        // Each detail's Cheque is set to _CBInterfazAux.Cols.ID after the header's
                        // Guardar, so this relies on that save having filled in the header ID; the
                        // details' incoming Cheque values are overwritten and are not used for
                        // matching here.
                        foreach (TRegCBDetalleInterfazAuxiliares _DetalleCheque in pDetalleCheque)
                        {
                            _CBDeTInterfazAux = new TCBDetalleInterfazAuxiliares(_Transaccion.Conexion);

                            _CBDeTInterfazAux.Cols = _DetalleCheque;
                            _CBDeTInterfazAux.Cols.Cheque = _CBInterfazAux.Cols.ID;

                            if (!_CBDeTInterfazAux.Guardar())
                            {
                                _Transaccion.RollBack();
                                _Result = _CBDeTInterfazAux.MsgError;
                                return _Result;
                            }
                        }

                        // Terminado is set and saved with Modificar only after every detail has
                        // been stored, so within this method a header is marked finished only once
                        // all of its details exist.
                        _CBInterfazAux.Cols.Terminado = true;

                        if (!_CBInterfazAux.Modificar())
                        {
                            _Transaccion.RollBack();
                            _Result = _CBInterfazAux.MsgError;
                            return _Result;
                        }

                        ///Cheque Cuentas por Cobrar
                        foreach (TRegCBInterfazAuxiliares _ChequeCXC in pChequeCXC)
                        {
                            // Each receivable cheque repeats the main cheque's steps: link it to
                            // the liquidation Numero, save the header, save its details with the
                            // header's ID, then mark it Terminado. An empty pChequeCXC creates no
                            // further cheques.
                            _CBInterfazAux = new TCBInterfazAuxiliares(_Transaccion.Conexion);

                            _ChequeCXC.IDDocum = _Liquidacion.Cols.Numero;
                            _CBInterfazAux.Cols = _ChequeCXC;

                            var _ListaDetalleChequeCxc = new List<TRegCBDetalleInterfazAuxiliares>();
                            _ListaDetalleChequeCxc = pDetalleChequeCXC.Where(x => x.Cheque == _ChequeCXC.ID).OrderBy((x) => x.Num_Linea).ToList();

                            if (!_CBInterfazAux.Guardar())
                            {
                                _Transaccion.RollBack();
                                _Result = _CBInterfazAux.MsgError;
                                return _Result;
                            }

                            foreach (TRegCBDetalleInterfazAuxiliares _DetalleChequeCXC in _ListaDetalleChequeCxc)
                            {
                                _CBDeTInterfazAux = new TCBDetalleInterfazAuxiliares(_Transaccion.Conexion);

                                _CBDeTInterfazAux.Cols = _DetalleChequeCXC;
                                // The matching value is replaced by the ID that the saved header
                                // holds, so stored details point to the header as it was
                                // persisted.
                                _CBDeTInterfazAux.Cols.Cheque = _CBInterfazAux.Cols.ID;

                                if (!_CBDeTInterfazAux.Guardar())
                                {
                                    _Transaccion.RollBack();
                                    _Result = _CBDeTInterfazAux.MsgError;
                                    return _Result;
                                }
                            }

                            _CBInterfazAux.Cols.Terminado = true;

                            if (!_CBInterfazAux.Modificar())
                            {
                                _Transaccion.RollBack();
                                _Result = _CBInterfazAux.MsgError;
                                return _Result;
                            }
                        }
                        ///Termina de generar el cheque
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    _Result = "Conexión inválida";
                    return _Result;
                }

                // Commit is reached only when every step above has succeeded, because each failure
                // returned after its own rollback.
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();

                return _Result;
            }
            catch (Exception ex)
            {
                // Any exception rolls the whole transaction back, including one from a null list
                // in a foreach or from the helpers. It is logged under this method's name, and its
                // message is returned as the result.
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "PreLiquidacion_Empleado");
                return ex.Message;
            }
        }

        /// <summary>
        /// Reads one receivable row by company, employee and TipoCXC. On success the helper's Cols
        /// is returned; when ListKey fails, the caller gets an otherwise empty record with MsgError
        /// set, so MsgError is the only way to tell a failed lookup from a real row.
        /// </summary>
        public TRegPreLiquidacionCXC PreLiquidacionCXC_Consulta(string pConexion, int Empresa, int Empleado, int TipoCXC)
        {
            TRegPreLiquidacionCXC _RegPreLiquidacionCXC = new TRegPreLiquidacionCXC();

            try
            {
                _PreLiquidacionCXC = new TPreLiquidacionCXC(_Transaccion.Conexion);

                if (ValidarConexion(pConexion))
                {
                    _PreLiquidacionCXC.Cols.Empresa = Empresa;
                    _PreLiquidacionCXC.Cols.Empleado = Empleado;
                    _PreLiquidacionCXC.Cols.TipoCXC = TipoCXC;

                    if (_PreLiquidacionCXC.ListKey())
                    {
                        // The returned object is whatever ListKey left in the helper's Cols, not
                        // the empty record created at the start.
                        _RegPreLiquidacionCXC = _PreLiquidacionCXC.Cols;
                    }
                    else
                    {
                        _RegPreLiquidacionCXC.MsgError = _PreLiquidacionCXC.MsgError;
                    }
                }
                else
                {
                     TRegPreLiquidacionCXC _PreLiquidacionCXCError = new TRegPreLiquidacionCXC();
                    _PreLiquidacionCXCError.MsgError = "Conexión inválida";
                    _RegPreLiquidacionCXC = _PreLiquidacionCXCError;
                }

                // A lookup opens no transaction, so closing the connection is all the cleanup
                // needed.
                _Transaccion.Conexion.Close();

                return _RegPreLiquidacionCXC;
            }
            catch (Exception ex)
            {
                TRegPreLiquidacionCXC _PreLiquidacionCXCError = new TRegPreLiquidacionCXC();
                _PreLiquidacionCXCError.MsgError = ex.Message;
                _RegPreLiquidacionCXC = _PreLiquidacionCXCError;

                Metodos.Save_Msg(this, ex.Message, "PreLiquidacionCXC_Consulta");

                return _RegPreLiquidacionCXC;
            }
        }
        /// <summary>
        /// Lists receivable rows for pParam under the same contract as PreLiquidacion_Lista: a
        /// successful empty search returns an empty list, and failures return a one-element list
        /// carrying MsgError.
        /// </summary>
        public List<TRegPreLiquidacionCXC> PreLiquidacionCXC_Lista(string pConexion, ParamFilter pParam)
        {
            List<TRegPreLiquidacionCXC> _Lista = new List<TRegPreLiquidacionCXC>();

            try
            {
                _PreLiquidacionCXC = new TPreLiquidacionCXC(_Transaccion.Conexion);

                if (ValidarConexion(pConexion))
                {
                    if (_PreLiquidacionCXC.Listar(pParam))
                    {
                        _Lista = _PreLiquidacionCXC.ColsList;
                    }
                    else
                    {
                        TRegPreLiquidacionCXC _PreLiquidacionCXCError = new TRegPreLiquidacionCXC();
                        _PreLiquidacionCXCError.MsgError = _PreLiquidacionCXC.MsgError;
                        _Lista.Add(_PreLiquidacionCXCError);
                    }
                }
                else
                {
                    TRegPreLiquidacionCXC _PreLiquidacionCXCError = new TRegPreLiquidacionCXC();
                    _PreLiquidacionCXCError.MsgError = "Conexión inválida";
                    _Lista = new List<TRegPreLiquidacionCXC>() { _PreLiquidacionCXCError };
                }

                _Transaccion.Conexion.Close();

                return _Lista;
            }
            catch (Exception ex)
            {
                TRegPreLiquidacionCXC _PreLiquidacionCXCError = new TRegPreLiquidacionCXC();
                _PreLiquidacionCXCError.MsgError = ex.Message;
                _Lista = new List<TRegPreLiquidacionCXC>() { _PreLiquidacionCXCError };

                Metodos.Save_Msg(this, ex.Message, "PreLiquidacionCXC_Lista");

                return _Lista;
            }
        }
        /// <summary>
        /// Updates one receivable row in its own transaction, separate from any
        /// PreLiquidacion_Empleado run. A failed Modificar or an invalid connection rolls back and
        /// returns the message immediately.
        /// </summary>
        public string PreLiquidacionCXC_Modificar(string pConexion, TRegPreLiquidacionCXC pPreLiquidacionCXC)
        {
            try
            {
                _Transaccion.BeginTransaction();

                String _Result = "";

                if (ValidarConexion(pConexion))
                {
                    _PreLiquidacionCXC = new TPreLiquidacionCXC(_Transaccion.Conexion);
                    _PreLiquidacionCXC.Cols = pPreLiquidacionCXC;

                    if (!_PreLiquidacionCXC.Modificar())
                    {
                        _Transaccion.RollBack();
                        return _Result = _PreLiquidacionCXC.MsgError;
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
                Metodos.Save_Msg(this, ex.Message, "PreLiquidacionCXC_Modificar");

                return ex.Message;
            }
        }
        /// <summary>
        /// Inserts one receivable row as given; the record must already carry its Empresa, Empleado
        /// and TipoCXC, since nothing here fills them in.
        /// </summary>
        public string PreLiquidacionCXC_Guardar(string pConexion, TRegPreLiquidacionCXC pPreLiquidacionCXC)
        {
            try
            {
                _Transaccion.BeginTransaction();

                String _Result = "";

                if (ValidarConexion(pConexion))
                {
                    _PreLiquidacionCXC = new TPreLiquidacionCXC(_Transaccion.Conexion);
                    _PreLiquidacionCXC.Cols = pPreLiquidacionCXC;

                    // On failure the helper's message becomes the result, so a non-empty return
                    // means the row was not stored by this call.
                    if (!_PreLiquidacionCXC.Guardar())
                    {
                        _Transaccion.RollBack();
                        _Result = _PreLiquidacionCXC.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    _Result = "Conexión inválida";
                }

                _Transaccion.Commit();
                _Transaccion.Conexion.Close();

                return _Result;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "PreLiquidacionCXC_Guardar");

                return ex.Message;
            }
        }
        /// <summary>
        /// Deletes the receivable row keyed by company, employee and TipoCXC. Passing TipoCXC 0
        /// gives Eliminar the same key values that PreLiquidacion_Empleado uses before rewriting
        /// the receivable rows.
        /// </summary>
        public String PreLiquidacionCXC_Eliminar(string pConexion, int Empresa, int Empleado, int TipoCXC)
        {

            try
            {
                _Transaccion.BeginTransaction();

                String _Result = "";

                if (ValidarConexion(pConexion))
                {
                    _PreLiquidacionCXC = new TPreLiquidacionCXC(_Transaccion.Conexion);
                    _PreLiquidacionCXC.Cols.Empresa = Empresa;
                    _PreLiquidacionCXC.Cols.Empleado = Empleado;
                    _PreLiquidacionCXC.Cols.TipoCXC = TipoCXC;

                    if (!_PreLiquidacionCXC.Eliminar())
                    {
                        _Transaccion.RollBack();
                        _Result = _PreLiquidacionCXC.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    _Result = "Conexión inválida";
                }

                _Transaccion.Commit();
                _Transaccion.Conexion.Close();

                return _Result;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this,ex.Message,"PreLiquidacionCXC_Eliminar ");

                return ex.Message;
            }
        }

        /// <summary>
        /// Looks up one current-salary row; all four values are copied into the helper's key before
        /// ListKey, and the result follows the same convention as PreLiquidacionCXC_Consulta.
        /// </summary>
        public TRegPreLiquidacionSalario PreLiquidacionSalario_Consulta(string pConexion, int Empresa, int Empleado, int IngresoDeduccion, string Tipo)
        {
            TRegPreLiquidacionSalario _RegPreLiquidacionSalario = new TRegPreLiquidacionSalario();

            try
            {
                _PreLiquidacionSalario = new TPreLiquidacionSalario(_Transaccion.Conexion);

                if (ValidarConexion(pConexion))
                {
                    _PreLiquidacionSalario.Cols.Empresa = Empresa;
                    _PreLiquidacionSalario.Cols.Empleado = Empleado;
                    _PreLiquidacionSalario.Cols.IngresoDeduccion = IngresoDeduccion;
                    _PreLiquidacionSalario.Cols.Tipo = Tipo;

                    if (_PreLiquidacionSalario.ListKey())
                    {
                        // On success the caller receives the helper's Cols as filled by ListKey;
                        // on failure, the pre-built empty record with only MsgError set.
                        _RegPreLiquidacionSalario = _PreLiquidacionSalario.Cols;
                    }
                    else
                    {
                        _RegPreLiquidacionSalario.MsgError = _PreLiquidacionSalario.MsgError;
                    }
                }
                else
                {
                    TRegPreLiquidacionSalario _PreLiquidacionSalarioError = new TRegPreLiquidacionSalario();
                    _PreLiquidacionSalarioError.MsgError = "Conexión inválida";
                    _RegPreLiquidacionSalario = _PreLiquidacionSalarioError;
                }

                _Transaccion.Conexion.Close();

                return _RegPreLiquidacionSalario;
            }
            catch (Exception ex)
            {
                TRegPreLiquidacionSalario _PreLiquidacionSalarioError = new TRegPreLiquidacionSalario();
                _PreLiquidacionSalarioError.MsgError = ex.Message;
                _RegPreLiquidacionSalario = _PreLiquidacionSalarioError;

                Metodos.Save_Msg(this, ex.Message, "PreLiquidacionSalario_Consulta");

                return _RegPreLiquidacionSalario;
            }
        }
        /// <summary>
        /// Lists current-salary rows for pParam; on failure or an invalid connection it returns one
        /// record whose MsgError explains why, never a mix of real rows and an error.
        /// </summary>
        public List<TRegPreLiquidacionSalario> PreLiquidacionSalario_Lista(string pConexion, ParamFilter pParam)
        {
            List<TRegPreLiquidacionSalario> _Lista = new List<TRegPreLiquidacionSalario>();

            try
            {
                _PreLiquidacionSalario = new TPreLiquidacionSalario(_Transaccion.Conexion);

                if (ValidarConexion(pConexion))
                {
                    if (_PreLiquidacionSalario.Listar(pParam))
                    {
                        _Lista = _PreLiquidacionSalario.ColsList;
                    }
                    else
                    {
                        TRegPreLiquidacionSalario _PreLiquidacionSalarioError = new TRegPreLiquidacionSalario();
                        _PreLiquidacionSalarioError.MsgError = _PreLiquidacionSalario.MsgError;
                        _Lista.Add(_PreLiquidacionSalarioError);
                    }
                }
                else
                {
                    TRegPreLiquidacionSalario _PreLiquidacionSalarioError = new TRegPreLiquidacionSalario();
                    _PreLiquidacionSalarioError.MsgError = "Conexión inválida";
                    _Lista = new List<TRegPreLiquidacionSalario>() { _PreLiquidacionSalarioError };
                }

                _Transaccion.Conexion.Close();

                return _Lista;
            }
            catch (Exception ex)
            {
                TRegPreLiquidacionSalario _PreLiquidacionSalarioError = new TRegPreLiquidacionSalario();
                _PreLiquidacionSalarioError.MsgError = ex.Message;
                _Lista = new List<TRegPreLiquidacionSalario>() { _PreLiquidacionSalarioError };

                Metodos.Save_Msg(this, ex.Message, "PreLiquidacionSalario_Lista");

                return _Lista;
            }
        }
        /// <summary>
        /// Updates one current-salary row in its own transaction, with the same
        /// early-return-on-failure pattern as PreLiquidacion_Modificar.
        /// </summary>
        public string PreLiquidacionSalario_Modificar(string pConexion, TRegPreLiquidacionSalario pPreLiquidacionSalario)
        {
            try
            {
                _Transaccion.BeginTransaction();

                String _Result = "";

                if (ValidarConexion(pConexion))
                {
                    _PreLiquidacionSalario = new TPreLiquidacionSalario(_Transaccion.Conexion);
                    _PreLiquidacionSalario.Cols = pPreLiquidacionSalario;

                    if (!_PreLiquidacionSalario.Modificar())
                    {
                        _Transaccion.RollBack();
                        return _Result = _PreLiquidacionSalario.MsgError;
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
                Metodos.Save_Msg(this, ex.Message, "PreLiquidacionSalario_Modificar");

                return ex.Message;
            }
        }
        /// <summary>
        /// Inserts one current-salary row exactly as given; the full key, including
        /// IngresoDeduccion and Tipo, must already be set by the caller.
        /// </summary>
        public string PreLiquidacionSalario_Guardar(string pConexion, TRegPreLiquidacionSalario pPreLiquidacionSalario)
        {
            try
            {
                _Transaccion.BeginTransaction();

                String _Result = "";

                if (ValidarConexion(pConexion))
                {
                    _PreLiquidacionSalario = new TPreLiquidacionSalario(_Transaccion.Conexion);
                    _PreLiquidacionSalario.Cols = pPreLiquidacionSalario;

                    if (!_PreLiquidacionSalario.Guardar())
                    {
                        _Transaccion.RollBack();
                        _Result = _PreLiquidacionSalario.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    _Result = "Conexión inválida";
                }

                _Transaccion.Commit();
                _Transaccion.Conexion.Close();

                return _Result;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "PreLiquidacionSalario_Guardar");

                return ex.Message;
            }
        }
        /// <summary>
        /// Deletes current-salary rows using all four key values; calling it with IngresoDeduccion
        /// 0 and an empty Tipo passes the same key that PreLiquidacion_Empleado uses for its salary
        /// deletion.
        /// </summary>
        public String PreLiquidacionSalario_Eliminar(string pConexion, int Empresa, int Empleado, int IngresoDeduccion, string Tipo)
        {

            try
            {
                _Transaccion.BeginTransaction();

                String _Result = "";

                if (ValidarConexion(pConexion))
                {
                    _PreLiquidacionSalario = new TPreLiquidacionSalario(_Transaccion.Conexion);
                    _PreLiquidacionSalario.Cols.Empresa = Empresa;
                    _PreLiquidacionSalario.Cols.Empleado = Empleado;
                    _PreLiquidacionSalario.Cols.IngresoDeduccion = IngresoDeduccion;
                    _PreLiquidacionSalario.Cols.Tipo = Tipo;

                    // Whatever MsgError the helper reports on failure becomes the returned text,
                    // so an empty result is the only sign of success.
                    if (!_PreLiquidacionSalario.Eliminar())
                    {
                        _Transaccion.RollBack();
                        _Result = _PreLiquidacionSalario.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    _Result = "Conexión inválida";
                }

                _Transaccion.Commit();
                _Transaccion.Conexion.Close();

                return _Result;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this,ex.Message,"PreLiquidacionSalario_Eliminar ");

                return ex.Message;
            }
        }
    }
}

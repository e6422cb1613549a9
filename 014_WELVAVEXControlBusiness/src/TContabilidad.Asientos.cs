/*
 * Business operations on accounting entries (asientos): replacing an entry's header and detail
 * lines, changing its state or used flag, querying and listing entries, checking whether a
 * module's monthly closing covers the company period, drawing entry numbers from counters, and
 * reversing or un-applying entries. The write methods begin a transaction on the shared
 * _Transaccion, validate the connection string, and build data-access objects on
 * _Transaccion.Conexion. On success they commit and close; on failure they roll back and log
 * through Save_Msg. Results are an error string (empty means success) or records whose MsgError
 * carries the error. GenerarEncabezado, GenerarLineas, AplicacionDetalleAsientoMasivo and
 * DesaplicarAsiento read instance fields that ReversarAsiento creates first, so they depend on
 * that setup.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Data;
using System.Data.Common;
using WELVAVEX.AccesoTablas;
using WELVAVEX.Mensajes;
using System.Data.OleDb;
using System.Data.SqlClient;

namespace WELVAVEX.ControlBusiness
{
    public partial class TContabilidad : TControlBusiness
    {
        #region Asiento

         /// <summary>
         /// Lógica de negocios que permite modificar un asiento cargado desde Excel
         /// </summary>
         /// <param name="pConexion">Conexión de la BD</param>
         /// <param name="pEncabezadoAsiento">Clase Encabezado del Asiento Contable</param>
         /// <param name="pListaDetalle">Lista del detalle del asiento</param>
         /// <param name="pUsuario_Id">Usuario que realiza la modificación</param>
         /// <returns></returns>
         public string EncabezadoAsiento_ModificarDesdeExcel(string pConexion, TRegEncabezadoAsiento pEncabezadoAsiento, List<TRegDetalleAsiento> pListaDetalle, Int16 pUsuario_Id)
         {
             // Bound to the shared connection; later used to delete every existing detail line of
             // the entry before the new list is inserted.
             _DetalleAsiento = new Contabilidad.TDetalleAsiento(_Transaccion.Conexion);
                   
             try
             {
                 // The transaction is opened before the connection string is checked, so each
                 // early return below has to roll it back.
                 _Transaccion.BeginTransaction();
                 string vReturn = "";

                 if (ValidarConexion(pConexion))
                 {
                     _BitacoraGeneral = new Contabilidad.TBitacoraGeneral(_Transaccion.Conexion);
                     _EncabezadoAsiento = new Contabilidad.TEncabezadoAsiento(_Transaccion.Conexion);
                     TPlanilla vPlanilla = new TPlanilla();
                                  
                      // Loads the stored header by id and company. Only the six fields copied
                      // below come from the input; number, type, date, status and the rest keep
                      // their stored values.
                      if (_EncabezadoAsiento.ObtenerAsiento(new ParamFilter { Id = pEncabezadoAsiento.id, Empresa = pEncabezadoAsiento.empresa }))
                      {
                          // Se Asigna a la clase el contenido de la clase de entrada.
                          _EncabezadoAsiento.Cols.Descripcion = pEncabezadoAsiento.Descripcion;
                          _EncabezadoAsiento.Cols.Modificado = pEncabezadoAsiento.Modificado;
                          _EncabezadoAsiento.Cols.Usuario_Modifica = pEncabezadoAsiento.Usuario_Modifica;
                          _EncabezadoAsiento.Cols.Debitos = pEncabezadoAsiento.Debitos;
                          _EncabezadoAsiento.Cols.Creditos = pEncabezadoAsiento.Creditos;
                          _EncabezadoAsiento.Cols.TipoCreacion = pEncabezadoAsiento.TipoCreacion;

                          // Every incoming account is checked before anything is written. The
                          // first restricted account throws, and the catch rolls back and returns
                          // that message.
                          foreach (TRegDetalleAsiento vCuenta in pListaDetalle)
                          {
                              if (CatalogoRestriccionFAS_EsRestringida(pConexion, pEncabezadoAsiento.empresa, pUsuario_Id, vCuenta.Cuenta, vCuenta.CuentaStr) == true)
                              {
                                  throw new Exception("La Cuenta " + vCuenta.CuentaStr + " tiene acceso Restringido"); 
                              }
                          }


                           // Header first, then a delete of all stored lines and an insert of the
                           // full incoming list. The detail is replaced wholesale, not merged, so
                           // pListaDetalle must hold every line of the entry.
                           if (_EncabezadoAsiento.Modificar())
                           {
                               // Borrar el detalle de asiento que estoy modificando
                               _DetalleAsiento.Cols.Asiento = _EncabezadoAsiento.Cols.id;
                               // A failed delete or a failed insert both throw, so the catch rolls
                               // back the header change made just above.
                               if (_DetalleAsiento.Eliminar())
                               {
                                   // Si el detalle fue borrado, se guarda uno nuevo
                                   if (GuardarAsientoDetalle(_EncabezadoAsiento.Cols.id, pListaDetalle) == false)
                                   {
                                       throw new Exception("Ocurrió un error guardando el detalle del asiento");
                                   }
                               }
                               else
                               {
                                   throw new Exception("Ocurrió un error guardando el detalle del asiento");
                               }

                               // Looks up the entry type only to label the log row: tipo_doc
                               // becomes "<type name>-<number>", e.g. a type named "CD" and number
                               // 15 give "CD-15".
                               TRegTipoAsientos vTipoAsiento = vPlanilla.TipoAsientos_Consulta(pConexion, _EncabezadoAsiento.Cols.empresa, _EncabezadoAsiento.Cols.Tipo);
                               // Guardar las Acciones realizadas en la bitácora
                               _BitacoraGeneral.Cols.tipo_mov = _EncabezadoAsiento.Cols.id.ToString(); //El ID del registro afectado
                               _BitacoraGeneral.Cols.tipo_doc = vTipoAsiento.Nombre + "-" + _EncabezadoAsiento.Cols.Numero.ToString();
                               _BitacoraGeneral.Cols.Documento = _EncabezadoAsiento.Cols.Descripcion; // Nombre del registro afectado
                               _BitacoraGeneral.Cols.Comentario = "Modificacion de asiento: " + _EncabezadoAsiento.Cols.id.ToString() + " " + _EncabezadoAsiento.Cols.TipoCreacion;
                               _BitacoraGeneral.Cols.Fecha = _EncabezadoAsiento.Cols.Fecha; // Fecha en la que se afecto el registro
                               _BitacoraGeneral.Cols.empresa = _EncabezadoAsiento.Cols.empresa;
                               // The log's module and user come from the header's AprobadoX and
                               // DigitadoX values as loaded, not from pUsuario_Id.
                               _BitacoraGeneral.Cols.modulo = _EncabezadoAsiento.Cols.AprobadoX;
                               _BitacoraGeneral.Cols.Usuario = _EncabezadoAsiento.Cols.DigitadoX;


                               // A failed log write also throws, so the header and detail changes
                               // are undone along with it.
                               if (_BitacoraGeneral.Guardar() == false)
                               {
                                   throw new Exception("Ocurrió un error guardando el detalle del asiento");
                               }
                           }
                           else
                           {
                               // A false from Modificar rolls back and returns MsgError directly,
                               // without going through Save_Msg.
                               _Transaccion.RollBack();
                               return vReturn = _EncabezadoAsiento.MsgError;
                           }
                      }
                      else
                      {
                          throw new Exception(_EncabezadoAsiento.MsgError);
                      }

                 }
                 else
                 {
                     _Transaccion.RollBack();
                     return vReturn = "Conexión inválida";
                 }
                // Reached only when every step succeeded; the empty vReturn tells the caller there
                // was no error.
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                 
                return vReturn;
             }
            catch (Exception ex)
            {
                // Rolls back whatever was written in this transaction, logs under the label
                // "EncabezadoAsiento_Modificar", and returns the message instead of rethrowing.
                _Transaccion.RollBack();
                Mensajes.Metodos.Save_Msg(this, ex.Message, "EncabezadoAsiento_Modificar");
                return ex.Message;
            }
        }



        /// <summary>
        /// Changes the status of one or more entries in a single transaction. The filter flags and
        /// ranges (period, number range, entry date range) go unchanged to the data layer, which
        /// picks the rows. Returns an empty string on success or the error text.
        /// </summary>
        public string EncabezadoAsiento_ModificarEstado(string pConexion, TRegEncabezadoAsiento pEncabezadoAsiento,
                                                        int pEstadoNuevo, bool pPorPeriodo, bool pPorNumero,
                                                        bool pPorFechaDigitado, int pNumeroIni, int pNumeroFin,
                                                        DateTime pFecha1, DateTime pFecha2)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string vRetorno="";
                if (ValidarConexion(pConexion))
                {
                    _EncabezadoAsiento = new Contabilidad.TEncabezadoAsiento(_Transaccion.Conexion);
                    // The caller's record replaces Cols, so ModificarEstado works from whatever
                    // fields the caller filled in.
                    _EncabezadoAsiento.Cols = pEncabezadoAsiento;
                    if (_EncabezadoAsiento.ModificarEstado(pEstadoNuevo, pPorPeriodo, pPorNumero, pPorFechaDigitado, pNumeroIni, pNumeroFin, pFecha1, pFecha2) == false)
                    {
                        _Transaccion.RollBack();
                        return vRetorno = _EncabezadoAsiento.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return vRetorno = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return vRetorno;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();

                Mensajes.Metodos.Save_Msg(this, ex.Message, "EncabezadoAsiento_ModificarEstado");
                return ex.Message;
            }
        }

        /// <summary>
        /// Sets the used flag of the entry described by pEncabezadoAsiento, in its own transaction.
        /// Returns an empty string on success, otherwise the error text.
        /// </summary>
        public string EncabezadoAsiento_ModificarUtilizado(string pConexion, TRegEncabezadoAsiento pEncabezadoAsiento)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string vRetorno = "";
                if (ValidarConexion(pConexion))
                {
                    _EncabezadoAsiento = new Contabilidad.TEncabezadoAsiento(_Transaccion.Conexion);
                    _EncabezadoAsiento.Cols = pEncabezadoAsiento;
                    if (_EncabezadoAsiento.ModificarUtilizado() == false)
                    {
                        _Transaccion.RollBack();
                        return vRetorno = _EncabezadoAsiento.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return vRetorno = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return vRetorno;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();

                Mensajes.Metodos.Save_Msg(this, ex.Message, "EncabezadoAsiento_ModificarUtilizado");
                return ex.Message;
            }
        }

        /// <summary>
        /// Reads one header without a transaction. When ObtenerAsiento returns false, the blank
        /// record created here is returned with no MsgError set, unlike ObtenerContador below,
        /// which copies the error.
        /// </summary>
        public TRegEncabezadoAsiento EncabezadoAsiento_Consulta(string pConexion, ParamFilter pParam)
        {
            TRegEncabezadoAsiento vRetorno = new TRegEncabezadoAsiento();
            try
            {
                _EncabezadoAsiento = new Contabilidad.TEncabezadoAsiento(_Transaccion.Conexion);
                if (ValidarConexion(pConexion))
                {
                    if (_EncabezadoAsiento.ObtenerAsiento(pParam))
                    {
                        vRetorno = _EncabezadoAsiento.Cols;
                    }
                }
                else
                {
                    vRetorno = new TRegEncabezadoAsiento { MsgError = "Conexión inválida" };
                }
                // Closed only on the normal path; the catch returns without closing.
                _Transaccion.Conexion.Close();
                return vRetorno;
            }
            catch (Exception ex)
            {
                vRetorno = new TRegEncabezadoAsiento { MsgError = ex.Message };
                Mensajes.Metodos.Save_Msg(this, ex.Message, "EncabezadoAsiento_Consulta");
                return vRetorno;
            }
        }

        /// <summary>
        /// Asks the data layer for the counter record of pNombre for the company and date. On a
        /// false result, the blank record is returned carrying the data layer's MsgError.
        /// </summary>
        public TRegEncabezadoAsiento EncabezadoAsiento_ObtenerContador(string pConexion, int pEmpresa, DateTime pFecha, string pNombre)
        {
            TRegEncabezadoAsiento vRetorno = new TRegEncabezadoAsiento();
            try
            {
                _EncabezadoAsiento = new Contabilidad.TEncabezadoAsiento(_Transaccion.Conexion);
                if (ValidarConexion(pConexion))
                {
                    if (_EncabezadoAsiento.ObtenerContador(pEmpresa, pFecha, pNombre))
                    {
                        vRetorno = _EncabezadoAsiento.Cols;
                    }
                    else
                    {
                        vRetorno.MsgError = _EncabezadoAsiento.MsgError;
                    }
                }
                else
                {
                    vRetorno = new TRegEncabezadoAsiento { MsgError = "Conexión inválida" };
                }
                _Transaccion.Conexion.Close();
                return vRetorno;
            }
            catch (Exception ex)
            {
                vRetorno = new TRegEncabezadoAsiento { MsgError = ex.Message };
                Mensajes.Metodos.Save_Msg(this, ex.Message, "EncabezadoAsiento_ObtenerContador");
                return vRetorno;
            }
        }

        /// <summary>
        /// Returns the data layer's list on success. On failure it returns a one-item list whose
        /// only element carries MsgError, so callers tell an error from a real result by checking
        /// MsgError, not by Count.
        /// </summary>
        public List<TRegEncabezadoAsiento> EncabezadoAsientos_Listar(string pConexion, ParamFilter pParam)
        {
            List<TRegEncabezadoAsiento> vRetorno = new List<TRegEncabezadoAsiento>();
            try
            {
                _EncabezadoAsiento = new Contabilidad.TEncabezadoAsiento(_Transaccion.Conexion);
                if (ValidarConexion(pConexion))
                {
                    if (_EncabezadoAsiento.Listar(pParam))
                    {
                        vRetorno = _EncabezadoAsiento.ColsList;
                    }
                    else
                    {
                        vRetorno.Add(new TRegEncabezadoAsiento { MsgError = _EncabezadoAsiento.MsgError });
                    }
                }
                else
                {
                    vRetorno = new List<TRegEncabezadoAsiento> { new TRegEncabezadoAsiento { MsgError = "Conexión inválida" } };
                }
                _Transaccion.Conexion.Close();
                return vRetorno;
            }
            catch (Exception ex)
            {
                vRetorno = new List<TRegEncabezadoAsiento> { new TRegEncabezadoAsiento { MsgError = ex.Message } };
                Mensajes.Metodos.Save_Msg(this, ex.Message, "EncabezadoAsientos_Listar");
                return vRetorno;
            }
        }


        /// <summary>
        /// Same contract as EncabezadoAsientos_Listar, but filtered through Listar_Cuenta; errors
        /// are logged under the EncabezadoAsientos_Listar label.
        /// </summary>
        public List<TRegEncabezadoAsiento> EncabezadoAsientos_Listar_Cuenta(string pConexion, ParamFilter pParam)
        {
            List<TRegEncabezadoAsiento> vRetorno = new List<TRegEncabezadoAsiento>();
            try
            {
                _EncabezadoAsiento = new Contabilidad.TEncabezadoAsiento(_Transaccion.Conexion);
                if (ValidarConexion(pConexion))
                {
                    if (_EncabezadoAsiento.Listar_Cuenta(pParam))
                    {
                        vRetorno = _EncabezadoAsiento.ColsList;
                    }
                    else
                    {
                        vRetorno.Add(new TRegEncabezadoAsiento { MsgError = _EncabezadoAsiento.MsgError });
                    }
                }
                else
                {
                    vRetorno = new List<TRegEncabezadoAsiento> { new TRegEncabezadoAsiento { MsgError = "Conexión inválida" } };
                }
                _Transaccion.Conexion.Close();
                return vRetorno;
            }
            catch (Exception ex)
            {
                vRetorno = new List<TRegEncabezadoAsiento> { new TRegEncabezadoAsiento { MsgError = ex.Message } };
                Mensajes.Metodos.Save_Msg(this, ex.Message, "EncabezadoAsientos_Listar");
                return vRetorno;
            }
        }
        /// <summary>
        /// Reports whether any entry references the account in pParam. It returns a fixed message
        /// when at least one row comes back, an empty string when none does, or the error text when
        /// the listing fails.
        /// </summary>
        public string EncabezadoAsientos_Existe_Cuenta(string pConexion, ParamFilter pParam)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string vRetorno = "";

                if (ValidarConexion(pConexion))
                {
                    _EncabezadoAsiento = new Contabilidad.TEncabezadoAsiento(_Transaccion.Conexion);

                    if (!_EncabezadoAsiento.Listar_Cuenta(pParam))
                    {
                        _Transaccion.RollBack();
                        return vRetorno = _EncabezadoAsiento.MsgError;
                    }

                    // A non-empty return means either entries exist or an error occurred; both
                    // block the caller the same way.
                    vRetorno = _EncabezadoAsiento.ColsList.Count > 0 ? "Hay Asientos asociados a la cuenta" : "";
                }
                else
                {
                    _Transaccion.RollBack();
                    return vRetorno = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return vRetorno;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();

                Mensajes.Metodos.Save_Msg(this, ex.Message, "EncabezadoAsientos_Existe_Cuenta");
                return ex.Message;
            }
        }


        
        #endregion

        /// <summary>
        /// Función que retorna un valor booleano que verifica si el módulo se encuentra cerrado
        /// </summary>
        public bool EstaCerrado(string pCual, TRegEmpresas regEmpresas, ref List<TRegMsjError> pErrores)
        {
            // A module counts as closed when its latest monthly closing date is on or after the
            // company's Periodo. Each failing module adds one row (company name, module code, "No
            // se encuentra cerrado") to pErrores. An unrecognized pCual returns false and adds no
            // row.
            bool result = false;
            string tipo = "Mensual";

            switch (pCual)
            {
                case "LD_BANCOS":
                    {
                        // Runs on the shared connection without starting a transaction of its own.
                        Bancos.TCBCierres objBancos = new Bancos.TCBCierres(_Transaccion.Conexion);
                        objBancos.Cols.empresa = regEmpresas.ID;
                        objBancos.Cols.tipo = tipo;
                        objBancos.ObtenerUltimaFechaCierre();
                        if (objBancos.Cols.fecha >= regEmpresas.Periodo)
                        {
                            result = true;
                        }
                        else
                        {
                            var item = new TRegMsjError { Campo1 = regEmpresas.Nombre, Campo2 = pCual, Campo3 = "No se encuentra cerrado" };
                            pErrores.Add(item);
                        }
                        break;
                    }
                case "LD_CUENTASPORCOBRAR":
                    {
                        CuentasPorCobrar.TCXCCierres objCxC = new CuentasPorCobrar.TCXCCierres(_Transaccion.Conexion);
                        objCxC.Cols.Empresa = regEmpresas.ID;
                        objCxC.Cols.Tipo = tipo;
                        objCxC.ObtenerUltimaFechaCierre();
                        if (objCxC.Cols.Fecha >= regEmpresas.Periodo)
                        {
                            result = true;
                        }
                        else
                        {
                            var item = new TRegMsjError { Campo1 = regEmpresas.Nombre, Campo2 = pCual, Campo3 = "No se encuentra cerrado" };
                            pErrores.Add(item);
                        }
                        break;
                    }
                case "LD_CUENTASPORPAGAR":
                    {
                        CuentasPorPagar.TCXPCierres objCxP = new CuentasPorPagar.TCXPCierres(_Transaccion.Conexion);
                        objCxP.Cols.Empresa = regEmpresas.ID;
                        objCxP.Cols.Tipo = tipo;
                        objCxP.ObtenerUltimaFechaCierre();
                        if (objCxP.Cols.Fecha >= regEmpresas.Periodo)
                        {
                            result = true;
                        }
                        else
                        {
                            var item = new TRegMsjError { Campo1 = regEmpresas.Nombre, Campo2 = pCual, Campo3 = "No se encuentra cerrado" };
                            pErrores.Add(item);
                        }
                        break;
                    }
                // Payroll is judged per active payroll type, and all of them must have FechaDesde
                // on or after Periodo. The loop stops at the first failing type, so at most one
                // error row is added.
                case "LD_PLANILLAS":
                    {
                        _TipoPlanilla = new Planillas.TTipoPlanilla(_Transaccion.Conexion);
                        _TipoPlanilla.Cols.Empresa = regEmpresas.ID;
                        _TipoPlanilla.Cols.Estado = "A";
                        _TipoPlanilla.ObtenerUltimaFechaCierre();
                        // With no active payroll types the loop never runs, so result stays false
                        // and no error row is added.
                        foreach (TRegTipoPlanilla derp in _TipoPlanilla.ColsList)
	                    {
		                    if (derp.FechaDesde >= regEmpresas.Periodo)
		                    {
                                result = true;
		                    }
		                    else
		                    {
                                var item = new TRegMsjError { Campo1 = regEmpresas.Nombre, Campo2 = pCual, Campo3 = "No se encuentra cerrado" };
                                pErrores.Add(item);
                                result = false;
		                    }
	                        if (result == false)
	                        {
	                            break;
	                        }
	                    }
                        break;
                    }
                case "LD_ACTIVOS":
                    {
                        // Unlike the other modules, no closing type is set before the query.
                        ActivosFijos.TAFCierre objAct = new ActivosFijos.TAFCierre(_Transaccion.Conexion);
                        objAct.Cols.Empresa = regEmpresas.ID;
                        objAct.ObtenerUltimaFechaCierre();
                        if (objAct.Cols.Fecha >= regEmpresas.Periodo)
                        {
                            result = true;
                        }
                        else
                        {
                            var item = new TRegMsjError { Campo1 = regEmpresas.Nombre, Campo2 = pCual, Campo3 = "No se encuentra cerrado" };
                            pErrores.Add(item);
                        }
                        break;
                    }
                default:
                    break;
            }
            return result;
        }


        /// <summary>
        /// Builds the counter name from the entry type's name plus a month suffix and returns the
        /// next number for it. For a type named "CD", a monthly type in month 3 gives "CD_03", and
        /// a non-monthly type always gives "CD_00". A lookup error on the type throws.
        /// </summary>
        public int GenereNumero(string pConexion, int pEmpresa, int Tipo, DateTime Fecha)
        {
            string vCadena = "";
            int Numero = 0;
            _TipoAsientos = new Contabilidad.TTipoAsientos(_Transaccion.Conexion);
            TRegTipoAsientos vRegTA = new TRegTipoAsientos();
            _TipoAsientos.Cols.ID = Tipo;
            _TipoAsientos.Cols.Empresa = pEmpresa;
            _TipoAsientos.ListKey();
            vRegTA = _TipoAsientos.Cols;
            // Treats a null MsgError the same as an empty one, meaning the type was found.
            if ((vRegTA.MsgError ?? "") == "")
            {
                vCadena = vRegTA.Nombre;
                if (vRegTA.Mensual)
                    vCadena += "_" + Fecha.Month.ToString().PadLeft(2, '0');
                else
                    vCadena += "_00";

                Numero = SiguienteContador(pConexion, pEmpresa, vCadena, Fecha);
            }
            else
            {
                throw new Exception(vRegTA.MsgError);
            }

            return Numero;
        }
        /// <summary>
        /// Expects _EncabezadoAsiento to already hold the original header loaded by ObtenerAsiento.
        /// It reuses that record, overwriting number, status, description and modifying user, saves
        /// it, and returns the id left in Cols afterwards, which the caller uses as the new entry's
        /// id.
        /// </summary>
        public int GenerarEncabezado(string pConexion, int pEmpresa, int pAsiento, DateTime pFecha, string pUsuario)
        {
            //************** Aca va la logica para generar el nuevo numero de asiento y
            //************** actualizar los contadores correspondientes
            int vIdAsientoNuevo = pAsiento;
            _Empresas = new Planillas.TEmpresas(_Transaccion.Conexion);
            TRegEmpresas vRegEm = new TRegEmpresas();
            // A company lookup error throws before any counter is consumed.
            vRegEm = _Empresas.ListKey(pEmpresa);
            if ((vRegEm.MsgError ?? "") != "")
            {
                throw new Exception(vRegEm.MsgError);
            }
            // The number is drawn for the company's current Periodo. SiguienteContador replaces
            // _Contabilidad, so the next line writes onto that new instance.
            int vContador = GenereNumero(pConexion, pEmpresa, _EncabezadoAsiento.Cols.Tipo, vRegEm.Periodo);
            _Contabilidad.Cols.Nombre = "ASIENTOS";
            _EncabezadoAsiento.Cols.Numero =  vContador;
            // The new entry is saved with status 2, while ReversarAsiento only reverses entries in
            // status 3.
            _EncabezadoAsiento.Cols.Estado = 2;
            _EncabezadoAsiento.Cols.Descripcion = "Asiento generado como reversión automática del asiento " + _EncabezadoAsiento.Cols.pNumero;
            _EncabezadoAsiento.Cols.Usuario_Modifica = pUsuario;

            if (_EncabezadoAsiento.Guardar() == false)
            {
                throw new Exception(_EncabezadoAsiento.MsgError);
            }
            vIdAsientoNuevo = _EncabezadoAsiento.Cols.id;
            return vIdAsientoNuevo;
        }
        /// <summary>
        /// Copies every detail line of entry pViejo onto entry pNuevo. Each line is saved with the
        /// same values except Asiento. _DetalleAsiento must already exist, and the first failed
        /// save throws.
        /// </summary>
        public void GenerarLineas(int pNuevo, int pViejo)
        {
          
            _DetalleAsiento.AsientoDetalle_Listar(pViejo);
            foreach(TRegDetalleAsiento vLinea in _DetalleAsiento.ColsList)
            {
                _DetalleAsiento.Cols = vLinea;
                _DetalleAsiento.Cols.Asiento = pNuevo;
                if (_DetalleAsiento.Guardar() == false)
                {
                    throw new Exception(_DetalleAsiento.MsgError);
                }
            }
        }
        /// <summary>
        /// Header before lines: GenerarLineas needs the id that GenerarEncabezado returns.
        /// </summary>
        public void GenerarAsiento(string pConexion, int pEmpresa, int pAsiento, DateTime pFecha, string pUsuario)
        {
            #region NUEVA_LOGICA-2015
            #region PAL_MOMENTO
            int vIdAsientoNuevo = GenerarEncabezado(pConexion, pEmpresa, pAsiento, pFecha, pUsuario);
            GenerarLineas(vIdAsientoNuevo, pAsiento);
            #endregion PAL_MOMENTO
            #endregion

        }
        /// <summary>
        /// Saves each line under IdAsiento and stops at the first failure. Lines already saved are
        /// not removed here; the caller's transaction rollback undoes them. An empty list returns
        /// true.
        /// </summary>
        public bool GuardarAsientoDetalle(int IdAsiento, List<TRegDetalleAsiento> ListaDetalle)
        {
            bool vResult = true;
            // Replaces the shared _DetalleAsiento field, so later users of that field see this new
            // instance.
            _DetalleAsiento = new Contabilidad.TDetalleAsiento(_Transaccion.Conexion);
            foreach (TRegDetalleAsiento vDetalleAsiento in ListaDetalle)
            {
                _DetalleAsiento.Cols = vDetalleAsiento;
                _DetalleAsiento.Cols.Asiento = IdAsiento;
                if (_DetalleAsiento.Guardar() == false)
                {
                    vResult = false;
                    break;
                }
            }
            return vResult;
        }

        /// <summary>
        /// Same pattern as GuardarAsientoDetalle for template lines. It stops at the first failed
        /// save, returns true for an empty list, and leaves undoing earlier saves to the caller's
        /// transaction.
        /// </summary>
        public bool GuardarDetallePlantilla(int IdPlantilla, List<TRegDetallePlantillas> ListaDetalle)
        {
            bool vResult = true;
            _DetallePlantillas = new Contabilidad.TDetallePlantillas(_Transaccion.Conexion);
            foreach (TRegDetallePlantillas vDetalleP in ListaDetalle)
            {
                _DetallePlantillas.Cols = vDetalleP;
                _DetallePlantillas.Cols.Plantilla = IdPlantilla;
                if (_DetallePlantillas.Guardar() == false)
                {
                    vResult = false;
                    break;
                }
            }
            return vResult;
        }

        /// <summary>
        /// Stamps the user into every audit field of the loaded header and calls
        /// ModificarAsientoDesaplicar. It then runs the bulk apply (pAplica true) or un-apply
        /// (false) for the company and date. Both _EncabezadoAsiento and _Contabilidad must already
        /// be created, and either failure throws.
        /// </summary>
        public void AplicacionDetalleAsientoMasivo(int pEmpresa, DateTime pFecha, bool pAplica, string pUsuario)
        {
            _EncabezadoAsiento.Cols.AplicadoX = pUsuario;
            _EncabezadoAsiento.Cols.DigitadoX = pUsuario;
            _EncabezadoAsiento.Cols.Modificado = pUsuario;
            _EncabezadoAsiento.Cols.Reversado = pUsuario;
            if (_EncabezadoAsiento.ModificarAsientoDesaplicar(pAplica) == false)
            {
                throw new Exception(_EncabezadoAsiento.MsgError);
            }

            _Contabilidad.Cols.Empresa = pEmpresa;
            _Contabilidad.Cols.Fecha = pFecha;
            _Contabilidad.Cols.Aplica = pAplica;
            _Contabilidad.Cols.Usuario = pUsuario;

            if (_Contabilidad.AplicarAsientoMasivo() == false)
            {
                throw new Exception(_Contabilidad.MsgError);
            }
        }

        /// <summary>
        /// Runs in a fixed order: record the entry list through _EncabezadoAsientoMayoriza, verify
        /// it, un-apply with pAplica false, then remove the recorded list with Eliminar. A failed
        /// removal throws so the caller rolls back. From ReversarAsiento, pListaAsiento holds a
        /// single id as text.
        /// </summary>
        public void DesaplicarAsiento(string pListaAsiento, int pEmpresa, DateTime pFecha, string pUsuario)
        {
            _EncabezadoAsientoMayoriza.GuardarMasivo(pListaAsiento);
            VerificarAsientoMasivo(pListaAsiento, false, pFecha);
            AplicacionDetalleAsientoMasivo(pEmpresa, pFecha, false, pUsuario);

            if (_EncabezadoAsientoMayoriza.Eliminar() == false)
            {
                throw new Exception(_EncabezadoAsientoMayoriza.MsgError);
            }
        }



        /// <summary>
        /// Returns true when any account used by the entry has at least one child account in the
        /// catalog. Lines are grouped by account so each account is checked once. A failed detail
        /// listing or a catalog lookup error throws.
        /// </summary>
        public bool ValidarAsientos(string pConexion, int pAsiento, int pEmpresa)
        {
            TPlanilla vPlanilla = new TPlanilla();
            bool vExiste = false;
            int vCuenta;
            TRegCatalogo vRegCatalogo = new TRegCatalogo();
            string vCuentaPadre;
            if (_DetalleAsiento.AsientoDetalle_Listar(pAsiento))
            {
                var vReporte = from p in _DetalleAsiento.ColsList
                               group p by p.Cuenta into pg
                               select pg;
                foreach (IGrouping<int, TRegDetalleAsiento> x in vReporte)
                {
                    vCuenta = x.Key;
                    vRegCatalogo = new TRegCatalogo();
                    vRegCatalogo = vPlanilla.Catalogo_Consulta(pConexion, pEmpresa, vCuenta);
                    if ((vRegCatalogo.MsgError ?? "") != "")
                    {
                        throw new Exception(vRegCatalogo.MsgError);
                    }
                    // Builds the child key as the account's Padres plus its ID padded to six
                    // digits. For example, Padres "000001" and ID 45 give "000001000045", and rows
                    // whose Padres equals that key count as children.
                    vCuentaPadre = vRegCatalogo.Padres + vRegCatalogo.ID.ToString().PadLeft(6, '0');
                    List<TRegCatalogo> vListaAux = new List<TRegCatalogo>();
                    vListaAux = vPlanilla.Catalogo_Listar(pConexion, new ParamFilter { Padres = vCuentaPadre });
                    // Rows carrying MsgError are ignored, so a listing that returns only an error
                    // row counts as "no children". Once vExiste is true, it stays true.
                    vExiste = vExiste || vListaAux.Where(y => (y.MsgError ?? "") == "").ToList().Count != 0;
                }

            }
            else
            {
                throw new Exception(_DetalleAsiento.MsgError);
            }
            return vExiste;
        }

        /// <summary>
        /// Returns the last day of the twelve-month span starting at IniPeriodo's month; the day of
        /// the month is ignored. Month 1 gives December 31 of the same year. Month 4 gives the
        /// first of month 4 in the next year minus one day, which is the last day of month 3.
        /// </summary>
        public DateTime ObtenerFinPeriodo(DateTime IniPeriodo)
        {
            DateTime vFinPeriodo = new DateTime(1900, 1, 1);
            if (IniPeriodo.Month == 1)
            {
                vFinPeriodo = new DateTime((IniPeriodo.Year), 12, 31);
            }
            else
            {
                vFinPeriodo = new DateTime(IniPeriodo.Year+1, IniPeriodo.Month, 1).AddDays(-1);
            }

            return vFinPeriodo;

        }

        /// <summary>
        /// BuscarFronteras fills the fiscal-year bounds for pFecha, and only the start is passed
        /// on. The counter is identified by name, company and fiscal-year start. The returned
        /// Numero is whatever the data layer yields.
        /// </summary>
        public int SiguienteContador(string pConexion, int pEmpresa, string pNombre, DateTime pFecha)
        {
            DateTime vInicioEjercicio = new DateTime(1900, 1, 1);
            DateTime vFinEjercicio = new DateTime(1900, 1, 1);
            BuscarFronteras(pConexion, pEmpresa, pFecha, ref vInicioEjercicio, ref vFinEjercicio);
            // Replaces the shared _Contabilidad field with a new instance on the transaction's
            // connection.
            _Contabilidad = new Contabilidad.TContabilidad(_Transaccion.Conexion);
            _Contabilidad.Cols.Nombre = pNombre;
            _Contabilidad.Cols.Empresa = pEmpresa;
            _Contabilidad.Cols.Inicio = vInicioEjercicio;
            TRegContabilidad regCont = new TRegContabilidad();
            regCont = _Contabilidad.ObtenerSiguienteContadorAsiento();
            return regCont.Numero;
        }
        /// <summary>
        /// Two paths. With pDesaplicar the entry is un-applied through DesaplicarAsiento. Otherwise
        /// a reversing entry is generated only when no account has child accounts, the entry is not
        /// in use, and its status is 3. Any other case ends in a commit with an empty return.
        /// </summary>
        public string ReversarAsiento(string pConexion, int pEmpresa, int pAsiento, bool pDesaplicar, DateTime pFecha, string pUsuario)
        {
            string vRetorno = "";
            string vAsiento = pAsiento.ToString();
            try
            {
                _Transaccion.BeginTransaction();
                // The helper methods below read these four fields, so they must be created here,
                // on the transaction's connection, before any of them runs.
                _EncabezadoAsiento = new Contabilidad.TEncabezadoAsiento(_Transaccion.Conexion);
                _DetalleAsiento = new Contabilidad.TDetalleAsiento(_Transaccion.Conexion);
                _Contabilidad = new Contabilidad.TContabilidad(_Transaccion.Conexion);
                _EncabezadoAsientoMayoriza = new Contabilidad.TEncabezadoAsientoMayoriza(_Transaccion.Conexion);

                if (ValidarConexion(pConexion))
                {

                    if (pDesaplicar)
                    {
                        DesaplicarAsiento(vAsiento, pEmpresa, pFecha, pUsuario);
                    }
                    else
                    {
                        // When ValidarAsientos returns true, nothing is generated and the method
                        // still commits and returns an empty string.
                        if (!ValidarAsientos(pConexion, pAsiento, pEmpresa))
                        {
                            if (_EncabezadoAsiento.ObtenerAsiento(new ParamFilter { Id = pAsiento, Empresa = pEmpresa }))
                            {
                                if (_EncabezadoAsiento.Cols.Utilizado == false)
                                {
                                    // Entries in any status other than 3 are skipped without an
                                    // error.
                                    if (_EncabezadoAsiento.Cols.Estado == 3)
                                    {
                                        GenerarAsiento(pConexion, pEmpresa, pAsiento, pFecha, pUsuario);
                                    }
                                }
                                else
                                {
                                    throw new Exception("Error, El Asiento esta Utilizado por otro Usuario");
                                }
                            }
                            else
                            {
                                throw new Exception(_EncabezadoAsiento.MsgError);
                            }
                        }
                    }
                }
                else
                {
                    // Unlike the other methods, an invalid connection is thrown, so it is rolled
                    // back in the catch and logged through Save_Msg.
                    throw new Exception("Conexión inválida");
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                vRetorno = ex.Message;
                Mensajes.Metodos.Save_Msg(this, ex.Message, "ReversarAsiento");
            }
            // An empty string means the operation committed; otherwise it holds the error message
            // after rollback.
            return vRetorno;
        }
    }
}

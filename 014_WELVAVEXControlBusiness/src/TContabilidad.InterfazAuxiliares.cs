/*
 * Business-layer wrappers over the data classes for template headers, auxiliary-interface records,
 * closed months and reconciliation modules, plus one routine that copies a payroll accounting
 * entry into auxiliary-interface rows and sets the entry's state. Each public method checks
 * pConexion with ValidarConexion before running any query or write, and builds its data object on
 * the shared _Transaccion connection. That object is stored in an instance field that the next
 * call replaces. Reads run without a transaction and close the connection on their normal path.
 * Writes open a transaction before the connection check, roll it back on any failure and commit
 * only when every step succeeded. Each method catches exceptions and reports them in-band, as a
 * record or list element carrying MsgError or as the returned string, and also passes the message
 * to Metodos.Save_Msg with a tag naming the operation.
 */
using System;
using System.Collections.Generic;
using WELVAVEX.AccesoTablas;
using WELVAVEX.Contabilidad;
using WELVAVEX.Planillas;
using WELVAVEX.Generales;
using WELVAVEX.Mensajes;

namespace WELVAVEX.ControlBusiness
{
    public partial class TContabilidad : TControlBusiness
    {
        /// <summary>
        /// Returns the template headers that match pParam. On a data-layer failure or a rejected
        /// connection the result is a one-element list whose only record has MsgError set, so
        /// callers must check MsgError on the returned records and not just whether the list is
        /// empty.
        /// </summary>
        public List<TRegEncaPlantillas> EncaPlantillas_Listar(string pConexion, ParamFilter pParam)
        {
            List<TRegEncaPlantillas> vCols = new List<TRegEncaPlantillas>();

            try
            {
                // The data object is built before the connection check, so it exists on both
                // branches. It is bound to _Transaccion.Conexion, the same connection that is
                // closed after either branch.
                _EncaPlantillas = new TEncaPlantillas(_Transaccion.Conexion);
                if (ValidarConexion(pConexion))
                {
                    if (_EncaPlantillas.EncaPlantillas_Listar(pParam))
                        vCols = _EncaPlantillas.ColsList;
                    else
                    {
                        // Failure is reported in-band: a blank record carrying only the data
                        // layer's MsgError is appended to the still-empty list.
                        TRegEncaPlantillas vReg = new TRegEncaPlantillas();
                        vReg.MsgError = _EncaPlantillas.MsgError;
                        vCols.Add(vReg);
                    }
                }
                else
                {
                    TRegEncaPlantillas vReg = new TRegEncaPlantillas();
                    vReg.MsgError = "Conexión inválida";
                    vCols = (new List<TRegEncaPlantillas>() { vReg });
                }
                // Close runs after both the success branch and the invalid-connection branch,
                // because neither returns early.
                _Transaccion.Conexion.Close();
                return vCols;
            }
            catch (Exception e)
            {
                // An exception yields the same one-record shape as the other failures, with the
                // exception text as MsgError, and the text is also logged.
                TRegEncaPlantillas vReg = new TRegEncaPlantillas();
                vReg.MsgError = e.Message;
                vCols = (new List<TRegEncaPlantillas>() { vReg });
                Metodos.Save_Msg(this, e.Message, "EncaPlantillas_Listar");
                return vCols;
            }
        }

        /// <summary>
        /// Same flow and error shape as EncaPlantillas_Listar, but the query is driven by pEmpresa
        /// and pPeriodo instead of a ParamFilter.
        /// </summary>
        public List<TRegEncaPlantillas> EncaPlantillas_ListarPlantillasRecurentesNoUsadas(string pConexion, int pEmpresa, DateTime pPeriodo)
        {
            List<TRegEncaPlantillas> vCols = new List<TRegEncaPlantillas>();

            try
            {
                _EncaPlantillas = new TEncaPlantillas(_Transaccion.Conexion);
                if (ValidarConexion(pConexion))
                {
                    if (_EncaPlantillas.EncaPlantillas_ListarPlantillasRecurentesNoUsadas(pEmpresa, pPeriodo))
                    { 
                        vCols = _EncaPlantillas.ColsList;
                    }                        
                    else
                    {
                        TRegEncaPlantillas vReg = new TRegEncaPlantillas();
                        vReg.MsgError = _EncaPlantillas.MsgError;
                        vCols.Add(vReg);
                    }
                }
                else
                {
                    TRegEncaPlantillas vReg = new TRegEncaPlantillas();
                    vReg.MsgError = "Conexión inválida";
                    vCols = (new List<TRegEncaPlantillas>() { vReg });
                }
                _Transaccion.Conexion.Close();
                return vCols;
            }
            catch (Exception e)
            {
                TRegEncaPlantillas vReg = new TRegEncaPlantillas();
                vReg.MsgError = e.Message;
                vCols = (new List<TRegEncaPlantillas>() { vReg });
                // The log tag is the one EncaPlantillas_Listar also uses, so log entries from both
                // methods look alike.
                Metodos.Save_Msg(this, e.Message, "EncaPlantillas_Listar");
                return vCols;
            }
        }

        /// <summary>
        /// Deletes the template header whose ID is pID inside a transaction. Returns an empty
        /// string on success, or else the data layer's MsgError, the invalid-connection text, or
        /// the exception message; callers tell success from failure only by whether the string is
        /// empty.
        /// </summary>
        public string EncaPlantillas_Eliminar(string pConexion, int pID)
        {
            try
            {
                // The transaction starts before the connection check, which is why the
                // invalid-connection branch must roll back as well.
                _Transaccion.BeginTransaction();
                string vMsg = "";
                if (ValidarConexion(pConexion))
                {
                    _EncaPlantillas = new TEncaPlantillas(_Transaccion.Conexion);
                    // Only ID is filled in on the fresh data object before the delete; the true
                    // argument is passed to Eliminar unchanged.
                    _EncaPlantillas.Cols.ID = pID;
                    if (!_EncaPlantillas.Eliminar(true))
                    {
                        _Transaccion.RollBack();
                        return vMsg = _EncaPlantillas.MsgError;
                    }                      
                }
                else
                {
                    _Transaccion.RollBack();
                    return vMsg = "Conexión inválida";
                }
                // Commit is reached only when the connection was valid and the delete succeeded;
                // every earlier exit has already rolled back.
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return vMsg;
            }
            catch (Exception e)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, e.Message, "EncaPlantillas_Eliminar ");
                return e.Message;
            }
        }

        /// <summary>
        /// Loads one template header by ID. When ListKey returns false, the caller gets the fresh
        /// record created at the top with MsgError left unset, so a row that is not found cannot be
        /// told apart from an empty record by MsgError alone.
        /// </summary>
        public TRegEncaPlantillas EncaPlantillas_Consulta(string pConexion, int pPlantilla)
        {
            TRegEncaPlantillas vReg = new TRegEncaPlantillas();

            try
            {
                _EncaPlantillas = new TEncaPlantillas(_Transaccion.Conexion);
                if (ValidarConexion(pConexion))
                {
                    _EncaPlantillas.Cols.ID = pPlantilla;
                    if (_EncaPlantillas.ListKey())
                    {
                        vReg = _EncaPlantillas.Cols;
                    }
                }
                else
                {
                    TRegEncaPlantillas vReg1 = new TRegEncaPlantillas();
                    vReg1.MsgError = "Conexión inválida";
                    vReg = vReg1;
                }
                _Transaccion.Conexion.Close();
                return vReg;
            }
            catch (Exception e)
            {
                TRegEncaPlantillas vReg1 = new TRegEncaPlantillas();
                vReg1.MsgError = e.Message;
                vReg = vReg1;
                Metodos.Save_Msg(this, e.Message, "EncaPlantillas_Consulta");
                return vReg;
            }
        }

        /// <summary>
        /// Updates a template header and replaces its detail lines in one transaction. The header
        /// is modified first, then the detail object keyed only by Plantilla is deleted, then
        /// pListaDetalle is written through GuardarDetallePlantilla. Returns the header ID as text
        /// on success, or an error message otherwise.
        /// </summary>
        public string EncaPlantillas_Modificar(string pConexion, TRegEncaPlantillas pEncaPlantillas, List<TRegDetallePlantillas> pListaDetalle)
        {
            try
            {
                // The detail object is created before BeginTransaction, but on the same connection
                // that the header object uses further down.
                _DetallePlantillas = new TDetallePlantillas(_Transaccion.Conexion);
                _Transaccion.BeginTransaction();
                string vMsg = "";
                if (ValidarConexion(pConexion))
                {
                    _EncaPlantillas = new TEncaPlantillas(_Transaccion.Conexion);
                    _EncaPlantillas.Cols = pEncaPlantillas;
                    // A failed header update returns at once, before any detail row is touched.
                    if (!_EncaPlantillas.Modificar()) 
                    {
                        _Transaccion.RollBack();
                        return vMsg = _EncaPlantillas.MsgError;
                    }
                    else 
                    {
                        // Only Plantilla is set on the detail record, and its value is the ID of
                        // the header just modified, so the delete that follows is scoped to this
                        // template.
                        _DetallePlantillas.Cols.Plantilla = _EncaPlantillas.Cols.ID;
                        if (_DetallePlantillas.Eliminar()) 
                        {
                            // Failures in the detail steps throw instead of returning. The catch
                            // block then rolls back and logs, and the rollback also undoes the
                            // header update that already succeeded.
                            if(!GuardarDetallePlantilla(_EncaPlantillas.Cols.ID, pListaDetalle))
                                throw new Exception("Ocurrió un error guardando el detalle de Plantilla");
                        }
                        else
                            throw new Exception(_DetallePlantillas.MsgError);
                        // The ID becomes the success message; for example, a header with ID 42
                        // returns "42".
                        vMsg = _EncaPlantillas.Cols.ID.ToString();
                    }                                               
                }
                else
                {
                    _Transaccion.RollBack();
                    return vMsg = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return vMsg;
            }
            catch (Exception e)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, e.Message, "EncaPlantillas_Modificar");
                return e.Message;
            }
        }

        /// <summary>
        /// Passes the whole record to the data layer's ModificarFechaAct in its own transaction. An
        /// empty string means success. Exceptions are logged under the EncaPlantillas_Modificar
        /// tag.
        /// </summary>
        public string EncaPlantillas_ModificarFechaAct(string pConexion, TRegEncaPlantillas pEncaPlantillas)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string vMsg = "";
                if (ValidarConexion(pConexion))
                {
                    _EncaPlantillas = new TEncaPlantillas(_Transaccion.Conexion);
                    _EncaPlantillas.Cols = pEncaPlantillas;
                    if (!_EncaPlantillas.ModificarFechaAct())
                    {
                        _Transaccion.RollBack();
                        return vMsg = _EncaPlantillas.MsgError;
                    }
                    else
                    {
                        vMsg = "";
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return vMsg = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return vMsg;
            }
            catch (Exception e)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, e.Message, "EncaPlantillas_Modificar");
                return e.Message;
            }
        }

        /// <summary>
        /// Handles the payroll entry identified by company, payroll type, payroll number, month and
        /// year. When the general settings have ExportarSAP set, it first writes an
        /// auxiliary-interface header, bulk-inserts its detail rows and flags the header as
        /// finished; in every case it then sets the entry's Estado. All steps share one
        /// transaction, so any failing step rolls back everything written before it. Returns an
        /// empty string on success, else an error message.
        /// </summary>
        public string GenerarAsientosIntAux(string pConexion, int pEmpresa, 
                                           int pTipoPlanilla, int pNumNomina, int pMes,
                                           int pAno, int pTipoAsiento, int pModulo)
        {
            try
            {   
                // The transaction is opened before the connection check, so the invalid-connection
                // branch at the end must roll it back.
                _Transaccion.BeginTransaction();
                string vMsg = "";
                _Asiento = new TAsiento(_Transaccion.Conexion);
                _AsientoDeta = new TAsientoDeta(_Transaccion.Conexion);
                _TipoPlanilla = new TTipoPlanilla(_Transaccion.Conexion);
                _DatosGral = new TDatosGenerales(_Transaccion.Conexion);
                int vCuantos = 0;
                string vDescrip = "";
                // vIDAux stays -1 until the interface header is saved. It then holds the header's
                // key, which links the bulk detail rows to that header.
                int vIDAux = -1;
                ParamFilter vParam = new ParamFilter();
                
                if (ValidarConexion(pConexion))
                {
                    // Loads the general settings; their ExportarSAP flag chooses both whether the
                    // export branch runs and which Estado is written at the end.
                    _DatosGral.ListKey();
                    // These keys identify the entry for the ModificarEstado call at the end when
                    // ExportarSAP is false. The export branch replaces _Asiento with a fresh
                    // instance that is keyed the same way and then loaded.
                    _Asiento.Cols.Empresa = pEmpresa;
                    _Asiento.Cols.TipoPlanilla = pTipoPlanilla;
                    _Asiento.Cols.NumNomina = pNumNomina;
                    _Asiento.Cols.Mes = pMes;
                    _Asiento.Cols.Ano = pAno;
                    if (_DatosGral.Cols.ExportarSAP)
                    {
                        _Asiento = new TAsiento(_Transaccion.Conexion);
                        _Asiento.Cols.Empresa = pEmpresa;
                        _Asiento.Cols.TipoPlanilla = pTipoPlanilla;
                        _Asiento.Cols.NumNomina = pNumNomina;
                        _Asiento.Cols.Mes = pMes;
                        _Asiento.Cols.Ano = pAno;
                        // ListKey loads the entry; the Desde, Hasta, NumNomina and
                        // ConsecutivoUnico values read below come from this load. A failed lookup
                        // aborts the whole run with the data layer's message.
                        if (!_Asiento.ListKey())
                        {
                            _Transaccion.RollBack();
                            return vMsg = _Asiento.MsgError;
                        }
                        // The payroll type is loaded only for its Descripcion, which goes into the
                        // header text.
                        _TipoPlanilla.Cols.Empresa = pEmpresa;
                        _TipoPlanilla.Cols.TipoPlanilla = pTipoPlanilla;
                        if (!_TipoPlanilla.ListKey())
                        {
                            _Transaccion.RollBack();
                            return vMsg = _TipoPlanilla.MsgError;
                        }
                        // For a payroll type described as "Mensual " and payroll number 7, this
                        // yields "Planilla: Mensual Nomina #7, desde el " followed by Desde, then
                        // ", hasta " followed by Hasta, both dates in dd/MM/yyyy form. A null
                        // Descripcion would throw on Trim, and the catch would roll back.
                        vDescrip = "Planilla: " + _TipoPlanilla.Cols.Descripcion.Trim() + " Nomina #" + _Asiento.Cols.NumNomina.ToString() + ", desde el " + _Asiento.Cols.Desde.ToString("dd/MM/yyyy") + ", hasta " + _Asiento.Cols.Hasta.ToString("dd/MM/yyyy");
                        _InterfazAuxiliares = new TInterfazAuxiliares(_Transaccion.Conexion);
                        _InterfazAuxiliares.Cols.Empresa = pEmpresa;
                        // ID is set to 0 before saving. After Guardar the code reads Cols.ID back
                        // and uses it as the new header's key.
                        _InterfazAuxiliares.Cols.ID = 0;
                        _InterfazAuxiliares.Cols.Tipo = pTipoAsiento;
                        // Fecha is taken from the local clock at the moment of the run, not from
                        // the payroll period.
                        _InterfazAuxiliares.Cols.Fecha = DateTime.Now;
                        _InterfazAuxiliares.Cols.Descripcion = vDescrip;
                        // The header is saved as unfinished and is switched to finished only after
                        // its detail rows are stored, inside the same transaction.
                        _InterfazAuxiliares.Cols.Terminado = false;
                        _InterfazAuxiliares.Cols.IdModulo = pModulo;
                        _InterfazAuxiliares.Cols.MsgError = "";
                        // Asiento_ID ties the interface header to the loaded entry through the
                        // entry's ConsecutivoUnico.
                        _InterfazAuxiliares.Cols.Asiento_ID = _Asiento.Cols.ConsecutivoUnico;
                        if (!_InterfazAuxiliares.Guardar())
                        {
                            _Transaccion.RollBack();
                            return vMsg = _InterfazAuxiliares.MsgError;
                        }
                        vIDAux = _InterfazAuxiliares.Cols.ID;
                        _AsientoDeta.Cols.Empresa = pEmpresa;
                        _AsientoDeta.Cols.TipoPlanilla = pTipoPlanilla;
                        _AsientoDeta.Cols.NumNomina = pNumNomina;
                        _AsientoDeta.Cols.Mes = pMes;
                        _AsientoDeta.Cols.Ano = pAno;
                        // ListarCat only gates the run: a failure rolls everything back, and the
                        // rows it loads are not read again in this method.
                        if (!_AsientoDeta.ListarCat())
                        {
                            _Transaccion.RollBack();
                            return vMsg = _AsientoDeta.MsgError;
                        }
                        TRegDetalleInterfazAuxiliares vRegDetA = new TRegDetalleInterfazAuxiliares();
                        _DetalleInterfazAuxiliares = new TDetalleInterfazAuxiliares(_Transaccion.Conexion);
                        // The filter carries the same five entry keys plus the new header ID, and
                        // this is the only input GuardarMasivo receives for building the detail
                        // rows.
                        vParam.Empresa = pEmpresa;
                        vParam.TipoPlanilla = pTipoPlanilla;
                        vParam.NumNomina = pNumNomina;
                        vParam.Mes = pMes;
                        vParam.Anno = pAno;
                        vParam.Id = vIDAux;

                        if (!_DetalleInterfazAuxiliares.GuardarMasivo(vParam))
                        {
                            _Transaccion.RollBack();
                            return vMsg = _DetalleInterfazAuxiliares.MsgError;
                        }

                        // Setting Terminado to true and calling ModificarTerminado is the last
                        // step of the export; a failure here still rolls back the header and the
                        // detail rows.
                        _InterfazAuxiliares.Cols.Terminado = true;
                        
                        if (!_InterfazAuxiliares.ModificarTerminado())
                        {
                            _Transaccion.RollBack();
                            return vMsg = _InterfazAuxiliares.MsgError;
                        }
                    }
                    // Estado becomes "S" when the export branch ran and "E" otherwise. In the
                    // non-export path, _Asiento is the instance keyed above, which was never
                    // loaded with ListKey.
                    _Asiento.Cols.Estado = _DatosGral.Cols.ExportarSAP ? "S" : "E";
                    if (!_Asiento.ModificarEstado())
                    {
                        _Transaccion.RollBack();
                        return vMsg = _Asiento.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return vMsg = "Conexión inválida";
                }
                // Commit makes the header, the detail rows, the finished flag and the new Estado
                // durable together.
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return vMsg;
            }
            catch (Exception e)
            {
                _Transaccion.RollBack();
                // Exceptions are logged under the tag "GenerarAsientos ", not under the method's
                // own name.
                Metodos.Save_Msg(this, e.Message, "GenerarAsientos ");
                return e.Message;
            }
        }

        /// <summary>
        /// Loads one auxiliary-interface header by the pair Empresa and ID. As with the other
        /// lookups here, a false ListKey returns a fresh record with MsgError unset.
        /// </summary>
        public TRegInterfazAuxiliares InterfazAuxiliares_Consulta(string pConexion, int pEmpresa, int pID)
        {
            TRegInterfazAuxiliares vReg = new TRegInterfazAuxiliares();

            try
            {
                _InterfazAuxiliares = new TInterfazAuxiliares(_Transaccion.Conexion);
                if (ValidarConexion(pConexion))
                {
                    _InterfazAuxiliares = new TInterfazAuxiliares(_Transaccion.Conexion);
                    _InterfazAuxiliares.Cols.Empresa = pEmpresa;
                    _InterfazAuxiliares.Cols.ID = pID;
                    if (_InterfazAuxiliares.ListKey())
                    {
                        vReg = _InterfazAuxiliares.Cols;
                    }
                }
                else
                {
                    vReg.MsgError = "Conexión inválida";
                }
                _Transaccion.Conexion.Close();
                return vReg;
            }
            catch (Exception e)
            {
                TRegInterfazAuxiliares vReg1 = new TRegInterfazAuxiliares();
                vReg1.MsgError = e.Message;
                vReg = vReg1;
                Metodos.Save_Msg(this, e.Message, "auxiliares_Consulta ");
                return vReg;
            }
        }

        /// <summary>
        /// Lists auxiliary-interface headers matching pParam. It uses the same convention as the
        /// template list: a failure becomes a single record carrying MsgError.
        /// </summary>
        public List<TRegInterfazAuxiliares> InterfazAuxiliares_Listar(string pConexion, ParamFilter pParam)
        {
            List<TRegInterfazAuxiliares> vCols = new List<TRegInterfazAuxiliares>();

            try
            {
                if (ValidarConexion(pConexion))
                {
                    _InterfazAuxiliares = new TInterfazAuxiliares(_Transaccion.Conexion);
                    if (_InterfazAuxiliares.Listar(pParam))
                        vCols = _InterfazAuxiliares.ColsList;
                    else
                    {
                        TRegInterfazAuxiliares vReg = new TRegInterfazAuxiliares();
                        vReg.MsgError = _InterfazAuxiliares.MsgError;
                        vCols.Add(vReg);
                    }
                }
                else
                {
                    TRegInterfazAuxiliares vReg = new TRegInterfazAuxiliares();
                    vReg.MsgError = "Conexión inválida";
                    vCols.Add(vReg);
                }
                _Transaccion.Conexion.Close();
                return vCols;
            }
            catch (Exception e)
            {
                _Transaccion.RollBack();
                // In this catch the error record is appended to vCols rather than replacing it. If
                // the exception is raised by Close after a successful query, the error record ends
                // up after the real rows.
                TRegInterfazAuxiliares vReg = new TRegInterfazAuxiliares();
                vReg.MsgError = e.Message;
                vCols.Add(vReg);
                Metodos.Save_Msg(this, e.Message, "auxiliares_Listar ");
                return vCols;
            }
        }

        /// <summary>
        /// Inserts pauxiliares in a transaction and returns the ID read from Cols after Guardar, as
        /// text. Any failure returns the error text instead, so callers tell a new ID from an error
        /// message only by its content.
        /// </summary>
        public string InterfazAuxiliares_Guardar(string pConexion, TRegInterfazAuxiliares pauxiliares)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string vMsg = "";
                if (ValidarConexion(pConexion))
                {
                    _InterfazAuxiliares = new TInterfazAuxiliares(_Transaccion.Conexion);
                    _InterfazAuxiliares.Cols = pauxiliares; 
                    if (!_InterfazAuxiliares.Guardar())
                    {
                        {
                            _Transaccion.RollBack();
                            return vMsg = _InterfazAuxiliares.MsgError;
                        }
                    }
                    // The ID is read after Guardar and before Commit, so it is the value the data
                    // layer left on Cols during the insert.
                    vMsg = _InterfazAuxiliares.Cols.ID.ToString();
                }
                else
                {
                    _Transaccion.RollBack();
                    return vMsg = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return vMsg;
            }
            catch (Exception e)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, e.Message, "auxiliares_Guardar ");
                return e.Message;
            }
        }

        /// <summary>
        /// Updates an auxiliary-interface record in its own transaction. Returns an empty string on
        /// success, or else the data layer's, the connection's or the exception's message.
        /// </summary>
        public string InterfazAuxiliares_Modificar(string pConexion, TRegInterfazAuxiliares pauxiliares)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string vMsg = "";
                if (ValidarConexion(pConexion))
                {
                    _InterfazAuxiliares = new TInterfazAuxiliares(_Transaccion.Conexion);
                    _InterfazAuxiliares.Cols = pauxiliares; 
                    if (!_InterfazAuxiliares.Modificar())
                    {
                        _Transaccion.RollBack();
                        return vMsg = _InterfazAuxiliares.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return vMsg = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return vMsg;
            }
            catch (Exception e)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, e.Message, "auxiliares_Modificar ");
                return e.Message;
            }
        }

        /// <summary>
        /// Calls the data layer's ModificarTerminado with the record passed in, the same call
        /// GenerarAsientosIntAux uses to mark a header as finished. Exceptions are logged under the
        /// auxiliares_Modificar tag, shared with InterfazAuxiliares_Modificar.
        /// </summary>
        public string InterfazAuxiliares_ModificarTerminado(string pConexion, TRegInterfazAuxiliares pauxiliares)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string vMsg = "";
                if (ValidarConexion(pConexion))
                {
                    _InterfazAuxiliares = new TInterfazAuxiliares(_Transaccion.Conexion);
                    _InterfazAuxiliares.Cols = pauxiliares;
                    if (!_InterfazAuxiliares.ModificarTerminado())
                    {
                        _Transaccion.RollBack();
                        return vMsg = _InterfazAuxiliares.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return vMsg = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return vMsg;
            }
            catch (Exception e)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, e.Message, "auxiliares_Modificar ");
                return e.Message;
            }
        }

        /// <summary>
        /// Deletes the auxiliary-interface record keyed by Empresa and ID. Returns an empty string
        /// on success, or an error message otherwise.
        /// </summary>
        public string InterfazAuxiliares_Eliminar(string pConexion, int pEmpresa, int pID)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string vMsg = "";
                if (ValidarConexion(pConexion))
                {
                    _InterfazAuxiliares = new TInterfazAuxiliares(_Transaccion.Conexion);
                    _InterfazAuxiliares.Cols.Empresa = pEmpresa;
                    _InterfazAuxiliares.Cols.ID = pID;
                    if (!_InterfazAuxiliares.Eliminar())
                    {
                        _Transaccion.RollBack();
                        return vMsg = _InterfazAuxiliares.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return vMsg = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return vMsg;
            }
            catch (Exception e)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, e.Message, "auxiliares_Eliminar ");
                return e.Message;
            }
        }

        /// <summary>
        /// Loads the closed-month record for pEmpresa and pPeriodo. A false ListKey returns a fresh
        /// record with MsgError unset, so callers cannot use MsgError alone to detect that no
        /// record matched.
        /// </summary>
        public TRegMesesCerrados MesesCerrados_Consulta(string pConexion, int pEmpresa, DateTime pPeriodo)
        {
            TRegMesesCerrados ovReg = new TRegMesesCerrados();

            try
            {
                _MesesCerrados = new TMesesCerrados(_Transaccion.Conexion);
                if (ValidarConexion(pConexion))
                {
                    _MesesCerrados = new TMesesCerrados(_Transaccion.Conexion);
                    _MesesCerrados.Cols.Empresa = pEmpresa;
                    _MesesCerrados.Cols.Periodo = pPeriodo;
                    if (_MesesCerrados.ListKey())
                    {
                        ovReg = _MesesCerrados.Cols;
                    }
                }
                else
                {
                    TRegMesesCerrados ovReg1 = new TRegMesesCerrados();
                    ovReg1.MsgError = "Conexión inválida";
                    ovReg = ovReg1;
                }
                _Transaccion.Conexion.Close();
                return ovReg;
            }
            catch (Exception e)
            {
                TRegMesesCerrados ovReg1 = new TRegMesesCerrados();
                ovReg1.MsgError = e.Message;
                ovReg = ovReg1;
                Metodos.Save_Msg(this, e.Message, "MesesCerrados_Consulta ");
                return ovReg;
            }
        }

        /// <summary>
        /// Lists closed-month records through the data layer's MesesCerrados_Listar with pParam. It
        /// follows the same one-record MsgError convention, and its catch appends to vCols in the
        /// same way as InterfazAuxiliares_Listar.
        /// </summary>
        public List<TRegMesesCerrados> MesesCerrados_Listar(string pConexion, ParamFilter pParam)
        {
            List<TRegMesesCerrados> vCols = new List<TRegMesesCerrados>();

            try
            {
                if (ValidarConexion(pConexion))
                {
                    _MesesCerrados = new TMesesCerrados(_Transaccion.Conexion);
                    if (_MesesCerrados.MesesCerrados_Listar(pParam))
                        vCols = _MesesCerrados.ColsList;
                    else
                    {
                        TRegMesesCerrados vReg = new TRegMesesCerrados();
                        vReg.MsgError = _MesesCerrados.MsgError;
                        vCols.Add(vReg);
                    }
                }
                else
                {
                    TRegMesesCerrados vReg = new TRegMesesCerrados();
                    vReg.MsgError = "Conexión inválida";
                    vCols.Add(vReg);
                }
                _Transaccion.Conexion.Close();
                return vCols;
            }
            catch (Exception e)
            {
                _Transaccion.RollBack();
                TRegMesesCerrados vReg = new TRegMesesCerrados();
                vReg.MsgError = e.Message;
                vCols.Add(vReg);
                Metodos.Save_Msg(this, e.Message, "MesesCerrados_Listar ");
                return vCols;
            }
        }

        /// <summary>
        /// Inserts a closed-month record in a transaction. On success it returns the record's
        /// Periodo as text; otherwise it returns an error message.
        /// </summary>
        public string MesesCerrados_Guardar(string pConexion, TRegMesesCerrados pMesesCerrados)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string vMsg = "";
                if (ValidarConexion(pConexion))
                {
                    _MesesCerrados = new TMesesCerrados(_Transaccion.Conexion);
                    _MesesCerrados.Cols = pMesesCerrados; 
                    if (!_MesesCerrados.Guardar())
                    {
                        _Transaccion.RollBack();
                        return vMsg = _MesesCerrados.MsgError;
                    }
                    // The yyyyMMdd format gives a four-digit year, two-digit month and two-digit
                    // day with no separators; for example, day 5 of month 3 comes out as the year
                    // followed by "0305".
                    vMsg = string.Format("{0:yyyyMMdd}", _MesesCerrados.Cols.Periodo);
                }
                else
                {
                    _Transaccion.RollBack();
                    return vMsg = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return vMsg;
            }
            catch (Exception e)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, e.Message, "MesesCerrados_Guardar ");
                return e.Message;
            }
        }

        /// <summary>
        /// Updates a closed-month record in its own transaction. An empty string means success.
        /// </summary>
        public string MesesCerrados_Modificar(string pConexion, TRegMesesCerrados pMesesCerrados)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string vMsg = "";
                if (ValidarConexion(pConexion))
                {
                    _MesesCerrados = new TMesesCerrados(_Transaccion.Conexion);
                    _MesesCerrados.Cols = pMesesCerrados; 
                    if (!_MesesCerrados.Modificar())
                    {
                        _Transaccion.RollBack();
                        return vMsg = _MesesCerrados.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return vMsg = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return vMsg;
            }
            catch (Exception e)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, e.Message, "MesesCerrados_Modificar ");
                return e.Message;
            }
        }

        /// <summary>
        /// Deletes the closed-month record keyed by pEmpresa and pPeriodo. The period has to match
        /// the stored key for that record to be the one addressed.
        /// </summary>
        public string MesesCerrados_Eliminar(string pConexion, int pEmpresa, DateTime pPeriodo)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string vMsg = "";
                if (ValidarConexion(pConexion))
                {
                    _MesesCerrados = new TMesesCerrados(_Transaccion.Conexion);
                    _MesesCerrados.Cols.Empresa = pEmpresa;
                    _MesesCerrados.Cols.Periodo = pPeriodo;
                    if (!_MesesCerrados.Eliminar())
                    {
                        _Transaccion.RollBack();
                        return vMsg = _MesesCerrados.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return vMsg = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return vMsg;
            }
            catch (Exception e)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, e.Message, "MesesCerrados_Eliminar ");
                return e.Message;
            }
        }

        /// <summary>
        /// Loads the reconciliation-module record keyed by the pair Modulo_Nombre and
        /// Modulo_Constante. A false ListKey returns a fresh record with MsgError unset.
        /// </summary>
        public TRegModulosConcilia ModulosConcilia_Consulta(string pConexion, string pNombre, int pConstante)
        {
            TRegModulosConcilia vReg = new TRegModulosConcilia();

            try
            {
                _ModulosConcilia = new TModulosConcilia(_Transaccion.Conexion);
                if (ValidarConexion(pConexion))
                {
                    _ModulosConcilia = new TModulosConcilia(_Transaccion.Conexion);
                    _ModulosConcilia.Cols.Modulo_Nombre = pNombre;
                    _ModulosConcilia.Cols.Modulo_Constante = pConstante;
                    if (_ModulosConcilia.ListKey())
                    {
                        vReg = _ModulosConcilia.Cols;
                    }
                }
                else
                {
                    TRegModulosConcilia vReg1 = new TRegModulosConcilia();
                    vReg1.MsgError = "Conexión inválida";
                    vReg = vReg1;
                }
                _Transaccion.Conexion.Close();
                return vReg;
            }
            catch (Exception e)
            {
                TRegModulosConcilia vReg1 = new TRegModulosConcilia();
                vReg1.MsgError = e.Message;
                vReg = vReg1;
                Metodos.Save_Msg(this, e.Message, "ModulosConcilia_Consulta ");
                return vReg;
            }
        }

        /// <summary>
        /// Lists reconciliation-module records matching pParam. Failures come back as a single
        /// record carrying MsgError, and the catch appends it to vCols.
        /// </summary>
        public List<TRegModulosConcilia> ModulosConcilia_Listar(string pConexion, ParamFilter pParam)
        {
            List<TRegModulosConcilia> vCols = new List<TRegModulosConcilia>();

            try
            {
                if (ValidarConexion(pConexion))
                {
                    _ModulosConcilia = new TModulosConcilia(_Transaccion.Conexion);
                    if (_ModulosConcilia.Listar(pParam))
                        vCols = _ModulosConcilia.ColsList;
                    else
                    {
                        TRegModulosConcilia vReg = new TRegModulosConcilia();
                        vReg.MsgError = _ModulosConcilia.MsgError;
                        vCols.Add(vReg);
                    }
                }
                else
                {
                    TRegModulosConcilia vReg = new TRegModulosConcilia();
                    vReg.MsgError = "Conexión inválida";
                    vCols.Add(vReg);
                }
                _Transaccion.Conexion.Close();
                return vCols;
            }
            catch (Exception e)
            {
                _Transaccion.RollBack();
                TRegModulosConcilia vReg = new TRegModulosConcilia();
                vReg.MsgError = e.Message;
                vCols.Add(vReg);
                Metodos.Save_Msg(this, e.Message, "ModulosConcilia_Listar ");
                return vCols;
            }
        }

        /// <summary>
        /// Inserts a reconciliation-module record in a transaction and returns its Modulo_Nombre on
        /// success. A record whose name is empty therefore returns an empty string even when the
        /// insert succeeds.
        /// </summary>
        public string ModulosConcilia_Guardar(string pConexion, TRegModulosConcilia pModulosConcilia)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string vMsg = "";
                if (ValidarConexion(pConexion))
                {
                    _ModulosConcilia = new TModulosConcilia(_Transaccion.Conexion);
                    _ModulosConcilia.Cols = pModulosConcilia; 
                    if (!_ModulosConcilia.Guardar())
                    {
                        _Transaccion.RollBack();
                        return vMsg = _ModulosConcilia.MsgError;
                    }
                    // The name is read from Cols after Guardar and before Commit, so it is the
                    // value the data layer left on Cols during the insert.
                    vMsg = _ModulosConcilia.Cols.Modulo_Nombre;
                }
                else
                {
                    _Transaccion.RollBack();
                    return vMsg = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return vMsg;
            }
            catch (Exception e)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, e.Message, "ModulosConcilia_Guardar ");
                return e.Message;
            }
        }
    }
}

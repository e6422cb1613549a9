/*
 * Applies, moves, saves, edits, unlocks and lists accounting journal entries (header plus detail
 * lines) by coordinating data-access objects that share one `_Transaccion` connection. Most public
 * methods follow one sequence: begin the transaction, build the data-access objects on
 * `_Transaccion.Conexion`, check `pConexion` with `ValidarConexion`, do the work, then commit and
 * close. On any exception they roll back, log through `Metodos.Save_Msg` and return the message as
 * a string, so callers learn about failure from the returned text rather than from an exception.
 * Posting (mayorización) uses the `TEncabezadoAsientoMayoriza` table both as a lock and as a work
 * list, and fiscal-period limits come from the company's `InicioPeriodo` through
 * `ObtenerFinPeriodo`. The `HayAsientos*` helpers run on whatever connection is current and do not
 * open or close a transaction.
 */
using System;
using System.Collections.Generic;
using System.Globalization;

using WELVAVEX.AccesoTablas;
using WELVAVEX.Contabilidad;
using WELVAVEX.Generales;
using WELVAVEX.Mensajes;
using WELVAVEX.Planillas;

namespace WELVAVEX.ControlBusiness
{
    public partial class TContabilidad : TControlBusiness
    {
        #region Atributos Internos

        /// <summary>
        /// The methods below reassign the fields they use with a new instance on
        /// `_Transaccion.Conexion`, so they do not reuse data left by an earlier call. The private
        /// helpers are the exception: they read `_Empresas` and other fields that the calling
        /// public method must already have set.
        /// </summary>
        TDetalleInterfazAuxiliares _DetalleInterfazAuxiliares;
        TInterfazAuxiliares _InterfazAuxiliares;
        TAsiento _Asiento;
        TAsientoDeta _AsientoDeta;
        TAudit _Audit;
        TBitacoraGeneral _BitacoraGeneral;
        TCatalogo _Catalogo;
        TCatalogoHist _CatalogoHist;
        TCBAsiento _AsientoConta;
        TCentroCosto _CentroCosto;
        TCentrosCost _CentrosCost;
        TCatalogoRestriccionFAS _CatalogoRestriccionFAS;
        TCatalogoXCentroCosto _CatalogoXCentroCosto;
        TCatalogoxCentroCostoHist _CatalogoxCentroCostoHist;
        TCentrosUtilidad _CentrosUtilidad;
        TCierreFiscal _CierreFiscal;
        TContadores _Contadores;
        TDatosGenerales _DatosGral;
        TDetalleCentroCostos _DetalleCentroCostos;
        TDetalleCentroUtilidad _DetalleCentroUtilidad;
        WELVAVEX.Contabilidad.TContabilidad _Contabilidad;
        TEmpresas _Empresas;
        TEmpresasImagen _EmpresasImagen;
        TEncabezadoAsiento _EncabezadoAsiento;
        TEncabezadoAsientoMayoriza _EncabezadoAsientoMayoriza;
        TEncaPlantillas _EncaPlantillas;
        TDetalleAsiento _DetalleAsiento;
        TDetallePlantillas _DetallePlantillas;
        TParamGenerales _ParamGrals;
        TMesesCerrados _MesesCerrados;
        TModulosConcilia _ModulosConcilia;
        TParametros _Parametros;
        TPresupuesto _Presupuesto;
        TPresupuestoHist _PresupuestoHist;
        TSAPDimensiones _SAPDimensiones;
        TSubTiposCuentas _SubTiposCuentas;
        TTipoAsientos _TipoAsientos;
        TTipoPlanilla _TipoPlanilla;
        TTipoCambio _TipoCambio;


        #endregion

        #region Propiedades

        public string MsgErrores { get; set; }

        public string LDFASLogoCorreos { get; set; }

        #endregion

        #region Metodos Internos:

        /// <summary>
        /// Checks that a single entry's date is inside the current fiscal period. It either returns
        /// true or throws, and never returns false. It reads `_Empresas`, so the caller must create
        /// it first, as `AplicarAsiento` does.
        /// </summary>
        bool AplicarUno(DateTime pFecha, int pEmpresa)
        {
            // `ListKey` reports a failed lookup through `_Empresas.MsgError` rather than through
            // its return value, so the error text is checked before `regEmpresa` is used.
            TRegEmpresas regEmpresa = _Empresas.ListKey(pEmpresa);

            if (_Empresas.MsgError != "")
            {
                throw new Exception(_Empresas.MsgError);
            }

            // The period end is derived only from the company's `InicioPeriodo`. The two month
            // names are used only in the error text and come from the Spanish culture, for example
            // "octubre".
            DateTime finPeriodo = ObtenerFinPeriodo(regEmpresa.InicioPeriodo);
            string mesInicio = regEmpresa.InicioPeriodo.ToString("MMMM", CultureInfo.CreateSpecificCulture("es"));
            string mesFin = finPeriodo.ToString("MMMM", CultureInfo.CreateSpecificCulture("es"));

            // Only dates strictly after the period end are rejected. A date equal to `finPeriodo`
            // passes, and so does any date before the period start.
            if (pFecha > finPeriodo)
            {
                throw new Exception("El asiento no puede ser aplicado porque pertenece a una fecha posterior al cierre del periodo fiscal actual, que va de '" + mesInicio + " de " + regEmpresa.InicioPeriodo.Year.ToString() +
                                    "' a '" + mesFin + " de " + finPeriodo.Year.ToString() + "'");
            }
            else
            {
                return true;
            }
        }

        /// <summary>
        /// Runs the same period-end check as `AplicarUno` for the whole-month mode. It throws when
        /// `pFecha` is after the period end and otherwise returns true. Its message also names the
        /// requested month, for example "No se pueden aplicar asientos del mes marzo de 2025 ...".
        /// </summary>
        bool AplicarTodos(DateTime pFecha, int pEmpresa)
        {
            TRegEmpresas regEmpresa = _Empresas.ListKey(pEmpresa);

            if (_Empresas.MsgError != "")
            {
                throw new Exception(_Empresas.MsgError);
            }

            DateTime finPeriodo = ObtenerFinPeriodo(regEmpresa.InicioPeriodo);
            string mesSeleccionado = pFecha.ToString("MMMM", CultureInfo.CreateSpecificCulture("es"));
            string mesInicio = regEmpresa.InicioPeriodo.ToString("MMMM", CultureInfo.CreateSpecificCulture("es"));
            string mesFin = finPeriodo.ToString("MMMM", CultureInfo.CreateSpecificCulture("es"));

            if (pFecha > finPeriodo)
            {
                throw new Exception("No se pueden aplicar asientos del mes " + mesSeleccionado + " de " + pFecha.Year.ToString() + " porque el periodo fiscal actual va de '" + mesInicio +
                                    " de " + regEmpresa.InicioPeriodo.Year.ToString() + "' a '" + mesFin + " de " + finPeriodo.Year.ToString() + "'");
            }
            else
            {
                return true;
            }
        }

        /// <summary>
        /// Runs the same check again for the number-range mode. It differs from `AplicarTodos` only
        /// in putting quotes around the selected month and year in the message.
        /// </summary>
        bool AplicarRango(DateTime pFecha, int pEmpresa)
        {
            TRegEmpresas regEmpresa = _Empresas.ListKey(pEmpresa);

            if (_Empresas.MsgError != "")
            {
                throw new Exception(_Empresas.MsgError);
            }

            DateTime finPeriodo = ObtenerFinPeriodo(regEmpresa.InicioPeriodo);
            string mesSeleccionado = pFecha.ToString("MMMM", CultureInfo.CreateSpecificCulture("es"));
            string mesInicio = regEmpresa.InicioPeriodo.ToString("MMMM", CultureInfo.CreateSpecificCulture("es"));
            string mesFin = finPeriodo.ToString("MMMM", CultureInfo.CreateSpecificCulture("es"));

            if (pFecha > finPeriodo)
            {
                throw new Exception("No se pueden aplicar asientos del mes '" + mesSeleccionado + " de " + pFecha.Year.ToString() + "' porque el periodo fiscal actual va de '" + mesInicio +
                                    " de " + regEmpresa.InicioPeriodo.Year.ToString() + "' a '" + mesFin + " de " + finPeriodo.Year.ToString() + "'");
            }
            else
            {
                return true;
            }
        }

        /// <summary>
        /// Posting has two steps: verify the entries first, then apply their detail lines. Calling
        /// `AplicacionDetalleAsientoMasivo` without the verification step would apply lines that
        /// were never checked.
        /// </summary>
        void MayorizarAsientoMasivo(string pListaAsientos, int pEmpresa, bool pAplica, DateTime pFecha, string pUsuario)
        {
            VerificarAsientoMasivo(pListaAsientos, pAplica, pFecha);
            AplicacionDetalleAsientoMasivo(pEmpresa, pFecha, pAplica, pUsuario);
        }

        #endregion

        #region Metodos Publicos


        /// <summary>
        /// Posts entries in one of three modes. When `pAsiento` is above 0, only that entry is
        /// posted. Otherwise `pPorPeriodo` selects the month of `pFecha`, and `pPorNumeros` selects
        /// a numbered range of type `pTipo`. It returns "" on success or the error text, and all
        /// marking and posting is undone together on failure.
        /// </summary>
        public string AplicarAsiento(string pConexion, int pEmpresa, int pAsiento, bool pAplicaSeleccionado, bool pPorPeriodo, bool pPorNumeros, DateTime pFecha, int pNumero, int pNumeroHasta,
                                     int pTipo, string pUsuario)
        {
            string ret = "";
            try
            {
                // The transaction is started before the data-access objects are built, so each
                // object works inside it and a rollback also undoes rows already marked for
                // posting.
                _Transaccion.BeginTransaction();

                _EncabezadoAsiento = new TEncabezadoAsiento(_Transaccion.Conexion);
                _DetalleAsiento = new TDetalleAsiento(_Transaccion.Conexion);
                _Contabilidad = new WELVAVEX.Contabilidad.TContabilidad(_Transaccion.Conexion);
                _EncabezadoAsientoMayoriza = new TEncabezadoAsientoMayoriza(_Transaccion.Conexion);
                _Empresas = new TEmpresas(_Transaccion.Conexion);

                if (ValidarConexion(pConexion))
                {
                    bool aplicoTodos = false;
                    bool aplica = false;

                    //Verificar si ya existe un proceso de mayorización en curso
                    _EncabezadoAsientoMayoriza.Listar(new ParamFilter());

                    // Any row already in the posting table means another posting run has not
                    // finished, so this call is refused instead of mixing its entries with that
                    // run's.
                    if (_EncabezadoAsientoMayoriza.ColsList.Count == 0)
                    {
                        aplica = true;
                    }

                    if (aplica)
                    {
                        //Obtener el asiento especifico del periodo
                        if (pAsiento > 0)
                        {
                            // The header is loaded here so its stored `Fecha` can be checked
                            // against the period end a few lines below.
                            if (!(_EncabezadoAsiento.ObtenerAsiento(new ParamFilter { Id = pAsiento, Empresa = pEmpresa })))
                            {
                                throw new Exception(_EncabezadoAsiento.MsgError);
                            }

                            // The entry is marked before its date is checked. If `AplicarUno` then
                            // throws, the rollback removes the mark together with everything else.
                            if (!_EncabezadoAsientoMayoriza.GuardarMasivo(pAsiento.ToString()))
                            {
                                throw new Exception(_EncabezadoAsientoMayoriza.MsgError);
                            }

                            //Evaluar para que no se aplique un asiento que no pertenece al mes de cierre
                            aplicoTodos = AplicarUno(_EncabezadoAsiento.Cols.Fecha, pEmpresa);
                        }
                        else
                        {
                            if (pPorPeriodo)
                            {
                                //Actualizar los estados del encabezado del asiento para luego ser mayorizados
                                if (!_EncabezadoAsientoMayoriza.GuardarMasivo(new ParamFilter() { Empresa = pEmpresa, Estado = "2", Fecha = pFecha }))
                                {
                                    throw new Exception(_EncabezadoAsientoMayoriza.MsgError);
                                }

                                aplicoTodos = AplicarTodos(pFecha, pEmpresa);
                            }
                            else
                            {
                                if (pPorNumeros)
                                {
                                    // Same marking as the period mode, but limited to entries of
                                    // type `pTipo` numbered from `pNumero` to `pNumeroHasta`. When
                                    // neither `pPorPeriodo` nor `pPorNumeros` is set, nothing is
                                    // marked, but posting still runs below on whatever the table
                                    // holds.
                                    if (!_EncabezadoAsientoMayoriza.GuardarMasivo(new ParamFilter()
                                    {
                                        Empresa = pEmpresa,
                                        Estado = "2",
                                        Fecha = pFecha,
                                        intTipo = pTipo,
                                        NumeroInt = pNumero,
                                        NumeroHastaInt = pNumeroHasta
                                    }))
                                    {
                                        throw new Exception(_EncabezadoAsientoMayoriza.MsgError);
                                    }

                                    //Aplica para los asientos que se ocupan del intervalo de numeros
                                    aplicoTodos = AplicarRango(pFecha, pEmpresa);
                                }
                            }

                        }

                        // An empty entry list is passed, so the entries to post come from the rows
                        // marked above rather than from this argument.
                        MayorizarAsientoMasivo("", pEmpresa, true, pFecha, pUsuario);

                        //validación del error
                        if (!_EncabezadoAsientoMayoriza.Eliminar())
                        {
                            throw new Exception(_EncabezadoAsientoMayoriza.MsgError);
                        }
                    }
                    else
                    {
                        throw new Exception("Existe un proceso previo de mayorización, favor vuelva a intentar en un momento");
                    }
                }
                else
                {
                    throw new Exception("Conexión inválida");
                }

                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
            }
            catch (Exception e)
            {
                // The rollback undoes the marking as well as any partial posting. The caller then
                // receives the message instead of an exception.
                _Transaccion.RollBack();
                ret = e.Message;
                Metodos.Save_Msg(this, e.Message, "ReversarAsiento");
            }
            return ret;
        }

        /// <summary>
        /// Inserts a complete entry through `TCBAsiento`. It returns "ID:" followed by the new id,
        /// for example "ID:57", or the error text otherwise. Callers can tell the two apart by the
        /// "ID:" prefix.
        /// </summary>
        public string Asiento_Guardar(string pConexion, TRegAsientoEncabezado pAsiento)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string ret = "";

                if (ValidarConexion(pConexion))
                {
                    _AsientoConta = new TCBAsiento(_Transaccion.Conexion);
                    _AsientoConta.Cols = pAsiento;

                    if (!_AsientoConta.InsertAsiento())
                    {
                        _Transaccion.RollBack();
                        // An insert failure is returned as text after the rollback rather than
                        // thrown, so the catch block and its logging are skipped.
                        return ret = _AsientoConta.MsgError;
                    }
                    else
                    {
                        ret = string.Format("ID:{0}", _AsientoConta.Cols.IDAsiento);
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return ret = "Conexión inválida";
                }

                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return ret;
            }
            catch (Exception e)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, e.Message, "auxiliares_Guardar ");
                return e.Message;
            }
        }

        /// <summary>
        /// Calculates the first and last day of the fiscal year that contains `Fecha` and returns
        /// them through `Inicio` and `Fin`. Only the start month of `InicioPeriodo` and the year of
        /// `Fecha` are used, and the start is always the 1st of that month.
        /// </summary>
        public void BuscarFronteras(string pConexion, int pEmpresa, DateTime Fecha, ref DateTime Inicio, ref DateTime Fin)
        {
            DateTime PeriodoAnterior = new DateTime(1900, 1, 1);
            DateTime InicioPeriodo = new DateTime(1900, 1, 1);
            DateTime Temp = new DateTime(1900, 1, 1);

            TPlanilla Planilla = new TPlanilla();
            TRegEmpresas regEmpresa = new TRegEmpresas();

            // The company is read through `TPlanilla` using `pConexion`, not through
            // `_Transaccion`, so this method needs no open transaction.
            regEmpresa = Planilla.Empresa_ListKey(pConexion, pEmpresa);

            if ((regEmpresa.MsgError ?? "") != "") { throw new Exception(regEmpresa.MsgError); }

            PeriodoAnterior = regEmpresa.Periodo;
            InicioPeriodo = regEmpresa.InicioPeriodo;
            Temp = ObtenerFinPeriodo(InicioPeriodo);

            // Only month numbers are compared, and years are not. Example: the period starts in
            // October and `Temp` falls in September. For 15 March 2024, 3 ≤ 9, so the period is 1
            // Oct 2023 – 30 Sep 2024. For 5 Nov 2024, 11 > 9, so the period is 1 Oct 2024 – 30 Sep
            // 2025.
            if (!(Fecha.Month > Temp.Month))
            {
                // A period that starts in January covers the calendar year of `Fecha`. The end is
                // 1 January of the next year minus one day, which is 31 December.
                if (InicioPeriodo.Month == 1)
                {
                    Inicio = new DateTime(Fecha.Year, InicioPeriodo.Month, 1);
                    Fin = new DateTime(Fecha.Year + 1, InicioPeriodo.Month, 1).AddDays(-1);
                }
                else
                {
                    // For a period starting in any month other than January, a date at or before
                    // the end month belongs to the year that began in the previous calendar year.
                    Inicio = new DateTime(Fecha.Year - 1, InicioPeriodo.Month, 1);
                    Fin = new DateTime(Fecha.Year, InicioPeriodo.Month, 1).AddDays(-1);
                }
            }
            else
            {
                // A date after the end month belongs to the period that starts in the current
                // calendar year and ends the day before the start month of the next year.
                Inicio = new DateTime(Fecha.Year, InicioPeriodo.Month, 1);
                Fin = new DateTime(Fecha.Year + 1, InicioPeriodo.Month, 1).AddDays(-1);
            }
        }

        /// <summary>
        /// Returns the detail lines of entry `pAsiento`. Errors are never thrown to the caller.
        /// They come back as a list with a single record whose `MsgError` is set, so callers must
        /// check the first record before using the list.
        /// </summary>
        public List<TRegDetalleAsiento> DetalleAsientos_Listar(string pConexion, int pAsiento)
        {
            List<TRegDetalleAsiento> lista = new List<TRegDetalleAsiento>();
            try
            {
                // No transaction is started here, because this method only reads. The connection
                // is still closed on the success path.
                _DetalleAsiento = new TDetalleAsiento(_Transaccion.Conexion);

                if (ValidarConexion(pConexion))
                {
                    if (_DetalleAsiento.AsientoDetalle_Listar(pAsiento))
                    {
                        lista = _DetalleAsiento.ColsList;
                    }
                    else
                    {
                        TRegDetalleAsiento reg = new TRegDetalleAsiento();
                        reg.MsgError = _DetalleAsiento.MsgError;
                        lista.Add(reg);
                    }
                }
                else
                {
                    TRegDetalleAsiento reg = new TRegDetalleAsiento();
                    reg.MsgError = "Conexión inválida";
                    lista = new List<TRegDetalleAsiento>() { reg };
                }

                _Transaccion.Conexion.Close();
                return lista;
            }
            catch (Exception e)
            {
                TRegDetalleAsiento reg = new TRegDetalleAsiento();
                reg.MsgError = e.Message;
                lista = new List<TRegDetalleAsiento>() { reg };
                Metodos.Save_Msg(this, e.Message, "DetalleAsientos_Listar");
                return lista;
            }
        }

        /// <summary>
        /// Moves an entry to the month of `pAsiento.Fecha`. First it saves a duplicate of the
        /// original header and its lines, carrying `AnuladoX` and `Tipo_Anulacion` from `pAsiento`.
        /// Then it updates the original with the new date and a new number taken from the target
        /// month's counter. It returns "" on success or the error text.
        /// </summary>
        public string EncabezadoAsiento_CambiarMes(string pConexion, TRegEncabezadoAsiento pAsiento)
        {
            // These objects are built before the `try` block, so an exception from their
            // constructors reaches the caller directly instead of being returned as a message.
            _Empresas = new TEmpresas(_Transaccion.Conexion);
            _MesesCerrados = new TMesesCerrados(_Transaccion.Conexion);
            TTipoAsientos tipoAsientos = new TTipoAsientos(_Transaccion.Conexion);
            _Audit = new TAudit(_Transaccion.Conexion);
            _EncabezadoAsiento = new TEncabezadoAsiento(_Transaccion.Conexion);
            _DetalleAsiento = new TDetalleAsiento(_Transaccion.Conexion);

            try
            {
                _Transaccion.BeginTransaction();

                string retorno = "";
                string NombreNumeroTipoAsiento = "";
                int Numero = 0;

                // The stored header is loaded by `id` and `empresa` because the copy and the
                // update start from the database values, not from the values passed in.
                if (!_EncabezadoAsiento.ObtenerAsiento(new ParamFilter { Id = pAsiento.id, Empresa = pAsiento.empresa }))
                {
                    throw new Exception(_EncabezadoAsiento.MsgError);
                }

                TRegEncabezadoAsiento regOld = (TRegEncabezadoAsiento)pAsiento.Clone();
                // `encabezado` is a snapshot of the stored header. Each later step begins again
                // from this clone, so changes made for one save do not leak into the next.
                TRegEncabezadoAsiento encabezado = (TRegEncabezadoAsiento)_EncabezadoAsiento.Cols.Clone();

                if (ValidarConexion(pConexion))
                {
                    TRegEmpresas regEmpresa = new TRegEmpresas();

                    regEmpresa = _Empresas.ListKey(pAsiento.empresa);

                    if ((regEmpresa.MsgError ?? "") != "") { throw new Exception(regEmpresa.MsgError); }

                    // A new date earlier than the company's period start is rejected.
                    if (VerificarInicio(pAsiento.Fecha, regEmpresa.InicioPeriodo))
                    {
                        // An audit row of type "I" records the move, keyed by the entry id, before
                        // any data changes. It is inside the transaction, so a later failure
                        // removes it too.
                        _Audit.Cols.Type = "I";
                        _Audit.Cols.TableName = "Cambiar Asiento de mes";
                        _Audit.Cols.PrimaryKeyField = "ID";
                        _Audit.Cols.FieldName = pAsiento.id.ToString();
                        _Audit.Cols.EsProceso = true;

                        if (!_Audit.Guardar())
                        {
                            throw new Exception(_Audit.MsgError);
                        }

                        tipoAsientos.Cols.ID = pAsiento.Tipo;
                        tipoAsientos.Cols.Empresa = pAsiento.empresa;

                        if (!tipoAsientos.ListKey())
                        {
                            throw new Exception(tipoAsientos.MsgError);
                        }

                        // The move goes ahead only when `MesesCerrados_Listar` returns false. A
                        // true result means the target month is closed.
                        if (!_MesesCerrados.MesesCerrados_Listar(new ParamFilter() { Empresa = pAsiento.empresa, Fecha = pAsiento.Fecha }))
                        {
                            // The counter name depends on the entry type. A monthly type named
                            // "DIARIO" moved to March uses "DIARIO_03", while a non-monthly type
                            // always uses "DIARIO_01".
                            if (tipoAsientos.Cols.Mensual)
                                NombreNumeroTipoAsiento = tipoAsientos.Cols.Nombre + "_" + pAsiento.Fecha.Month.ToString().PadLeft(2, '0');
                            else
                                NombreNumeroTipoAsiento = tipoAsientos.Cols.Nombre + "_01";

                            Numero = SiguienteContador(pConexion, pAsiento.empresa, NombreNumeroTipoAsiento, pAsiento.Fecha);
                            // A counter that yields 0 is treated as the first number, 1.
                            if (Numero == 0)
                                Numero = 1;

                            _EncabezadoAsiento.Cols = (TRegEncabezadoAsiento)encabezado.Clone();
                            _EncabezadoAsiento.Cols.AnuladoX = pAsiento.AnuladoX;
                            _EncabezadoAsiento.Cols.Tipo_Anulacion = pAsiento.Tipo_Anulacion;
                            _EncabezadoAsiento.Cols.Usuario_Modifica = pAsiento.Usuario_Modifica;

                            // `GuardarDuplicado` saves a copy of the original header with the
                            // annulment fields and user taken from the request.
                            if (!_EncabezadoAsiento.GuardarDuplicado())
                            {
                                throw new Exception(_EncabezadoAsiento.MsgError);
                            }

                            // The lines are read from the original entry (`encabezado.id`) and
                            // written under the id that `GuardarDuplicado` left in
                            // `_EncabezadoAsiento.Cols`.
                            _DetalleAsiento.Cols.Asiento = encabezado.id;

                            if (!_DetalleAsiento.GuardarDuplicado(_EncabezadoAsiento.Cols.id))
                            {
                                throw new Exception(_DetalleAsiento.MsgError);
                            }

                            // The header is restored from the snapshot so that only the new date,
                            // the new number and the modifying user are added to the stored values.
                            _EncabezadoAsiento.Cols = (TRegEncabezadoAsiento)encabezado.Clone();
                            _EncabezadoAsiento.Cols.Fecha = pAsiento.Fecha;
                            _EncabezadoAsiento.Cols.Numero = Numero;
                            _EncabezadoAsiento.Cols.Usuario_Modifica = pAsiento.Usuario_Modifica;

                            // Only the date, number and modifying user differ from the stored
                            // header when `ModificarFecha` runs.
                            if (!_EncabezadoAsiento.ModificarFecha())
                            {
                                throw new Exception(_EncabezadoAsiento.MsgError);
                            }
                        }
                        else
                        {
                            throw new Exception("No se puede mover el Asiento por que el Mes está Cerrado");
                        }
                    }
                    else
                    {
                        throw new Exception("La fecha no puede ser menor a la fecha de Inicio de Periodo");
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return retorno = "Conexión inválida";
                }

                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return retorno;
            }
            catch (Exception e)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, e.Message, "EncabezadoAsiento_CambiarMes ");
                return e.Message;
            }
        }

        /// <summary>
        /// Unlocks the entries listed in `pListaAsientos` for the company, recording `pUsuario`. It
        /// returns "" on success or the error text, and the list format is interpreted by
        /// `DesbloquearAsientos`.
        /// </summary>
        public string EncabezadoAsiento_Desbloquear(string pConexion, string pListaAsientos, int pEmpresa, string pUsuario)
        {
            try
            {
                _Transaccion.BeginTransaction();

                string retorno = "";

                if (ValidarConexion(pConexion))
                {
                    _EncabezadoAsiento = new TEncabezadoAsiento(_Transaccion.Conexion);

                    if (!_EncabezadoAsiento.DesbloquearAsientos(pListaAsientos, pEmpresa, pUsuario))
                    {
                        _Transaccion.RollBack();
                        return retorno = _EncabezadoAsiento.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return retorno = "Conexión inválida";
                }

                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return retorno;
            }
            catch (Exception e)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, e.Message, "EncabezadoAsiento_Desbloquear");
                return e.Message;
            }

        }

        /// <summary>
        /// Saves a new header and then its detail lines in one transaction. On success it returns
        /// the new header id as plain text, for example "1024". Any other text is an error message.
        /// </summary>
        public string EncabezadoAsiento_Guardar(string pConexion, TRegEncabezadoAsiento pEncabezadoAsiento, List<TRegDetalleAsiento> pListaDetalle)
        {
            try
            {
                _Transaccion.BeginTransaction();

                string retorno = "";

                if (ValidarConexion(pConexion))
                {
                    _EncabezadoAsiento = new TEncabezadoAsiento(_Transaccion.Conexion) { Cols = pEncabezadoAsiento };
                    if (!_EncabezadoAsiento.Guardar())
                    {
                        _Transaccion.RollBack();
                        return retorno = _EncabezadoAsiento.MsgError;
                    }
                    else
                    {
                        // The lines are saved only after the header insert has set `Cols.id`. If
                        // saving them fails, the exception rolls back the header as well.
                        if (!GuardarAsientoDetalle(_EncabezadoAsiento.Cols.id, pListaDetalle))
                        {
                            throw new Exception("Ocurrió un error guardando el detalle del asiento");
                        }

                        retorno = _EncabezadoAsiento.Cols.id.ToString();
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return retorno = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return retorno;
            }
            catch (Exception e)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, e.Message, "EncabezadoAsiento_Guardar");
                return e.Message;
            }

        }

        //Un metodo que revisa si hay asientos de Interfaz de determinada fecha.
        public bool HayAsientosInterfaz(int pEmpresa, DateTime pFecha)
        {
            bool retorno = false;
            _InterfazAuxiliares = new TInterfazAuxiliares(_Transaccion.Conexion);

            if (!(_InterfazAuxiliares.ObtenerTotalAsientosInterfaz(pEmpresa, pFecha)))
            {
                throw new Exception(_InterfazAuxiliares.MsgError);
            }

            // Any non-zero total of interface entries for that company and date counts as present.
            retorno = (_InterfazAuxiliares.Cols.Total != 0);

            return retorno;
        }

        /// <summary>
        /// Reports whether the company has unapplied entries in its current `Periodo`. It neither
        /// opens nor closes the connection, and any non-empty result list counts as true.
        /// </summary>
        public bool HayAsientosSinAplicar(TRegEmpresas pEmpresa)
        {
            bool ret = false;
            _EncabezadoAsiento = new TEncabezadoAsiento(_Transaccion.Conexion);
            _EncabezadoAsiento.ListarAsientosSinAplicar(pEmpresa.ID, pEmpresa.Periodo);
            if (_EncabezadoAsiento.ColsList.Count > 0)
            {
                ret = true;
            }
            return ret;
        }

        /// <summary>
        /// Collects, for the company, the auxiliary modules that `EstaCerrado` reports, across
        /// every module that `_Modulos.Listar` returns.
        /// </summary>
        public List<TRegMsjError> Contabilidad_HayAuxiliaresSinCerrar(string pConexion, int pEmpresa)
        {
            List<TRegMsjError> ret = new List<TRegMsjError>();
            TModulos _Modulos = new TModulos(_Transaccion.Conexion);
            try
            {
                _Transaccion.BeginTransaction();
                if (ValidarConexion(pConexion))
                {
                    _Empresas = new TEmpresas(_Transaccion.Conexion);
                    TRegEmpresas RegEmpresa = _Empresas.ListKey(pEmpresa);
                    if (_Empresas.MsgError != "")
                    {
                        throw new Exception(_Empresas.MsgError);
                    }
                    if (!(_Modulos.Listar(new ParamFilter())))
                    {
                        throw new Exception(_Modulos.MsgError);
                    }
                    foreach (TRegModulos Modulo in _Modulos.ColsList)
                    {
                        // `ret` is passed by reference to each `EstaCerrado` call, so its entries
                        // build up across all modules.
                        EstaCerrado(Modulo.Nombre, RegEmpresa, ref ret);
                    }

                }
                else
                {
                    // An invalid connection returns an empty list, and so does an exception in the
                    // catch block below. An empty result therefore looks the same as having
                    // nothing to report.
                    ret = new List<TRegMsjError>();
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
            }
            catch (Exception e)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, e.Message, "HayAuxiliaresSinCerrar");
                ret = new List<TRegMsjError>();
            }
            return ret;
        }

        /// <summary>
        /// Updates a header and replaces all its detail lines with `pListaDetalle`, then writes a
        /// log entry, all in one transaction. It returns "" on success or the error text.
        /// </summary>
        public string EncabezadoAsiento_Modificar(string pConexion, TRegEncabezadoAsiento pEncabezadoAsiento, List<TRegDetalleAsiento> pListaDetalle)
        {
            _DetalleAsiento = new TDetalleAsiento(_Transaccion.Conexion);
            try
            {
                _Transaccion.BeginTransaction();

                string retorno = "";

                if (ValidarConexion(pConexion))
                {
                    _BitacoraGeneral = new TBitacoraGeneral(_Transaccion.Conexion);
                    _EncabezadoAsiento = new TEncabezadoAsiento(_Transaccion.Conexion) { Cols = pEncabezadoAsiento };
                    _TipoAsientos = new TTipoAsientos(_Transaccion.Conexion);
                    TPlanilla _Planilla = new TPlanilla();

                    if (!_EncabezadoAsiento.Modificar())
                    {
                        _Transaccion.RollBack();
                        return retorno = _EncabezadoAsiento.MsgError;
                    }
                    else
                    {
                        _DetalleAsiento.Cols.Asiento = _EncabezadoAsiento.Cols.id;
                        // Every existing line of the entry is deleted before the new list is
                        // inserted, so lines left out of `pListaDetalle` are removed rather than
                        // kept.
                        if (_DetalleAsiento.Eliminar())
                        {
                            if (!GuardarAsientoDetalle(_EncabezadoAsiento.Cols.id, pListaDetalle))
                            {
                                throw new Exception("Ocurrió un error guardando el detalle del asiento");
                            }
                        }
                        else
                        {
                            throw new Exception("Ocurrió un error guardando el detalle del asiento");
                        }

                        #region Bitacora

                        // Guardar registro en la bitacora
                        _TipoAsientos.Cols.ID = _EncabezadoAsiento.Cols.Tipo;
                        _TipoAsientos.Cols.Empresa = _EncabezadoAsiento.Cols.empresa;

                        // The type is looked up only to get its name for the log, and the log
                        // entry is built from `_TipoAsientos.Cols` whatever `ListKey` returned.
                        bool existeTipoAsiento = _TipoAsientos.ListKey();

                        TRegTipoAsientos tipoAsiento = _TipoAsientos.Cols;

                        _BitacoraGeneral.Cols.tipo_mov = _EncabezadoAsiento.Cols.id.ToString();
                        // The log document is the type name and entry number, for example
                        // "DIARIO-15". `modulo` is filled from `AprobadoX` and `Usuario` from
                        // `DigitadoX`.
                        _BitacoraGeneral.Cols.tipo_doc = tipoAsiento.Nombre + "-" + _EncabezadoAsiento.Cols.Numero.ToString();
                        _BitacoraGeneral.Cols.Documento = _EncabezadoAsiento.Cols.Descripcion;
                        _BitacoraGeneral.Cols.Comentario = "Modificacion de asiento: " + _EncabezadoAsiento.Cols.id.ToString() + " " + _EncabezadoAsiento.Cols.TipoCreacion;
                        _BitacoraGeneral.Cols.Fecha = _EncabezadoAsiento.Cols.Fecha;
                        _BitacoraGeneral.Cols.empresa = _EncabezadoAsiento.Cols.empresa;
                        _BitacoraGeneral.Cols.modulo = _EncabezadoAsiento.Cols.AprobadoX;
                        _BitacoraGeneral.Cols.Usuario = _EncabezadoAsiento.Cols.DigitadoX;
                        // A failure to write the log throws, which also rolls back the header
                        // update and the replaced lines.
                        if (!_BitacoraGeneral.Guardar())
                        {
                            throw new Exception("Ocurrió un error guardando el detalle del asiento");
                        }

                        #endregion
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return retorno = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return retorno;
            }
            catch (Exception e)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, e.Message, "EncabezadoAsiento_Modificar");
                return e.Message;
            }
        }

        #endregion

    }
}

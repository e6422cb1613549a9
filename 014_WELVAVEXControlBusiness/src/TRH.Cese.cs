/*
 * Exposes HR operations on the TRH business class: applying an uploaded batch of salary increases,
 * moving employees between categories, and querying and maintaining category-change, cessation
 * (Cese) and employee-document records. Every public method first checks the connection string
 * with ValidarConexion and builds its data-access objects on the shared _Transaccion.Conexion.
 * Reads return a record or list whose MsgError carries any failure, while the string-returning
 * writes give an empty string on success or the error text. The multi-step writes save a personal
 * action first and reuse its generated Numero as the key of the dependent increase, category or
 * cessation row, all inside one _Transaccion so a failure rolls the whole set back.
 */
using System;
using System.Data;
using System.Linq;
using WELVAVEX.Planillas;
using WELVAVEX.RH;
using WELVAVEX.Contabilidad;
using WELVAVEX.Generales;


namespace WELVAVEX.ControlBusiness
{
    public partial class TRH : TControlBusiness
    {
        #region CategoriasAP
        /// <summary>
        /// Applies the uploaded salary-increase batch identified by IdCargaAumentoExcel. For each
        /// detail row with a positive MontoAplica whose employee is found and active, it saves an
        /// "AU" personal action and records the increase against that action's number. It then
        /// recomputes the base, daily and hourly salary, updates the employee and stamps the detail
        /// row with the action number. After the loop it marks the upload header as applied. Every
        /// write after BeginTransaction shares one transaction, so the first failure rolls back all
        /// rows and its message is returned.
        /// </summary>
        public string CargaAumentoExcel_AplicarDetalle(string pConexion, int Empresa, int IdCargaAumentoExcel, string Comentario, string Usuario)
        {
            string strMsmError = "";
            // These working values are declared outside the loop and overwritten for each
            // qualifying row. _salarioExtrangero is reset to zero in the local-currency branch, so
            // a previous row's foreign amount never carries over.
            decimal _salarioExtrangero = 0, _salarioBase = 0, _salarioDiario = 0, _salarioHora = 0;
            decimal _diasPeriodo = 0, _horasPeriodo = 0;
            // Holds the number of the personal action saved for the current row, which links the
            // increase record and the detail row to that action.
            int noAccion = 0;

            // When ValidarConexion fails, nothing is read or written and the fixed "Conexión
            // inválida" message is returned. Otherwise errors come back as the returned message
            // text.
            if (ValidarConexion(pConexion))
            {
                try
                {
                    TCargaAumentoExcel _Cargaaumentoexcel = new TCargaAumentoExcel(_Transaccion.Conexion);
                    TCargaAumentoExcelDetalle _Cargaaumentoexceldetalle = new TCargaAumentoExcelDetalle(_Transaccion.Conexion);
                    TParametrosGenerales _Parametro = new TParametrosGenerales(_Transaccion.Conexion);
                    TTipoJornada _TipoJornada = new TTipoJornada(_Transaccion.Conexion);
                    TEmpleado _empleado = new TEmpleado(_Transaccion.Conexion);
                    TAccionPersonal _accion = new TAccionPersonal(_Transaccion.Conexion);
                    TAumentos _aumento = new TAumentos(_Transaccion.Conexion);

                    AccesoTablas.ParamFilter _paramfilter = new AccesoTablas.ParamFilter();
                    _paramfilter.Empresa = Empresa;

                    AccesoTablas.TRegEmpleado _registroEmpleado = new AccesoTablas.TRegEmpleado();

                    // The work-schedule list is loaded once, before Id is set on the shared
                    // filter. Each employee's hours and days per period are later looked up from
                    // it in memory.
                    _TipoJornada.Listar(_paramfilter);
                    AccesoTablas.TRegTipoJornada _regTipoJornada = new AccesoTablas.TRegTipoJornada();

                    // Setting Id only after the schedule listing makes the same filter select this
                    // upload's detail rows in ListarDetalle.
                    _paramfilter.Id = IdCargaAumentoExcel;
                    var _tiposjornadaList = _TipoJornada.ColsList;

                    //Se cargan los parametros generales
                    _Parametro.Cols.ID = Empresa;
                    // Loads the general parameters keyed by the company before the transaction
                    // starts. Tipo_Cambio from this record converts foreign-currency salaries for
                    // every row in the batch.
                    _Parametro.ListKey();
                    // From here on every insert and update joins this transaction, and any
                    // exception thrown below reaches the catch block, which rolls it back.
                    _Transaccion.BeginTransaction();

                    if (ValidarConexion(pConexion))
                    {
                        if (_Cargaaumentoexceldetalle.ListarDetalle(_paramfilter))
                        {
                            // Loads the employees that ListarActivosValidaTipoAccion returns for
                            // the company with type code "CE", the same code Cese_GuardarDatos
                            // gives to cessation actions. Detail rows whose employee is absent
                            // from this list are skipped.
                            _empleado.ListarActivosValidaTipoAccion(Empresa, "CE");
                            // Rows are processed in the order ListarDetalle returns them, and each
                            // qualifying row completes its action, increase, employee and detail
                            // writes before the next row starts.
                            foreach (var registro in _Cargaaumentoexceldetalle.ColsListDetalle)
                            {
                                // Rows with a zero or negative MontoAplica are skipped without
                                // creating an action or touching the detail row.
                                if (registro.MontoAplica > decimal.Zero)
                                {
                                    // Matches the detail row against the preloaded employee list
                                    // in memory. FirstOrDefault yields null when the employee was
                                    // not returned by the listing, and the next check treats that
                                    // as a skip.
                                    _registroEmpleado = _empleado.ColsList.Where(x => x.Empleado == registro.Empleado).FirstOrDefault();

                                    /*Unicamente se toman los registros con estado activo */
                                    if (_registroEmpleado != null && _registroEmpleado.Estado == "A")
                                    {
                                        // Resolves the employee's work schedule from the cached
                                        // list. If no schedule with that Id exists, the row is
                                        // skipped silently and its detail row is not updated.
                                        _regTipoJornada = _tiposjornadaList.Where(x => x.Id == _registroEmpleado.TipoJornada).FirstOrDefault();

                                        if (_regTipoJornada != null)
                                        {
                                            // These values are the divisors for the daily and
                                            // hourly salary below. A schedule with zero days or
                                            // zero hours makes the decimal division throw
                                            // DivideByZeroException, which rolls back the whole
                                            // batch.
                                            _horasPeriodo = Convert.ToDecimal(_regTipoJornada.HorasPeriodo);
                                            _diasPeriodo = Convert.ToDecimal(_regTipoJornada.DiasPeriodo);

                                            /* Definir si es Salario en Colones o en Dolares */
                                            if (registro.Moneda_Salario == 1)
                                            {
                                                // Moneda_Salario 1 adds the increase to the
                                                // foreign-currency base and converts the result. For
                                                // example, a foreign base of 1000 plus MontoAplica
                                                // 50 gives 1050, and with Tipo_Cambio 500 the new
                                                // local base is 525000.
                                                _salarioExtrangero = _registroEmpleado.Salario_Base_Extranjera + registro.MontoAplica;
                                                _salarioBase = _salarioExtrangero * _Parametro.Cols.Tipo_Cambio;
                                            }
                                            else
                                            {
                                                // Any other Moneda_Salario adds the increase
                                                // directly to the local base (for example, 300000 +
                                                // 15000 = 315000) and clears the foreign-currency
                                                // base.
                                                _salarioBase = _registroEmpleado.SalarioBase + registro.MontoAplica;
                                                _salarioExtrangero = 0;
                                            }

                                            //Se inserta Accion de Personal
                                            _accion.cols.Empresa = Empresa;
                                            // The same _accion object is refilled for each row.
                                            // Fecha is today's date written as a "yyyy/MM/dd"
                                            // string.
                                            _accion.cols.Empleado_id = registro.Empleado;
                                            _accion.cols.Tipo = "AU";
                                            _accion.cols.Fecha = DateTime.Now.ToString("yyyy/MM/dd");
                                            _accion.cols.Comentario = Comentario;
                                            _accion.cols.Estado = "A";
                                            _accion.cols.TipoAccionInformativa = 0;
                                            _accion.cols.Usuario_Modifica = Usuario;

                                            // After a successful Guardar, the new action number is
                                            // read back from cols.Numero. A failed save throws
                                            // with the data layer's message and aborts the batch.
                                            if (_accion.Guardar())
                                            {
                                                noAccion = _accion.cols.Numero;
                                            }
                                            else
                                            {
                                                throw new Exception(_accion.MsgError);
                                            }

                                            //Se inserta Aumento de Salario
                                            _aumento.Cols.Empresa = Empresa;
                                            _aumento.Cols.Empleado = _registroEmpleado.Empleado;
                                            _aumento.Cols.Numero = noAccion;
                                            // SalarioAnterior must be read from the employee
                                            // record before that record is overwritten below, so
                                            // the increase row keeps the pre-increase base. In the
                                            // foreign-currency branch, the new SalarioActual is
                                            // the converted local amount.
                                            _aumento.Cols.SalarioAnterior = _registroEmpleado.SalarioBase;
                                            _aumento.Cols.SalarioActual = _salarioBase;
                                            _aumento.Cols.Tipo = "N";
                                            _aumento.Cols.Usuario_Modifica = Usuario;

                                            if (!_aumento.Guardar())
                                            {
                                                throw new Exception(_aumento.MsgError);
                                            }

                                            // The daily and hourly rates are derived from the new
                                            // base. For example, 315000 over 30 days gives 10500
                                            // per day, and over 240 hours gives 1312.5 per hour.
                                            _salarioDiario = _salarioBase / _diasPeriodo;
                                            _salarioHora = _salarioBase / _horasPeriodo;
                                            _registroEmpleado.SalarioBase = _salarioBase;
                                            _registroEmpleado.SalDia = _salarioDiario;
                                            _registroEmpleado.SalHora = _salarioHora;
                                            _registroEmpleado.Salario_Base_Extranjera = _salarioExtrangero;

                                            // The modified employee record is handed to _empleado
                                            // and persisted with ActualizarSalario. A failure
                                            // throws and undoes this row and all earlier ones.
                                            _empleado.cols = _registroEmpleado;
                                            if (!_empleado.ActualizarSalario())
                                            {
                                                throw new Exception(_empleado.MsgError);
                                            }

                                            // Stamps this upload's detail row for the employee
                                            // with the generated action number, so the upload
                                            // records which action applied it.
                                            _Cargaaumentoexceldetalle.ColsDetalle.Empresa = Empresa;
                                            _Cargaaumentoexceldetalle.ColsDetalle.Id = IdCargaAumentoExcel;
                                            _Cargaaumentoexceldetalle.ColsDetalle.Empleado = _registroEmpleado.Empleado;
                                            _Cargaaumentoexceldetalle.ColsDetalle.AccionGenerada = noAccion;

                                            if (!_Cargaaumentoexceldetalle.ActualizarArchivoDetalle())
                                            {
                                                throw new Exception(_Cargaaumentoexceldetalle.MsgError);
                                            }
                                        }
                                    }
                                }
                            }

                            //Actualiza Encabezado de Carga de Archivo
                            _Cargaaumentoexcel.Cols.Empresa = Empresa;
                            // This header update runs after the loop even when every row was
                            // skipped, so an upload can be marked applied with no actions
                            // generated.
                            _Cargaaumentoexcel.Cols.Id = IdCargaAumentoExcel;
                            _Cargaaumentoexcel.Cols.Usuario_aplica = Usuario;
                            _Cargaaumentoexcel.Cols.Usuario_Modifica = Usuario;
                            _Cargaaumentoexcel.Cols.Fecha_Aplica = DateTime.Now;
                            // State 2 marks the upload as applied. A failure of this update
                            // throws, so the whole batch is rolled back.
                            _Cargaaumentoexcel.Cols.Estado = 2;
                            if (!_Cargaaumentoexcel.ActualizarEstadoArchivo())
                            {
                                throw new Exception(_Cargaaumentoexcel.MsgError);
                            }

                            // The commit happens only after the header update succeeds, and the
                            // connection is then closed.
                            _Transaccion.Commit();
                            _Transaccion.Conexion.Close();
                        }
                    }
                }
                catch (Exception ex)
                {
                    // Rolls back everything done since BeginTransaction, including actions,
                    // increases and salary updates from earlier rows, and returns the exception
                    // text to the caller.
                    _Transaccion.RollBack();
                    strMsmError = ex.Message;
                }
            }
            else
            {
                strMsmError = "Conexión inválida";
            }
            return strMsmError;
        }

        /// <summary>
        /// Reads one category-change record by its key of company, employee and action number. If
        /// the lookup fails or the connection is invalid, a blank record carries the message in
        /// MsgError. Exceptions are also logged through Save_Msg. Callers must check MsgError
        /// rather than null.
        /// </summary>
        public AccesoTablas.TRegCategoriasAP CategoriasAP_Consulta(string pConexion, Int32 pEmpresa, Int32 pEmpleado, Int32 pNumero)
        {
            AccesoTablas.TRegCategoriasAP _Return = new AccesoTablas.TRegCategoriasAP();

            try
            {
                // The data-access object is created on _Transaccion.Conexion before the connection
                // check, replacing whatever _CategoriasAP held from an earlier call.
                _CategoriasAP = new TCategoriasAP(_Transaccion.Conexion);

                if (ValidarConexion(pConexion))
                {
                    _CategoriasAP.Cols.Empresa = pEmpresa;
                    _CategoriasAP.Cols.Empleado = pEmpleado;
                    _CategoriasAP.Cols.Numero = pNumero;


                    // ListKey uses the key columns set just above. When it succeeds, the loaded
                    // Cols object itself is returned.
                    if (_CategoriasAP.ListKey())
                    {
                        _Return = _CategoriasAP.Cols;
                    }
                    else
                    {
                        _Return.MsgError = _CategoriasAP.MsgError;
                    }
                }
                else
                {
                    AccesoTablas.TRegCategoriasAP p = new AccesoTablas.TRegCategoriasAP();
                    p.MsgError = "Conexión inválida";
                    _Return = p;
                }

                // No transaction is opened for this read, and the connection is closed before
                // returning.
                _Transaccion.Conexion.Close();

                return _Return;

            }
            catch (Exception ex)
            {
                AccesoTablas.TRegCategoriasAP p = new AccesoTablas.TRegCategoriasAP();
                p.MsgError = ex.Message;
                _Return = p;
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message, "CategoriasAP_Consulta");
                return _Return;
            }

        }


        /// <summary>
        /// Lists the category-change records matching pParam. Failures are reported in-band: the
        /// list then holds a single blank record whose MsgError carries the data-layer message,
        /// "Conexión inválida" or the exception text. Callers therefore need to tell a one-item
        /// error list from a one-item result.
        /// </summary>
        public System.Collections.Generic.List<AccesoTablas.TRegCategoriasAP> CategoriasAP_Lista(string pConexion, AccesoTablas.ParamFilter pParam)
        {

            System.Collections.Generic.List<AccesoTablas.TRegCategoriasAP> _Return = new System.Collections.Generic.List<AccesoTablas.TRegCategoriasAP>();
            try
            {
                _CategoriasAP = new TCategoriasAP(_Transaccion.Conexion);

                if (ValidarConexion(pConexion))
                {
                    if (_CategoriasAP.Listar(pParam))
                    {
                        // On success, the data-access object's own ColsList is returned in place
                        // of the empty list created above.
                        _Return = _CategoriasAP.ColsList;
                    }
                    else
                    {
                        AccesoTablas.TRegCategoriasAP k = new AccesoTablas.TRegCategoriasAP();
                        k.MsgError = _CategoriasAP.MsgError;
                        _Return.Add(k);
                    }
                }
                else
                {
                    AccesoTablas.TRegCategoriasAP k = new AccesoTablas.TRegCategoriasAP();
                    k.MsgError = "Conexión inválida";
                    _Return = new System.Collections.Generic.List<AccesoTablas.TRegCategoriasAP>() { k };
                }

                _Transaccion.Conexion.Close();

                return _Return;
            }
            catch (Exception ex)
            {
                AccesoTablas.TRegCategoriasAP k = new AccesoTablas.TRegCategoriasAP();
                k.MsgError = ex.Message;
                _Return = new System.Collections.Generic.List<AccesoTablas.TRegCategoriasAP>() { k };

                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message, "CategoriasAP_Lista"); ;
                return _Return;
            }
        }

        /// <summary>
        /// Updates an existing category-change record from the caller's record inside its own
        /// transaction. Returns an empty string after commit; otherwise it returns the data layer's
        /// message, "Conexión inválida" or the exception text, and every failure path rolls back
        /// first.
        /// </summary>
        public string CategoriasAP_Modificar(string pConexion, AccesoTablas.TRegCategoriasAP pCatewgoriasAP)
        {
            try
            {
                // The transaction is begun before the connection is validated, which is why the
                // invalid-connection branch also calls RollBack.
                _Transaccion.BeginTransaction();
                string _Return = "";

                if (ValidarConexion(pConexion))
                {
                    _CategoriasAP = new TCategoriasAP(_Transaccion.Conexion);
                    _CategoriasAP.Cols = pCatewgoriasAP;
                    if (!_CategoriasAP.Modificar())
                    {
                        _Transaccion.RollBack();
                        return _Return = _CategoriasAP.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return _Return = "Conexión inválida";
                }

                _Transaccion.Commit();


                _Transaccion.Conexion.Close();

                return _Return;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message, "CategoriasAP_Modificar");
                return ex.Message;
            }
        }

        /// <summary>
        /// Inserts a new category-change record with the same transaction and return conventions as
        /// CategoriasAP_Modificar: an empty string on success, or the error text after rollback.
        /// </summary>
        public string CategoriasAP_Guardar(string pConexion, AccesoTablas.TRegCategoriasAP pCategoriasAP)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string _Return = "";

                if (ValidarConexion(pConexion))
                {
                    _CategoriasAP = new TCategoriasAP(_Transaccion.Conexion);
                    _CategoriasAP.Cols = pCategoriasAP;
                    if (!_CategoriasAP.Guardar())
                    {
                        _Transaccion.RollBack();
                        return _Return = _CategoriasAP.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return _Return = "Conexión inválida";
                }

                _Transaccion.Commit();

                _Transaccion.Conexion.Close();

                return _Return;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message, "CategoriasAP_Guardar");
                return ex.Message;
            }
        }


        /// <summary>
        /// Deletes the category-change record keyed by company, employee and action number. Returns
        /// an empty string on success, or the error text after rollback.
        /// </summary>
        public string CategoriasAP_Eliminar(string pConexion, Int32 pEmpresa, Int32 pEmpleado, Int32 pNumero)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string _Return = "";

                if (ValidarConexion(pConexion))
                {
                    _CategoriasAP = new TCategoriasAP(_Transaccion.Conexion);
                    _CategoriasAP.Cols.Empresa = pEmpresa;
                    _CategoriasAP.Cols.Empleado = pEmpleado;
                    _CategoriasAP.Cols.Numero = pNumero;
                    if (!_CategoriasAP.Eliminar())
                    {
                        _Transaccion.RollBack();
                        return _Return = _CategoriasAP.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return _Return = "Conexión inválida";
                }

                _Transaccion.Commit();

                _Transaccion.Conexion.Close();

                return _Return;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message, "CategoriasAP_Eliminar ");
                return ex.Message;
            }
        }

        #endregion
        #region CategoriasAP_EmpleadosCambia
        /// <summary>
        /// Moves every active employee selected by pParam to pCategoriaDestino. For each employee
        /// it saves a "CA" personal action and stores a category-change row numbered by that
        /// action, then updates the employee's category. All employees share one transaction, so
        /// the first failure rolls back the changes already made for earlier employees and returns
        /// the message. An empty employee list commits with no changes and returns an empty string.
        /// </summary>
        public string Categoria_CambiaCategoria(string pConexion, AccesoTablas.ParamFilter pParam, Int32 pCategoriaOrigen, Int32 pCategoriaDestino, Decimal pSalarioActual)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string _Return = "";

                if (ValidarConexion(pConexion))
                {
                    _Planilla = new TPlanilla(_Transaccion.Conexion);

                    /*Se listan los empleados activos de la posición */
                    pParam.Tipo = "A";
                    _Empleado = new TEmpleado(_Transaccion.Conexion);
                    // A listing failure rolls back and returns the message prefixed with "Lista
                    // Empleados,".
                    if (!_Empleado.Listar(pParam))
                    {
                        _Transaccion.RollBack();
                        return _Return = "Lista Empleados," + _Empleado.MsgError;
                    }

                    _CategoriasAP = new TCategoriasAP(_Transaccion.Conexion);

                    foreach (WELVAVEX.AccesoTablas.TRegEmpleado k in _Empleado.ColsList)
                    {
                        /* Se crea la accion de personal por el cambio y se actualiza el registro del empleado*/
                        AccesoTablas.TRegAccionPersonal _reg = new AccesoTablas.TRegAccionPersonal();
                        _reg.Empresa = pParam.Empresa;
                        _reg.Empleado_id = k.Empleado;
                        _reg.Tipo = "CA";
                        _reg.Fecha = DateTime.Now.ToString("yyyy/MM/dd");
                        _reg.Comentario = pParam.Descripcion;
                        _reg.Estado = "A";
                        _reg.TipoAccionInformativa = 0;
                        _reg.Usuario_Modifica = pParam.Usuario.ToString();

                        _AccionPer = new TAccionPersonal(_Transaccion.Conexion);
                        _AccionPer.cols = _reg;

                        if (!_AccionPer.Guardar())
                        {
                            _Transaccion.RollBack();
                            return _Return = _AccionPer.MsgError;
                        }

                        /* Se crea el registro del cambio de categoria agrupado por la accion de personal*/
                        AccesoTablas.TRegCategoriasAP cats = new AccesoTablas.TRegCategoriasAP();
                        cats.Empresa = pParam.Empresa;
                        cats.Empleado = k.Empleado;
                        cats.Numero = _AccionPer.cols.Numero;
                        cats.CategoriaOrigen = pCategoriaOrigen;
                        cats.CategoriaDestino = pCategoriaDestino;
                        cats.SalarioAnterior = k.SalarioBase;
                        cats.SalarioActual = pSalarioActual;
                        cats.Usuario_Modifica = pParam.Usuario.ToString();

                        _CategoriasAP.Cols = cats;
                        // A failed insert here rolls back the action just saved for this employee
                        // together with all earlier employees' changes.
                        if (!_CategoriasAP.Guardar())
                        {
                            _Transaccion.RollBack();
                            return _Return = _CategoriasAP.MsgError;
                        }

                        // The listed employee record itself is modified and passed to
                        // CambiarCategoria, which must succeed before the loop moves on to the
                        // next employee.
                        k.Usuario_Modifica = pParam.Usuario.ToString();
                        k.Categoria = pCategoriaDestino;
                        _Empleado.cols = k;
                        if (!_Empleado.CambiarCategoria())
                        {
                            _Transaccion.RollBack();
                            return _Return = _Empleado.MsgError;
                        }
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return _Return = "Conexión inválida";
                }

                // The commit is reached only if all three writes succeeded for every listed
                // employee.
                _Transaccion.Commit();


                _Transaccion.Conexion.Close();

                return _Return;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message, "CategoriasAP_Guardar");
                return ex.Message;
            }
        }


        #endregion
        #region Cese 
        /// <summary>
        /// Reads one cessation record by company, employee and action number; Cese_GuardarDatos
        /// gives this record the same Numero as its "CE" personal action. Failures come back as a
        /// blank record with MsgError set, and exceptions are also logged through Save_Msg.
        /// </summary>
        public AccesoTablas.TRegCese Cese_Consulta(string pConexion, Int32 Empresa, Int32 Empleado, Int32 Numero)
        {
            AccesoTablas.TRegCese _Return = new AccesoTablas.TRegCese();

            try
            {
                _Cese = new WELVAVEX.RH.TCese(_Transaccion.Conexion);

                if (ValidarConexion(pConexion))
                {
                    _Cese.Cols.Empresa = Empresa;
                    _Cese.Cols.Empleado = Empleado;
                    _Cese.Cols.Numero = Numero;


                    if (_Cese.ListKey())
                    {
                        _Return = _Cese.Cols;
                    }
                    else
                    {
                        _Return.MsgError = _Cese.MsgError;
                    }
                }
                else
                {
                    AccesoTablas.TRegCese k = new AccesoTablas.TRegCese();
                    k.MsgError = "Conexión inválida";
                    _Return = k;
                }

                _Transaccion.Conexion.Close();

                return _Return;

            }
            catch (Exception ex)
            {
                AccesoTablas.TRegCese k = new AccesoTablas.TRegCese();
                k.MsgError = ex.Message;
                _Return = k;
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message, "Cese_Consulta");
                return _Return;
            }

        }


        /// <summary>
        /// Lists the cessation records matching pParam. Failures are reported as a single-item list
        /// whose record carries MsgError, the same in-band convention as CategoriasAP_Lista.
        /// </summary>
        public System.Collections.Generic.List<AccesoTablas.TRegCese> Cese_Lista(string pConexion, AccesoTablas.ParamFilter pParam)
        {

            System.Collections.Generic.List<AccesoTablas.TRegCese> _Return = new System.Collections.Generic.List<AccesoTablas.TRegCese>();
            try
            {
                _Cese = new TCese(_Transaccion.Conexion);

                if (ValidarConexion(pConexion))
                {
                    if (_Cese.Listar(pParam))
                    {
                        _Return = _Cese.ColsList;
                    }
                    else
                    {
                        AccesoTablas.TRegCese k = new AccesoTablas.TRegCese();
                        k.MsgError = _Cese.MsgError;
                        _Return.Add(k);
                    }
                }
                else
                {
                    AccesoTablas.TRegCese k = new AccesoTablas.TRegCese();
                    k.MsgError = "Conexión inválida";
                    _Return = new System.Collections.Generic.List<AccesoTablas.TRegCese>() { k };
                }

                _Transaccion.Conexion.Close();

                return _Return;
            }
            catch (Exception ex)
            {
                AccesoTablas.TRegCese k = new AccesoTablas.TRegCese();
                k.MsgError = ex.Message;
                _Return = new System.Collections.Generic.List<AccesoTablas.TRegCese>() { k };

                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message, "Cese_Lista");
                return _Return;
            }
        }

        /// <summary>
        /// Same shape as Cese_Lista, but the list is filled through ConsultarDatosCese instead of
        /// Listar. Errors still come back as a single record with MsgError.
        /// </summary>
        public System.Collections.Generic.List<AccesoTablas.TRegCese> Cese_ConsultarDetalle(string pConexion, AccesoTablas.ParamFilter pParam)
        {

            System.Collections.Generic.List<AccesoTablas.TRegCese> _Return = new System.Collections.Generic.List<AccesoTablas.TRegCese>();
            try
            {
                _Cese = new TCese(_Transaccion.Conexion);

                if (ValidarConexion(pConexion))
                {
                    if (_Cese.ConsultarDatosCese(pParam))
                    {
                        _Return = _Cese.ColsList;
                    }
                    else
                    {
                        AccesoTablas.TRegCese k = new AccesoTablas.TRegCese();
                        k.MsgError = _Cese.MsgError;
                        _Return.Add(k);
                    }
                }
                else
                {
                    AccesoTablas.TRegCese k = new AccesoTablas.TRegCese();
                    k.MsgError = "Conexión inválida";
                    _Return = new System.Collections.Generic.List<AccesoTablas.TRegCese>() { k };
                }

                _Transaccion.Conexion.Close();

                return _Return;
            }
            catch (Exception ex)
            {
                AccesoTablas.TRegCese k = new AccesoTablas.TRegCese();
                k.MsgError = ex.Message;
                _Return = new System.Collections.Generic.List<AccesoTablas.TRegCese>() { k };

                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message, "Cese_Lista");
                return _Return;
            }
        }

        /// <summary>
        /// Passes the caller's record straight to TCese.Modificar and issues no personal-action
        /// update itself, unlike Cese_GuardarDatos with Modificar set. Returns an empty string
        /// after commit, or the error text after rollback.
        /// </summary>
        public string Cese_Modificar(string pConexion, AccesoTablas.TRegCese pCese)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string _Return = "";

                if (ValidarConexion(pConexion))
                {
                    _Cese = new TCese(_Transaccion.Conexion);
                    _Cese.Cols = pCese;
                    if (!_Cese.Modificar())
                    {
                        _Transaccion.RollBack();
                        return _Return = _Cese.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return _Return = "Conexión inválida";
                }

                _Transaccion.Commit();


                _Transaccion.Conexion.Close();

                return _Return;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message, "Cese_Modificar");
                return ex.Message;
            }
        }

        /// <summary>
        /// Inserts the caller's cessation record as given, including its Numero, and creates no
        /// personal action itself; Cese_GuardarDatos is the path that generates the action number.
        /// Returns an empty string on success, or the error text after rollback.
        /// </summary>
        public string Cese_Guardar(string pConexion, AccesoTablas.TRegCese pCese)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string _Return = "";

                if (ValidarConexion(pConexion))
                {
                    _Cese = new TCese(_Transaccion.Conexion);
                    _Cese.Cols = pCese;
                    if (!_Cese.Guardar())
                    {
                        _Transaccion.RollBack();
                        return _Return = _Cese.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return _Return = "Conexión inválida";
                }

                _Transaccion.Commit();

                _Transaccion.Conexion.Close();

                return _Return;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message, "Cese_Guardar");
                return ex.Message;
            }
        }

        /// <summary>
        /// Saves a cessation together with its personal action in one transaction. With Modificar
        /// true, it reloads both records by company, employee and Numero, updates the action's
        /// comment and date, and copies selected fields onto the stored cessation. Otherwise it
        /// creates a "CE" action and inserts the cessation under that action's number. Returns an
        /// empty string on success, or the error text after rollback.
        /// </summary>
        public string Cese_GuardarDatos(string pConexion, AccesoTablas.TRegCese pCese, bool Modificar, string Comentario)
        {
            string _StrRet = "";


            // On an invalid connection no transaction is opened, and "Conexión inválida" is
            // returned.
            if (ValidarConexion(pConexion))
            {
                try
                {
                    TEmpleado _Empl = new TEmpleado(_Transaccion.Conexion);
                    WELVAVEX.Planillas.TAccionPersonal _TAccionPersonal = new TAccionPersonal(_Transaccion.Conexion);
                    TCese _TCese = new TCese(_Transaccion.Conexion);

                    // The data-access objects are created before BeginTransaction, and all reads
                    // and writes that follow run inside that transaction.
                    _Transaccion.BeginTransaction();
                    if (Modificar)
                    {
                        _TCese.Cols.Empresa = pCese.Empresa;
                        _TCese.Cols.Empleado = pCese.Empleado;
                        _TCese.Cols.Numero = pCese.Numero;
                        // Loads the stored cessation, so that columns not supplied by the edit
                        // keep their stored values when R is written back.
                        _TCese.ListKey();

                        _TAccionPersonal.cols.Empresa = pCese.Empresa;
                        _TAccionPersonal.cols.Empleado_id = pCese.Empleado;
                        _TAccionPersonal.cols.Numero = pCese.Numero;
                        // The action shares the cessation's key, so pCese.Numero locates it. Only
                        // Comentario and Fecha are changed, and the date is formatted as
                        // "yyyy/MM/dd", as in the insert branch.
                        _TAccionPersonal.ListKey();
                        _TAccionPersonal.cols.Comentario = Comentario;
                        _TAccionPersonal.cols.Fecha = string.Format("{0:yyyy/MM/dd}", pCese.Fecha);
                        if (!_TAccionPersonal.Modificar())
                        {
                            throw new Exception(_TAccionPersonal.MsgError);
                        }

                        // R starts from the stored record and takes the caller's Fecha, Tipo,
                        // DiasAplicar, Desde, Hasta and Usuario_Modifica. All other columns come
                        // from the ListKey load above.
                        AccesoTablas.TRegCese R = _TCese.Cols;
                        R.Fecha = pCese.Fecha;
                        R.Tipo = pCese.Tipo;
                        R.DiasAplicar = pCese.DiasAplicar;
                        R.Desde = pCese.Desde;
                        R.Hasta = pCese.Hasta;
                        R.Usuario_Modifica = pCese.Usuario_Modifica;

                        _TCese.Cols = R;

                        if (!_TCese.Modificar())
                        {
                            throw new Exception(_TCese.MsgError);
                        }
                    }
                    else
                    {
                        _TAccionPersonal.cols.Empleado_id = pCese.Empleado;
                        _TAccionPersonal.cols.Empresa = pCese.Empresa;
                        _TAccionPersonal.cols.Comentario = Comentario;
                        // The new action must be saved before the cessation, because its generated
                        // Numero becomes the cessation's key.
                        _TAccionPersonal.cols.Tipo = "CE";
                        _TAccionPersonal.cols.Fecha = string.Format("{0:yyyy/MM/dd}", pCese.Fecha);
                        _TAccionPersonal.cols.Estado = "A";
                        if (!_TAccionPersonal.Guardar())
                        {
                            throw new Exception(_TAccionPersonal.MsgError);
                        }
                        _TCese.Cols = pCese;
                        // The caller's record is stored with Numero replaced by the new action's
                        // number. This lets Cese_Consulta and the action lookup in the edit branch
                        // find the pair by the same key.
                        _TCese.Cols.Numero = _TAccionPersonal.cols.Numero;
                        if (!_TCese.Guardar())
                        {
                            throw new Exception(_TCese.MsgError);
                        }
                    }



                    // The commit happens only after both the action and the cessation writes
                    // succeed; either failure throws into the rollback below.
                    _Transaccion.Commit();
                    _Transaccion.Conexion.Close();



                }
                catch (Exception ex)
                {
                    _Transaccion.RollBack();
                    _StrRet = ex.Message;
                }


            }
            else
            {
                _StrRet = "Conexión inválida";
            }

            return _StrRet;
        }

        /// <summary>
        /// Deletes the cessation record keyed by company, employee and number in its own
        /// transaction. Returns an empty string on success, or the error text after rollback.
        /// </summary>
        public string Cese_Eliminar(string pConexion, Int32 Empresa, Int32 Empleado, Int32 Numero)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string _Return = "";

                if (ValidarConexion(pConexion))
                {
                    _Cese = new TCese(_Transaccion.Conexion);
                    _Cese.Cols.Empresa = Empresa;
                    _Cese.Cols.Empleado = Empleado;
                    _Cese.Cols.Numero = Numero;
                    if (!_Cese.Eliminar())
                    {
                        _Transaccion.RollBack();
                        return _Return = _Cese.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return _Return = "Conexión inválida";
                }

                _Transaccion.Commit();

                _Transaccion.Conexion.Close();

                return _Return;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message, "Cese_Eliminar ");
                return ex.Message;
            }
        }
        #endregion
        #region DocumentosxEmpleado
        /// <summary>
        /// Reads one employee document by company, employee, document type id and Nombre. When
        /// ListKey finds nothing, the blank record is returned without MsgError, so a missing
        /// document is not reported as an error. An invalid connection or an exception sets
        /// MsgError, and exceptions are also logged.
        /// </summary>
        public AccesoTablas.TRegDocumentosxEmpleado DocumentosxEmpleado_Consulta(string pConexion, Int32 pEmpresa, Int32 pEmpleado, Int16 pId, string pDoc)
        {
            AccesoTablas.TRegDocumentosxEmpleado _Return = new AccesoTablas.TRegDocumentosxEmpleado();

            try
            {
                _DocumentosxEmpleado = new TDocumentosxEmpleado(_Transaccion.Conexion);

                if (ValidarConexion(pConexion))
                {
                    _DocumentosxEmpleado = new TDocumentosxEmpleado(_Transaccion.Conexion);
                    _DocumentosxEmpleado.Cols.Empresa = pEmpresa;
                    _DocumentosxEmpleado.Cols.Empleado = pEmpleado;
                    _DocumentosxEmpleado.Cols.IdTipoDocumento = pId;
                    _DocumentosxEmpleado.Cols.Nombre = pDoc;


                    // Only a successful lookup replaces the blank record with the loaded Cols.
                    if (_DocumentosxEmpleado.ListKey())
                    {
                        _Return = _DocumentosxEmpleado.Cols;
                    }
                }
                else
                {
                    AccesoTablas.TRegDocumentosxEmpleado p = new AccesoTablas.TRegDocumentosxEmpleado();
                    p.MsgError = "Conexión inválida";
                    _Return = p;
                }

                _Transaccion.Conexion.Close();

                return _Return;

            }
            catch (Exception ex)
            {
                AccesoTablas.TRegDocumentosxEmpleado p = new AccesoTablas.TRegDocumentosxEmpleado();
                p.MsgError = ex.Message;
                _Return = p;
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message, "DocumentosxEmpleado_Consulta ");
                return _Return;
            }

        }


        /// <summary>
        /// Lists the employee documents matching pParam. Failures come back as a single record
        /// carrying MsgError, as in the other list methods.
        /// </summary>
        public System.Collections.Generic.List<AccesoTablas.TRegDocumentosxEmpleado> DocumentosxEmpleado_Lista(string pConexion, AccesoTablas.ParamFilter pParam)
        {

            System.Collections.Generic.List<AccesoTablas.TRegDocumentosxEmpleado> _Return = new System.Collections.Generic.List<AccesoTablas.TRegDocumentosxEmpleado>();
            try
            {
                _DocumentosxEmpleado = new TDocumentosxEmpleado(_Transaccion.Conexion);

                if (ValidarConexion(pConexion))
                {
                    if (_DocumentosxEmpleado.Listar(pParam))
                    {
                        _Return = _DocumentosxEmpleado.ColsList;
                    }
                    else
                    {
                        AccesoTablas.TRegDocumentosxEmpleado k = new AccesoTablas.TRegDocumentosxEmpleado();
                        k.MsgError = _DocumentosxEmpleado.MsgError;
                        _Return.Add(k);
                    }
                }
                else
                {
                    AccesoTablas.TRegDocumentosxEmpleado k = new AccesoTablas.TRegDocumentosxEmpleado();
                    k.MsgError = "Conexión inválida";
                    _Return = new System.Collections.Generic.List<AccesoTablas.TRegDocumentosxEmpleado>() { k };
                }

                _Transaccion.Conexion.Close();

                return _Return;
            }
            catch (Exception ex)
            {
                AccesoTablas.TRegDocumentosxEmpleado k = new AccesoTablas.TRegDocumentosxEmpleado();
                k.MsgError = ex.Message;
                _Return = new System.Collections.Generic.List<AccesoTablas.TRegDocumentosxEmpleado>() { k };

                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message, "DocumentosxEmpleado_Lista");
                return _Return;
            }
        }

        /// <summary>
        /// Updates an employee document from the caller's record inside its own transaction.
        /// Returns an empty string after commit, or the data layer's message, "Conexión inválida"
        /// or the exception text after rollback.
        /// </summary>
        public string DocumentosxEmpleado_Modificar(string pConexion, AccesoTablas.TRegDocumentosxEmpleado pDocumentosxEmpleado)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string _Return = "";

                if (ValidarConexion(pConexion))
                {
                    _DocumentosxEmpleado = new TDocumentosxEmpleado(_Transaccion.Conexion);
                    _DocumentosxEmpleado.Cols = pDocumentosxEmpleado;
                    if (!_DocumentosxEmpleado.Modificar())
                    {
                        _Transaccion.RollBack();
                        return _Return = _DocumentosxEmpleado.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return _Return = "Conexión inválida";
                }

                _Transaccion.Commit();


                _Transaccion.Conexion.Close();

                return _Return;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message, "DocumentosxEmpleado_Modificar ");
                return ex.Message;
            }
        }

        /// <summary>
        /// Inserts an employee document with the same transaction handling as
        /// DocumentosxEmpleado_Modificar. On success the connection is closed and an empty string
        /// is returned.
        /// </summary>
        public string DocumentosxEmpleado_Guardar(string pConexion, AccesoTablas.TRegDocumentosxEmpleado pDocumentosxEmpleado)
        {
            try
            {
                _Transaccion.BeginTransaction();
                string _Return = "";

                if (ValidarConexion(pConexion))
                {
                    _DocumentosxEmpleado = new TDocumentosxEmpleado(_Transaccion.Conexion);
                    _DocumentosxEmpleado.Cols = pDocumentosxEmpleado;
                    if (!_DocumentosxEmpleado.Guardar())
                    {
                        _Transaccion.RollBack();
                        return _Return = _DocumentosxEmpleado.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return _Return = "Conexión inválida";
                }

                _Transaccion.Commit();

                _Transaccion.Conexion.Close();

                return _Return;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                WELVAVEX.Mensajes.Metodos.Save_Msg(this, ex.Message, "DocumentosxEmpleado_Guardar");
                return ex.Message;
            }
        }

        #endregion
    }
}

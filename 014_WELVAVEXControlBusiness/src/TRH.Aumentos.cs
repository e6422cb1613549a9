/*
 * Implements salary-increase, position-change and batch salary-increase operations for the TRH
 * business class. Each public method checks the pConexion argument with ValidarConexion and builds
 * its table objects on the connection of the shared _Transaccion field. Writes run inside a
 * begin/commit/rollback cycle on that transaction, and the connection is closed after a commit.
 * Failures come back to the caller as a message string, or as a one-element list whose record
 * carries MsgError, rather than as exceptions. Multi-step changes first save a personnel-action
 * record, then use its generated Numero to link the increase or position-change record to it.
 */
using WELVAVEX.AccesoTablas;
using WELVAVEX.Mensajes;
using WELVAVEX.Planillas;
using WELVAVEX.RH;
using System;
using System.Collections.Generic;
using System.Linq;
using WELVAVEX.Seguridad;
using System.ServiceModel;
using WELVAVEX.Generales;

namespace WELVAVEX.ControlBusiness
{
    #region TRH

    public partial class TRH : TControlBusiness
    {
        /// <summary>
        /// Saves one increase record as supplied by the caller. On success it returns the Numero
        /// that TAumentos.Guardar left in Cols, as text. On failure it returns the error message
        /// instead, so callers must tell a number apart from a message.
        /// </summary>
        public string Aumento_Guardar(string pConexion, TRegAumento pAumento)
        {
            try
            {
                // The transaction is opened before the connection check, so the invalid-connection
                // branch below must also roll it back.
                _Transaccion.BeginTransaction();

                string Resp = "";

                if (ValidarConexion(pConexion))
                {
                    _Aumentos = new TAumentos(_Transaccion.Conexion);

                    _Aumentos.Cols = pAumento;

                    if (!_Aumentos.Guardar())
                    {
                        _Transaccion.RollBack();

                        return Resp = _Aumentos.MsgError;
                    }

                    // Resp is read from _Aumentos.Cols after Guardar, so it holds the Numero that
                    // the save assigned, not whatever the caller sent in.
                    Resp = _Aumentos.Cols.Numero.ToString();
                }
                else
                {
                    _Transaccion.RollBack();
                    return Resp = "Conexión inválida";
                }

                _Transaccion.Commit();
                _Transaccion.Conexion.Close();

                return Resp;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                // Any exception is passed with the method name to Metodos.Save_Msg, and its
                // message is returned as the result string.
                Metodos.Save_Msg(this, ex.Message, "Aumento_Guardar");
                return ex.Message;
            }
        }

        /// <summary>
        /// Applies a salary change to every active employee selected by AumentoPor and ValorFiltro,
        /// all in one transaction. For each employee it writes an "AU" action record, then an
        /// increase record linked to that action's Numero, then the new base, daily and hourly
        /// salary. Any failure for any employee throws, which rolls back every employee already
        /// processed. It returns "" on success and the error text otherwise.
        /// </summary>
        public string AumentoSalarial_Aplicar(string pConexion, int Empresa, string AumentoPor, int ValorFiltro, decimal SalarioBaseE, string TipoAumento,
            decimal ValorAumento, string Comentario, string Usuario)
        {
            string Resp = "";
            decimal SalarioBase = 0;
            decimal SalarioExt = 0;
            decimal SalarioExt2 = 0;
            decimal SalarioBase2 = 0;
            decimal Tipo_Cambio = 0;
            decimal DiasPeriodo = 0;
            decimal HorasPeriodo = 0;
            int Consecutivo = 0;
            decimal SalarioHora = 0;
            decimal SalarioDia = 0;

            // The connection is validated before the transaction is opened, so the invalid branch
            // below has nothing to roll back.
            if (ValidarConexion(pConexion))
            {
                try
                {
                    TRegTipoJornada lRegTipJor;
                    // All table objects are built on _Transaccion.Conexion, so their reads and
                    // writes take part in the transaction begun below.
                    TEmpleado lEmpleado = new TEmpleado(_Transaccion.Conexion);
                    TParametrosGenerales lParam = new TParametrosGenerales(_Transaccion.Conexion);
                    TTipoJornada lTipoJornada = new TTipoJornada(_Transaccion.Conexion);
                    TAccionPersonal lAccionPersonal = new TAccionPersonal(_Transaccion.Conexion);
                    TAumentos lAumentos = new TAumentos(_Transaccion.Conexion);
                    lRegTipJor = new TRegTipoJornada();

                    _Transaccion.BeginTransaction();

                    // AumentoPor picks the filter field: "A" area, "D" department, "S" section,
                    // "O" office, "E" a single employee Id, and "P" position. Each filter asks for
                    // Tipo "A". Any other code makes no listing call.
                    switch (AumentoPor)
                    {
                        case "A":
                            lEmpleado.Listar(new ParamFilter { Empresa = Empresa, Area = ValorFiltro, Tipo = "A" });
                            break;
                        case "D":
                            lEmpleado.Listar(new ParamFilter { Empresa = Empresa, Depto = ValorFiltro, Tipo = "A" });
                            break;
                        case "S":
                            lEmpleado.Listar(new ParamFilter { Empresa = Empresa, Seccion = ValorFiltro, Tipo = "A" });
                            break;
                        case "O":
                            lEmpleado.Listar(new ParamFilter { Empresa = Empresa, Oficina = ValorFiltro, Tipo = "A" });
                            break;
                        case "E":
                            lEmpleado.Listar(new ParamFilter { Empresa = Empresa, Id = ValorFiltro, Tipo = "A" });
                            break;
                        case "P":
                            lEmpleado.Listar(new ParamFilter { Empresa = Empresa, Puesto = ValorFiltro, Tipo = "A" });
                            break;
                    }

                    // The exchange rate is read once for the company and reused for every employee
                    // in the loop.
                    lParam.Cols.ID = Empresa;
                    lParam.ListKey();
                    Tipo_Cambio = lParam.Cols.Tipo_Cambio;
                    // All work-day types are loaded once with an empty filter. The loop then looks
                    // up each employee's type in memory.
                    lTipoJornada.Listar(new ParamFilter { });
                    foreach (var v in lEmpleado.ColsList)
                    {
                        // SalarioBase2 keeps the untouched base salary so the increase record can
                        // store it as SalarioAnterior after SalarioBase is recalculated.
                        SalarioBase = v.SalarioBase;
                        SalarioExt = v.Salario_Base_Extranjera;
                        int Moneda = v.Moneda_Salario;
                        SalarioBase2 = v.SalarioBase;
                        // If no work-day type matches v.TipoJornada, FirstOrDefault yields null.
                        // The next line then throws, and the whole run is rolled back.
                        lRegTipJor = lTipoJornada.ColsList.Where(x => x.Id == v.TipoJornada).FirstOrDefault();
                        DiasPeriodo = Convert.ToDecimal(lRegTipJor.DiasPeriodo);
                        HorasPeriodo = Convert.ToDecimal(lRegTipJor.HorasPeriodo);

                        // For a single-employee run paid in currency 1, the caller's SalarioBaseE
                        // replaces the stored foreign base before the increase is applied.
                        // Example: SalarioBaseE 1000 at rate 500 sets SalarioExt 1000 and
                        // SalarioBase 500000.
                        if (AumentoPor=="E")
                        {
                            if (Moneda==1)
                            {
                                SalarioExt = SalarioBaseE;
                                SalarioBase = SalarioBaseE*Tipo_Cambio;
                            }
                        }

                        // "P" is a percentage raise. Example in currency 1: SalarioExt 1000,
                        // ValorAumento 5 and rate 500 give 1000 + 50 = 1050.000, and SalarioBase
                        // 525000.000. In other currencies the local base is raised directly and
                        // the foreign base is zeroed.
                        if (TipoAumento == "P")
                        {
                            if (Moneda==1)
                            {
                                SalarioExt = Math.Round(SalarioExt + (SalarioExt * (ValorAumento / 100)), 3);
                                SalarioBase = Math.Round(SalarioExt * Tipo_Cambio, 3);
                            }
                            else
                            {
                                SalarioExt = 0;
                                SalarioBase = Math.Round(SalarioBase + (SalarioBase * (ValorAumento / 100)), 3);
                            }
                        }
                        else if (TipoAumento == "M")
                        {

                            // "M" adds a fixed local amount. For currency 1 it is first converted:
                            // 1000 + 25000/500 = 1050, times 500 = 525000. Math.Round without a
                            // digit count rounds these results to whole units, unlike the
                            // 3-decimal rounding in the "P" branch.
                            if (Moneda==1)
                            {
                                SalarioExt = Math.Round(SalarioExt + (ValorAumento/Tipo_Cambio), 3);
                                SalarioBase = Math.Round(SalarioExt * Tipo_Cambio);
                            }
                            else
                            {
                                SalarioExt = 0;
                                SalarioBase = Math.Round(SalarioBase + ValorAumento);
                            }
                        }
                        else
                        {
                            // Any other TipoAumento treats ValorAumento as the new salary itself,
                            // not as an increment. For currency 1 it is the foreign amount: 1100
                            // at rate 500 gives SalarioBase 550000.000.
                            if (Moneda == 1)
                            {
                                SalarioExt = ValorAumento;
                                SalarioBase = Math.Round(ValorAumento * Tipo_Cambio, 3);
                            }
                            else
                            {
                                SalarioBase = ValorAumento;
                                SalarioExt = 0;
                            }
                        }



                        #region #. Registrar Accion (Historico)

                        // The action record is saved before the increase record, because its
                        // generated Numero becomes the increase's Numero and ties the two rows
                        // together.
                        lAccionPersonal.cols = new TRegAccionPersonal
                        {
                            Empresa = Empresa,
                            Empleado_id = v.Empleado,
                            Tipo = "AU",
                            Fecha = DateTime.Now.ToString("yyyy/MM/dd"),
                            Comentario = Comentario,
                            Estado = "A",
                            Usuario_Modifica = Usuario
                        };

                        if (!lAccionPersonal.Guardar())
                        {
                            throw new Exception(lAccionPersonal.MsgError);
                        }

                        Consecutivo = lAccionPersonal.cols.Numero;

                        #endregion

                        // The increase row stores the salary before and after this run, with Tipo
                        // "N", under the action's number.
                        lAumentos.Cols = new TRegAumento
                        {
                            Empresa = Empresa,
                            Empleado = v.Empleado,
                            Numero = Consecutivo,
                            Tipo = "N",
                            SalarioAnterior = SalarioBase2,
                            SalarioActual = SalarioBase,
                            Usuario_Modifica = Usuario
                        };

                        if (!lAumentos.Guardar())
                        {
                            throw new Exception(lAumentos.MsgError);
                        }

                        #region #. Cálculo Salario Hora, Salario Día

                        // Daily and hourly pay are derived from the new base using the employee's
                        // work-day type. Example: 525000 over 30 days is 17500.000, and over 240
                        // hours is 2187.500. A zero period makes the division throw and rolls back
                        // the run.
                        SalarioDia = Math.Round(SalarioBase / DiasPeriodo, 3);
                        SalarioHora = Math.Round(SalarioBase / HorasPeriodo, 3);

                        #endregion

                        // Only the salary fields, keys and user are filled, and this record is
                        // passed to ActualizarSalario for the employee.
                        lEmpleado.cols = new TRegEmpleado
                        {
                            Empresa = Empresa,
                            Empleado = v.Empleado,
                            SalarioBase = SalarioBase,
                            SalHora = SalarioHora,
                            SalDia = SalarioDia,
                            Salario_Base_Extranjera = SalarioExt,
                            Usuario_Modifica = Usuario
                        };

                        if (!lEmpleado.ActualizarSalario())
                        {
                            throw new Exception(lEmpleado.MsgError);
                        }
                    }

                    // The commit happens only after every selected employee has gone through all
                    // three writes.
                    _Transaccion.Commit();
                    _Transaccion.Conexion.Close();
                }
                catch (Exception ex)
                {
                    // Unlike the other methods, this catch does not call Metodos.Save_Msg. It only
                    // rolls back and returns the message.
                    _Transaccion.RollBack();
                    Resp = ex.Message;
                }
            }
            else
            {
                Resp = "Conexión inválida";
            }

            return Resp;
        }

        /// <summary>
        /// Saves one position-change record as supplied by the caller, inside its own transaction.
        /// It returns "" on success or the error text. The transaction is opened before the
        /// connection check, so both failure branches roll it back.
        /// </summary>
        public string CambioPuestos_Guardar(string pConexion, TRegCambioPuestos pCambioPuestos)
        {
            try
            {
                _Transaccion.BeginTransaction();

                string Resp = "";

                if (ValidarConexion(pConexion))
                {
                    _CambioPuestos = new TCambioPuestos(_Transaccion.Conexion);

                    _CambioPuestos.Cols = pCambioPuestos;

                    if (!_CambioPuestos.Guardar())
                    {
                        _Transaccion.RollBack();

                        return Resp = _CambioPuestos.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return Resp = "Conexión inválida";
                }

                _Transaccion.Commit();
                _Transaccion.Conexion.Close();

                return Resp;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "CambioPuestos_Guardar");
                return ex.Message;
            }
        }

        /// <summary>
        /// Moves one employee from pPuestoAnt to pPuestoAct in three linked writes: an "OC" action
        /// record, a position-change record carrying that action's Numero, and the employee's
        /// Puesto update. A failure at any step rolls back the earlier steps and returns the step's
        /// message. It returns "" on success.
        /// </summary>
        public string Puesto_CambiaPuesto(string pConexion, ParamFilter pParam, int pPuestoAnt, int pPuestoAct)
        {
            try
            {
                _Transaccion.BeginTransaction();

                string Resp = "";

                if (ValidarConexion(pConexion))
                {
                    _Planilla          = new TPlanilla(_Transaccion.Conexion);
                    pParam.Tipo        = "A";
                    _Empleado          = new TEmpleado(_Transaccion.Conexion);

                    // The employee is loaded first so the later update starts from the stored
                    // record, with only Puesto and the user replaced. A failed lookup returns its
                    // message prefixed with "ConsultaEmpleado,".
                    if (!_Empleado.ConsultaEmpleado("", pParam.Empresa, pParam.Empleado))
                    {
                        _Transaccion.RollBack();
                        return Resp = "ConsultaEmpleado," + _Empleado.MsgError;
                    }

                    TRegEmpleado pEmpleado  = new TRegEmpleado();
                    pEmpleado               = _Empleado.cols;
                    _CambioPuesto           = new TCambioPuestos(_Transaccion.Conexion);
                    // Comentario comes from pParam.Descripcion, and the user id is converted to
                    // text for Usuario_Modifica.
                    TRegAccionPersonal pReg = new TRegAccionPersonal
                    {
                        Empresa = pParam.Empresa,
                        Empleado_id = pEmpleado.Empleado,
                        Tipo = "OC",
                        Fecha = DateTime.Now.ToString("yyyy/MM/dd"),
                        Comentario = pParam.Descripcion,
                        Estado = "A",
                        TipoAccionInformativa = 0,
                        Usuario_Modifica = pParam.Usuario.ToString()
                    };

                    _AccionPer      = new TAccionPersonal(_Transaccion.Conexion);
                    _AccionPer.cols = pReg;
                    if (!_AccionPer.Guardar())
                    {
                        _Transaccion.RollBack();
                        return Resp = _AccionPer.MsgError;
                    }

                    // Numero is read back from _AccionPer after Guardar, linking the position
                    // change to the action just saved.
                    TRegCambioPuestos pCam = new TRegCambioPuestos
                    {
                        Empresa = pParam.Empresa,
                        Empleado = pEmpleado.Empleado,
                        Numero = _AccionPer.cols.Numero,
                        PuestoAnterior = pPuestoAnt,
                        PuestoActual = pPuestoAct,
                        Usuario_Modifica = pParam.Usuario.ToString()
                    };

                    _CambioPuesto.Cols = pCam;
                    if (!_CambioPuesto.Guardar())
                    {
                        _Transaccion.RollBack();
                        return Resp = _CambioPuesto.MsgError;
                    }

                    // The loaded employee record is reused, so ActualizarPuesto receives every
                    // stored field with only Puesto and Usuario_Modifica changed.
                    pEmpleado.Usuario_Modifica = pParam.Usuario.ToString();
                    pEmpleado.Puesto = pPuestoAct;
                    _Empleado.cols = pEmpleado;
                    if (!_Empleado.ActualizarPuesto())
                    {
                        _Transaccion.RollBack();
                        return Resp = _Empleado.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return Resp = "Conexión inválida";
                }

                _Transaccion.Commit();
                _Transaccion.Conexion.Close();

                return Resp;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "Puesto_CambiaPuesto");
                return ex.Message;
            }
        }

        #region Aumento Salarial Por Lote

        /// <summary>
        /// Creates a batch-increase header and one detail row per employee returned by
        /// ListarActivosValidaTipoAccion, all in one transaction. Each detail row holds a suggested
        /// increment in MontoAplicaSug. It returns the saved detail rows. On any failure the whole
        /// batch is rolled back and a single record carrying MsgError is returned instead.
        /// </summary>
        public List<TRegCargaAumentoExcelDetalle> CargaAumentoExcel_GenerarDetalle(string pConexion, int Empresa,
            string TipoAumento, decimal Monto, decimal Porcentaje, string Comentario, string TipoAccion, string Usuario)
        {
            int Id = 0;
            string Nombre = "";
            decimal Salario_Rec;
            Salario_Rec = 0;
            decimal Tipo_Cambio = 0;

            List<TRegCargaAumentoExcelDetalle> lRegAumentoC = new List<TRegCargaAumentoExcelDetalle>();

            if (ValidarConexion(pConexion))
            {
                try
                {
                    TRegCargaAumentoExcelDetalle lRegCargaAumentoExcelDetalle = new TRegCargaAumentoExcelDetalle();
                    TEmpleado lEmpleado = new TEmpleado(_Transaccion.Conexion);
                    TParametrosGenerales lParam = new TParametrosGenerales(_Transaccion.Conexion);

                    TCargaAumentoExcel lArchivoC = new TCargaAumentoExcel(_Transaccion.Conexion);
                    TCargaAumentoExcelDetalle lArchivoE = new TCargaAumentoExcelDetalle(_Transaccion.Conexion);

                    _Transaccion.BeginTransaction();

                    // The company's exchange rate is needed to convert a local Monto into the
                    // foreign currency for employees paid in currency 1.
                    lParam.Cols.ID = Empresa;
                    lParam.ListKey();
                    Tipo_Cambio = lParam.Cols.Tipo_Cambio;

                    #region #. Crear Archivo

                    // The header is saved first, because its generated Id is the key that every
                    // detail row below is stored under.
                    lArchivoC.Cols.Empresa = Empresa;
                    lArchivoC.Cols.Usuario_Crea = Usuario;
                    lArchivoC.Cols.Comentario = Comentario;
                    lArchivoC.Cols.Monto = Monto;
                    lArchivoC.Cols.Porcentaje = Porcentaje;
                    lArchivoC.Cols.Fecha_crea = DateTime.Now;
                    lArchivoC.Cols.Usuario_Modifica = Usuario;

                    if (!lArchivoC.Guardar())
                    {
                        throw new Exception(lArchivoC.MsgError);
                    }

                    Id = lArchivoC.Cols.Id;

                    #endregion

                    lEmpleado.ListarActivosValidaTipoAccion(Empresa, TipoAccion);

                    // Employees are processed in ascending Empleado order, so the returned list
                    // follows that order too.
                    foreach (var v in lEmpleado.ColsList.OrderBy(x => x.Empleado))
                    {
                        // Name parts are trimmed and joined with single spaces. An empty second
                        // surname therefore leaves a trailing space, as in "Ana Mora ".
                        Nombre = v.Nombre.Trim() + " " + v.Apellido1.Trim() + " " + v.Apellido2.Trim();

                        // Here the suggestion is the increment only, not the new salary. Example:
                        // 10 percent of SalarioBase 400000 is 40000. For currency 1 the percentage
                        // applies to the foreign base instead.
                        if (TipoAumento == "P")
                        {
                            if (v.Moneda_Salario == 1)
                            {
                                Salario_Rec = v.Salario_Base_Extranjera * (Porcentaje / 100);
                            }
                            else
                            {
                                Salario_Rec = v.SalarioBase * (Porcentaje / 100);
                            }
                        }
                        else
                        {
                            // Without "P", the fixed Monto is suggested as is, or as Monto divided
                            // by the exchange rate for currency 1. Example: 20000 at rate 500
                            // gives 40.
                            if (v.Moneda_Salario == 1)
                            {
                                Salario_Rec = (Monto / Tipo_Cambio);
                            }
                            else
                            {
                                Salario_Rec = Monto;
                            }
                        }

                        // SalarioActual and the foreign base are copied from the employee so the
                        // detail row keeps the salary it was suggested against.
                        lRegCargaAumentoExcelDetalle = new TRegCargaAumentoExcelDetalle
                        {
                            Empresa = Empresa,
                            Id = Id,
                            Empleado = v.Empleado,
                            Nombre = Nombre,
                            Cedula = v.Cedula.Trim(),
                            SalarioActual = v.SalarioBase,
                            Usuario_Modifica = Usuario,
                            Moneda_Salario=v.Moneda_Salario,
                            Salario_Base_Extranjera=v.Salario_Base_Extranjera,
                            MontoAplicaSug = Salario_Rec
                        };

                        lArchivoE.ColsDetalle = lRegCargaAumentoExcelDetalle;
                        if (!lArchivoE.GuardarDetalle())
                        {
                            throw new Exception(lArchivoE.MsgError);
                        }

                        // A new record object is built on each pass, so every list entry is
                        // distinct even though lArchivoE is reused.
                        lRegAumentoC.Add(lRegCargaAumentoExcelDetalle);
                    }

                    _Transaccion.Commit();
                    _Transaccion.Conexion.Close();
                }
                catch (Exception ex)
                {
                    // The rollback undoes the header and every detail saved so far. The rows
                    // collected in memory are discarded and replaced by one error record.
                    _Transaccion.RollBack();
                    TRegCargaAumentoExcelDetalle reg = new TRegCargaAumentoExcelDetalle {MsgError = ex.Message};
                    lRegAumentoC = new List<TRegCargaAumentoExcelDetalle> { reg };
                    Metodos.Save_Msg(this, ex.Message, "AumentoSalarial_GenerarDatos");
                }
            }
            else
            {
                TRegCargaAumentoExcelDetalle reg = new TRegCargaAumentoExcelDetalle {MsgError = "Conexión inválida" };
                lRegAumentoC = new List<TRegCargaAumentoExcelDetalle> { reg };
            }

            return lRegAumentoC;
        }

        /// <summary>
        /// Deletes a batch: first all its detail rows by Id and Empresa, then the header with the
        /// same keys. Both deletes share one transaction, so a failure in either leaves both in
        /// place. It returns "" on success or the error text.
        /// </summary>
        public string CargaAumentoExcel_Eliminar(string pConexion, int Empresa, int IdCargaExcelAumento)
        {
            string Resp = "";

            if (ValidarConexion(pConexion))
            {
                try
                {
                    TCargaAumentoExcel lCargaAumentoExcel = new TCargaAumentoExcel(_Transaccion.Conexion);

                    TCargaAumentoExcelDetalle lCargaAumentoExcelDetalle = new TCargaAumentoExcelDetalle(_Transaccion.Conexion);

                    _Transaccion.BeginTransaction();

                    lCargaAumentoExcelDetalle.ColsDetalle.Id = IdCargaExcelAumento;
                    lCargaAumentoExcelDetalle.ColsDetalle.Empresa = Empresa;
                    if (!lCargaAumentoExcelDetalle.EliminarDetalle())
                    {
                        throw new Exception(lCargaAumentoExcelDetalle.MsgError);
                    }

                    lCargaAumentoExcel.Cols.Id = IdCargaExcelAumento;

                    lCargaAumentoExcel.Cols.Empresa = Empresa;

                    if (!lCargaAumentoExcel.Eliminar())
                    {
                        throw new Exception(lCargaAumentoExcel.MsgError);
                    }

                    _Transaccion.Commit();
                    _Transaccion.Conexion.Close();
                }
                catch (Exception ex)
                {
                    _Transaccion.RollBack();
                    Metodos.Save_Msg(this, ex.Message, "CargaAumentoExcel_Eliminar");
                    Resp = ex.Message;
                }
            }
            else
            {
                Resp = "Conexión inválida";
            }

            return Resp;
        }

        /// <summary>
        /// Lists batch headers matching pParam without opening a transaction. A failed listing or
        /// an invalid connection returns one record whose MsgError holds the reason. An exception
        /// is logged through Metodos.Save_Msg and reported the same way.
        /// </summary>
        public List<TRegCargaAumentoExcel> CargaAumentoExcel_Lista(string pConexion, ParamFilter pParam)
        {
            List<TRegCargaAumentoExcel> ListArchivoCarga = new List<TRegCargaAumentoExcel>();
            try
            {
                if (ValidarConexion(pConexion))
                {
                    _CargaAumentoExcel = new TCargaAumentoExcel(_Transaccion.Conexion);
                    if (_CargaAumentoExcel.Listar(pParam))
                    {
                        ListArchivoCarga = _CargaAumentoExcel.ColsList;
                    }
                    else
                    {
                        TRegCargaAumentoExcel Reg = new TRegCargaAumentoExcel();
                        Reg.MsgError = _CargaAumentoExcel.MsgError;
                        ListArchivoCarga.Add(Reg);
                    }
                }
                else
                {
                    TRegCargaAumentoExcel Reg = new TRegCargaAumentoExcel();
                    Reg.MsgError = "Conexión inválida";
                    ListArchivoCarga = new List<TRegCargaAumentoExcel> { Reg };
                }
                // The connection is closed on both the success and the invalid-connection paths
                // before returning.
                _Transaccion.Conexion.Close();
                return ListArchivoCarga;
            }
            catch (Exception ex)
            {
                TRegCargaAumentoExcel Reg = new TRegCargaAumentoExcel();
                Reg.MsgError = ex.Message;
                ListArchivoCarga = new List<TRegCargaAumentoExcel> { Reg };
                Metodos.Save_Msg(this, ex.Message, "CargaAumentoExcel_Lista");
                return ListArchivoCarga;
            }
        }

        /// <summary>
        /// Lists detail rows matching pParam, sorted by Empleado. Errors are reported as a single
        /// record carrying MsgError, as in the header listing.
        /// </summary>
        public List<TRegCargaAumentoExcelDetalle> CargaAumentoExcelDetalle_Lista(string pConexion, ParamFilter pParam)
        {
            List<TRegCargaAumentoExcelDetalle> ListArchivoCargaDetalle = new List<TRegCargaAumentoExcelDetalle>();
            try
            {
                _CargaAumentoExcelDetalle = new TCargaAumentoExcelDetalle(_Transaccion.Conexion);
                if (ValidarConexion(pConexion))
                {
                    if (_CargaAumentoExcelDetalle.ListarDetalle(pParam))
                    {
                        ListArchivoCargaDetalle = _CargaAumentoExcelDetalle.ColsListDetalle.OrderBy(x => x.Empleado).ToList();
                    }
                    else
                    {
                        TRegCargaAumentoExcelDetalle Reg = new TRegCargaAumentoExcelDetalle();
                        Reg.MsgError = _CargaAumentoExcelDetalle.MsgError;
                        ListArchivoCargaDetalle.Add(Reg);
                    }
                }
                else
                {
                    TRegCargaAumentoExcelDetalle Reg = new TRegCargaAumentoExcelDetalle();
                    Reg.MsgError = "Conexión inválida";
                    ListArchivoCargaDetalle = new List<TRegCargaAumentoExcelDetalle> { Reg };
                }

                _Transaccion.Conexion.Close();

                return ListArchivoCargaDetalle;
            }
            catch (Exception ex)
            {
                TRegCargaAumentoExcelDetalle Reg = new TRegCargaAumentoExcelDetalle();
                Reg.MsgError = ex.Message;
                ListArchivoCargaDetalle = new List<TRegCargaAumentoExcelDetalle> { Reg };
                Metodos.Save_Msg(this, ex.Message, "CargaAumentoExcelDetalle_Lista");
                return ListArchivoCargaDetalle;
            }
        }

        /// <summary>
        /// Passes the caller's header record to ActualizarEstadoArchivo in its own transaction. It
        /// returns "" on success or the error text.
        /// </summary>
        public string CargaAumentoExcel_Modificar(string pConexion, TRegCargaAumentoExcel pCargaAumentoExcel) {
            try
            {
                _Transaccion.BeginTransaction();

                string Resp = "";

                if (ValidarConexion(pConexion))
                {

                    _CargaAumentoExcel = new TCargaAumentoExcel(_Transaccion.Conexion);
                    _CargaAumentoExcel.Cols = pCargaAumentoExcel;

                    if (!_CargaAumentoExcel.ActualizarEstadoArchivo()) {
                        _Transaccion.RollBack();

                        return Resp = _CargaAumentoExcel.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return Resp = "Conexión inválida";
                }

                _Transaccion.Commit();
                _Transaccion.Conexion.Close();

                return Resp;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "CargaAumentoExcel_Modificar ");
                return ex.Message;
            }
        }

        /// <summary>
        /// Passes one caller-supplied detail record to ActualizarArchivoDetalle in its own
        /// transaction. It returns "" on success or the error text.
        /// </summary>
        public string CargaAumentoExcelDetalle_Modificar(string pConexion, TRegCargaAumentoExcelDetalle pCargaAumentoExcelDetalle) {
            try
            {
                _Transaccion.BeginTransaction();

                string Resp = "";

                if (ValidarConexion(pConexion))
                {

                    _CargaAumentoExcelDetalle = new TCargaAumentoExcelDetalle(_Transaccion.Conexion);
                    _CargaAumentoExcelDetalle.ColsDetalle = pCargaAumentoExcelDetalle;

                    if (!_CargaAumentoExcelDetalle.ActualizarArchivoDetalle())
                    {
                        _Transaccion.RollBack();

                        return Resp = _CargaAumentoExcelDetalle.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return Resp = "Conexión inválida";
                }

                _Transaccion.Commit();
                _Transaccion.Conexion.Close();

                return Resp;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "CargaAumentoExcelDetalle_Modificar ");
                return ex.Message;
            }
        }

        /// <summary>
        /// Saves the applied amounts for a list of detail rows, then updates the parent header with
        /// Estado 1, the loading user and the current time, all in one transaction. Empresa and Id
        /// for the header come from the first list element, so every element is expected to belong
        /// to that same batch. An empty list makes that index access throw, and the inner catch
        /// rolls back and returns the message.
        /// </summary>
        public string CargaAumentoExcelDetalle_ModificarMontoAplica(string pConexion, string Usuario, List<TRegCargaAumentoExcelDetalle> pCargaAumentoExcelDetalle)
        {
            try
            {
                string Resp = "";

                try
                {
                    if (ValidarConexion(pConexion))
                    {
                        _Transaccion.BeginTransaction();

                        _CargaAumentoExcelDetalle = new TCargaAumentoExcelDetalle(_Transaccion.Conexion);
                        _CargaAumentoExcel = new TCargaAumentoExcel(_Transaccion.Conexion);

                        // The same table object is reused for each row, with ColsDetalle swapped
                        // before every update. The first failing row aborts the rest.
                        foreach (var v in pCargaAumentoExcelDetalle)
                        {
                            _CargaAumentoExcelDetalle.ColsDetalle = v;

                            if (!_CargaAumentoExcelDetalle.ActualizarArchivoDetalleMontoAplica())
                            {
                                throw new Exception(_CargaAumentoExcelDetalle.MsgError);
                            }
                        }

                        // Usuario_Carga and Fecha_Carga are set here, at the moment the applied
                        // amounts are saved.
                        _CargaAumentoExcel.Cols = new TRegCargaAumentoExcel
                        {
                            Empresa = pCargaAumentoExcelDetalle[0].Empresa,
                            Usuario_Carga = Usuario,
                            Fecha_Carga = DateTime.Now,
                            Estado = 1,
                            Id = pCargaAumentoExcelDetalle[0].Id,
                            Usuario_Modifica = Usuario
                        };

                        if (!_CargaAumentoExcel.ActualizarEstadoArchivo())
                        {
                            throw new Exception(_CargaAumentoExcel.MsgError);
                        }

                        _Transaccion.Commit();
                        _Transaccion.Conexion.Close();
                    }
                    else
                    {
                        _Transaccion.RollBack();

                        return Resp = "Conexión inválida";
                    }
                }
                catch (Exception ex)
                {
                    // The inner catch handles every failure from validation through commit. It
                    // rolls back and returns the message without calling Metodos.Save_Msg.
                    _Transaccion.RollBack();
                    Resp = ex.Message;
                }

                return Resp;
            }
            catch (Exception ex)
            {
                // Only failures raised outside the inner try reach this outer handler, which logs
                // the message and returns it.
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "CargaAumentoExcelDetalle_Modificar ");
                return ex.Message;
            }
        }

        /// <summary>
        /// Deletes the detail rows identified by the caller's record through EliminarDetalle, in
        /// its own transaction. It returns "" on success or the error text.
        /// </summary>
        public string CargaAumentoExcelDetalle_Eliminar(string pConexion, TRegCargaAumentoExcelDetalle pCargaAumentoExcelDetalle)
        {
            try
            {
                _Transaccion.BeginTransaction();

                string Resp = "";

                if (ValidarConexion(pConexion))
                {

                    _CargaAumentoExcelDetalle = new TCargaAumentoExcelDetalle(_Transaccion.Conexion);

                    _CargaAumentoExcelDetalle.ColsDetalle = pCargaAumentoExcelDetalle;

                    if (!_CargaAumentoExcelDetalle.EliminarDetalle())
                    {
                        _Transaccion.RollBack();

                        return Resp = _CargaAumentoExcelDetalle.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return Resp = "Conexión inválida";
                }

                _Transaccion.Commit();
                _Transaccion.Conexion.Close();

                return Resp;
            }
            catch (Exception ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, ex.Message, "CargaAumentoExcelDetalle_Eliminar");
                return ex.Message;
            }
        }

        #endregion
    }
    #endregion
}

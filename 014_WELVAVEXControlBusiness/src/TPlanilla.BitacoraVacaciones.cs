/*
 * Processes self-service requests for payroll, a vacation log and job-category lookups, all
 * through the shared _Transaccion connection that each public method sets up via ValidarConexion
 * and closes on its normal paths. Approval runs Autogestion_Aprobar inside one transaction. It
 * sends vacations and permits to Autogestion_AplicarAccionPersonal and overtime to
 * AplicarIngresoDistribuido, which report failure by throwing so the whole batch rolls back.
 * Rejection, the suggestion-box email and the lookup and save methods return problems as strings,
 * or as records carrying MsgError, instead of throwing. Caught exceptions are logged through
 * Metodos.Save_Msg before their message is handed back.
 */
using WELVAVEX.AccesoTablas;
using WELVAVEX.Operacion;
using WELVAVEX.Planillas;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using WELVAVEX.Mensajes;
using WELVAVEX.RH;
using WELVAVEX.Generales;
using WELVAVEX.CuentasPorPagar;
using WELVAVEX.CuentasPorCobrar;



namespace WELVAVEX.ControlBusiness
{
    public partial class TPlanilla : TControlBusiness
    {

        #region "Nuevo Código"


        #region "Autogestion"

        /// <summary>
        /// Decides each request id in turn, without a transaction, by loading it with ListKey and
        /// passing its stored employee, pComentario and pEstado to AprobarRechazar. The result is
        /// empty when every id succeeds. AprobarRechazar failures are appended with a trailing
        /// comma, while a load or parameter error replaces whatever text had been collected. The
        /// connection is closed even when validation fails.
        /// </summary>
        public string Rechazar_Solicitud(string pConexion, int[] pGestion_id, int pEmpresa, string pNombreUsuario, string pComentario, string pEstado)
        {
            string Mensaje = "";
            string pCorrelativo = "AGE";
            TEmail _Email = new TEmail();
            
            if (ValidarConexion(pConexion))
            {
                var _Autogestion = new TAutogestion(_Transaccion.Conexion);
 
                
                foreach (var Gestion_Id in pGestion_id)
                {
                    // The record loaded here supplies cols.Empleado below; a failed load shows up
                    // only through _Autogestion.MsgError at the check further down.
                    _Autogestion.ListKey(Gestion_Id, "AGE");
                    var listaAprobaciones = _Autogestion.ListAprobaciones(Gestion_Id);

                    TParamAutogestion _ParamAutogestion = new TParamAutogestion(_Transaccion.Conexion);
                    WELVAVEX.ControlBussness.TSeguridad _Seguridad = new WELVAVEX.ControlBussness.TSeguridad();
                    // MsgError is read straight after construction, so this branch reacts only to
                    // errors raised while the parameter object is being created.
                    if (_ParamAutogestion.MsgError == "")
                    {

                        if (_Autogestion.MsgError == "")
                        {
                            TEmpleado EmpleadoGestion = new TEmpleado(_Transaccion.Conexion);
                            TEmpleado EmpleadoAprueba = new TEmpleado(_Transaccion.Conexion);

                            // The employee passed is the request owner taken from the loaded
                            // record, and the last argument is a fixed false flag.
                            if (_Autogestion.AprobarRechazar(Gestion_Id, pCorrelativo, 
                                pEmpresa, _Autogestion.cols.Empleado,pComentario, pEstado, false))
                            {

                                // Looks up the request owner, then the employee named in that
                                // owner's ReportarA field; both lookups use an empty first
                                // argument.
                                EmpleadoGestion.ConsultaEmpleado("", pEmpresa, _Autogestion.cols.Empleado);
                                EmpleadoAprueba.ConsultaEmpleado("", pEmpresa, EmpleadoGestion.cols.ReportarA);
                            }
                            else
                            {
                                // The trailing comma separates messages when several ids fail,
                                // e.g. two failures give "errA,errB,".
                                Mensaje += _Autogestion.MsgError + ",";
                            }
                        }
                        else
                        {
                           // The id is prefixed so the caller can tell which request failed to
                           // load; this assignment replaces any messages gathered from earlier
                           // ids.
                           Mensaje = "El registro " + Gestion_Id.ToString() + " " + _Autogestion.MsgError;
                        }
                    }
                    else
                    {
                        Mensaje = _ParamAutogestion.MsgError;
                    }
                }

            }
            else
            {
                Mensaje = "Conexión inválida";
            }
            _Transaccion.Conexion.Close();
            return Mensaje;
        }

        /// <summary>
        /// Builds the HTML notice for the requester after a decision. pEstado "AP" yields approval
        /// wording plus quantity and date details; any other value yields rejection wording. The
        /// employee name, the approver and the comment are HTML-encoded before insertion.
        /// ParamAutogestion.cols.RutaAplicacion goes in unencoded as the base of the logo image and
        /// of the closing link.
        /// </summary>
        private string ObtenerEmailRHAutogestion(TRegAutogestion Gestion, List<TRegAutogestionAprobaciones> listaAprobaciones,
                                              string EmpleadoAprueba, string pEstado)
        {
            string Estado = "";
            string Fecha = "";
            // Relative image path that is appended directly to RutaAplicacion when the img tag is
            // built.
            string rutaLogo = "/Shared/images/MIDEMEX-logocorreos.png";
            string Horas = "";

            TParamAutogestion ParamAutogestion = new TParamAutogestion(_Transaccion.Conexion);
            // Parameters are loaded by the request's company, which is where the application base
            // path comes from.
            ParamAutogestion.ListKey(Gestion.Empresa);

            // The meta tag declares an iso-8859-1 charset; the accented Spanish text in the body
            // depends on that declaration matching the encoding actually used to send it.
            string EmailBody = "<!DOCTYPE html PUBLIC '-//W3C//DTD XHTML 1.0 Transitional//EN' 'http://www.w3.org/TR/xhtml1/DTD/xhtml1-transitional.dtd'><html xmlns='http://www.w3.org/1999/xhtml'><head><meta http-equiv='Content-Type' content='text/html; charset=iso-8859-1' /></head>" +
                                "<body><img src='" + ParamAutogestion.cols.RutaAplicacion + rutaLogo + "' alt='WELVAVEX Autogestión'>";
            EmailBody += "<p> Estimado (a) <b>" + System.Net.WebUtility.HtmlEncode(Gestion.EmpleadoNombre) + "</b></p>";
            EmailBody += "<p></p>";
            if (pEstado == "AP")
            {
                Estado = "<b>Aprobada </b>";
                Fecha = "Aprobación";
            }
            else
            {
                Estado = "<b>Rechazada </b>";
                Fecha = "Rechazo";
            }

            // Only the type codes VA, PE, HO and CO produce a request sentence; any other type
            // leaves the body without one. The CO wording omits "en planillas".
            if (Gestion.Gestion_Tipo == "VA")
                EmailBody += "<p> Se le informa que su solicitud de Vacaciones número " + Gestion.Gestion_id.ToString() + " ha sido " + Estado + " en planillas. </p>";
            else if (Gestion.Gestion_Tipo == "PE")
                EmailBody += "<p> Se le informa que su solicitud de Permisos número " + Gestion.Gestion_id.ToString() + " ha sido " + Estado + " en planillas. </p>";
            else if (Gestion.Gestion_Tipo == "HO")
                EmailBody += "<p> Se le informa que su solicitud de Horas Extra número " + Gestion.Gestion_id.ToString() + " ha sido " + Estado + " en planillas. </p>";
            else if (Gestion.Gestion_Tipo == "CO")
                EmailBody += "<p> Se le informa que su solicitud de Constancia número " + Gestion.Gestion_id.ToString() + " ha sido " + Estado + " </p>";
            EmailBody += "<p></p>";
            if (pEstado == "AP")
                EmailBody += "<p> Persona que  aprueba: <b>" + System.Net.WebUtility.HtmlEncode(EmpleadoAprueba) + "</b>. </p>";
            else
                EmailBody += "<p> Persona que  rechaza: <b>" + System.Net.WebUtility.HtmlEncode(EmpleadoAprueba) + "</b>. </p>";
            EmailBody += "<p></p>";
            // The decision date is today when there are no approval rows; otherwise it is the
            // Gestion_Fecha of the list's first element, so the order of listaAprobaciones decides
            // which approval's date is printed.
            if (listaAprobaciones.Count == 0)
                EmailBody += "<p> Fecha de " + Fecha + ": " + string.Format("{0:dd/MM/yyyy}", DateTime.Now) + "</p>";
            else
                EmailBody += "<p> Fecha de " + Fecha + ": " + string.Format("{0:dd/MM/yyyy}", listaAprobaciones[0].Gestion_Fecha) + "</p>";
            EmailBody += "<p></p>";
            if (pEstado == "AP")
            {
                // For overtime the quantity is in hours: subtipo HE gets plain overtime wording,
                // and any other subtipo is described as double overtime.
                if (Gestion.Gestion_Tipo == "HO")
                {
                    if (Gestion.Gestion_SubTipo == "HE")
                    {
                        // Plural only above 1, so a value of 1 or less reads "hora extra" and 2
                        // reads "horas extras".
                        if (Gestion.Gestion_DiasSolicitado > 1)
                            Horas = " horas extras ";
                        else
                            Horas = " hora extra ";

                        EmailBody += "<p> Cantidad de hora solicitadas: <b>" + Gestion.Gestion_DiasSolicitado.ToString() + Horas + "</b></p>";
                    }
                    else
                    {
                        if (Gestion.Gestion_DiasSolicitado > 1)
                            Horas = " horas extras dobles ";
                        else
                            Horas = " hora extra doble ";

                        EmailBody += "<p> Cantidad de hora solicitadas: <b>" + Gestion.Gestion_DiasSolicitado.ToString() + Horas + "</b></p>";
                    }

                }
                else
                    EmailBody += "<p> Cantidad de días a disfrutar: <b>" + Gestion.Gestion_DiasSolicitado.ToString() + "</b></p>";
                EmailBody += "<p></p>";
                // The enjoyment date range is printed only for approvals, after the quantity line.
                EmailBody += "<p> Para ser disfrutadas en las fechas: " + string.Format("{0:dd/MM/yyyy}", Gestion.Gestion_FechaDesde) + " al " + string.Format("{0:dd/MM/yyyy}", Gestion.Gestion_FechaHasta) + " </p>";
                EmailBody += "<p></p>";

            }
            // The comment line appears for both outcomes.
            EmailBody += "<p> Comentario: " + System.Net.WebUtility.HtmlEncode(Gestion.Gestion_Comentario) + "</p>";
            EmailBody += "<p></p>";
            EmailBody += " <p> Si requiere más información, consultar el módulo de <a href='" + ParamAutogestion.cols.RutaAplicacion + "'>Autogestión</a>.</p></body></html>";

            return EmailBody;
        }

        /// <summary>
        /// Turns an approved vacation or permit into a periodic personnel action. It fills and
        /// saves a header, clears the detail rows under that header, then inserts one detail row
        /// per entry of pDesglocePlanillas whose Id matches the request. Returns a label such as
        /// "Aplicación de Vacaciones" or "Aplicación de Permiso con goce" for the notification.
        /// Every failure throws, so it relies on the caller's transaction, as in
        /// Autogestion_Aprobar, to undo partial work.
        /// </summary>
        public string Autogestion_AplicarAccionPersonal(TRegAutogestion pAutogestion, List<TRegDesglocePlanillas> pDesglocePlanillas, string pUsuario)
        {
            string FormaPago = "Aplicación de ";

            // These members are recreated on each call, so field values from an earlier request in
            // the same batch do not carry over.
            _AccionPeriodicoEncabezado = new TAccionPeriodicoEncabezado(_Transaccion.Conexion);
            _AccionPeriodicoDetalle = new TAccionPeriodicoDetalle(_Transaccion.Conexion);
            _Empleado = new TEmpleado(_Transaccion.Conexion);

            //Registrar la accion periodico
            _AccionPeriodicoEncabezado.Cols.Empresa = pAutogestion.Empresa;
            // The request type code is stored as the action type; a type other than PE or VA
            // reaches the save with only these shared fields and the dates set.
            _AccionPeriodicoEncabezado.Cols.TipoAccion = pAutogestion.Gestion_Tipo;
            _AccionPeriodicoEncabezado.Cols.Estado = "A";
            _AccionPeriodicoEncabezado.Cols.Empleado = pAutogestion.Empleado;
            _AccionPeriodicoEncabezado.Cols.Usuario_Modifica = pUsuario;

            //Verificar si es permiso o vacaciones
            if (pAutogestion.Gestion_Tipo == "PE")
            {
                _AccionPeriodicoEncabezado.Cols.Comentario = "Permiso del Empleado " + pAutogestion.EmpleadoNombre;
                _AccionPeriodicoEncabezado.Cols.Motivo = pAutogestion.Gestion_Comentario;
                _AccionPeriodicoEncabezado.Cols.MontoPagoDia = 0;
                _AccionPeriodicoEncabezado.Cols.DiasAAplicar = pAutogestion.Gestion_DiasSolicitado;
                _AccionPeriodicoEncabezado.Cols.DiasSaldo = pAutogestion.Gestion_DiasSolicitado;
                _AccionPeriodicoEncabezado.Cols.Fecha = System.DateTime.Now;

                // Subtypes CG and SG map to CGS and SGS; any other subtype is stored unchanged
                // with the generic "Permiso" label. Permits carry MontoPagoDia 0, and their
                // balance starts equal to the days requested.
                if (pAutogestion.Gestion_SubTipo == "CG")
                {
                    _AccionPeriodicoEncabezado.Cols.Tipo = "CGS";
                    FormaPago += "Permiso con goce";
                }
                else if (pAutogestion.Gestion_SubTipo == "SG")
                {
                    _AccionPeriodicoEncabezado.Cols.Tipo = "SGS";
                    FormaPago += "Permiso sin goce";
                }
                else
                {
                    _AccionPeriodicoEncabezado.Cols.Tipo = pAutogestion.Gestion_SubTipo;
                    FormaPago += "Permiso";
                }
            }
            else if (pAutogestion.Gestion_Tipo == "VA")
            {
                // Vacations store a fixed Tipo "-1", the request's SalDia as pay per day, and the
                // request's DiasVac as the balance.
                _AccionPeriodicoEncabezado.Cols.Motivo = "";
                _AccionPeriodicoEncabezado.Cols.Comentario = pAutogestion.Gestion_Comentario;
                _AccionPeriodicoEncabezado.Cols.Tipo = "-1";
                _AccionPeriodicoEncabezado.Cols.MontoPagoDia = pAutogestion.SalDia;
                _AccionPeriodicoEncabezado.Cols.DiasAAplicar = pAutogestion.Gestion_DiasSolicitado;
                _AccionPeriodicoEncabezado.Cols.DiasSaldo = pAutogestion.DiasVac;
                _AccionPeriodicoEncabezado.Cols.Fecha = System.DateTime.Now;
                _AccionPeriodicoEncabezado.Cols.Usuario_Modifica = pUsuario;
                _Empleado.cols.Empresa = pAutogestion.Empresa;
                _Empleado.cols.Empleado = pAutogestion.Empleado;
                // Loads the employee to read the current vacation balance before deducting from
                // it.
                _Empleado.ListKey();

                // Pending days are recorded only for employees in state "A", e.g. DiasVac 10 with
                // 3 days applied gives 7; for other states this field is not set here.
                if (_Empleado.cols.Estado == "A")
                    _AccionPeriodicoEncabezado.Cols.CantPendienteVac = (double)(_Empleado.cols.DiasVac - _AccionPeriodicoEncabezado.Cols.DiasAAplicar);

                // The employee's balance is reduced and persisted for every state, e.g. 10 becomes
                // 7 when 3 days are applied.
                _Empleado.cols.DiasVac = _Empleado.cols.DiasVac - _AccionPeriodicoEncabezado.Cols.DiasAAplicar;
                _Empleado.cols.Usuario_Modifica = pUsuario;
                _Empleado.ActualizarVacaciones();

                FormaPago += "Vacaciones";

            }

            // The request's range is copied both to Desde/Hasta and to the Info_ fields.
            _AccionPeriodicoEncabezado.Cols.Desde = pAutogestion.Gestion_FechaDesde;
            _AccionPeriodicoEncabezado.Cols.Hasta = pAutogestion.Gestion_FechaHasta;
            _AccionPeriodicoEncabezado.Cols.Info_Desde = _AccionPeriodicoEncabezado.Cols.Desde;
            _AccionPeriodicoEncabezado.Cols.Info_Hasta = _AccionPeriodicoEncabezado.Cols.Hasta;

            // The header is saved before the details because each detail takes its Numero from the
            // header's Cols after this call.
            if (!_AccionPeriodicoEncabezado.Guardar())
            {
                throw new Exception(_AccionPeriodicoEncabezado.MsgError);
            }

            // Removes existing detail rows under the header's company, employee and number, so the
            // insert loop below starts from an empty set.
            if (!_AccionPeriodicoDetalle.Eliminar(_AccionPeriodicoEncabezado.Cols.Empresa, _AccionPeriodicoEncabezado.Cols.Empleado, _AccionPeriodicoEncabezado.Cols.Numero, 0))
            {
                throw new Exception(_AccionPeriodicoDetalle.MsgError);
            }

            List<TRegAccionPeriodicoDetalle> lista = new List<TRegAccionPeriodicoDetalle>();


            // Filtering by Gestion_id lets one breakdown list serve every request in a batch; a
            // request with no matching rows gets a header and no details. Dias is converted to
            // decimal, and UltimaPlanilla and Activo map to UltimoReg and Estado.
            lista = pDesglocePlanillas.Where(x => x.Id == pAutogestion.Gestion_id).
               Select(x => new TRegAccionPeriodicoDetalle
               {
                   Desde = x.Desde,
                   Hasta = x.Hasta,
                   DiasAAplicar = Convert.ToDecimal(x.Dias),
                   UltimoReg = x.UltimaPlanilla,
                   Estado = x.Activo,
               }).ToList();


            foreach (TRegAccionPeriodicoDetalle registro in lista)
            {
                // Each projected record becomes the working Cols and is stamped with the header
                // keys and the user; IdDetalle is reset to 0 on every row before Guardar.
                _AccionPeriodicoDetalle.Cols = registro;
                _AccionPeriodicoDetalle.Cols.Empresa = _AccionPeriodicoEncabezado.Cols.Empresa;
                _AccionPeriodicoDetalle.Cols.Empleado = _AccionPeriodicoEncabezado.Cols.Empleado;
                _AccionPeriodicoDetalle.Cols.Numero = _AccionPeriodicoEncabezado.Cols.Numero;
                _AccionPeriodicoDetalle.Cols.IdDetalle = 0;
                _AccionPeriodicoDetalle.Cols.Usuario_Modifica = pUsuario;

                if (!_AccionPeriodicoDetalle.Guardar())
                {
                    throw new Exception(_AccionPeriodicoDetalle.MsgError);
                }
            }

            return FormaPago;
        }

        /// <summary>
        /// Records an approved overtime request as a distributed temporary income for the
        /// employee's area, department, section and office. The income concept comes from the
        /// payroll parameters: HorasExtrasAG for subtipo HE and HorasExtrasDoblesAG for HD. The
        /// amount is the percentage times the hours times the hourly or daily salary, chosen by the
        /// concept's salary type. Failures throw so the caller's transaction can roll back. An
        /// existing distribution row is updated; otherwise a new one is inserted.
        /// </summary>
        public string AplicarIngresoDistribuido(TRegAutogestion pAutogestion, string pUsuario)
        {
            string _Mensaje = "";
            string Horaextra = "HE";
            string HoraextraDoble = "HD";
            string Salario_Hora = "SH";
            string Salario_Diario = "SD";

            _Empleado = new TEmpleado(_Transaccion.Conexion);
            _IngresosDeducciones = new TIngresosDeducciones(_Transaccion.Conexion);
            _ParametrosPlanilla = new TParametrosPlanilla(_Transaccion.Conexion);
            _IngresosTempoDist = new TIngresosTempoDist(_Transaccion.Conexion);


            _ParametrosPlanilla.Cols.Empresa = pAutogestion.Empresa;
            // Payroll parameters are read by company to find the overtime income ids used below.
            _ParametrosPlanilla.ListKey();

            _Empleado.cols.Empresa = pAutogestion.Empresa;
            _Empleado.cols.Empleado = pAutogestion.Empleado;
            // SalHora and SalDia for the amount calculation come from this load; if the employee
            // is not found, the method throws.
            if (!_Empleado.ListKey())
            {
                throw new Exception(_Empleado.MsgError);
            }

            // Two independent checks; for a subtipo other than HE or HD, Id keeps the value the
            // new object starts with, and ListKey below decides whether that concept exists.
            if (pAutogestion.Gestion_SubTipo == Horaextra)
            {
                _IngresosDeducciones.Cols.Id = _ParametrosPlanilla.Cols.HorasExtrasAG;
            }
            if (pAutogestion.Gestion_SubTipo == HoraextraDoble)
            {
                _IngresosDeducciones.Cols.Id = _ParametrosPlanilla.Cols.HorasExtrasDoblesAG;
            }

            _IngresosDeducciones.Cols.Empresa = pAutogestion.Empresa;
            _IngresosDeducciones.Cols.Tipo = "I";
            // The lookup is by company, id and type "I", so the configured concept must exist as
            // an income.
            if (!_IngresosDeducciones.ListKey())
            {
                throw new Exception(_IngresosDeducciones.MsgError);
            }

            _IngresosTempoDist.Cols.Empresa = pAutogestion.Empresa;
            _IngresosTempoDist.Cols.Area = pAutogestion.Area;
            _IngresosTempoDist.Cols.Depto = pAutogestion.Depto;
            _IngresosTempoDist.Cols.Seccion = pAutogestion.Seccion;
            _IngresosTempoDist.Cols.oficina = pAutogestion.Oficina;
            _IngresosTempoDist.Cols.Ingreso = _IngresosDeducciones.Cols.Id;
            _IngresosTempoDist.Cols.Tipo = _IngresosDeducciones.Cols.Tipo;
            _IngresosTempoDist.Cols.Empleado = pAutogestion.Empleado;
            _IngresosTempoDist.Cols.Usuario_Modifica = pUsuario;

            // Only percentage concepts (IndMontoPorc false) go further; amount-based concepts end
            // in the exception in the else branch.
            if (!_IngresosDeducciones.Cols.IndMontoPorc)
            {
                _IngresosTempoDist.Cols.IndPorcMonto = "P";
                _IngresosTempoDist.Cols.Porcentaje = _IngresosDeducciones.Cols.Valor;
                _IngresosTempoDist.Cols.Cantidad = pAutogestion.Gestion_DiasSolicitado;

                if (_IngresosDeducciones.Cols.TipoSalario == Salario_Hora)
                {
                    if (_IngresosDeducciones.Cols.Valor != 0)
                    {
                        // Example: Valor 200, 3 hours requested and SalHora 10 give 200/100 × 3 ×
                        // 10 = 60. A zero percentage is rejected with an exception.
                        _IngresosTempoDist.Cols.Monto = (_IngresosDeducciones.Cols.Valor / 100) * pAutogestion.Gestion_DiasSolicitado * _Empleado.cols.SalHora;
                    }
                    else
                    {
                        throw new Exception("El Porcentaje del Ingreso Temporal No puede ser CERO");
                    }
                }
                else if (_IngresosDeducciones.Cols.TipoSalario == Salario_Diario)
                {
                    if (_IngresosDeducciones.Cols.Valor != 0)
                    {
                        // The same formula with the daily salary, e.g. Valor 200, 2 units and
                        // SalDia 50 give 200.
                        _IngresosTempoDist.Cols.Monto = (_IngresosDeducciones.Cols.Valor / 100) * pAutogestion.Gestion_DiasSolicitado * _Empleado.cols.SalDia;
                    }
                    else
                    {
                        throw new Exception("El Porcentaje del Ingreso Temporal No puede ser CERO");
                    }
                }
                else
                {
                    // For any other salary type, the requested quantity itself is stored as the
                    // amount.
                    _IngresosTempoDist.Cols.Monto = pAutogestion.Gestion_DiasSolicitado;
                }
            }
            else
            {
                _IngresosTempoDist.Cols.IndPorcMonto = "M";
                _IngresosTempoDist.Cols.Monto = pAutogestion.Gestion_DiasSolicitado;
                _IngresosTempoDist.Cols.Cantidad = 0;
                _IngresosTempoDist.Cols.Porcentaje = 0;
                throw new Exception("El Ingreso Temporal no puede ser por monto.");
            }

            // ListKey on the filled fields decides between update and insert, so repeating an
            // approval for a row that already exists modifies it.
            if (_IngresosTempoDist.ListKey())
            {
                if (!_IngresosTempoDist.Modificar())
                {
                    throw new Exception(_IngresosTempoDist.MsgError);
                }
            }
            else
            {
                if (!_IngresosTempoDist.Guardar())
                {
                    throw new Exception(_IngresosTempoDist.MsgError);
                }
            }

            return _Mensaje;
        }

        /// <summary>
        /// Approves a batch of requests in one transaction that spans every record. A failure in
        /// applying the action, in the overtime income or in the approval-and-mail step rolls back
        /// the whole batch. Vacations and permits go through Autogestion_AplicarAccionPersonal,
        /// type CO needs no payroll change, and HO goes through AplicarIngresoDistribuido. Each
        /// record then calls Autogestion_AprobarYEnviarCorreo with a label describing what was
        /// applied. Returns "" on success or the message of the first error.
        /// </summary>
        public string Autogestion_Aprobar(string pConexion, List<TRegAutogestion> listaAutogestion,
                                          List<TRegDesglocePlanillas> pDesglocePlanillas, string pUsuario, string pNombreUsuario)
        {
            string Mensaje = "";

            // pCorrelativo holds the constancia type code "CO" and Horaextra holds the overtime
            // type "HO"; Constancia holds "FI", which is passed unchanged to the approval call.
            string pCorrelativo = "CO";
            string Horaextra = "HO";
            string Constancia = "FI";
            string SustitutoPago = "";
            if (ValidarConexion(pConexion))
            {

                try
                {
                    _Transaccion.BeginTransaction();
                    foreach (TRegAutogestion Registro in listaAutogestion)
                    {
                        // Vacations and permits share one path; the label it returns becomes the
                        // text handed to the approval step.
                        if (Registro.Gestion_Tipo == "VA" || Registro.Gestion_Tipo == "PE")
                        {
                            SustitutoPago = Autogestion_AplicarAccionPersonal(Registro, pDesglocePlanillas, pUsuario);

                        }
                        else if (Registro.Gestion_Tipo == pCorrelativo)
                        {
                            SustitutoPago = "Aplicación de Constancia";

                        }
                        else if (Registro.Gestion_Tipo == Horaextra)
                        {
                            AplicarIngresoDistribuido(Registro, pUsuario);
                            SustitutoPago = "Aplicación de Horas Extras";
                        }

                        Mensaje = Autogestion_AprobarYEnviarCorreo(Registro.Gestion_id, Registro.Empresa, Registro.Empleado,
                            SustitutoPago, Constancia, pNombreUsuario);

                        // A non-empty result from the approval step is turned into an exception so
                        // it reaches the rollback below and stops the remaining records.
                        if (Mensaje != "")
                        {
                            throw new Exception(Mensaje);
                        }

                    }
                    _Transaccion.Commit();
                }
                catch (Exception Ex)
                {
                    // After rollback the message is both returned and logged under this method's
                    // name.
                    _Transaccion.RollBack();
                    Mensaje = Ex.Message;
                    Metodos.Save_Msg(this, Ex.Message, "Autogestion_Aprobar");
                }
            }
            _Transaccion.Conexion.Close();
            return Mensaje;
        }


        #endregion

        #region "Autogestion Buzon de Sugerencias"

        /// <summary>
        /// Emails one recipient a suggestion-box message. Names and the suggestion text are
        /// HTML-encoded, and the date printed is today's in dd/MM/yyyy. Returns "" on success, the
        /// mailer's MensajeError if Send fails, or "Conexión inválida".
        /// </summary>
        public string BuzonEnviarEmail(string pConexion, int pEmpresa, string pNombreEmpleado, string pEmailOrigen,
                                       string pNombreDestino, string pEmailDestino, string pContenido, string pRutaAplicacion)
        {
            string Mensaje = "";

            if (ValidarConexion(pConexion))
            {
                TEmail _Email = new TEmail();

                _Email.Subject = "WELVAVEX Autogestión: Envío de Sugerencia";
                _Email.Remitente = pEmailOrigen;
                // The image source is a bracketed token rather than a URL; this method leaves it
                // in the body unchanged.
                _Email.Cuerpo = "<img src='[MIDEMEXLogoCorreos]' alt='WELVAVEX Autogestión'><p>Estimado (a): <b>" + System.Net.WebUtility.HtmlEncode(pNombreDestino) + "</b></p>" +
                                  "<p></p>" + "<p>Se le informa de la sugerencia aportada por <b>" + System.Net.WebUtility.HtmlEncode(pNombreEmpleado) + "</b> el " +
                                   string.Format("{0:dd/MM/yyyy}", DateTime.Now.Date) + ":</p>" + "<p></p>" + "<p>" + System.Net.WebUtility.HtmlEncode(pContenido) + "</p>" +
                                   "<p></p>" + "<p>Se le agradece su consideración.</p>";
                if (!_Email.Send(pEmpresa, pEmailDestino))
                {
                    Mensaje = _Email.MensajeError;
                }
            }
            else
            {
                Mensaje = "Conexión inválida";
            }

            _Transaccion.Conexion.Close();

            return Mensaje;
        }

        #endregion

        #region "Bitacora Vacaciones"

        /// <summary>
        /// Fetches the vacation-log record that ObtenerFechaBitacora finds for an employee. When
        /// that call returns false, an empty record with no MsgError comes back. An invalid
        /// connection or an exception yields a record whose MsgError holds the reason.
        /// </summary>
        public TRegBitacoraVacaciones BitacoraVacaciones_ObtenerFecha(string pConexion, int Empresa, int Empleado)
        {
            TRegBitacoraVacaciones _Datos = new TRegBitacoraVacaciones();
            try
            {
                _BitacoraVacaciones = new TBitacoraVacaciones(_Transaccion.Conexion);

                if (ValidarConexion(pConexion))
                {
                    // Built again after validation so the instance is bound to
                    // _Transaccion.Conexion as it stands after ValidarConexion.
                    _BitacoraVacaciones = new TBitacoraVacaciones(_Transaccion.Conexion);
                    if (_BitacoraVacaciones.ObtenerFechaBitacora(Empresa, Empleado))
                    {
                        _Datos = _BitacoraVacaciones.Cols;
                    }
                }
                else
                    _Datos = new TRegBitacoraVacaciones
                    {
                        MsgError = "Conexión inválida"
                    };
                _Transaccion.Conexion.Close();
                return _Datos;
            }
            catch (Exception Ex)
            {
                _Datos = new TRegBitacoraVacaciones
                {
                    MsgError = Ex.Message
                };
                Metodos.Save_Msg(this, Ex.Message, "BitacoraVacaciones_ObtenerFecha ");
                return _Datos;
            }
        }


        /// <summary>
        /// Reads one log entry keyed by company, employee and date. A missing entry returns an
        /// empty record; an invalid connection or an exception returns a record carrying MsgError.
        /// </summary>
        public TRegBitacoraVacaciones BitacoraVacaciones_Consulta(string pConexion, Int32 Empresa, Int32 Empleado, DateTime Fecha)
        {
            TRegBitacoraVacaciones _Datos = new TRegBitacoraVacaciones();
            try
            {
                _BitacoraVacaciones = new TBitacoraVacaciones(_Transaccion.Conexion);

                if (ValidarConexion(pConexion))
                {
                    _BitacoraVacaciones = new TBitacoraVacaciones(_Transaccion.Conexion);
                    _BitacoraVacaciones.Cols.Empresa = Empresa;
                    _BitacoraVacaciones.Cols.Empleado = Empleado;
                    _BitacoraVacaciones.Cols.Fecha = Fecha;
                    if (_BitacoraVacaciones.ListKey())
                    {
                        _Datos = _BitacoraVacaciones.Cols;
                    }
                }
                else
                    _Datos = new TRegBitacoraVacaciones
                    {
                        MsgError = "Conexión inválida"
                    };
                _Transaccion.Conexion.Close();
                return _Datos;
            }
            catch (Exception Ex)
            {
                _Datos = new TRegBitacoraVacaciones
                {
                    MsgError = Ex.Message
                };
                Metodos.Save_Msg(this, Ex.Message, "BitacoraVacaciones_Consulta ");
                return _Datos;
            }
        }

        /// <summary>
        /// Lists log entries matching pParam. Failures never throw out: they come back as a
        /// one-element list whose record carries MsgError, so callers check that field before
        /// treating the results as data.
        /// </summary>
        public List<TRegBitacoraVacaciones> BitacoraVacaciones_Listar(string pConexion, ParamFilter pParam)
        {

            List<TRegBitacoraVacaciones> _Lista = new List<TRegBitacoraVacaciones>();
            try
            {
                if (ValidarConexion(pConexion))
                {
                    _BitacoraVacaciones = new TBitacoraVacaciones(_Transaccion.Conexion);
                    if (_BitacoraVacaciones.Listar(pParam))
                    {
                        _Lista = _BitacoraVacaciones.ColsList;
                    }
                    else
                    {
                        _Lista.Add(new TRegBitacoraVacaciones
                        {
                            MsgError = _BitacoraVacaciones.MsgError
                        });
                    }
                }
                else
                    _Lista.Add(new TRegBitacoraVacaciones
                    {
                        MsgError = "Conexión inválida"
                    });
                _Transaccion.Conexion.Close();
                return _Lista;
            }
            catch (Exception Ex)
            {
                _Transaccion.RollBack();
                _Lista.Add(new TRegBitacoraVacaciones
                {
                    MsgError = Ex.Message
                });
                Metodos.Save_Msg(this, Ex.Message, "BitacoraVacaciones_Listar");
                return _Lista;
            }

        }

        /// <summary>
        /// Inserts the given record in its own transaction. Returns "" after commit, or the save
        /// error or "Conexión inválida" after rollback. Caught exceptions are rolled back, logged
        /// and returned as text.
        /// </summary>
        public string BitacoraVacaciones_Guardar(string pConexion, TRegBitacoraVacaciones pBitacoraVacaciones)
        {

            try
            {
                _Transaccion.BeginTransaction();
                var Mensaje = "";
                if (ValidarConexion(pConexion))
                {
                    _BitacoraVacaciones = new TBitacoraVacaciones(_Transaccion.Conexion);
                    _BitacoraVacaciones.Cols = pBitacoraVacaciones;
                    if (!_BitacoraVacaciones.Guardar())
                    {
                        _Transaccion.RollBack();
                        return Mensaje = _BitacoraVacaciones.MsgError;
                    }
                    else
                    {
                        Mensaje = "";
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return Mensaje = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return Mensaje;
            }
            catch (Exception Ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, Ex.Message, "BitacoraVacaciones_Guardar");
                return Ex.Message;
            }
        }

        /// <summary>
        /// Same transaction and return rules as the insert, but updates the record through
        /// Modificar.
        /// </summary>
        public string BitacoraVacaciones_Modificar(string pConexion, TRegBitacoraVacaciones pBitacoraVacaciones)
        {
            try
            {
                _Transaccion.BeginTransaction();
                var Mensaje = "";
                if (ValidarConexion(pConexion))
                {
                    _BitacoraVacaciones = new TBitacoraVacaciones(_Transaccion.Conexion);
                    _BitacoraVacaciones.Cols = pBitacoraVacaciones;
                    if (!_BitacoraVacaciones.Modificar())
                    {
                        _Transaccion.RollBack();
                        return Mensaje = _BitacoraVacaciones.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return Mensaje = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return Mensaje;
            }
            catch (Exception Ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, Ex.Message, "BitacoraVacaciones_Modificar");
                return Ex.Message;
            }
        }


        /// <summary>
        /// Deletes the entry identified by company, employee and date, also placing
        /// Fecha_Actualizacion in Cols before Eliminar. It follows the same transaction and return
        /// rules as the insert.
        /// </summary>
        public string BitacoraVacaciones_Eliminar(string pConexion, Int32 pEmpresa, int pEmpleado, DateTime pFecha, DateTime Fecha_Actualizacion)
        {
            try
            {
                _Transaccion.BeginTransaction();
                var Mensaje = "";
                if (ValidarConexion(pConexion))
                {
                    _BitacoraVacaciones = new TBitacoraVacaciones(_Transaccion.Conexion);
                    _BitacoraVacaciones.Cols.Empresa = pEmpresa;
                    _BitacoraVacaciones.Cols.Empleado = pEmpleado;
                    _BitacoraVacaciones.Cols.Fecha = pFecha;
                    _BitacoraVacaciones.Cols.Fecha_Actualizacion = Fecha_Actualizacion;
                    if (!_BitacoraVacaciones.Eliminar())
                    {
                        _Transaccion.RollBack();
                        return Mensaje = _BitacoraVacaciones.MsgError;
                    }
                }
                else
                {
                    _Transaccion.RollBack();
                    return Mensaje = "Conexión inválida";
                }
                _Transaccion.Commit();
                _Transaccion.Conexion.Close();
                return Mensaje;
            }
            catch (Exception Ex)
            {
                _Transaccion.RollBack();
                Metodos.Save_Msg(this, Ex.Message, "BitacoraVacaciones_Eliminar");
                return Ex.Message;
            }
        }



        #endregion


        #region "Descripción del Puesto"

        /// <summary>
        /// Looks up one category by id. Returns an empty record if none is found, or a record with
        /// MsgError on an invalid connection or an exception.
        /// </summary>
        public TRegCategoria Categoria_Consulta(string pConexion, int pid)
        {
            TRegCategoria _Datos = new TRegCategoria();
            try
            {
                _Categoria = new TCategoria(_Transaccion.Conexion);

                if (ValidarConexion(pConexion))
                {
                    _Categoria = new TCategoria(_Transaccion.Conexion);
                    _Categoria.Cols.id = pid;

                    if (_Categoria.ListKey())
                    {
                        _Datos = _Categoria.Cols;
                    }

                }
                else
                    _Datos = new TRegCategoria
                    {
                        MsgError = "Conexión inválida"
                    };
                _Transaccion.Conexion.Close();
                return _Datos;
            }
            catch (Exception Ex)
            {
                _Datos = new TRegCategoria
                {
                    MsgError = Ex.Message
                };
                Metodos.Save_Msg(this, Ex.Message, "Categoria_Consulta ");
                return _Datos;
            }
        }

        /// <summary>
        /// Lists categories matching pParam and reports failure as a single record carrying
        /// MsgError, the same convention as the vacation-log list.
        /// </summary>
        public List<TRegCategoria> Categoria_Listar(string pConexion, ParamFilter pParam)
        {

            List<TRegCategoria> _Lista = new List<TRegCategoria>();
            try
            {
                if (ValidarConexion(pConexion))
                {
                    _Categoria = new TCategoria(_Transaccion.Conexion);
                    if (_Categoria.Listar(pParam))
                    {
                        _Lista = _Categoria.ColsList;
                    }
                    else
                    {
                        _Lista.Add(new TRegCategoria { MsgError = _Categoria.MsgError });
                    }
                }
                else
                    _Lista.Add(new TRegCategoria
                    {
                        MsgError = "Conexión inválida"
                    });
                _Transaccion.Conexion.Close();
                return _Lista;
            }
            catch (Exception Ex)
            {
                _Transaccion.RollBack();
                _Lista.Add(new TRegCategoria
                {
                    MsgError = Ex.Message
                });
                Metodos.Save_Msg(this, Ex.Message, "Categoria_Listar ");
                return _Lista;
            }

        }


        #endregion






        #endregion
    }



}

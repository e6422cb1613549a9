/*
 * Serves employee and supervisor self-service requests through the TAutogestion and
 * TAutogestionJefe data objects: listing them, validating requested days, saving, deleting,
 * resending and approving or rejecting them. Nearly every public method follows one pattern.
 * ValidarConexion(pConexion) is checked, a Planillas data object is built on the shared
 * _Transaccion.Conexion, the call is delegated, and the connection is closed before returning. A
 * failed validation becomes the text "Conexión inválida": either the string result, or the
 * MsgError of one placeholder record in a one-item list. Save and approval methods also look up
 * employees and their supervisors and queue notification mail through TEmail, keyed by the request
 * id, while Autogestion_AprobarYEnviarCorreo uses the connection as it stands and does not close
 * it.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using WELVAVEX.AccesoTablas;
using Welvavex.Parametros;
using WELVAVEX.Bancos;
using WELVAVEX.Contabilidad;
using WELVAVEX.Reportes;
using WELVAVEX.Seguridad;
using WELVAVEX.Mensajes;
using WELVAVEX.CuentasPorCobrar;
using WELVAVEX.CuentasPorPagar;
using WELVAVEX.Operacion;
using WELVAVEX.Generales;
using WELVAVEX.ActivosFijos;
using WELVAVEX.Planillas;

namespace WELVAVEX.ControlBusiness
{
    public partial class TPlanilla : TControlBusiness
    {
        /// <summary>
        /// Returns the List_EmpleadosJefe rows for pEmpresa and pEmpleado. Callers must check
        /// MsgError on the first item, because a bad connection yields a list with one otherwise
        /// empty record rather than an empty list.
        /// </summary>
        public List<TRegEmpleadosJefe> Consulta_EmpleadoJefe(String pConexion, int pEmpresa, int pEmpleado)
        {
            List<TRegEmpleadosJefe> lRegistros = new List<TRegEmpleadosJefe>();

            // The data object is built only after ValidarConexion succeeds, and it shares
            // _Transaccion.Conexion, the same connection that is closed below.
            if (ValidarConexion(pConexion))
            {
                WELVAVEX.Planillas.TAutogestionJefe loData = new Planillas.TAutogestionJefe(_Transaccion.Conexion);

                lRegistros = loData.List_EmpleadosJefe(pEmpresa, pEmpleado);
            }
            else
            {
                // One placeholder record carries the error so the list return type can still
                // report it; its other fields keep their defaults.
                TRegEmpleadosJefe loRegistro = new TRegEmpleadosJefe();
                loRegistro.MsgError = "Conexión inválida";
                lRegistros.Add(loRegistro);
            }

            // Runs on both branches, including after a failed validation, so the shared connection
            // is closed whichever way the method ends normally.
            _Transaccion.Conexion.Close();
            return lRegistros;

        }

        /// <summary>
        /// Checks a date range for supervisor requests through the TAutogestionJefe routine of the
        /// same name, passing pTipoPlanilla and the date strings through untouched. The result is a
        /// single record, so a bad connection sets MsgError on a fresh record instead of adding one
        /// to a list.
        /// </summary>
        public TRegAutogestionJefe Autogestion_Valida_DiasSolicitadosJefe(string pConexion, int pEmpresa, int pTipoPlanilla, string pFechaDesde, string pFechaHasta)
        {
            TRegAutogestionJefe lRegistro = new TRegAutogestionJefe();
            if (ValidarConexion(pConexion))
            {
                WELVAVEX.Planillas.TAutogestionJefe loParam = new Planillas.TAutogestionJefe(_Transaccion.Conexion);

                lRegistro = loParam.Autogestion_Valida_DiasSolicitadosJefe(pEmpresa, pTipoPlanilla, pFechaDesde, pFechaHasta);
            }
            else
            {
                lRegistro.MsgError = "Conexión inválida";
            }

            _Transaccion.Conexion.Close();
            return lRegistro;
        }

        /// <summary>
        /// Returns supervisor-side pending approvals from ListAprobacionesPendientesJefe for
        /// pEmpleado, the date range and the request type, with the same one-record error
        /// convention as the other list queries.
        /// </summary>
        public List<TRegAutogestionJefe> Consulta_AutogestionAprobacionesJefe(string pConexion, int pEmpresa, int pEmpleado, string pFechaDesde, string pFechaHasta, string pTipoSolicitud)
        {
            List<TRegAutogestionJefe> lRegistros = new List<TRegAutogestionJefe>();

            if (ValidarConexion(pConexion))
            {
                WELVAVEX.Planillas.TAutogestionJefe loData = new Planillas.TAutogestionJefe(_Transaccion.Conexion);

                lRegistros = loData.ListAprobacionesPendientesJefe(pEmpresa, pEmpleado, pFechaDesde, pFechaHasta, pTipoSolicitud);
            }
            else
            {
                TRegAutogestionJefe loRegistro = new TRegAutogestionJefe();
                loRegistro.MsgError = "Conexión inválida";
                lRegistros.Add(loRegistro);
            }

            _Transaccion.Conexion.Close();
            return lRegistros;
        }

        /// <summary>
        /// Same as the pending query but through ListAprobacionesHistoricosJefe, with pEstado
        /// passed straight through as an extra filter.
        /// </summary>
        public List<TRegAutogestionJefe> Consulta_AutogestionHistoricosJefe(string pConexion, int pEmpresa, int pEmpleado, string pFechaDesde, string pFechaHasta, string pTipoSolicitud, string pEstado)
        {
            List<TRegAutogestionJefe> lRegistros = new List<TRegAutogestionJefe>();

            if (ValidarConexion(pConexion))
            {
                WELVAVEX.Planillas.TAutogestionJefe loData = new Planillas.TAutogestionJefe(_Transaccion.Conexion);

                lRegistros = loData.ListAprobacionesHistoricosJefe(pEmpresa, pEmpleado,
                    pFechaDesde, pFechaHasta, pTipoSolicitud, pEstado);
            }
            else
            {
                TRegAutogestionJefe loRegistro = new TRegAutogestionJefe();
                loRegistro.MsgError = "Conexión inválida";
                lRegistros.Add(loRegistro);
            }

            _Transaccion.Conexion.Close();
            return lRegistros;
        }

        /// <summary>
        /// Lists the approval entries recorded for one supervisor request id through
        /// ListAprobacionesJefe.
        /// </summary>
        public List<TRegAutogestionAprobacionesJefe> Autogestion_ListAprobacionesJefe(String pConexion, int pGestion_id)
        {

            List<TRegAutogestionAprobacionesJefe> lRegistros = new List<TRegAutogestionAprobacionesJefe>();

            if (ValidarConexion(pConexion))
            {
                WELVAVEX.Planillas.TAutogestionJefe loData = new Planillas.TAutogestionJefe(_Transaccion.Conexion);

                lRegistros = loData.ListAprobacionesJefe(pGestion_id);
            }
            else
            {
                TRegAutogestionAprobacionesJefe loRegistro = new TRegAutogestionAprobacionesJefe();
                loRegistro.MsgError = "Conexión inválida";
                lRegistros.Add(loRegistro);
            }
            _Transaccion.Conexion.Close();
            return lRegistros;
        }

        /// <summary>
        /// Saves a supervisor-side request that involves two employees: pEmpleado, and
        /// pEmpleadoSolicitud, who must be active. For VA, PE and HO types it also queues a notice
        /// to the employee named in pEmpleado's ReportaAJefe field. Returns empty text on success,
        /// otherwise the error text.
        /// </summary>
        public String Guardar_SolicitudJefe(string pConexion, int pEmpresa, int pEmpleado, string pTipoSolicitud,
            string pSubTipoSolicitud, decimal pDiasSolicitados, string pFechaDesde, string pFechaHasta,
            string pComentario, string pRutaAplicacion, string pUbicacionId, string pEmpleadoSolicitud, string pUsuario)
        {
            String lsMensaje = "";
            int liDepartamento = 0;
            int liUnNegocio = 0;
            int liCentro = 0;
            int liPaquete = 0;
            int liEmpleado = 0;
            // Separator for pUbicacionId, which is read as up to four dash-separated integers
            // filling department, business unit, centre and package, in that order.
            char[] chrSeparador = new Char[1] { '-' };
            String lsServicioMensajes = "";




            TEmail loEmail = new TEmail();

            // Parsing runs before the connection is validated, so a null pUbicacionId throws here
            // instead of producing a message.
            String[] lsValores = pUbicacionId.Split(chrSeparador);
            foreach (string s in lsValores)
            {
                // Each segment fills the first slot still at zero. "5-2-3-9" gives 5, 2, 3, 9. A
                // zero segment leaves its slot at zero and the next value moves into it, so
                // "5-0-3-9" gives 5, 3, 9 and package 0. An empty or non-numeric segment throws
                // FormatException, and segments after four filled slots are ignored.
                if (liDepartamento == 0)
                    liDepartamento = Convert.ToInt32(s);
                else if (liUnNegocio == 0)
                    liUnNegocio = Convert.ToInt32(s);
                else if (liCentro == 0)
                    liCentro = Convert.ToInt32(s);
                else if (liPaquete == 0)
                    liPaquete = Convert.ToInt32(s);
            }

            // Also converted before validation, so non-numeric text throws FormatException, while
            // a null string gives 0.
            liEmpleado = Convert.ToInt32(pEmpleadoSolicitud);

            if (ValidarConexion(pConexion))
            {

                WELVAVEX.Planillas.TEmpleado loEmpleado = new Planillas.TEmpleado(_Transaccion.Conexion);
                // Loads the pEmpleadoSolicitud employee. Only status "A" lets the insert proceed;
                // any other value returns the inactive-employee message and nothing is saved.
                loEmpleado.ConsultaEmpleado("", pEmpresa, liEmpleado);

                if (loEmpleado.cols.Estado == "A")
                {
                    WELVAVEX.Planillas.TAutogestionJefe loParam = new Planillas.TAutogestionJefe(_Transaccion.Conexion);
                    // Insert receives both employee numbers and the four location parts. When it
                    // returns false, its MsgError is appended with a trailing comma.
                    if (loParam.Insert(pEmpresa, pEmpleado, pTipoSolicitud, 
                        pSubTipoSolicitud
                        , pDiasSolicitados, pFechaDesde, pFechaHasta, pComentario, liDepartamento,
                        liUnNegocio, liCentro, liPaquete, liEmpleado, pUsuario
                        ))
                    {
                        // Only these three request types queue any mail; other types are saved
                        // with no notification.
                        if (pTipoSolicitud == "VA" || pTipoSolicitud == "PE" || pTipoSolicitud == "HO")
                        {
                            WELVAVEX.Planillas.TEmpleado loEmpleadoSolicita = new Planillas.TEmpleado(_Transaccion.Conexion);
                            WELVAVEX.Planillas.TEmpleado loEmpleadoJefe = new Planillas.TEmpleado(_Transaccion.Conexion);

                            loEmpleadoSolicita.ConsultaEmpleado("", pEmpresa, pEmpleado);
                            // The recipient comes from the ReportaAJefe field of pEmpleado's
                            // record, whereas the employee-side methods below use ReportarA.
                            loEmpleadoJefe.ConsultaEmpleado("", pEmpresa, loEmpleadoSolicita.cols.ReportaAJefe);

                            List<TRegAutogestionJefe> lRegistros = new List<TRegAutogestionJefe>();
                            // Lists pEmpleado's requests of this type with both date bounds set to
                            // today, formatted yyyyMMdd. The first row's Gestion_id is then taken
                            // as the id of the request just inserted. An empty result throws
                            // ArgumentOutOfRangeException at the index below.
                            lRegistros = loParam.List(pEmpresa, pEmpleado, String.Format("{0:yyyyMMdd}", DateTime.Now.Date), String.Format("{0:yyyyMMdd}", DateTime.Now.Date), pTipoSolicitud);

                            long lGestionID = lRegistros[0].Gestion_id;

                            // Puts the mail in the queue rather than sending it. The request id
                            // ties the queue entry to the request, and the supervisor templates
                            // are used with the ACCION_AUTOGESTION queue type.
                            loEmail.InsertColaCorreos(pEmpresa, lGestionID, loEmpleadoJefe.cols.email, "",
                                        EnumCorreoEstructura.INFORMAR_SOLICITUD_JEFE,
                                        EnumCorreoEstructura.INFORMAR_SOLICITUD_JEFE_ADJUNTO,
                                        EnumTipoCola.ACCION_AUTOGESTION, ""
                                        );
                        }


                    }
                    else
                    {
                        lsMensaje += loParam.MsgError + ",";
                    }
                }
                else
                    lsMensaje = "El empleado está inactivo";


            }
            else
            {
                lsMensaje = "Conexión inválida";
            }
            _Transaccion.Conexion.Close();
            return lsMensaje;
        }

        /// <summary>
        /// Deletes a supervisor request only when ListKey leaves MsgError empty and Gestion_Estado
        /// is "PE". Any other state returns a message and leaves the row in place.
        /// </summary>
        public String Eliminar_SolicitudJefe(String pConexion, int pGestion_id)
        {
            String psMensaje = "";
            if (ValidarConexion(pConexion))
            {
                WELVAVEX.Planillas.TAutogestionJefe loParam = new Planillas.TAutogestionJefe(_Transaccion.Conexion);
                loParam.ListKey(pGestion_id);
                if (loParam.MsgError == "")
                {
                    if (loParam.cols.Gestion_Estado == "PE")
                    {
                        if (!loParam.Delete(pGestion_id))
                        {
                            psMensaje = loParam.MsgError;
                        }
                    }
                    else
                    {
                        psMensaje = "El registro no se encuentra pendiente";
                    }
                }
                else
                {
                    psMensaje = loParam.MsgError;
                }
            }
            else
            {
                psMensaje = "Conexión inválida";
            }
            _Transaccion.Conexion.Close();
            return psMensaje;
        }

        /// <summary>
        /// Approves or rejects several supervisor requests in one call and returns the collected
        /// error text, which is empty when every entry succeeds. Each pGestion_id entry has the
        /// form "id|value", and the optional second part reaches AprobarRechazarJefe as
        /// liViaticoEncabezado.
        /// </summary>
        public String AprobarRechazar_SolicitudJefe(string pConexion, string[] pGestion_id, int pEmpresa, int pEmpleado, string pComentario, string pEstado)
        {
            string lsMensaje = "";
            TEmail loEmail = new TEmail();
            if (ValidarConexion(pConexion))
            {
                WELVAVEX.Planillas.TAutogestionJefe loCatalogo = new Planillas.TAutogestionJefe(_Transaccion.Conexion);
                foreach (string lsValor in pGestion_id)
                {
                    // Trace: "25|7" gives id 25 and liViaticoEncabezado 7, while "25|" and "25"
                    // both give 0. The first part must parse as an integer or int.Parse throws.
                    // With more than two parts, the last one wins.
                    string[] lsValores = lsValor.Split('|');
                    bool lsPrimerItem = true;
                    int liIndice = 0;
                    int liViaticoEncabezado = 0;
                    foreach (string s in lsValores)
                    {
                        if (lsPrimerItem)
                        {
                            liIndice = int.Parse(s);
                            lsPrimerItem = false;
                        }
                        else
                        {
                            if (s != "") liViaticoEncabezado = int.Parse(s);
                            else liViaticoEncabezado = 0;
                        }

                    }

                    // The same loCatalogo is reused for every entry, so cols and MsgError are read
                    // right after this call for the current id.
                    loCatalogo.ListKey(liIndice);

                    // "AP" is passed on as "FI". Because this overwrites the parameter itself, the
                    // mapping also holds for every later entry; any other value passes through
                    // unchanged.
                    if (pEstado == "AP") pEstado = "FI";

                    if (loCatalogo.MsgError == "")
                    {
                        // Only records currently in state "AP" can be acted on here. Others add a
                        // note naming the raw entry, e.g. "El registro 25|7 no se encuentra
                        // pendiente, ".
                        if ((new[] { "AP" }).Contains(loCatalogo.cols.Gestion_Estado))
                        {
                            if (loCatalogo.AprobarRechazarJefe(liIndice, pEmpresa, pEmpleado, pComentario, pEstado, liViaticoEncabezado))
                            {
                            }
                            else
                            {
                                lsMensaje += loCatalogo.MsgError + ",";
                            }
                        }
                        else
                        {
                            lsMensaje += "El registro " + lsValor + " no se encuentra pendiente, ";
                        }
                    }
                    else
                    {
                        // Unlike the other branches, this assigns instead of appending, so a
                        // lookup failure replaces any messages gathered from earlier entries.
                        lsMensaje = "El registro " + lsValor + " " + loCatalogo.MsgError;
                    }
                }
            }
            else
            {
                lsMensaje = "Conexión inválida";
            }
            _Transaccion.Conexion.Close();
            return lsMensaje;
        }
        /// <summary>
        /// Lists an employee's own requests by date range and type through TAutogestion.List, the
        /// same call Guardar_Solicitud uses to find a newly saved request.
        /// </summary>
        public List<TRegAutogestion> Consulta_Autogestion(String pConexion, int pEmpresa, int pEmpleado, string pFechaDesde, string pFechaHasta, string pTipoSolicitud)
        {
            List<TRegAutogestion> lRegistros = new List<TRegAutogestion>();

            if (ValidarConexion(pConexion))
            {
                WELVAVEX.Planillas.TAutogestion loData = new Planillas.TAutogestion(_Transaccion.Conexion);

                lRegistros = loData.List(pEmpresa, pEmpleado, pFechaDesde, pFechaHasta, pTipoSolicitud);
            }
            else
            {
                TRegAutogestion loRegistro = new TRegAutogestion();
                loRegistro.MsgError = "Conexión inválida";
                lRegistros.Add(loRegistro);
            }

            _Transaccion.Conexion.Close();
            return lRegistros;

        }

        /// <summary>
        /// Returns the TAutogestion.List_Ubicaciones rows for pEmpresa and pEmpleado, using the
        /// usual one-record error list.
        /// </summary>
        public List<TRegUbicaciones> Consulta_Ubicaciones(String pConexion, int pEmpresa, int pEmpleado)
        {
            List<TRegUbicaciones> lRegistros = new List<TRegUbicaciones>();

            if (ValidarConexion(pConexion))
            {
                WELVAVEX.Planillas.TAutogestion loData = new Planillas.TAutogestion(_Transaccion.Conexion);

                lRegistros = loData.List_Ubicaciones(pEmpresa, pEmpleado);
            }
            else
            {
                TRegUbicaciones loRegistro = new TRegUbicaciones();
                loRegistro.MsgError = "Conexión inválida";
                lRegistros.Add(loRegistro);
            }

            _Transaccion.Conexion.Close();
            return lRegistros;

        }

        /// <summary>
        /// Employee-side counterpart of Autogestion_Valida_DiasSolicitadosJefe, returning a single
        /// TRegAutogestion whose MsgError carries any connection error.
        /// </summary>
        public TRegAutogestion Autogestion_Valida_DiasSolicitados(string pConexion, int pEmpresa, int pTipoPlanilla, string pFechaDesde, string pFechaHasta)
        {
            TRegAutogestion lRegistro = new TRegAutogestion();
            if (ValidarConexion(pConexion))
            {
                WELVAVEX.Planillas.TAutogestion loParam = new Planillas.TAutogestion(_Transaccion.Conexion);

                lRegistro = loParam.Autogestion_Valida_DiasSolicitados(pEmpresa, pTipoPlanilla, pFechaDesde, pFechaHasta);
            }
            else
            {
                lRegistro.MsgError = "Conexión inválida";
            }

            _Transaccion.Conexion.Close();
            return lRegistro;
        }

        /// <summary>
        /// Pending approvals for pEmpleado through ListAprobacionesPendientes, filtered by the date
        /// strings and request type.
        /// </summary>
        public List<TRegAutogestion> Consulta_AutogestionAprobaciones(string pConexion, int pEmpresa, int pEmpleado, string pFechaDesde, string pFechaHasta, string pTipoSolicitud)
        {
            List<TRegAutogestion> lRegistros = new List<TRegAutogestion>();

            if (ValidarConexion(pConexion))
            {
                WELVAVEX.Planillas.TAutogestion loData = new Planillas.TAutogestion(_Transaccion.Conexion);

                lRegistros = loData.ListAprobacionesPendientes(pEmpresa, pEmpleado, pFechaDesde, pFechaHasta, pTipoSolicitud);
            }
            else
            {
                TRegAutogestion loRegistro = new TRegAutogestion();
                loRegistro.MsgError = "Conexión inválida";
                lRegistros.Add(loRegistro);
            }

            _Transaccion.Conexion.Close();
            return lRegistros;
        }

        /// <summary>
        /// Historic approvals, with pEstado passed through as an extra filter to
        /// ListAprobacionesHistoricos.
        /// </summary>
        public List<TRegAutogestion> Consulta_AutogestionHistoricos(string pConexion, int pEmpresa, int pEmpleado, string pFechaDesde, string pFechaHasta, string pTipoSolicitud, string pEstado)
        {
            List<TRegAutogestion> lRegistros = new List<TRegAutogestion>();

            if (ValidarConexion(pConexion))
            {
                WELVAVEX.Planillas.TAutogestion loData = new Planillas.TAutogestion(_Transaccion.Conexion);

                lRegistros = loData.ListAprobacionesHistoricos(pEmpresa, pEmpleado,
                    pFechaDesde, pFechaHasta, pTipoSolicitud, pEstado);
            }
            else
            {
                TRegAutogestion loRegistro = new TRegAutogestion();
                loRegistro.MsgError = "Conexión inválida";
                lRegistros.Add(loRegistro);
            }

            _Transaccion.Conexion.Close();
            return lRegistros;
        }

        /// <summary>
        /// Approval entries for one employee request id.
        /// </summary>
        public List<TRegAutogestionAprobaciones> Autogestion_ListAprobaciones(String pConexion, int pGestion_id)
        {

            List<TRegAutogestionAprobaciones> lRegistros = new List<TRegAutogestionAprobaciones>();

            if (ValidarConexion(pConexion))
            {
                WELVAVEX.Planillas.TAutogestion loData = new Planillas.TAutogestion(_Transaccion.Conexion);

                lRegistros = loData.ListAprobaciones(pGestion_id);
            }
            else
            {
                TRegAutogestionAprobaciones loRegistro = new TRegAutogestionAprobaciones();
                loRegistro.MsgError = "Conexión inválida";
                lRegistros.Add(loRegistro);
            }
            _Transaccion.Conexion.Close();
            return lRegistros;
        }

        /// <summary>
        /// Overload that also passes Empresa and an Estado filter to ListAprobaciones.
        /// </summary>
        public List<TRegAutogestionAprobaciones> Autogestion_ListAprobaciones(String pConexion, int Empresa, int pGestion_id, string Estado)
        {

            List<TRegAutogestionAprobaciones> lRegistros = new List<TRegAutogestionAprobaciones>();

            if (ValidarConexion(pConexion))
            {
                WELVAVEX.Planillas.TAutogestion loData = new Planillas.TAutogestion(_Transaccion.Conexion);

                lRegistros = loData.ListAprobaciones(Empresa, pGestion_id, Estado);
            }
            else
            {
                TRegAutogestionAprobaciones loRegistro = new TRegAutogestionAprobaciones();
                loRegistro.MsgError = "Conexión inválida";
                lRegistros.Add(loRegistro);
            }
            _Transaccion.Conexion.Close();
            return lRegistros;
        }


        /// <summary>
        /// Queries by company, state and type over a DateTime period instead of date strings;
        /// EstadoNoEn reaches ConsultaAutogestion unchanged.
        /// </summary>
        public List<TRegAutogestion> Autogestion_ConsultarPorEstadoYPeriodo(String pConexion, int Empresa, string Estado, string Tipo, DateTime PeriodoInicial, DateTime PeriodoFinal, string EstadoNoEn)
        {
            List<TRegAutogestion> lRegistros = new List<TRegAutogestion>();

            if (ValidarConexion(pConexion))
            {
                WELVAVEX.Planillas.TAutogestion loData = new Planillas.TAutogestion(_Transaccion.Conexion);

                lRegistros = loData.ConsultaAutogestion(Empresa, Estado, Tipo, PeriodoInicial, PeriodoFinal, EstadoNoEn);
            }
            else
            {
                TRegAutogestion loRegistro = new TRegAutogestion();
                loRegistro.MsgError = "Conexión inválida";
                lRegistros.Add(loRegistro);
            }
            _Transaccion.Conexion.Close();
            return lRegistros;
        }

        /// <summary>
        /// Guarda la solicitud de autogestion
        /// </summary>
        /// <param name="pConexion">Cadena de Conexion</param>
        /// <param name="pEmpresa">Empresa</param>
        /// <param name="pEmpleado">Empleado</param>
        /// <param name="pTipoSolicitud">Tipo de Solicitud</param>
        /// <param name="pDiasSolicitados">Dias Solicitados</param>
        /// <param name="pFechaDesde">Fecha Desde</param>
        /// <param name="pFechaHasta">Fecha Hasta</param>
        /// <param name="pComentario">Comentario</param>
        /// <param name="pRutaAplicacion">Ruta de la Aplicación</param>
        /// <param name="pUbicacionId">Id de ubicación de la empresa</param>
        /// <returns>En caso de error se retornara el mensaje, de lo contrario se retorna vacio</returns>
        public String Guardar_Solicitud(string pConexion, int pEmpresa, int pEmpleado, string pTipoSolicitud,
            string pSubTipoSolicitud, decimal pDiasSolicitados, string pFechaDesde, string pFechaHasta,
            string pComentario, string pRutaAplicacion, string pUbicacionId, string pUsuario, string pNombreArchivo,
            string pArchivo)
        {
            // Returns empty text on success. Otherwise it returns the missing-address message, the
            // upload message, or the insert error followed by a comma.
            String lsMensaje = "";
            int liDepartamento = 0;
            int liUnNegocio = 0;
            int liCentro = 0;
            int liPaquete = 0;
            char[] chrSeparador = new Char[1] { '-' };
            // Split before the connection check, so a null pUbicacionId throws here.
            String[] lsValores = pUbicacionId.Split(chrSeparador);
            TEmail loEmail = new TEmail();
            // lEnviar gates the insert. It turns false when the administrative address is missing
            // or CargarArchivo reports failure, and loParam.MsgError then becomes the result.
            bool lEnviar = true;
            string lNombreArchivo = "";

            // Same slot rules as Guardar_SolicitudJefe: "5-0-3-9" yields department 5, business
            // unit 3, centre 9 and package 0, and an empty or non-numeric segment throws
            // FormatException.
            foreach (string s in lsValores)
            {
                if (liDepartamento == 0)
                    liDepartamento = Convert.ToInt32(s);
                else if (liUnNegocio == 0)
                    liUnNegocio = Convert.ToInt32(s);
                else if (liCentro == 0)
                    liCentro = Convert.ToInt32(s);
                else if (liPaquete == 0)
                    liPaquete = Convert.ToInt32(s);
            }

            if (ValidarConexion(pConexion))
            {
                WELVAVEX.Planillas.TAutogestion loParam = new Planillas.TAutogestion(_Transaccion.Conexion);
                WELVAVEX.Planillas.TParamAutogestion loParamAutogestion = new Planillas.TParamAutogestion(_Transaccion.Conexion);
                // Company self-service parameters are loaded first because both the AR/CO guard
                // and the CO and AR mails read CorreoDestinatarioEnvios.
                loParamAutogestion.ListKey(pEmpresa);

                lEnviar = true;
                // AR and CO requests are mailed to the administrative address, so an empty address
                // stops them before any upload or insert. The message is stored in
                // loParam.MsgError so the shared error branch below returns it.
                if (pTipoSolicitud == "AR" || pTipoSolicitud == "CO")
                {
                    if (loParamAutogestion.cols.CorreoDestinatarioEnvios == "")
                    {
                        lEnviar = false;
                        loParam.MsgError = "No está definido el correo administrativo para recibir archivos en parámetros de autogestión";
                    }
                }

                // For AR the file is stored before the insert. CargarArchivo returns a success
                // flag and a file name, and a false flag skips the insert and returns whatever
                // loParam.MsgError then holds.
                if (lEnviar && pTipoSolicitud == "AR")
                {
                    (lEnviar, lNombreArchivo) = loParam.CargarArchivo(pEmpresa, pEmpleado, pNombreArchivo, pArchivo);
                }

                if (lEnviar)
                {
                    // Insert receives pNombreArchivo as passed in, while the AR mail below carries
                    // lNombreArchivo, the name returned by CargarArchivo. For other types
                    // lNombreArchivo stays empty.
                    if (loParam.Insert(pEmpresa, pEmpleado, pTipoSolicitud, pSubTipoSolicitud
                        , pDiasSolicitados, pFechaDesde, pFechaHasta, pComentario, liDepartamento,
                        liUnNegocio, liCentro, liPaquete, pUsuario, pNombreArchivo))
                    {
                        List<TRegAutogestion> lRegistros = new List<TRegAutogestion>();
                        // Finds the new request by listing pEmpleado's requests of this type with
                        // both bounds set to today as yyyyMMdd, then taking the first row. This
                        // runs for every type, so an empty result throws at the index even when no
                        // mail follows.
                        lRegistros = loParam.List(pEmpresa, pEmpleado, String.Format("{0:yyyyMMdd}", DateTime.Now.Date), String.Format("{0:yyyyMMdd}", DateTime.Now.Date), pTipoSolicitud);

                        long lGestionID = lRegistros[0].Gestion_id;

                        // VA, PE and HO notify the employee found in the requester's ReportarA
                        // field, using the INFORMAR_SOLICITUD templates.
                        if (pTipoSolicitud == "VA" || pTipoSolicitud == "PE" || pTipoSolicitud == "HO")
                        {
                            WELVAVEX.Planillas.TEmpleado loEmpleadoSolicita = new Planillas.TEmpleado(_Transaccion.Conexion);
                            WELVAVEX.Planillas.TEmpleado loEmpleadoJefe = new Planillas.TEmpleado(_Transaccion.Conexion);

                            loEmpleadoSolicita.ConsultaEmpleado("", pEmpresa, pEmpleado);
                            loEmpleadoJefe.ConsultaEmpleado("", pEmpresa, loEmpleadoSolicita.cols.ReportarA);

                            loEmail.InsertColaCorreos(pEmpresa, lGestionID, loEmpleadoJefe.cols.email, "",
                                        EnumCorreoEstructura.INFORMAR_SOLICITUD,
                                        EnumCorreoEstructura.INFORMAR_SOLICITUD_ADJUNTO,
                                        EnumTipoCola.ACCION_AUTOGESTION, ""
                                        );
                        }

                        // The type checks exclude each other, so at most one mail is queued per
                        // saved request, and types outside VA, PE, HO, CO and AR queue none.
                        if (pTipoSolicitud == "CO")
                        {
                            loEmail.InsertColaCorreos(pEmpresa, lGestionID, loParamAutogestion.cols.CorreoDestinatarioEnvios, "",
                                        EnumCorreoEstructura.INFORMAR_SOLICITUD_RRHH,
                                        EnumCorreoEstructura.INFORMAR_SOLICITUD_RRHH_ADJUNTO,
                                        EnumTipoCola.ACCION_AUTOGESTION, ""
                                        );
                        }

                        // This is the only mail queued with a file name, lNombreArchivo, as its
                        // last argument.
                        if (pTipoSolicitud == "AR")
                        {
                            loEmail.InsertColaCorreos(pEmpresa, lGestionID, loParamAutogestion.cols.CorreoDestinatarioEnvios, "",
                                        EnumCorreoEstructura.GESTION_ARCHIVO_AUTORIZACION,
                                        EnumCorreoEstructura.GESTION_ARCHIVO_AUTORIZACION_GENERICO,
                                        EnumTipoCola.ACCION_AUTOGESTION, lNombreArchivo
                                        );
                        }


                    }
                    else
                    {
                        // Insert failures append MsgError plus a comma, so a failed save returns
                        // text such as the error followed by ",".
                        lsMensaje += loParam.MsgError + ",";
                    }
                }
                else
                {
                    // Reached when lEnviar is false. The message is assigned without the trailing
                    // comma used for insert failures.
                    lsMensaje = loParam.MsgError;
                }

            }
            else
            {
                lsMensaje = "Conexión inválida";
            }
            _Transaccion.Conexion.Close();
            return lsMensaje;
        }

        /// <summary>
        /// Deletes an employee request with no state check at this layer, unlike
        /// Eliminar_SolicitudJefe, which only removes "PE" records. On failure it returns Delete's
        /// MsgError.
        /// </summary>
        public String Eliminar_Solicitud(String pConexion, int pGestion_id)
        {
            String psMensaje = "";
            if (ValidarConexion(pConexion))
            {
                WELVAVEX.Planillas.TAutogestion loParam = new Planillas.TAutogestion(_Transaccion.Conexion);
                if (!loParam.Delete(pGestion_id))
                {
                    psMensaje = loParam.MsgError;
                }
                else
                {
                    psMensaje = "";
                }
            }
            else
            {
                psMensaje = "Conexión inválida";
            }
            _Transaccion.Conexion.Close();
            return psMensaje;
        }

        /// <summary>
        /// Queues the notification again for an existing employee request loaded with ListKey and
        /// "AGE", choosing the recipient and templates by Gestion_Tipo. A Gestion_id of 0 after
        /// ListKey returns empty text, the same as success; only an invalid connection yields a
        /// message.
        /// </summary>
        public String Reenviar_Solicitud(String pConexion, int pGestion_id)
        {
            TEmail email = new TEmail();
            string lsMensaje = "";
            string psMensaje = "";

            if (ValidarConexion(pConexion))
            {
                WELVAVEX.Planillas.TAutogestion loAutogestion = new Planillas.TAutogestion(_Transaccion.Conexion);
                loAutogestion.ListKey(pGestion_id, "AGE");
                if (loAutogestion.cols.Gestion_id != 0)
                {
                    // VA, PE and HO go to the requester's ReportarA employee, using the same
                    // templates Guardar_Solicitud uses.
                    if (loAutogestion.cols.Gestion_Tipo == "VA" || loAutogestion.cols.Gestion_Tipo == "PE" || loAutogestion.cols.Gestion_Tipo == "HO")
                    {
                        WELVAVEX.Planillas.TEmpleado loEmpleado = new Planillas.TEmpleado(_Transaccion.Conexion);

                        // Para obtener los datos del empleado
                        loEmpleado.ConsultaEmpleado("", loAutogestion.cols.Empresa, loAutogestion.cols.Empleado);
                        WELVAVEX.Planillas.TEmpleado loEmpleadoJefe = new Planillas.TEmpleado(_Transaccion.Conexion);
                        loEmpleadoJefe.ConsultaEmpleado("", loAutogestion.cols.Empresa, loEmpleado.cols.ReportarA);

                        email.InsertColaCorreos(loAutogestion.cols.Empresa, pGestion_id, loEmpleadoJefe.cols.email, "",
                        EnumCorreoEstructura.INFORMAR_SOLICITUD,
                        EnumCorreoEstructura.INFORMAR_SOLICITUD_ADJUNTO,
                        EnumTipoCola.ACCION_AUTOGESTION, ""
                        );
                    }
                    else if (loAutogestion.cols.Gestion_Tipo == "AR")
                    {
                        // AR goes to the administrative address with the file templates, but here
                        // the last argument is an empty file name.
                        WELVAVEX.Planillas.TParamAutogestion loParam = new Planillas.TParamAutogestion(_Transaccion.Conexion);
                        loParam.ListKey(loAutogestion.cols.Empresa);

                        email.InsertColaCorreos(loAutogestion.cols.Empresa, pGestion_id, loParam.cols.CorreoDestinatarioEnvios, "",
                                    EnumCorreoEstructura.GESTION_ARCHIVO_AUTORIZACION,
                                    EnumCorreoEstructura.GESTION_ARCHIVO_AUTORIZACION_GENERICO,
                                    EnumTipoCola.ACCION_AUTOGESTION, ""
                                    );
                    }
                    else
                    {
                        // Every other type, CO included, goes to the administrative address with
                        // the RRHH templates, and no empty-address check runs on this path.
                        WELVAVEX.Planillas.TParamAutogestion loParam = new Planillas.TParamAutogestion(_Transaccion.Conexion);
                        loParam.ListKey(loAutogestion.cols.Empresa);

                        email.InsertColaCorreos(loAutogestion.cols.Empresa, pGestion_id, loParam.cols.CorreoDestinatarioEnvios, "",
                                    EnumCorreoEstructura.INFORMAR_SOLICITUD_RRHH,
                                    EnumCorreoEstructura.INFORMAR_SOLICITUD_RRHH_ADJUNTO,
                                    EnumTipoCola.ACCION_AUTOGESTION, ""
                                    );
                    }
                }
                else
                {
                    psMensaje = "";
                }
            }
            else
            {
                psMensaje = "Conexión inválida";
            }
            _Transaccion.Conexion.Close();
            return psMensaje;
        }

        /// <summary>
        /// Approves or rejects requests in bulk and returns the accumulated errors. Each entry is
        /// "id:kind"; the kind is passed to ListKey and AprobarRechazar and selects the mail route
        /// through the "AGE" and "AGJ" checks below. An entry without a colon throws
        /// IndexOutOfRangeException.
        /// </summary>
        public String AprobarRechazar_Solicitud(string pConexion, string[] pGestion_id, int pEmpresa, int pEmpleado, string pComentario, string pEstado, bool pApruebaAccion, string pRutaAplicacion)
        {
            string lsMensaje = "";
            TEmail loEmail = new TEmail();
            if (ValidarConexion(pConexion))
            {
                WELVAVEX.Planillas.TAutogestion loCatalogo = new Planillas.TAutogestion(_Transaccion.Conexion);
                foreach (string lsValor in pGestion_id)
                {
                    string[] lsValores = lsValor.Split(':');
                    // int.Parse throws on a non-numeric id. loCatalogo is reused, so cols reflects
                    // the entry being processed.
                    loCatalogo.ListKey(int.Parse(lsValores[0]), lsValores[1]);
                    if (loCatalogo.MsgError == "")
                    {

                        // Both "PE" and "EP" count as pending here; any other state only adds a
                        // not-pending note with the raw entry.
                        if ((new[] { "PE", "EP" }).Contains(loCatalogo.cols.Gestion_Estado))
                        {
                            if (loCatalogo.AprobarRechazar(int.Parse(lsValores[0]), lsValores[1], pEmpresa, pEmpleado, pComentario, pEstado, pApruebaAccion))
                            {
                                // Loads the approver (pEmpleado), the requester taken from the
                                // record, and a supervisor whose source depends on the kind.
                                WELVAVEX.Planillas.TEmpleado loEmpleado = new Planillas.TEmpleado(_Transaccion.Conexion);
                                WELVAVEX.Planillas.TEmpleado loEmpleadoSolicita = new Planillas.TEmpleado(_Transaccion.Conexion);
                                WELVAVEX.Planillas.TEmpleado loEmpleadoJefe = new Planillas.TEmpleado(_Transaccion.Conexion);

                                loEmpleado.ConsultaEmpleado("", pEmpresa, pEmpleado);
                                loEmpleadoSolicita.ConsultaEmpleado("", pEmpresa, loCatalogo.cols.Empleado);
                                // For "AGJ" the supervisor is the requester's ReportarA employee;
                                // for every other kind it is the approver's ReportarA employee.
                                if (lsValores[1] == "AGJ")
                                    loEmpleadoJefe.ConsultaEmpleado("", pEmpresa, loEmpleadoSolicita.cols.ReportarA);

                                else
                                    loEmpleadoJefe.ConsultaEmpleado("", pEmpresa, loEmpleado.cols.ReportarA);

                                // Only "AGE" entries can mail the requester directly. Every other
                                // kind mails the supervisor found above with the
                                // INFORMAR_SOLICITUD_JEFE_JEFE templates, choosing the AP variant
                                // when pEstado is "AP" and the RE variant otherwise.
                                if (lsValores[1] == "AGE")
                                {
                                    // If the approver has ApruebaAcciones, or the state is "RE",
                                    // the requester gets the approve template when pEstado is "AP"
                                    // and the rejection template for any other value. Otherwise
                                    // the approver's supervisor is mailed. For example, "AP" by an
                                    // approver without ApruebaAcciones sends
                                    // INFORMAR_SOLICITUD_JEFE_EMPLEADO_AP to that supervisor.
                                    if (loEmpleado.cols.ApruebaAcciones || pEstado == "RE")
                                    {
                                        // Lo manda a cola para el envío del correo
                                        loEmail.InsertColaCorreos(pEmpresa, Convert.ToInt64(lsValores[0]), loEmpleadoSolicita.cols.email, "",
                                        EnumCorreoEstructura.AUTOGESTION_APRUEBA_RECHA,
                                        pEstado == "AP" ? EnumCorreoEstructura.AUTOGESTION_APRUEBA : EnumCorreoEstructura.AUTOGESTION_RECHAZO,
                                        EnumTipoCola.ACCION_AUTOGESTION, ""
                                        );
                                    }
                                    else
                                    {
                                        // Lo manda a cola para el envío del correo
                                        loEmail.InsertColaCorreos(pEmpresa, Convert.ToInt64(lsValores[0]), loEmpleadoJefe.cols.email, "",
                                        EnumCorreoEstructura.INFORMAR_SOLICITUD_JEFE_EMPLEADO,
                                        pEstado == "AP" ? EnumCorreoEstructura.INFORMAR_SOLICITUD_JEFE_EMPLEADO_AP : EnumCorreoEstructura.INFORMAR_SOLICITUD_JEFE_EMPLEADO_RE,
                                        EnumTipoCola.ACCION_AUTOGESTION, ""
                                        );
                                    }
                                }
                                else
                                {
                                    // Lo manda a cola para el envío del correo
                                    loEmail.InsertColaCorreos(pEmpresa, Convert.ToInt64(lsValores[0]), loEmpleadoJefe.cols.email, "",
                                    EnumCorreoEstructura.INFORMAR_SOLICITUD_JEFE_JEFE,
                                    pEstado == "AP" ? EnumCorreoEstructura.INFORMAR_SOLICITUD_JEFE_JEFE_AP : EnumCorreoEstructura.INFORMAR_SOLICITUD_JEFE_JEFE_RE,
                                    EnumTipoCola.ACCION_AUTOGESTION, ""
                                    );
                                }

                            }
                            else
                            {
                                // An approval failure appends MsgError plus a comma, and the loop
                                // moves on to the next entry.
                                lsMensaje += loCatalogo.MsgError + ",";
                            }
                        }
                        else
                        {
                            lsMensaje += "El registro " + lsValor + " no se encuentra pendiente, ";
                        }

                    }
                    else
                    {
                        // A lookup failure assigns instead of appending, dropping the messages
                        // from earlier entries.
                        lsMensaje = "El registro " + lsValor + " " + loCatalogo.MsgError;
                    }
                }
            }
            else
            {
                lsMensaje = "Conexión inválida";
            }
            _Transaccion.Conexion.Close();
            return lsMensaje;
        }

        /// <summary>
        /// Aprueba la solicitud
        /// </summary>
        /// <param name="pGestion_id">Id ingresado</param>
        /// <param name="pEmpresa">Empresa</param>
        /// <param name="pEmpleado">Empleado</param>
        /// <param name="pComentario">Comentario</param>
        /// <param name="pEstado">Estado</param>
        /// <param name="pNombreUsuario">Nombre del Usuario</param>
        public string Autogestion_AprobarYEnviarCorreo(Int64 pGestion_id, int pEmpresa, int pEmpleado, string pComentario, String pEstado, string pNombreUsuario)
        {
            String psMensaje = "";
            string psEstado = "AP";
            // Works on _Transaccion.Conexion without calling ValidarConexion or closing it, so the
            // caller controls the connection's state before and after.
            WELVAVEX.Planillas.TAutogestion loCatalogo = new Planillas.TAutogestion(_Transaccion.Conexion);
            WELVAVEX.Planillas.TAutogestionJefe loAutogestionJefe = new Planillas.TAutogestionJefe(_Transaccion.Conexion);

            WELVAVEX.ControlBussness.TSeguridad loLogin = new WELVAVEX.ControlBussness.TSeguridad();

            // pGestion_id is narrowed to int for ListKey and ListAprobaciones, and Convert.ToInt32
            // throws OverflowException for ids beyond the int range. Aprobar below receives the
            // full Int64.
            loCatalogo.ListKey(Convert.ToInt32(pGestion_id), "AGE");
            List<TRegAutogestionAprobaciones> lRegistros = new List<TRegAutogestionAprobaciones>();
            lRegistros = loCatalogo.ListAprobaciones(Convert.ToInt32(pGestion_id));

            TEmail loEmail = new TEmail();
            // No state check runs here: any record ListKey loads without error is passed to
            // Aprobar with the given pEstado.
            if (loCatalogo.MsgError == "")
            {
                if (loCatalogo.Aprobar(pGestion_id, pEmpresa, pEmpleado, pComentario, pEstado))
                {
                    WELVAVEX.Planillas.TEmpleado loEmpleado = new Planillas.TEmpleado(_Transaccion.Conexion);
                    WELVAVEX.Planillas.TEmpleado loEmpleadoSolicita = new Planillas.TEmpleado(_Transaccion.Conexion);
                    WELVAVEX.Planillas.TEmpleado loEmpleadoJefe = new Planillas.TEmpleado(_Transaccion.Conexion);


                    // After a successful approval, loads the approver, the requester from the
                    // record, and the approver's ReportarA employee.
                    loEmpleado.ConsultaEmpleado("", pEmpresa, pEmpleado);
                    loEmpleadoSolicita.ConsultaEmpleado("", pEmpresa, loCatalogo.cols.Empleado);
                    loEmpleadoJefe.ConsultaEmpleado("", pEmpresa, loEmpleado.cols.ReportarA);

                }
                else
                {
                    psMensaje += loCatalogo.MsgError + ",";
                }
            }
            else
            {
                psMensaje = "El registro " + pGestion_id.ToString() + " " + loCatalogo.MsgError;
            }
            // Empty text on success. Otherwise it returns the Aprobar error with a trailing comma,
            // or the lookup error prefixed by "El registro" and the id.
            return psMensaje;
        }
    }
}

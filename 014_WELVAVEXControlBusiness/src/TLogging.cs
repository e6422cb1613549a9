/*
 * Writes activity records to a service log table through TBitacoraServicio on the inherited
 * connection, stamping each with the machine name, the current time, an error flag and a service
 * name.
 */
using System;
using System.Diagnostics;
using WELVAVEX.Generales;

namespace WELVAVEX.ControlBusiness
{
    public class TLogging : TControlBusiness
    {
        public TLogging()
            : base(GalvoVel.LDGenerales, GalvoVel.LDSeguridad)
        {

        }

        /// <summary>
        /// Saves pMsj with EsError true only for EventLogEntryType.Error. The service name is
        /// servicio when given, otherwise the NombreLog app setting, otherwise a fixed default.
        /// Exceptions inside the try, including a failed Guardar, are swallowed, so a logging
        /// failure does not reach the caller.
        /// </summary>
        public void Escribir(string pMsj, EventLogEntryType ptipo = EventLogEntryType.Information, string servicio = "")
        {
            var EsError = false;
            if (ptipo == EventLogEntryType.Error) { EsError = true; }
            var Bitacora = new TBitacoraServicio(_Transaccion.Conexion);
            try
            {
                string nombre = string.IsNullOrEmpty(servicio)
                    ? (System.Configuration.ConfigurationManager.AppSettings["NombreLog"] ?? "LDFAS_SERVICIO_PROCESOS")
                    : servicio;
                var evtLog = nombre;
                var strServerName = System.Environment.MachineName;

                Bitacora.cols.Equipo = strServerName;
                Bitacora.cols.Actividad = pMsj;
                Bitacora.cols.EsError = EsError;
                Bitacora.cols.FechaHora = DateTime.Now;
                Bitacora.cols.Servicio = evtLog;

                Bitacora.Guardar();
            }
            catch (Exception) { }
        }

        /// <summary>
        /// Builds the same record as Escribir, but saves it only when crearBitacora is true. An
        /// exception from Guardar is caught here and not rethrown.
        /// </summary>
        public void Notificar(string pMsj, EventLogEntryType ptipo = EventLogEntryType.Information, bool crearBitacora = false, bool notificarCorreo = false, string Asunto = "", string Mensaje = "", bool notificarExterno = false, string servicio = "")
        {
            bool EsError = false;

            if (ptipo == EventLogEntryType.Error)
            {
                EsError = true;
            }

            var Bitacora = new TBitacoraServicio(_Transaccion.Conexion);
            string nombre = string.IsNullOrEmpty(servicio)
                   ? (System.Configuration.ConfigurationManager.AppSettings["NombreLog"] ?? "LDFAS_SERVICIO_PROCESOS")
                   : servicio;
            var evtLog = nombre;
            var strServerName = System.Environment.MachineName;

            Bitacora.cols.Equipo = strServerName;
            Bitacora.cols.Actividad = pMsj;
            Bitacora.cols.EsError = EsError;
            Bitacora.cols.FechaHora = DateTime.Now;
            Bitacora.cols.Servicio = evtLog;

            try
            {
                if (crearBitacora)
                {
                    Bitacora.Guardar();
                }
            }
            catch (Exception ex)
            {
                Bitacora.cols.Equipo = strServerName;
                Bitacora.cols.Actividad = "Error al escribir en la Bitacora : " + ex.Message;
                Bitacora.cols.EsError = true;
                Bitacora.cols.FechaHora = DateTime.Now;
                Bitacora.cols.Servicio = "ServicioProceso";
            }
        }
    }
}

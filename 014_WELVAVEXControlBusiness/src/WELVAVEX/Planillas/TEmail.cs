/*
 * Sends payroll mail either at once or through the PL_ColaCorreos queue. Direct sends and queue
 * processing both end in Enviar, which loads the general parameters on each call and builds an
 * HTML message through WELVAVEX.Comunicacion.TEmail. Queued rows store only template numbers, and
 * ProcesarColaCorreos turns them into text through Estructura at send time. It then deletes a row
 * on success or records the attempt on failure. Each public method opens its own transaction and
 * closes its connection before returning, and MensajeError is the state the steps pass between
 * them.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Reflection;
using WELVAVEX.AccesoTablas;
using WELVAVEX.Mensajes;
using Welvavex.Parametros;

namespace WELVAVEX.Planillas
{
    /// <summary>
    /// The payroll's mail: a message (Subject, Cuerpo, Remitente) sent at once, or a queued one
    /// (PL_ColaCorreos) whose subject and body are the templates PL_CorreoEstructura holds under
    /// the numbers of EnumCorreoEstructura. Sending hands on to the program's mail class
    /// (WELVAVEX.Comunicacion.TEmail) with the server of the general parameters. A failure leaves
    /// the reason in MensajeError.
    /// </summary>
    public class TEmail
    {
        public string Subject { get; set; }
        public string Cuerpo { get; set; }
        /// <summary>
        /// When non-empty, Remitente replaces the parameters' mail account as sender for every send
        /// of this instance, queued ones included.
        /// </summary>
        public string Remitente { get; set; }
        public string Destino { get; set; }
        public string MensajeError { get; set; }

        public TEmail()
        {
            Subject = "";
            Cuerpo = "";
            Remitente = "";
            Destino = "";
            MensajeError = "";
        }

        /// <summary>
        /// Sends this message to pDestino. Without Remitente it goes out from the parameters'
        /// mail account. pEmpresa is the company the message is about.
        /// </summary>
        public bool Send(int pEmpresa, string pDestino)
        {
            // Each call opens a fresh transaction; pEmpresa is not used in the send.
            TTransaction vTransaccion = new TTransaction(GalvoVel.Generales.ToString());
            try
            {
                // Direct sends carry no copy address, so only pDestino is addressed.
                return Enviar(vTransaccion, pDestino, "", Subject, Cuerpo);
            }
            finally
            {
                // The connection is closed in finally, whatever Enviar returns.
                vTransaccion.Conexion.Close();
            }
        }

        /// <summary>
        /// Sends each message of the list to its Destino; the answer holds each one with its
        /// MensajeError (empty when it went out).
        /// </summary>
        public List<TEmail> SendLista(int pEmpresa, List<TEmail> pListaEmails)
        {
            List<TEmail> vRespuestas = new List<TEmail>();
            foreach (TEmail vEmail in pListaEmails)
            {
                // The return value is ignored; callers read each item's success from its own
                // MensajeError, which Enviar clears on success.
                vEmail.Send(pEmpresa, vEmail.Destino);
                // The answer holds the same instances as pListaEmails, in the same order, not
                // copies.
                vRespuestas.Add(vEmail);
            }
            return vRespuestas;
        }

        /// <summary>
        /// Queues a message about the datum pIdDato (e.g. a self-service request) for
        /// ProcesarColaCorreos.
        /// </summary>
        public bool InsertColaCorreos(int pEmpresa, long pIdDato, string pCorreoDestinatario, string pCorreoCopia, EnumCorreoEstructura pSubject, EnumCorreoEstructura pBody, EnumTipoCola pTipoCola, string pNombreArchivo)
        {
            TTransaction vTransaccion = new TTransaction(GalvoVel.Generales.ToString());
            try
            {
                // Subject and body are stored as template numbers, not text; their wording is
                // looked up only when the queue is processed.
                TRegColaCorreo vCola = new TRegColaCorreo(pEmpresa, pIdDato, pCorreoDestinatario, pCorreoCopia, pSubject, pBody, pNombreArchivo);
                vCola.Cola_Tipo = pTipoCola.ToString();

                TInsert vInsert = new TInsert(vTransaccion.Conexion);
                vInsert.Table = "PL_ColaCorreos";
                vInsert.Into("Empresa", new TValue(vCola.Empresa));
                vInsert.Into("Id", new TValue(vCola.Id_Dato));
                vInsert.Into("Correo_Destinatario", new TValue(vCola.Correo_Destinatario));
                vInsert.Into("Correo_Copia", new TValue(vCola.Correo_Copia));
                vInsert.Into("Correo_Subject", new TValue(vCola.Correo_Subject));
                vInsert.Into("Correo_Body", new TValue(vCola.Correo_Body));
                // A new row starts with no error, zero attempts and the current time.
                vInsert.Into("Cola_MSG_Error", new TValue(""));
                vInsert.Into("Cola_Intento", new TValue(0));
                vInsert.Into("Cola_Fecha", new TValue(DateTime.Now));
                vInsert.Into("Cola_Tipo", new TValue(vCola.Cola_Tipo));
                // A null file name is stored as empty text.
                vInsert.Into("Cola_NombreArchivo", new TValue(vCola.Cola_NombreArchivo ?? ""));
                // On failure the insert's error is logged and also left in MensajeError; nothing
                // is queued.
                if (!vInsert.Execute())
                {
                    Metodos.Save_Msg(this, vInsert.MSG_Error, MethodBase.GetCurrentMethod().Name);
                    MensajeError = vInsert.MSG_Error;
                    return false;
                }
                return true;
            }
            catch (Exception Ex)
            {
                Metodos.Save_Msg(this, Ex.Message, MethodBase.GetCurrentMethod().Name);
                MensajeError = Ex.Message;
                return false;
            }
            finally
            {
                vTransaccion.Conexion.Close();
            }
        }

        /// <summary>
        /// Sends up to pCantidadSimultanea queued messages, oldest first. A sent message leaves
        /// the queue; a failed one stays with its attempt count and error. Returns how many went
        /// out; 0 with MensajeError set when none could be sent.
        /// </summary>
        public int ProcesarColaCorreos(int pCantidadSimultanea)
        {
            TTransaction vTransaccion = new TTransaction(GalvoVel.Generales.ToString());
            int vEnviados = 0;
            try
            {
                TQuery vQuery = new TQuery(vTransaccion.Conexion);
                vQuery.Selected(new TField("A", "Consecutivo"));
                vQuery.Selected(new TField("A", "Empresa"));
                vQuery.Selected(new TField("A", "Id"));
                vQuery.Selected(new TField("A", "Correo_Destinatario"));
                vQuery.Selected(new TField("A", "Correo_Copia"));
                vQuery.Selected(new TField("A", "Correo_Subject"));
                vQuery.Selected(new TField("A", "Correo_Body"));
                vQuery.Selected(new TField("A", "Cola_MSG_Error"));
                vQuery.Selected(new TField("A", "Cola_Intento"));
                vQuery.Selected(new TField("A", "Cola_Tipo"));
                vQuery.Selected(new TField("A", "Cola_NombreArchivo"));
                vQuery.From(new TFrom("PL_ColaCorreos", "A", true));
                // Ordering by Consecutivo sends the oldest queued row first.
                vQuery.OrdenBy(new TField("A", "Consecutivo"));
                if (!vQuery.Open())
                {
                    Metodos.Save_Msg(this, vQuery.MSG_Error, MethodBase.GetCurrentMethod().Name);
                    MensajeError = vQuery.MSG_Error;
                    return 0;
                }

                foreach (DataRow vFila in vQuery.Data.Rows)
                {
                    // Only successful sends count toward the limit, so failed rows do not use it
                    // up. With a limit of 2, where A fails and B and C send, B and C go out and
                    // the loop stops at D. A limit of 0 or less sends nothing. Rows are retried
                    // whatever their Cola_Intento.
                    if (vEnviados + 1 > pCantidadSimultanea)
                        break;
                    TRegColaCorreo vCola = new TRegColaCorreo(vFila);
                    // The body is looked up only when the subject exists; a missing template
                    // leaves the reason in MensajeError and sends nothing.
                    string vAsunto = Estructura(vTransaccion, vCola.Correo_Subject);
                    string vCuerpo = vAsunto == null ? null : Estructura(vTransaccion, vCola.Correo_Body);
                    // Enviar joins Correo_Copia to the destination with a semicolon.
                    if (vAsunto != null && vCuerpo != null && Enviar(vTransaccion, vCola.Correo_Destinatario, vCola.Correo_Copia, vAsunto, vCuerpo))
                    {
                        TDelete vDelete = new TDelete(vTransaccion.Conexion);
                        vDelete.Table = "PL_ColaCorreos";
                        vDelete.Where(new TField("Consecutivo"), OperadoresFiltros.Igual, new TValue(vCola.Consecutivo));
                        // The delete's outcome is not checked; the message counts as sent either
                        // way.
                        vDelete.Execute();
                        vEnviados++;
                    }
                    else
                    {
                        TUpdate vUpdate = new TUpdate(vTransaccion.Conexion);
                        vUpdate.Table = "PL_ColaCorreos";
                        // MensajeError here holds this row's reason from Estructura or Enviar, so
                        // each row keeps its own latest error.
                        vUpdate.SetValue("Cola_Intento", new TValue(vCola.Cola_Intento + 1));
                        vUpdate.SetValue("Cola_MSG_Error", new TValue(MensajeError));
                        vUpdate.SetValue("Cola_Ultimo_Envio", new TValue(DateTime.Now));
                        vUpdate.Where(new TField("Consecutivo"), OperadoresFiltros.Igual, new TValue(vCola.Consecutivo));
                        vUpdate.Execute();
                    }
                }
                return vEnviados;
            }
            catch (Exception Ex)
            {
                Metodos.Save_Msg(this, Ex.Message, MethodBase.GetCurrentMethod().Name);
                MensajeError = Ex.Message;
                // An exception in mid-loop still returns the count sent so far, with the exception
                // message in MensajeError.
                return vEnviados;
            }
            finally
            {
                vTransaccion.Conexion.Close();
            }
        }

        /// <summary>
        /// The template text kept under pEstructura (an EnumCorreoEstructura value); null with
        /// MensajeError set when there is none.
        /// </summary>
        private string Estructura(TTransaction pTransaccion, int pEstructura)
        {
            TQuery vQuery = new TQuery(pTransaccion.Conexion);
            vQuery.Selected(new TField("A", "Texto"));
            vQuery.From(new TFrom("PL_CorreoEstructura", "A", true));
            // pEstructura holds the queued row's Correo_Subject or Correo_Body number.
            vQuery.Where(new TField("A", "Estructura"), OperadoresFiltros.Igual, new TValue(pEstructura));
            if (!vQuery.Open())
            {
                MensajeError = vQuery.MSG_Error;
                return null;
            }
            if (vQuery.Data.Rows.Count == 0)
            {
                // The enum cast names the template in the message; a number with no enum name
                // prints as the number.
                MensajeError = "No existe la estructura de correo " + ((EnumCorreoEstructura)pEstructura).ToString();
                return null;
            }
            // A NULL Texto converts to an empty string, not null, so the message is still sent
            // with empty text.
            return Convert.ToString(vQuery.Data.Rows[0]["Texto"]);
        }

        private bool Enviar(TTransaction pTransaccion, string pDestino, string pCopia, string pAsunto, string pCuerpo)
        {
            try
            {
                TParametrosGeneral vParametros = new TParametrosGeneral(pTransaccion.Conexion);
                // Parameters are read on every call, so each queued message in a batch reloads
                // them.
                vParametros.Load();

                WELVAVEX.Comunicacion.TEmail vEmail = new WELVAVEX.Comunicacion.TEmail(vParametros.Param);
                vEmail.Col.From = (Remitente ?? "") != "" ? Remitente : vParametros.Param.MailUsername;
                // Destination and copy go in one semicolon-separated To list; the copy is not put
                // in a separate copy field.
                vEmail.Col._To = string.IsNullOrEmpty(pCopia) ? pDestino : pDestino + ";" + pCopia;
                vEmail.Col.Format = EmailFormat.Html;
                vEmail.Col.Subject = pAsunto;
                vEmail.Col.Body = pCuerpo;
                if (!vEmail.Send())
                {
                    // A refused send is not logged through Save_Msg; only the reason is kept in
                    // MensajeError.
                    MensajeError = vEmail.MsgError;
                    return false;
                }
                // MensajeError is cleared on success, so SendLista callers and the queue update
                // see no stale error.
                MensajeError = "";
                return true;
            }
            catch (Exception Ex)
            {
                Metodos.Save_Msg(this, Ex.Message, MethodBase.GetCurrentMethod().Name);
                MensajeError = Ex.Message;
                return false;
            }
        }
    }
}

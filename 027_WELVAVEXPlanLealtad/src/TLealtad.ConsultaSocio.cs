/*
 * Looks up a loyalty member by POSTing a JSON request to a caller-supplied URL, then maps the
 * reply into a SocioDetalleModel with its list of cards. Only the card number is encrypted, with
 * EncriptarAES and Valor_Llave_AES, before it is sent. Exceptions raised while building, sending
 * or mapping are caught, and their text is placed in Msg_Error of the returned object, so callers
 * read that field rather than catching exceptions.
 */
using System;
using System.Collections.Generic;
using System.Net;
using System.Windows.Forms;
using WELVAVEX.PlanLealtad;
using System.IO;
using System.IO.Compression;
using System.Security.Cryptography;
using Newtonsoft.Json;
namespace WELVAVEX.PlanLealtad
{
    public partial class TLealtad
    {
        /// <summary>
        /// An empty Msg_Error means success. Any other value is an error text, and the member
        /// fields are not filled from the reply in that case. Every lookup field is always sent,
        /// and any that are omitted default to an empty string or 0.
        /// </summary>
        public SocioDetalleModel Consulta_Socio(string pUrl_Lealtad, string pToken, Int32 pEmp_Id, long pSocio_Id, Int32 pSocio_Tipo_Tarjeta = 0, String pSocio_Tarjeta = "", String pSocio_Correo = "", String pSocio_Identificacion = "", String pSocio_Telefono = "")
        {
            SocioDetalleModel wObjRetorno = new SocioDetalleModel();
            string result = "";

            try
            {
                    string wTarjetaCifrada = EncriptarAES(pSocio_Tarjeta, Valor_Llave_AES);
                    // The body is built by hand. String values go through JsonConvert.ToString,
                    // which quotes and escapes them, and nulls become empty strings. Numbers are
                    // written as quoted strings, so pEmp_Id 5 becomes "pEmp_Id":"5". The token
                    // travels under the key pConexion.
                    string wDatosBody = "{" +
                                              "\"pConexion\":" + JsonConvert.ToString(pToken ?? "") +
                                             ",\"pEmp_Id\":\"" + pEmp_Id + "\"" +
                                             ",\"pSocio_Id\":\"" + pSocio_Id + "\"" +
                                             ",\"pSocio_Tipo_Tarjeta\":\"" + pSocio_Tipo_Tarjeta + "\"" +
                                             ",\"pSocio_Tarjeta\":" + JsonConvert.ToString(wTarjetaCifrada ?? "") +
                                             ",\"pSocio_Correo\":" + JsonConvert.ToString(pSocio_Correo ?? "") +
                                             ",\"pSocio_Identificacion\":" + JsonConvert.ToString(pSocio_Identificacion ?? "") +
                                             ",\"pSocio_Telefono\":" + JsonConvert.ToString(pSocio_Telefono ?? "") +
                                            "}";

                    WebRequest request = WebRequest.Create(pUrl_Lealtad);
                    request.Method = "POST";
                    request.ContentType = "application/json";
                    // The writer is flushed and closed before GetResponse, so the whole body is in
                    // the request stream when the request is sent.
                    using (var streamWriter = new StreamWriter(request.GetRequestStream()))
                    {
                        streamWriter.Write(wDatosBody);
                        streamWriter.Flush();
                        streamWriter.Close();
                    }

                    using (var httpResponse = (HttpWebResponse)request.GetResponse())
                    using (Stream stream = httpResponse.GetResponseStream())
                    {
                        // A null response stream is reported as a not-found error with the ERR:
                        // prefix instead of being read.
                        if (stream != null)
                        {
                            using (StreamReader sr = new System.IO.StreamReader(stream))
                            {
                                result = sr.ReadToEnd();
                                // The reply is parsed dynamically. A missing member or a value
                                // that cannot be cast throws during mapping and ends up in the
                                // catch below.
                                dynamic consulta = JsonConvert.DeserializeObject(result);

                                // Exitoso alone decides the outcome. On false, the reply's
                                // lowercase mensaje member becomes the error text.
                                if ((bool)consulta.Exitoso)
                                {
                                    wObjRetorno.Socio_Id = (long)consulta.Datos.Socio_Id;
                                    wObjRetorno.Socio_Nombre = consulta.Datos.Socio_Nombre;
                                    wObjRetorno.Tipo_Identificacion = (int)consulta.Datos.Tipo_Identificacion;
                                    wObjRetorno.Identificacion_Id = consulta.Datos.Identificacion_Id;
                                    wObjRetorno.Socio_Correo = consulta.Datos.Socio_Correo;
                                    wObjRetorno.Socio_Telefono = consulta.Datos.Socio_Telefono;
                                    wObjRetorno.Socio_Telefono_Fijo = consulta.Datos.Socio_Telefono_Fijo;
                                    // Each explicit cast converts the JSON token to the model's
                                    // property type.
                                    wObjRetorno.Socio_Fecha_Nacimiento = (DateTime)consulta.Datos.Socio_Fecha_Nacimiento;
                                    wObjRetorno.Socio_Filtro1 = (int)consulta.Datos.Socio_Filtro1;
                                    wObjRetorno.Socio_Filtro2 = (int)consulta.Datos.Socio_Filtro2;
                                    wObjRetorno.Socio_Filtro3 = (int)consulta.Datos.Socio_Filtro3;
                                    wObjRetorno.Socio_Filtro4 = (int)consulta.Datos.Socio_Filtro4;
                                    wObjRetorno.Socio_Filtro5 = (int)consulta.Datos.Socio_Filtro5;
                                    wObjRetorno.Socio_Estado = consulta.Datos.Socio_Estado;

                                    // A new list is created for each call. It gets one
                                    // TarjetaSocioModel per element of Datos.Tarjetas, in reply
                                    // order, so an empty array gives an empty list.
                                    wObjRetorno.Tarjetas = new List<TarjetaSocioModel>();
                                    for (int i = 0; i < (int)consulta.Datos.Tarjetas.Count; i++)
                                    {
                                        TarjetaSocioModel wTarjeta = new TarjetaSocioModel();
                                        wTarjeta.Tarjeta_Tipo = (int)consulta.Datos.Tarjetas[i].Tarjeta_Tipo;
                                        wTarjeta.Tarjeta_Id = consulta.Datos.Tarjetas[i].Tarjeta_Id;
                                        wTarjeta.Tarjeta_Principal = (bool)consulta.Datos.Tarjetas[i].Tarjeta_Principal;
                                        wTarjeta.Tarjeta_Activa = (bool)consulta.Datos.Tarjetas[i].Tarjeta_Activa;
                                        wTarjeta.Tarjeta_Disponible = (double)consulta.Datos.Tarjetas[i].Tarjeta_Disponible;
                                        wTarjeta.Tarjeta_Aplica_Validacion_Edad = (bool)consulta.Datos.Tarjetas[i].Tarjeta_Aplica_Validacion_Edad;
                                        wTarjeta.Tarjeta_Edad_Minima_Permitida = (short)consulta.Datos.Tarjetas[i].Tarjeta_Edad_Minima_Permitida;
                                        wTarjeta.Plan_Id = (int)consulta.Datos.Tarjetas[i].Plan_Id;
                                        wTarjeta.Plan_Nombre = consulta.Datos.Tarjetas[i].Plan_Nombre;
                                        wObjRetorno.Tarjetas.Add(wTarjeta);
                                    }
                                    // Clearing Msg_Error is what marks the lookup as successful
                                    // for the caller.
                                    wObjRetorno.Msg_Error = "";
                                }
                                else
                                {
                                    wObjRetorno.Msg_Error = consulta.mensaje;
                                }
                            }
                        }
                        else
                            wObjRetorno.Msg_Error = "ERR:El socio no fue encontrado";
                    }
                
            }
            catch (Exception ex)
            {
                // Only the exception message is kept. Fields already assigned before the failure
                // stay in the returned object, so it may be partly filled.
                wObjRetorno.Msg_Error = ex.Message;
            }

            // The same object is returned on every path, so the caller never receives null from
            // this method.
            return wObjRetorno;
        }
    }
}

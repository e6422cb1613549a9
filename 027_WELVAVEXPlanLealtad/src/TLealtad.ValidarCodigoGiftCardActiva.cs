/*
 * Sends a two-factor code for an active gift card to a loyalty web service and maps the JSON reply
 * into a CodigoDobleFactorGiftCardModel. The code is encrypted with EncriptarAES and
 * Valor_Llave_AES, then posted as JSON together with the token and company id. The reply is read
 * dynamically: when "Exitoso" is true the model is filled from "Datos", otherwise the service's
 * error code and message are copied. Exceptions never reach the caller; their text lands in
 * Mensaje_Error, so callers must check that field.
 */
using System;
using System.Net;
using System.Security.Cryptography;
using System.Windows.Forms;
using Newtonsoft.Json;
using System.IO;

namespace WELVAVEX.PlanLealtad
{
    public partial class TLealtad
    {
        public CodigoDobleFactorGiftCardModel Validar_Codigo_DF_GiftCard_Activa(string pUrl_Lealtad, string pToken, int pEmp_Id, string pCodigo_DF)
        {
            // This model is returned unchanged when the code is empty, so an empty code yields a
            // model with no fields set and no request is sent.
            CodigoDobleFactorGiftCardModel Res = new CodigoDobleFactorGiftCardModel();
            try
            {
                if (pCodigo_DF != "")
                {
                    string Res_del_WS_JSON = "";
                    // Encryption runs outside the inner try, so a failure here is caught by the
                    // outer handler rather than the request handler.
                    string PCodigo_DF_encriptado = EncriptarAES(pCodigo_DF, Valor_Llave_AES);

                    try
                    {
                        string par_servicio = "";
                        // The body is built by concatenation, and pEmp_Id is sent as a quoted
                        // string, for example 5 becomes "5".
                        par_servicio = "{\"pConexion\":\"" + pToken + "\",\"pEmp_Id\":\"" + pEmp_Id + "\",\"pCodigo_DF\":\"" + PCodigo_DF_encriptado + "\"}";

                        var httpWebRequest = WebRequest.Create(pUrl_Lealtad);
                        httpWebRequest.Method = "POST";
                        httpWebRequest.ContentType = "application/json";

                        using (var streamWriter = new StreamWriter(httpWebRequest.GetRequestStream()))
                        {
                            streamWriter.Write(par_servicio);
                            streamWriter.Flush();
                            streamWriter.Close();
                        }

                        // GetResponse throws a WebException for non-success HTTP status codes,
                        // which the catch below turns into Mensaje_Error.
                        using (var httpResponse = (HttpWebResponse)httpWebRequest.GetResponse())
                        {
                            using (var streamReader = httpResponse.GetResponseStream())
                            {
                                if (streamReader != null)
                                {
                                    using (var sr = new StreamReader(streamReader))
                                    {
                                        Res_del_WS_JSON = sr.ReadToEnd();

                                        dynamic Res_DF_JSON = JsonConvert.DeserializeObject(Res_del_WS_JSON);
                                        // Each Datos field is cast explicitly, so a missing or
                                        // mistyped field throws and is reported through
                                        // Mensaje_Error instead of leaving a partly filled model.
                                        if ((bool)Res_DF_JSON["Exitoso"])
                                        {
                                            Res = new CodigoDobleFactorGiftCardModel();
                                            Res.DF_Id = (string)Res_DF_JSON["Datos"].DF_Id;
                                            Res.Respuesta_Id = (short)Res_DF_JSON["Datos"].Respuesta_Id;
                                            Res.Respuesta_Descripcion = (string)Res_DF_JSON["Datos"].Respuesta_Descripcion;
                                            Res.Destinatario = (string)Res_DF_JSON["Datos"].Destinatario;
                                            Res.Remitente = (string)Res_DF_JSON["Datos"].Remitente;
                                            Res.Saldo = (double)Res_DF_JSON["Datos"].Saldo;
                                            Res.Plan_Id = (short)Res_DF_JSON["Datos"].Plan_Id;
                                            Res.Plan_Nombre = (string)Res_DF_JSON["Datos"].Plan_Nombre;
                                            Res.Mensaje_Error = (string)Res_DF_JSON["Datos"].Mensaje_Error;
                                        }
                                        else
                                        {
                                            // The dynamic assignment converts CodigoError to the
                                            // type of Respuesta_Id at runtime, and Mensaje fills
                                            // both the description and the error text.
                                            Res.Respuesta_Id = Res_DF_JSON.CodigoError;
                                            Res.Respuesta_Descripcion = Res_DF_JSON.Mensaje;
                                            Res.Mensaje_Error = Res_DF_JSON.Mensaje;
                                        }
                                    }
                                }
                                else
                                {
                                    // This runs only when the response carries no stream at all.
                                    Res.Mensaje_Error = "ERR:La tarjeta no fue encontrada";
                                }
                            }
                        }
                    }
                    catch (Exception Exp)
                    {
                        // Only the exception message is kept, so the exception type and stack
                        // trace are not passed back to the caller.
                        Res.Mensaje_Error = Exp.Message;
                    }
                }
            }
            catch (Exception Exp)
            {
                Res.Mensaje_Error = Exp.Message;
            }

            return Res;
        }
    }
}

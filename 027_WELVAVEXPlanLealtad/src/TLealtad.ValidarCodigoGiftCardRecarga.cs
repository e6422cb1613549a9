/*
 * Checks a gift card recharge two-factor code against the loyalty platform and returns what the
 * platform reports about it. The code is AES-encrypted with Valor_Llave_AES and posted as JSON
 * together with the connection token and company id. When "Exitoso" is true, the fields under
 * "Datos" are copied onto the model. Otherwise the platform's "mensaje" is copied. Any exception
 * is caught, and its message is stored in Mensaje_Error.
 */
using Newtonsoft.Json;
using System;
using System.IO;
using System.Net;
using System.Security.Cryptography;
using System.Windows.Forms;

namespace WELVAVEX.PlanLealtad
{
    public partial class TLealtad
    {
        #region Credenciales Integracion con Plataforma Lealtad
        /// <summary>
        /// Callers read Mensaje_Error on the returned model to detect failure, because errors are
        /// reported there rather than thrown.
        /// </summary>
        public CodigoDobleFactorGiftCardRecargaModel Validar_Codigo_DF_GiftCard_Recarga(string pUrl_Lealtad, string pToken, int pEmp_Id, string pCodigo_DF)
        {
            CodigoDobleFactorGiftCardRecargaModel x = new CodigoDobleFactorGiftCardRecargaModel();
            try
            {
                // An empty code sends no request and returns a blank model with no error text. A
                // null code is not equal to "" and so goes on to encryption.
                if (pCodigo_DF != "")
                {
                    string json = "";
                    string pCodigo_DF_Encriptado = EncriptarAES(pCodigo_DF, Valor_Llave_AES);
                    try
                    {
                        var postData = "";
                        // The body is built by string concatenation, and the numeric company id is
                        // quoted as text; for example, pEmp_Id 5 becomes "pEmp_Id":"5".
                        postData = "{\"pConexion\":\"" + pToken + "\",\"pEmp_Id\":\"" + pEmp_Id + "\",\"pCodigo_DF\":\"" + pCodigo_DF_Encriptado + "\"}";
                        var request = WebRequest.Create(pUrl_Lealtad);
                        request.Method = "POST";
                        request.ContentType = "application/json";
                        // The body must be fully written before GetResponse is called; disposing
                        // the writer closes the request stream.
                        using (var streamWriter = new StreamWriter(request.GetRequestStream()))
                        {
                            streamWriter.Write(postData);
                            streamWriter.Flush();
                            streamWriter.Close();
                        }

                        // A non-success HTTP status makes GetResponse throw WebException, which
                        // the inner catch turns into Mensaje_Error.
                        using (var httpResponse = (HttpWebResponse)request.GetResponse())
                        {
                            using (var streamReader = httpResponse.GetResponseStream())
                            {
                                if (streamReader != null)
                                {
                                    using (var reader = new StreamReader(streamReader))
                                    {
                                        json = reader.ReadToEnd(); dynamic resultado_Json = JsonConvert.DeserializeObject(json);
                                        // If "Exitoso" is missing or not a boolean, the cast
                                        // throws and the message lands in Mensaje_Error.
                                        if ((bool)resultado_Json["Exitoso"])
                                        {
                                            x = new CodigoDobleFactorGiftCardRecargaModel();
                                            x.DF_Id = (string)resultado_Json["Datos"].DF_Id;
                                            // These explicit casts fail if a value is missing or
                                            // out of range for short, long or double; that
                                            // exception is caught the same way.
                                            x.Respuesta_Id = (short)resultado_Json["Datos"].Respuesta_Id;
                                            x.Respuesta_Descripcion = (string)resultado_Json["Datos"].Respuesta_Descripcion;
                                            x.Plan_Id = (short)resultado_Json["Datos"].Plan_Id;
                                            x.Plan_Nombre = (string)resultado_Json["Datos"].Plan_Nombre;
                                            x.Socio_Id = (long)resultado_Json["Datos"].Socio_Id;
                                            x.Socio_Nombre = (string)resultado_Json["Datos"].Socio_Nombre;
                                            x.Tarjeta_Id = (string)resultado_Json["Datos"].Tarjeta_Id;
                                            x.Saldo = (double)resultado_Json["Datos"].Saldo;
                                            x.Monto = (double)resultado_Json["Datos"].Monto;
                                            // The error text comes from "Datos", so it may be
                                            // filled even on success.
                                            x.Mensaje_Error = (string)resultado_Json["Datos"].Mensaje_Error;
                                        }
                                        else
                                        { x.Mensaje_Error = resultado_Json.mensaje; }
                                    }
                                }
                                else
                                { x.Mensaje_Error = "ERR:La tarjeta no fue encontrada"; }
                            }
                        }
                    }
                    catch (Exception ex)
                    { x.Mensaje_Error = ex.Message; }
                }
            }
            catch (Exception ex)
            { x.Mensaje_Error = ex.Message; }
            return x;
        }
        #endregion
    }
}

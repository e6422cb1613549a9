/*
 * Looks up one card or redemption code with the loyalty service and returns its plan, member,
 * balances, coupon and redemption amounts as a TarjetaModel. The value is encrypted with the
 * instance's AES key and placed in a JSON body built by concatenation, which is then posted. The
 * reply's Exitoso flag decides whether Datos is mapped or the service message is copied. No
 * exception leaves the method: every failure is reported in Msg_Error, which is set to empty only
 * on success.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;
using System.Drawing.Printing;
using System.IO;
using System.Net;
using System.Security.Cryptography;
using System.Windows.Forms;

namespace WELVAVEX.PlanLealtad
{
    public partial class TLealtad
    {
        public TarjetaModel Consulta_Tarjeta(string pUrl_Lealtad, string pToken, int pEmp_Id, int pTipo_Tarjeta, string pTarjeta, bool pEsCanje, int pUsuario_Id)
        {
            TarjetaModel resultado = new TarjetaModel();

            try
            {
                // An empty card skips both encryption and the request, so the model comes back as
                // constructed, with no field set here, Msg_Error included.
                if(pTarjeta != "")
                {
                    string respuesta = "";

                    // The value is encrypted before the mode is checked, so a failure in
                    // EncriptarAES is caught by the outer handler, not the inner one.
                    string tarjetaCifrada = EncriptarAES(pTarjeta, Valor_Llave_AES);

                    try
                    {
                        string request;

                        // In redemption mode the raw value travels in pCodigo_Canje and pTarjeta
                        // is sent empty. Otherwise the encrypted card goes in pTarjeta and
                        // pCodigo_Canje is empty. Both bodies ask for the 24-hour accrual and send
                        // an empty coupon and item list.
                        if (pEsCanje)
                            request = "{\"pConexion\":\"" + pToken + "\",\"pEmp_Id\":\"" + pEmp_Id + "\",\"pTipo_Tarjeta\":\"" + pTipo_Tarjeta + "\",\"pTarjeta\":\"" + "\"" + ",\"pCupon\":\"" + "\"" + ",\"pSolicita_Acumulado_24H\":\"true\",\"pArticulos\":\"" + "\"" + ",\"pCodigo_Canje\":\"" + pTarjeta + "\",\"pUsuario_Id\":\"" + pUsuario_Id + "\"}";
                        else
                            request = "{\"pConexion\":\"" + pToken + "\",\"pEmp_Id\":\"" + pEmp_Id + "\",\"pTipo_Tarjeta\":\"" + pTipo_Tarjeta + "\",\"pTarjeta\":\"" + tarjetaCifrada + "\"" + ",\"pCupon\":\"" + "\"" + ",\"pSolicita_Acumulado_24H\":\"true\",\"pArticulos\":\"" + "\"" + ",\"pCodigo_Canje\":\"" + "\"" + ",\"pUsuario_Id\":\"" + pUsuario_Id + "\"}";

                        WebRequest httpRequest = WebRequest.Create(pUrl_Lealtad);
                        httpRequest.Method = "POST";
                        httpRequest.ContentType = "application/json";

                        // Closing the writer completes the request body, so GetResponse must come
                        // after this block.
                        using (var streamWriter = new StreamWriter(httpRequest.GetRequestStream()))
                        {
                            streamWriter.Write(request);
                            streamWriter.Flush();
                            streamWriter.Close();
                        }

                        // A non-success HTTP status makes GetResponse throw, so that case reaches
                        // the inner catch rather than the card-not-found branch.
                        using (var httpResponse = (HttpWebResponse)httpRequest.GetResponse())
                        using (Stream stream = httpResponse.GetResponseStream())
                        {
                            if (stream != null)
                            {
                                using (StreamReader reader = new StreamReader(stream))
                                {
                                    respuesta = reader.ReadToEnd();

                                    dynamic JSonObject = JsonConvert.DeserializeObject(respuesta);

                                    // A missing Exitoso or Datos, or a null value under any cast
                                    // below, throws and leaves only the exception message in the
                                    // result.
                                    if ((bool)JSonObject["Exitoso"])
                                    {
                                        // A fresh model is created, so only values from this
                                        // response are present.
                                        resultado = new TarjetaModel();
                                        resultado.Tipo_Tarjeta = (int)JSonObject["Datos"]["Tipo_Tarjeta"];
                                        resultado.Plan_Id = (int)JSonObject["Datos"]["Plan_Id"];
                                        resultado.Plan_Nombre = (string)JSonObject["Datos"]["Plan_Nombre"];
                                        resultado.Tarjeta = (string)JSonObject["Datos"]["Tarjeta"];
                                        resultado.Socio_Id = (long)JSonObject["Datos"]["Socio_Id"];
                                        resultado.Socio_Nombre = (string)JSonObject["Datos"]["Socio_Nombre"];
                                        resultado.Tarjeta_Disponible = (double)JSonObject["Datos"]["Tarjeta_Disponible"];
                                        resultado.Tipo_Giftcard = (int)JSonObject["Datos"]["Tipo_Giftcard"];
                                        resultado.Acumulado_24H = (double)JSonObject["Datos"]["Acumulado_24H"];
                                        resultado.Cupon_Tipo = (int)JSonObject["Datos"]["Cupon_Tipo"];
                                        resultado.Cupon_Monto = (double)JSonObject["Datos"]["Cupon_Monto"];
                                        resultado.Canje_Monto = (double)JSonObject["Datos"]["Canje_Monto"];
                                        resultado.Tarjeta_Aplica_Validacion_Edad = (bool)JSonObject["Datos"]["Tarjeta_Aplica_Validacion_Edad"];
                                        // The minimum age is narrowed to short, so a value outside
                                        // that range throws instead of being stored.
                                        resultado.Tarjeta_Edad_Minima_Permitida = (short)JSonObject["Datos"]["Tarjeta_Edad_Minima_Permitida"];
                                        resultado.Acumula_FP_Monedero = (int)JSonObject["Datos"]["Acumula_FP_Monedero"];
                                        resultado.Monto_Minimo_Canje_FP_Monedero = (double)JSonObject["Datos"]["Monto_Minimo_Canje_FP_Monedero"];
                                        resultado.Puntos_Canjear = (double)JSonObject["Datos"]["Puntos_Canjear"];
                                        resultado.Puntos_Monto_Requerido_Canjear = (double)JSonObject["Datos"]["Puntos_Monto_Requerido_Canjear"];

                                        // An empty message is the success signal callers test for.
                                        resultado.Msg_Error = "";
                                    }
                                    else
                                        resultado.Msg_Error = (string)JSonObject["Mensaje"];
                                }
                            }
                            else
                            {
                                // This is reached only when the response has no body stream, and
                                // that case is reported as card not found.
                                resultado.Msg_Error = "ERR:La tarjeta no fue encontrada";
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        // Network, HTTP status and parsing errors end here with the raw exception
                        // text.
                        resultado.Msg_Error = ex.Message;
                    }
                }
            }
            catch (Exception ex)
            {
                resultado.Msg_Error = ex.Message;
            }

            // Callers must check Msg_Error before using any other field.
            return resultado;
        }

    }
}

/*
 * Activates a loyalty card by POSTing a JSON body to the given URL and mapping the JSON reply into
 * a TarjetaActivaModel. Before the body is built, the card number and DF_Id are encrypted with
 * EncriptarAES and Valor_Llave_AES. Failures during the request or while parsing the reply do not
 * propagate. They become text in Msg_Error, and an empty Msg_Error marks a successful activation
 * with the Datos fields filled.
 */
using System;
using System.IO;
using System.Net;
using System.Windows.Forms;
using Newtonsoft.Json;

namespace WELVAVEX.PlanLealtad {
    public partial class TLealtad
    {
        public TarjetaActivaModel Activar_Tarjeta(string pUrl_Lealtad, string pToken, int pEmp_Id, int pSuc_Id,
            int pCaja_Id, int pFactura, string pTerminal, string pUsuario, int pPlan_Id, int pTipo_Tarjeta,
            string pTarjeta, bool pEnviar_Correo, string pDF_Id, double pSaldo)
        {
            // The model is created before the request so it can be returned on every path,
            // carrying either the parsed data or the error text.
            var vTarjetaActiva_Model = new TarjetaActivaModel();
            var result = "";
            var vTarjeta = "";
            var vDF_Id = "";
            // An empty card or DF_Id is sent as an empty string and is not encrypted. These
            // encryption calls sit outside the try, so an error thrown by EncriptarAES reaches the
            // caller instead of Msg_Error.
            if (pTarjeta != "")
                vTarjeta = EncriptarAES(pTarjeta, Valor_Llave_AES);
            if (pDF_Id != "")
                vDF_Id = EncriptarAES(pDF_Id, Valor_Llave_AES);
            try {
                // The body is built by hand; every value, including numbers and the bool, is sent
                // as a JSON string, and the token, terminal and user are escaped as JSON strings.
                // pNombre is always sent empty.
                var vParametros = '{' + "\"pConexion\":" + JsonConvert.ToString(pToken ?? "") + ",\"pEmp_Id\":\"" + pEmp_Id +
                                  "\",\"pPlan_Id\":\"" + pPlan_Id + "\",\"pTipo_Tarjeta\":\"" + pTipo_Tarjeta +
                                  "\",\"pTarjeta\":\"" + vTarjeta + "\",\"pFactura\":\"" + pFactura +
                                  "\",\"pTerminal_Id\":" + JsonConvert.ToString(pTerminal ?? "") + ",\"pUsuario\":" + JsonConvert.ToString(pUsuario ?? "") +
                                  ",\"pNombre\":\"" + "\",\"pSaldo\":\"" + pSaldo + "\",\"pSuc_Id\":\"" + pSuc_Id +
                                  "\",\"pCaja_Id\":\"" + pCaja_Id + "\",\"pEnviar_Correo\":\"" + pEnviar_Correo +
                                  "\",\"pDF_Id\":\"" + vDF_Id + "\"}";
                var vWebRequest = WebRequest.Create(pUrl_Lealtad);
                vWebRequest.Method = "POST";
                vWebRequest.ContentType = "application/json";
                using (var vStreamWriter = new StreamWriter(vWebRequest.GetRequestStream())) {
                    vStreamWriter.Write(vParametros);
                    vStreamWriter.Flush();
                    vStreamWriter.Close();
                }
                // GetResponse throws a WebException for error HTTP statuses and network failures,
                // so those cases end in the catch below.
                using (var vHTTP = (HttpWebResponse)vWebRequest.GetResponse())
                using (var vStream = vHTTP.GetResponseStream()) {
                    // A null response stream yields a fixed generic error message.
                    if (vStream != null)
                        using (var vStreamReader = new StreamReader(vStream)) {
                            result = vStreamReader.ReadToEnd();
                            dynamic vDynamic = JsonConvert.DeserializeObject(result);
                            // Exitoso selects the branch. On success each field is read from the
                            // nested Datos object, and a missing or mistyped value throws and is
                            // caught below, possibly after earlier fields were already set.
                            if ((bool)vDynamic["Exitoso"]) {
                                vTarjetaActiva_Model.Auth_Code = (string)vDynamic["Datos"]["Auth_Code"];
                                vTarjetaActiva_Model.Plan_Id = (int)vDynamic["Datos"]["Plan_Id"];
                                vTarjetaActiva_Model.Tipo_Tarjeta = (int)vDynamic["Datos"]["Tipo_Tarjeta"];
                                vTarjetaActiva_Model.Tarjeta_Id = (string)vDynamic["Datos"]["Tarjeta_Id"];
                                vTarjetaActiva_Model.Nombre = (string)vDynamic["Datos"]["Nombre"];
                                vTarjetaActiva_Model.Saldo = (double)vDynamic["Datos"]["Saldo"];
                                //'Activar
                                vTarjetaActiva_Model.Msg_Error = "";
                            } else {
                                //'Error
                                vTarjetaActiva_Model.Msg_Error = vDynamic.mensaje;
                            }
                        }
                    else
                        vTarjetaActiva_Model.Msg_Error = "Se presento un error al intentar activar la tarjeta.";
                }
            } catch (Exception ex) {
                // The exception message becomes the error text returned to the caller.
                vTarjetaActiva_Model.Msg_Error = ex.Message;
            }
            return vTarjetaActiva_Model;
        }
    }
}

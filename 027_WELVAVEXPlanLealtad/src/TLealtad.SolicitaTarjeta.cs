/*
 * Wraps three loyalty-card lookups in methods that report failure through the returned model's
 * Msg_Error instead of throwing. Two of them pass the work to a dialog form's Ejecutar and return
 * its model. The third posts a JSON request to the loyalty service itself and maps the first entry
 * of the reply's Datos onto a TarjetaArticuloModel.
 */
namespace WELVAVEX.PlanLealtad
{
    using Newtonsoft.Json;
    using System;
    using System.IO;
    using System.Net;
    using System.Windows.Forms;

    public partial class TLealtad
    {
        public SocioDetalleModel Consulta_Socio_Solicita_Tarjeta(string pUrl_Lealtad, string pToken, int pEmp_Id, int pTipo_Tarjeta)
        {
            // Created before the try so that, if the form throws, a fresh model still carries the
            // exception message back to the caller.
            SocioDetalleModel model = new SocioDetalleModel();
            try
            {
                FrmSolicitaTarjetaSocio form = new FrmSolicitaTarjetaSocio();
                model = form.Ejecutar(pUrl_Lealtad, pToken, pEmp_Id, pTipo_Tarjeta);
            }
            catch (Exception exception)
            {
                model.Msg_Error = exception.Message;
            }
            return model;
        }

        public TarjetaArticuloModel Consulta_Tarjeta_Articulo_Especifico(string pUrl_Lealtad, string pToken, int pEmp_Id, int pTipo_Tarjeta = 0, string pTarjeta_Id = "", string pArticulo = "")
        {
            TarjetaArticuloModel model = new TarjetaArticuloModel();
            string str = "";
            try
            {
                // Every value, numeric ones included, is sent as a JSON string; with pEmp_Id 5 and
                // the defaults, the body reads
                // "pEmp_Id":"5","pTipo_Tarjeta":"0","pTarjeta":"","pArticulos":"".
                string s = "{\"pConexion\":\"" + pToken + "\",\"pEmp_Id\":\"" + pEmp_Id + "\",\"pTipo_Tarjeta\":\"" + pTipo_Tarjeta + "\",\"pTarjeta\":\"" + pTarjeta_Id + "\",\"pArticulos\":\"" + pArticulo + "\"}";
                WebRequest request = WebRequest.Create(pUrl_Lealtad);
                request.Method = "POST";
                request.ContentType = "application/json";
                // The request body has to be written and its stream closed before GetResponse is
                // called, since that call is what sends the request.
                using (StreamWriter writer = new StreamWriter(request.GetRequestStream()))
                {
                    writer.Write(s);
                    writer.Flush();
                    writer.Close();
                }
                // An error HTTP status makes GetResponse throw a WebException, so such replies end
                // in the catch below with that exception's message.
                using (HttpWebResponse response = (HttpWebResponse) request.GetResponse())
                {
                    using (Stream responseStream = response.GetResponseStream())
                    {
                        if (responseStream != null)
                        {
                            using (StreamReader reader = new StreamReader(responseStream))
                            {
                                str = reader.ReadToEnd();
                                dynamic json = JsonConvert.DeserializeObject(str);
                                // Datos is read only when Exitoso is true, and the values come
                                // from its first element alone.
                                if ((bool) json["Exitoso"])
                                {
                                    model.Articulo_Id = (string) json["Datos"][0]["Articulo_Id"];
                                    model.Tarjeta_Porcentaje = (double) json["Datos"][0]["Tarjeta_Porcentaje"];
                                    model.Tarjeta_Descuento = (double) json["Datos"][0]["Tarjeta_Descuento"];
                                    // An empty message is how the caller tells success from
                                    // failure.
                                    model.Msg_Error = "";
                                }
                                else
                                {
                                    model.Msg_Error = json["Mensaje"];
                                }
                            }
                        }
                        else
                        {
                            // A missing response stream is reported as a member not found, not as
                            // an exception.
                            model.Msg_Error = "ERR:El socio no fue encontrado";
                        }
                    }
                }
            }
            catch (Exception exception)
            {
                model.Msg_Error = exception.Message;
            }
            return model;
        }

        public TarjetaModel Consulta_Solicita_Tarjeta(string pUrl_Lealtad, string pToken, int pEmp_Id, int pSuc_Id, int pCaja_Id, string pTerminal_Id, int pTipo_Tarjeta, bool pEsCanje, bool pEsCupon, string pUsuario, string pArticulos, bool pEs_PV, bool pEs_FP)
        {
            TarjetaModel model = new TarjetaModel();
            try
            {
                // Same pattern as the member lookup: if the form throws, the caller gets an empty
                // model carrying the exception text in Msg_Error.
                FrmSolicitaTarjeta form = new FrmSolicitaTarjeta();
                model = form.Ejecutar(pUrl_Lealtad, pToken, pEmp_Id, pSuc_Id, pCaja_Id, pTerminal_Id, pTipo_Tarjeta, pEsCanje, pEsCupon, pUsuario, pArticulos, pEs_PV, pEs_FP);
            }
            catch (Exception exception)
            {
                model.Msg_Error = exception.Message;
            }
            return model;
        }
    }
}

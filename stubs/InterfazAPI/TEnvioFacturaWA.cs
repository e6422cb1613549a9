// Stand-in for the WhatsApp library InterfazAPI, which can't be had here: only the members that
// 020_WELVAVEXFacturacion calls (TEnvioWhatsApp.Enviar_Factura_WA). Envia_Factura_WA posts the
// recipients as a JSON array to the campaign URL it was built with, the token in the header
// "wolkvox-token", and reports whether the server answered with a success status.

using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Text;
using Newtonsoft.Json;

namespace InterfazAPI.Util
{
    public class TRegResponse
    {
        public bool IsSuccessful { get; set; }
        public string ErrorMessage { get; set; } = "";
    }
}

namespace InterfazAPI.WhatsApp.Modelo
{
    /// <summary>One recipient of the campaign: opt1 carries the public link to the invoice PDF.</summary>
    public class TRegEnvioFacturaWA
    {
        public string customer_name { get; set; }
        public string customer_id { get; set; }
        public string tel1 { get; set; }
        public string opt1 { get; set; }
    }
}

namespace InterfazAPI.WhatsApp.Proceso
{
    using InterfazAPI.Util;
    using InterfazAPI.WhatsApp.Modelo;

    public class TEnvioFacturaWA
    {
        private readonly string _Url;
        private readonly string _Token;

        public TEnvioFacturaWA(string pUrl, string pToken)
        {
            _Url = pUrl;
            _Token = pToken;
        }

        public TRegResponse Envia_Factura_WA(List<TRegEnvioFacturaWA> pClientes)
        {
            var respuesta = new TRegResponse();
            try
            {
                var request = (HttpWebRequest)WebRequest.Create(_Url);
                request.Method = "POST";
                request.ContentType = "application/json";
                request.Headers.Add("wolkvox-token", _Token);
                byte[] body = Encoding.UTF8.GetBytes(JsonConvert.SerializeObject(pClientes));
                using (Stream stream = request.GetRequestStream())
                    stream.Write(body, 0, body.Length);
                using (var response = (HttpWebResponse)request.GetResponse())
                    respuesta.IsSuccessful = (int)response.StatusCode >= 200 && (int)response.StatusCode < 300;
            }
            catch (WebException ex)
            {
                respuesta.IsSuccessful = false;
                respuesta.ErrorMessage = ex.Message;
                if (ex.Response != null)
                    using (var reader = new StreamReader(ex.Response.GetResponseStream()))
                        respuesta.ErrorMessage += " " + reader.ReadToEnd();
            }
            catch (Exception ex)
            {
                respuesta.IsSuccessful = false;
                respuesta.ErrorMessage = ex.Message;
            }
            return respuesta;
        }
    }
}

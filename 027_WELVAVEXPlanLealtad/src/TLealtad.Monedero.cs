using FlexCell;
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Windows.Forms;
using Newtonsoft.Json;
using WELVAVEX.PlanLealtad;

namespace WELVAVEX.PlanLealtad
{
    public partial class TLealtad
    {
        //--> MONEDERO ACUMULACION
        public MonederoAcumulaModel Monedero_Acumular(string pUrl_Lealtad, string pToken, int pEmp_Id, string pTipo_Operacion, int pPlan_id,
            int pTipo_Tarjeta, string pTarjeta, string pCupon, string pFactura, string pArticulos, string pFP, string pTerminal_id, decimal pMonto,
            int pUsuario_id, int pTipo_Convenio, bool pAcumula_Convenio, bool pEs_Consulta, string pDocumento, bool pRequiere_Detalle_Articulos)
        {
            // The response starts as an empty model, so on an exception or a failure flag the
            // caller still gets an object and only Mensaje_Error tells it what went wrong.
            MonederoAcumulaModel lRespuesta = new MonederoAcumulaModel();
            // The item list is only attached to the response when details were requested and the
            // service sent Articulo_Acum; otherwise the response keeps the empty list set after
            // the balances.
            List<MonederoArtAcumulaModel> lArticulo_Acum = new List<MonederoArtAcumulaModel>();
            // This holds the raw body read from the service before it is parsed.
            string lResultado = "";

            // Text values are escaped before being concatenated into the JSON body, including the
            // encrypted card and coupon.
            string lTarjeta = "";
            string lCupon = "";

            // The card goes out encrypted with the shared AES key; an empty card is sent as an
            // empty string rather than encrypted, so the service sees no card.
            if (pTarjeta != "") { lTarjeta = EncriptarAES(pTarjeta, Valor_Llave_AES); }
            // The coupon follows the same rule as the card, so an empty coupon is never encrypted.
            if (pCupon != "") { lCupon = EncriptarAES(pCupon, Valor_Llave_AES); }

            // Any failure from here on, whether network, HTTP error status, bad JSON or a missing
            // field, is caught and turned into Mensaje_Error instead of propagating to the caller.
            try
            {
                //construye el json mapeando los parametros con los nombres que pide el ws
                string lJson = "{\"pConexion\":\"" + EscaparJson(pToken) +
                    "\",\"pEmp_Id\":\"" + pEmp_Id +
                    "\",\"pTipo_Operacion\":\"" + EscaparJson(pTipo_Operacion) +
                    "\",\"pPlan_Id\":\"" + pPlan_id +
                    "\",\"pTipo_Tarjeta\":\"" + pTipo_Tarjeta +
                    "\",\"pTarjeta\":\"" + EscaparJson(lTarjeta) +
                    "\",\"pCupon\":\"" + EscaparJson(lCupon) +
                    "\",\"pFactura\":\"" + EscaparJson(pFactura) +
                    "\",\"pDocumento\":\"" + EscaparJson(pDocumento) +
                    "\",\"pArticulos\":\"" + EscaparJson(pArticulos) +
                    "\",\"pFormas_Pago\":\"" + EscaparJson(pFP) +
                    "\",\"pTerminal_Id\":\"" + EscaparJson(pTerminal_id) +
                    "\",\"pMonto\":\"" + pMonto +
                    "\",\"pUsuario_Id\":\"" + pUsuario_id +
                    "\",\"pTipo_Convenio\":\"" + pTipo_Convenio +
                    "\",\"pAcumula_Convenio\":\"" + pAcumula_Convenio.ToString() +
                    "\",\"pEs_Consulta\":\"" + pEs_Consulta.ToString() +
                    "\",\"pRequiere_Detalle_Articulos\":\"" + pRequiere_Detalle_Articulos.ToString() + "\"" + "}";

                //declara el tipo de WebRequest y le apunta a la url del lealtad
                WebRequest request = WebRequest.Create(pUrl_Lealtad);
                //le indica que el metodo a usar es tipo POST
                request.Method = "POST";
                //le indica que el contenido enviado es json
                request.ContentType = "application/json";

                //declara quien va a servir el json
                using (var streamWriter = new StreamWriter(request.GetRequestStream()))
                {
                    //escribe el json en el streamwriter
                    streamWriter.Write(lJson);
                    //pide enviar
                    streamWriter.Flush();
                    //pide cerrar el escritor
                    streamWriter.Close();
                }

                //declara el tipo de respuesta y le indica como obtener
                using (var httpResponse = (HttpWebResponse)request.GetResponse())
                {
                    //le indica que la respuesta viene en un stream
                    using (Stream stream = httpResponse.GetResponseStream())
                    {
                        //valida que no venga vacio el stream
                        if (stream != null)
                        {
                            //declara el stream reader
                            using (var streamReader = new StreamReader(stream))
                            {
                                //obtiene el resultado completo del json
                                lResultado = streamReader.ReadToEnd();
                                //declara un objeto tipo dynamic para recuperar los datos del json
                                dynamic lRespJSON = JsonConvert.DeserializeObject(lResultado);

                                //valida la bandera de exito de la respuesta
                                if ((bool)lRespJSON["Exitoso"])
                                {
                                    //inicializa la clase respuesta
                                    lRespuesta = new MonederoAcumulaModel();
                                    //mapea el datos
                                    lRespuesta.Auth_Code = (string)lRespJSON["Datos"]["Auth_Code"];
                                    // Each balance is cast to double, so a missing or null field
                                    // in Datos throws here and the whole call returns only the
                                    // exception message, with none of the balances filled.
                                    lRespuesta.Saldo_Anterior = (double)lRespJSON["Datos"]["Saldo_Anterior"];
                                    // Monto_Acumular is the amount earned by this sale; the
                                    // service supplies it together with the balances before and
                                    // after, and none of them are computed here.
                                    lRespuesta.Monto_Acumular = (double)lRespJSON["Datos"]["Monto_Acumular"];
                                    // All balances are doubles, so sums built from them on the
                                    // caller's side can carry binary rounding, while pMonto is
                                    // sent as a decimal.
                                    lRespuesta.Saldo_Final = (double)lRespJSON["Datos"]["Saldo_Final"];
                                    // Saldo_Comprometido and Saldo_Acum24H are copied as sent;
                                    // this method does not check them against the other balances.
                                    lRespuesta.Saldo_Comprometido = (double)lRespJSON["Datos"]["Saldo_Comprometido"];
                                    // The 24-hour accrual is reported by the service on every
                                    // successful call, whether or not item details were requested.
                                    lRespuesta.Saldo_Acum24H = (double)lRespJSON["Datos"]["Saldo_Acum24H"];
                                    // Articulo_Acum is always set to a non-null list on success,
                                    // so callers can iterate it without a null check even when
                                    // details were not requested.
                                    lRespuesta.Articulo_Acum = new List<MonederoArtAcumulaModel>();

                                    //valida que pidio que se regresen los detalles de los articulos
                                    if (pRequiere_Detalle_Articulos)
                                    {
                                        //valida que el articulo acum no venga nulo
                                        if (lRespJSON["Datos"]["Articulo_Acum"] != null)
                                        {
                                            //obtiene el total de registros y comienza a iterar
                                            for (int lA = 0; lA <= lRespJSON["Datos"]["Articulo_Acum"].Count - 1; lA++)
                                            {
                                                //inicializa el articulo
                                                MonederoArtAcumulaModel lArticulo = new MonederoArtAcumulaModel();
                                                //mapea los datos
                                                lArticulo.Articulo_Id = lRespJSON["Datos"]["Articulo_Acum"][lA]["Articulo_Id"];
                                                // A missing or null percentage or amount on any item
                                                // throws and drops the whole response, including the
                                                // balances already mapped.
                                                lArticulo.Porc_Monedero = (double)lRespJSON["Datos"]["Articulo_Acum"][lA]["Porc_Monedero"];
                                                lArticulo.Acum_Monedero = (double)lRespJSON["Datos"]["Articulo_Acum"][lA]["Acum_Monedero"];
                                                // Points are cast to int, so a fractional or
                                                // out-of-range value from the service throws instead
                                                // of being truncated.
                                                lArticulo.Acum_Puntos = (int)lRespJSON["Datos"]["Articulo_Acum"][lA]["Acum_Puntos"];
                                                //lo agrega a la lista
                                                lArticulo_Acum.Add(lArticulo);
                                            }

                                            //al final de iterar los articulos, lo muevo a la respuesta
                                            lRespuesta.Articulo_Acum = lArticulo_Acum;
                                        }
                                    }
                                    //inicializa la respuesta
                                    lRespuesta.Mensaje_Error = "";
                                }
                                else
                                {
                                    //le mete a la respuesta lo que mando el mensaje
                                    lRespuesta.Mensaje_Error = (string)lRespJSON["Mensaje"];
                                }
                            }
                        }
                        else
                        {
                            //agrega en la respuesta el mensaje
                            lRespuesta.Mensaje_Error = "ERR:La tarjeta no fue encontrada";
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                //agrega en la respuesta el mensaje de la excepcion
                lRespuesta.Mensaje_Error = ex.Message;
            }

            //regresa la respuesta
            return lRespuesta;
        }

        //escapa un texto para colocarlo dentro de comillas en el json
        private static string EscaparJson(string pValor)
        {
            string lValor = JsonConvert.ToString(pValor ?? "");
            return lValor.Substring(1, lValor.Length - 2);
        }

    }
}

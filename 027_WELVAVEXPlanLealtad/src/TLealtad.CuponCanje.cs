/*
 * Two loyalty-program operations for the same partial class. One posts a JSON body with the token,
 * company id and coupon string to a loyalty URL, then turns the reply's Exitoso and Mensaje fields
 * into a response model. The other opens a details form that queries the articles needed for a
 * redemption and returns the card data it yields. Neither keeps state between calls, and both
 * report failure through their return value instead of throwing.
 */
namespace WELVAVEX.PlanLealtad
{
    public partial class TLealtad
    {
        /// <summary>
        /// Proceso que consulta los cupones en Lealtad para validar su estado
        /// </summary>
        public RespuestaModel Cupon_Validar_Estado(string pUrl_Lealtad, string pToken, int pEmp_Id, string pCupones)
        {
            // Starts as an empty model. The success branch replaces it, and every other path sets
            // Exitoso and Mensaje before returning.
            RespuestaModel oModel = new RespuestaModel();
            System.Collections.Generic.List<MonederoArtAcumulaModel> lstResultados = new System.Collections.Generic.List<MonederoArtAcumulaModel>();
            string sRespuesta = "";

            try
            {
                // The JSON is built by hand. For example, token "T", company 5 and coupons "C1"
                // give {"pConexion":"T","pEmp_Id":"5","pCupones":"C1"}, with the company id sent
                // as a quoted string.
                System.Text.StringBuilder json = new System.Text.StringBuilder();

                json.Clear();
                json.Append("{\"pConexion\":\"");
                json.Append(pToken);
                json.Append("\",\"pEmp_Id\":\"" + pEmp_Id.ToString() + "\",\"pCupones\":\"");
                json.Append(pCupones);
                json.Append("\"}");

                System.Net.WebRequest oRequest = System.Net.WebRequest.Create(pUrl_Lealtad);
                oRequest.Method = "POST";
                oRequest.ContentType = "application/json";

                // The body must be written and the request stream closed before GetResponse is
                // called.
                using (var streamWriter = new System.IO.StreamWriter(oRequest.GetRequestStream()))
                {
                    streamWriter.Write(json.ToString());
                    streamWriter.Flush();
                    streamWriter.Close();
                }

                // GetResponse raises a WebException for HTTP error statuses, which the catch turns
                // into a failed model.
                using (System.Net.HttpWebResponse httpResponse = (System.Net.HttpWebResponse)oRequest.GetResponse())
                {
                    using (System.IO.Stream stream = httpResponse.GetResponseStream())
                    {
                        if (stream != null)
                        {
                            using (System.IO.StreamReader reader = new System.IO.StreamReader(stream))
                            {
                                sRespuesta = reader.ReadToEnd();
                                // The reply is read as dynamic JSON. Any exception from parsing it
                                // or casting Exitoso ends in the catch.
                                dynamic obj = Newtonsoft.Json.JsonConvert.DeserializeObject(sRespuesta);

                                if ((bool)obj["Exitoso"])
                                {
                                    oModel = new RespuestaModel();
                                    oModel.Exitoso = true;
                                    oModel.Mensaje = "";
                                }
                                else
                                {
                                    oModel.Exitoso = false;
                                    // The failure text comes from the server's own Mensaje field.
                                    oModel.Mensaje = (string)obj["Mensaje"];
                                }
                            }
                        }
                        else
                        {
                            // A missing response stream is reported as coupons not found.
                            oModel.Exitoso = false;
                            oModel.Mensaje = "Cupones no encontrados.";
                        }
                    }
                }
            }
            catch (System.Exception ex)
            {
                // Callers get the exception text as the message and never receive the exception
                // itself.
                oModel.Exitoso = false;
                oModel.Mensaje = ex.Message;
            }

            return oModel;
        }

        /// <summary>
        /// <para> Proceso que llama y retorna datos del formulario de consulta de artículos requeridos para un canje. </para>
        /// </summary>
        public TarjetaModel Consulta_Articulos_Canje(string pUrl_Imagenes, string pUrl_Lealtad, string pToken, int pEmp_Id, int pSuc_Id, int pCaja_Id, string pTerminal_Id, int pUsuario_Id, string pUsuario_Nombre, TarjetaModel pTarjetaPuntos, string pMoneda_Base_Symbol)
        {
            TarjetaModel oDatosTarjeta = null;

            try
            {
                FrmDetalleArticulosCanje oConsulta = new FrmDetalleArticulosCanje();

                // The form carries out the whole query and returns the resulting card data.
                oDatosTarjeta = oConsulta.Ejecutar(pUrl_Imagenes, pUrl_Lealtad, pToken, pEmp_Id, pSuc_Id, pCaja_Id, pTerminal_Id, pUsuario_Id, pUsuario_Nombre, pTarjetaPuntos, pMoneda_Base_Symbol);

                // Dispose is reached only when Ejecutar returns without throwing.
                oConsulta.Dispose();
            }
            catch (System.Exception ex)
            {
                string sError = ex.Message;

                // Any failure yields null, so callers must check for null.
                oDatosTarjeta = null;
            }

            return oDatosTarjeta;
        }
    }
}

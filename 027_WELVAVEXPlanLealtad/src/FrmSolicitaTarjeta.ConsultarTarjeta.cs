/*
 * Looks up a loyalty card, coupon or redemption code with a web service and loads the answer into
 * the form's `_tarjeta` field. The typed value is AES-encrypted and placed in one of three JSON
 * slots, chosen by `_Es_Cupon` and `_Es_Canje`. The JSON is POSTed to `_Url_Lealtad_Tarjeta`. A
 * successful reply fills a new `TarjetaModel` from `Datos` and returns true. Every failure path
 * returns false with an error text in `Msg_Error`, and some of them also set `pMensaje`.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Runtime.CompilerServices;
using System.Windows.Forms;
using Newtonsoft.Json;

namespace WELVAVEX.PlanLealtad
{
    public partial class FrmSolicitaTarjeta : Form
    {
        private bool Consultar_Tarjeta(ref string pMensaje)
        {
            string result = "";
            // Encryption runs before the try block, so an exception thrown here reaches the caller
            // instead of the catch below.
            string tarjeta_encriptada = configuracion.EncriptarAES(this.txtTarjeta.Text, Valor_Llave_AES);
            try
            {
                string data = "";
                // Only one of `pTarjeta`, `pCupon` or `pCodigo_Canje` carries the encrypted value,
                // and the other two are sent as empty strings. Coupon mode is checked first, so it
                // wins if both flags are set.
                if (this._Es_Cupon)
                {
                    // Coupon mode is the only one that sends `_Articulos` and asks for
                    // `pSolicita_Acumulado_24H` false. The `Concat` array ends by opening
                    // `pTarjeta`, and the next literal closes it at once, so that slot is empty
                    // here.
                    data = string.Concat(new object[] { "{\"pConexion\":\"", this._Token, "\",\"pEmp_Id\":\"", this._Emp_Id, "\",\"pTipo_Tarjeta\":\"", this._Tipo_Tarjeta, "\",\"pTarjeta\":\"" }) + "\",\"pCupon\":\"" + tarjeta_encriptada + "\",\"pSolicita_Acumulado_24H\":\"false\",\"pArticulos\":\"" + this._Articulos + "\",\"pCodigo_Canje\":\"" + "\",\"pUsuario_Id\":\"" + this._Usuario_Id + "\"}";
                }
                else if (this._Es_Canje)
                {
                    // Redemption mode puts the encrypted text in `pCodigo_Canje` and leaves
                    // `pTarjeta`, `pCupon` and `pArticulos` empty.
                    data = string.Concat(new object[] { "{\"pConexion\":\"", this._Token, "\",\"pEmp_Id\":\"", this._Emp_Id, "\",\"pTipo_Tarjeta\":\"", this._Tipo_Tarjeta, "\",\"pTarjeta\":\"", "\",\"pCupon\":\"" }) + "\",\"pSolicita_Acumulado_24H\":\"true\",\"pArticulos\":\"" + "\",\"pCodigo_Canje\":\"" + tarjeta_encriptada + "\",\"pUsuario_Id\":\"" + this._Usuario_Id + "\"}";
                }
                else
                {
                    // The default card lookup puts the encrypted text in `pTarjeta` and requests
                    // the 24-hour accumulated total.
                    data = string.Concat(new object[] { "{\"pConexion\":\"", this._Token, "\",\"pEmp_Id\":\"", this._Emp_Id, "\",\"pTipo_Tarjeta\":\"", this._Tipo_Tarjeta, "\",\"pTarjeta\":\"", tarjeta_encriptada, "\",\"pCupon\":\"" }) + "\",\"pSolicita_Acumulado_24H\":\"true\",\"pArticulos\":\"" + "\",\"pCodigo_Canje\":\"" + "\",\"pUsuario_Id\":\"" + this._Usuario_Id + "\"}";
                }
                WebRequest webRequest = WebRequest.Create(this._Url_Lealtad_Tarjeta);
                webRequest.Method = "POST";
                webRequest.ContentType = "application/json";
                // The whole body must be written and its stream closed before `GetResponse` is
                // called. Disposing the writer here is what closes the request stream.
                using (StreamWriter streamWriter = new StreamWriter(webRequest.GetRequestStream()))
                {
                    streamWriter.Write(data);
                    streamWriter.Flush();
                    streamWriter.Close();
                }
                // For HTTP requests, `GetResponse` throws a `WebException` on error status codes.
                // That exception ends up in the catch below, not in the null-stream branch.
                using (HttpWebResponse httpWebResponse = (HttpWebResponse)webRequest.GetResponse())
                {
                    using (Stream responseStream = httpWebResponse.GetResponseStream())
                    {
                        if (responseStream != null)
                        {
                            using (StreamReader streamReader = new StreamReader(responseStream))
                            {
                                result = streamReader.ReadToEnd();
                                // The reply is read as a dynamic JSON object. If a property is
                                // missing or has the wrong type, the cast that reads it throws,
                                // and the catch block handles it.
                                dynamic obj = JsonConvert.DeserializeObject(result);
                                // A new model replaces the previous lookup's data before either
                                // branch runs, so a failed reply still leaves a model holding only
                                // `Msg_Error`.
                                this._tarjeta = new TarjetaModel();
                                if ((bool)obj.Exitoso)
                                {
                                    var list = new List<ArticuloCanjeModel>();
                                    this._tarjeta.Tipo_Tarjeta = (int)obj.Datos.Tipo_Tarjeta;
                                    this._tarjeta.Plan_Id = (int)obj.Datos.Plan_Id;
                                    this._tarjeta.Plan_Nombre = (string)obj.Datos.Plan_Nombre;
                                    this._tarjeta.Plan_Activo = (bool)obj.Datos.Plan_Activo;
                                    this._tarjeta.Plan_Estado = (string)obj.Datos.Plan_Estado;
                                    this._tarjeta.Tarjeta = (string)obj.Datos.Tarjeta;
                                    this._tarjeta.Socio_Id = (long)obj.Datos.Socio_Id;
                                    this._tarjeta.Socio_Nombre = (string)obj.Datos.Socio_Nombre;
                                    this._tarjeta.Tarjeta_Disponible = (double)obj.Datos.Tarjeta_Disponible;
                                    this._tarjeta.Tipo_Giftcard = (int)obj.Datos.Tipo_Giftcard;
                                    this._tarjeta.Acumulado_24H = (double)obj.Datos.Acumulado_24H;
                                    this._tarjeta.Cupon_Tipo = (int)obj.Datos.Cupon_Tipo;
                                    this._tarjeta.Cupon_Monto = (double)obj.Datos.Cupon_Monto;
                                    this._tarjeta.Canje_Monto = (double)obj.Datos.Canje_Monto;
                                    this._tarjeta.Tarjeta_Aplica_Validacion_Edad = (bool)obj.Datos.Tarjeta_Aplica_Validacion_Edad;
                                    // The minimum allowed age is stored as a `short`, unlike the
                                    // other numeric fields, which are read as `int`, `long` or
                                    // `double`.
                                    this._tarjeta.Tarjeta_Edad_Minima_Permitida = (short)obj.Datos.Tarjeta_Edad_Minima_Permitida;
                                    this._tarjeta.Acumula_FP_Monedero = (int)obj.Datos.Acumula_FP_Monedero;
                                    this._tarjeta.Monto_Minimo_Canje_FP_Monedero = (double)obj.Datos.Monto_Minimo_Canje_FP_Monedero;
                                    this._tarjeta.Cupon_Descripcion = (string)obj.Datos.Cupon_Descripcion;
                                    this._tarjeta.Puntos_Canjear = (double)obj.Datos.Puntos_Canjear;
                                    this._tarjeta.Puntos_Monto_Requerido_Canjear = (double)obj.Datos.Puntos_Monto_Requerido_Canjear;
                                    // When `Canje_Articulos` is null or absent, the list stays
                                    // empty. This means a successful result never has a null
                                    // `Canje_Articulos`.
                                    if (obj.Datos.Canje_Articulos != null)
                                    {
                                        int i = 0;
                                        // The condition runs i from 0 through Count - 1. With
                                        // zero items it runs no iterations.
                                        while (i <= obj.Datos.Canje_Articulos.Count - 1)
                                        {
                                            // `Puntos` and `Monto` are cast to `decimal` for each
                                            // item, whereas the card-level amounts above are read
                                            // as `double`.
                                            ArticuloCanjeModel item = new ArticuloCanjeModel
                                            {
                                                Articulo_Id = (string)obj.Datos.Canje_Articulos[i].Articulo_Id,
                                                Puntos = (decimal)obj.Datos.Canje_Articulos[i].Puntos,
                                                Monto = (decimal)obj.Datos.Canje_Articulos[i].Monto,
                                                Nombre = (string)obj.Datos.Canje_Articulos[i].Nombre,
                                                Imagen = (string)obj.Datos.Canje_Articulos[i].Imagen
                                            };
                                            list.Add(item);
                                            i++;
                                        }
                                    }
                                    this._tarjeta.Canje_Articulos = list;
                                    // An empty `Msg_Error` marks a successful lookup on the model
                                    // itself.
                                    this._tarjeta.Msg_Error = "";
                                }
                                else
                                {
                                    // A reply with `Exitoso` false passes the service's `Mensaje`
                                    // unchanged to both the model and the caller.
                                    this._tarjeta.Msg_Error = (string)obj.Mensaje;
                                    pMensaje = (string)obj.Mensaje;
                                    return false;
                                }
                            }
                        }
                        else
                        {
                            // Only the model's copy of this message gets the "ERR:" prefix. The
                            // text returned through `pMensaje` has no prefix.
                            this._tarjeta.Msg_Error = "ERR:La tarjeta no fue encontrada";
                            pMensaje = "La tarjeta no fue encontrada";
                            return false;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // `pMensaje` is not touched here, so after an exception the caller sees its
                // previous value and must read `_tarjeta.Msg_Error` for the cause. The model
                // written to is whichever instance was last assigned to `_tarjeta`.
                this._tarjeta.Msg_Error = ex.Message;
                return false;
            }
            // Only the success branch reaches this line, because every other path has already
            // returned false.
            return true;
        }
    }
}

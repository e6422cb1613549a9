using FlexCell;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;
using System.IO;
using System.IO.IsolatedStorage;
using System.Net;
using System.Windows.Forms;


namespace WELVAVEX.PlanLealtad
{
public partial class FrmSolicitaTarjeta : Form
    {
       /// <summary>
       /// Looks up the member by identification number and fills _tarjeta from the main card, or
       /// from the first card when none is flagged main. Returns false on a service failure or
       /// exception; pMensaje carries the service message when one is sent.
       /// </summary>
       private bool Consultar_Tarjeta_Identificador_Socio(ref string pMensaje)
        {
            string _Respuesta = "";
            bool Encontrado = false;
            bool Tarjeta_Encontrada = false;
            try
            {
                JObject _Cuerpo = new JObject
                {
                    ["pConexion"] = $"{_Token}",
                    ["pEmp_Id"] = $"{_Emp_Id}",
                    ["pSocio_Id"] = "0",
                    ["pSocio_Tipo_Tarjeta"] = $"{_Tipo_Tarjeta}",
                    ["pSocio_Tarjeta"] = "",
                    ["pSocio_Correo"] = "",
                    ["pSocio_Identificacion"] = $"{txtTarjeta.Text}",
                    ["pSocio_Telefono"] = ""
                };
                string _Datos = _Cuerpo.ToString(Formatting.None);
                WebRequest request = WebRequest.Create(_Url_Lealtad_Socio);
                request.Method = "POST";
                request.ContentType = "application/json";
                // The body must be fully written before GetResponse is called, which is why the
                // writer is disposed first.
                using (var streamWriter = new StreamWriter(request.GetRequestStream()))
                {
                    streamWriter.Write(_Datos);
                    streamWriter.Flush();
                    streamWriter.Close();
                }
                using (var httpResponse = (HttpWebResponse)request.GetResponse())
                {
                    using (var responseStream = httpResponse.GetResponseStream())
                    {
                        if (responseStream != null)
                        {
                            using (var respuestaStreamReader = new StreamReader(responseStream))
                            {
                                _Respuesta = respuestaStreamReader.ReadToEnd();
                                dynamic _Datos_Socio = JsonConvert.DeserializeObject(_Respuesta);
                                // Created before Exitoso is checked, so the failure branch below
                                // can set Msg_Error on a fresh instance rather than on the
                                // previous lookup's card.
                                _tarjeta = new TarjetaModel();
                                if ((bool)_Datos_Socio.Exitoso)
                                {
                                    // Any card in the list sets Encontrado, so an empty list
                                    // leaves both flags false and the method still returns true
                                    // with a blank TarjetaModel.
                                    for (int I = 0; I < _Datos_Socio.Datos.Tarjetas.Count; I++)
                                    {
                                        Encontrado = true;
                                        if ((bool)_Datos_Socio.Datos.Tarjetas[I].Tarjeta_Principal)
                                        {
                                            Tarjeta_Encontrada = true;
                                            _tarjeta.Tipo_Tarjeta = _Datos_Socio.Datos.Tarjetas[I].Tarjeta_Tipo;
                                            _tarjeta.Plan_Id = _Datos_Socio.Datos.Tarjetas[I].Plan_Id;
                                            _tarjeta.Plan_Activo = _Datos_Socio.Datos.Tarjetas[I].Plan_Activo;
                                            _tarjeta.Plan_Nombre = _Datos_Socio.Datos.Tarjetas[I].Plan_Nombre;
                                            _tarjeta.Plan_Estado = _Datos_Socio.Datos.Tarjetas[I].Plan_Estado;
                                            _tarjeta.Tarjeta = _Datos_Socio.Datos.Tarjetas[I].Tarjeta_Id;
                                            _tarjeta.Socio_Id = _Datos_Socio.Datos.Socio_Id;
                                            _tarjeta.Socio_Nombre = _Datos_Socio.Datos.Socio_Nombre;
                                            _tarjeta.Tarjeta_Disponible = _Datos_Socio.Datos.Tarjetas[I].Tarjeta_Disponible;
                                            // Accumulated amount and wallet values are not read
                                            // from the service for the main card; they start at
                                            // zero.
                                            _tarjeta.Acumulado_24H = 0;
                                            _tarjeta.Tarjeta_Aplica_Validacion_Edad = _Datos_Socio.Datos.Tarjetas[I].Tarjeta_Aplica_Validacion_Edad;
                                            _tarjeta.Tarjeta_Edad_Minima_Permitida = _Datos_Socio.Datos.Tarjetas[I].Tarjeta_Edad_Minima_Permitida;
                                            _tarjeta.Acumula_FP_Monedero = 0;
                                            _tarjeta.Monto_Minimo_Canje_FP_Monedero = 0;
                                            _tarjeta.Cupon_Descripcion = "";
                                            _tarjeta.Msg_Error = "";
                                            break;
                                        }
                                    }
                                    // Runs only when cards exist but none is flagged main. Unlike
                                    // the main-card branch, it copies the wallet accrual and
                                    // minimum redemption amount from the service instead of
                                    // zeroing them.
                                    if (!Tarjeta_Encontrada && Encontrado)
                                    {
                                        // Starts from a fresh model so nothing set earlier in this
                                        // call carries over into the fallback card.
                                        _tarjeta = new TarjetaModel();
                                        // Index 0 is valid here because Encontrado guarantees at
                                        // least one card.
                                        _tarjeta.Tipo_Tarjeta = _Datos_Socio.Datos.Tarjetas[0].Tarjeta_Tipo;
                                        _tarjeta.Plan_Id = _Datos_Socio.Datos.Tarjetas[0].Plan_Id;
                                        _tarjeta.Plan_Nombre = _Datos_Socio.Datos.Tarjetas[0].Plan_Nombre;
                                        _tarjeta.Plan_Estado = _Datos_Socio.Datos.Tarjetas[0].Plan_Estado;
                                        _tarjeta.Plan_Activo = _Datos_Socio.Datos.Tarjetas[0].Plan_Activo;
                                        _tarjeta.Tarjeta = _Datos_Socio.Datos.Tarjetas[0].Tarjeta_Id;
                                        _tarjeta.Socio_Id = _Datos_Socio.Datos.Socio_Id;
                                        _tarjeta.Socio_Nombre = _Datos_Socio.Datos.Socio_Nombre;
                                        _tarjeta.Tarjeta_Disponible = _Datos_Socio.Datos.Tarjetas[0].Tarjeta_Disponible;
                                        _tarjeta.Acumulado_24H = 0;
                                        _tarjeta.Tarjeta_Aplica_Validacion_Edad = _Datos_Socio.Datos.Tarjetas[0].Tarjeta_Aplica_Validacion_Edad;
                                        _tarjeta.Tarjeta_Edad_Minima_Permitida = _Datos_Socio.Datos.Tarjetas[0].Tarjeta_Edad_Minima_Permitida;
                                        _tarjeta.Acumula_FP_Monedero = _Datos_Socio.Datos.Tarjetas[0].Acumula_FP_Monedero;
                                        _tarjeta.Monto_Minimo_Canje_FP_Monedero = _Datos_Socio.Datos.Tarjetas[0].Monto_Minimo_Canje_FP_Monedero;
                                        _tarjeta.Msg_Error = "";
                                        pMensaje = "";
                                    }
                                }
                                else
                                {
                                    // A failed response without a message returns false and leaves
                                    // pMensaje as the caller passed it.
                                    if (_Datos_Socio.mensaje != null)
                                    {
                                        _tarjeta.Msg_Error = _Datos_Socio.mensaje;
                                        pMensaje = _Datos_Socio.mensaje;
                                    }
                                    return false;
                                }
                            }
                        }
                        else
                        {
                            // Reached only when no response stream is returned. Msg_Error and
                            // pMensaje carry different texts for the same case.
                            _tarjeta.Msg_Error = "ERR:El socio no fue encontrado";
                            pMensaje = "La tarjeta no fue encontrada";
                            return false;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                _tarjeta.Msg_Error = ex.Message;
                return false;
            }
            return true;
        }
    }
}

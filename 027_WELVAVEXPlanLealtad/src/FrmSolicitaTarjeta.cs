/*
 * Shows a borderless, rounded dialog where the user enters a loyalty card number or member
 * identification and returns the resolved card to the caller. Ejecutar stores the connection and
 * sale context in fields, builds the endpoint addresses from the base address, shows the form
 * modally and returns _tarjeta after it closes. The consult and activate buttons run the lookups,
 * which write their result into _tarjeta and close the form only on success, while Salir sets
 * _tarjeta to null. Consultar_Tarjeta_Identificador_Socio posts a JSON body synchronously and maps
 * the member's main card, or else the first card, onto a TarjetaModel.
 */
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
        /// Base address of the loyalty API; the card, member, plan and activation endpoints are all
        /// built by appending paths to it.
        /// </summary>
        private string _Url_Lealtad;
        private string _Url_Lealtad_Tarjeta;
        private string _Url_Lealtad_Socio;
        private string _Token;
        private int _Emp_Id;
        private int _Suc_Id;
        private int _Caja_Id;
        private string _Terminal_Id;
        private int _Tipo_Tarjeta;
        private bool _Es_Canje;
        private bool _Es_Cupon;
        private string _Usuario_Id;
        private string _Articulos;
        /// <summary>
        /// Result handed back by Ejecutar; replaced by each lookup and set to null when the user
        /// leaves with Salir.
        /// </summary>
        private TarjetaModel _tarjeta;
        private TConfiguracion configuracion;

        //Llave generada para AES
        private const string Valor_Llave_AES = "AES_KEY_PLACEHOLDER";

        public FrmSolicitaTarjeta()
        {
            InitializeComponent();
            // The colours must be loaded here, before Load and Paint read configuracion.colores.
            configuracion = new TConfiguracion();
            configuracion.Establecer_Colores();
        }

        /// <summary>
        /// pUrl_Lealtad is the loyalty API's base address. Returns the card read by Consultar
        /// (Msg_Error empty), or null when the user leaves with Salir.
        /// </summary>
        public TarjetaModel Ejecutar(string pUrl_Lealtad, string pToken, int pEmp_Id, int pSuc_Id, int pCaja_Id, string pTerminal_Id, int pTipo_Tarjeta, bool pEsCanje, bool pEsCupon, string pUsuario, string pArticulos, bool pEs_PV, bool pEs_FP)
        {
            _Url_Lealtad = pUrl_Lealtad;
            _Url_Lealtad_Tarjeta = pUrl_Lealtad + "/Api/Tarjeta/Consulta_Tarjeta";
            _Url_Lealtad_Socio = pUrl_Lealtad + "/Api/Socio/Consulta_Socio";
            _Token = pToken;
            _Emp_Id = pEmp_Id;
            _Suc_Id = pSuc_Id;
            _Caja_Id = pCaja_Id;
            _Terminal_Id = pTerminal_Id;
            _Tipo_Tarjeta = pTipo_Tarjeta;
            _Es_Canje = pEsCanje;
            _Es_Cupon = pEsCupon;
            _Usuario_Id = pUsuario;
            _Articulos = pArticulos;
            // A fresh model on every call keeps a reused form instance from returning an earlier
            // result.
            _tarjeta = new TarjetaModel();

            // The form's border is removed in Load, so its caption would not show; the label
            // carries the title instead and is also used as the caption of warning messages.
            lblTitulo.Text = Text;
            Cambiar_Formato_Pantalla();
            ActiveControl = txtTarjeta;
            // Blocks until one of the handlers calls Close, so _tarjeta holds the final outcome
            // when it is returned.
            ShowDialog();
            return _tarjeta;
        }

        private void FrmSolicitaTarjeta_Load(object sender, EventArgs e)
        {
            this.FormBorderStyle = FormBorderStyle.None;
            // Clips the window to the rounded outline, sized from Width and Height as they are
            // when the form loads.
            this.Region = new System.Drawing.Region(Figura_Redondeada());
            this.BackColor = configuracion.colores.ColorOtrasFormas;
        }

        private void FrmSolicitaTarjeta_Paint(object sender, PaintEventArgs e)
        {
            // Redraws a 2-pixel border along the same outline that clips the window, so the edge
            // follows the rounded corners.
            e.Graphics.DrawPath(new System.Drawing.Pen(configuracion.colores.ColorBordeOtrasFormas, 2), Figura_Redondeada());
        }

        /// <summary>
        /// Builds a clockwise closed outline with a quarter arc inside a 15 by 15 square at each
        /// corner, joined by straight edges; for a 300 by 200 form the top edge runs from x 15 to
        /// 285.
        /// </summary>
        private System.Drawing.Drawing2D.GraphicsPath Figura_Redondeada()
        {
            System.Drawing.Drawing2D.GraphicsPath oPath = new System.Drawing.Drawing2D.GraphicsPath();
            oPath.StartFigure();
            oPath.AddArc(new System.Drawing.Rectangle(0, 0, 15, 15), 180, 90);
            oPath.AddLine(15, 0, this.Width - 15, 0);
            oPath.AddArc(new System.Drawing.Rectangle(this.Width - 15, 0, 15, 15), -90, 90);
            oPath.AddLine(this.Width, 15, this.Width, this.Height - 15);
            oPath.AddArc(new System.Drawing.Rectangle(this.Width - 15, this.Height - 15, 15, 15), 0, 90);
            oPath.AddLine(this.Width - 15, this.Height, 15, this.Height);
            oPath.AddArc(new System.Drawing.Rectangle(0, this.Height - 15, 15, 15), 90, 90);
            oPath.CloseFigure();
            return oPath;
        }

        /// <summary>
        /// Looks the text up as a card, coupon or redemption code; a plain card that is not found
        /// is looked up again as the member's identification. Closes only on success.
        /// </summary>
        private void Bn_Consultar_Click(object sender, EventArgs e)
        {
            // An empty box sends no request and keeps the dialog open.
            if (txtTarjeta.Text == "") return;
            string Mensaje = "";
            ImgBuscando.Visible = true;
            // Lets the busy indicator paint before the synchronous web requests block the UI
            // thread.
            Application.DoEvents();
            bool Encontrada = Consultar_Tarjeta(ref Mensaje);
            // The identification fallback runs only for plain card lookups, never in coupon or
            // redemption mode; the same Mensaje is passed on, so a message from the first lookup
            // stays if the second does not overwrite it.
            if (!Encontrada && !_Es_Cupon && !_Es_Canje) Encontrada = Consultar_Tarjeta_Identificador_Socio(ref Mensaje);
            ImgBuscando.Visible = false;
            if (Encontrada)
                Close();
            else
                configuracion.ShowMessage(MensajeTipo.Warning, lblTitulo.Text, Mensaje != "" ? Mensaje : _tarjeta.Msg_Error);
        }

        /// <summary>
        /// Activates a physical card and looks it up once activated.
        /// </summary>
        private void btnActivar_Click(object sender, EventArgs e)
        {
            string Tarjeta = new FrmTarjetaFisicaActivar().Ejecutar(_Url_Lealtad + "/Api/Plan/Consulta_Planes", _Url_Lealtad + "/Api/Tarjeta/Activar_Tarjeta",
                _Token, _Emp_Id, _Tipo_Tarjeta, _Suc_Id, _Caja_Id, _Terminal_Id, _Usuario_Id);
            // An empty string means no card was activated, so nothing is looked up.
            if (Tarjeta == "") return;
            txtTarjeta.Text = Tarjeta;
            // Reuses the consult handler so an activated card goes through the same lookup and
            // closes the form on success; the handler does not read its event arguments.
            Bn_Consultar_Click(Bn_Consultar, null);
        }

        private void Bn_Salir_Click(object sender, EventArgs e)
        {
            // Null tells the caller of Ejecutar that the user cancelled.
            _tarjeta = null;
            Close();
        }

       /// <summary>
       /// Looks up the member whose identification matches the typed text and copies one of that
       /// member's cards into _tarjeta; returns false on a service error, an empty response stream
       /// or any exception, and true otherwise.
       /// </summary>
       private bool Consultar_Tarjeta_Identificador_Socio(ref string pMensaje)
        {
            string _Respuesta = "";
            bool Encontrado = false;
            bool Tarjeta_Encontrada = false;
            try
            {
                // Every value is sent as a string; only the identification is filled, while the
                // member id is "0" and the other search fields are blank.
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
                // The body must be fully written before GetResponse sends the request.
                using (var streamWriter = new StreamWriter(request.GetRequestStream()))
                {
                    streamWriter.Write(_Datos);
                    streamWriter.Flush();
                    streamWriter.Close();
                }
                // GetResponse throws on an error status or network failure, which the catch below
                // turns into Msg_Error.
                using (var httpResponse = (HttpWebResponse)request.GetResponse())
                {
                    using (var responseStream = httpResponse.GetResponseStream())
                    {
                        if (responseStream != null)
                        {
                            using (var respuestaStreamReader = new StreamReader(responseStream))
                            {
                                _Respuesta = respuestaStreamReader.ReadToEnd();
                                // Parsed as dynamic, so a missing or mistyped field surfaces as a
                                // runtime exception caught below.
                                dynamic _Datos_Socio = JsonConvert.DeserializeObject(_Respuesta);
                                // Starts from an empty model so values from the earlier card
                                // lookup do not carry into this result.
                                _tarjeta = new TarjetaModel();
                                if ((bool)_Datos_Socio.Exitoso)
                                {
                                    for (int I = 0; I < _Datos_Socio.Datos.Tarjetas.Count; I++)
                                    {
                                        // Set on the first pass, so it records that the member has
                                        // at least one card.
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
                                            // The accumulated amount is not read from the service
                                            // for the main card; it starts at zero.
                                            _tarjeta.Acumulado_24H = 0;
                                            _tarjeta.Tarjeta_Aplica_Validacion_Edad = _Datos_Socio.Datos.Tarjetas[I].Tarjeta_Aplica_Validacion_Edad;
                                            _tarjeta.Tarjeta_Edad_Minima_Permitida = _Datos_Socio.Datos.Tarjetas[I].Tarjeta_Edad_Minima_Permitida;
                                            _tarjeta.Acumula_FP_Monedero = _Datos_Socio.Datos.Tarjetas[I].Acumula_FP_Monedero;
                                            _tarjeta.Monto_Minimo_Canje_FP_Monedero = _Datos_Socio.Datos.Tarjetas[I].Monto_Minimo_Canje_FP_Monedero;
                                            _tarjeta.Cupon_Descripcion = "";
                                            _tarjeta.Msg_Error = "";
                                            // The first card flagged as main wins; later cards are
                                            // not inspected.
                                            break;
                                        }
                                    }
                                    // Runs only when cards exist but none is flagged main. Like
                                    // the main-card branch, it copies the wallet accrual and
                                    // minimum redemption amount from the service.
                                    if (!Tarjeta_Encontrada && Encontrado)
                                    {
                                        _tarjeta = new TarjetaModel();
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
                                    if (_Datos_Socio.mensaje != null)
                                    {
                                        _tarjeta.Msg_Error = _Datos_Socio.mensaje;
                                        pMensaje = _Datos_Socio.mensaje;
                                    }
                                    // When the service sends no mensaje, pMensaje keeps whatever
                                    // the earlier lookup left, and Msg_Error keeps the new model's
                                    // default.
                                    return false;
                                }
                            }
                        }
                        else
                        {
                            _tarjeta.Msg_Error = "ERR:El socio no fue encontrado";
                            // The caller prefers pMensaje, so the user sees this text rather than
                            // the Msg_Error value.
                            pMensaje = "La tarjeta no fue encontrada";
                            return false;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // pMensaje is left as it was, so the caller shows the exception text only when no
                // earlier message is pending.
                _tarjeta.Msg_Error = ex.Message;
                return false;
            }
            // Reached whenever Exitoso is true, including when the member has no cards and
            // _tarjeta is still the empty model.
            return true;
        }
    }
}

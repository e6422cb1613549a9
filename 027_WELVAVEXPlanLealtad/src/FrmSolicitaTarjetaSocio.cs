/*
 * Shows a borderless, round-cornered dialog that reads a loyalty card number, encrypts it with AES
 * and posts it as JSON to a loyalty web service, then hands back the member data the service
 * returns. Callers go through Ejecutar, which stores the URL, token, company id and card type in
 * fields before ShowDialog blocks. Bn_Consultar_Click, reached by its button or F1, reads those
 * fields, fills _socio and closes the form, and Ejecutar then returns _socio. Failures in the
 * request or the reply are reported through _socio.Msg_Error, while Escape or Salir clears _socio
 * so the caller gets null. The load and mouse handlers rebuild the same rounded-rectangle clipping
 * path from the current Width and Height.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using FlexCell;
using System.Net;
using System.IO;
using System.Text;
using System.Security.Cryptography;
using Newtonsoft.Json;
using System.Windows.Forms;

namespace WELVAVEX.PlanLealtad
{
    public partial class FrmSolicitaTarjetaSocio : Form
    {
        /// <summary>
        /// Connection settings copied from the Ejecutar arguments; Bn_Consultar_Click reads them to
        /// build the request body and target, so they only hold meaningful values once Ejecutar has
        /// run.
        /// </summary>
        private string _Url_Lealtad;
        private string _Token;
        private int _Emp_Id;
        private int _Tipo_Tarjeta;
        /// <summary>
        /// Color scheme read by Load, Paint and the mouse handlers; it is created in the
        /// constructor, before any of those handlers can run.
        /// </summary>
        private TConfiguracion configuracion;
        /// <summary>
        /// Cursor offsets subtracted from Cursor.Position while dragging, so the form's top-left
        /// corner becomes the cursor position minus these values.
        /// </summary>
        private int mousex = 0, mousey = 0;
        private bool drag;
        /// <summary>
        /// Passphrase handed to EncriptarAES; its MD5 hash, not the text itself, becomes the cipher
        /// key.
        /// </summary>
        private const string Valor_Llave_AES = "AES_KEY_PLACEHOLDER";
        /// <summary>
        /// Value returned by Ejecutar: null after Salir or Escape, a model carrying only Msg_Error
        /// after a failed lookup, or a full member with an empty Msg_Error after a successful one.
        /// An empty text box leaves it as it was, which is null for a new form.
        /// </summary>
        private SocioDetalleModel _socio;

        public FrmSolicitaTarjetaSocio()
        {
            InitializeComponent();

            // The Load, Paint and mouse handlers all dereference configuracion.colores, so the
            // colors must be loaded here, before ShowDialog shows the form.
            configuracion = new TConfiguracion();
            configuracion.Establecer_Colores();
        }

        /// <summary>
        /// Blocking entry point. The parameters go into fields before ShowDialog because the click
        /// handler reads them while the dialog is open; the return only happens after the form
        /// closes.
        /// </summary>
        public SocioDetalleModel Ejecutar(string pUrl_Lealtad, string pToken, int pEmp_Id, int pTipo_Tarjeta)
        {
            _Url_Lealtad = pUrl_Lealtad;
            _Token = pToken;
            _Emp_Id = pEmp_Id;
            _Tipo_Tarjeta = pTipo_Tarjeta;
            ShowDialog();
            return _socio;
        }

        private void FrmSolicitaTarjeta_Load(object sender, EventArgs e)
        {
            //Esto le aplica redondes a los extremos del formulario
            this.FormBorderStyle = FormBorderStyle.None;
            // Clips the window to a rounded rectangle made of 15x15 arcs at each corner joined by
            // straight edges. With the designer width of 714, the top edge runs from x=15 to
            // x=699, and the top-right arc's box starts at x=699.
            System.Drawing.Drawing2D.GraphicsPath objFiguraRedonda = new System.Drawing.Drawing2D.GraphicsPath();

            objFiguraRedonda.StartFigure();
            objFiguraRedonda.AddArc(new Rectangle(0, 0, 15, 15), 180, 90); //Superior-Izquierda
            objFiguraRedonda.AddLine(15, 0, this.Width - 15, 0); //Borde superior
            objFiguraRedonda.AddArc(new Rectangle(this.Width - 15, 0, 15, 15), -90, 90);//Superior-Derecha
            objFiguraRedonda.AddLine(this.Width, 15, this.Width, this.Height - 15);//Borde derecho
            objFiguraRedonda.AddArc(new Rectangle(this.Width - 15, this.Height - 15, 15, 15), 0, 90);//Inferior-Derecha
            objFiguraRedonda.AddLine(this.Width - 15, this.Height, 15, this.Height);//Borde inferior
            objFiguraRedonda.AddArc(new Rectangle(0, this.Height - 15, 15, 15), 90, 90);//Inferior-Izquierda
            objFiguraRedonda.CloseFigure();

            this.Region = new System.Drawing.Region(objFiguraRedonda);
            // Load uses ColorOtrasFormas for the background, while the mouse handlers switch it to
            // ColorBordeOtrasFormas.
            this.BackColor = this.configuracion.colores.ColorOtrasFormas;
        }

        private void FrmSolicitaTarjeta_Paint(object sender, PaintEventArgs e)
        {
            // Rebuilds the same path on every repaint and strokes it with a 2-pixel pen in the
            // border color, so the outline is redrawn whenever the form is invalidated.
            System.Drawing.Drawing2D.GraphicsPath objFiguraRedondeada = new System.Drawing.Drawing2D.GraphicsPath();

            objFiguraRedondeada.StartFigure();
            objFiguraRedondeada.AddArc(new Rectangle(0, 0, 15, 15), 180, 90); //Superior-Izquierda
            objFiguraRedondeada.AddLine(15, 0, this.Width - 15, 0); //Borde superior
            objFiguraRedondeada.AddArc(new Rectangle(this.Width - 15, 0, 15, 15), -90, 90);//Superior-Derecha
            objFiguraRedondeada.AddLine(this.Width, 15, this.Width, this.Height - 15);//Borde derecho
            objFiguraRedondeada.AddArc(new Rectangle(this.Width - 15, this.Height - 15, 15, 15), 0, 90);//Inferior-Derecha
            objFiguraRedondeada.AddLine(this.Width - 15, this.Height, 15, this.Height);//Borde inferior
            objFiguraRedondeada.AddArc(new Rectangle(0, this.Height - 15, 15, 15), 90, 90);//Inferior-Izquierda
            objFiguraRedondeada.CloseFigure();
            e.Graphics.DrawPath(new Pen(this.configuracion.colores.ColorBordeOtrasFormas, 2), objFiguraRedondeada);
        }

        #region mover el Formulario
        private void FrmSolicitaTarjeta_MouseDown(object sender, MouseEventArgs e)
        {
            // Acts only while drag is set. The form is moved so that the cursor keeps its offset
            // from the top-left corner: a cursor at (500, 300) with offsets (40, 10) gives Left
            // 460 and Top 290. The window is then clipped again.
            if (this.drag)
            {
                this.Top = Cursor.Position.Y - this.mousey;
                this.Left = Cursor.Position.X - this.mousex;

                this.FormBorderStyle = FormBorderStyle.None;
                System.Drawing.Drawing2D.GraphicsPath objFiguraRedonda = new System.Drawing.Drawing2D.GraphicsPath();

                objFiguraRedonda.StartFigure();
                objFiguraRedonda.AddArc(new Rectangle(0, 0, 15, 15), 180, 90); //Superior-Izquierda
                objFiguraRedonda.AddLine(15, 0, this.Width - 15, 0); //Borde superior
                objFiguraRedonda.AddArc(new Rectangle(this.Width - 15, 0, 15, 15), -90, 90);//Superior-Derecha
                objFiguraRedonda.AddLine(this.Width, 15, this.Width, this.Height - 15);//Borde derecho
                objFiguraRedonda.AddArc(new Rectangle(this.Width - 15, this.Height - 15, 15, 15), 0, 90);//Inferior-Derecha
                objFiguraRedonda.AddLine(this.Width - 15, this.Height, 15, this.Height);//Borde inferior
                objFiguraRedonda.AddArc(new Rectangle(0, this.Height - 15, 15, 15), 90, 90);//Inferior-Izquierda
                objFiguraRedonda.CloseFigure();


                this.Region = new System.Drawing.Region(objFiguraRedonda);
                this.BackColor = this.configuracion.colores.ColorBordeOtrasFormas;
            }
        }

        private void FrmSolicitaTarjeta_MouseUp(object sender, MouseEventArgs e)
        {
            // Ends any drag regardless of its state, then rebuilds the rounded region from the
            // current size and switches the background to the border color.
            this.drag = false;

            this.FormBorderStyle = FormBorderStyle.None;
            System.Drawing.Drawing2D.GraphicsPath objFiguraRedonda = new System.Drawing.Drawing2D.GraphicsPath();

            objFiguraRedonda.StartFigure();
            objFiguraRedonda.AddArc(new Rectangle(0, 0, 15, 15), 180, 90); //Superior-Izquierda
            objFiguraRedonda.AddLine(15, 0, this.Width - 15, 0); //Borde superior
            objFiguraRedonda.AddArc(new Rectangle(this.Width - 15, 0, 15, 15), -90, 90);//Superior-Derecha
            objFiguraRedonda.AddLine(this.Width, 15, this.Width, this.Height - 15);//Borde derecho
            objFiguraRedonda.AddArc(new Rectangle(this.Width - 15, this.Height - 15, 15, 15), 0, 90);//Inferior-Derecha
            objFiguraRedonda.AddLine(this.Width - 15, this.Height, 15, this.Height);//Borde inferior
            objFiguraRedonda.AddArc(new Rectangle(0, this.Height - 15, 15, 15), 90, 90);//Inferior-Izquierda
            objFiguraRedonda.CloseFigure();

            this.Region = new System.Drawing.Region(objFiguraRedonda);
            this.BackColor = this.configuracion.colores.ColorBordeOtrasFormas;
        }

        private void FrmSolicitaTarjeta_MouseMove(object sender, MouseEventArgs e)
        {
            // Same repositioning as MouseDown, repeated on every move event while drag is set, so
            // the window follows the cursor continuously.
            if (this.drag)
            {
                this.Top = Cursor.Position.Y - this.mousey;
                this.Left = Cursor.Position.X - this.mousex;

                this.FormBorderStyle = FormBorderStyle.None;
                System.Drawing.Drawing2D.GraphicsPath objFiguraRedonda = new System.Drawing.Drawing2D.GraphicsPath();

                objFiguraRedonda.StartFigure();
                objFiguraRedonda.AddArc(new Rectangle(0, 0, 15, 15), 180, 90); //Superior-Izquierda
                objFiguraRedonda.AddLine(15, 0, this.Width - 15, 0); //Borde superior
                objFiguraRedonda.AddArc(new Rectangle(this.Width - 15, 0, 15, 15), -90, 90);//Superior-Derecha
                objFiguraRedonda.AddLine(this.Width, 15, this.Width, this.Height - 15);//Borde derecho
                objFiguraRedonda.AddArc(new Rectangle(this.Width - 15, this.Height - 15, 15, 15), 0, 90);//Inferior-Derecha
                objFiguraRedonda.AddLine(this.Width - 15, this.Height, 15, this.Height);//Borde inferior
                objFiguraRedonda.AddArc(new Rectangle(0, this.Height - 15, 15, 15), 90, 90);//Inferior-Izquierda
                objFiguraRedonda.CloseFigure();

                this.Region = new System.Drawing.Region(objFiguraRedonda);
                this.BackColor = this.configuracion.colores.ColorBordeOtrasFormas;
            }
        }
        #endregion

        #region Botones Pantalla
        private void Bn_Salir_Click(object sender, EventArgs e)
        {
            // Clearing _socio makes Ejecutar return null, which the caller can tell apart from a
            // failed lookup that carries Msg_Error.
            _socio = null;
            Close();
        }

        private void Bn_Consultar_Click(object sender, EventArgs e)
        {
            // An empty box skips the request and only closes the form, leaving _socio unchanged.
            if (txtTarjeta.Text != "")
            {
                string result = "";
                // Encryption runs before the try block, so an exception from it is not turned into
                // Msg_Error.
                string tarjeta = EncriptarAES(txtTarjeta.Text, Valor_Llave_AES);

                try
                {
                    // Request body built by hand: pSocio_Id is fixed to "0" and the email,
                    // identification and phone fields are sent empty, so only the token, ids, card
                    // type and encrypted card carry values. The numeric ids are sent as quoted
                    // strings.
                    string data = "{\"pConexion\":\"" + _Token + "\"," +
                                  "\"pEmp_Id\":\"" + _Emp_Id + "\"," +
                                  "\"pSocio_Id\":\"0\"," +
                                  "\"pSocio_Tipo_Tarjeta\":\"" + _Tipo_Tarjeta + "\"," +
                                  "\"pSocio_Tarjeta\":\"" + tarjeta + "\"," +
                                  "\"pSocio_Correo\":\"" + "" + "\"," +
                                  "\"pSocio_Identificacion\":\"" + "" + "\"," +
                                  "\"pSocio_Telefono\":\"" + "" + "\"}";

                    WebRequest request = WebRequest.Create(_Url_Lealtad);
                    request.Method = "POST";
                    request.ContentType = "application/json";

                    // Disposing the writer also closes the request stream, and that has to happen
                    // before GetResponse sends the request.
                    using (StreamWriter sw = new StreamWriter(request.GetRequestStream()))
                    {
                        sw.Write(data);
                        sw.Flush();
                        sw.Close();
                    }

                    // GetResponse throws WebException for error status codes, so those requests
                    // end in the catch below, with the exception message as Msg_Error.
                    using (HttpWebResponse response = (HttpWebResponse)request.GetResponse())
                    {
                        using (Stream stream = response.GetResponseStream())
                        {
                            if (stream != null)
                            {
                                using (StreamReader reader = new StreamReader(stream))
                                {
                                    result = reader.ReadToEnd();
                                    // The reply is parsed as dynamic, so a missing or mistyped
                                    // property such as Exitoso or Datos throws at runtime and is
                                    // caught below.
                                    var consulta = JsonConvert.DeserializeObject<dynamic>(result);

                                    if ((bool)consulta.Exitoso)
                                    {
                                        _socio = new SocioDetalleModel();
                                        _socio.Socio_Id = consulta.Datos.Socio_Id;
                                        _socio.Socio_Nombre = consulta.Datos.Socio_Nombre;
                                        _socio.Tipo_Identificacion = consulta.Datos.Tipo_Identificacion;
                                        _socio.Identificacion_Id = consulta.Datos.Identificacion_Id;
                                        _socio.Socio_Correo = consulta.Datos.Socio_Correo;
                                        _socio.Socio_Telefono = consulta.Datos.Socio_Telefono;
                                        _socio.Socio_Telefono_Fijo = consulta.Datos.Socio_Telefono_Fijo;
                                        _socio.Socio_Fecha_Nacimiento = consulta.Datos.Socio_Fecha_Nacimiento;
                                        _socio.Socio_Filtro1 = consulta.Datos.Socio_Filtro1;
                                        _socio.Socio_Filtro2 = consulta.Datos.Socio_Filtro2;
                                        _socio.Socio_Filtro3 = consulta.Datos.Socio_Filtro3;
                                        _socio.Socio_Filtro4 = consulta.Datos.Socio_Filtro4;
                                        _socio.Socio_Filtro5 = consulta.Datos.Socio_Filtro5;
                                        _socio.Socio_Estado = consulta.Datos.Socio_Estado;

                                        _socio.Tarjetas = new List<TarjetaSocioModel>();
                                        int i = 0;
                                        // Copies every card in Datos.Tarjetas. With Count 3 the
                                        // loop runs for i = 0, 1 and 2; with Count 0 the list
                                        // stays empty.
                                        while (consulta.Datos.Tarjetas.Count - 1 >= i)
                                        {
                                            TarjetaSocioModel tarjetaSocio = new TarjetaSocioModel
                                            {
                                                Tarjeta_Tipo = consulta.Datos.Tarjetas[i].Tarjeta_Tipo,
                                                Tarjeta_Id = consulta.Datos.Tarjetas[i].Tarjeta_Id,
                                                Tarjeta_Principal = consulta.Datos.Tarjetas[i].Tarjeta_Principal,
                                                Tarjeta_Activa = consulta.Datos.Tarjetas[i].Tarjeta_Activa,
                                                Tarjeta_Disponible = consulta.Datos.Tarjetas[i].Tarjeta_Disponible,
                                                Tarjeta_Aplica_Validacion_Edad = consulta.Datos.Tarjetas[i].Tarjeta_Aplica_Validacion_Edad,
                                                Tarjeta_Edad_Minima_Permitida = consulta.Datos.Tarjetas[i].Tarjeta_Edad_Minima_Permitida
                                            };
                                            _socio.Tarjetas.Add(tarjetaSocio);
                                            i += 1;
                                        }

                                        // An empty Msg_Error is what marks a successful lookup for
                                        // the caller.
                                        _socio.Msg_Error = "";
                                    }
                                    else
                                    {
                                        if (_socio == null) _socio = new SocioDetalleModel();
                                        // The failure text is read from the lowercase mensaje
                                        // property; every other field of the model stays at its
                                        // default.
                                        _socio.Msg_Error = consulta.mensaje;
                                    }
                                }
                            }
                            else
                            {
                                // Covers a response that has no body stream, reporting it with a
                                // fixed not-found message.
                                if (_socio == null) _socio = new SocioDetalleModel();
                                _socio.Msg_Error = "ERR:El socio no fue encontrado";
                            }
                        }
                    }
                }
                catch(Exception ex)
                {
                    // Any failure from the network call, the JSON parse or the dynamic property
                    // reads ends here, so the caller receives the message instead of an exception.
                    if (_socio == null) _socio = new SocioDetalleModel();
                    _socio.Msg_Error = ex.Message;
                }
            }

            // Closes after one attempt whatever its outcome, so a failed lookup goes back to the
            // caller rather than letting the user retry in this form.
            Close();
        }

        /// <summary>
        /// Applies the configured text colors to top-level labels (other than one named lbltitulo,
        /// compared case-insensitively), text boxes and radio buttons. Buttons at the top level and
        /// inside pnl_Botones get the text color plus the hover and press background colors. The
        /// inner passes repeat once per top-level control and give the same colors each time.
        /// </summary>
        private void Cambiar_Formato_Pantalla()
        {
            foreach (Control item in this.Controls)
            {
                foreach (Control item2 in this.Controls)
                {
                    if (item2 is Label)
                    {
                        Label lbl = (Label)item2;
                        if (lbl.Name.ToLower() != "lbltitulo")
                            lbl.ForeColor = this.configuracion.colores.ColorLetraFondoOscuro;
                    }
                    if (item2 is TextBox)
                        item2.ForeColor = this.configuracion.colores.ColorLetraFondoClaro;
                    if (item2 is RadioButton)
                        item2.ForeColor = this.configuracion.colores.ColorLetraFondoOscuro;
                }

                if (item is Button)
                {
                    Button bn = (Button)item;
                    bn.ForeColor = this.configuracion.colores.ColorLetraFondoOscuro;
                    bn.FlatAppearance.MouseDownBackColor = this.configuracion.colores.ColorOtrasFormas;
                    bn.FlatAppearance.MouseOverBackColor = this.configuracion.colores.ColorOtrasFormas;
                }
                foreach (Control item2 in this.pnl_Botones.Controls)
                {
                    if (item2 is Button)
                    {
                        Button bn = (Button)item2;
                        bn.ForeColor = this.configuracion.colores.ColorLetraFondoOscuro;
                        bn.FlatAppearance.MouseDownBackColor = this.configuracion.colores.ColorOtrasFormas;
                        bn.FlatAppearance.MouseOverBackColor = this.configuracion.colores.ColorOtrasFormas;
                    }
                }
            }

        }
        #endregion

        private void Bn_Teclado_Click(object sender, EventArgs e)
        {
            // Delegates to TTecladoVirtual.StartOSK and leaves this form open, with _socio
            // untouched.
            TTecladoVirtual teclado = new TTecladoVirtual();
            teclado.StartOSK();
            return;
        }

        #region Metodos Auxiliares

        private string EncriptarAES(string pValor, string pLlave)
        {
            string valor = "";

            // The MD5 hash of the ASCII passphrase gives 16 bytes. They fill Key[0..15] and are
            // then copied again into Key[15..30], which overwrites byte 15 with the hash's first
            // byte and leaves Key[31] at zero. The result is the 32-byte key, so the cipher runs
            // as AES-256.
            RijndaelManaged objCrypt = new RijndaelManaged();
            MD5CryptoServiceProvider objMD5 = new MD5CryptoServiceProvider();
            byte[] Key = new byte[32];
            byte[] tmpKey;

            //extenderemos la llave para que le algoritmo no tenga un eror por la longitud de bits de la misma
            tmpKey = objMD5.ComputeHash(System.Text.Encoding.ASCII.GetBytes(pLlave));
            Array.Copy(tmpKey, 0, Key, 0, 16);
            Array.Copy(tmpKey, 0, Key, 15, 16);
            objCrypt.Key = Key;
            // ECB uses no IV, so equal input with the same passphrase always gives equal output.
            // The default PKCS7 padding rounds the data up to 16-byte blocks.
            objCrypt.Mode = CipherMode.ECB;

            ICryptoTransform encrypto = objCrypt.CreateEncryptor();
            // ASCII encoding turns every non-ASCII character into '?' before encryption.
            byte[] val = System.Text.Encoding.ASCII.GetBytes(pValor);

            // Worked size: a 16-digit card is 16 bytes, padding adds a full block to reach 32, and
            // Base64 of 32 bytes is 44 characters.
            valor = Convert.ToBase64String(encrypto.TransformFinalBlock(val, 0, val.Length));

            return valor;
        }
        #endregion

        /// <summary>
        /// KeyPreview is enabled in the designer, so these keys reach the form even while the text
        /// box has focus. F1 runs the lookup and Escape leaves; both pass null EventArgs, which
        /// neither handler reads.
        /// </summary>
        private void FrmSolicitaTarjeta_KeyDown(object sender, KeyEventArgs e)
        {
            if (e.KeyCode == Keys.F1) { Bn_Consultar_Click(Bn_Consultar, null); }
            if (e.KeyCode == Keys.Escape) { Bn_Salir_Click(Bn_Salir, null); }
        }
    }
}

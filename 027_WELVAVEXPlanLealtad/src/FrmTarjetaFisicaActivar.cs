/*
 * Runs a modal dialog that activates a physical loyalty card through two JSON POST calls. Ejecutar
 * stores the session values, then calls Cargar_Planes_Lealtad to fill the plan combo from the plan
 * service; the dialog opens only if that load succeeds. Activar_Tarjeta encrypts the typed card
 * number and posts it with the chosen plan to the card service. The card number reaches the caller
 * through _Tarjeta, which Ejecutar returns after the dialog closes. Load and Paint give the
 * borderless window rounded corners and an outline using colours from the shared TConfiguracion
 * instance.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using System.IO;
using System.Net;
using Newtonsoft.Json;
using System.Drawing.Drawing2D;
using WELVAVEX.PlanLealtad.Properties;

namespace WELVAVEX.PlanLealtad
{
    public partial class FrmTarjetaFisicaActivar : Form
    {

        /// <summary>
        /// The URLs, token and ids below are set only by Ejecutar and then reused to build the
        /// request bodies, so Ejecutar must run before any request is sent.
        /// </summary>
        private string _Url_Lealtad_Plan;
        private string _Url_Lealtad_Tarjeta;
        private string _Token;
        private int _Emp_Id;
        private int _Suc_Id;
        private int _Caja_Id;
        private string _Terminal;
        private string _Usuario;
        /// <summary>
        /// A value of 1 gives the "Monedero" title and any other value gives "Puntos"; the raw
        /// number is sent in both requests.
        /// </summary>
        private int _Tipo_Tarjeta;
        private TConfiguracion configuracion;

        //Llave generada para AES
        private const string Valor_Llave_AES = "AES_KEY_PLACEHOLDER";
        /// <summary>
        /// Result handed back by Ejecutar: empty when cancelled or never shown, and the typed card
        /// number after a successful activation.
        /// </summary>
        private string _Tarjeta;
        
        /// <summary>
        /// At this point configuracion is always null, so a new TConfiguracion is created, and its
        /// colours are set before Load and Paint read configuracion.colores.
        /// </summary>
        public FrmTarjetaFisicaActivar()
        {
            InitializeComponent();
            if (configuracion == null) configuracion = new TConfiguracion();        // creacion del la clase con las propiedades
            configuracion.Establecer_Colores();
        }

        /// <summary>
        /// Resets the result, stores the parameters, sets the title and loads the plans. If loading
        /// fails, an error has already been shown, ShowDialog is skipped and "" is returned.
        /// Otherwise the call blocks until the form closes and then returns _Tarjeta.
        /// </summary>
        public string Ejecutar(string pUrl_Lealtad_Plan, string pUrl_Lealtad_Tarjeta, string pToken, int pEmp_Id, int pTipo_Tarjeta, int pSuc_Id, int pCaja_Id, string pTerminal, string pUsuario)
        {
            _Tarjeta = "";
            _Url_Lealtad_Plan = pUrl_Lealtad_Plan;
            _Url_Lealtad_Tarjeta = pUrl_Lealtad_Tarjeta;
            _Token = pToken;
            _Emp_Id = pEmp_Id;
            _Suc_Id = pSuc_Id;
            _Caja_Id = pCaja_Id;
            _Terminal = pTerminal;
            _Usuario = pUsuario;
            _Tipo_Tarjeta = pTipo_Tarjeta;
            if (pTipo_Tarjeta == 1) lblTitulo.Text = "Activar Tarjeta Monedero"; else lblTitulo.Text = "Activar Tarjeta Puntos";
            if (Cargar_Planes_Lealtad()) ShowDialog();
            return _Tarjeta;
        }

        /// <summary>
        /// Recolours labels, text boxes and radio buttons placed directly on the form, and every
        /// button on the form and in pnl_Botones, using the configured colour set.
        /// </summary>
        private void Cambiar_Formato_Pantalla()
        {
            foreach (Control cntrol in this.Controls)
            {   // estable color de fuente y fondo
                foreach (Control c in this.Controls)
                {
                    if (c is Label)
                    {
                        Label lbl = (Label)c;
                        // The title is skipped so it keeps the white text that sits on the banner
                        // image.
                        if (lbl.Name.ToLower() != "lbltitulo") lbl.ForeColor = configuracion.colores.ColorLetraFondoOscuro;
                    }
                    if (c is TextBox) c.ForeColor = configuracion.colores.ColorLetraFondoClaro;
                    if (c is RadioButton) c.ForeColor = configuracion.colores.ColorLetraFondoOscuro;
                }
                if (cntrol is Button)
                {
                    Button btn = (Button)cntrol;
                    btn.ForeColor = configuracion.colores.ColorLetraFondoOscuro;
                    btn.FlatAppearance.MouseDownBackColor = configuracion.colores.ColorOtrasFormas;
                    btn.FlatAppearance.MouseOverBackColor = configuracion.colores.ColorOtrasFormas;
                }
                foreach (Control cntrol_1 in pnl_Botones.Controls)
                {   // panel de botones
                    if (cntrol_1 is Button)
                    {
                        Button btn = (Button)cntrol_1;
                        btn.ForeColor = configuracion.colores.ColorLetraFondoOscuro;
                        btn.FlatAppearance.MouseDownBackColor = configuracion.colores.ColorOtrasFormas;
                        btn.FlatAppearance.MouseOverBackColor = configuracion.colores.ColorOtrasFormas;
                    }
                }
            }
        }

        /// <summary>
        /// Returns true and sets pExito only when the service reports Exitoso. Every failure path
        /// shows a message and returns false without touching pExito, so btnActivar_Click checks
        /// pExito alone.
        /// </summary>
        private Boolean Activar_Tarjeta(ref Boolean pExito)
        {
            var json = "";
            // Only the encrypted form of the card number leaves the client; the plain text is kept
            // in _Tarjeta only after the service accepts it.
            var tarjeta_encriptada = configuracion.EncriptarAES(txtTarjeta.Text, Valor_Llave_AES);

            try
            {
                // Numeric values are sent as quoted strings. Terminal and user go through
                // JsonConvert.ToString, which adds the quotes and escapes the text. pPlan_Id is
                // the combo's SelectedValue, i.e. the Id string of the chosen PlanesList entry.
                string PoststringData = "{\"pConexion\":\"" + _Token + "\",\"pEmp_Id\":\"" + _Emp_Id + "\",\"pPlan_Id\":\"" + cmbPlanes.SelectedValue + "\",\"pTipo_Tarjeta\":\"" + _Tipo_Tarjeta + "\",\"pTarjeta\":\"" + tarjeta_encriptada +
                    "\",\"pFactura\":\"0\",\"pTerminal_Id\":" + JsonConvert.ToString(_Terminal ?? "") + ",\"pUsuario\":" + JsonConvert.ToString(_Usuario ?? "") + ",\"pNombre\":\"" + "\",\"pSaldo\":\"0\",\"pSuc_Id\":\"" + _Suc_Id + "\",\"pCaja_Id\":\"" + _Caja_Id + 
                    "\",\"pEnviar_Correo\":\"false\",\"pDF_Id\":\"" + "\"}";

                WebRequest request = WebRequest.Create(_Url_Lealtad_Tarjeta);
                request.Method = "POST";
                request.ContentType = "application/json";
                using (StreamWriter requestWriter = new StreamWriter(request.GetRequestStream()))
                {
                    requestWriter.Write(PoststringData);
                    requestWriter.Flush();
                    requestWriter.Close();
                }
                // GetResponse throws a WebException on non-success HTTP status, and that lands in
                // the catch below, so the user sees the exception text.
                using (var response = (HttpWebResponse)request.GetResponse())
                {
                    using (var stream = response.GetResponseStream())
                    {
                        if (stream != null)
                        {
                            using (var reader = new StreamReader(stream))
                            {
                                json = reader.ReadToEnd();
                                dynamic the_json = JsonConvert.DeserializeObject(json);
                                var resultado = new PlanModel();
                                // Casting a missing or null Exitoso to bool throws, and that is
                                // also reported through the catch.
                                if (!(bool)the_json.Exitoso)
                                {
                                    configuracion.ShowMessage(MensajeTipo.Warning, "Activar Tarjeta", the_json.Mensaje.ToString());
                                    return false;
                                }
                                _Tarjeta = txtTarjeta.Text;
                                pExito = true;
                            }
                        }
                        else
                        {
                            configuracion.ShowMessage(MensajeTipo.Warning, "Activar Tarjeta", "Se presento un error al intentar activar la tarjeta.");
                            _Tarjeta = "Se presento un error al intentar activar la tarjeta.";
                            return false;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                configuracion.ShowMessage(MensajeTipo.Errores, "Activar Tarjeta", ex.Message);
                return false;
            }
            return true;
        }

        /// <summary>
        /// Row type bound to cmbPlanes; Nombre is shown and Id becomes the value sent as pPlan_Id.
        /// </summary>
        private class PlanesList
        {
            public string Nombre { get; set; }
            public string Id { get; set; }
        }

        /// <summary>
        /// Posts token, company and card type, then binds the returned plans to the combo. It
        /// returns false, with a message already shown, when the service reports failure, no stream
        /// is returned, or any exception occurs. Ejecutar relies on that to decide whether to open
        /// the dialog.
        /// </summary>
        private Boolean Cargar_Planes_Lealtad()
        {
            var json = "";

            try
            {
                string PoststringData = "{\"pConexion\":\"" + _Token + "\",\"pEmp_Id\":\"" + _Emp_Id + "\",\"pTipo_Tarjeta\":\"" + _Tipo_Tarjeta + "\"}";
                WebRequest request = WebRequest.Create(_Url_Lealtad_Plan);
                request.Method = "POST";
                request.ContentType = "application/json";
                using (StreamWriter requestWriter = new StreamWriter(request.GetRequestStream()))
                {
                    requestWriter.Write(PoststringData);
                    requestWriter.Flush();
                    requestWriter.Close();
                }
                using (var response = (HttpWebResponse)request.GetResponse())
                {
                    using (var stream = response.GetResponseStream())
                    {
                        if (stream != null)
                        {
                            using (var reader = new StreamReader(stream))
                            {
                                json = reader.ReadToEnd();
                                dynamic the_json = JsonConvert.DeserializeObject(json);
                                var resultado = new PlanModel();
                                if ((bool)the_json.Exitoso)
                                {
                                    var planeslist = new System.Collections.Generic.List<PlanesList>();

                                    // Copies each Datos entry's Plan_Nombre and Plan_Id. An empty
                                    // Datos array still returns true and leaves the combo empty.
                                    for (int f = 0; f <= the_json.Datos.Count - 1; f++)
                                    {
                                        planeslist.Add(new PlanesList()
                                        {
                                            Nombre = the_json.Datos[f].Plan_Nombre,
                                            Id = the_json.Datos[f].Plan_Id
                                        });
                                    }
                                    // DisplayMember and ValueMember name PlanesList properties, so
                                    // renaming those properties breaks the combo text and
                                    // SelectedValue.
                                    cmbPlanes.DataSource = planeslist;
                                    cmbPlanes.DisplayMember = "Nombre";
                                    cmbPlanes.ValueMember = "Id";
                                }
                                else
                                {
                                    // A non-empty Mensaje is shown as is. Otherwise the fixed text
                                    // appears only when Datos is null; the method returns false
                                    // either way.
                                    if (the_json.Mensaje != "")
                                        configuracion.ShowMessage(MensajeTipo.Warning, "Activar Tarjeta", the_json.Mensaje);
                                    else if (the_json.Datos == null)
                                        configuracion.ShowMessage(MensajeTipo.Warning, "Activar Tarjeta", "No hay planes definidos que requieran activación física.");
                                    return false;
                                }
                            }
                        }
                        else
                        {
                            configuracion.ShowMessage(MensajeTipo.Warning, "Activar Tarjeta", "No hay planes definidos con este tipo de generación de tarjetas.");
                            return false;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                configuracion.ShowMessage(MensajeTipo.Errores, "Activar Tarjeta", ex.Message);
                return false;
            }
            return true;
        }

        /// <summary>
        /// Clips the window to a rectangle with 15-pixel arcs at each corner. For the 743-wide
        /// form, the top edge runs from x=15 to x=728 between the two upper arcs.
        /// </summary>
        private void FrmTarjetaFisicaActivar_Load(object sender, EventArgs e)
        {
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None;
            // establece forma de la pantalla
            GraphicsPath oPath = new GraphicsPath();
            oPath.StartFigure();
            oPath.AddArc(new Rectangle(0, 0, 15, 15), 180, 90);
            oPath.AddLine(15, 0, this.Width - 15, 0);
            oPath.AddArc(new Rectangle(this.Width - 15, 0, 15, 15), -90, 90);
            oPath.AddLine(this.Width, 15, this.Width, this.Height - 15);
            oPath.AddArc(new Rectangle(this.Width - 15, this.Height - 15, 15, 15), 0, 90);
            oPath.AddLine(this.Width - 15, this.Height, 15, this.Height);
            oPath.AddArc(new Rectangle(0, this.Height - 15, 15, 15), 90, 90);
            oPath.CloseFigure();
            this.Region = new Region(oPath);
            // Overrides the designer's grey with the configured form colour.
            this.BackColor = configuracion.colores.ColorOtrasFormas;
        }

        /// <summary>
        /// Rebuilds the same rounded path used in Load and strokes it with a 2-pixel pen, so the
        /// outline matches the clipped region.
        /// </summary>
        private void FrmTarjetaFisicaActivar_Paint(object sender, PaintEventArgs e)
        {   // pinta contorno de forma
            GraphicsPath oPath = new GraphicsPath();
            oPath.StartFigure();
            oPath.AddArc(new Rectangle(0, 0, 15, 15), 180, 90);
            oPath.AddLine(15, 0, this.Width - 15, 0);
            oPath.AddArc(new Rectangle(this.Width - 15, 0, 15, 15), -90, 90);
            oPath.AddLine(this.Width, 15, this.Width, this.Height - 15);
            oPath.AddArc(new Rectangle(this.Width - 15, this.Height - 15, 15, 15), 0, 90);
            oPath.AddLine(this.Width - 15, this.Height, 15, this.Height);
            oPath.AddArc(new Rectangle(0, this.Height - 15, 15, 15), 90, 90);
            oPath.CloseFigure();
            e.Graphics.DrawPath(new System.Drawing.Pen(configuracion.colores.ColorBordeOtrasFormas, 2), oPath);
        }

        /// <summary>
        /// KeyPreview is on, so these keys reach the form even while the text box or combo has
        /// focus. F1 or Enter starts activation and Escape leaves.
        /// </summary>
        private void FrmTarjetaFisicaActivar_KeyDown(object sender, KeyEventArgs e)
        {
            if (e.KeyCode == Keys.F1 || e.KeyCode == Keys.Enter)
                btnActivar_Click(btnActivar, null);
            if (e.KeyCode == Keys.Escape)
                Bn_Salir_Click(Bn_Salir, null);
        }

        /// <summary>
        /// Closes only on success; on failure the form stays open so the user can correct the
        /// number or plan.
        /// </summary>
        private void btnActivar_Click(object sender, EventArgs e)
        {
            var pExitoso = false;
            Activar_Tarjeta(ref  pExitoso);
            if (pExitoso) this.Close();
        }

        /// <summary>
        /// Clearing _Tarjeta makes Ejecutar return "" to signal cancellation.
        /// </summary>
        private void Bn_Salir_Click(object sender, EventArgs e)
        {
            _Tarjeta = "";
            this.Close();
        }

        /// <summary>
        /// Opens the on-screen keyboard and puts focus back on the card box so the keystrokes land
        /// there.
        /// </summary>
        private void Bn_Teclado_Click(object sender, EventArgs e)
        {
            TTecladoVirtual teclado = new TTecladoVirtual();
            teclado.StartOSK();
            ActiveControl = txtTarjeta;
        }
    }
}

/*
 * Shows a modal dialog for redeeming loyalty points for articles. It asks the loyalty service,
 * through TLealtad, for a redemption card and shows the member, the masked card number, the
 * available points and the totals. The articles appear in an owner-drawn list with images
 * downloaded over HTTP. Callers use only Ejecutar, which stores the connection data, queries and
 * fills the labels through Solicitar_Codigo_DF, then blocks in ShowDialog until F1/Facturar or
 * Escape/Salir closes the form. Load clips the form to a rounded shape and Paint draws a border
 * along the same outline.
 */
using WELVAVEX.PlanLealtad.Properties;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Net;
using System.Windows.Forms;
using ToolTip = System.Windows.Forms.ToolTip;

namespace WELVAVEX.PlanLealtad
{
    public class FrmDetalleArticulosCanje : Form
    {
        #region Variables
        TConfiguracion configuracion;
        TarjetaModel _Tarjeta_Puntos_Relacionada;
        TarjetaModel _Tarjeta_Puntos_Canje;

        private int _Suc_Id = 0;
        private int _Caja_Id = 0;
        private string _Terminal_Id = "";
        private int _Usuario_Id = 0;
        private string _Usuario = "";
        private string _Url_Imagenes;
        private string _Url_Lealtad;
        private string _Token;
        private int _Emp_Id;
        private bool _Facturar = false;
        private string _Moneda_Base_Symbol;

        /// <summary>
        /// Public so the caller can read the message of any exception caught in Ejecutar; it stays
        /// empty when nothing failed.
        /// </summary>
        public string _Msg_Error = "";

        #endregion

        #region Variables
        /// <summary>
        /// Articles taken from the queried card; Refrescar_Lista and the item count label read this
        /// list.
        /// </summary>
        private List<ArticuloCanjeModel> lstArticulos_Canje;
        #endregion

        #region Controles
        private System.ComponentModel.IContainer components = null;
        internal ImageList ListaImagenes;
        internal Button Bn_Facturar;
        internal Button Bn_Salir;
        internal ToolTip ToolTip;
        internal Panel Pn_BannerEnc;
        internal Label lblTitulo;
        internal Label Label26;
        internal Label lblSocioNombre;
        internal Label lblTarjetaId;
        internal Label label2;
        internal Label label1;
        internal Label lblDisponible;
        internal Label label5;
        internal Label lblItems;
        internal Label lblTotalPuntos;
        internal Label label7;
        internal Label lblTotalMonto;
        internal Label label9;
        internal ListBox ListaArt;
        internal Label label3;
        internal Label label4;
        internal Label label6;
        internal Label label8;
        #endregion

        #region Constructor
        public FrmDetalleArticulosCanje()
        {
            InitializeComponent();

            // * Colores 
            configuracion = new TConfiguracion();
            configuracion.Establecer_Colores();
        }
        #endregion

        #region Eventos del Formulario: Load, Paint, KeyDown
        /// <summary>
        /// Returns the card queried from the loyalty service once the dialog closes. It is null if
        /// the query returned null or the user left with Salir/Escape. If an exception is thrown,
        /// its message goes to _Msg_Error and whatever card was already assigned is returned.
        /// </summary>
        public TarjetaModel Ejecutar(string pUrl_Imagenes, string pUrl_Lealtad, string pToken, int pEmp_Id, int pSuc_Id, 
            int pCaja_Id, string pTerminal_Id, int pUsuario_Id, string pUsuario_Nombre, TarjetaModel pTarjetaPuntos, string pMoneda_Base_Symbol)
        {
            try
            {
                // Runs before the data is loaded; it only recolors controls, so it needs none of
                // the fields set below.
                Cambiar_Formato_Pantalla();
                
                _Facturar = false;
                _Url_Lealtad = pUrl_Lealtad;
                _Url_Imagenes = pUrl_Imagenes;
                _Token = pToken;
                _Emp_Id = pEmp_Id;
                _Suc_Id = pSuc_Id;
                _Caja_Id = pCaja_Id;
                _Terminal_Id = pTerminal_Id;
                _Usuario_Id = pUsuario_Id;
                // Builds the user key sent to the service as id, a pipe, then the name: 7 and
                // "admin" give "7|admin".
                _Usuario = _Usuario_Id.ToString() + "|" + pUsuario_Nombre;
                _Tarjeta_Puntos_Relacionada = pTarjetaPuntos;
                _Moneda_Base_Symbol = pMoneda_Base_Symbol;

                Solicitar_Codigo_DF();
                ActiveControl = Bn_Facturar;
                                
                // Blocks here until a button or key handler calls Close, so the return below sees
                // the final state of _Tarjeta_Puntos_Canje.
                ShowDialog();
            }
            catch (Exception Ex)
            {
                _Msg_Error = Ex.Message;
            }

            return _Tarjeta_Puntos_Canje;
        }

        /// <summary>
        /// Masks all but the last four characters with one asterisk each. "1234567890" (length 10)
        /// runs the loop for i = 0..5, giving six asterisks plus "7890". Input of four characters
        /// or fewer is returned unchanged.
        /// </summary>
        private string Ocultar_Dato_Tarjeta(string pFP_Info)
        {
            string lt_Value = "";
            int li_longitud = pFP_Info.Length;

            if (li_longitud <= 4)
                lt_Value = pFP_Info;
            else
            {
                for (int i = 0; i <= (li_longitud - 5); i++)
                    lt_Value = lt_Value + "*";

                lt_Value = lt_Value + pFP_Info.Substring(pFP_Info.Length - 4, 4);
            }

            return lt_Value;
        }
       
        /// <summary>
        /// Queries a type-3 card flagged as a redemption, with no article filter, then fills every
        /// data label. If the service returns null, the labels keep their design-time defaults and
        /// the list stays empty.
        /// </summary>
        private void Solicitar_Codigo_DF()
        {
            _Tarjeta_Puntos_Canje = new TLealtad().Consulta_Solicita_Tarjeta(_Url_Lealtad, _Token, _Emp_Id, _Suc_Id, _Caja_Id,
                _Terminal_Id, pTipo_Tarjeta: 3, pEsCanje: true, pEsCupon: false, pUsuario: _Usuario, 
                pArticulos: "", pEs_PV: true, pEs_FP: true);

            if (_Tarjeta_Puntos_Canje != null)
            {
                lblSocioNombre.Text = _Tarjeta_Puntos_Canje.Socio_Nombre;
                lblDisponible.Text = _Tarjeta_Puntos_Canje.Tarjeta_Disponible.ToString();
                lstArticulos_Canje = _Tarjeta_Puntos_Canje.Canje_Articulos;
                lblTarjetaId.Text = Ocultar_Dato_Tarjeta(_Tarjeta_Puntos_Canje.Tarjeta);
                lblItems.Text = lstArticulos_Canje.Count.ToString();

                // The format groups thousands: 12345 shows as "12,345" and 0 as "0".
                lblTotalPuntos.Text = _Tarjeta_Puntos_Canje.Puntos_Canjear.ToString("###,###,###0");
                // The currency symbol is prefixed directly: 1234.5 with "$" shows as "$1,234.50".
                lblTotalMonto.Text = _Moneda_Base_Symbol + _Tarjeta_Puntos_Canje.Puntos_Monto_Requerido_Canjear.ToString("###,###,##0.00");

                Refrescar_Lista();
            }
        }
       
        /// <summary>
        /// Each article is inserted at position 0, so the list shows them in reverse order with the
        /// last article on top. The list is not cleared first, so a second call would add
        /// duplicates.
        /// </summary>
        private void Refrescar_Lista()
        {
            for (int i = 0; i <= lstArticulos_Canje.Count - 1; i++)
                ListaArt.Items.Insert(0, lstArticulos_Canje[i]);
        }
      
        /// <summary>
        /// Only the form's direct controls are visited, so lblTitulo, which sits inside
        /// Pn_BannerEnc, keeps its white text regardless of the name check. lblDisponible is a
        /// direct Label, so this replaces its design-time SteelBlue color.
        /// </summary>
        private void Cambiar_Formato_Pantalla()
        {
            foreach (Control c in Controls)
            {
                foreach (Control c1 in Controls)
                {
                    if (c1 is Label)
                    {
                        Label _Etiqueta = (Label)c1;
                        if (_Etiqueta.Name.ToLower() != "lbltitulo")
                            _Etiqueta.ForeColor = configuracion.colores.ColorLetraFondoOscuro;
                    }

                    if (c1 is TextBox)
                        c1.ForeColor = configuracion.colores.ColorLetraFondoClaro;

                    if (c1 is RadioButton)
                        c1.ForeColor = configuracion.colores.ColorLetraFondoOscuro;
                }

                if (c is System.Windows.Forms.Button)
                {
                    System.Windows.Forms.Button _Boton = (System.Windows.Forms.Button)c;
                    _Boton.ForeColor = configuracion.colores.ColorLetraFondoOscuro;
                    _Boton.FlatAppearance.MouseDownBackColor = configuracion.colores.ColorOtrasFormas;
                    _Boton.FlatAppearance.MouseOverBackColor = configuracion.colores.ColorOtrasFormas;
                }
            }
        }

        private void Bn_Facturar_Click(object sender, EventArgs e)
        {
            _Facturar = true;
            Close();
        }

        private void Bn_Salir_Click(object sender, EventArgs e)
        {
            _Facturar = false;
            _Tarjeta_Puntos_Canje = null;
            this.Close();
        }

        /// <summary>
        /// KeyPreview is on, so these keys reach the form even when the list has focus. F1 triggers
        /// Facturar and Escape triggers Salir; the handlers ignore the null event args.
        /// </summary>
        private void FrmDetalleArticulosCanje_KeyDown(object sender, KeyEventArgs e)
        {
            if (e.KeyCode == Keys.F1) Bn_Facturar_Click(Bn_Facturar, null);
            if (e.KeyCode == Keys.Escape) Bn_Salir_Click(Bn_Salir, null);
        }

        /// <summary>
        /// Builds a rounded rectangle with 15-pixel arcs at each corner and makes it the window
        /// Region, so the corners are clipped. The size is read here once, so a later resize would
        /// not reshape the region.
        /// </summary>
        private void FrmDetalleArticulosCanje_Load(object sender, EventArgs e)
        {
            System.Drawing.Drawing2D.GraphicsPath GraphPath = new System.Drawing.Drawing2D.GraphicsPath();

            this.FormBorderStyle = FormBorderStyle.None;

            GraphPath.StartFigure();
            GraphPath.AddArc(new Rectangle(0, 0, 15, 15), 180, 90);
            GraphPath.AddLine(15, 0, this.Width - 15, 0);
            GraphPath.AddArc(new Rectangle(this.Width - 15, 0, 15, 15), -90, 90);
            GraphPath.AddLine(this.Width, 15, this.Width, this.Height - 15);
            GraphPath.AddArc(new Rectangle(this.Width - 15, this.Height - 15, 15, 15), 0, 90);
            GraphPath.AddLine(this.Width - 15, this.Height, 15, this.Height);
            GraphPath.AddArc(new Rectangle(0, this.Height - 15, 15, 15), 90, 90);
            GraphPath.CloseFigure();
            this.Region = new Region(GraphPath);

            this.BackColor = configuracion.colores.ColorOtrasFormas;
        }

        /// <summary>
        /// Redraws the same rounded outline as Load with a 2-pixel pen in the configured border
        /// color, so the clipped window gets a visible edge.
        /// </summary>
        private void FrmDetalleArticulosCanje_Paint(object sender, PaintEventArgs e)
        {
            System.Drawing.Drawing2D.GraphicsPath GraphPath = new System.Drawing.Drawing2D.GraphicsPath();

            GraphPath.StartFigure();
            GraphPath.AddArc(new Rectangle(0, 0, 15, 15), 180, 90);
            GraphPath.AddLine(15, 0, this.Width - 15, 0);
            GraphPath.AddArc(new Rectangle(this.Width - 15, 0, 15, 15), -90, 90);
            GraphPath.AddLine(this.Width, 15, this.Width, this.Height - 15);
            GraphPath.AddArc(new Rectangle(this.Width - 15, this.Height - 15, 15, 15), 0, 90);
            GraphPath.AddLine(this.Width - 15, this.Height, 15, this.Height);
            GraphPath.AddArc(new Rectangle(0, Height - 15, 15, 15), 90, 90);
            GraphPath.CloseFigure();
            e.Graphics.DrawPath(new Pen(configuracion.colores.ColorBordeOtrasFormas, 2.0f), GraphPath);
        }

        /// <summary>
        /// Returns a cell starting at pX and advances pX by its width, so successive calls lay
        /// columns left to right. Here they produce image 0–100, name 100–600, points 600–750 and
        /// amount 750–915.
        /// </summary>
        private Rectangle DibujarRect(ref int pX, int pY, int pWidth, int pHeight)
        {
            Rectangle _ItemRectangle = new System.Drawing.Rectangle(pX, pY, pWidth, pHeight);
            pX = pX + pWidth;
            return _ItemRectangle;
        }

        /// <summary>
        /// Paints one 100-pixel row, matching ListaArt.ItemHeight. A selected row is light blue,
        /// even rows are light gray and odd rows are white; then come the image, name, points and
        /// amount columns.
        /// </summary>
        private void ListaArt_DrawItem(object sender, DrawItemEventArgs e)
        {
            Rectangle _ItemRectangle;
            ArticuloCanjeModel _Articulo;
            int _Iy = 100;
            Font _Fuente = new System.Drawing.Font("Arial", 16);
            Font _Fuente2 = new System.Drawing.Font("Arial", 8, FontStyle.Bold);
            int _Ix;
            StringFormat _StrFormato = new StringFormat();
            _StrFormato.LineAlignment = StringAlignment.Center;
            StringFormat _StrFormatoDer = new StringFormat();
            _StrFormatoDer.LineAlignment = StringAlignment.Center;
            _StrFormatoDer.Alignment = StringAlignment.Far;

            // Guards against the index -1 that DrawItem can receive when there is no item to draw.
            if (e.Index > -1)
            {
                e.DrawBackground();
                _Articulo = (ArticuloCanjeModel)ListaArt.Items[e.Index];
                _ItemRectangle = new System.Drawing.Rectangle(e.Bounds.X, e.Bounds.Top, e.Bounds.Width, e.Bounds.Height);

                if ((e.State & DrawItemState.Selected) == DrawItemState.Selected)
                    e.Graphics.FillRectangle(new System.Drawing.SolidBrush(Color.LightBlue), _ItemRectangle);
                else if (e.Index % 2 == 0)
                    e.Graphics.FillRectangle(new System.Drawing.SolidBrush(Color.FromArgb(225, 225, 225)), _ItemRectangle);
                else
                    e.Graphics.FillRectangle(Brushes.White, _ItemRectangle);

                _Ix = 0;

                _ItemRectangle = DibujarRect(ref _Ix, e.Bounds.Y, 100, _Iy);

                string _Img = _Articulo.Imagen;
                string _Archivo_Url = "";

                if (_Img != "")
                {
                    // Requests the small variant of the image: "silla.png" becomes
                    // "silla_PEQ.png". Replace changes every dot, so "a.b.png" becomes
                    // "a_PEQ.b_PEQ.png".
                    _Img = _Img.Replace(".", "_PEQ.");
                    // The file name is appended with no separator, so _Url_Imagenes must already
                    // end in one.
                    _Archivo_Url = _Url_Imagenes + _Img;

                    try
                    {
                        // The image is downloaded synchronously on every repaint of each visible
                        // row. Any failure, whether network, HTTP or image decoding, falls to the
                        // catch and draws the placeholder.
                        using (System.Net.WebResponse _Respuesta = System.Net.WebRequest.Create(_Archivo_Url).GetResponse())
                        using (System.IO.Stream _Flujo = _Respuesta.GetResponseStream())
                        using (System.Drawing.Image _Imagen = System.Drawing.Image.FromStream(_Flujo))
                            e.Graphics.DrawImage(_Imagen, _ItemRectangle);
                    }
                    catch
                    {
                        e.Graphics.DrawImage(Resources.sinImagen, _ItemRectangle);
                    }
                }
                else
                {
                    e.Graphics.DrawImage(Resources.sinImagen, _ItemRectangle);
                }

                _ItemRectangle = DibujarRect(ref _Ix, e.Bounds.Y, 500, _Iy);
                e.Graphics.DrawString((_Articulo.Nombre.ToUpper()), _Fuente, Brushes.Black, _ItemRectangle, _StrFormato);
                
                _ItemRectangle = DibujarRect(ref _Ix, e.Bounds.Y, 150, _Iy);
                // Values below 10 are padded to two digits by this format: 5 shows as "05".
                e.Graphics.DrawString(_Articulo.Puntos.ToString("###,###,#00"), _Fuente, Brushes.Black, _ItemRectangle, _StrFormatoDer);

                _ItemRectangle = DibujarRect(ref _Ix, e.Bounds.Y, 165, _Iy);
                e.Graphics.DrawString(_Moneda_Base_Symbol + _Articulo.Monto.ToString("###,###,##0.00"), _Fuente, Brushes.Black, _ItemRectangle, _StrFormatoDer);

                e.DrawFocusRectangle();
            }

        }
       

        #endregion

        #region Diseño
        /// <summary>
        /// components owns the ImageList and ToolTip created with it in InitializeComponent, so
        /// disposing it releases both.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
                components.Dispose();

            base.Dispose(disposing);
        }

        /// <summary>
        /// A null text leaves the label's default text. The value labels created this way are
        /// filled later by Solicitar_Codigo_DF.
        /// </summary>
        private Label Crear_Etiqueta(string pNombre, string pTexto, Font pFuente, Point pUbicacion, Size pTamano, int pTabIndex, ContentAlignment pAlineacion)
        {
            Label _Etiqueta = new Label();
            _Etiqueta.BackColor = Color.Transparent;
            _Etiqueta.Font = pFuente;
            _Etiqueta.ImageAlign = ContentAlignment.TopLeft;
            _Etiqueta.Location = pUbicacion;
            _Etiqueta.Name = pNombre;
            _Etiqueta.Size = pTamano;
            _Etiqueta.TabIndex = pTabIndex;
            if (pTexto != null)
                _Etiqueta.Text = pTexto;
            _Etiqueta.TextAlign = pAlineacion;
            return _Etiqueta;
        }

        /// <summary>
        /// Makes a 55x55 flat, borderless button that takes its icon from ListaImagenes by index,
        /// with the text at the bottom. TabStop is off, so the keyboard reaches these actions
        /// through F1 and Escape in the form's KeyDown.
        /// </summary>
        private void Configurar_Boton(Button pBoton, string pNombre, string pTexto, string pTag, int pImageIndex, Point pUbicacion, int pTabIndex)
        {
            pBoton.FlatAppearance.BorderSize = 0;
            pBoton.FlatAppearance.MouseOverBackColor = Color.Transparent;
            pBoton.FlatStyle = FlatStyle.Flat;
            pBoton.ForeColor = Color.Black;
            pBoton.ImageAlign = ContentAlignment.TopCenter;
            pBoton.ImageIndex = pImageIndex;
            pBoton.ImageList = ListaImagenes;
            pBoton.ImeMode = ImeMode.NoControl;
            pBoton.Location = pUbicacion;
            pBoton.Name = pNombre;
            pBoton.Size = new Size(55, 55);
            pBoton.TabIndex = pTabIndex;
            pBoton.TabStop = false;
            pBoton.Tag = pTag;
            pBoton.Text = pTexto;
            pBoton.TextAlign = ContentAlignment.BottomCenter;
        }

        /// <summary>
        /// Builds every control in code. Key names are assigned by position to the images in the
        /// resource stream, so index 0 is "F1.png" for Facturar and index 25 is "Ro_ESC.png" for
        /// Salir. KeyPreview and the Load, Paint and KeyDown handlers are wired at the end.
        /// </summary>
        private void InitializeComponent()
        {
            components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(FrmDetalleArticulosCanje));
            ListaImagenes = new ImageList(components);
            ToolTip = new ToolTip(components);
            Bn_Facturar = new Button();
            Bn_Salir = new Button();
            Pn_BannerEnc = new Panel();
            lblTitulo = new Label();
            ListaArt = new ListBox();

            Pn_BannerEnc.SuspendLayout();
            this.SuspendLayout();

            // * Imagenes de los botones
            ListaImagenes.ImageStream = (ImageListStreamer)resources.GetObject("ListaImagenes.ImageStream");
            ListaImagenes.TransparentColor = Color.Transparent;
            string[] _Claves = new string[]
            {
                "F1.png", "F2.png", "F3.png", "F4.png", "F5.png", "F6.png", "F7.png", "F8.png", "F9.png", "F10.png", "F11.png", "F12.png", "ESC.png",
                "Ro_F1.png", "Ro_F2.png", "Ro_F3.png", "Ro_F4.png", "Ro_F5.png", "Ro_F6.png", "Ro_F7.png", "Ro_F8.png", "Ro_F9.png", "Ro_F10.png", "Ro_F11.png", "Ro_F12.png", "Ro_ESC.png",
                "Ve_F1.png", "Ve_F2.png", "Ve_F3.png", "Ve_F4.png", "Ve_F5.png", "Ve_F6.png", "Ve_F7.png", "Ve_F8.png", "Ve_F9.png", "Ve_F10.png", "Ve_F11.png", "Ve_F12.png", "Ve_ESC.png",
                "Boton_Check.png", "Boton_Check.png", "Boton_Check.png",
                "Boton_Teclado.png", "Boton_Teclado.png", "Boton_Teclado.png",
                "Boton_Buscar.png", "Boton_Buscar.png", "Boton_Buscar.png",
                "Regresar.png", "Regresar.png", "Regresar.png",
                "Boton_Imprimir.png", "Boton_Imprimir.png", "Boton_Imprimir.png"
            };
            for (int i = 0; i < _Claves.Length; i++)
                ListaImagenes.Images.SetKeyName(i, _Claves[i]);

            // * Botones
            Configurar_Boton(Bn_Facturar, "Bn_Facturar", "Facturar", "F2", 0, new Point(873, 559), 228);
            Bn_Facturar.Click += new EventHandler(Bn_Facturar_Click);

            Configurar_Boton(Bn_Salir, "Bn_Salir", "Salir", "ESC", 25, new Point(934, 559), 229);
            Bn_Salir.Click += new EventHandler(Bn_Salir_Click);

            // * Encabezado
            Pn_BannerEnc.BackgroundImage = Resources.Banner_Encabezado_1000x56;
            Pn_BannerEnc.Controls.Add(lblTitulo);
            Pn_BannerEnc.Dock = DockStyle.Top;
            Pn_BannerEnc.Location = new Point(0, 0);
            Pn_BannerEnc.Name = "Pn_BannerEnc";
            Pn_BannerEnc.Size = new Size(1000, 55);
            Pn_BannerEnc.TabIndex = 282;

            lblTitulo.BackColor = Color.Transparent;
            lblTitulo.Font = new Font("Microsoft Sans Serif", 18f, FontStyle.Bold);
            lblTitulo.ForeColor = Color.White;
            lblTitulo.ImeMode = ImeMode.NoControl;
            lblTitulo.Location = new Point(470, 7);
            lblTitulo.Name = "lblTitulo";
            lblTitulo.Size = new Size(520, 40);
            lblTitulo.TabIndex = 0;
            lblTitulo.Text = "Canjear Puntos por Artículos";
            lblTitulo.TextAlign = ContentAlignment.MiddleRight;

            // * Datos del socio
            Label26 = Crear_Etiqueta("Label26", "Socio:", new Font("Verdana", 15f), new Point(10, 63), new Size(88, 35), 283, ContentAlignment.MiddleLeft);
            lblSocioNombre = Crear_Etiqueta("lblSocioNombre", null, new Font("Verdana", 15f), new Point(113, 63), new Size(451, 35), 284, ContentAlignment.MiddleLeft);
            lblTarjetaId = Crear_Etiqueta("lblTarjetaId", null, new Font("Verdana", 15f), new Point(113, 98), new Size(451, 35), 286, ContentAlignment.MiddleLeft);
            label2 = Crear_Etiqueta("label2", "Tarjeta:", new Font("Verdana", 15f), new Point(10, 98), new Size(97, 35), 285, ContentAlignment.MiddleLeft);
            label1 = Crear_Etiqueta("label1", "Puntos Disponibles:", new Font("Verdana", 15f), new Point(10, 132), new Size(219, 35), 287, ContentAlignment.MiddleLeft);
            lblDisponible = Crear_Etiqueta("lblDisponible", "0", new Font("Verdana", 18f, FontStyle.Bold), new Point(236, 132), new Size(130, 35), 288, ContentAlignment.BottomLeft);
            lblDisponible.ForeColor = Color.SteelBlue;

            // * Totales
            label5 = Crear_Etiqueta("label5", "Ítems a Canjear:", new Font("Verdana", 15f), new Point(660, 63), new Size(224, 35), 289, ContentAlignment.MiddleLeft);
            lblItems = Crear_Etiqueta("lblItems", "0", new Font("Verdana", 15f), new Point(853, 63), new Size(136, 35), 290, ContentAlignment.MiddleRight);
            lblTotalPuntos = Crear_Etiqueta("lblTotalPuntos", "0", new Font("Verdana", 15f), new Point(853, 98), new Size(136, 35), 292, ContentAlignment.MiddleRight);
            label7 = Crear_Etiqueta("label7", "Puntos a Canjear:", new Font("Verdana", 15f), new Point(660, 98), new Size(224, 35), 291, ContentAlignment.MiddleLeft);
            lblTotalMonto = Crear_Etiqueta("lblTotalMonto", "0.00", new Font("Verdana", 15f), new Point(854, 132), new Size(135, 35), 294, ContentAlignment.MiddleRight);
            label9 = Crear_Etiqueta("label9", "Monto Requerido:", new Font("Verdana", 15f), new Point(660, 132), new Size(249, 35), 293, ContentAlignment.MiddleLeft);

            // * Lista de articulos
            ListaArt.BorderStyle = BorderStyle.None;
            ListaArt.DrawMode = DrawMode.OwnerDrawFixed;
            ListaArt.FormattingEnabled = true;
            ListaArt.ItemHeight = 100;
            ListaArt.Location = new Point(27, 252);
            ListaArt.Margin = new Padding(2);
            ListaArt.Name = "ListaArt";
            ListaArt.Size = new Size(962, 300);
            ListaArt.TabIndex = 295;
            ListaArt.DrawItem += new DrawItemEventHandler(ListaArt_DrawItem);

            // * Encabezados de la lista
            label3 = Crear_Etiqueta("label3", "PRODUCTO", new Font("Verdana", 14f), new Point(11, 205), new Size(131, 35), 297, ContentAlignment.MiddleCenter);
            label4 = Crear_Etiqueta("label4", "DESCRIPCIÓN", new Font("Verdana", 14f), new Point(141, 205), new Size(411, 35), 298, ContentAlignment.MiddleLeft);
            label6 = Crear_Etiqueta("label6", "PUNTOS", new Font("Verdana", 14f), new Point(649, 205), new Size(123, 35), 299, ContentAlignment.MiddleRight);
            label8 = Crear_Etiqueta("label8", "MONTO", new Font("Verdana", 14f), new Point(812, 205), new Size(139, 35), 300, ContentAlignment.MiddleRight);

            // * Formulario
            this.AutoScaleDimensions = new SizeF(6f, 13f);
            this.AutoScaleMode = AutoScaleMode.Font;
            this.BackColor = Color.White;
            this.ClientSize = new Size(1000, 626);
            this.Controls.Add(label8);
            this.Controls.Add(label6);
            this.Controls.Add(label4);
            this.Controls.Add(label3);
            this.Controls.Add(ListaArt);
            this.Controls.Add(lblTotalMonto);
            this.Controls.Add(label9);
            this.Controls.Add(lblTotalPuntos);
            this.Controls.Add(label7);
            this.Controls.Add(lblItems);
            this.Controls.Add(label5);
            this.Controls.Add(lblDisponible);
            this.Controls.Add(label1);
            this.Controls.Add(lblTarjetaId);
            this.Controls.Add(label2);
            this.Controls.Add(lblSocioNombre);
            this.Controls.Add(Label26);
            this.Controls.Add(Pn_BannerEnc);
            this.Controls.Add(Bn_Facturar);
            this.Controls.Add(Bn_Salir);
            this.FormBorderStyle = FormBorderStyle.None;
            this.Icon = (Icon)resources.GetObject("$this.Icon");
            this.KeyPreview = true;
            this.Margin = new Padding(2);
            this.Name = "FrmDetalleArticulosCanje";
            this.StartPosition = FormStartPosition.CenterScreen;
            this.Text = "Canjear Puntos por Artículos";
            this.Load += new EventHandler(FrmDetalleArticulosCanje_Load);
            this.Paint += new PaintEventHandler(FrmDetalleArticulosCanje_Paint);
            this.KeyDown += new KeyEventHandler(FrmDetalleArticulosCanje_KeyDown);

            Pn_BannerEnc.ResumeLayout(false);
            this.ResumeLayout(false);
        }
        #endregion
    }
}

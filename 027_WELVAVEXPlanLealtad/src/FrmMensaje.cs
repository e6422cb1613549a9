/*
 * Shows a modal, borderless message box with one of four icons, a title and read-only text, and
 * reports whether the user confirmed. Ejecutar picks the icon, adds Spanish question marks to
 * questions, starts a one-second timer and blocks in ShowDialog. The timer drains the progress bar
 * and closes the dialog as a cancel when its count runs out. Bn_Ok_Click and Bn_Salir_Click are
 * the only code here that closes the form, and they set the _Salir flag that Ejecutar turns into
 * Ok or Cancel afterward.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace WELVAVEX.PlanLealtad
{
    public class FrmMensaje : Form
    {
        /// <summary>
        /// Variables de formulario.
        /// </summary>
        bool _Salir = false;

        bool drag = false;

        /// <summary>
        /// varibales de posicionamiento de mouse
        /// </summary>
        int mousex = 0;

        /// <summary>
        /// variables de posicionamiento de mouse
        /// </summary>
        int mousey = 0;

        /// <summary>
        /// Size the Load handler forces on the form, overriding the designer's client size; the
        /// rounded clip path is built from these bounds.
        /// </summary>
        const int _Largo = 620; 
        const int _Alto = 265; 
        /// <summary>
        /// Diameter of each corner arc, so each corner is rounded with a 7.5 pixel radius.
        /// </summary>
        const int _FormasCurvaBorde = 15;
        /// <summary>
        /// timerCount counts ticks since the countdown started; timerCountTotal is the count at
        /// which the dialog closes itself, set to 20 by CloseMsgTimer.
        /// </summary>
        int timerCount = 0, timerCountTotal = 0;
        internal System.Windows.Forms.Button Bn_Ok;
        internal System.Windows.Forms.ImageList ListaImagenes;
        internal System.Windows.Forms.Button Bn_Salir;
        internal PictureBox Im_Error;
        internal TextBox Txt_Mensaje;
        internal PictureBox Im_Warning;
        internal PictureBox Im_Info;
        internal PictureBox Im_Question;
        internal Label LblTitulo;
        internal Panel Pn_Encabezado;
        internal Timer TimerMsg;
        internal ProgressBar ProgressBar1;

        /// <summary>
        /// constructor de formulario
        /// </summary>
        public FrmMensaje()
        {
            InitializeComponent();
        }

        /// <summary>
        /// funcion para mostrar mensaje 
        /// </summary>
        /// <param name="pTipo"></param>
        /// <param name="pTitulo"></param>
        /// <param name="pMensaje"></param>
        /// <returns> si el usuario seleccion aceptar o cancelar </returns>
        public MensajeResult Ejecutar(MensajeTipo pTipo, string pTitulo, string pMensaje)
        {
            // All four icons sit at the same point in the panel, so at most one is shown; Ok only
            // appears for questions, leaving other types with just the cancel button.
            Im_Error.Visible = pTipo == MensajeTipo.Errores;
            Im_Info.Visible = pTipo == MensajeTipo.Information;
            Im_Warning.Visible = pTipo == MensajeTipo.Warning;
            Im_Question.Visible = pTipo == MensajeTipo.Question;
            Bn_Ok.Visible = pTipo == MensajeTipo.Question;

            if (pTipo == MensajeTipo.Question)
            {
                // Marks are added only where missing: "Guardar" becomes " ¿ Guardar ? ", while
                // text already holding both marks is kept as is. pMensaje must not be null for
                // questions, since IndexOf is called on it.
                if (pMensaje.IndexOf("?") == -1)
                    pMensaje = pMensaje + " ? ";
                if (pMensaje.IndexOf("¿") == -1)
                    pMensaje = " ¿ " + pMensaje;
            }

            Txt_Mensaje.Text = pMensaje;
            LblTitulo.Text = pTitulo;
            this.Text = pTitulo;
            this.ActiveControl = Bn_Ok;
            // The countdown starts before ShowDialog, which blocks until Close; the WinForms timer
            // still ticks through the modal message loop.
            CloseMsgTimer();
            this.ShowDialog();
            // Stops the countdown once the dialog has closed, whether a button, a key or the
            // timeout closed it.
            TimerMsg.Enabled = false;
            if (_Salir)
                return MensajeResult.Ok;
            else
                return MensajeResult.Cancel;
        }

        /// <summary>
        /// timer para esconder mesnaje
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void TimerMsg_Tick(object sender, EventArgs e)
        {
            // Each tick drains 100 / timerCountTotal, so 5 per second with a total of 20, and the
            // bar reaches 0 on the 20th tick.
            if (ProgressBar1.Value != 0)
            {
                ProgressBar1.Value -= (100 / timerCountTotal);
            }
            // timerCount is 0 on the first tick, so the close happens on the 21st tick, about 21
            // seconds after showing; going through Bn_Salir_Click makes a timeout return Cancel.
            if(timerCount == timerCountTotal)
            {
                ProgressBar1.Value = 0;
                Bn_Salir_Click(Bn_Salir, null);
            }
            timerCount++;
        }

        /// <summary>
        /// funcion para control de cierre de mensaje
        /// </summary>
        void CloseMsgTimer()
        {
            try
            {
                // 20 ticks of 1000 ms, with the bar starting full at 100 so it empties by 5 per
                // tick.
                timerCountTotal = 20;
                ProgressBar1.Minimum = 0;
                ProgressBar1.Maximum = 100;
                ProgressBar1.Value = 100;
                TimerMsg.Enabled = true;
                TimerMsg.Interval = 1000;                
            } catch
            {
                TimerMsg.Interval = 10000;
            }
        }

        /// <summary>
        /// load de forms
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void FrmMensaje_Load(object sender, EventArgs e)
        {
            // Resizes before building the path, since the path reads Width and Height; anything
            // outside the resulting region is neither painted nor receives mouse input.
            this.FormBorderStyle = FormBorderStyle.None;
            this.Height = _Alto;
            this.Width = _Largo;
            System.Drawing.Drawing2D.GraphicsPath FormPath;
            FormPath = new System.Drawing.Drawing2D.GraphicsPath();

            FormPath.StartFigure();
            // Four corner arcs joined by straight edges, traced clockwise from the top left;
            // CloseFigure joins the last arc back to the first.
            FormPath.AddArc(new Rectangle(0, 0, _FormasCurvaBorde, _FormasCurvaBorde), 180, 90); //top left corner
            FormPath.AddLine(_FormasCurvaBorde, 0, this.Width - _FormasCurvaBorde, 0); //top border
            FormPath.AddArc(new Rectangle(this.Width - _FormasCurvaBorde, 0, _FormasCurvaBorde, _FormasCurvaBorde), -90, 90); //top right corner
            FormPath.AddLine(this.Width, _FormasCurvaBorde, this.Width, this.Height - _FormasCurvaBorde);//right border
            FormPath.AddArc(new Rectangle(this.Width - _FormasCurvaBorde, this.Height - _FormasCurvaBorde, _FormasCurvaBorde, _FormasCurvaBorde), 0, 90); //bottom right corner
            FormPath.AddLine(this.Width - _FormasCurvaBorde, this.Height, _FormasCurvaBorde, this.Height); //bottom border
            FormPath.AddArc(new Rectangle(0, this.Height - _FormasCurvaBorde, _FormasCurvaBorde, _FormasCurvaBorde), 90, 90); //bottom left corner
            FormPath.CloseFigure();
            this.Region = new Region(FormPath);
        }

        /// <summary>
        /// evento de presion de boton ok 
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void Bn_Ok_Click(object sender, EventArgs e)
        {
            // Marks confirmation before closing, so Ejecutar returns Ok.
            _Salir = true;
            this.Close();
        }

        /// <summary>
        /// evento bn salir
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void Bn_Salir_Click(object sender, EventArgs e)
        {
            // Shared by the cancel button, the Escape key, Enter on non-questions and the timeout;
            // each of these yields Cancel.
            _Salir = false;
            this.Close();
        }

        /// <summary>
        /// evento tecaldo presionado
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void Bn_Salir_KeyDown(object sender, KeyEventArgs e)
        {
            // Runs only while Bn_Salir has focus. Enter confirms when Ok is visible, that is for
            // questions, and cancels for every other type; Escape always cancels.
            if (e.KeyCode == Keys.Return)
            {
                if ((Bn_Ok.Visible))
                    Bn_Ok_Click(Bn_Ok, null);
                else
                    Bn_Salir_Click(Bn_Salir, null);
            }
            if (e.KeyCode == Keys.Escape)
            {
                Bn_Salir_Click(Bn_Salir, null);
            }
        }

        /// <summary>
        /// desactiva formulario
        /// </summary>
        /// <param name="disposing"></param>
        protected override void Dispose(bool disposing)
        {
            // components owns the image list and the timer, so disposing it releases both.
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// obtener componentes
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        /// <summary>
        /// inicializar componentes
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(FrmMensaje));
            this.ListaImagenes = new System.Windows.Forms.ImageList(this.components);
            this.Txt_Mensaje = new System.Windows.Forms.TextBox();
            this.LblTitulo = new System.Windows.Forms.Label();
            this.Pn_Encabezado = new System.Windows.Forms.Panel();
            this.Im_Error = new System.Windows.Forms.PictureBox();
            this.Im_Warning = new System.Windows.Forms.PictureBox();
            this.Im_Info = new System.Windows.Forms.PictureBox();
            this.Im_Question = new System.Windows.Forms.PictureBox();
            this.TimerMsg = new System.Windows.Forms.Timer(this.components);
            this.ProgressBar1 = new System.Windows.Forms.ProgressBar();
            this.Bn_Ok = new System.Windows.Forms.Button();
            this.Bn_Salir = new System.Windows.Forms.Button();
            this.Pn_Encabezado.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.Im_Error)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.Im_Warning)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.Im_Info)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.Im_Question)).BeginInit();
            this.SuspendLayout();
            // 
            // ListaImagenes
            // 
            this.ListaImagenes.ImageStream = ((System.Windows.Forms.ImageListStreamer)(resources.GetObject("ListaImagenes.ImageStream")));
            this.ListaImagenes.TransparentColor = System.Drawing.Color.Transparent;
            this.ListaImagenes.Images.SetKeyName(0, "F1.png");
            this.ListaImagenes.Images.SetKeyName(1, "F2.png");
            this.ListaImagenes.Images.SetKeyName(2, "F3.png");
            this.ListaImagenes.Images.SetKeyName(3, "F4.png");
            this.ListaImagenes.Images.SetKeyName(4, "F5.png");
            this.ListaImagenes.Images.SetKeyName(5, "F6.png");
            this.ListaImagenes.Images.SetKeyName(6, "F7.png");
            this.ListaImagenes.Images.SetKeyName(7, "F8.png");
            this.ListaImagenes.Images.SetKeyName(8, "F9.png");
            this.ListaImagenes.Images.SetKeyName(9, "F11.png");
            this.ListaImagenes.Images.SetKeyName(10, "F10.png");
            this.ListaImagenes.Images.SetKeyName(11, "F12.png");
            this.ListaImagenes.Images.SetKeyName(12, "ESC.png");
            this.ListaImagenes.Images.SetKeyName(13, "Ro_F1.png");
            this.ListaImagenes.Images.SetKeyName(14, "Ro_F2.png");
            this.ListaImagenes.Images.SetKeyName(15, "Ro_F3.png");
            this.ListaImagenes.Images.SetKeyName(16, "Ro_F4.png");
            this.ListaImagenes.Images.SetKeyName(17, "Ro_F5.png");
            this.ListaImagenes.Images.SetKeyName(18, "Ro_F6.png");
            this.ListaImagenes.Images.SetKeyName(19, "Ro_F7.png");
            this.ListaImagenes.Images.SetKeyName(20, "Ro_F8.png");
            this.ListaImagenes.Images.SetKeyName(21, "Ro_F9.png");
            this.ListaImagenes.Images.SetKeyName(22, "Ro_F10.png");
            this.ListaImagenes.Images.SetKeyName(23, "Ro_F11.png");
            this.ListaImagenes.Images.SetKeyName(24, "Ro_F12.png");
            this.ListaImagenes.Images.SetKeyName(25, "Ro_ESC.png");
            this.ListaImagenes.Images.SetKeyName(26, "Ve_F1.png");
            this.ListaImagenes.Images.SetKeyName(27, "Ve_F2.png");
            this.ListaImagenes.Images.SetKeyName(28, "Ve_F3.png");
            this.ListaImagenes.Images.SetKeyName(29, "Ve_F4.png");
            this.ListaImagenes.Images.SetKeyName(30, "Ve_F5.png");
            this.ListaImagenes.Images.SetKeyName(31, "Ve_F6.png");
            this.ListaImagenes.Images.SetKeyName(32, "Ve_F7.png");
            this.ListaImagenes.Images.SetKeyName(33, "Ve_F8.png");
            this.ListaImagenes.Images.SetKeyName(34, "Ve_F9.png");
            this.ListaImagenes.Images.SetKeyName(35, "Ve_F10.png");
            this.ListaImagenes.Images.SetKeyName(36, "Ve_F11.png");
            this.ListaImagenes.Images.SetKeyName(37, "Ve_F12.png");
            this.ListaImagenes.Images.SetKeyName(38, "Ve_ESC.png");
            this.ListaImagenes.Images.SetKeyName(39, "Boton_Check.png");
            this.ListaImagenes.Images.SetKeyName(40, "Boton_Check.png");
            this.ListaImagenes.Images.SetKeyName(41, "Boton_Check.png");
            this.ListaImagenes.Images.SetKeyName(42, "Boton_Teclado.png");
            this.ListaImagenes.Images.SetKeyName(43, "Boton_Teclado.png");
            this.ListaImagenes.Images.SetKeyName(44, "Boton_Teclado.png");
            this.ListaImagenes.Images.SetKeyName(45, "Boton_Buscar.png");
            // 
            // Txt_Mensaje
            // 
            this.Txt_Mensaje.BackColor = System.Drawing.Color.White;
            this.Txt_Mensaje.BorderStyle = System.Windows.Forms.BorderStyle.None;
            this.Txt_Mensaje.Font = new System.Drawing.Font("Verdana", 11F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.Txt_Mensaje.Location = new System.Drawing.Point(75, 4);
            this.Txt_Mensaje.Margin = new System.Windows.Forms.Padding(4);
            this.Txt_Mensaje.Multiline = true;
            this.Txt_Mensaje.Name = "Txt_Mensaje";
            this.Txt_Mensaje.ReadOnly = true;
            this.Txt_Mensaje.Size = new System.Drawing.Size(663, 176);
            this.Txt_Mensaje.TabIndex = 117;
            this.Txt_Mensaje.Text = "¿  Desea aplicar la orden de pedido # 1000  ?";
            // 
            // LblTitulo
            // 
            this.LblTitulo.BackColor = System.Drawing.Color.Transparent;
            this.LblTitulo.Font = new System.Drawing.Font("Microsoft Sans Serif", 14.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.LblTitulo.ImeMode = System.Windows.Forms.ImeMode.NoControl;
            this.LblTitulo.Location = new System.Drawing.Point(17, 12);
            this.LblTitulo.Margin = new System.Windows.Forms.Padding(4, 0, 4, 0);
            this.LblTitulo.Name = "LblTitulo";
            this.LblTitulo.Size = new System.Drawing.Size(747, 49);
            this.LblTitulo.TabIndex = 123;
            this.LblTitulo.Text = "LDCOM - Mensaje";
            this.LblTitulo.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // Pn_Encabezado
            // 
            this.Pn_Encabezado.BackColor = System.Drawing.Color.White;
            this.Pn_Encabezado.Controls.Add(this.Im_Error);
            this.Pn_Encabezado.Controls.Add(this.Txt_Mensaje);
            this.Pn_Encabezado.Controls.Add(this.Im_Warning);
            this.Pn_Encabezado.Controls.Add(this.Im_Info);
            this.Pn_Encabezado.Controls.Add(this.Im_Question);
            this.Pn_Encabezado.Location = new System.Drawing.Point(4, 65);
            this.Pn_Encabezado.Margin = new System.Windows.Forms.Padding(4);
            this.Pn_Encabezado.Name = "Pn_Encabezado";
            this.Pn_Encabezado.Size = new System.Drawing.Size(821, 186);
            this.Pn_Encabezado.TabIndex = 124;
            // 
            // Im_Error
            // 
            this.Im_Error.BackColor = System.Drawing.Color.Transparent;
            this.Im_Error.BackgroundImage = ((System.Drawing.Image)(resources.GetObject("Im_Error.BackgroundImage")));
            this.Im_Error.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch;
            this.Im_Error.Location = new System.Drawing.Point(7, 4);
            this.Im_Error.Margin = new System.Windows.Forms.Padding(4);
            this.Im_Error.Name = "Im_Error";
            this.Im_Error.Size = new System.Drawing.Size(60, 55);
            this.Im_Error.TabIndex = 112;
            this.Im_Error.TabStop = false;
            // 
            // Im_Warning
            // 
            this.Im_Warning.BackColor = System.Drawing.Color.Transparent;
            this.Im_Warning.BackgroundImage = ((System.Drawing.Image)(resources.GetObject("Im_Warning.BackgroundImage")));
            this.Im_Warning.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch;
            this.Im_Warning.Location = new System.Drawing.Point(7, 4);
            this.Im_Warning.Margin = new System.Windows.Forms.Padding(4);
            this.Im_Warning.Name = "Im_Warning";
            this.Im_Warning.Size = new System.Drawing.Size(60, 55);
            this.Im_Warning.TabIndex = 111;
            this.Im_Warning.TabStop = false;
            // 
            // Im_Info
            // 
            this.Im_Info.BackColor = System.Drawing.Color.Transparent;
            this.Im_Info.BackgroundImage = ((System.Drawing.Image)(resources.GetObject("Im_Info.BackgroundImage")));
            this.Im_Info.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch;
            this.Im_Info.Location = new System.Drawing.Point(7, 4);
            this.Im_Info.Margin = new System.Windows.Forms.Padding(4);
            this.Im_Info.Name = "Im_Info";
            this.Im_Info.Size = new System.Drawing.Size(60, 55);
            this.Im_Info.TabIndex = 113;
            this.Im_Info.TabStop = false;
            // 
            // Im_Question
            // 
            this.Im_Question.BackColor = System.Drawing.Color.Transparent;
            this.Im_Question.BackgroundImage = ((System.Drawing.Image)(resources.GetObject("Im_Question.BackgroundImage")));
            this.Im_Question.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch;
            this.Im_Question.Location = new System.Drawing.Point(7, 4);
            this.Im_Question.Margin = new System.Windows.Forms.Padding(4);
            this.Im_Question.Name = "Im_Question";
            this.Im_Question.Size = new System.Drawing.Size(60, 55);
            this.Im_Question.TabIndex = 114;
            this.Im_Question.TabStop = false;
            // 
            // TimerMsg
            // 
            this.TimerMsg.Tick += new System.EventHandler(this.TimerMsg_Tick);
            // 
            // ProgressBar1
            // 
            this.ProgressBar1.Location = new System.Drawing.Point(88, 261);
            this.ProgressBar1.Margin = new System.Windows.Forms.Padding(4);
            this.ProgressBar1.Name = "ProgressBar1";
            this.ProgressBar1.Size = new System.Drawing.Size(519, 28);
            this.ProgressBar1.TabIndex = 125;
            // 
            // Bn_Ok
            // 
            this.Bn_Ok.AutoEllipsis = true;
            this.Bn_Ok.FlatAppearance.BorderSize = 0;
            this.Bn_Ok.FlatAppearance.MouseOverBackColor = System.Drawing.Color.Transparent;
            this.Bn_Ok.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.Bn_Ok.Font = new System.Drawing.Font("Verdana", 9.75F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.Bn_Ok.ForeColor = System.Drawing.Color.Transparent;
            this.Bn_Ok.ImageIndex = 39;
            this.Bn_Ok.ImageList = this.ListaImagenes;
            this.Bn_Ok.Location = new System.Drawing.Point(697, 261);
            this.Bn_Ok.Margin = new System.Windows.Forms.Padding(4);
            this.Bn_Ok.Name = "Bn_Ok";
            this.Bn_Ok.Size = new System.Drawing.Size(53, 49);
            this.Bn_Ok.TabIndex = 121;
            this.Bn_Ok.TabStop = false;
            this.Bn_Ok.Click += new System.EventHandler(this.Bn_Ok_Click);
            // 
            // Bn_Salir
            // 
            this.Bn_Salir.AutoEllipsis = true;
            this.Bn_Salir.FlatAppearance.BorderSize = 0;
            this.Bn_Salir.FlatAppearance.MouseOverBackColor = System.Drawing.Color.Transparent;
            this.Bn_Salir.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.Bn_Salir.Font = new System.Drawing.Font("Verdana", 9.75F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.Bn_Salir.ForeColor = System.Drawing.Color.Transparent;
            this.Bn_Salir.ImageIndex = 25;
            this.Bn_Salir.ImageList = this.ListaImagenes;
            this.Bn_Salir.Location = new System.Drawing.Point(758, 261);
            this.Bn_Salir.Margin = new System.Windows.Forms.Padding(4);
            this.Bn_Salir.Name = "Bn_Salir";
            this.Bn_Salir.Size = new System.Drawing.Size(53, 49);
            this.Bn_Salir.TabIndex = 122;
            this.Bn_Salir.TabStop = false;
            this.Bn_Salir.Click += new System.EventHandler(this.Bn_Salir_Click);
            this.Bn_Salir.KeyDown += new System.Windows.Forms.KeyEventHandler(this.Bn_Salir_KeyDown);
            // 
            // FrmMensaje
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(8F, 16F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(827, 326);
            this.Controls.Add(this.Bn_Ok);
            this.Controls.Add(this.Bn_Salir);
            this.Controls.Add(this.LblTitulo);
            this.Controls.Add(this.Pn_Encabezado);
            this.Controls.Add(this.ProgressBar1);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None;
            this.Name = "FrmMensaje";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "FrmMensaje";
            this.Load += new System.EventHandler(this.FrmMensaje_Load);
            this.Pn_Encabezado.ResumeLayout(false);
            this.Pn_Encabezado.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.Im_Error)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.Im_Warning)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.Im_Info)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.Im_Question)).EndInit();
            this.ResumeLayout(false);

        }
    }
}

namespace WELVAVEX.PlanLealtad
{
    partial class FrmTarjetaFisicaActivar
    {
        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        /// <summary> 
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Windows Form Designer generated code

        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(FrmTarjetaFisicaActivar));
            this.label1 = new System.Windows.Forms.Label();
            this.ListaImagenes = new System.Windows.Forms.ImageList(this.components);
            this.pnl_Botones = new System.Windows.Forms.Panel();
            this.btnActivar = new System.Windows.Forms.Button();
            this.Bn_Teclado = new System.Windows.Forms.Button();
            this.Bn_Salir = new System.Windows.Forms.Button();
            this.Pn_BannerEnc = new System.Windows.Forms.Panel();
            this.lblTitulo = new System.Windows.Forms.Label();
            this.ImgBuscando = new System.Windows.Forms.PictureBox();
            this.txtTarjeta = new System.Windows.Forms.TextBox();
            this.label2 = new System.Windows.Forms.Label();
            this.cmbPlanes = new System.Windows.Forms.ComboBox();
            this.pnl_Botones.SuspendLayout();
            this.Pn_BannerEnc.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.ImgBuscando)).BeginInit();
            this.SuspendLayout();
            // 
            // label1
            // 
            this.label1.AutoSize = true;
            this.label1.Font = new System.Drawing.Font("Verdana", 10F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.label1.Location = new System.Drawing.Point(8, 117);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(149, 20);
            this.label1.TabIndex = 285;
            this.label1.Text = "Tarjeta a Activar";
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
            // 
            // pnl_Botones
            // 
            this.pnl_Botones.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.pnl_Botones.Controls.Add(this.btnActivar);
            this.pnl_Botones.Controls.Add(this.Bn_Teclado);
            this.pnl_Botones.Controls.Add(this.Bn_Salir);
            this.pnl_Botones.Location = new System.Drawing.Point(343, 158);
            this.pnl_Botones.Name = "pnl_Botones";
            this.pnl_Botones.Size = new System.Drawing.Size(386, 88);
            this.pnl_Botones.TabIndex = 286;
            // 
            // btnActivar
            // 
            this.btnActivar.FlatAppearance.BorderSize = 0;
            this.btnActivar.FlatAppearance.MouseOverBackColor = System.Drawing.Color.Transparent;
            this.btnActivar.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.btnActivar.Font = new System.Drawing.Font("Microsoft Sans Serif", 10F);
            this.btnActivar.ForeColor = System.Drawing.Color.Black;
            this.btnActivar.ImageAlign = System.Drawing.ContentAlignment.TopCenter;
            this.btnActivar.ImageIndex = 0;
            this.btnActivar.ImageList = this.ListaImagenes;
            this.btnActivar.ImeMode = System.Windows.Forms.ImeMode.NoControl;
            this.btnActivar.Location = new System.Drawing.Point(192, 10);
            this.btnActivar.Margin = new System.Windows.Forms.Padding(4);
            this.btnActivar.Name = "btnActivar";
            this.btnActivar.Size = new System.Drawing.Size(89, 68);
            this.btnActivar.TabIndex = 295;
            this.btnActivar.TabStop = false;
            this.btnActivar.Tag = "F2";
            this.btnActivar.Text = "Activar";
            this.btnActivar.TextAlign = System.Drawing.ContentAlignment.BottomCenter;
            this.btnActivar.Click += new System.EventHandler(this.btnActivar_Click);
            // 
            // Bn_Teclado
            // 
            this.Bn_Teclado.FlatAppearance.BorderSize = 0;
            this.Bn_Teclado.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.Bn_Teclado.ForeColor = System.Drawing.Color.Transparent;
            this.Bn_Teclado.ImageIndex = 42;
            this.Bn_Teclado.ImageList = this.ListaImagenes;
            this.Bn_Teclado.Location = new System.Drawing.Point(99, 10);
            this.Bn_Teclado.Margin = new System.Windows.Forms.Padding(4);
            this.Bn_Teclado.Name = "Bn_Teclado";
            this.Bn_Teclado.Size = new System.Drawing.Size(53, 49);
            this.Bn_Teclado.TabIndex = 189;
            this.Bn_Teclado.TabStop = false;
            this.Bn_Teclado.Click += new System.EventHandler(this.Bn_Teclado_Click);
            // 
            // Bn_Salir
            // 
            this.Bn_Salir.FlatAppearance.BorderSize = 0;
            this.Bn_Salir.FlatAppearance.MouseOverBackColor = System.Drawing.Color.Transparent;
            this.Bn_Salir.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.Bn_Salir.Font = new System.Drawing.Font("Microsoft Sans Serif", 10F);
            this.Bn_Salir.ForeColor = System.Drawing.Color.Black;
            this.Bn_Salir.ImageAlign = System.Drawing.ContentAlignment.TopCenter;
            this.Bn_Salir.ImageIndex = 25;
            this.Bn_Salir.ImageList = this.ListaImagenes;
            this.Bn_Salir.ImeMode = System.Windows.Forms.ImeMode.NoControl;
            this.Bn_Salir.Location = new System.Drawing.Point(299, 10);
            this.Bn_Salir.Margin = new System.Windows.Forms.Padding(4);
            this.Bn_Salir.Name = "Bn_Salir";
            this.Bn_Salir.Size = new System.Drawing.Size(73, 68);
            this.Bn_Salir.TabIndex = 294;
            this.Bn_Salir.TabStop = false;
            this.Bn_Salir.Tag = "ESC";
            this.Bn_Salir.Text = "Salir";
            this.Bn_Salir.TextAlign = System.Drawing.ContentAlignment.BottomCenter;
            this.Bn_Salir.Click += new System.EventHandler(this.Bn_Salir_Click);
            // 
            // Pn_BannerEnc
            // 
            this.Pn_BannerEnc.BackgroundImage = global::WELVAVEX.PlanLealtad.Properties.Resources.Banner_Encabezado_1000x56;
            this.Pn_BannerEnc.Controls.Add(this.lblTitulo);
            this.Pn_BannerEnc.Dock = System.Windows.Forms.DockStyle.Top;
            this.Pn_BannerEnc.Location = new System.Drawing.Point(0, 0);
            this.Pn_BannerEnc.Margin = new System.Windows.Forms.Padding(4);
            this.Pn_BannerEnc.Name = "Pn_BannerEnc";
            this.Pn_BannerEnc.Size = new System.Drawing.Size(743, 58);
            this.Pn_BannerEnc.TabIndex = 287;
            // 
            // lblTitulo
            // 
            this.lblTitulo.BackColor = System.Drawing.Color.Transparent;
            this.lblTitulo.Font = new System.Drawing.Font("Microsoft Sans Serif", 18F, System.Drawing.FontStyle.Bold);
            this.lblTitulo.ForeColor = System.Drawing.Color.White;
            this.lblTitulo.ImeMode = System.Windows.Forms.ImeMode.NoControl;
            this.lblTitulo.Location = new System.Drawing.Point(12, 5);
            this.lblTitulo.Margin = new System.Windows.Forms.Padding(4, 0, 4, 0);
            this.lblTitulo.Name = "lblTitulo";
            this.lblTitulo.Size = new System.Drawing.Size(727, 49);
            this.lblTitulo.TabIndex = 0;
            this.lblTitulo.Text = "Título";
            this.lblTitulo.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            // 
            // ImgBuscando
            // 
            this.ImgBuscando.BackColor = System.Drawing.Color.Transparent;
            this.ImgBuscando.Image = ((System.Drawing.Image)(resources.GetObject("ImgBuscando.Image")));
            this.ImgBuscando.Location = new System.Drawing.Point(12, 158);
            this.ImgBuscando.Name = "ImgBuscando";
            this.ImgBuscando.Size = new System.Drawing.Size(41, 44);
            this.ImgBuscando.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage;
            this.ImgBuscando.TabIndex = 290;
            this.ImgBuscando.TabStop = false;
            this.ImgBuscando.Visible = false;
            // 
            // txtTarjeta
            // 
            this.txtTarjeta.BackColor = System.Drawing.SystemColors.Window;
            this.txtTarjeta.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.txtTarjeta.Font = new System.Drawing.Font("Verdana", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.txtTarjeta.Location = new System.Drawing.Point(163, 111);
            this.txtTarjeta.MaxLength = 16;
            this.txtTarjeta.Name = "txtTarjeta";
            this.txtTarjeta.Size = new System.Drawing.Size(566, 32);
            this.txtTarjeta.TabIndex = 288;
            // 
            // label2
            // 
            this.label2.AutoSize = true;
            this.label2.Font = new System.Drawing.Font("Verdana", 10F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.label2.Location = new System.Drawing.Point(8, 75);
            this.label2.Name = "label2";
            this.label2.Size = new System.Drawing.Size(140, 20);
            this.label2.TabIndex = 291;
            this.label2.Text = "Plan de Lealtad";
            // 
            // cmbPlanes
            // 
            this.cmbPlanes.Font = new System.Drawing.Font("Verdana", 12F);
            this.cmbPlanes.FormattingEnabled = true;
            this.cmbPlanes.Location = new System.Drawing.Point(163, 68);
            this.cmbPlanes.Name = "cmbPlanes";
            this.cmbPlanes.Size = new System.Drawing.Size(566, 33);
            this.cmbPlanes.TabIndex = 292;
            // 
            // FrmTarjetaFisicaActivar
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(8F, 16F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(230)))), ((int)(((byte)(230)))), ((int)(((byte)(230)))));
            this.ClientSize = new System.Drawing.Size(743, 264);
            this.Controls.Add(this.cmbPlanes);
            this.Controls.Add(this.label2);
            this.Controls.Add(this.label1);
            this.Controls.Add(this.pnl_Botones);
            this.Controls.Add(this.Pn_BannerEnc);
            this.Controls.Add(this.ImgBuscando);
            this.Controls.Add(this.txtTarjeta);
            this.Font = new System.Drawing.Font("Microsoft Sans Serif", 7.8F);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None;
            this.KeyPreview = true;
            this.Name = "FrmTarjetaFisicaActivar";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "FrmTarjetaFisicaActivar";
            this.Load += new System.EventHandler(this.FrmTarjetaFisicaActivar_Load);
            this.Paint += new System.Windows.Forms.PaintEventHandler(this.FrmTarjetaFisicaActivar_Paint);
            this.KeyDown += new System.Windows.Forms.KeyEventHandler(this.FrmTarjetaFisicaActivar_KeyDown);
            this.pnl_Botones.ResumeLayout(false);
            this.Pn_BannerEnc.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.ImgBuscando)).EndInit();
            this.ResumeLayout(false);
            this.PerformLayout();

        }
        #endregion

        private System.Windows.Forms.Label label1;
        internal System.Windows.Forms.ImageList ListaImagenes;
        internal System.Windows.Forms.Panel pnl_Botones;
        internal System.Windows.Forms.Button Bn_Teclado;
        internal System.Windows.Forms.Panel Pn_BannerEnc;
        internal System.Windows.Forms.Label lblTitulo;
        internal System.Windows.Forms.PictureBox ImgBuscando;
        internal System.Windows.Forms.TextBox txtTarjeta;
        private System.Windows.Forms.Label label2;
        private System.Windows.Forms.ComboBox cmbPlanes;
        internal System.Windows.Forms.Button btnActivar;
        internal System.Windows.Forms.Button Bn_Salir;
    }
}

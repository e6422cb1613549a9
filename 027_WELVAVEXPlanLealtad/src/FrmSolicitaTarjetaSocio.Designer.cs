namespace WELVAVEX.PlanLealtad
{
    partial class FrmSolicitaTarjetaSocio
    {
        private System.ComponentModel.IContainer components = null;

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Windows Form Designer generated code

        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(FrmSolicitaTarjetaSocio));
            this.label1 = new System.Windows.Forms.Label();
            this.ListaImagenes = new System.Windows.Forms.ImageList(this.components);
            this.pnl_Botones = new System.Windows.Forms.Panel();
            this.Bn_Consultar = new System.Windows.Forms.Button();
            this.Bn_Salir = new System.Windows.Forms.Button();
            this.Bn_Teclado = new System.Windows.Forms.Button();
            this.Pn_BannerEnc = new System.Windows.Forms.Panel();
            this.label2 = new System.Windows.Forms.Label();
            this.lblTitulo = new System.Windows.Forms.Label();
            this.txtTarjeta = new System.Windows.Forms.TextBox();
            this.pnl_Botones.SuspendLayout();
            this.Pn_BannerEnc.SuspendLayout();
            this.SuspendLayout();
            // 
            // label1
            // 
            this.label1.AutoSize = true;
            this.label1.Location = new System.Drawing.Point(23, 116);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(242, 17);
            this.label1.TabIndex = 0;
            this.label1.Text = "Ingrese la tarjeta de lealtad del Socio";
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
            this.pnl_Botones.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) | System.Windows.Forms.AnchorStyles.Right)));
            this.pnl_Botones.Controls.Add(this.Bn_Consultar);
            this.pnl_Botones.Controls.Add(this.Bn_Salir);
            this.pnl_Botones.Controls.Add(this.Bn_Teclado);
            this.pnl_Botones.Location = new System.Drawing.Point(348, 203);
            this.pnl_Botones.Name = "pnl_Botones";
            this.pnl_Botones.Size = new System.Drawing.Size(360, 88);
            this.pnl_Botones.TabIndex = 231;
            // 
            // Bn_Consultar
            // 
            this.Bn_Consultar.FlatAppearance.BorderSize = 0;
            this.Bn_Consultar.FlatAppearance.MouseOverBackColor = System.Drawing.Color.Transparent;
            this.Bn_Consultar.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.Bn_Consultar.ForeColor = System.Drawing.Color.Black;
            this.Bn_Consultar.ImageAlign = System.Drawing.ContentAlignment.TopCenter;
            this.Bn_Consultar.ImageIndex = 0;
            this.Bn_Consultar.ImageList = this.ListaImagenes;
            this.Bn_Consultar.ImeMode = System.Windows.Forms.ImeMode.NoControl;
            this.Bn_Consultar.Location = new System.Drawing.Point(139, 10);
            this.Bn_Consultar.Margin = new System.Windows.Forms.Padding(4);
            this.Bn_Consultar.Name = "Bn_Consultar";
            this.Bn_Consultar.Size = new System.Drawing.Size(89, 68);
            this.Bn_Consultar.TabIndex = 15;
            this.Bn_Consultar.TabStop = false;
            this.Bn_Consultar.Tag = "F1";
            this.Bn_Consultar.Text = "Consultar";
            this.Bn_Consultar.TextAlign = System.Drawing.ContentAlignment.BottomCenter;
            this.Bn_Consultar.Click += new System.EventHandler(this.Bn_Consultar_Click);
            // 
            // Bn_Salir
            // 
            this.Bn_Salir.FlatAppearance.BorderSize = 0;
            this.Bn_Salir.FlatAppearance.MouseOverBackColor = System.Drawing.Color.Transparent;
            this.Bn_Salir.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.Bn_Salir.ForeColor = System.Drawing.Color.Black;
            this.Bn_Salir.ImageAlign = System.Drawing.ContentAlignment.TopCenter;
            this.Bn_Salir.ImageIndex = 25;
            this.Bn_Salir.ImageList = this.ListaImagenes;
            this.Bn_Salir.ImeMode = System.Windows.Forms.ImeMode.NoControl;
            this.Bn_Salir.Location = new System.Drawing.Point(247, 10);
            this.Bn_Salir.Margin = new System.Windows.Forms.Padding(4);
            this.Bn_Salir.Name = "Bn_Salir";
            this.Bn_Salir.Size = new System.Drawing.Size(73, 68);
            this.Bn_Salir.TabIndex = 19;
            this.Bn_Salir.TabStop = false;
            this.Bn_Salir.Tag = "ESC";
            this.Bn_Salir.Text = "Salir";
            this.Bn_Salir.TextAlign = System.Drawing.ContentAlignment.BottomCenter;
            this.Bn_Salir.Click += new System.EventHandler(this.Bn_Salir_Click);
            // 
            // Bn_Teclado
            // 
            this.Bn_Teclado.FlatAppearance.BorderSize = 0;
            this.Bn_Teclado.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.Bn_Teclado.ForeColor = System.Drawing.Color.Transparent;
            this.Bn_Teclado.ImageIndex = 42;
            this.Bn_Teclado.ImageList = this.ListaImagenes;
            this.Bn_Teclado.Location = new System.Drawing.Point(50, 10);
            this.Bn_Teclado.Margin = new System.Windows.Forms.Padding(4);
            this.Bn_Teclado.Name = "Bn_Teclado";
            this.Bn_Teclado.Size = new System.Drawing.Size(53, 49);
            this.Bn_Teclado.TabIndex = 189;
            this.Bn_Teclado.TabStop = false;
            this.Bn_Teclado.Click += new System.EventHandler(this.Bn_Teclado_Click);
            // 
            // Pn_BannerEnc
            // 
            this.Pn_BannerEnc.BackgroundImage = global::WELVAVEX.PlanLealtad.Properties.Resources.Banner_Encabezado_1000x56;
            this.Pn_BannerEnc.Controls.Add(this.label2);
            this.Pn_BannerEnc.Controls.Add(this.lblTitulo);
            this.Pn_BannerEnc.Dock = System.Windows.Forms.DockStyle.Top;
            this.Pn_BannerEnc.Location = new System.Drawing.Point(0, 0);
            this.Pn_BannerEnc.Margin = new System.Windows.Forms.Padding(4);
            this.Pn_BannerEnc.Name = "Pn_BannerEnc";
            this.Pn_BannerEnc.Size = new System.Drawing.Size(714, 68);
            this.Pn_BannerEnc.TabIndex = 281;
            // 
            // label2
            // 
            this.label2.BackColor = System.Drawing.Color.Transparent;
            this.label2.Font = new System.Drawing.Font("Microsoft Sans Serif", 18F, System.Drawing.FontStyle.Bold);
            this.label2.ForeColor = System.Drawing.Color.White;
            this.label2.ImeMode = System.Windows.Forms.ImeMode.NoControl;
            this.label2.Location = new System.Drawing.Point(4, 9);
            this.label2.Margin = new System.Windows.Forms.Padding(4, 0, 4, 0);
            this.label2.Name = "label2";
            this.label2.Size = new System.Drawing.Size(706, 49);
            this.label2.TabIndex = 282;
            this.label2.Text = "Consulta por Tarjeta";
            this.label2.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            // 
            // lblTitulo
            // 
            this.lblTitulo.BackColor = System.Drawing.Color.Transparent;
            this.lblTitulo.Font = new System.Drawing.Font("Microsoft Sans Serif", 18F, System.Drawing.FontStyle.Bold);
            this.lblTitulo.ForeColor = System.Drawing.Color.White;
            this.lblTitulo.ImeMode = System.Windows.Forms.ImeMode.NoControl;
            this.lblTitulo.Location = new System.Drawing.Point(16, 15);
            this.lblTitulo.Margin = new System.Windows.Forms.Padding(4, 0, 4, 0);
            this.lblTitulo.Name = "lblTitulo";
            this.lblTitulo.Size = new System.Drawing.Size(1200, 49);
            this.lblTitulo.TabIndex = 0;
            this.lblTitulo.Text = "Dirección de Cliente";
            this.lblTitulo.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            // 
            // txtTarjeta
            // 
            this.txtTarjeta.BackColor = System.Drawing.SystemColors.Window;
            this.txtTarjeta.BorderStyle = System.Windows.Forms.BorderStyle.None;
            this.txtTarjeta.Font = new System.Drawing.Font("Verdana", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.txtTarjeta.Location = new System.Drawing.Point(22, 146);
            this.txtTarjeta.Name = "txtTarjeta";
            this.txtTarjeta.Size = new System.Drawing.Size(680, 25);
            this.txtTarjeta.TabIndex = 282;
            // 
            // FrmSolicitaTarjetaSocio
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(8F, 16F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(230)))), ((int)(((byte)(230)))), ((int)(((byte)(230)))));
            this.ClientSize = new System.Drawing.Size(714, 303);
            this.Controls.Add(this.txtTarjeta);
            this.Controls.Add(this.Pn_BannerEnc);
            this.Controls.Add(this.pnl_Botones);
            this.Controls.Add(this.label1);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None;
            this.KeyPreview = true;
            this.Name = "FrmSolicitaTarjeta";
            this.ShowIcon = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "Tarjeta de Plan de Lealtad";
            this.Load += new System.EventHandler(this.FrmSolicitaTarjeta_Load);
            this.Paint += new System.Windows.Forms.PaintEventHandler(this.FrmSolicitaTarjeta_Paint);
            this.KeyDown += new System.Windows.Forms.KeyEventHandler(this.FrmSolicitaTarjeta_KeyDown);
            this.MouseDown += new System.Windows.Forms.MouseEventHandler(this.FrmSolicitaTarjeta_MouseDown);
            this.MouseMove += new System.Windows.Forms.MouseEventHandler(this.FrmSolicitaTarjeta_MouseMove);
            this.MouseUp += new System.Windows.Forms.MouseEventHandler(this.FrmSolicitaTarjeta_MouseUp);
            this.pnl_Botones.ResumeLayout(false);
            this.Pn_BannerEnc.ResumeLayout(false);
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        #endregion

        private System.Windows.Forms.Label label1;
        internal System.Windows.Forms.ImageList ListaImagenes;
        internal System.Windows.Forms.Panel pnl_Botones;
        internal System.Windows.Forms.Button Bn_Consultar;
        internal System.Windows.Forms.Button Bn_Salir;
        internal System.Windows.Forms.Button Bn_Teclado;
        internal System.Windows.Forms.Panel Pn_BannerEnc;
        internal System.Windows.Forms.Label label2;
        internal System.Windows.Forms.Label lblTitulo;
        internal System.Windows.Forms.TextBox txtTarjeta;
    }
}

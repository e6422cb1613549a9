namespace WELVAVEX.PlanLealtad
{
    partial class FrmSolicitaTarjeta
    {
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
            components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(FrmSolicitaTarjeta));
            label1 = new System.Windows.Forms.Label();
            ListaImagenes = new System.Windows.Forms.ImageList(components);
            pnl_Botones = new System.Windows.Forms.Panel();
            btnActivar = new System.Windows.Forms.Button();
            Bn_Consultar = new System.Windows.Forms.Button();
            Bn_Salir = new System.Windows.Forms.Button();
            Bn_Teclado = new System.Windows.Forms.Button();
            Pn_BannerEnc = new System.Windows.Forms.Panel();
            lblTitulo = new System.Windows.Forms.Label();
            txtTarjeta = new System.Windows.Forms.TextBox();
            ImgBuscando = new System.Windows.Forms.PictureBox();
            pnl_Botones.SuspendLayout();
            Pn_BannerEnc.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)ImgBuscando).BeginInit();
            SuspendLayout();
            // 
            // label1
            // 
            label1.AutoSize = true;
            label1.Font = new System.Drawing.Font("Verdana", 10F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, 0);
            label1.Location = new System.Drawing.Point(17, 94);
            label1.Margin = new System.Windows.Forms.Padding(2, 0, 2, 0);
            label1.Name = "label1";
            label1.Size = new System.Drawing.Size(373, 17);
            label1.TabIndex = 0;
            label1.Text = "Ingrese la tarjeta de lealtad o identificador del Socio";
            // 
            // ListaImagenes
            // 
            ListaImagenes.ImageStream = (System.Windows.Forms.ImageListStreamer)resources.GetObject("ListaImagenes.ImageStream");
            ListaImagenes.TransparentColor = System.Drawing.Color.Transparent;
            ListaImagenes.Images.SetKeyName(0, "F1.png");
            ListaImagenes.Images.SetKeyName(1, "F2.png");
            ListaImagenes.Images.SetKeyName(2, "F3.png");
            ListaImagenes.Images.SetKeyName(3, "F4.png");
            ListaImagenes.Images.SetKeyName(4, "F5.png");
            ListaImagenes.Images.SetKeyName(5, "F6.png");
            ListaImagenes.Images.SetKeyName(6, "F7.png");
            ListaImagenes.Images.SetKeyName(7, "F8.png");
            ListaImagenes.Images.SetKeyName(8, "F9.png");
            ListaImagenes.Images.SetKeyName(9, "F11.png");
            ListaImagenes.Images.SetKeyName(10, "F10.png");
            ListaImagenes.Images.SetKeyName(11, "F12.png");
            ListaImagenes.Images.SetKeyName(12, "ESC.png");
            ListaImagenes.Images.SetKeyName(13, "Ro_F1.png");
            ListaImagenes.Images.SetKeyName(14, "Ro_F2.png");
            ListaImagenes.Images.SetKeyName(15, "Ro_F3.png");
            ListaImagenes.Images.SetKeyName(16, "Ro_F4.png");
            ListaImagenes.Images.SetKeyName(17, "Ro_F5.png");
            ListaImagenes.Images.SetKeyName(18, "Ro_F6.png");
            ListaImagenes.Images.SetKeyName(19, "Ro_F7.png");
            ListaImagenes.Images.SetKeyName(20, "Ro_F8.png");
            ListaImagenes.Images.SetKeyName(21, "Ro_F9.png");
            ListaImagenes.Images.SetKeyName(22, "Ro_F10.png");
            ListaImagenes.Images.SetKeyName(23, "Ro_F11.png");
            ListaImagenes.Images.SetKeyName(24, "Ro_F12.png");
            ListaImagenes.Images.SetKeyName(25, "Ro_ESC.png");
            ListaImagenes.Images.SetKeyName(26, "Ve_F1.png");
            ListaImagenes.Images.SetKeyName(27, "Ve_F2.png");
            ListaImagenes.Images.SetKeyName(28, "Ve_F3.png");
            ListaImagenes.Images.SetKeyName(29, "Ve_F4.png");
            ListaImagenes.Images.SetKeyName(30, "Ve_F5.png");
            ListaImagenes.Images.SetKeyName(31, "Ve_F6.png");
            ListaImagenes.Images.SetKeyName(32, "Ve_F7.png");
            ListaImagenes.Images.SetKeyName(33, "Ve_F8.png");
            ListaImagenes.Images.SetKeyName(34, "Ve_F9.png");
            ListaImagenes.Images.SetKeyName(35, "Ve_F10.png");
            ListaImagenes.Images.SetKeyName(36, "Ve_F11.png");
            ListaImagenes.Images.SetKeyName(37, "Ve_F12.png");
            ListaImagenes.Images.SetKeyName(38, "Ve_ESC.png");
            ListaImagenes.Images.SetKeyName(39, "Boton_Check.png");
            ListaImagenes.Images.SetKeyName(40, "Boton_Check.png");
            ListaImagenes.Images.SetKeyName(41, "Boton_Check.png");
            ListaImagenes.Images.SetKeyName(42, "Boton_Teclado.png");
            // 
            // pnl_Botones
            // 
            pnl_Botones.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
            pnl_Botones.Controls.Add(btnActivar);
            pnl_Botones.Controls.Add(Bn_Consultar);
            pnl_Botones.Controls.Add(Bn_Salir);
            pnl_Botones.Controls.Add(Bn_Teclado);
            pnl_Botones.Location = new System.Drawing.Point(206, 165);
            pnl_Botones.Margin = new System.Windows.Forms.Padding(2);
            pnl_Botones.Name = "pnl_Botones";
            pnl_Botones.Size = new System.Drawing.Size(325, 72);
            pnl_Botones.TabIndex = 231;
            // 
            // btnActivar
            // 
            btnActivar.FlatAppearance.BorderSize = 0;
            btnActivar.FlatAppearance.MouseOverBackColor = System.Drawing.Color.Transparent;
            btnActivar.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            btnActivar.Font = new System.Drawing.Font("Microsoft Sans Serif", 8F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, 0);
            btnActivar.ForeColor = System.Drawing.Color.Black;
            btnActivar.ImageAlign = System.Drawing.ContentAlignment.TopCenter;
            btnActivar.ImageIndex = 1;
            btnActivar.ImageList = ListaImagenes;
            btnActivar.ImeMode = System.Windows.Forms.ImeMode.NoControl;
            btnActivar.Location = new System.Drawing.Point(184, 8);
            btnActivar.Name = "btnActivar";
            btnActivar.Size = new System.Drawing.Size(67, 55);
            btnActivar.TabIndex = 190;
            btnActivar.TabStop = false;
            btnActivar.Tag = "F2";
            btnActivar.Text = "Activar";
            btnActivar.TextAlign = System.Drawing.ContentAlignment.BottomCenter;
            btnActivar.Click += btnActivar_Click;
            // 
            // Bn_Consultar
            // 
            Bn_Consultar.FlatAppearance.BorderSize = 0;
            Bn_Consultar.FlatAppearance.MouseOverBackColor = System.Drawing.Color.Transparent;
            Bn_Consultar.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            Bn_Consultar.Font = new System.Drawing.Font("Microsoft Sans Serif", 8F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, 0);
            Bn_Consultar.ForeColor = System.Drawing.Color.Black;
            Bn_Consultar.ImageAlign = System.Drawing.ContentAlignment.TopCenter;
            Bn_Consultar.ImageIndex = 0;
            Bn_Consultar.ImageList = ListaImagenes;
            Bn_Consultar.ImeMode = System.Windows.Forms.ImeMode.NoControl;
            Bn_Consultar.Location = new System.Drawing.Point(104, 8);
            Bn_Consultar.Name = "Bn_Consultar";
            Bn_Consultar.Size = new System.Drawing.Size(67, 55);
            Bn_Consultar.TabIndex = 15;
            Bn_Consultar.TabStop = false;
            Bn_Consultar.Tag = "F1";
            Bn_Consultar.Text = "Consultar";
            Bn_Consultar.TextAlign = System.Drawing.ContentAlignment.BottomCenter;
            Bn_Consultar.Click += Bn_Consultar_Click;
            // 
            // Bn_Salir
            // 
            Bn_Salir.FlatAppearance.BorderSize = 0;
            Bn_Salir.FlatAppearance.MouseOverBackColor = System.Drawing.Color.Transparent;
            Bn_Salir.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            Bn_Salir.Font = new System.Drawing.Font("Microsoft Sans Serif", 8F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, 0);
            Bn_Salir.ForeColor = System.Drawing.Color.Black;
            Bn_Salir.ImageAlign = System.Drawing.ContentAlignment.TopCenter;
            Bn_Salir.ImageIndex = 25;
            Bn_Salir.ImageList = ListaImagenes;
            Bn_Salir.ImeMode = System.Windows.Forms.ImeMode.NoControl;
            Bn_Salir.Location = new System.Drawing.Point(265, 8);
            Bn_Salir.Name = "Bn_Salir";
            Bn_Salir.Size = new System.Drawing.Size(55, 55);
            Bn_Salir.TabIndex = 19;
            Bn_Salir.TabStop = false;
            Bn_Salir.Tag = "ESC";
            Bn_Salir.Text = "Salir";
            Bn_Salir.TextAlign = System.Drawing.ContentAlignment.BottomCenter;
            Bn_Salir.Click += Bn_Salir_Click;
            // 
            // Bn_Teclado
            // 
            Bn_Teclado.FlatAppearance.BorderSize = 0;
            Bn_Teclado.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            Bn_Teclado.ForeColor = System.Drawing.Color.Transparent;
            Bn_Teclado.ImageIndex = 42;
            Bn_Teclado.ImageList = ListaImagenes;
            Bn_Teclado.Location = new System.Drawing.Point(38, 8);
            Bn_Teclado.Name = "Bn_Teclado";
            Bn_Teclado.Size = new System.Drawing.Size(40, 40);
            Bn_Teclado.TabIndex = 189;
            Bn_Teclado.TabStop = false;
            Bn_Teclado.Click += Bn_Teclado_Click;
            // 
            // Pn_BannerEnc
            // 
            Pn_BannerEnc.BackgroundImage = Properties.Resources.Banner_Encabezado_1000x56;
            Pn_BannerEnc.Controls.Add(lblTitulo);
            Pn_BannerEnc.Dock = System.Windows.Forms.DockStyle.Top;
            Pn_BannerEnc.Location = new System.Drawing.Point(0, 0);
            Pn_BannerEnc.Name = "Pn_BannerEnc";
            Pn_BannerEnc.Size = new System.Drawing.Size(536, 51);
            Pn_BannerEnc.TabIndex = 281;
            // 
            // lblTitulo
            // 
            lblTitulo.BackColor = System.Drawing.Color.Transparent;
            lblTitulo.Font = new System.Drawing.Font("Microsoft Sans Serif", 18F, System.Drawing.FontStyle.Bold);
            lblTitulo.ForeColor = System.Drawing.Color.White;
            lblTitulo.ImeMode = System.Windows.Forms.ImeMode.NoControl;
            lblTitulo.Location = new System.Drawing.Point(7, 5);
            lblTitulo.Name = "lblTitulo";
            lblTitulo.Size = new System.Drawing.Size(520, 40);
            lblTitulo.TabIndex = 0;
            lblTitulo.Text = "Título";
            lblTitulo.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            // 
            // txtTarjeta
            // 
            txtTarjeta.BackColor = System.Drawing.SystemColors.Window;
            txtTarjeta.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            txtTarjeta.Font = new System.Drawing.Font("Verdana", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, 0);
            txtTarjeta.Location = new System.Drawing.Point(16, 119);
            txtTarjeta.Margin = new System.Windows.Forms.Padding(2);
            txtTarjeta.MaxLength = 22;
            txtTarjeta.Name = "txtTarjeta";
            txtTarjeta.Size = new System.Drawing.Size(510, 27);
            txtTarjeta.TabIndex = 282;
            // 
            // ImgBuscando
            // 
            ImgBuscando.BackColor = System.Drawing.Color.Transparent;
            ImgBuscando.Image = (System.Drawing.Image)resources.GetObject("ImgBuscando.Image");
            ImgBuscando.Location = new System.Drawing.Point(501, 61);
            ImgBuscando.Margin = new System.Windows.Forms.Padding(2);
            ImgBuscando.Name = "ImgBuscando";
            ImgBuscando.Size = new System.Drawing.Size(31, 36);
            ImgBuscando.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage;
            ImgBuscando.TabIndex = 284;
            ImgBuscando.TabStop = false;
            ImgBuscando.Visible = false;
            // 
            // FrmSolicitaTarjeta
            // 
            AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            BackColor = System.Drawing.Color.FromArgb(230, 230, 230);
            ClientSize = new System.Drawing.Size(536, 246);
            Controls.Add(ImgBuscando);
            Controls.Add(txtTarjeta);
            Controls.Add(Pn_BannerEnc);
            Controls.Add(pnl_Botones);
            Controls.Add(label1);
            FormBorderStyle = System.Windows.Forms.FormBorderStyle.None;
            KeyPreview = true;
            Margin = new System.Windows.Forms.Padding(2);
            Name = "FrmSolicitaTarjeta";
            ShowIcon = false;
            StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            Text = "Tarjeta de Plan de Lealtad";
            Load += FrmSolicitaTarjeta_Load;
            Paint += FrmSolicitaTarjeta_Paint;
            KeyDown += FrmSolicitaTarjeta_KeyDown;
            pnl_Botones.ResumeLayout(false);
            Pn_BannerEnc.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)ImgBuscando).EndInit();
            ResumeLayout(false);
            PerformLayout();

        }

        #endregion

        private System.ComponentModel.IContainer components = null;
        private System.Windows.Forms.Label label1;
        internal System.Windows.Forms.ImageList ListaImagenes;
        internal System.Windows.Forms.Panel pnl_Botones;
        internal System.Windows.Forms.Button btnActivar;
        internal System.Windows.Forms.Button Bn_Consultar;
        internal System.Windows.Forms.Button Bn_Salir;
        internal System.Windows.Forms.Button Bn_Teclado;
        internal System.Windows.Forms.Panel Pn_BannerEnc;
        internal System.Windows.Forms.Label lblTitulo;
        internal System.Windows.Forms.TextBox txtTarjeta;
        internal System.Windows.Forms.PictureBox ImgBuscando;
    }
}

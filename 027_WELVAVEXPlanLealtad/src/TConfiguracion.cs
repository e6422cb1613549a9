/*
 * Gathers shared helpers: a routine that encrypts a string and returns Base64, a theme builder
 * that turns fixed RGB(...) strings into Colors through Devolver_Color, a FlexCell column
 * configurer, and a wrapper that shows FrmMensaje and returns its result. The only state is
 * colores, which stays null until Establecer_Colores runs and is replaced with a new ColorModel on
 * each call.
 */
#region Librerias

using System;
using System.Drawing;
using System.Windows.Forms;
using System.Text;
using System.Security.Cryptography;
using System.Security.AccessControl;
using System.Security.Principal;
using FlexCell;
using Newtonsoft.Json;

#endregion

namespace WELVAVEX.PlanLealtad
{
    internal class TConfiguracion
    {
        #region "Propiedades"

        public ColorModel colores { get; set; }

        #endregion

        #region "Metodos Criptografia"

        /// <summary>
        /// Derives the key from pLlave, encrypts the ASCII bytes of pValor with RijndaelManaged and
        /// returns Base64. With a 32-byte key and the default 128-bit block this is AES-256 with
        /// the default PKCS7 padding. A null pValor or pLlave makes GetBytes throw.
        /// </summary>
        public string EncriptarAES(string pValor, string pLlave)
        {
            RijndaelManaged miCrypt = new RijndaelManaged();
            MD5CryptoServiceProvider miMD5 = new MD5CryptoServiceProvider();
            Byte[] arregloLlave = new byte[32];
            // The 16-byte MD5 hash is copied into the 32-byte array at offset 0 and again at
            // offset 15. Any change to this layout changes every ciphertext, so values stored
            // earlier would no longer match.
            byte[] copiamiLlave = miMD5.ComputeHash(Encoding.ASCII.GetBytes((pLlave)));

            Array.Copy(copiamiLlave, 0, arregloLlave, 0, 16);
            Array.Copy(copiamiLlave, 0, arregloLlave, 15, 16);

            miCrypt.Key = arregloLlave;
            // ECB uses no IV, so equal plaintexts under the same key always produce equal Base64
            // output.
            miCrypt.Mode = CipherMode.ECB;
            ICryptoTransform miEncriptador = miCrypt.CreateEncryptor();
            // Encoding.ASCII replaces characters outside ASCII with '?', so such text cannot be
            // told apart once it is encrypted.
            byte[] valorEncrip = Encoding.ASCII.GetBytes(pValor);

            return Convert.ToBase64String(miEncriptador.TransformFinalBlock(valorEncrip, 0, valorEncrip.Length));
        }

        #endregion

        #region "Colores"

        /// <summary>
        /// Builds a new ColorModel from fixed RGB strings, stores it in colores and returns the
        /// same instance.
        /// </summary>
        public ColorModel Establecer_Colores()
        {
            colores = new ColorModel();            
            colores.ColorFondoOscuro = Devolver_Color("RGB(240,248,255)", "FondoOscuro");
            colores.ColorLetraFondoOscuro = Devolver_Color("RGB(0,0,0)", "LetraFondoOscuro");
            colores.ColorLetraFondoClaro = Devolver_Color("RGB(0,0,0)", "LetraFondoClaro");
            colores.ColorBotonRegular = Devolver_Color("RGB(33,97,164)", "BotonRegular");
            colores.ColorBotonGrupo = Devolver_Color("RGB(0,134,0)", "BotonGrupo");
            colores.ColorBotonMenu = Devolver_Color("RGB(252,42,50)", "BotonMenu");
            colores.ColorListaLineaPar = Devolver_Color("RGB(240,248,255)", "ListaLineaPar");
            colores.ColorOtrasFormas = Devolver_Color("RGB(255,255,255)", "OtrasFormas");
            colores.ColorBordeOtrasFormas = Devolver_Color("RGB(128,128,128)", "BordeOtrasFormas");

            return colores;
        }

        #endregion

        #region "Funciones Generales"

        /// <summary>
        /// Configures one column of a FlexCell grid: visibility, width, mask, alignment, lock state
        /// and cell type. When Col is greater than Grid.Cols the call does nothing and raises no
        /// error.
        /// </summary>
        public void Configura_Grid(Grid Grid, int Col, string Titulo, Int16 Ancho, AlignmentEnum Alineado, MaskEnum Mascara, int Decimales, bool Editable, CellTypeEnum TipoCell, bool Visible=true, int NumFila=0)
        {            
            if (Grid.Cols >= Col)
            {
                Grid.Column(Col).Visible = Visible;
                Grid.Column(Col).Width = Ancho;
                Grid.Column(Col).Mask = Mascara;
                Grid.Column(Col).Alignment = Alineado;
                // CellType is cleared to none before Locked is set and is then assigned TipoCell,
                // so this sequence always runs in the same order.
                Grid.Column(Col).CellType = CellTypeEnum.flexCellTypeNone;
                Grid.Column(Col).Locked = !Editable;
                Grid.Column(Col).CellType = TipoCell;
                // The title goes into row NumFila, which is row 0 unless given, and only for plain
                // cells.
                if (TipoCell == CellTypeEnum.flexCellTypeNone) Grid.Cell(NumFila, Col).Text = Titulo;
                // DecimalLength is set only for decimal masks, so Decimales has no effect for any
                // other mask.
                if (Mascara == MaskEnum.flexMaskDecimal) Grid.Column(Col).DecimalLength = Decimales;
            }
        }

        /// <summary>
        /// Creates a FrmMensaje for each call, reads its result from Ejecutar, then disposes the
        /// form before returning that result.
        /// </summary>
        public MensajeResult ShowMessage(MensajeTipo pTipo, string pTitulo, string pMensaje)
        {
            FrmMensaje MsgForm = new FrmMensaje();            
            MensajeResult Result = MsgForm.Ejecutar(pTipo, pTitulo, pMensaje);
            MsgForm.Dispose();

            return Result;
        }

        #endregion              

        #region "Funciones Privadas"

        /// <summary>
        /// Parses text such as "RGB(33,97,164)" and falls back to White when the text does not have
        /// exactly three parts.
        /// </summary>
        private Color Devolver_Color(string pParamColor, string pObjeto)
        {
            Color Retorno = Color.White;

            int IColor1 = 0;
            int IColor2 = 0;
            int IColor3 = 0;
            int Cont = 1;

            // A null value becomes "", which splits into a single part and therefore yields White.
            if (pParamColor == null) pParamColor = "";
            string SParamColor = pParamColor.ToUpper();

            // ToUpper makes the prefix match in any case, so "rgb(0,134,0)" becomes "0,134,0" and
            // splits into three parts.
            if (SParamColor != "") SParamColor = SParamColor.Replace("RGB(", "").Replace(")", "");
            string[] Arreglo = SParamColor.Split(',');

            if (Arreglo.Length == 3)
            {
                foreach (String S in Arreglo)
                {                    
                    // Int32.Parse accepts surrounding spaces but throws FormatException on text
                    // that is not a number.
                    if (Cont == 1) IColor1 = Int32.Parse(S);
                    if (Cont == 2) IColor2 = Int32.Parse(S);
                    if (Cont == 3) IColor3 = Int32.Parse(S);
                    Cont++;
                }

                // Each part must lie between 0 and 255, or Color.FromArgb throws
                // ArgumentException.
                Retorno = Color.FromArgb(IColor1, IColor2, IColor3);
            }

            return Retorno;
        }

        #endregion
    }
}

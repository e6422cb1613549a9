// Stand-in for Neodynamic's Barcode Professional, which can't be had here: only the members that
// 020_WELVAVEXFacturacion calls (TEnvioCorreo.CrearCodigoBarra). GetBarcodeImage draws the Code 39
// symbol with ZXing.Net: BarWidth (narrow bar), BarHeight and QuietZoneWidth are inches at 96 dpi,
// AddChecksum appends the modulo-43 check character and DisplayCode prints the code below the bars.
// The other settings are kept as given. LicenseOwner and LicenseKey are only kept; nothing checks them.

using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using ZXing;
using ZXing.Common;
using ZXing.OneD;

namespace Neodynamic.WinControls.BarcodeProfessional
{
    public enum Symbology
    {
        Code39
    }

    public enum Alignment
    {
        BelowJustify,
        BelowCenter
    }

    public class BarcodeProfessional
    {
        private const string Code39Characters = "0123456789ABCDEFGHIJKLMNOPQRSTUVWXYZ-. $/+%";
        private const float Dpi = 96f;

        public static string LicenseOwner { get; set; }
        public static string LicenseKey { get; set; }

        public Symbology Symbology { get; set; } = Symbology.Code39;
        public float BarWidth { get; set; } = 0.01f;
        public float BarHeight { get; set; } = 1f;
        public bool GuardBar { get; set; }
        public float GuardBarHeight { get; set; }
        public float QuietZoneWidth { get; set; } = 0.1f;
        public Alignment CodeAlignment { get; set; } = Alignment.BelowCenter;
        public string Text { get; set; } = "";
        public string Code { get; set; } = "";
        public bool AddChecksum { get; set; }
        public bool DisplayLightMarginIndicator { get; set; }
        public bool DisplayStartStopChar { get; set; }
        public bool DisplayCode { get; set; } = true;

        public byte[] GetBarcodeImage(ImageFormat imageFormat)
        {
            string code = (Code ?? "").ToUpperInvariant();
            if (AddChecksum)
            {
                int sum = 0;
                foreach (char character in code) sum += Code39Characters.IndexOf(character);
                code += Code39Characters[sum % 43];
            }

            int modules = new Code39Writer().encode(code).Length;
            int pixelsPerModule = System.Math.Max(1, (int)System.Math.Round(BarWidth * Dpi));
            int quietModules = (int)System.Math.Round(QuietZoneWidth / BarWidth);
            var writer = new BarcodeWriter
            {
                Format = BarcodeFormat.CODE_39,
                Options = new EncodingOptions
                {
                    Width = (modules + 2 * quietModules) * pixelsPerModule,
                    Height = System.Math.Max(1, (int)System.Math.Round(BarHeight * Dpi)),
                    Margin = 2 * quietModules,
                    PureBarcode = !DisplayCode
                }
            };
            using (Bitmap image = writer.Write(code))
            using (var stream = new MemoryStream())
            {
                image.Save(stream, imageFormat);
                return stream.ToArray();
            }
        }
    }
}

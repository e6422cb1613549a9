// Stand-in for NReco.PdfGenerator, which can't be had here: only the members that
// 020_WELVAVEXFacturacion calls (TEnvioCorreo.CrearPDF, TEnvioWhatsApp.Crear_Enviar_PDF_WA).
// GeneratePdf hands the HTML to the wkhtmltopdf program (Debian package wkhtmltopdf) and returns
// the PDF it writes. SetLicenseKey only keeps the owner and key it is given; nothing checks them.

using System;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Text;

namespace NReco.PdfGenerator
{
    /// <summary>
    /// Only Portrait exists in this stub; NReco's PageOrientation also has Default and Landscape.
    /// </summary>
    public enum PageOrientation
    {
        Portrait
    }

    /// <summary>
    /// Only Letter exists in this stub; NReco's PageSize also has Default, A4 and the other common
    /// sizes.
    /// </summary>
    public enum PageSize
    {
        Letter
    }

    /// <summary>Page margins in millimetres.</summary>
    public class PageMargins
    {
        public float? Top { get; set; }
        public float? Bottom { get; set; }
        public float? Left { get; set; }
        public float? Right { get; set; }
    }

    public class LicenseInfo
    {
        public string Owner { get; private set; }
        public string Key { get; private set; }

        public void SetLicenseKey(string owner, string key)
        {
            Owner = owner;
            Key = key;
        }
    }

    public class HtmlToPdfConverter
    {
        public LicenseInfo License { get; } = new LicenseInfo();
        public PageMargins Margins { get; set; } = new PageMargins();
        public PageOrientation Orientation { get; set; } = PageOrientation.Portrait;
        public PageSize Size { get; set; } = PageSize.Letter;

        public byte[] GeneratePdf(string htmlContent)
        {
            string htmlFile = Path.Combine(Path.GetTempPath(), "pdfgen-" + Guid.NewGuid().ToString("N") + ".html");
            string pdfFile = Path.ChangeExtension(htmlFile, ".pdf");
            try
            {
                File.WriteAllText(htmlFile, htmlContent ?? "", Encoding.UTF8);
                var arguments = new StringBuilder("-q --encoding utf-8 --enable-local-file-access");
                AddMargin(arguments, "-T", Margins.Top);
                AddMargin(arguments, "-B", Margins.Bottom);
                AddMargin(arguments, "-L", Margins.Left);
                AddMargin(arguments, "-R", Margins.Right);
                arguments.Append(" -O ").Append(Orientation.ToString());
                arguments.Append(" -s ").Append(Size.ToString());
                arguments.Append(" \"").Append(htmlFile).Append("\" \"").Append(pdfFile).Append('"');

                var start = new ProcessStartInfo("wkhtmltopdf", arguments.ToString())
                {
                    UseShellExecute = false,
                    RedirectStandardError = true,
                    RedirectStandardOutput = true,
                    CreateNoWindow = true
                };
                // Debian's wkhtmltopdf runs on plain Qt, which needs this to work without a display.
                start.EnvironmentVariables["QT_QPA_PLATFORM"] = "offscreen";
                using (var process = Process.Start(start))
                {
                    process.StandardOutput.ReadToEnd();
                    string errors = process.StandardError.ReadToEnd();
                    process.WaitForExit();
                    if (!File.Exists(pdfFile) || new FileInfo(pdfFile).Length == 0)
                        throw new Exception("Cannot generate PDF: (exit code: " + process.ExitCode + ") " + errors);
                }
                return File.ReadAllBytes(pdfFile);
            }
            finally
            {
                if (File.Exists(htmlFile)) File.Delete(htmlFile);
                if (File.Exists(pdfFile)) File.Delete(pdfFile);
            }
        }

        private static void AddMargin(StringBuilder arguments, string option, float? millimetres)
        {
            if (millimetres.HasValue)
                arguments.Append(' ').Append(option).Append(' ').Append(millimetres.Value.ToString(CultureInfo.InvariantCulture)).Append("mm");
        }
    }
}

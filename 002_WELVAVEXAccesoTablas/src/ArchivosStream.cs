/*
 * Pairs a name with an in-memory stream and a MIME content type, so content travels together with
 * its name and media type. The first constructor takes an existing stream and always sets
 * text/html. The second maps an ETipoContenido value to a media type and leaves the stream unset.
 */
using System.IO;
using System.Net.Mime;

namespace WELVAVEX.AccesoTablas
{
    public class ArchivosStream
    {
        public string Nombre { get; set; }
        /// <summary>
        /// Public field, not a property. The first constructor assigns it; the second leaves it
        /// null, so callers of that form must assign it before reading.
        /// </summary>
        public MemoryStream Archivo;
        public ContentType ContentType { get; set; }

        public ArchivosStream(string pNombre, MemoryStream pArchivo)
        {
            Nombre = pNombre;
            Archivo = pArchivo;
            ContentType = new ContentType("text/html");
        }

        public ArchivosStream(string pNombre, ETipoContenido pTipo)
        {
            // Any value without its own case falls back to text/html, the same type the stream
            // constructor uses. Imagen maps to image/jpeg only, whatever the actual image format.
            switch (pTipo)
            {
                case ETipoContenido.TextoPlano:
                    ContentType = new ContentType("text/plain");
                    break;
                case ETipoContenido.HTML:
                    ContentType = new ContentType("text/html");
                    break;
                case ETipoContenido.XML:
                    ContentType = new ContentType("text/xml");
                    break;
                case ETipoContenido.PDF:
                    ContentType = new ContentType("application/pdf");
                    break;
                case ETipoContenido.Imagen:
                    ContentType = new ContentType("image/jpeg");
                    break;
                default:
                    ContentType = new ContentType("text/html");
                    break;
            }
            Nombre = pNombre;
        }
    }
}

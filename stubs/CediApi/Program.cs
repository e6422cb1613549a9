// Stand-in for the third-party warehouse (CEDI) web API, which can't be had here; not that API.
// It answers the four requests 023_WELVAVEXInterfazCedi TCediInterfaz.Solicitud_Web_SELTAVEX posts
// (<Interfaz_Url>InterfazQualeDex/InsertaDocumento, ListarDocumento, ActualizaDocumento,
// EliminaDocumento) on 127.0.0.1 and keeps, in memory, the documents it is sent. The body is the
// JSON of 023's Models.Documento (Credenciales with the action number in Tipo, and Data with the
// tables Control, Entrega, Pedido, Devolucion, Documento); the answer is Models.DocumentoResponse
// (Data as tables by name, Mensaje, HuboError). It keeps the rules of 023's SQL path on the same
// tables: a control is keyed by Tipo and Referencia1 to Referencia4, the control list gives rows of
// Tipo and Modo "E" with no error message, the delivery list filters on the keys of the row sent.
// Run: mono CediApi.exe [port] (default 5023); Interfaz_Url is then http://127.0.0.1:5023/

using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Threading;
using Newtonsoft.Json.Linq;

namespace CediApi
{
    public static class Program
    {
        public static void Main(string[] args)
        {
            string port = args.Length > 0 ? args[0] : Environment.GetEnvironmentVariable("CEDIAPI_PORT") ?? "5023";
            var server = new CediApiServer();
            server.Start("http://127.0.0.1:" + port + "/");
            Console.WriteLine("CEDI web API stand-in on http://127.0.0.1:" + port + "/");
            Thread.Sleep(Timeout.Infinite);
        }
    }

    public sealed class CediApiServer : IDisposable
    {
        private const string Control = "LORLEREN_SELTAVEX_CONTROL";
        private const string Entrega = "LORLEREN_SELTAVEX_ENV_ENTREGA";
        private static readonly string[] ClaveControl = { "Tipo", "Referencia1", "Referencia2", "Referencia3", "Referencia4" };
        private static readonly string[] ClaveEntrega = { "Proveedor", "Numero_Entrega", "Tipo_Pedido", "Numero_Solicitud", "ID_Producto", "Tipo_Linea" };

        private readonly HttpListener _Listener = new HttpListener();
        // The documents kept, by the name of the request's Data member (Control, Entrega, Pedido, ...).
        private readonly Dictionary<string, List<JObject>> _Tablas = new Dictionary<string, List<JObject>>();

        public void Start(string pPrefijo)
        {
            _Listener.Prefixes.Add(pPrefijo);
            _Listener.Start();
            new Thread(() =>
            {
                while (_Listener.IsListening)
                {
                    HttpListenerContext vContexto;
                    try { vContexto = _Listener.GetContext(); } catch (Exception) { return; }
                    Atender(vContexto);
                }
            }) { IsBackground = true }.Start();
        }

        public void Dispose() => _Listener.Close();

        private void Atender(HttpListenerContext pContexto)
        {
            int vEstado = 200;
            JObject vRespuesta;
            try
            {
                string vCuerpo = new StreamReader(pContexto.Request.InputStream, Encoding.UTF8).ReadToEnd();
                JObject vDocumento = JObject.Parse(vCuerpo);
                int vTipo = (int?)vDocumento["Credenciales"]?["Tipo"] ?? 0;
                JObject vData = vDocumento["Data"] as JObject ?? new JObject();
                string vAccion = pContexto.Request.Url.AbsolutePath.TrimEnd('/');
                lock (_Tablas)
                {
                    switch (vAccion.Substring(vAccion.LastIndexOf('/') + 1))
                    {
                        case "InsertaDocumento": vRespuesta = Inserta(vTipo, vData); break;
                        case "ListarDocumento": vRespuesta = Lista(vTipo, vData); break;
                        case "ActualizaDocumento": vRespuesta = Actualiza(vTipo, vData); break;
                        case "EliminaDocumento": vRespuesta = Elimina(vTipo, vData); break;
                        default: throw new InvalidOperationException("Accion no existe: " + vAccion);
                    }
                }
            }
            catch (Exception ex)
            {
                vEstado = 400;
                vRespuesta = Respuesta(null, ex.Message);
            }
            byte[] vBytes = Encoding.UTF8.GetBytes(vRespuesta.ToString());
            pContexto.Response.StatusCode = vEstado;
            pContexto.Response.ContentType = "application/json";
            pContexto.Response.OutputStream.Write(vBytes, 0, vBytes.Length);
            pContexto.Response.Close();
        }

        private static JObject Respuesta(JObject pData, string pError = null) =>
            new JObject { ["Data"] = pData, ["Mensaje"] = pError ?? "", ["HuboError"] = pError != null };

        private List<JObject> Tabla(string pNombre)
        {
            if (!_Tablas.TryGetValue(pNombre, out var vTabla)) _Tablas[pNombre] = vTabla = new List<JObject>();
            return vTabla;
        }

        private static IEnumerable<JObject> Filas(JObject pData, string pNombre) =>
            (pData[pNombre] as JArray)?.OfType<JObject>() ?? Enumerable.Empty<JObject>();

        // A value as text; null when absent, null or empty, so that 10 and "10" compare equal.
        private static string Valor(JObject pFila, string pCampo)
        {
            JToken vToken = pFila[pCampo];
            string vTexto = vToken == null || vToken.Type == JTokenType.Null ? null : vToken.ToString();
            return string.IsNullOrEmpty(vTexto) ? null : vTexto;
        }

        private static bool Coincide(JObject pFila, JObject pFiltro, IEnumerable<string> pCampos, bool pSoloConValor) =>
            pCampos.All(c => (pSoloConValor && Valor(pFiltro, c) == null) || Valor(pFila, c) == Valor(pFiltro, c));

        // Tipo 1 sends a control with its order lines, 2 a control with its return lines.
        private JObject Inserta(int pTipo, JObject pData)
        {
            if (pTipo != 1 && pTipo != 2) return Respuesta(null);
            string vDetalle = pTipo == 1 ? "Pedido" : "Devolucion";
            if (!Filas(pData, "Control").Any()) throw new InvalidOperationException("No existe registro de control");
            if (!Filas(pData, vDetalle).Any()) throw new InvalidOperationException("No existe registros de " + vDetalle.ToLower());
            foreach (JObject vFila in Filas(pData, "Control"))
            {
                if (Tabla("Control").Any(f => Coincide(f, vFila, ClaveControl, false)))
                    throw new InvalidOperationException("El documento " + Valor(vFila, "Referencia2") + " ya existe en la interfaz");
            }
            foreach (JProperty vMiembro in pData.Properties())
            {
                foreach (JObject vFila in Filas(pData, vMiembro.Name))
                {
                    var vCopia = (JObject)vFila.DeepClone();
                    if (vMiembro.Name == "Control" && Valor(vCopia, "Mensaje_Error") == null) vCopia["Mensaje_Error"] = "";
                    Tabla(vMiembro.Name).Add(vCopia);
                }
            }
            return Respuesta(null);
        }

        // Tipo 3 lists the pending controls, 4 the delivery lines of the delivery sent.
        private JObject Lista(int pTipo, JObject pData)
        {
            if (pTipo == 3)
            {
                var vFilas = Tabla("Control").Where(f => Valor(f, "Mensaje_Error") == null && Valor(f, "Tipo") == "E" && Valor(f, "Modo") == "E")
                    .Select(f => { var c = (JObject)f.DeepClone(); c.Remove("Mensaje_Error"); return c; });
                return Respuesta(new JObject { [Control] = new JArray(vFilas) });
            }
            if (pTipo == 4)
            {
                JObject vFiltro = Filas(pData, "Entrega").FirstOrDefault() ?? new JObject();
                var vFilas = Tabla("Entrega").Where(f => Coincide(f, vFiltro, new[] { "Numero_Entrega", "ID_Farmacia", "Numero_Solicitud", "Tipo_Pedido" }, true))
                    .Select(f => (JObject)f.DeepClone()).ToList();
                if (vFilas.Count == 0) throw new InvalidOperationException("No hay datos de entrega en la base de datos interfaz");
                // The totals 023's SQL path adds by window: per delivery and per product.
                foreach (JObject vFila in vFilas)
                {
                    var vEntrega = vFilas.Where(f => Valor(f, "Numero_Entrega") == Valor(vFila, "Numero_Entrega")).ToList();
                    var vProducto = vFilas.Where(f => Valor(f, "ID_Producto") == Valor(vFila, "ID_Producto")).ToList();
                    vFila["Cantidad_Lineas"] = vEntrega.Count(f => Valor(f, "Cantidad_Entregada") != null);
                    vFila["Cantidad_Items"] = vEntrega.Sum(f => (decimal?)f["Cantidad_Entregada"] ?? 0);
                    vFila["Sum_Cantidad_Solicitada"] = vProducto.Sum(f => (decimal?)f["Cantidad_Solicitada"] ?? 0);
                    vFila["Sum_Cantidad_Entregada"] = vProducto.Sum(f => (decimal?)f["Cantidad_Entregada"] ?? 0);
                }
                return Respuesta(new JObject { [Entrega] = new JArray(vFilas) });
            }
            return Respuesta(null);
        }

        // Tipo 5 sets the error message of a control, 6 that of a delivery line.
        private JObject Actualiza(int pTipo, JObject pData)
        {
            string vNombre = pTipo == 5 ? "Control" : pTipo == 6 ? "Entrega" : null;
            if (vNombre == null) return Respuesta(null);
            string[] vClave = pTipo == 5 ? ClaveControl.Take(4).ToArray() : ClaveEntrega;
            foreach (JObject vCambio in Filas(pData, vNombre))
                foreach (JObject vFila in Tabla(vNombre).Where(f => Coincide(f, vCambio, vClave, false)))
                    vFila["Mensaje_Error"] = vCambio["Mensaje_Error"];
            return Respuesta(null);
        }

        // Tipo 7 removes a control and its delivery lines; Referencia3/4 and Numero_Solicitud,
        // Tipo_Pedido narrow the match only when sent.
        private JObject Elimina(int pTipo, JObject pData)
        {
            if (pTipo != 7) return Respuesta(null);
            foreach (JObject vFiltro in Filas(pData, "Entrega"))
            {
                Tabla("Entrega").RemoveAll(f => Coincide(f, vFiltro, new[] { "Numero_Entrega", "ID_Farmacia" }, false)
                    && Coincide(f, vFiltro, new[] { "Numero_Solicitud", "Tipo_Pedido" }, true));
            }
            foreach (JObject vFiltro in Filas(pData, "Control"))
            {
                Tabla("Control").RemoveAll(f => Coincide(f, vFiltro, ClaveControl.Take(3), false)
                    && Coincide(f, vFiltro, ClaveControl.Skip(3), true));
            }
            return Respuesta(null);
        }
    }
}

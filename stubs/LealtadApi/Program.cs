// Stand-in for the loyalty-plan web API, which can't be had here; not that API.
// It answers, on 127.0.0.1, the requests that 027_WELVAVEXPlanLealtad (TLealtad, FrmSolicitaTarjeta,
// FrmTarjetaFisicaActivar) and 015 TLealtad post, with the bodies and answers they read:
//   <url>/Api/Tarjeta/Consulta_Tarjeta  card, balance and 24-hour accrual
//   <url>/Api/Tarjeta/Monedero_Acumula  SUMA adds the plan's percentage of pMonto to the balance, RESTA takes it
//                                       off (never below zero), DESCOMPROMETE releases pMonto of the committed
//                                       balance; pEs_Consulta "True" answers without keeping anything
//   <url>/Api/Tarjeta/Activar_Tarjeta   creates a card of a plan with pSaldo as its balance
//   <url>/Api/Plan/Consulta_Planes      the plans of a card type
// It keeps the plans it is started with and, in memory, the cards. Card numbers arrive encrypted as the
// clients send them (AES-ECB, key = MD5 of Valor_Llave_AES); the key is the setting LEALTADAPI_LLAVE_AES.
// A refusal is {"Exitoso":false,"Mensaje":...} (also as "mensaje", which some callers read).
// Run: mono LealtadApi.exe [port] [Plan_Id|Tipo_Tarjeta|Porcentaje|Nombre ...] (default port 5027);
// the clients' <url> is then http://127.0.0.1:5027

using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net;
using System.Security.Cryptography;
using System.Text;
using System.Threading;
using Newtonsoft.Json.Linq;

namespace LealtadApi
{
    /// <summary>
    /// Main takes the port from the first argument or LEALTADAPI_PORT and turns each later argument
    /// into a plan by splitting it on '|'. It then starts the listener and blocks forever. A single
    /// background thread takes requests one after another and handles each one under a lock on the
    /// card table. A body whose pConexion is empty is refused before its path is looked at. An
    /// unknown path gets status 404, and any exception while reading or handling a request gets
    /// 400, each with the refusal object. Monedero_Acumula and Activar_Tarjeta draw their six-digit
    /// Auth_Code from one shared counter.
    /// </summary>
    public static class Program
    {
        public static void Main(string[] args)
        {
            string port = args.Length > 0 ? args[0] : Environment.GetEnvironmentVariable("LEALTADAPI_PORT") ?? "5027";
            var server = new LealtadApiServer(Environment.GetEnvironmentVariable("LEALTADAPI_LLAVE_AES") ?? "");
            foreach (string vPlan in args.Skip(1))
            {
                string[] vCampos = vPlan.Split('|');
                server.AgregarPlan(int.Parse(vCampos[0]), int.Parse(vCampos[1]), double.Parse(vCampos[2], CultureInfo.InvariantCulture), vCampos[3]);
            }
            server.Start("http://127.0.0.1:" + port + "/");
            Console.WriteLine("Loyalty web API stand-in on http://127.0.0.1:" + port);
            Thread.Sleep(Timeout.Infinite);
        }
    }

    public sealed class LealtadApiServer : IDisposable
    {
        private sealed class Plan { public int Id, Tipo_Tarjeta; public double Porcentaje; public string Nombre; }
        private sealed class Tarjeta
        {
            public string Numero; public Plan Plan; public double Saldo, Comprometido;
            public List<KeyValuePair<DateTime, double>> Acumulaciones = new List<KeyValuePair<DateTime, double>>();
        }

        private readonly HttpListener _Listener = new HttpListener();
        private readonly string _Llave_AES;
        private readonly List<Plan> _Planes = new List<Plan>();
        // The cards by company and plain card number.
        private readonly Dictionary<string, Tarjeta> _Tarjetas = new Dictionary<string, Tarjeta>();
        private int _Autorizacion;

        public LealtadApiServer(string pLlave_AES) { _Llave_AES = pLlave_AES; }

        public void AgregarPlan(int pPlan_Id, int pTipo_Tarjeta, double pPorcentaje, string pNombre) =>
            _Planes.Add(new Plan { Id = pPlan_Id, Tipo_Tarjeta = pTipo_Tarjeta, Porcentaje = pPorcentaje, Nombre = pNombre });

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
                JObject vCuerpo = JObject.Parse(new StreamReader(pContexto.Request.InputStream, Encoding.UTF8).ReadToEnd());
                lock (_Tarjetas)
                {
                    if (Texto(vCuerpo, "pConexion") == "") vRespuesta = Rechazo("Conexión inválida");
                    else switch (pContexto.Request.Url.AbsolutePath.TrimEnd('/').ToLowerInvariant())
                    {
                        case "/api/tarjeta/consulta_tarjeta": vRespuesta = Consulta_Tarjeta(vCuerpo); break;
                        case "/api/tarjeta/monedero_acumula": vRespuesta = Monedero_Acumula(vCuerpo); break;
                        case "/api/tarjeta/activar_tarjeta": vRespuesta = Activar_Tarjeta(vCuerpo); break;
                        case "/api/plan/consulta_planes": vRespuesta = Consulta_Planes(vCuerpo); break;
                        default: vEstado = 404; vRespuesta = Rechazo("No existe " + pContexto.Request.Url.AbsolutePath); break;
                    }
                }
            }
            catch (Exception ex)
            {
                vEstado = 400;
                vRespuesta = Rechazo(ex.Message);
            }
            byte[] vBytes = Encoding.UTF8.GetBytes(vRespuesta.ToString());
            pContexto.Response.StatusCode = vEstado;
            pContexto.Response.ContentType = "application/json";
            pContexto.Response.OutputStream.Write(vBytes, 0, vBytes.Length);
            pContexto.Response.Close();
        }

        private static JObject Exito(JToken pDatos) => new JObject { ["Exitoso"] = true, ["Mensaje"] = "", ["Datos"] = pDatos };
        private static JObject Rechazo(string pMensaje) =>
            new JObject { ["Exitoso"] = false, ["Mensaje"] = pMensaje, ["mensaje"] = pMensaje, ["Datos"] = null };

        private static string Texto(JObject pCuerpo, string pCampo) => (string)pCuerpo[pCampo] ?? "";
        private static double Numero(JObject pCuerpo, string pCampo) =>
            Texto(pCuerpo, pCampo) == "" ? 0 : double.Parse(Texto(pCuerpo, pCampo), CultureInfo.InvariantCulture);

        // The inverse of the clients' EncriptarAES.
        private string Desencriptar(string pValor)
        {
            byte[] vMD5 = MD5.Create().ComputeHash(Encoding.ASCII.GetBytes(_Llave_AES));
            byte[] vLlave = new byte[32];
            Array.Copy(vMD5, 0, vLlave, 0, 16);
            Array.Copy(vMD5, 0, vLlave, 15, 16);
            using (var vAes = new RijndaelManaged { Key = vLlave, Mode = CipherMode.ECB })
            {
                byte[] vDatos = Convert.FromBase64String(pValor);
                return Encoding.ASCII.GetString(vAes.CreateDecryptor().TransformFinalBlock(vDatos, 0, vDatos.Length));
            }
        }

        private Tarjeta Buscar(JObject pCuerpo)
        {
            string vCifrada = Texto(pCuerpo, "pTarjeta");
            if (vCifrada == "") return null;
            string vNumero;
            try { vNumero = Desencriptar(vCifrada); } catch (Exception) { return null; }
            _Tarjetas.TryGetValue(Texto(pCuerpo, "pEmp_Id") + "|" + vNumero, out Tarjeta vTarjeta);
            return vTarjeta;
        }

        private static double Acumulado_24H(Tarjeta pTarjeta) =>
            pTarjeta.Acumulaciones.Where(a => a.Key > DateTime.Now.AddHours(-24)).Sum(a => a.Value);

        // Coupons and redemption codes are not kept: only a card is found.
        private JObject Consulta_Tarjeta(JObject pCuerpo)
        {
            Tarjeta vTarjeta = Buscar(pCuerpo);
            if (vTarjeta == null) return Rechazo("La tarjeta no fue encontrada");
            return Exito(new JObject
            {
                ["Tipo_Tarjeta"] = vTarjeta.Plan.Tipo_Tarjeta, ["Plan_Id"] = vTarjeta.Plan.Id, ["Plan_Nombre"] = vTarjeta.Plan.Nombre,
                ["Plan_Activo"] = true, ["Plan_Estado"] = "A", ["Tarjeta"] = vTarjeta.Numero, ["Socio_Id"] = 0, ["Socio_Nombre"] = "",
                ["Tarjeta_Disponible"] = vTarjeta.Saldo - vTarjeta.Comprometido, ["Tipo_Giftcard"] = 0,
                ["Acumulado_24H"] = Texto(pCuerpo, "pSolicita_Acumulado_24H") == "true" ? Acumulado_24H(vTarjeta) : 0,
                ["Cupon_Tipo"] = 0, ["Cupon_Monto"] = 0, ["Canje_Monto"] = 0, ["Tarjeta_Aplica_Validacion_Edad"] = false,
                ["Tarjeta_Edad_Minima_Permitida"] = 0, ["Acumula_FP_Monedero"] = 0, ["Monto_Minimo_Canje_FP_Monedero"] = 0,
                ["Cupon_Descripcion"] = "", ["Puntos_Canjear"] = 0, ["Puntos_Monto_Requerido_Canjear"] = 0, ["Canje_Articulos"] = new JArray()
            });
        }

        private JObject Monedero_Acumula(JObject pCuerpo)
        {
            Tarjeta vTarjeta = Buscar(pCuerpo);
            if (vTarjeta == null) return Rechazo("La tarjeta no fue encontrada");
            double vMonto = Numero(pCuerpo, "pMonto");
            double vAcumular = 0;
            double vComprometido = vTarjeta.Comprometido;
            switch (Texto(pCuerpo, "pTipo_Operacion"))
            {
                case "SUMA": vAcumular = Math.Round(vMonto * vTarjeta.Plan.Porcentaje / 100, 2); break;
                case "RESTA": vAcumular = -Math.Round(vMonto * vTarjeta.Plan.Porcentaje / 100, 2); break;
                case "DESCOMPROMETE": vComprometido = Math.Max(0, vComprometido - vMonto); break;
                default: return Rechazo("Tipo de operación inválido: " + Texto(pCuerpo, "pTipo_Operacion"));
            }
            if (vTarjeta.Saldo + vAcumular < 0) return Rechazo("Saldo insuficiente en la tarjeta");
            var vDatos = new JObject
            {
                ["Auth_Code"] = (++_Autorizacion).ToString("D6"), ["Saldo_Anterior"] = vTarjeta.Saldo, ["Monto_Acumular"] = vAcumular,
                ["Saldo_Final"] = vTarjeta.Saldo + vAcumular, ["Saldo_Comprometido"] = vComprometido,
                ["Saldo_Acum24H"] = Acumulado_24H(vTarjeta) + vAcumular, ["Articulo_Acum"] = new JArray()
            };
            if (!string.Equals(Texto(pCuerpo, "pEs_Consulta"), "true", StringComparison.OrdinalIgnoreCase))
            {
                vTarjeta.Saldo += vAcumular;
                vTarjeta.Comprometido = vComprometido;
                if (vAcumular != 0) vTarjeta.Acumulaciones.Add(new KeyValuePair<DateTime, double>(DateTime.Now, vAcumular));
            }
            return Exito(vDatos);
        }

        private JObject Activar_Tarjeta(JObject pCuerpo)
        {
            Plan vPlan = _Planes.FirstOrDefault(p => p.Id.ToString() == Texto(pCuerpo, "pPlan_Id") && p.Tipo_Tarjeta.ToString() == Texto(pCuerpo, "pTipo_Tarjeta"));
            if (vPlan == null) return Rechazo("El plan no existe para este tipo de tarjeta");
            string vNumero;
            try { vNumero = Desencriptar(Texto(pCuerpo, "pTarjeta")); } catch (Exception) { return Rechazo("La tarjeta no es válida"); }
            if (vNumero == "") return Rechazo("La tarjeta no es válida");
            string vClave = Texto(pCuerpo, "pEmp_Id") + "|" + vNumero;
            if (_Tarjetas.ContainsKey(vClave)) return Rechazo("La tarjeta ya está activa");
            var vTarjeta = new Tarjeta { Numero = vNumero, Plan = vPlan, Saldo = Numero(pCuerpo, "pSaldo") };
            _Tarjetas[vClave] = vTarjeta;
            return Exito(new JObject
            {
                ["Auth_Code"] = (++_Autorizacion).ToString("D6"), ["Plan_Id"] = vPlan.Id, ["Tipo_Tarjeta"] = vPlan.Tipo_Tarjeta,
                ["Tarjeta_Id"] = vNumero, ["Nombre"] = Texto(pCuerpo, "pNombre"), ["Saldo"] = vTarjeta.Saldo
            });
        }

        private JObject Consulta_Planes(JObject pCuerpo)
        {
            var vPlanes = _Planes.Where(p => p.Tipo_Tarjeta.ToString() == Texto(pCuerpo, "pTipo_Tarjeta")).ToList();
            if (vPlanes.Count == 0) return Rechazo("");
            return Exito(new JArray(vPlanes.Select(p => new JObject { ["Plan_Id"] = p.Id.ToString(), ["Plan_Nombre"] = p.Nombre })));
        }
    }
}

using System;
using System.Net;
using System.Net.Sockets;
using System.Reflection;
using System.Runtime.Serialization;
using WELVAVEX.PlanLealtad;
using Xunit;

namespace WELVAVEX.PlanLealtad.Tests
{
    /// <summary>Starts the loyalty web API stand-in on a free port of 127.0.0.1 with one wallet plan of 5 %,
    /// decrypting with TLealtad's own key.</summary>
    public sealed class ApiLealtad : IDisposable
    {
        public readonly string Url;
        private readonly LealtadApi.LealtadApiServer _Servidor;

        public ApiLealtad()
        {
            // Valor_Llave_AES is private and static, so it is read by reflection. If the field
            // were renamed, GetField would return null and the fixture's constructor would throw.
            string vLlave = (string)typeof(TLealtad).GetField("Valor_Llave_AES", BindingFlags.NonPublic | BindingFlags.Static).GetValue(null);
            _Servidor = new LealtadApi.LealtadApiServer(vLlave);
            // The tests activate and accrue against plan 7. Its 5 is the percent that turns a 200
            // sale into 10.
            _Servidor.AgregarPlan(7, 1, 5, "Monedero 5%");
            // Url has no trailing slash because callers append paths such as /Api/Tarjeta/...;
            // Start gets the prefix with the slash added.
            Url = "http://127.0.0.1:" + PuertoLibre();
            _Servidor.Start(Url + "/");
        }

        public static int PuertoLibre()
        {
            // Port 0 lets the OS choose an unused port. It is read back and the listener is
            // stopped, so the number is free to hand out, either to the server or, in SinServicio,
            // as an address where nothing listens.
            var vLibre = new TcpListener(IPAddress.Loopback, 0);
            vLibre.Start();
            int vPuerto = ((IPEndPoint)vLibre.LocalEndpoint).Port;
            vLibre.Stop();
            return vPuerto;
        }

        /// <summary>
        /// xUnit disposes the fixture after the class's last test, which releases the server and
        /// its port.
        /// </summary>
        public void Dispose() => _Servidor.Dispose();
    }

    public class LealtadTests : IClassFixture<ApiLealtad>
    {
        private readonly ApiLealtad _Api;
        /// <summary>
        /// xUnit builds a new test-class instance for each test, so each test gets its own
        /// TLealtad.
        /// </summary>
        private readonly TLealtad _Lealtad = new TLealtad();

        public LealtadTests(ApiLealtad pApi) { _Api = pApi; }

        /// <summary>
        /// Digits from the seventh on of DateTime.Ticks, put behind 27, give a new number on each
        /// call. For present dates Ticks has 18 digits, so the card is 14 digits long.
        /// </summary>
        private static string Tarjeta_Nueva() => "27" + DateTime.Now.Ticks.ToString().Substring(6);

        // As 015 TLealtad.Monedero_Acumular sends a sale (SUMA) or a return (RESTA).
        private MonederoAcumulaModel Acumular(string pUrl, string pOperacion, string pTarjeta, decimal pMonto) =>
            _Lealtad.Monedero_Acumular(pUrl + "/Api/Tarjeta/Monedero_Acumula", "llave", 27, pOperacion, 7, 1, pTarjeta, "",
                "27|1|1|1|100|5|1|9|PV", "100|2|100|0|0|1|60", "1|" + pMonto + "|0", "T1", pMonto, 5, 0, true, false, "", false);

        private TarjetaModel Consultar(string pUrl, string pTarjeta) =>
            _Lealtad.Consulta_Tarjeta(pUrl + "/Api/Tarjeta/Consulta_Tarjeta", "llave", 27, 1, pTarjeta, false, 0);

        [Fact]
        public void Monedero_Acumular_SumaAlSaldoQueLeeConsultaTarjeta()
        {
            string vTarjeta = Tarjeta_Nueva();
            TarjetaActivaModel vActiva = _Lealtad.Activar_Tarjeta(_Api.Url + "/Api/Tarjeta/Activar_Tarjeta", "llave", 27, 1, 1, 0, "T1", "5", 7, 1, vTarjeta, false, "", 10);
            Assert.Equal("", vActiva.Msg_Error);

            MonederoAcumulaModel vSuma = Acumular(_Api.Url, "SUMA", vTarjeta, 200m);
            Assert.Equal("", vSuma.Mensaje_Error);
            // The balance left by activation is 10. A SUMA of 200 at 5 % adds 200 × 0.05 = 10, so
            // the balance goes from 10 to 20.
            Assert.Equal(10, vSuma.Saldo_Anterior);
            Assert.Equal(10, vSuma.Monto_Acumular);
            Assert.Equal(20, vSuma.Saldo_Final);
            // A RESTA of 40 takes back 40 × 0.05 = 2, leaving 20 − 2 = 18.
            MonederoAcumulaModel vResta = Acumular(_Api.Url, "RESTA", vTarjeta, 40m);
            Assert.Equal(18, vResta.Saldo_Final);

            TarjetaModel vConsulta = Consultar(_Api.Url, vTarjeta);
            Assert.Equal("", vConsulta.Msg_Error);
            Assert.Equal(vTarjeta, vConsulta.Tarjeta);
            Assert.Equal(7, vConsulta.Plan_Id);
            Assert.Equal(18, vConsulta.Tarjeta_Disponible);
            // 8 is the 10 accrued by the sale minus the 2 returned; the 10 from activation is not
            // part of it.
            Assert.Equal(8, vConsulta.Acumulado_24H);
        }

        [Fact]
        public void UnaTarjetaRechazada_DevuelveElMensajeDelServicio()
        {
            // The refusal's text reaches the caller: Monedero_Acumular and Consulta_Tarjeta read "Mensaje".
            string vTarjeta = Tarjeta_Nueva();
            Assert.Equal("La tarjeta no fue encontrada", Acumular(_Api.Url, "SUMA", vTarjeta, 100m).Mensaje_Error);
            Assert.Equal("La tarjeta no fue encontrada", Consultar(_Api.Url, vTarjeta).Msg_Error);
        }

        [Fact]
        public void UnaTerminalYUnUsuarioConBarraInvertida_ActivanYAcumulan()
        {
            // Windows names such as CAJA\1 or DOMINIO\cajero reach the service as JSON text.
            string vTarjeta = Tarjeta_Nueva();
            // The terminal and user names contain backslashes, which the client must escape in the
            // JSON text for the service to read the request.
            TarjetaActivaModel vActiva = _Lealtad.Activar_Tarjeta(_Api.Url + "/Api/Tarjeta/Activar_Tarjeta", "llave", 27, 1, 1, 0, "CAJA\\1", "DOMINIO\\cajero", 7, 1, vTarjeta, false, "", 10);
            Assert.Equal("", vActiva.Msg_Error);

            MonederoAcumulaModel vSuma = _Lealtad.Monedero_Acumular(_Api.Url + "/Api/Tarjeta/Monedero_Acumula", "llave", 27, "SUMA", 7, 1, vTarjeta, "",
                "27|1|1|1|100|5|1|9|PV", "100|2|100|0|0|1|60", "1|200|0", "CAJA\\1", 200m, 5, 0, true, false, "", false);
            Assert.Equal("", vSuma.Mensaje_Error);
            // The same plan and amount as the first test give 20, so the backslash names change
            // nothing in the result.
            Assert.Equal(20, vSuma.Saldo_Final);
        }

        [Fact]
        public void FrmSolicitaTarjetaSocio_CifraLaTarjetaComoLaLeeElServicio()
        {
            // The member dialog sends the typed card to the same service as Consulta_Socio, which reads it with TLealtad's key.
            string vTarjeta = Tarjeta_Nueva();
            Assert.Equal("", _Lealtad.Activar_Tarjeta(_Api.Url + "/Api/Tarjeta/Activar_Tarjeta", "llave", 27, 1, 1, 0, "T1", "5", 7, 1, vTarjeta, false, "", 10).Msg_Error);
            Type vTipo = typeof(FrmSolicitaTarjetaSocio);
            // GetUninitializedObject creates the dialog without running its constructor, so no
            // window is built. SuppressFinalize keeps a finalizer from running on that half-made
            // object.
            object vDialogo = FormatterServices.GetUninitializedObject(vTipo);
            GC.SuppressFinalize(vDialogo);
            // The dialog's own key field is used, not TLealtad's. If the two keys differed, the
            // server could not read the card and the reply would not contain it.
            string vLlave = (string)vTipo.GetField("Valor_Llave_AES", BindingFlags.NonPublic | BindingFlags.Static).GetValue(null);
            string vCifrada = (string)vTipo.GetMethod("EncriptarAES", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(vDialogo, new object[] { vTarjeta, vLlave });
            // The JSON is built by hand so that only the dialog's encryption is under test. The
            // reply must carry the plain card number back.
            string vRespuesta = new WebClient().UploadString(_Api.Url + "/Api/Tarjeta/Consulta_Tarjeta", "{\"pConexion\":\"llave\",\"pEmp_Id\":\"27\",\"pTarjeta\":\"" + vCifrada + "\"}");
            Assert.Contains("\"Tarjeta\": \"" + vTarjeta + "\"", vRespuesta);
        }

        [Fact]
        public void SinServicio_NoLanzaYDevuelveElError()
        {
            // Nothing listens on the freed port, so each request fails. Both calls must catch that
            // failure and report it as a non-empty error text.
            string vCerrado = "http://127.0.0.1:" + ApiLealtad.PuertoLibre();
            Assert.False(string.IsNullOrEmpty(Acumular(vCerrado, "SUMA", "123", 100m).Mensaje_Error));
            Assert.False(string.IsNullOrEmpty(Consultar(vCerrado, "123").Msg_Error));
        }
    }
}

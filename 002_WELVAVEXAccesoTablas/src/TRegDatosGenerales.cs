/*
 * Gathers system-wide settings: on/off flags for optional modules and exports, a base currency
 * code, client and country strings, and the address and login for an LDCOM web service. The
 * constructor clears every flag and string. HayBancos is not assigned there, but as a bool it
 * still starts false.
 */
namespace WELVAVEX.AccesoTablas
{
    public class TRegDatosGenerales
    {
        public bool HayBancos { get; set; }
        public bool HayConta { get; set; }
        public int MonedaBase { get; set; }
        public bool HayServer { get; set; }
        public bool HayOperacion { get; set; }
        public bool HayOperacionNet { get; set; }
        public bool HayFood { get; set; }
        public bool HayRelojMarcador { get; set; }
        public bool ExportarSAP { get; set; }
        public string ClienteSistema { get; set; }
        public bool HayAutoGestion { get; set; }
        public string MsgError { get; set; }
        public string PaisInterfaz { get; set; }
        /// <summary>
        /// WSLDCOM holds the service address and the next two fields hold its login. All three
        /// start empty and are not validated here.
        /// </summary>
        public string WSLDCOM { get; set; }
        public string WSLDCOM_Usuario { get; set; }
        public string WSLDCOM_Password { get; set; }
        public bool InactivaUsuariosLDCOM { get; set; }

        public TRegDatosGenerales()
        {
            HayConta = false;
            MonedaBase = 0;
            HayServer = false;
            HayOperacion = false;
            HayOperacionNet = false;
            HayFood = false;
            HayRelojMarcador = false;
            ExportarSAP = false;
            ClienteSistema = "";
            HayAutoGestion = false;
            MsgError = "";
            PaisInterfaz = "";
            WSLDCOM = "";
            WSLDCOM_Usuario = "";
            WSLDCOM_Password = "";
            InactivaUsuariosLDCOM = false;
        }
    }
}

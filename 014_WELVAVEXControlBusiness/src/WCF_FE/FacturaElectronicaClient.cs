namespace WELVAVEX.ControlBusiness.WCF_FE {
    using System;
    
    
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    public class FacturaElectronicaClient : System.ServiceModel.ClientBase<IFacturaElectronica>, IFacturaElectronica {
        public FacturaElectronicaClient() {
        }
        
        public FacturaElectronicaClient(string endpointConfigurationName) : 
                base(endpointConfigurationName) {
        }
        
        public FacturaElectronicaClient(string endpointConfigurationName, string remoteAddress) : 
                base(endpointConfigurationName, remoteAddress) {
        }
        
        public FacturaElectronicaClient(string endpointConfigurationName, System.ServiceModel.EndpointAddress remoteAddress) : 
                base(endpointConfigurationName, remoteAddress) {
        }
        
        public FacturaElectronicaClient(System.ServiceModel.Channels.Binding binding, System.ServiceModel.EndpointAddress remoteAddress) : 
                base(binding, remoteAddress) {
        }
        
        public FacturaElectronicaResultado Insertar(Factura factura) {
            return base.Channel.Insertar(factura);
        }
        
        public System.Threading.Tasks.Task<FacturaElectronicaResultado> InsertarAsync(Factura factura) {
            return base.Channel.InsertarAsync(factura);
        }
        
        public FacturaElectronicaResultado InsertarConConsecutivo(Factura factura, string Consecutivo) {
            return base.Channel.InsertarConConsecutivo(factura, Consecutivo);
        }
        
        public System.Threading.Tasks.Task<FacturaElectronicaResultado> InsertarConConsecutivoAsync(Factura factura, string Consecutivo) {
            return base.Channel.InsertarConConsecutivoAsync(factura, Consecutivo);
        }
        
        public string Validar_Receptor(string pUsuario, string pPassword, string pReceptor, bool pConFormato) {
            return base.Channel.Validar_Receptor(pUsuario, pPassword, pReceptor, pConFormato);
        }
        
        public System.Threading.Tasks.Task<string> Validar_ReceptorAsync(string pUsuario, string pPassword, string pReceptor, bool pConFormato) {
            return base.Channel.Validar_ReceptorAsync(pUsuario, pPassword, pReceptor, pConFormato);
        }
        
        public long Validar_Receptor_Id(string pUsuario, string pPassword, string pReceptor, bool pConFormato) {
            return base.Channel.Validar_Receptor_Id(pUsuario, pPassword, pReceptor, pConFormato);
        }
        
        public System.Threading.Tasks.Task<long> Validar_Receptor_IdAsync(string pUsuario, string pPassword, string pReceptor, bool pConFormato) {
            return base.Channel.Validar_Receptor_IdAsync(pUsuario, pPassword, pReceptor, pConFormato);
        }
        
        public long Validar_Emisor(string pSucursal) {
            return base.Channel.Validar_Emisor(pSucursal);
        }
        
        public System.Threading.Tasks.Task<long> Validar_EmisorAsync(string pSucursal) {
            return base.Channel.Validar_EmisorAsync(pSucursal);
        }
        
        public string Devuelve_Origen() {
            return base.Channel.Devuelve_Origen();
        }
        
        public System.Threading.Tasks.Task<string> Devuelve_OrigenAsync() {
            return base.Channel.Devuelve_OrigenAsync();
        }
        
        public bool Beat() {
            return base.Channel.Beat();
        }
        
        public System.Threading.Tasks.Task<bool> BeatAsync() {
            return base.Channel.BeatAsync();
        }
        
        public string Inserta_Receptor(string pJSONReceptor) {
            return base.Channel.Inserta_Receptor(pJSONReceptor);
        }
        
        public System.Threading.Tasks.Task<string> Inserta_ReceptorAsync(string pJSONReceptor) {
            return base.Channel.Inserta_ReceptorAsync(pJSONReceptor);
        }
        
        public bool EnvioCorreos() {
            return base.Channel.EnvioCorreos();
        }
        
        public System.Threading.Tasks.Task<bool> EnvioCorreosAsync() {
            return base.Channel.EnvioCorreosAsync();
        }
        
        public string ProbarConexion() {
            return base.Channel.ProbarConexion();
        }
        
        public System.Threading.Tasks.Task<string> ProbarConexionAsync() {
            return base.Channel.ProbarConexionAsync();
        }
        
        public string TipoIdentificacion_Lista() {
            return base.Channel.TipoIdentificacion_Lista();
        }
        
        public System.Threading.Tasks.Task<string> TipoIdentificacion_ListaAsync() {
            return base.Channel.TipoIdentificacion_ListaAsync();
        }
        
        public string InsertarDocumentosConciliacionAuxiliar(string Json) {
            return base.Channel.InsertarDocumentosConciliacionAuxiliar(Json);
        }
        
        public System.Threading.Tasks.Task<string> InsertarDocumentosConciliacionAuxiliarAsync(string Json) {
            return base.Channel.InsertarDocumentosConciliacionAuxiliarAsync(Json);
        }
        
        public string InsertarArticulosAuxiliar(string Json) {
            return base.Channel.InsertarArticulosAuxiliar(Json);
        }
        
        public System.Threading.Tasks.Task<string> InsertarArticulosAuxiliarAsync(string Json) {
            return base.Channel.InsertarArticulosAuxiliarAsync(Json);
        }
        
        public FacturaElectronicaResultado ConsultarFactura(string NumDocumento) {
            return base.Channel.ConsultarFactura(NumDocumento);
        }
        
        public System.Threading.Tasks.Task<FacturaElectronicaResultado> ConsultarFacturaAsync(string NumDocumento) {
            return base.Channel.ConsultarFacturaAsync(NumDocumento);
        }
        
        public string ValidarDocumentoExoneracion(Exoneracion exo) {
            return base.Channel.ValidarDocumentoExoneracion(exo);
        }
        
        public System.Threading.Tasks.Task<string> ValidarDocumentoExoneracionAsync(Exoneracion exo) {
            return base.Channel.ValidarDocumentoExoneracionAsync(exo);
        }
        
        public string ObtenerDocumentosRecepcion(string pNumIdentificacion, string pNumConsecutivo) {
            return base.Channel.ObtenerDocumentosRecepcion(pNumIdentificacion, pNumConsecutivo);
        }
        
        public System.Threading.Tasks.Task<string> ObtenerDocumentosRecepcionAsync(string pNumIdentificacion, string pNumConsecutivo) {
            return base.Channel.ObtenerDocumentosRecepcionAsync(pNumIdentificacion, pNumConsecutivo);
        }
        
        public string ValidarIdentificacionReceptorAPI(string pIdentificacion) {
            return base.Channel.ValidarIdentificacionReceptorAPI(pIdentificacion);
        }
        
        public System.Threading.Tasks.Task<string> ValidarIdentificacionReceptorAPIAsync(string pIdentificacion) {
            return base.Channel.ValidarIdentificacionReceptorAPIAsync(pIdentificacion);
        }
        
        public string ObtenerDocumentosRecepcionPorFechas(int pIdEmisor, System.DateTime pFechaInicio, System.DateTime pFechaFin) {
            return base.Channel.ObtenerDocumentosRecepcionPorFechas(pIdEmisor, pFechaInicio, pFechaFin);
        }
        
        public System.Threading.Tasks.Task<string> ObtenerDocumentosRecepcionPorFechasAsync(int pIdEmisor, System.DateTime pFechaInicio, System.DateTime pFechaFin) {
            return base.Channel.ObtenerDocumentosRecepcionPorFechasAsync(pIdEmisor, pFechaInicio, pFechaFin);
        }
        
        public string ObtenerDocumentoRecepcionPorClave(int pIdEmisor, string pClaveNumerica) {
            return base.Channel.ObtenerDocumentoRecepcionPorClave(pIdEmisor, pClaveNumerica);
        }
        
        public System.Threading.Tasks.Task<string> ObtenerDocumentoRecepcionPorClaveAsync(int pIdEmisor, string pClaveNumerica) {
            return base.Channel.ObtenerDocumentoRecepcionPorClaveAsync(pIdEmisor, pClaveNumerica);
        }
        
        public string ObtenerCABYSPorCodigo(string pCodigo) {
            return base.Channel.ObtenerCABYSPorCodigo(pCodigo);
        }
        
        public System.Threading.Tasks.Task<string> ObtenerCABYSPorCodigoAsync(string pCodigo) {
            return base.Channel.ObtenerCABYSPorCodigoAsync(pCodigo);
        }
        
        public string ObtenerCABYSPorFecha(System.DateTime pFecha, int pConsecutivo) {
            return base.Channel.ObtenerCABYSPorFecha(pFecha, pConsecutivo);
        }
        
        public System.Threading.Tasks.Task<string> ObtenerCABYSPorFechaAsync(System.DateTime pFecha, int pConsecutivo) {
            return base.Channel.ObtenerCABYSPorFechaAsync(pFecha, pConsecutivo);
        }
        
        public string ValidarCABYSExiste(string pCodigo) {
            return base.Channel.ValidarCABYSExiste(pCodigo);
        }
        
        public System.Threading.Tasks.Task<string> ValidarCABYSExisteAsync(string pCodigo) {
            return base.Channel.ValidarCABYSExisteAsync(pCodigo);
        }
    }
}

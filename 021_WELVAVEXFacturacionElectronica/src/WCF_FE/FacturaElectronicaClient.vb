' Forwards calls to the remote IFacturaElectronica service. The class extends ClientBase for that
' contract, and each method passes its arguments unchanged to the channel ClientBase creates, then
' returns the service's reply. Each operation has a blocking form and an Async form that returns a
' Task. The constructors only choose how the endpoint is found: from a named configuration entry,
' with an address override, or from an explicit binding. The endpoint is therefore fixed when the
' client is created.
Namespace WCF_FE

    ''' <summary>
    ''' DebuggerStepThrough makes the debugger step over these one-line forwarders. The
    ''' GeneratedCode attribute marks the class as produced by a code generator, so edits here are
    ''' lost if it is generated again.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThrough(),
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")>
    Public Class FacturaElectronicaClient
        Inherits System.ServiceModel.ClientBase(Of IFacturaElectronica)
        Implements IFacturaElectronica

        ''' <summary>
        ''' Uses the endpoint configured for this contract in the application configuration file.
        ''' WCF throws if it finds none, or more than one without a name.
        ''' </summary>
        Public Sub New()
            MyBase.New()
        End Sub

        Public Sub New(ByVal endpointConfigurationName As String)
            MyBase.New(endpointConfigurationName)
        End Sub

        ''' <summary>
        ''' remoteAddress replaces the address of the named configuration entry, while the binding
        ''' and behaviours still come from that entry.
        ''' </summary>
        Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As String)
            MyBase.New(endpointConfigurationName, remoteAddress)
        End Sub

        Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
            MyBase.New(endpointConfigurationName, remoteAddress)
        End Sub

        ''' <summary>
        ''' Needs no configuration file, because the binding and address passed in fully define the
        ''' endpoint.
        ''' </summary>
        Public Sub New(ByVal binding As System.ServiceModel.Channels.Binding, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
            MyBase.New(binding, remoteAddress)
        End Sub

        Public Function Insertar(ByVal factura As Factura) As FacturaElectronicaResultado Implements IFacturaElectronica.Insertar
            ' The channel is opened on first use. A communication failure faults it, after which
            ' the client has to be aborted and a new one created.
            Return MyBase.Channel.Insertar(factura)
        End Function

        Public Function InsertarAsync(ByVal factura As Factura) As System.Threading.Tasks.Task(Of FacturaElectronicaResultado) Implements IFacturaElectronica.InsertarAsync
            ' The Task is returned without awaiting, so service errors surface only when the
            ' caller awaits it.
            Return MyBase.Channel.InsertarAsync(factura)
        End Function

        ''' <summary>
        ''' User name and password travel as ordinary arguments on every call. The receptor string
        ''' and pConFormato reach the service unchanged, and the service alone decides the reply.
        ''' </summary>
        Public Function Validar_Receptor(ByVal pUsuario As String, ByVal pPassword As String, ByVal pReceptor As String, ByVal pConFormato As Boolean) As String Implements IFacturaElectronica.Validar_Receptor
            Return MyBase.Channel.Validar_Receptor(pUsuario, pPassword, pReceptor, pConFormato)
        End Function

        Public Function Validar_ReceptorAsync(ByVal pUsuario As String, ByVal pPassword As String, ByVal pReceptor As String, ByVal pConFormato As Boolean) As System.Threading.Tasks.Task(Of String) Implements IFacturaElectronica.Validar_ReceptorAsync
            Return MyBase.Channel.Validar_ReceptorAsync(pUsuario, pPassword, pReceptor, pConFormato)
        End Function

        ''' <summary>
        ''' Same arguments as Validar_Receptor, but the service answers with a Long instead of a
        ''' string.
        ''' </summary>
        Public Function Validar_Receptor_Id(ByVal pUsuario As String, ByVal pPassword As String, ByVal pReceptor As String, ByVal pConFormato As Boolean) As Long Implements IFacturaElectronica.Validar_Receptor_Id
            Return MyBase.Channel.Validar_Receptor_Id(pUsuario, pPassword, pReceptor, pConFormato)
        End Function

        Public Function Validar_Receptor_IdAsync(ByVal pUsuario As String, ByVal pPassword As String, ByVal pReceptor As String, ByVal pConFormato As Boolean) As System.Threading.Tasks.Task(Of Long) Implements IFacturaElectronica.Validar_Receptor_IdAsync
            Return MyBase.Channel.Validar_Receptor_IdAsync(pUsuario, pPassword, pReceptor, pConFormato)
        End Function

        Public Function Validar_Emisor(ByVal pSucursal As String) As Long Implements IFacturaElectronica.Validar_Emisor
            Return MyBase.Channel.Validar_Emisor(pSucursal)
        End Function

        Public Function Validar_EmisorAsync(ByVal pSucursal As String) As System.Threading.Tasks.Task(Of Long) Implements IFacturaElectronica.Validar_EmisorAsync
            Return MyBase.Channel.Validar_EmisorAsync(pSucursal)
        End Function

        Public Function Devuelve_Origen() As String Implements IFacturaElectronica.Devuelve_Origen
            Return MyBase.Channel.Devuelve_Origen()
        End Function

        Public Function Devuelve_OrigenAsync() As System.Threading.Tasks.Task(Of String) Implements IFacturaElectronica.Devuelve_OrigenAsync
            Return MyBase.Channel.Devuelve_OrigenAsync()
        End Function

        ''' <summary>
        ''' Takes no arguments, so a failure here can only come from the connection or the service
        ''' itself.
        ''' </summary>
        Public Function Beat() As Boolean Implements IFacturaElectronica.Beat
            Return MyBase.Channel.Beat()
        End Function

        Public Function BeatAsync() As System.Threading.Tasks.Task(Of Boolean) Implements IFacturaElectronica.BeatAsync
            Return MyBase.Channel.BeatAsync()
        End Function

        ''' <summary>
        ''' The receptor is sent as one JSON string and the reply is a string, so the shape of both
        ''' is defined only by the service.
        ''' </summary>
        Public Function Inserta_Receptor(ByVal pJSONReceptor As String) As String Implements IFacturaElectronica.Inserta_Receptor
            Return MyBase.Channel.Inserta_Receptor(pJSONReceptor)
        End Function

        Public Function Inserta_ReceptorAsync(ByVal pJSONReceptor As String) As System.Threading.Tasks.Task(Of String) Implements IFacturaElectronica.Inserta_ReceptorAsync
            Return MyBase.Channel.Inserta_ReceptorAsync(pJSONReceptor)
        End Function

        Public Function EnvioCorreos() As Boolean Implements IFacturaElectronica.EnvioCorreos
            Return MyBase.Channel.EnvioCorreos()
        End Function

        Public Function EnvioCorreosAsync() As System.Threading.Tasks.Task(Of Boolean) Implements IFacturaElectronica.EnvioCorreosAsync
            Return MyBase.Channel.EnvioCorreosAsync()
        End Function

        Public Function ProbarConexion() As String Implements IFacturaElectronica.ProbarConexion
            Return MyBase.Channel.ProbarConexion()
        End Function

        Public Function ProbarConexionAsync() As System.Threading.Tasks.Task(Of String) Implements IFacturaElectronica.ProbarConexionAsync
            Return MyBase.Channel.ProbarConexionAsync()
        End Function

        Public Function TipoIdentificacion_Lista() As String Implements IFacturaElectronica.TipoIdentificacion_Lista
            Return MyBase.Channel.TipoIdentificacion_Lista()
        End Function

        Public Function TipoIdentificacion_ListaAsync() As System.Threading.Tasks.Task(Of String) Implements IFacturaElectronica.TipoIdentificacion_ListaAsync
            Return MyBase.Channel.TipoIdentificacion_ListaAsync()
        End Function

        ''' <summary>
        ''' Looks up a document by its number and returns the same result type as Insertar.
        ''' </summary>
        Public Function ConsultarFactura(ByVal NumDocumento As String) As FacturaElectronicaResultado Implements IFacturaElectronica.ConsultarFactura
            Return MyBase.Channel.ConsultarFactura(NumDocumento)
        End Function

        Public Function ConsultarFacturaAsync(ByVal NumDocumento As String) As System.Threading.Tasks.Task(Of FacturaElectronicaResultado) Implements IFacturaElectronica.ConsultarFacturaAsync
            Return MyBase.Channel.ConsultarFacturaAsync(NumDocumento)
        End Function

        ''' <summary>
        ''' The Exoneracion object is serialized by the channel, and the string reply comes straight
        ''' from the service.
        ''' </summary>
        Public Function ValidarDocumentoExoneracion(ByVal exo As Exoneracion) As String Implements IFacturaElectronica.ValidarDocumentoExoneracion
            Return MyBase.Channel.ValidarDocumentoExoneracion(exo)
        End Function

        Public Function ValidarDocumentoExoneracionAsync(ByVal exo As Exoneracion) As System.Threading.Tasks.Task(Of String) Implements IFacturaElectronica.ValidarDocumentoExoneracionAsync
            Return MyBase.Channel.ValidarDocumentoExoneracionAsync(exo)
        End Function
    End Class
End Namespace

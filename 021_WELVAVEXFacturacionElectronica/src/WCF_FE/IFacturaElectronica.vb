' Client-side WCF contract for the electronic-invoice service, used through a channel or proxy to
' reach the remote operations. Each operation is declared twice, once blocking and once returning
' a Task. Both declarations carry the same Action and ReplyAction, so WCF treats them as one
' operation on the wire, and the caller chooses whether to block or await. ConfigurationName ties
' the contract to the client endpoint entry named WCF_FE.IFacturaElectronica. Changing any Action
' string, parameter name or DataContract namespace breaks message matching with the service.
Imports System.CodeDom.Compiler
Imports System.ServiceModel

Namespace WCF_FE
    <ServiceContract(ConfigurationName:="WCF_FE.IFacturaElectronica"), GeneratedCode("System.ServiceModel", "4.0.0.0")>
    Public Interface IFacturaElectronica
        ''' <summary>
        ''' Sends a Factura data contract. The service's outcome comes back as a
        ''' FacturaElectronicaResultado rather than as a fault.
        ''' </summary>
        <OperationContract(Action:="http://tempuri.org/IFacturaElectronica/Insertar", ReplyAction:="http://tempuri.org/IFacturaElectronica/InsertarResponse")>
        Function Insertar(ByVal factura As Factura) As FacturaElectronicaResultado

        <OperationContract(Action:="http://tempuri.org/IFacturaElectronica/Insertar", ReplyAction:="http://tempuri.org/IFacturaElectronica/InsertarResponse")>
        Function InsertarAsync(ByVal factura As Factura) As Task(Of FacturaElectronicaResultado)

        ''' <summary>
        ''' User and password travel as ordinary parameters in the message body, in the same call
        ''' that validates pReceptor. The parameter names are part of the message, so renaming them
        ''' changes what the service receives.
        ''' </summary>
        <OperationContract(Action:="http://tempuri.org/IFacturaElectronica/Validar_Receptor", ReplyAction:="http://tempuri.org/IFacturaElectronica/Validar_ReceptorResponse")>
        Function Validar_Receptor(ByVal pUsuario As String, ByVal pPassword As String, ByVal pReceptor As String, ByVal pConFormato As Boolean) As String

        <OperationContract(Action:="http://tempuri.org/IFacturaElectronica/Validar_Receptor", ReplyAction:="http://tempuri.org/IFacturaElectronica/Validar_ReceptorResponse")>
        Function Validar_ReceptorAsync(ByVal pUsuario As String, ByVal pPassword As String, ByVal pReceptor As String, ByVal pConFormato As Boolean) As Task(Of String)

        ''' <summary>
        ''' Same inputs as Validar_Receptor, but the service answers with a Long instead of a
        ''' string.
        ''' </summary>
        <OperationContract(Action:="http://tempuri.org/IFacturaElectronica/Validar_Receptor_Id", ReplyAction:="http://tempuri.org/IFacturaElectronica/Validar_Receptor_IdResponse")>
        Function Validar_Receptor_Id(ByVal pUsuario As String, ByVal pPassword As String, ByVal pReceptor As String, ByVal pConFormato As Boolean) As Long

        <OperationContract(Action:="http://tempuri.org/IFacturaElectronica/Validar_Receptor_Id", ReplyAction:="http://tempuri.org/IFacturaElectronica/Validar_Receptor_IdResponse")>
        Function Validar_Receptor_IdAsync(ByVal pUsuario As String, ByVal pPassword As String, ByVal pReceptor As String, ByVal pConFormato As Boolean) As Task(Of Long)

        ''' <summary>
        ''' Takes the branch as a string and returns a Long from the service.
        ''' </summary>
        <OperationContract(Action:="http://tempuri.org/IFacturaElectronica/Validar_Emisor", ReplyAction:="http://tempuri.org/IFacturaElectronica/Validar_EmisorResponse")>
        Function Validar_Emisor(ByVal pSucursal As String) As Long

        <OperationContract(Action:="http://tempuri.org/IFacturaElectronica/Validar_Emisor", ReplyAction:="http://tempuri.org/IFacturaElectronica/Validar_EmisorResponse")>
        Function Validar_EmisorAsync(ByVal pSucursal As String) As Task(Of Long)

        <OperationContract(Action:="http://tempuri.org/IFacturaElectronica/Devuelve_Origen", ReplyAction:="http://tempuri.org/IFacturaElectronica/Devuelve_OrigenResponse")>
        Function Devuelve_Origen() As String

        <OperationContract(Action:="http://tempuri.org/IFacturaElectronica/Devuelve_Origen", ReplyAction:="http://tempuri.org/IFacturaElectronica/Devuelve_OrigenResponse")>
        Function Devuelve_OrigenAsync() As Task(Of String)

        ''' <summary>
        ''' Parameterless Boolean round trip that callers can use to see whether the service
        ''' answers.
        ''' </summary>
        <OperationContract(Action:="http://tempuri.org/IFacturaElectronica/Beat", ReplyAction:="http://tempuri.org/IFacturaElectronica/BeatResponse")>
        Function Beat() As Boolean

        <OperationContract(Action:="http://tempuri.org/IFacturaElectronica/Beat", ReplyAction:="http://tempuri.org/IFacturaElectronica/BeatResponse")>
        Function BeatAsync() As Task(Of Boolean)

        ''' <summary>
        ''' The receptor is sent as a JSON text string rather than as a data contract, so the
        ''' service parses the payload. The reply is also a plain string.
        ''' </summary>
        <OperationContract(Action:="http://tempuri.org/IFacturaElectronica/Inserta_Receptor", ReplyAction:="http://tempuri.org/IFacturaElectronica/Inserta_ReceptorResponse")>
        Function Inserta_Receptor(ByVal pJSONReceptor As String) As String

        <OperationContract(Action:="http://tempuri.org/IFacturaElectronica/Inserta_Receptor", ReplyAction:="http://tempuri.org/IFacturaElectronica/Inserta_ReceptorResponse")>
        Function Inserta_ReceptorAsync(ByVal pJSONReceptor As String) As Task(Of String)

        ''' <summary>
        ''' Takes no arguments, so the client sends no data for it and receives only a Boolean.
        ''' </summary>
        <OperationContract(Action:="http://tempuri.org/IFacturaElectronica/EnvioCorreos", ReplyAction:="http://tempuri.org/IFacturaElectronica/EnvioCorreosResponse")>
        Function EnvioCorreos() As Boolean

        <OperationContract(Action:="http://tempuri.org/IFacturaElectronica/EnvioCorreos", ReplyAction:="http://tempuri.org/IFacturaElectronica/EnvioCorreosResponse")>
        Function EnvioCorreosAsync() As Task(Of Boolean)

        ''' <summary>
        ''' Like Beat, this takes no parameters, but it returns a string instead of a Boolean.
        ''' </summary>
        <OperationContract(Action:="http://tempuri.org/IFacturaElectronica/ProbarConexion", ReplyAction:="http://tempuri.org/IFacturaElectronica/ProbarConexionResponse")>
        Function ProbarConexion() As String

        <OperationContract(Action:="http://tempuri.org/IFacturaElectronica/ProbarConexion", ReplyAction:="http://tempuri.org/IFacturaElectronica/ProbarConexionResponse")>
        Function ProbarConexionAsync() As Task(Of String)

        ''' <summary>
        ''' The list comes back as a single string rather than a typed collection, so the caller
        ''' must parse it.
        ''' </summary>
        <OperationContract(Action:="http://tempuri.org/IFacturaElectronica/TipoIdentificacion_Lista", ReplyAction:="http://tempuri.org/IFacturaElectronica/TipoIdentificacion_ListaResponse")>
        Function TipoIdentificacion_Lista() As String

        <OperationContract(Action:="http://tempuri.org/IFacturaElectronica/TipoIdentificacion_Lista", ReplyAction:="http://tempuri.org/IFacturaElectronica/TipoIdentificacion_ListaResponse")>
        Function TipoIdentificacion_ListaAsync() As Task(Of String)

        ''' <summary>
        ''' Looks up an existing invoice by its document number and reuses the same result type as
        ''' Insertar.
        ''' </summary>
        <OperationContract(Action:="http://tempuri.org/IFacturaElectronica/ConsultarFactura", ReplyAction:="http://tempuri.org/IFacturaElectronica/ConsultarFacturaResponse")>
        Function ConsultarFactura(ByVal NumDocumento As String) As FacturaElectronicaResultado

        <OperationContract(Action:="http://tempuri.org/IFacturaElectronica/ConsultarFactura", ReplyAction:="http://tempuri.org/IFacturaElectronica/ConsultarFacturaResponse")>
        Function ConsultarFacturaAsync(ByVal NumDocumento As String) As Task(Of FacturaElectronicaResultado)

        ''' <summary>
        ''' Sends an Exoneracion data contract and receives the service's answer as a string.
        ''' </summary>
        <OperationContract(Action:="http://tempuri.org/IFacturaElectronica/ValidarDocumentoExoneracion", ReplyAction:="http://tempuri.org/IFacturaElectronica/ValidarDocumentoExoneracionResponse")>
        Function ValidarDocumentoExoneracion(ByVal exo As Exoneracion) As String

        <OperationContract(Action:="http://tempuri.org/IFacturaElectronica/ValidarDocumentoExoneracion", ReplyAction:="http://tempuri.org/IFacturaElectronica/ValidarDocumentoExoneracionResponse")>
        Function ValidarDocumentoExoneracionAsync(ByVal exo As Exoneracion) As Task(Of String)

    End Interface
End Namespace

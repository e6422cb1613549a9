' Stand-in for the outside e-invoicing service that 021's WCF_FE client calls, which can't be had
' here; not that service. It serves the contract IFacturaElectronica (the names, namespaces and SOAP
' actions of 021 WCF_FE/IFacturaElectronica.vb, with 021's data contracts) over basicHttpBinding on
' 127.0.0.1, keeps in memory what it is sent (receptors, documents, the consecutive numbers it gives
' them) and answers from that. No certificate, signature or tax authority: a document gets its
' consecutive number and key at once. The branches with a loaded certificate (emisores) are given on
' the command line as sucursal=emisor.
' Run: mono FacturaElectronicaService.exe [port] [sucursal=emisor ...] [origen=id] (default port 5021);
' the company parameter Url_Servicio_FE (Servicio_FE_Url) is then http://127.0.0.1:<port>/FacturaElectronica.svc
Imports System.ServiceModel
Imports Newtonsoft.Json
Imports WELVAVEX.FacturacionElectronica
Imports WELVAVEX.FacturacionElectronica.WCF_FE

<ServiceContract(Name:="IFacturaElectronica", [Namespace]:="http://tempuri.org/")>
Public Interface IFacturaElectronica
    <OperationContract(Action:="http://tempuri.org/IFacturaElectronica/Insertar", ReplyAction:="http://tempuri.org/IFacturaElectronica/InsertarResponse")>
    Function Insertar(ByVal factura As Factura) As FacturaElectronicaResultado
    <OperationContract(Action:="http://tempuri.org/IFacturaElectronica/Validar_Receptor", ReplyAction:="http://tempuri.org/IFacturaElectronica/Validar_ReceptorResponse")>
    Function Validar_Receptor(ByVal pUsuario As String, ByVal pPassword As String, ByVal pReceptor As String, ByVal pConFormato As Boolean) As String
    <OperationContract(Action:="http://tempuri.org/IFacturaElectronica/Validar_Receptor_Id", ReplyAction:="http://tempuri.org/IFacturaElectronica/Validar_Receptor_IdResponse")>
    Function Validar_Receptor_Id(ByVal pUsuario As String, ByVal pPassword As String, ByVal pReceptor As String, ByVal pConFormato As Boolean) As Long
    <OperationContract(Action:="http://tempuri.org/IFacturaElectronica/Validar_Emisor", ReplyAction:="http://tempuri.org/IFacturaElectronica/Validar_EmisorResponse")>
    Function Validar_Emisor(ByVal pSucursal As String) As Long
    <OperationContract(Action:="http://tempuri.org/IFacturaElectronica/Devuelve_Origen", ReplyAction:="http://tempuri.org/IFacturaElectronica/Devuelve_OrigenResponse")>
    Function Devuelve_Origen() As String
    <OperationContract(Action:="http://tempuri.org/IFacturaElectronica/Beat", ReplyAction:="http://tempuri.org/IFacturaElectronica/BeatResponse")>
    Function Beat() As Boolean
    <OperationContract(Action:="http://tempuri.org/IFacturaElectronica/Inserta_Receptor", ReplyAction:="http://tempuri.org/IFacturaElectronica/Inserta_ReceptorResponse")>
    Function Inserta_Receptor(ByVal pJSONReceptor As String) As String
    <OperationContract(Action:="http://tempuri.org/IFacturaElectronica/EnvioCorreos", ReplyAction:="http://tempuri.org/IFacturaElectronica/EnvioCorreosResponse")>
    Function EnvioCorreos() As Boolean
    <OperationContract(Action:="http://tempuri.org/IFacturaElectronica/ProbarConexion", ReplyAction:="http://tempuri.org/IFacturaElectronica/ProbarConexionResponse")>
    Function ProbarConexion() As String
    <OperationContract(Action:="http://tempuri.org/IFacturaElectronica/TipoIdentificacion_Lista", ReplyAction:="http://tempuri.org/IFacturaElectronica/TipoIdentificacion_ListaResponse")>
    Function TipoIdentificacion_Lista() As String
    <OperationContract(Action:="http://tempuri.org/IFacturaElectronica/ConsultarFactura", ReplyAction:="http://tempuri.org/IFacturaElectronica/ConsultarFacturaResponse")>
    Function ConsultarFactura(ByVal NumDocumento As String) As FacturaElectronicaResultado
    <OperationContract(Action:="http://tempuri.org/IFacturaElectronica/ValidarDocumentoExoneracion", ReplyAction:="http://tempuri.org/IFacturaElectronica/ValidarDocumentoExoneracionResponse")>
    Function ValidarDocumentoExoneracion(ByVal exo As Exoneracion) As String
End Interface

''' <summary>
''' One instance serves every call, one call at a time, so the lists below need no locks.
''' </summary>
<ServiceBehavior(InstanceContextMode:=InstanceContextMode.Single, ConcurrencyMode:=ConcurrencyMode.Single)>
Public Class FacturaElectronica
    Implements IFacturaElectronica

    Private ReadOnly _Emisores As Dictionary(Of String, Long)
    Private ReadOnly _Origen As String
    Private ReadOnly _Receptores As New List(Of Receptor)
    Private ReadOnly _Facturas As New List(Of Factura)
    Private ReadOnly _Resultados As New List(Of FacturaElectronicaResultado)
    Private ReadOnly _Consecutivos As New Dictionary(Of String, Long)

    ' The identification types of the Costa Rican e-invoice (the service's own catalogue).
    Private ReadOnly _Tipos As New List(Of TipoIdentificacion) From {
        New TipoIdentificacion With {.Tipo_Identificacion = "01", .Descripcion = "Cédula Física", .Tipo_Formato_id = 1, .Formato_Dato = "0-0000-0000"},
        New TipoIdentificacion With {.Tipo_Identificacion = "02", .Descripcion = "Cédula Jurídica", .Tipo_Formato_id = 2, .Formato_Dato = "0-000-000000"},
        New TipoIdentificacion With {.Tipo_Identificacion = "03", .Descripcion = "DIMEX", .Tipo_Formato_id = 3, .Formato_Dato = "000000000000", .Formato_Extranjero = True},
        New TipoIdentificacion With {.Tipo_Identificacion = "04", .Descripcion = "NITE", .Tipo_Formato_id = 4, .Formato_Dato = "0000000000"}}

    Public Sub New(pEmisores As Dictionary(Of String, Long), pOrigen As String)
        _Emisores = pEmisores
        _Origen = pOrigen
    End Sub

    Public Function Beat() As Boolean Implements IFacturaElectronica.Beat
        Return True
    End Function

    Public Function ProbarConexion() As String Implements IFacturaElectronica.ProbarConexion
        Return "OK"
    End Function

    Public Function Devuelve_Origen() As String Implements IFacturaElectronica.Devuelve_Origen
        Return _Origen
    End Function

    ''' <summary>The emisor of a branch with a loaded certificate, 0 for any other branch.</summary>
    Public Function Validar_Emisor(pSucursal As String) As Long Implements IFacturaElectronica.Validar_Emisor
        Dim _Emisor As Long = 0
        _Emisores.TryGetValue(pSucursal, _Emisor)
        Return _Emisor
    End Function

    Private Function Buscar_Receptor(pReceptor As String, pConFormato As Boolean) As Receptor
        Dim _Receptor As Receptor = _Receptores.Find(Function(R) If(pConFormato, R.NumIdentificacion_Con_Formato = pReceptor OrElse R.NumIdentificacionExtranjero = pReceptor, R.NumIdentificacion = pReceptor))
        Return If(_Receptor, New Receptor)
    End Function

    ''' <summary>The receptor as JSON; one it doesn't hold comes back with Id 0.</summary>
    Public Function Validar_Receptor(pUsuario As String, pPassword As String, pReceptor As String, pConFormato As Boolean) As String Implements IFacturaElectronica.Validar_Receptor
        Return JsonConvert.SerializeObject(Buscar_Receptor(pReceptor, pConFormato))
    End Function

    Public Function Validar_Receptor_Id(pUsuario As String, pPassword As String, pReceptor As String, pConFormato As Boolean) As Long Implements IFacturaElectronica.Validar_Receptor_Id
        Return Buscar_Receptor(pReceptor, pConFormato).Id
    End Function

    ''' <summary>
    ''' Keeps the receptor of a ReceptorInsert (JSON) under the next Id and answers it as JSON; one
    ''' with no identification comes back with Id 0, one it already holds comes back as it was.
    ''' </summary>
    Public Function Inserta_Receptor(pJSONReceptor As String) As String Implements IFacturaElectronica.Inserta_Receptor
        Dim _Insert As ReceptorInsert = JsonConvert.DeserializeObject(Of ReceptorInsert)(pJSONReceptor)
        If _Insert Is Nothing OrElse _Insert.Receptor Is Nothing OrElse _Insert.Receptor.NumIdentificacion = "" Then Return JsonConvert.SerializeObject(New Receptor)
        Dim _Receptor As Receptor = Buscar_Receptor(_Insert.Receptor.NumIdentificacion, False)
        If _Receptor.Id = 0 Then
            _Receptor = _Insert.Receptor
            _Receptor.Id = _Receptores.Count + 1
            If _Receptor.NumIdentificacion_Con_Formato = "" Then _Receptor.NumIdentificacion_Con_Formato = _Receptor.NumIdentificacion
            Dim _Tipo As TipoIdentificacion = _Tipos.Find(Function(T) T.Tipo_Identificacion = _Receptor.TipoIdentificacion OrElse T.Tipo_Formato_id.ToString = _Receptor.TipoIdentificacion)
            If _Tipo IsNot Nothing Then _Receptor.Identificacion_Formato = _Tipo.Tipo_Formato_id
            _Receptores.Add(_Receptor)
        End If
        Return JsonConvert.SerializeObject(_Receptor)
    End Function

    Public Function TipoIdentificacion_Lista() As String Implements IFacturaElectronica.TipoIdentificacion_Lista
        Return JsonConvert.SerializeObject(_Tipos)
    End Function

    ''' <summary>
    ''' Gives the document the next consecutive number of its emisor, branch, till and type and its
    ''' 50-digit key. A document of an unknown emisor or receptor, or with no lines, gets an empty
    ''' key; one sent again (same emisor, branch, till, type and number) gets its first answer.
    ''' </summary>
    Public Function Insertar(factura As Factura) As FacturaElectronicaResultado Implements IFacturaElectronica.Insertar
        Dim _Resultado As New FacturaElectronicaResultado With {.Clave = "", .NumeroConsecutivo = ""}
        If factura Is Nothing OrElse Not _Emisores.ContainsValue(CLng(Val(factura.IdEmisor))) Then Return _Resultado
        If factura.IdReceptor <> 0 AndAlso Not _Receptores.Exists(Function(R) R.Id = factura.IdReceptor) Then Return _Resultado
        If factura.Detalle Is Nothing OrElse factura.Detalle.Length = 0 Then Return _Resultado

        Dim _Llave As String = factura.IdEmisor & "|" & factura.Sucursal & "|" & factura.Caja & "|" & factura.TipoDoc.ToString
        Dim _Previa As Integer = _Facturas.FindIndex(Function(F) F.IdEmisor & "|" & F.Sucursal & "|" & F.Caja & "|" & F.TipoDoc.ToString = _Llave AndAlso F.NumDocumento = factura.NumDocumento)
        If _Previa >= 0 Then Return _Resultados(_Previa)

        Dim _Numero As Long = 0
        _Consecutivos.TryGetValue(_Llave, _Numero)
        _Numero += 1
        _Consecutivos(_Llave) = _Numero

        Dim _Tipo As String = "01"
        Select Case factura.TipoDoc
            Case TipoDocumento.ND : _Tipo = "02"
            Case TipoDocumento.NC : _Tipo = "03"
            Case TipoDocumento.TQ : _Tipo = "04"
            Case TipoDocumento.FEE : _Tipo = "09"
        End Select
        _Resultado.IdPendiente = _Facturas.Count + 1
        _Resultado.NumeroConsecutivo = CLng(Val(factura.Sucursal)).ToString("000") & factura.Caja.ToString("00000") & _Tipo & _Numero.ToString("0000000000")
        _Resultado.Clave = "506" & factura.FechaImpresion.ToString("ddMMyy") & CLng(Val(factura.IdEmisor)).ToString("000000000000") &
                           _Resultado.NumeroConsecutivo & CInt(factura.SituacionComprobante).ToString & _Resultado.IdPendiente.ToString("00000000")
        _Facturas.Add(factura)
        _Resultados.Add(_Resultado)
        Return _Resultado
    End Function

    ''' <summary>The answer given to the last document of that number, Nothing when it has none.</summary>
    Public Function ConsultarFactura(NumDocumento As String) As FacturaElectronicaResultado Implements IFacturaElectronica.ConsultarFactura
        Dim _Indice As Integer = _Facturas.FindLastIndex(Function(F) F.NumDocumento = NumDocumento)
        Return If(_Indice >= 0, _Resultados(_Indice), Nothing)
    End Function

    ''' <summary>Sends no mail (there is no mail server behind the stand-in).</summary>
    Public Function EnvioCorreos() As Boolean Implements IFacturaElectronica.EnvioCorreos
        Return True
    End Function

    ''' <summary>"" when the exemption document can be used, else the reason.</summary>
    Public Function ValidarDocumentoExoneracion(exo As Exoneracion) As String Implements IFacturaElectronica.ValidarDocumentoExoneracion
        If exo Is Nothing OrElse String.IsNullOrEmpty(exo.NumDocumento) Then Return "El documento de exoneración no tiene número."
        If exo.FechaEmision > Date.Now Then Return "La fecha del documento de exoneración " & exo.NumDocumento & " es posterior a hoy."
        Return ""
    End Function
End Class

Public Module Program
    Public Sub Main(ByVal args As String())
        Dim _Puerto As String = If(args.Length > 0, args(0), "5021")
        Dim _Emisores As New Dictionary(Of String, Long)
        Dim _Origen As String = "1"
        For Each _Arg As String In args.Skip(1)
            Dim _Partes As String() = _Arg.Split("="c)
            If _Partes(0) = "origen" Then _Origen = _Partes(1) Else _Emisores(_Partes(0)) = CLng(_Partes(1))
        Next

        Dim _Host As New ServiceHost(New FacturaElectronica(_Emisores, _Origen), New Uri("http://127.0.0.1:" & _Puerto & "/"))
        Dim _Binding As New BasicHttpBinding With {.MaxReceivedMessageSize = 204800000}
        _Host.AddServiceEndpoint(GetType(IFacturaElectronica), _Binding, "FacturaElectronica.svc")
        _Host.Open()
        Console.WriteLine("Factura electrónica (stand-in) en http://127.0.0.1:" & _Puerto & "/FacturaElectronica.svc")
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub
End Module

' Exposes the TSAP operations as a WCF service, creating a new TSAP instance for every call.
' Listing methods return typed record lists selected by pEmpresa and pCadena, and the matching
' Asignar methods receive arrays of those records, copy them into lists and hand them to TSAP. The
' DataSet-driven update methods wrap TSAP in Try/Catch and report failures inside the return
' value. DataSet results carry an Errores table built by GenereDSError, and String results carry
' the exception message. The list, Asignar and Proceso methods have no handler, so their
' exceptions reach the client as faults.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.ControlBussness

''' <summary>
''' The host must enable ASP.NET compatibility mode, or the service will not activate.
''' </summary>
<System.ServiceModel.Activation.AspNetCompatibilityRequirements(RequirementsMode:=System.ServiceModel.Activation.AspNetCompatibilityRequirementsMode.Required)>
Public Class WCFSAP : Implements IWCFSAP

    ''' <summary>
    ''' pEmpresa and pCadena go to TSAP unchanged; the list comes back as TSAP builds it, with no
    ''' filtering or empty-result handling in this layer.
    ''' </summary>
    Public Function ListarFacturasCredito(pConexion As String, pEmpresa As Integer, pCadena As Integer) As List(Of TRegSAPFacturaEncabezado) Implements IWCFSAP.ListarFacturasCredito
        Return (New TSAP).ListarFacturasCredito(pConexion, pEmpresa, pCadena)
    End Function

    Public Function ListarNotasCredito(pConexion As String, pEmpresa As Integer, pCadena As Integer) As List(Of TRegSAPFacturaEncabezado) Implements IWCFSAP.ListarNotasCredito
        Return (New TSAP).ListarNotasCredito(pConexion, pEmpresa, pCadena)
    End Function

    ''' <summary>
    ''' ToList copies the incoming array into a new List for TSAP. A Nothing array makes ToList
    ''' throw ArgumentNullException, which reaches the client as a fault because there is no handler
    ''' here. The other Asignar methods follow the same pattern.
    ''' </summary>
    Public Function AsignarNumeroFactura(pConexion As String, pDatos As TRegSAPFacturaEncabezado()) As String Implements IWCFSAP.AsignarNumeroFactura
        Return (New TSAP).AsignarNumeroFactura(pConexion, pDatos.ToList)
    End Function

    Public Function ListarNotasCxC(pConexion As String, pEmpresa As Integer, pCadena As Integer) As List(Of TRegSAPNotasCxC) Implements IWCFSAP.ListarNotasCxC
        Return (New TSAP).ListarNotasCxC(pConexion, pEmpresa, pCadena)
    End Function

    Public Function AsignarNumeroNotaCxC(pConexion As String, pDatos As TRegSAPNotasCxC()) As String Implements IWCFSAP.AsignarNumeroNotaCxC
        Return (New TSAP).AsignarNumeroNotaCxC(pConexion, pDatos.ToList)
    End Function

    Public Function ListarCompras(pConexion As String, pEmpresa As Integer, pCadena As Integer) As List(Of TRegSAPCompraEncabezado) Implements IWCFSAP.ListarCompras
        Return (New TSAP).ListarCompras(pConexion, pEmpresa, pCadena)
    End Function

    Public Function ListarNotasDevolucion(pConexion As String, pEmpresa As Integer, pCadena As Integer) As List(Of TRegSAPCompraEncabezado) Implements IWCFSAP.ListarNotasDevolucion
        Return (New TSAP).ListarNotasDevolucion(pConexion, pEmpresa, pCadena)
    End Function

    Public Function ListarNotasDebito(pConexion As String, pEmpresa As Integer, pCadena As Integer) As List(Of TRegSAPCompraEncabezado) Implements IWCFSAP.ListarNotasDebito
        Return (New TSAP).ListarNotasDebito(pConexion, pEmpresa, pCadena)
    End Function

    Public Function AsignarNumeroCompra(pConexion As String, pDatos As TRegSAPCompraEncabezado()) As String Implements IWCFSAP.AsignarNumeroCompra
        Return (New TSAP).AsignarNumeroCompra(pConexion, pDatos.ToList)
    End Function

    Public Function ListarAsientosPendientes(pConexion As String, pEmpresa As Integer, pCadena As Integer) As List(Of TRegSAPAsientoEncabezado) Implements IWCFSAP.ListarAsientosPendientes
        Return (New TSAP).ListarAsientosPendientes(pConexion, pEmpresa, pCadena)
    End Function

    Public Function AsignarNumeroAsiento(pConexion As String, pDatos As TRegSAPAsientoEncabezado()) As String Implements IWCFSAP.AsignarNumeroAsiento
        Return (New TSAP).AsignarNumeroAsiento(pConexion, pDatos.ToList)
    End Function

    Public Function ListarRecibosCredito(pConexion As String, pEmpresa As Integer, pCadena As Integer) As List(Of TRegSAPRecibo) Implements IWCFSAP.ListarRecibosCredito
        Return (New TSAP).ListarRecibosCredito(pConexion, pEmpresa, pCadena)
    End Function

    Public Function AsignarNumeroRecibo(pConexion As String, pDatos As TRegSAPRecibo()) As String Implements IWCFSAP.AsignarNumeroRecibo
        Return (New TSAP).AsignarNumeroRecibo(pConexion, pDatos.ToList)
    End Function

    Public Function ListarDepositos(pConexion As String, pEmpresa As Integer, pCadena As Integer) As List(Of TRegSAPDeposito) Implements IWCFSAP.ListarDepositos
        Return (New TSAP).ListarDepositos(pConexion, pEmpresa, pCadena)
    End Function

    Public Function AsignarNumeroDeposito(pConexion As String, pDatos As TRegSAPDeposito()) As String Implements IWCFSAP.AsignarNumeroDeposito
        Return (New TSAP).AsignarNumeroDeposito(pConexion, pDatos.ToList)
    End Function

    ''' <summary>
    ''' Builds the error reply for the DataSet-returning updates: a DataSet named Errores with one
    ''' table Errores, one column MensajeError and a single row. For a failure whose message is
    ''' "Timeout", the client gets Tables(0).Rows(0)("MensajeError") = "Timeout", so clients spot
    ''' errors by this table.
    ''' </summary>
    Protected Function GenereDSError(pMsg As String) As DataSet Implements IWCFSAP.GenereDSError
        Dim Ds = New DataSet("Errores")
        Ds.Tables.Add("Errores")
        Ds.Tables(0).Columns.Add("MensajeError")
        Dim Row = Ds.Tables(0).NewRow
        Row("MensajeError") = pMsg
        Ds.Tables(0).Rows.Add(Row)
        Return Ds
    End Function

    Public Function SAPActualizaClienteDS(pConexion As String, pDatos As DataSet) As DataSet Implements IWCFSAP.SAPActualizaClienteDS
        ' Ds is overwritten on both paths. Success stores TSAP's result, and any exception stores
        ' the GenereDSError set instead. TSAP errors therefore come back as data, not as a fault.
        Dim Ds As DataSet = Nothing
        Try
            Ds = (New TSAP).Cliente_ActualizaDS(pConexion, pDatos)
        Catch ex As Exception
            Ds = GenereDSError(ex.Message)
        End Try
        Return Ds
    End Function

    ''' <summary>
    ''' The caller receives either TSAP's message or, on any exception, just ex.Message. The client
    ''' cannot tell success from failure by type and must inspect the text.
    ''' </summary>
    Public Function SAPDocumentoxCliente_Agrega(pConexion As String, pDatos As DataSet) As String Implements IWCFSAP.SAPDocumentoxCliente_Agrega
        Dim msg As String = ""
        Try
            msg = (New TSAP).Documento_x_Cliente_AgregaDS(pConexion, pDatos)
        Catch ex As Exception
            msg = ex.Message
        End Try
        Return msg
    End Function


    Public Function SAPActualizaBancoDS(pConexion As String, pDatos As DataSet) As String Implements IWCFSAP.SAPActualizaBancoDS
        Dim Ret As String = ""
        Try
            Ret = (New TSAP).Banco_ActualizaDS(pConexion, pDatos)
        Catch ex As Exception
            Ret = ex.Message
        End Try
        Return Ret
    End Function

    Public Function SAPActualizaCuentaBancariaDS(pConexion As String, pDatos As DataSet) As String Implements IWCFSAP.SAPActualizaCuentaBancariaDS
        Dim Ret As String = ""
        Try
            Ret = (New TSAP).CuentaBancaria_ActualizaDS(pConexion, pDatos)
        Catch ex As Exception
            Ret = ex.Message
        End Try
        Return Ret
    End Function

    Public Function SAPActualizaCatalogoDS(pConexion As String, pDatos As DataSet) As String Implements IWCFSAP.SAPActualizaCatalogoDS
        Dim Ret As String = ""
        Try
            Ret = (New TSAP).Catalogo_ActualizaDS(pConexion, pDatos)
        Catch ex As Exception
            ' Unlike the sibling String updates, the error text is prefixed with the method name:
            ' a failure with message X returns "SAPActualizaCatalogoDS : X".
            Ret = "SAPActualizaCatalogoDS : " + ex.Message
        End Try
        Return Ret
    End Function

    ''' <summary>
    ''' DataSet-returning variant: failures come back as the Errores DataSet from GenereDSError, the
    ''' same as SAPActualizaProveedor and SAPActualizaVendedor below.
    ''' </summary>
    Public Function SAPActualizaTarjeta(pConexion As String, pDatos As DataSet) As DataSet Implements IWCFSAP.SAPActualizaTarjeta
        Dim Ret As DataSet
        Try
            Ret = (New TSAP).Tarjeta_ActualizaDS(pConexion, pDatos)
        Catch ex As Exception
            Ret = GenereDSError(ex.Message)
        End Try
        Return Ret
    End Function

    ''' <summary>
    ''' Same message-on-failure pattern as SAPActualizaBancoDS; the initial empty Ret is only
    ''' returned if TSAP itself returns an empty string.
    ''' </summary>
    Public Function SAPActualizaMoneda(pConexion As String, pDatos As DataSet) As String Implements IWCFSAP.SAPActualizaMoneda
        Dim Ret As String = ""
        Try
            Ret = (New TSAP).Moneda_ActualizaDS(pConexion, pDatos)
        Catch ex As Exception
            Ret = ex.Message
        End Try
        Return Ret
    End Function

    Public Function SAPActualizaTipoAsiento(pConexion As String, pDatos As DataSet) As String Implements IWCFSAP.SAPActualizaTipoAsiento
        Dim Ret As String = ""
        Try
            Ret = (New TSAP).TipoAsiento_ActualizaDS(pConexion, pDatos)
        Catch ex As Exception
            Ret = ex.Message
        End Try
        Return Ret
    End Function

    Public Function SAPActualizaProveedor(pConexion As String, pDatos As DataSet) As DataSet Implements IWCFSAP.SAPActualizaProveedor
        Dim Ret As DataSet
        Try
            Ret = (New TSAP).Proveedor_ActualizaDS(pConexion, pDatos)
        Catch ex As Exception
            Ret = GenereDSError(ex.Message)
        End Try
        Return Ret
    End Function

    Public Function SAPActualizaVendedor(pConexion As String, pDatos As DataSet) As DataSet Implements IWCFSAP.SAPActualizaVendedor
        Dim Ret As DataSet
        Try
            Ret = (New TSAP).Vendedor_ActualizaDS(pConexion, pDatos)
        Catch ex As Exception
            Ret = GenereDSError(ex.Message)
        End Try
        Return Ret
    End Function

    Public Function SAPActualizaCentroCosto(pConexion As String, pDatos As DataSet) As String Implements IWCFSAP.SAPActualizaCentroCosto
        Dim Ret As String = ""
        Try
            Ret = (New TSAP).CentroCosto_ActualizaDS(pConexion, pDatos)
        Catch ex As Exception
            Ret = ex.Message
        End Try
        Return Ret
    End Function

    Public Function SAPActualizaMonedaCambio(pConexion As String, pDatos As DataSet) As String Implements IWCFSAP.SAPActualizaMonedaCambio
        Dim Ret As String = ""
        Try
            Ret = (New TSAP).MonedaCambio_ActualizaDS(pConexion, pDatos)
        Catch ex As Exception
            Ret = ex.Message
        End Try
        Return Ret
    End Function

    ''' <summary>
    ''' Calls TSAP.Proceso_Update. From here on, the Proceso methods call TSAP without Try/Catch, so
    ''' their errors propagate as service faults rather than as returned text.
    ''' </summary>
    Public Function Proceso_Modificar(pConexion As String, pDatos As TRegProcesos) As String Implements IWCFSAP.Proceso_Modificar
        Return (New TSAP).Proceso_Update(pConexion, pDatos)
    End Function

    Public Function Proceso_Lista(pConexion As String, pParam As ParamFilter) As DataSet Implements IWCFSAP.Proceso_Lista
        Return (New TSAP).Proceso_List(pConexion, pParam)
    End Function

    Public Function Proceso_Consulta(pConexion As String, pProceso_id As Long) As TRegProcesos Implements IWCFSAP.Proceso_Consulta
        Return (New TSAP).Proceso_Consultar(pConexion, pProceso_id)
    End Function

    ''' <summary>
    ''' Takes only the connection string; Procesos_Parametros_Save below writes a TRegParamProcesos
    ''' back and returns TSAP's Boolean result unchanged.
    ''' </summary>
    Public Function Procesos_Parametros(pConexion As String) As TRegParamProcesos Implements IWCFSAP.Procesos_Parametros
        Return (New TSAP).Procesos_Parametros(pConexion)
    End Function

    Public Function Procesos_Parametros_Save(pConexion As String, pDatos As TRegParamProcesos) As Boolean Implements IWCFSAP.Procesos_Parametros_Save
        Return (New TSAP).Procesos_Parametros_Save(pConexion, pDatos)
    End Function

End Class

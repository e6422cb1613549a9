' Implements the preventa contract as a thin layer over the business library. Each operation
' except Preventa_Eco builds a fresh WorkClass from the client's connection string and takes one
' business object from it: IPreventa for most, IFactura for PrevenProforma_Imprimir and
' IPV_Preventa_Barra_Opcion for PV_Preventa_Barra_Opcion_List. It then forwards the arguments,
' fixing the document type in two operations, and returns the result unchanged. No state is kept
' between calls, so operations can run in any order, but the connection string must be supplied
' every time.
Imports System.ServiceModel
Imports WELVAVEX.ControlBussness
Imports WELVAVEX.AccesoTablas

Partial Public Class WCFPreventa
    Implements IWCFPreventa

#Region "Lista_Preventas"
    ''' <summary>
    ''' The contract name and the business method differ here (List_Preventas_Validas), which
    ''' matters when tracing this operation into the business layer.
    ''' </summary>
    Function List_Preventas(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As DataSet Implements IWCFPreventa.List_Preventas
        Try
            ' A new WorkClass per request binds this call to the connection string the client
            ' sent; nothing here caches or reuses it.
            Dim worc = New WELVAVEX.ControlBussness.WorkClass(pConexion)
            Dim Preventa As WELVAVEX.ControlBussness.Preventa = worc.IPreventa
            Return Preventa.List_Preventas_Validas(pParam)
        Catch ex As Exception
            ' Bare Throw keeps the original stack trace. The Try block adds no handling of its
            ' own, and the same pattern repeats in every operation below.
            Throw
        End Try
    End Function
#End Region

#Region "List_PreventasXTipo"
    Function List_PreventasXTipo(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As DataSet Implements IWCFPreventa.List_PreventasXTipo
        Try
            Dim worc = New WELVAVEX.ControlBussness.WorkClass(pConexion)
            Dim Preventa As WELVAVEX.ControlBussness.Preventa = worc.IPreventa
            Return Preventa.List_PreventasXTipo(pParam)
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

#Region "Lista de Preventas Tipificadas"
    Function List_Preventas_Tipificadas(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As DataSet Implements IWCFPreventa.List_Preventas_Tipificadas
        Try
            Dim worc = New WELVAVEX.ControlBussness.WorkClass(pConexion)
            Dim Preventa As WELVAVEX.ControlBussness.Preventa = worc.IPreventa
            Return Preventa.List_Preventas_Tipificadas(pParam)
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

#Region "Insertar Preventa"
    ''' <summary>
    ''' The whole DataSet goes to Preventa.Insertar in one call, so its tables must match what that
    ''' method expects. Insertar also produces the returned string.
    ''' </summary>
    Function Preventa_Insert(pConexion As String, pDatos As DataSet) As String Implements IWCFPreventa.Preventa_Insert
        Try
            Dim worc = New WELVAVEX.ControlBussness.WorkClass(pConexion)
            Dim Preventa As WELVAVEX.ControlBussness.Preventa = worc.IPreventa
            Return Preventa.Insertar(pDatos)
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

#Region "Anular Preventa"
    Function Preventa_Anula(pConexion As String, pEmp_Id As Integer, pTipoDoc_id As Integer, Suc_Id As Integer, Preventa_Id As Long) As String Implements IWCFPreventa.Preventa_Anula
        Try
            Dim worc = New WELVAVEX.ControlBussness.WorkClass(pConexion)
            Dim Preventa As WELVAVEX.ControlBussness.Preventa = worc.IPreventa
            ' Anula is served by Anula_Factura, with the key kept in the Emp, TipoDoc, Suc,
            ' Preventa order in which the contract receives it.
            Return Preventa.Anula_Factura(pEmp_Id, pTipoDoc_id, Suc_Id, Preventa_Id)
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

#Region "Desbloquear Preventa"
    Function Preventa_Desbloquear(pConexion As String, pEmp_Id As Integer, pTipoDoc_id As Integer, Suc_Id As Integer, Preventa_Id As Long) As String Implements IWCFPreventa.Preventa_Desbloquear
        Try
            Dim worc = New WELVAVEX.ControlBussness.WorkClass(pConexion)
            Dim Preventa As WELVAVEX.ControlBussness.Preventa = worc.IPreventa
            Return Preventa.Desbloquear(pEmp_Id, pTipoDoc_id, Suc_Id, Preventa_Id)
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

#Region "Cambiar Estado Preventa"
    Function Preventa_Cambiar_Estado(pConexion As String, pEmp_Id As Integer, pTipoDoc_id As Integer, Suc_Id As Integer, Preventa_Id As Long, pEstado As Integer) As String Implements IWCFPreventa.Preventa_Cambiar_Estado
        Try
            Dim worc = New WELVAVEX.ControlBussness.WorkClass(pConexion)
            Dim Preventa As WELVAVEX.ControlBussness.Preventa = worc.IPreventa
            Return Preventa.Cambiar_Estado(pEmp_Id, pTipoDoc_id, Suc_Id, Preventa_Id, pEstado)
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

#Region "Retornar el ID de Una Preventa"
    ''' <summary>
    ''' Only the contract's LLave name appears in the message, so renaming pLLave here does not
    ''' affect clients, but renaming the contract parameter would.
    ''' </summary>
    Function Obtener_Preventa_Id(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pLLave As String) As Integer Implements IWCFPreventa.Obtener_Preventa_Id
        Try
            Dim worc = New WELVAVEX.ControlBussness.WorkClass(pConexion)
            Dim Pre_Vent As WELVAVEX.ControlBussness.Preventa = worc.IPreventa
            Return Pre_Vent.Retorna_Id_Preventa(pEmp_Id, pSuc_Id, pLLave)
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

#Region "Listado Detalle Preventas"
    ''' <summary>
    ''' The key goes to the business layer in Emp, Suc, TipoDoc, Factura order, unlike the Emp,
    ''' TipoDoc, Suc order of the state operations. The mPronostico variable holds worc.IPreventa
    ''' like the other methods do.
    ''' </summary>
    Function Preventas_Detalle_List(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pTipoDoc_Id As Integer, pFactura_Id As Long) As DataSet Implements IWCFPreventa.Preventas_Detalle_List
        Try
            Dim worc = New WELVAVEX.ControlBussness.WorkClass(pConexion)
            Dim mPronostico As WELVAVEX.ControlBussness.Preventa = worc.IPreventa
            Return mPronostico.Preventas_Detalle_List(pEmp_Id, pSuc_Id, pTipoDoc_Id, pFactura_Id)
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

#Region "Cargar_Articulos_Facturar"
    Function Preventas_Cargar_Detalle_Facturar(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pTipoDoc_Id As Integer, pFactura_Id As Long) As DataSet Implements IWCFPreventa.Preventas_Cargar_Detalle_Facturar
        Try
            Dim worc = New WELVAVEX.ControlBussness.WorkClass(pConexion)
            Dim Preventa As WELVAVEX.ControlBussness.Preventa = worc.IPreventa
            Return Preventa.Preventas_Cargar_Detalle_Facturar(pEmp_Id, pSuc_Id, pTipoDoc_Id, pFactura_Id)
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

#Region "Actualizar_Estado_Preventa"
    ''' <summary>
    ''' Both the header DataSet and the TRegFactura record go to Preventa_Actualizar_Estado, whose
    ''' Boolean result is returned unchanged.
    ''' </summary>
    Function Actualizar_Estado_Preventa(pConexion As String, pEncabezado As System.Data.DataSet, pPreven As WELVAVEX.AccesoTablas.TRegFactura) As Boolean Implements IWCFPreventa.Actualizar_Estado_Preventa
        Try
            Dim worc = New WELVAVEX.ControlBussness.WorkClass(pConexion)
            Dim Preventa As WELVAVEX.ControlBussness.Preventa = worc.IPreventa
            Return Preventa.Preventa_Actualizar_Estado(pEncabezado, pPreven)
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

#Region "Llave_Encabezado"
    ''' <summary>
    ''' Both ListKey monitor operations pass the key as Emp, TipoDoc, Suc, Preventa to business
    ''' methods of the same names.
    ''' </summary>
    Function Preventa_ListKey_Monitor(pConexion As String, pEmp_Id As Integer, pTipoDoc_Id As Integer, pSuc_Id As Integer, pPreventa_Id As Long) As DataSet Implements IWCFPreventa.Preventa_ListKey_Monitor
        Try
            Dim worc = New WELVAVEX.ControlBussness.WorkClass(pConexion)
            Dim Preventa As WELVAVEX.ControlBussness.Preventa = worc.IPreventa
            Return Preventa.Preventa_ListKey_Monitor(pEmp_Id, pTipoDoc_Id, pSuc_Id, pPreventa_Id)
        Catch ex As Exception
            Throw
        End Try
    End Function

    Function Preventa_ListKey_Monitor_Preventa(pConexion As String, pEmp_Id As Integer, pTipoDoc_Id As Integer, pSuc_Id As Integer, pPreventa_Id As Long) As DataSet Implements IWCFPreventa.Preventa_ListKey_Monitor_Preventa
        Try
            Dim worc = New WELVAVEX.ControlBussness.WorkClass(pConexion)
            Dim Preventa As WELVAVEX.ControlBussness.Preventa = worc.IPreventa
            Return Preventa.Preventa_ListKey_Monitor_Preventa(pEmp_Id, pTipoDoc_Id, pSuc_Id, pPreventa_Id)
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

#Region "Listado Monitor"
    Function Preventa_List_Monitor(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer) As DataSet Implements IWCFPreventa.Preventa_List_Monitor
        Try
            Dim worc = New WELVAVEX.ControlBussness.WorkClass(pConexion)
            Dim Preventa As WELVAVEX.ControlBussness.Preventa = worc.IPreventa
            ' Served by Preventa.Listado with only Emp and Suc, so every entry the business layer
            ' returns for that pair is listed; there is no ParamFilter to narrow it.
            Return Preventa.Listado(pEmp_Id, pSuc_Id)
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

#Region "Llave_Encabezado_Numero"
    Function Preventa_ListKey_Numero_Sucursal(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pNumero_Preventa As String) As DataSet Implements IWCFPreventa.Preventa_ListKey_Numero_Sucursal
        Try
            Dim worc = New WELVAVEX.ControlBussness.WorkClass(pConexion)
            Dim Preventa As WELVAVEX.ControlBussness.Preventa = worc.IPreventa
            ' pNumero_Preventa is named pNumero in the contract. It is a String, so the lookup key
            ' is passed as text rather than as the numeric Preventa id.
            Return Preventa.ListKey_Numero_Sucursal(pEmp_Id, pSuc_Id, pNumero_Preventa)
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

#Region "Preventa_Consultar_Estado"
    Function Preventa_Consultar_Estado(pConexion As String, pEmp_Id As Integer, pTipoDoc_id As Integer, Suc_Id As Integer, Preventa_Id As Long) As Integer Implements IWCFPreventa.Preventa_Consultar_Estado
        Try
            Dim worc = New WELVAVEX.ControlBussness.WorkClass(pConexion)
            Dim Preventa As WELVAVEX.ControlBussness.Preventa = worc.IPreventa
            Return Preventa.Estado_Preventa_Consultar(pEmp_Id, pTipoDoc_id, Suc_Id, Preventa_Id)
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

#Region "Preventa_Imprimir"
    Function PrevenProforma_Imprimir(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pPreventa_Id As Integer, pInformacionJuridicaSucursal As Boolean) As DataSet Implements IWCFPreventa.PrevenProforma_Imprimir
        Try
            Dim worc = New WELVAVEX.ControlBussness.WorkClass(pConexion)
            ' Printing uses worc.IFactura rather than IPreventa, and the document type is fixed to
            ' TipoDocumento.Preventa. This operation therefore always looks the id up as that
            ' type; the caller cannot choose another.
            Dim Fact As WELVAVEX.ControlBussness.Factura = worc.IFactura
            ' The contract calls this id pProforma_Id, and it is an Integer here while the other
            ' operations carry the id as a Long.
            Return Fact.Factura_Preventa_Imprimir(pEmp_Id, pSuc_Id, CInt(TipoDocumento.Preventa), pPreventa_Id, pInformacionJuridicaSucursal)
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

#Region "PV_Preventa_Barra_Opcion_List"
    Function PV_Preventa_Barra_Opcion_List(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As DataSet Implements IWCFPreventa.PV_Preventa_Barra_Opcion_List
        Try
            Dim worc = New WELVAVEX.ControlBussness.WorkClass(pConexion)
            ' This operation uses the separate IPV_Preventa_Barra_Opcion object, held in a
            ' variable named Fact, and calls its List with the caller's ParamFilter.
            Dim Fact As WELVAVEX.ControlBussness.PV_Preventa_Barra_Opcion = worc.IPV_Preventa_Barra_Opcion
            Return Fact.List(pParam)
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

#Region "Preventa_Reimprimir"
    Function Preventa_Reimprimir(pConexion As String, pEmp_Id As Integer, pTipoDoc_Id As TTipoDoc, pSuc_Id As Integer, pPreventa_Id As Long) As TRegPreventa Implements IWCFPreventa.Preventa_Reimprimir
        Try
            Dim worc = New WELVAVEX.ControlBussness.WorkClass(pConexion)
            Dim Preventa As WELVAVEX.ControlBussness.Preventa = worc.IPreventa
            ' CInt passes the enum member's underlying integer to Preventa_ListKey, the same kind
            ' of value the other operations take as pTipoDoc_id.
            Return Preventa.Preventa_ListKey(pEmp_Id, CInt(pTipoDoc_Id), pSuc_Id, pPreventa_Id)
        Catch ex As Exception
            Throw
        End Try
    End Function

    Function Preventa_Credito_Reimprimir(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pPreventa_Id As Long) As TRegPreventa Implements IWCFPreventa.Preventa_Credito_Reimprimir
        Try
            Dim worc = New WELVAVEX.ControlBussness.WorkClass(pConexion)
            Dim Preventa As WELVAVEX.ControlBussness.Preventa = worc.IPreventa
            ' The credit variant fixes the type to TTipoDoc.CreditoPreventa, so callers supply
            ' only Emp, Suc and Preventa. Both variants return the TRegPreventa record from
            ' Preventa_ListKey.
            Return Preventa.Preventa_ListKey(pEmp_Id, CInt(TTipoDoc.CreditoPreventa), pSuc_Id, pPreventa_Id)
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Returns True without creating a WorkClass or touching a database. A True answer shows only
    ''' that the service is reachable, not that any connection string works.
    ''' </summary>
    Function Preventa_Eco() As Boolean Implements IWCFPreventa.Preventa_Eco
        Return True
    End Function

End Class

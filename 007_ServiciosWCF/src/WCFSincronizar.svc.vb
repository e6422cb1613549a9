' Implements the synchronization contract as a thin pass-through: each operation creates a fresh
' TComunicaciones and returns its result unchanged, so all logic lives in that class. No instance
' is kept between calls, and none of the methods catch exceptions. Anything TComunicaciones throws
' therefore reaches WCF and is returned to the client as a fault. Adding an operation means
' declaring it in IWCFSincronizar and forwarding it here in the same way.
Imports WELVAVEX.ControlBussness
Imports WELVAVEX.AccesoTablas

''' <summary>
''' With RequirementsMode Required, the service activates only when the host has ASP.NET
''' compatibility mode enabled; otherwise opening the service fails.
''' </summary>
<System.ServiceModel.Activation.AspNetCompatibilityRequirements(RequirementsMode:=System.ServiceModel.Activation.AspNetCompatibilityRequirementsMode.Required)>
Public Class WCFSincronizar
    Implements IWCFSincronizar

    ''' <summary>
    ''' Returns at once; it performs no work and satisfies the contract's DoWork operation.
    ''' </summary>
    Public Sub DoWork() Implements IWCFSincronizar.DoWork
        Return
    End Sub

#Region "Sincronizacion"

    Public Function Ultima_Sincronizacion(ByVal RegSincroniza As TRegSincroniza) As TRegSincroniza Implements IWCFSincronizar.Ultima_Sincronizacion

        ' Creating a new TComunicaciones for each call means this class shares no state between
        ' requests.
        Dim oLogica As New TComunicaciones

        Return oLogica.Ultima_Sincronizacion(RegSincroniza)

    End Function

    Public Function Lista_Sincronizacion(ByVal RegSincroniza As TRegSincroniza) As DataTable Implements IWCFSincronizar.Lista_Sincronizacion

        Dim oLogica As New TComunicaciones

        Return oLogica.Lista_Sincronizacion(RegSincroniza)

    End Function

    Public Function Lista_Sincronizacion_Detalle(ByVal RegSincroniza As TRegSincroniza) As DataTable Implements IWCFSincronizar.Lista_Sincronizacion_Detalle

        Dim oLogica As New TComunicaciones

        Return oLogica.Lista_Sincronizacion_Detalle(RegSincroniza)

    End Function

    Public Function Lista_Sucursal() As DataTable Implements IWCFSincronizar.Lista_Sucursal

        Dim oLogica As New TComunicaciones

        ' Called without parentheses, which Visual Basic accepts for a parameterless method or
        ' property; the result is the same as calling Lista_Sucursal().
        Return oLogica.Lista_Sucursal

    End Function


    Public Function List_Tablas_Catalogo() As DataTable Implements IWCFSincronizar.List_Tablas_Catalogo

        Dim oLogica As New TComunicaciones
        Return oLogica.List_Tablas_Catalogo()

    End Function

    Public Function List_Tablas_Transacciones() As DataTable Implements IWCFSincronizar.List_Tablas_Transacciones

        Dim oLogica As New TComunicaciones
        Return oLogica.List_Tablas_Transacciones()

    End Function

    Public Function Insert_Sincronizacion(ByVal pRegSincroniza As TRegSincroniza) As Boolean Implements IWCFSincronizar.Insert_Sincronizacion
        Dim oLogica As New TComunicaciones

        Return oLogica.Insert_Sincronizacion(pRegSincroniza)
    End Function

    Public Function Consulta_Detalle_General(ByVal RegSincroniza As TRegSincroniza) As DataSet Implements IWCFSincronizar.Consulta_Detalle_General
        Dim oLogica As New TComunicaciones

        Return oLogica.Consulta_Detalle_General(RegSincroniza)

    End Function

    Public Function Consulta_Detalle_Sucursal(ByVal RegSincroniza As TRegSincroniza) As DataSet Implements IWCFSincronizar.Consulta_Detalle_Sucursal
        Dim oLogica As New TComunicaciones

        Return oLogica.Consulta_Detalle_Sucursal(RegSincroniza)
    End Function

    ''' <summary>
    ''' The incoming DataSet is handed to TComunicaciones exactly as received, with no checks in
    ''' this method.
    ''' </summary>
    Public Function Insertar_Registros_to_Local(ByVal pDs As DataSet) As String Implements IWCFSincronizar.Insertar_Registros_to_Local
        Dim oLogica As New TComunicaciones

        Return oLogica.Insertar_Registros_to_Local(pDs)
    End Function

    Public Function Sincronizar_Sucursal_Catalogo(ByVal RegSincroniza As TRegSincroniza) As DataSet Implements IWCFSincronizar.Sincronizar_Sucursal_Catalogo
        Dim oLogica As New TComunicaciones

        Return oLogica.Sincronizar_Sucursal_Catalogo(RegSincroniza)
    End Function

    Public Function Actualizar_Sincronizacion_Detalle(ByVal RegSincroniza As TRegSincroniza) As Boolean Implements IWCFSincronizar.Actualizar_Sincronizacion_Detalle
        Dim oLogica As New TComunicaciones
        Return oLogica.Actualizar_Sincronizacion_Detalle(RegSincroniza)
    End Function

    Public Function Consulta_Detalle_Transacciones(ByVal RegSincroniza As TRegSincroniza) As DataSet Implements IWCFSincronizar.Consulta_Detalle_Transacciones
        Dim oLogica As New TComunicaciones
        Return oLogica.Consulta_Detalle_Transacciones(RegSincroniza)
    End Function

#End Region


    
End Class

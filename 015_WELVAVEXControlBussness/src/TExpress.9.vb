Imports System.Data.SqlClient
Imports System.Runtime.CompilerServices
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Catalogos
Imports WELVAVEX.EXPRESS

Partial Public Class TExpress
    Inherits TControlBusiness

    ''' <summary>
    ''' Obtiene las órdenes de picking del usuario, empresa, call center, sucursal de factura y fecha indicados
    ''' </summary>
    ''' <param name="pConexion"></param>
    ''' <param name="usuarioId"></param>
    ''' <param name="empId"></param>
    ''' <param name="callCenterId"></param>
    ''' <param name="sucursalFacturaId"></param>
    ''' <param name="fechaActiva"></param>
    ''' <param name="sucursalApoyoId"></param>
    ''' <param name="estado"></param>
    ''' <returns></returns>
    Public Function Picking_Obtener_Ordenes(ByVal pConexion As String, ByVal usuarioId As Integer, ByVal empId As Integer, ByVal callCenterId As Integer, ByVal sucursalFacturaId As Integer, ByVal fechaActiva As Date, Optional sucursalApoyoId As Object = Nothing, Optional estado As Object = Nothing) As List(Of Object)
        ' Stays Nothing unless the connection is valid and the data layer returns a list.
        Dim lista As List(Of Object) = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim objExpOrdenEnc As New TExp_Orden_Encabezado_Par(_Transaccion.Conexion)
                Dim objOrdenes As New List(Of Object)
                objOrdenes = objExpOrdenEnc.Picking_Obtener_Ordenes(usuarioId, empId, callCenterId, sucursalFacturaId, fechaActiva, sucursalApoyoId, estado)

                ' A Nothing result from the data layer stays Nothing, while an empty result gives
                ' an empty list, so callers can tell the two apart.
                If Not IsNothing(objOrdenes) Then
                    lista = New List(Of Object)
                    For Each x In objOrdenes
                        lista.Add(x)
                    Next

                End If

            Else
                GenereDSError("Conexión inválida")
            End If
        Catch ex As Exception
            ' Any exception is passed on to the caller, so a failure is not taken for no data.
            Throw
        Finally
            ' Runs on every path, including an invalid connection and an exception.
            _Transaccion.Conexion.Close()
        End Try

        Return lista
    End Function


    ''' <summary>
    ''' Obtener las sucursales de un usuario conectado al sistema y va de la mano con el metodo Obtener_Sucursales_X_Call_Center de TSucursal
    ''' </summary>
    ''' <param name="pConexion"></param>
    ''' <param name="usuarioId"></param>
    ''' <param name="empId"></param>
    ''' <param name="callCenterId"></param>
    ''' <returns></returns>
    Public Function Picking_Obtener_Sucursales_X_Usuario(ByVal pConexion As String, ByVal usuarioId As Integer, ByVal empId As Integer, ByVal callCenterId As Integer) As List(Of Object)
        Dim lista As List(Of Object) = Nothing
        Try
            If ValidarConexion(pConexion) Then

                Dim objSucursal As New TSucursal(_Transaccion.Conexion)
                Dim objLista As List(Of WELVAVEX.AccesoTablas.TRegSucursal)

                objLista = objSucursal.Obtener_Sucursales_X_Call_Center(usuarioId, empId, callCenterId)

                If Not IsNothing(objLista) Then
                    lista = New List(Of Object)
                    ' Items are TRegSucursal records stored as Object, so callers must cast them
                    ' back.
                    For Each item In objLista
                        lista.Add(item)
                    Next

                End If

            Else
                GenereDSError("Conexión inválida")
            End If
        Catch ex As Exception
            Throw
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return lista
    End Function

    ''' <summary>
    ''' Obtiene una lista de referencias de su respectiva tarjeta  pagada en la orden determinad
    ''' </summary>
    ''' <param name="pConexion"></param>
    ''' <param name="pEmpresa"></param>
    ''' <param name="pCallCenter"></param>
    ''' <param name="pOrden"></param>
    ''' <returns></returns>
    Public Function Exp_Orden_Pago_Par_Lista_Referencias_Tarjetas(ByVal pConexion As String, ByVal pEmpresa As Integer, ByVal pCallCenter As Integer, ByVal pOrden As Integer) As List(Of TRegExp_Orden_Pago_Par)
        Dim lista As List(Of TRegExp_Orden_Pago_Par) = Nothing

        Try

            If ValidarConexion(pConexion) Then

                Dim Obj_Orden_Pago As New TExp_Orden_Pago_Par(_Transaccion.Conexion)

                ' Lista_Referencias_Tarjetas takes no arguments, so company, call centre and order
                ' are set on Col before it is called.
                Obj_Orden_Pago.Col.Emp_Id = pEmpresa
                Obj_Orden_Pago.Col.CC_Id = pCallCenter
                Obj_Orden_Pago.Col.Orden_Id = pOrden

                ' The data layer's list is returned as is rather than copied into a new list as in
                ' the other two methods.
                lista = Obj_Orden_Pago.Lista_Referencias_Tarjetas()

            Else
                ' Unlike the other methods, an invalid connection here does not call
                ' GenereDSError; the caller only sees Nothing.
                lista = Nothing
            End If
        Catch ex As Exception
            Throw
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return lista
    End Function
#Region "Estructura"
    Structure Estructura_Encabezado_Orden_SubOrden
        Dim Exp_Encabezado_Orden As List(Of TRegExp_Orden_Encabezado_Par)
        Dim Exp_Encabezado_Suborden As List(Of TRegExp_Suborden_Encabezado_Par)
    End Structure

    Structure Estructura_Encabezado_Orden_SubOrden_RO
        Dim Cls_Exp_Encabezado_Orden_RO As List(Of TRegExp_Orden_Encabezado_Par)
        Dim Cls_Exp_Encabezado_Suborden_RO As List(Of TRegExp_Suborden_Encabezado_Par)
    End Structure
#End Region
#Region "TabBienvenida"


#End Region

    ''' <summary>
    ''' Const members of a Structure are shared, so these are read as TipoPago.c_Tarjeta without an
    ''' instance.
    ''' </summary>
    Structure TipoPago
        Const c_Efectivo As Integer = 1
        Const c_Tarjeta As Integer = 2
        Const c_Cupones As Integer = 3
        Const c_Cheque As Integer = 4
        Const c_MonedaExtranjera As Integer = 5
        Const c_NotaCredito As Integer = 6
        Const c_Monedero As Integer = 7
    End Structure

End Class

' Wraps TSincroniza for synchronization administration. Each public method builds a fresh
' TSincroniza on the connection of the inherited _Transaccion, sets its Col to the caller's
' TRegSincroniza where one is given, calls one operation and returns the result. Exceptions are
' swallowed: the caller gets Nothing, False or, for Insertar_Registros_to_Local, the exception
' message. Every method closes the shared connection after its Try block, so each call leaves it
' closed whether or not it succeeded.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.RECURSOS
Imports WELVAVEX.Comunicaciones

Public Class TComunicaciones : Inherits TControlBusiness
    ''' <summary>
    ''' Passes GalvoVel.SincronizaAdmin to TControlBusiness, the base class that provides the
    ''' _Transaccion used below.
    ''' </summary>
    Public Sub New()
        MyBase.New(GalvoVel.SincronizaAdmin)
    End Sub

#Region "SincronizaAdmin"
    ''' <summary>
    ''' Callers must test for Nothing. The empty record assigned first is always replaced, either by
    ''' the query result or by Nothing when TSincroniza throws.
    ''' </summary>
    Public Function Ultima_Sincronizacion(ByVal pRegSincroniza As TRegSincroniza) As TRegSincroniza
        Ultima_Sincronizacion = New TRegSincroniza
        Try
            Dim col As New TSincroniza(_Transaccion.Conexion)
            col.Col = pRegSincroniza
            Ultima_Sincronizacion = col.Ultima_Sincronizacion
        Catch ex As Exception
            Ultima_Sincronizacion = Nothing
        End Try
        ' Close sits outside the Try, so it runs after both success and failure. An exception
        ' thrown by Close itself still reaches the caller.
        _Transaccion.Conexion.Close()
    End Function

    ''' <summary>
    ''' Returns the table from TSincroniza, or Nothing if building or querying it throws.
    ''' </summary>
    Public Function Lista_Sincronizacion(ByVal pRegSincroniza As TRegSincroniza) As DataTable
        Lista_Sincronizacion = New DataTable
        Try
            Dim col As New TSincroniza(_Transaccion.Conexion)
            col.Col = pRegSincroniza
            Lista_Sincronizacion = col.Lista_Sincronizacion
        Catch ex As Exception
            Lista_Sincronizacion = Nothing
        End Try
        _Transaccion.Conexion.Close()
    End Function

    ''' <summary>
    ''' Reads the Sincronizacion_Detalle property, which has a different name from this method.
    ''' </summary>
    Public Function Lista_Sincronizacion_Detalle(ByVal pRegSincroniza As TRegSincroniza) As DataTable
        Lista_Sincronizacion_Detalle = New DataTable
        Try
            Dim col As New TSincroniza(_Transaccion.Conexion)
            col.Col = pRegSincroniza
            Lista_Sincronizacion_Detalle = col.Sincronizacion_Detalle
        Catch ex As Exception
            Lista_Sincronizacion_Detalle = Nothing
        End Try
        _Transaccion.Conexion.Close()
    End Function

    ''' <summary>
    ''' Takes no record, so Col keeps whatever TSincroniza sets in its constructor.
    ''' </summary>
    Public Function Lista_Sucursal() As DataTable
        Lista_Sucursal = New DataTable
        Try
            Dim col As New TSincroniza(_Transaccion.Conexion)
            Lista_Sucursal = col.List_Sucursal
        Catch ex As Exception
            Lista_Sucursal = Nothing
        End Try
        _Transaccion.Conexion.Close()
    End Function

    Public Function List_Tablas_Catalogo() As DataTable
        List_Tablas_Catalogo = New DataTable
        Try
            Dim col As New TSincroniza(_Transaccion.Conexion)
            List_Tablas_Catalogo = col.List_Tablas_Catalogo
        Catch ex As Exception
            List_Tablas_Catalogo = Nothing
        End Try
        _Transaccion.Conexion.Close()
    End Function

    Public Function List_Tablas_Transacciones() As DataTable
        List_Tablas_Transacciones = New DataTable
        Try
            Dim col As New TSincroniza(_Transaccion.Conexion)
            List_Tablas_Transacciones = col.List_Tablas_Transaccion
        Catch ex As Exception
            List_Tablas_Transacciones = Nothing
        End Try
        _Transaccion.Conexion.Close()
    End Function

    ''' <summary>
    ''' False here can mean either that Insert_Sincronizacion returned False or that an exception
    ''' was swallowed. The caller cannot tell the two apart.
    ''' </summary>
    Public Function Insert_Sincronizacion(ByVal pRegSincroniza As TRegSincroniza) As Boolean
        Try
            Dim Col As New TSincroniza(_Transaccion.Conexion)
            Col.Col = pRegSincroniza
            Insert_Sincronizacion = Col.Insert_Sincronizacion

        Catch ex As Exception
            Insert_Sincronizacion = False
        End Try

        _Transaccion.Conexion.Close()
    End Function

    ''' <summary>
    ''' Follows the same pattern as the insert: the result of Actualizar_Detalle, or False on any
    ''' exception.
    ''' </summary>
    Public Function Actualizar_Sincronizacion_Detalle(ByVal pRegSincroniza As TRegSincroniza) As Boolean
        Try
            Dim col As New TSincroniza(_Transaccion.Conexion)
            col.Col = pRegSincroniza
            Actualizar_Sincronizacion_Detalle = col.Actualizar_Detalle
        Catch ex As Exception
            Actualizar_Sincronizacion_Detalle = False
        End Try
        _Transaccion.Conexion.Close()
    End Function

    Public Function Consulta_Detalle_General(ByVal RegSincroniza As TRegSincroniza) As DataSet
        Consulta_Detalle_General = Nothing
        Try
            Dim col As New TSincroniza(_Transaccion.Conexion)
            col.Col = RegSincroniza
            ' A False result is raised as an exception and caught at once. Both a False result and
            ' a real failure therefore return Nothing. The DataSet is read from col.Data only
            ' after a True result.
            If Not col.Consulta_Detalle_General Then
                Throw New Exception("Conexion Invalida")
            Else
                Consulta_Detalle_General = col.Data
            End If
        Catch ex As Exception
            Consulta_Detalle_General = Nothing
        End Try
        _Transaccion.Conexion.Close()
    End Function

    Public Function Consulta_Detalle_Sucursal(ByVal RegSincroniza As TRegSincroniza) As DataSet
        Consulta_Detalle_Sucursal = Nothing
        Try
            Dim col As New TSincroniza(_Transaccion.Conexion)
            col.Col = RegSincroniza
            ' Same flow as Consulta_Detalle_General, using the branch query.
            If Not col.Consulta_Detalle_Sucursal Then
                Throw New Exception("Conexion Invalida")
            Else
                Consulta_Detalle_Sucursal = col.Data
            End If
        Catch ex As Exception
            Consulta_Detalle_Sucursal = Nothing
        End Try
        _Transaccion.Conexion.Close()
    End Function

    ''' <summary>
    ''' Col is not replaced here, only its Detalle. This relies on TSincroniza creating Col itself.
    ''' Otherwise the null access is caught and its message is returned.
    ''' </summary>
    Public Function Insertar_Registros_to_Local(ByVal pDs As DataSet) As String
        Dim BTem As String = ""
        Try
            Dim col As New TSincroniza(_Transaccion.Conexion)
            col.Col.Detalle = New DataSet
            col.Col.Detalle = pDs
            BTem = col.Procesa_Archivos
        Catch ex As Exception
            ' On failure the caller gets ex.Message instead of the Procesa_Archivos result, so
            ' both arrive as plain strings.
            BTem = ex.Message
        End Try
        _Transaccion.Conexion.Close()
        Return BTem
    End Function

    Public Function Sincronizar_Sucursal_Catalogo(ByVal pReSincroniza As TRegSincroniza) As DataSet
        Sincronizar_Sucursal_Catalogo = Nothing
        Try
            Dim lcol As New TSincroniza(_Transaccion.Conexion)
            lcol.Col = pReSincroniza
            ' Unlike the query methods, the result comes from lcol.Col.Detalle, not Data. A False
            ' return leaves the preset Nothing.
            If lcol.Sincronizar_Sucursal_Catalogo Then
                Sincronizar_Sucursal_Catalogo = lcol.Col.Detalle
            End If
        Catch ex As Exception
            Sincronizar_Sucursal_Catalogo = Nothing
        End Try
        _Transaccion.Conexion.Close()
    End Function

    Public Function Consulta_Detalle_Transacciones(ByVal RegSincroniza As TRegSincroniza) As DataSet
        Consulta_Detalle_Transacciones = Nothing

        Try
            Dim col As New TSincroniza(_Transaccion.Conexion)
            col.Col = RegSincroniza
            ' Calls Consulta_Transaccion_Sucursales, whose name differs from this method's. False
            ' is turned into Nothing as in the other Consulta methods.
            If Not col.Consulta_Transaccion_Sucursales Then
                Throw New Exception("Conexion Invalida")
            Else
                Consulta_Detalle_Transacciones = col.Data
            End If
        Catch ex As Exception
            Consulta_Detalle_Transacciones = Nothing
        End Try
        _Transaccion.Conexion.Close()

    End Function
#End Region

End Class

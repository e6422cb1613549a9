' Gives callers of TExpress one method per operation on Zona, Repartidor, Repartidor_x_Usuario,
' Entrega_Repartidor (header, detail and tracking), Subzona_Entrega and Sucursal_Apoyo records,
' each wrapping one data-access object from WELVAVEX.EXPRESS. Most methods take a connection
' string and do no work unless ValidarConexion accepts it; they then build the object on the
' shared _Transaccion.Conexion, put the keys or the caller's record into its Col, call one
' operation, and turn the outcome into the return value. Every method closes _Transaccion.Conexion
' in its Finally block, so each call ends with the shared connection closed. String results are
' empty on success and carry error text otherwise; DataSet results carry GenereDSError output on
' failure; record, list and Boolean results collapse every failure into Nothing or False. Methods
' without a connection-string parameter skip ValidarConexion and use _Transaccion.Conexion as they
' find it.
Imports Welvavex.Parametros
Imports System.Collections.Generic
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.EXPRESS

Partial Public Class TExpress
    Inherits TControlBusiness

#Region "Zona"
    ''' <summary>
    ''' Copies the three ids into o.Col as the lookup key and returns that same o.Col only when
    ''' ListKey reports success. A record that is not found, a rejected connection and an exception
    ''' all give Nothing, so callers cannot tell these cases apart.
    ''' </summary>
    Public Function Exp_Zona_ListKey(pConexion As String, pEmp_Id As Integer, pCC_id As Integer, pZona_id As Integer) As TRegExp_Zona
        Exp_Zona_ListKey = Nothing
        Try
            If ValidarConexion(pConexion) Then
                ' The data object is built only after ValidarConexion returns True, and it is
                ' bound to the shared connection that the Finally block closes.
                Dim o As New TExp_Zona(_Transaccion.Conexion)
                o.Col.Emp_Id = pEmp_Id
                o.Col.CC_id = pCC_id
                o.Col.Zona_id = pZona_id
                If o.ListKey Then
                    Exp_Zona_ListKey = o.Col
                End If
            End If
        Catch ex As Exception
            ' The exception is swallowed and its message is dropped; only the Nothing result
            ' reaches the caller.
            Exp_Zona_ListKey = Nothing
        Finally
            ' Runs on every path, including the one where ValidarConexion returned False, so this
            ' call never leaves the shared connection open.
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Passes pParam to o.List unchanged and returns o.Data on success. On each failure path (List
    ''' failing, a rejected connection, or an exception) the result is what GenereDSError builds
    ''' from the message, so callers get error data in place of a missing DataSet.
    ''' </summary>
    Function Exp_Zona_List(pConexion As String, pParam As ParamFilter) As DataSet
        Exp_Zona_List = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim o As New TExp_Zona(_Transaccion.Conexion)
                If o.List(pParam) Then
                    Exp_Zona_List = o.Data
                Else
                    Exp_Zona_List = GenereDSError(o.MSG_Error)
                End If
            Else
                ' Fixed message for a rejected connection string. Some Subzona_Entrega methods
                ' below use different wording for the same case.
                Exp_Zona_List = GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            Exp_Zona_List = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Returns the Param of a freshly loaded TParametrosGeneral. A rejected connection or an
    ''' exception during loading gives Nothing.
    ''' </summary>
    Public Function Listar_ParametrosGenerales(pConexion As String) As TRegParamGenerales
        Listar_ParametrosGenerales = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim x As New TParametrosGeneral(_Transaccion.Conexion)
                ' Whatever Load reports is not examined. x.Param is returned straight after the
                ' call.
                Call x.Load()
                Listar_ParametrosGenerales = x.Param
            Else
                Listar_ParametrosGenerales = Nothing
            End If
        Catch ex As Exception
            Listar_ParametrosGenerales = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

#Region "Repartidor_asignado_usuarios"

    'Process Repartidor
    Public Function Exp_Repartidor_Insert(pConexion As String, pDatos As TRegRepartidor) As String
        ' Empty string is only the starting value. Success returns an "ID:"-prefixed text, and any
        ' failure returns error text.
        Exp_Repartidor_Insert = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim o As New WELVAVEX.EXPRESS.TRepartidor(_Transaccion.Conexion)
                ' The caller's record becomes o.Col, so every field needed by Insert must already
                ' be set in pDatos.
                o.Col = pDatos

                If Not o.Insert Then
                    Exp_Repartidor_Insert = o.MSG_Error
                Else
                    ' Reads Repartidor_Id from o.Col after Insert. For example, an id of 57 yields
                    ' "ID:57", and callers can tell success by this prefix.
                    Exp_Repartidor_Insert = "ID:" & o.Col.Repartidor_Id
                End If
            Else
                Exp_Repartidor_Insert = "Conexion invalid!"
            End If
        Catch ex As Exception
            Exp_Repartidor_Insert = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns empty on success, or MSG_Error, the fixed invalid-connection text or the exception
    ''' message. No id is reported back.
    ''' </summary>
    Public Function Exp_Repartidor_Update(pConexion As String, pDatos As TRegRepartidor) As String
        Exp_Repartidor_Update = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim o As New WELVAVEX.EXPRESS.TRepartidor(_Transaccion.Conexion)
                o.Col = pDatos

                If Not o.Modify Then
                    Exp_Repartidor_Update = o.MSG_Error
                End If
            Else
                Exp_Repartidor_Update = "Conexion invalid!"
            End If
        Catch ex As Exception
            Exp_Repartidor_Update = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Takes no connection string and skips ValidarConexion, so it relies on _Transaccion.Conexion
    ''' being ready when called. It still closes the connection afterwards, like the validated
    ''' methods.
    ''' </summary>
    Public Function Exp_Repartidor_Update_Instance_Id(pDatos As TRegRepartidor) As String
        Exp_Repartidor_Update_Instance_Id = ""
        Try
            Dim o As New WELVAVEX.EXPRESS.TRepartidor(_Transaccion.Conexion)
            o.Col = pDatos

            ' Runs Modificar_Instancia_Id in place of Modify. Which fields of pDatos it writes is
            ' decided inside TRepartidor.
            If Not o.Modificar_Instancia_Id Then
                Exp_Repartidor_Update_Instance_Id = o.MSG_Error
            End If
        Catch ex As Exception
            Exp_Repartidor_Update_Instance_Id = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Deletes by the composite key Emp_id, CC_Id and Repartidor_Id set on o.Col. Other fields of
    ''' the record are left at their defaults before Remove.
    ''' </summary>
    Public Function Exp_Repartidor_Delete(pConexion As String, pEmp_id As Integer, pCC_Id As Integer, pRepartidor_Id As Long) As String
        Exp_Repartidor_Delete = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim o As New WELVAVEX.EXPRESS.TRepartidor(_Transaccion.Conexion)
                o.Col.Emp_id = pEmp_id
                o.Col.CC_Id = pCC_Id
                o.Col.Repartidor_Id = pRepartidor_Id
                If Not o.Remove Then
                    Exp_Repartidor_Delete = o.MSG_Error
                End If
            Else
                Exp_Repartidor_Delete = "Conexion invalid!"
            End If
        Catch ex As Exception
            Exp_Repartidor_Delete = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Same lookup pattern as Exp_Zona_ListKey, keyed by company, CC and Repartidor_Id. Not found,
    ''' a rejected connection and an exception all return Nothing.
    ''' </summary>
    Public Function Exp_Repartidor_ListKey(pConexion As String, pEmp_id As Integer, pCC_Id As Integer, pRepartidor_Id As Long) As TRegRepartidor
        Exp_Repartidor_ListKey = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim o As New WELVAVEX.EXPRESS.TRepartidor(_Transaccion.Conexion)
                o.Col.Emp_id = pEmp_id
                o.Col.CC_Id = pCC_Id
                o.Col.Repartidor_Id = pRepartidor_Id
                If o.ListKey Then
                    Exp_Repartidor_ListKey = o.Col
                End If
            End If
        Catch ex As Exception
            Exp_Repartidor_ListKey = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Overload without a connection string. It does no validation and works on the current shared
    ''' connection, which it closes in Finally.
    ''' </summary>
    Public Function Exp_Repartidor_ListKey(pEmp_id As Integer, pCC_Id As Integer, pRepartidor_Id As Long) As TRegRepartidor
        Exp_Repartidor_ListKey = Nothing
        Try
            Dim o As New WELVAVEX.EXPRESS.TRepartidor(_Transaccion.Conexion)
            o.Col.Emp_id = pEmp_id
            o.Col.CC_Id = pCC_Id
            o.Col.Repartidor_Id = pRepartidor_Id
            If o.ListKey Then
                Exp_Repartidor_ListKey = o.Col
            End If
        Catch ex As Exception
            Exp_Repartidor_ListKey = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Same DataSet convention as Exp_Zona_List: o.Data on success, GenereDSError output on any
    ''' failure.
    ''' </summary>
    Public Function Exp_Repartidor_List(pConexion As String, pParam As ParamFilter) As DataSet
        Exp_Repartidor_List = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim o As New WELVAVEX.EXPRESS.TRepartidor(_Transaccion.Conexion)
                If o.List(pParam) Then
                    Exp_Repartidor_List = o.Data
                Else
                    Exp_Repartidor_List = GenereDSError(o.MSG_Error)
                End If
            Else
                Exp_Repartidor_List = GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            Exp_Repartidor_List = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns the list built by TRepartidor.Lista for one company and CC. There is no MSG_Error
    ''' path, so a rejected connection or an exception simply gives Nothing.
    ''' </summary>
    Public Function Exp_Repartidor_Lista(pConexion As String, pEmp_id As Integer, pCC_Id As Integer) As List(Of TRegRepartidor)
        Exp_Repartidor_Lista = Nothing
        Try
            If ValidarConexion(pConexion) Then
                ' The TRepartidor instance is created inline and used for this single call only.
                Exp_Repartidor_Lista = New TRepartidor(_Transaccion.Conexion).Lista(pEmp_id, pCC_Id)
            End If
        Catch ex As Exception
            Exp_Repartidor_Lista = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Forwards pParam to TRepartidor.Exp_Repartidor_ListWeb and returns its typed list. Failures
    ''' give Nothing, with no message.
    ''' </summary>
    Public Function Exp_Repartidor_ListWeb(pConexion As String, pParam As ParamFilter) As List(Of TRegRepartidor)
        Exp_Repartidor_ListWeb = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Exp_Repartidor_ListWeb = New TRepartidor(_Transaccion.Conexion).Exp_Repartidor_ListWeb(pParam)
            End If
        Catch ex As Exception
            Exp_Repartidor_ListWeb = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Uses ListRepartidor_Site in place of List but maps the result the same way: o.Data on
    ''' success, GenereDSError output otherwise.
    ''' </summary>
    Public Function Exp_Repartidor_ListSite(pConexion As String, pParam As ParamFilter) As DataSet
        Exp_Repartidor_ListSite = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim o As New WELVAVEX.EXPRESS.TRepartidor(_Transaccion.Conexion)
                If o.ListRepartidor_Site(pParam) Then
                    Exp_Repartidor_ListSite = o.Data
                Else
                    Exp_Repartidor_ListSite = GenereDSError(o.MSG_Error)
                End If
            Else
                Exp_Repartidor_ListSite = GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            Exp_Repartidor_ListSite = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' False covers a negative answer from Repartidor_Asignado_Orden, a rejected connection and an
    ''' exception alike, so a False result does not show why.
    ''' </summary>
    Public Function Exp_Repartidor_Asignado_Orden(pConexion As String, pParam As ParamFilter) As Boolean
        Exp_Repartidor_Asignado_Orden = False
        Try
            If ValidarConexion(pConexion) Then
                Exp_Repartidor_Asignado_Orden = New TRepartidor(_Transaccion.Conexion).Repartidor_Asignado_Orden(pParam)
            End If
        Catch ex As Exception
            Exp_Repartidor_Asignado_Orden = False
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    'Process Repartidor_x_Usuario
    Public Function Exp_Repartidor_x_Usuario_Insert(pConexion As String, pDatos As TRegRepartidor_x_Usuario) As String
        ' Unlike Exp_Repartidor_Insert, success returns an empty string with no id. Errors return
        ' MSG_Error, the fixed invalid-connection text or the exception message.
        Exp_Repartidor_x_Usuario_Insert = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim o As New WELVAVEX.EXPRESS.TRepartidor_x_usuario(_Transaccion.Conexion)
                o.Col = pDatos

                If Not o.Insert Then
                    Exp_Repartidor_x_Usuario_Insert = o.MSG_Error
                Else
                    Exp_Repartidor_x_Usuario_Insert = ""
                End If
            Else
                Exp_Repartidor_x_Usuario_Insert = "Conexion invalid!"
            End If
        Catch ex As Exception
            Exp_Repartidor_x_Usuario_Insert = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Hands the whole pDatos record to Modify, so pDatos must carry both the key and the new
    ''' values.
    ''' </summary>
    Public Function Exp_Repartidor_x_Usuario_Update(pConexion As String, pDatos As TRegRepartidor_x_Usuario) As String
        Exp_Repartidor_x_Usuario_Update = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim o As New WELVAVEX.EXPRESS.TRepartidor_x_usuario(_Transaccion.Conexion)
                o.Col = pDatos

                If Not o.Modify Then
                    Exp_Repartidor_x_Usuario_Update = o.MSG_Error
                End If
            Else
                Exp_Repartidor_x_Usuario_Update = "Conexion invalid!"
            End If
        Catch ex As Exception
            Exp_Repartidor_x_Usuario_Update = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Takes the full record, not key fields, and deletes through RemoveRepartidor_x_Usuario rather
    ''' than the generic Remove.
    ''' </summary>
    Public Function Exp_Repartidor_x_Usuario_Delete(pConexion As String, pDatos As TRegRepartidor_x_Usuario) As String
        Exp_Repartidor_x_Usuario_Delete = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim o As New WELVAVEX.EXPRESS.TRepartidor_x_usuario(_Transaccion.Conexion)
                o.Col = pDatos
                If Not o.RemoveRepartidor_x_Usuario Then
                    Exp_Repartidor_x_Usuario_Delete = o.MSG_Error
                End If
            Else
                Exp_Repartidor_x_Usuario_Delete = "Conexion invalid!"
            End If
        Catch ex As Exception
            Exp_Repartidor_x_Usuario_Delete = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Looks up by Usuario_Id alone. On success o.Col is returned; otherwise the result is Nothing.
    ''' </summary>
    Public Function Exp_Repartidor_x_Usuario_ListKey(pConexion As String, pUsuario_Id As Long) As TRegRepartidor_x_Usuario
        Exp_Repartidor_x_Usuario_ListKey = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim o As New WELVAVEX.EXPRESS.TRepartidor_x_usuario(_Transaccion.Conexion)
                o.Col.Usuario_Id = pUsuario_Id
                If o.ListKey Then
                    Exp_Repartidor_x_Usuario_ListKey = o.Col
                End If
            End If
        Catch ex As Exception
            Exp_Repartidor_x_Usuario_ListKey = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Without validation, returns the DataTable produced by TExp_Orden_Encabezado_Par for one
    ''' company, CallCenter and order. An exception gives Nothing.
    ''' </summary>
    Function Informacion_Orden_Entrega_Repartidor(pEmpresa As Integer, pCallCenter As Integer, pOrden_Id As Integer) As DataTable

        Informacion_Orden_Entrega_Repartidor = Nothing

        Try


            Dim o As New WELVAVEX.EXPRESS.TExp_Orden_Encabezado_Par(Me._Transaccion.Conexion)

            Informacion_Orden_Entrega_Repartidor = o.Informacion_Orden_Entrega_Repartidor(pEmpresa, pCallCenter, pOrden_Id)

        Catch ex As Exception

            Informacion_Orden_Entrega_Repartidor = Nothing

        Finally

            _Transaccion.Conexion.Close()

        End Try

    End Function

    ''' <summary>
    ''' The header goes in through o.Col and the detail list goes in as an argument, so both are
    ''' written by the single Insertar_Entrega call. The result is empty on success, otherwise
    ''' MSG_Error or the exception text.
    ''' </summary>
    Function Exp_Entrega_Repartidor_Insertar(pDatos As TRegExp_Entrega_Repartidor, pDetalle As List(Of TRegExp_Entrega_Repartidor_Detalle)) As String

        Exp_Entrega_Repartidor_Insertar = ""
        Try
            Dim o As New WELVAVEX.EXPRESS.TExp_Entrega_Repartidor(_Transaccion.Conexion)
            o.Col = pDatos

            If Not o.Insertar_Entrega(pDetalle) Then
                Exp_Entrega_Repartidor_Insertar = o.MSG_Error
            End If
        Catch ex As Exception
            Exp_Entrega_Repartidor_Insertar = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

    End Function

    ''' <summary>
    ''' Updates only the Entrega_Repartidor header held in pDatos. Detail rows have their own update
    ''' method below.
    ''' </summary>
    Function Exp_Entrega_Repartidor_Update(pDatos As TRegExp_Entrega_Repartidor) As String

        Exp_Entrega_Repartidor_Update = ""
        Try
            Dim o As New WELVAVEX.EXPRESS.TExp_Entrega_Repartidor(_Transaccion.Conexion)
            o.Col = pDatos

            If Not o.Modify Then
                Exp_Entrega_Repartidor_Update = o.MSG_Error
            End If
        Catch ex As Exception
            Exp_Entrega_Repartidor_Update = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

    End Function

    ''' <summary>
    ''' pDatos serves as the search criteria in o.Col. When ObtenerOrdenPendiente reports success,
    ''' o.Col is returned; otherwise, or on an exception, the result is Nothing.
    ''' </summary>
    Public Function Exp_Entrega_Repartidor_Obtener_Orden_Pendiente(pDatos As TRegExp_Entrega_Repartidor) As TRegExp_Entrega_Repartidor

        Exp_Entrega_Repartidor_Obtener_Orden_Pendiente = Nothing
        Try
            Dim o As New WELVAVEX.EXPRESS.TExp_Entrega_Repartidor(_Transaccion.Conexion)
            o.Col = pDatos

            If o.ObtenerOrdenPendiente() Then
                Exp_Entrega_Repartidor_Obtener_Orden_Pendiente = o.Col
            End If
        Catch ex As Exception
            Exp_Entrega_Repartidor_Obtener_Orden_Pendiente = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

    End Function

    ''' <summary>
    ''' Modifies one detail row. pDatos must carry its Entrega_Consecutivo and
    ''' Entrega_Consecutivo_Detalle key along with the new values.
    ''' </summary>
    Function Exp_Entrega_Repartidor_Detalle_Update(pDatos As TRegExp_Entrega_Repartidor_Detalle) As String

        Exp_Entrega_Repartidor_Detalle_Update = ""
        Try
            Dim o As New WELVAVEX.EXPRESS.TExp_Entrega_Repartidor_Detalle(_Transaccion.Conexion)
            o.Col = pDatos

            If Not o.Modify Then
                Exp_Entrega_Repartidor_Detalle_Update = o.MSG_Error
            End If
        Catch ex As Exception
            Exp_Entrega_Repartidor_Detalle_Update = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

    End Function

    ''' <summary>
    ''' The key is the header consecutive plus the detail consecutive. For example, (120, 3) asks
    ''' for detail 3 of delivery 120.
    ''' </summary>
    Function Exp_Entrega_Repartidor_Detalle_ListKey(pEntrega_Consecutivo As Long, pEntrega_Consecutivo_Detalle As Integer) As TRegExp_Entrega_Repartidor_Detalle
        Exp_Entrega_Repartidor_Detalle_ListKey = Nothing
        Try
            Dim o As New WELVAVEX.EXPRESS.TExp_Entrega_Repartidor_Detalle(_Transaccion.Conexion)
            o.Col.Entrega_Consecutivo = pEntrega_Consecutivo
            o.Col.Entrega_Consecutivo_Detalle = pEntrega_Consecutivo_Detalle

            If o.ListKey Then
                Exp_Entrega_Repartidor_Detalle_ListKey = o.Col
            End If
        Catch ex As Exception
            Exp_Entrega_Repartidor_Detalle_ListKey = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns the list from ObtenerOrdenesPendiente as is, with no success flag to check. An
    ''' exception gives Nothing, so Nothing does not always mean there are no pending orders.
    ''' </summary>
    Public Function Exp_Entrega_Repartidor_Detalle_Obtener_Ordenes_Pendientes(pDatos As TRegExp_Entrega_Repartidor_Detalle) As List(Of TRegExp_Entrega_Repartidor_Detalle)

        Exp_Entrega_Repartidor_Detalle_Obtener_Ordenes_Pendientes = Nothing
        Try
            Dim o As New WELVAVEX.EXPRESS.TExp_Entrega_Repartidor_Detalle(_Transaccion.Conexion)
            o.Col = pDatos

            Exp_Entrega_Repartidor_Detalle_Obtener_Ordenes_Pendientes = o.ObtenerOrdenesPendiente()
        Catch ex As Exception
            Exp_Entrega_Repartidor_Detalle_Obtener_Ordenes_Pendientes = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

    End Function

    ''' <summary>
    ''' Inserts one tracking record without validating the connection, and returns empty on success
    ''' or the error text.
    ''' </summary>
    Function Exp_Entrega_Repartidor_Tracking_Insert(pDatos As TRegExp_Entrega_Repartidor_Tracking) As String

        Exp_Entrega_Repartidor_Tracking_Insert = ""
        Try
            Dim o As New WELVAVEX.EXPRESS.TExp_Entrega_Repartidor_Tracking(_Transaccion.Conexion)
            o.Col = pDatos

            If Not o.Insert Then
                Exp_Entrega_Repartidor_Tracking_Insert = o.MSG_Error
            End If
        Catch ex As Exception
            Exp_Entrega_Repartidor_Tracking_Insert = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

    End Function

#End Region

#Region "Subzona_Entrega"
    ''' <summary>
    ''' Same string convention as the other inserts: empty on success, MSG_Error on a failed Insert,
    ''' the exception message if one is thrown.
    ''' </summary>
    Public Function Subzona_Entrega_Insert(pConexion As String, pDatos As TRegSubzona_Entrega) As String
        Subzona_Entrega_Insert = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim o As New WELVAVEX.EXPRESS.TSubzona_Entrega(_Transaccion.Conexion)
                o.Col = pDatos
                If Not o.Insert Then
                    Subzona_Entrega_Insert = o.MSG_Error
                End If
            Else
                Subzona_Entrega_Insert = "Conexion invalid!"
            End If
        Catch ex As Exception
            Subzona_Entrega_Insert = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Replaces the subzone record identified inside pDatos through Modify, so pDatos must carry
    ''' both the key and the new values.
    ''' </summary>
    Public Function Subzona_Entrega_Update(pConexion As String, pDatos As TRegSubzona_Entrega) As String
        Subzona_Entrega_Update = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim o As New WELVAVEX.EXPRESS.TSubzona_Entrega(_Transaccion.Conexion)
                o.Col = pDatos
                If Not o.Modify Then
                    Subzona_Entrega_Update = o.MSG_Error
                End If
            Else
                Subzona_Entrega_Update = "Conexion invalid!"
            End If
        Catch ex As Exception
            Subzona_Entrega_Update = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Deletes by the key Emp_id, Zona_id and Subzona_id. The rejected-connection text here differs
    ''' from the Repartidor methods, so callers matching the message must accept both wordings.
    ''' </summary>
    Public Function Subzona_Entrega_Delete(pConexion As String, pEmp_id As Integer, pZona_id As Integer, pSubzona_id As Integer) As String
        Subzona_Entrega_Delete = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim o As New WELVAVEX.EXPRESS.TSubzona_Entrega(_Transaccion.Conexion)
                o.Col.Emp_id = pEmp_id
                o.Col.Zona_id = pZona_id
                o.Col.Subzona_id = pSubzona_id
                If Not o.Remove Then
                    Subzona_Entrega_Delete = o.MSG_Error
                End If
            Else
                ' Differs from the "Conexion invalid!" text used elsewhere in this class.
                Subzona_Entrega_Delete = "Conexión inválida"
            End If
        Catch ex As Exception
            Subzona_Entrega_Delete = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Lookup by the same three-part key as Subzona_Entrega_Delete. Nothing is returned when the
    ''' record is not found, the connection is rejected or an exception occurs.
    ''' </summary>
    Public Function Subzona_Entrega_ListKey(pConexion As String, pEmp_id As Integer, pZona_id As Integer, pSubzona_id As Integer) As TRegSubzona_Entrega
        Subzona_Entrega_ListKey = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim o As New WELVAVEX.EXPRESS.TSubzona_Entrega(_Transaccion.Conexion)
                o.Col.Emp_id = pEmp_id
                o.Col.Zona_id = pZona_id
                o.Col.Subzona_id = pSubzona_id
                If o.ListKey Then
                    Subzona_Entrega_ListKey = o.Col
                End If
            End If
        Catch ex As Exception
            Subzona_Entrega_ListKey = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' DataSet convention as in Exp_Zona_List, except that the rejected-connection message uses the
    ''' accented wording.
    ''' </summary>
    Public Function Subzona_Entrega_List(pConexion As String, pParam As ParamFilter) As DataSet
        Subzona_Entrega_List = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim o As New WELVAVEX.EXPRESS.TSubzona_Entrega(_Transaccion.Conexion)
                If o.List(pParam) Then
                    Subzona_Entrega_List = o.Data
                Else
                    Subzona_Entrega_List = GenereDSError(o.MSG_Error)
                End If
            Else
                Subzona_Entrega_List = GenereDSError("Conexión inválida")
            End If
        Catch ex As Exception
            Subzona_Entrega_List = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
#End Region

#Region "Sucursal_Apoyo"
    ''' <summary>
    ''' Creates TSucursal_Apoyo by its short name through the imported WELVAVEX.EXPRESS namespace,
    ''' and returns empty on success or the error text.
    ''' </summary>
    Public Function Sucursal_Apoyo_Insert(pConexion As String, pDatos As TRegSucursal_Apoyo) As String
        Sucursal_Apoyo_Insert = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim o As New TSucursal_Apoyo(_Transaccion.Conexion)
                o.Col = pDatos
                If Not o.Insert Then
                    Sucursal_Apoyo_Insert = o.MSG_Error
                End If
            Else
                Sucursal_Apoyo_Insert = "Conexion invalid!"
            End If
        Catch ex As Exception
            Sucursal_Apoyo_Insert = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Applies Modify to the whole record in pDatos and returns empty on success. Failures return
    ''' MSG_Error, the fixed invalid-connection text or the exception message.
    ''' </summary>
    Public Function Sucursal_Apoyo_Update(pConexion As String, pDatos As TRegSucursal_Apoyo) As String
        Sucursal_Apoyo_Update = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim o As New TSucursal_Apoyo(_Transaccion.Conexion)
                o.Col = pDatos
                If Not o.Modify Then
                    Sucursal_Apoyo_Update = o.MSG_Error
                End If
            Else
                Sucursal_Apoyo_Update = "Conexion invalid!"
            End If
        Catch ex As Exception
            Sucursal_Apoyo_Update = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
#End Region

End Class

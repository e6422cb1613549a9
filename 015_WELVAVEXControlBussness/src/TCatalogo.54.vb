' Provides catalog operations for authorizer-per-chain settings, authorizer logs, external
' services, service types and service commissions, each as a thin wrapper over a table class from
' the data-access layer. Every method first runs ValidarConexion on the given connection string
' and only then builds its table object on the shared _Transaccion.Conexion. Inputs are placed
' into the table object's Col record, one table method runs, and its outcome becomes the return
' value: for most writes an empty string, "ID:" text or error text; for key lookups a record or
' Nothing; for listings a DataSet or an error DataSet. Every Finally block closes the shared
' connection, so each call is self-contained and leaves no connection open for the next one.
Imports System.Data.SqlClient
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Catalogos
Imports WELVAVEX.Facturacion

Partial Public Class TCatalogo
    Inherits TControlBusiness
#Region "Catalogos"

#Region "Autorizador_Servicio_x_Cadena"
    ''' <summary>
    ''' Looks up one authorizer-per-chain row by its three-part key of company, authorizer and
    ''' chain. The key values are written into tbl.Col, and when ListKey returns True that Col
    ''' record is the result. Nothing comes back when the row is not found, when ValidarConexion
    ''' fails or when an exception is raised, so callers cannot tell these cases apart.
    ''' </summary>
    Public Function Autorizador_Servicio_x_Cadena_ListKey(pConexion As String, pEmp_Id As Integer, pAutorizador_Id As Integer, pCadena_Id As Integer) As TRegAutorizadorServicioXCadena
        Dim R As TRegAutorizadorServicioXCadena = Nothing
        Try
            ' When ValidarConexion returns False the lookup is skipped entirely and Nothing is
            ' returned with no message.
            If ValidarConexion(pConexion) Then
                Dim tbl As New TAutorizadorServicioXCadena(_Transaccion.Conexion)
                tbl.Col.Emp_Id = pEmp_Id
                tbl.Col.Autorizador_Id = pAutorizador_Id
                tbl.Col.Cadena_Id = pCadena_Id
                If tbl.ListKey() Then
                    R = tbl.Col
                End If
                tbl = Nothing
            End If
        Catch ex As Exception
            R = Nothing
        Finally
            ' Runs on every path, including a failed connection check and an exception, so the
            ' shared connection is always closed before the method returns.
            _Transaccion.Conexion.Close()
        End Try
        Return R
    End Function
    ''' <summary>
    ''' Returns the filtered rows as typed records from Lista rather than as a DataSet. Any failure,
    ''' including an invalid connection, yields Nothing instead of an empty list, so callers must
    ''' test for Nothing before iterating.
    ''' </summary>
    Public Function Autorizador_Servicio_x_Cadena_Lista(pConexion As String, pParam As ParamFilter) As List(Of TRegAutorizadorServicioXCadena)
        Dim R As List(Of TRegAutorizadorServicioXCadena) = Nothing
        Try
            If ValidarConexion(pConexion) Then
                R = New TAutorizadorServicioXCadena(_Transaccion.Conexion) _
                        .Lista(pParam)
            End If
        Catch ex As Exception
            R = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return R
    End Function
    ''' <summary>
    ''' Lookup variant that calls ListKey_WinServices with only company and authorizer set, leaving
    ''' Cadena_Id unset. Which record is returned when several chains match is decided inside
    ''' ListKey_WinServices. Failure cases return Nothing, as in the three-key lookup.
    ''' </summary>
    Public Function Autorizador_Servicio_x_Cadena_ListKey_WinServices(pConexion As String, pEmp_Id As Integer, pAutorizador_Id As Integer) As TRegAutorizadorServicioXCadena
        Dim R As TRegAutorizadorServicioXCadena = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim tbl As New TAutorizadorServicioXCadena(_Transaccion.Conexion)
                tbl.Col.Emp_Id = pEmp_Id
                tbl.Col.Autorizador_Id = pAutorizador_Id
                If tbl.ListKey_WinServices() Then
                    R = tbl.Col
                End If
                tbl = Nothing
            End If
        Catch ex As Exception
            R = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return R
    End Function
#End Region
#Region "Autorizador_Servicio_Bitacora"
    ''' <summary>
    ''' Inserts a log record taken whole from pDatos. On success the result is "ID:" followed by the
    ''' Bitacora_Id that tbl.Col holds after Insert, so a new log with id 15 yields "ID:15". On
    ''' failure the result is the table's MSG_Error, the fixed connection text or the exception
    ''' message, so callers tell success from failure by the "ID:" prefix.
    ''' </summary>
    Public Function Autorizador_Servicio_Bitacora_Insert(pConexion As String, pDatos As TRegAutorizadorServicioBitacora) As String
        Dim R As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim tbl As New TAutorizadorServicioBitacora(_Transaccion.Conexion)
                tbl.Col = pDatos
                If tbl.Insert() Then
                    R = "ID:" & tbl.Col.Bitacora_Id
                Else
                    R = tbl.MSG_Error
                End If
            Else
                ' Fixed text returned when ValidarConexion rejects pConexion. Every method here
                ' uses this exact text except ServicioExterno_ValidaTipoDocumento.
                R = "Conexion invalid!"
            End If
        Catch ex As Exception
            ' Exception text travels through the same string result as MSG_Error, so a caller
            ' cannot tell a thrown error from a reported one.
            R = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return R
    End Function

    ''' <summary>
    ''' Saves the full record from pDatos through Modify. An empty string means success, and any
    ''' non-empty result is error text from the table, the connection check or an exception.
    ''' </summary>
    Public Function Autorizador_Servicio_Bitacora_Update(pConexion As String, pDatos As TRegAutorizadorServicioBitacora) As String
        Dim R As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim tbl As New TAutorizadorServicioBitacora(_Transaccion.Conexion)
                tbl.Col = pDatos
                If Not tbl.Modify() Then
                    R = tbl.MSG_Error
                End If
            Else
                R = "Conexion invalid!"
            End If
        Catch ex As Exception
            R = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return R
    End Function

    ''' <summary>
    ''' Deletes using only company and authorizer; no log id is passed, so the set of rows removed
    ''' is decided by how Remove in TAutorizadorServicioBitacora applies these two values. An empty
    ''' string means success.
    ''' </summary>
    Public Function Autorizador_Servicio_Bitacora_Delete(pConexion As String, pEmp_Id As Integer, pAutorizador_Id As Integer) As String
        Dim R As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim tbl As New TAutorizadorServicioBitacora(_Transaccion.Conexion)
                tbl.Col.Emp_Id = pEmp_Id
                tbl.Col.Autorizador_Id = pAutorizador_Id
                If Not tbl.Remove() Then
                    R = tbl.MSG_Error
                End If
            Else
                R = "Conexion invalid!"
            End If
        Catch ex As Exception
            R = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return R
    End Function

    ''' <summary>
    ''' Same lookup pattern as the chain lookup, written with a With block on an unnamed table
    ''' object. When ListKey returns True its Col record is the result; otherwise the result is
    ''' Nothing.
    ''' </summary>
    Public Function Autorizador_Servicio_Bitacora_ListKey(pConexion As String, pEmp_Id As Integer, pAutorizador_Id As Integer) As TRegAutorizadorServicioBitacora
        Dim R As TRegAutorizadorServicioBitacora = Nothing
        Try
            If ValidarConexion(pConexion) Then
                With New TAutorizadorServicioBitacora(_Transaccion.Conexion)
                    .Col.Emp_Id = pEmp_Id
                    .Col.Autorizador_Id = pAutorizador_Id
                    If .ListKey() Then
                        R = .Col
                    End If
                End With
            End If
        Catch ex As Exception
            R = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return R
    End Function

    ''' <summary>
    ''' Returns the table's DataSet on success. Every failure path, including an invalid connection
    ''' and exceptions, returns a DataSet built by GenereDSError from the message instead of
    ''' Nothing, so callers must inspect the DataSet's contents to detect errors.
    ''' </summary>
    Public Function Autorizador_Servicio_Bitacora_List(pConexion As String, pParam As ParamFilter) As DataSet
        Dim R As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim tbl As New TAutorizadorServicioBitacora(_Transaccion.Conexion)
                If tbl.List(pParam) Then
                    R = tbl.Data
                Else
                    R = GenereDSError(tbl.MSG_Error)
                End If
            Else
                R = GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            R = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return R
    End Function

#End Region
#Region "ServicioExterno"
    ''' <summary>
    ''' Inserts an external service with the same result convention as the log insert; here the
    ''' number after "ID:" is the Servicio_Id held by tbl.Col after Insert.
    ''' </summary>
    Public Function ServicioExterno_Insert(pConexion As String, pDatos As TRegServicioExterno) As String
        Dim R As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim tbl As New TServicioExterno(_Transaccion.Conexion)
                tbl.Col = pDatos
                If Not tbl.Insert() Then
                    R = tbl.MSG_Error
                Else
                    R = "ID:" & tbl.Col.Servicio_Id
                End If
            Else
                R = "Conexion invalid!"
            End If
        Catch ex As Exception
            R = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return R
    End Function

    ''' <summary>
    ''' Empty string on success; otherwise the error text from Modify, the connection check or the
    ''' exception.
    ''' </summary>
    Public Function ServicioExterno_Update(pConexion As String, pDatos As TRegServicioExterno) As String
        Dim R As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim tbl As New TServicioExterno(_Transaccion.Conexion)
                tbl.Col = pDatos
                If Not tbl.Modify() Then
                    R = tbl.MSG_Error
                End If
            Else
                R = "Conexion invalid!"
            End If
        Catch ex As Exception
            R = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return R
    End Function

    ''' <summary>
    ''' Calls ActualizarImagen instead of Modify with the full record from pDatos, so the columns
    ''' written are those that table method chooses. An empty string means success.
    ''' </summary>
    Public Function ServicioExterno_ActualizarImagen(pConexion As String, pDatos As TRegServicioExterno) As String
        Dim R As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim tbl As New TServicioExterno(_Transaccion.Conexion)
                tbl.Col = pDatos
                If Not tbl.ActualizarImagen() Then
                    R = tbl.MSG_Error
                End If
            Else
                R = "Conexion invalid!"
            End If
        Catch ex As Exception
            R = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return R
    End Function

    ''' <summary>
    ''' Only Emp_Id, Autorizador_Id and Servicio_Id are copied from pDatos into the table's own Col,
    ''' so no other field in pDatos affects the delete.
    ''' </summary>
    Public Function ServicioExterno_Delete(pConexion As String, pDatos As TRegServicioExterno) As String
        Dim R As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim tbl As New TServicioExterno(_Transaccion.Conexion)
                tbl.Col.Emp_Id = pDatos.Emp_Id
                tbl.Col.Autorizador_Id = pDatos.Autorizador_Id
                tbl.Col.Servicio_Id = pDatos.Servicio_Id

                If Not tbl.Remove() Then
                    R = tbl.MSG_Error
                End If
            Else
                R = "Conexion invalid!"
            End If
        Catch ex As Exception
            R = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return R
    End Function

    ''' <summary>
    ''' Looks up one external service by company, authorizer and service id. It returns the filled
    ''' Col on a hit and Nothing on a miss, an invalid connection or an exception.
    ''' </summary>
    Public Function ServicioExterno_ListKey(pConexion As String, pEmp_Id As Integer, pAutorizador_Id As Integer, pServicio_Id As Integer) As TRegServicioExterno
        Dim R As TRegServicioExterno = Nothing
        Try
            If ValidarConexion(pConexion) Then
                With New TServicioExterno(_Transaccion.Conexion)
                    .Col.Emp_Id = pEmp_Id
                    .Col.Autorizador_Id = pAutorizador_Id
                    .Col.Servicio_Id = pServicio_Id
                    If .ListKey() Then
                        R = .Col
                    End If
                End With
            End If
        Catch ex As Exception
            R = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return R
    End Function
    ''' <summary>
    ''' Loads article data for company pEmp_Id and article code pArticulo_Id. Unlike the List
    ''' methods, an invalid connection or a False result from ServicioExterno_CargarArticulo returns
    ''' Nothing, and only an exception produces an error DataSet, so callers must handle both
    ''' Nothing and error content.
    ''' </summary>
    Public Function ServicioExterno_CargarArticulo(pConexion As String, pEmp_Id As Integer, pArticulo_Id As String) As DataSet
        Dim R As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim tbl As New TServicioExterno(_Transaccion.Conexion)
                If tbl.ServicioExterno_CargarArticulo(pEmp_Id, pArticulo_Id) Then
                    R = tbl.Data
                End If
            End If
        Catch ex As Exception
            R = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return R
    End Function

#Region "List"
    ''' <summary>
    ''' The listing methods in this region share one shape: each passes the same ParamFilter to a
    ''' different query method on TServicioExterno and returns its Data on success or a
    ''' GenereDSError DataSet on failure.
    ''' </summary>
    Public Function ServicioExterno_List(pConexion As String, pParam As ParamFilter) As DataSet
        Dim R As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim tbl As New TServicioExterno(_Transaccion.Conexion)
                If tbl.List(pParam) Then
                    R = tbl.Data
                Else
                    R = GenereDSError(tbl.MSG_Error)
                End If
            Else
                R = GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            R = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return R
    End Function
    ''' <summary>
    ''' Conciliation listing; the results follow the same rules as ServicioExterno_List, with
    ''' ListConciliacion doing the query.
    ''' </summary>
    Public Function ServicioExterno_ListConciliacion(pConexion As String, pParam As ParamFilter) As DataSet
        Dim R As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim tbl As New TServicioExterno(_Transaccion.Conexion)
                If tbl.ListConciliacion(pParam) Then
                    R = tbl.Data
                Else
                    R = GenereDSError(tbl.MSG_Error)
                End If
            Else
                R = GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            R = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return R
    End Function

    ''' <summary>
    ''' Lists service types through TServicioExterno rather than TTipo_Servicio_Externo. It returns
    ''' a DataSet, whereas Servicio_Externo_Tipo_Lista returns typed records.
    ''' </summary>
    Public Function ServicioExternoTipo_List(pConexion As String, pParam As ParamFilter) As DataSet
        Dim R As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim tbl As New TServicioExterno(_Transaccion.Conexion)
                If tbl.ServicioExternoTipo_List(pParam) Then
                    R = tbl.Data
                Else
                    R = GenereDSError(tbl.MSG_Error)
                End If
            Else
                R = GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            R = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return R
    End Function

    Public Function ServicioExterno_ValidaTipoDocumento(pConexion As String, pParam As ParamFilter) As DataSet
        Dim R As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim tbl As New TServicioExterno(_Transaccion.Conexion)
                If tbl.ServicioExterno_ValidaTipoDocumento(pParam) Then
                    R = tbl.Data
                Else
                    R = GenereDSError(tbl.MSG_Error)
                End If
            Else
                ' The invalid-connection text here is the accented "Conexión inválida!" rather
                ' than "Conexion invalid!", so callers that match the exact message must accept
                ' both forms.
                R = GenereDSError("Conexión inválida!")
            End If
        Catch ex As Exception
            R = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return R
    End Function
    ''' <summary>
    ''' Article listing for external services through ServicioExternoArticulo_List; failures become
    ''' an error DataSet, as in the other listings.
    ''' </summary>
    Public Function ServicioExternoArticulo_List(pConexion As String, pParam As ParamFilter) As DataSet
        Dim R As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim tbl As New TServicioExterno(_Transaccion.Conexion)
                If tbl.ServicioExternoArticulo_List(pParam) Then
                    R = tbl.Data
                Else
                    R = GenereDSError(tbl.MSG_Error)
                End If
            Else
                R = GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            R = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return R
    End Function

    ''' <summary>
    ''' Returns what ServicioExternoList_Activos selects for the filter; an invalid connection, a
    ''' False result and an exception each give an error DataSet.
    ''' </summary>
    Public Function ServicioExternoList_Activos(pConexion As String, pParam As ParamFilter) As DataSet
        Dim R As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim tbl As New TServicioExterno(_Transaccion.Conexion)
                If tbl.ServicioExternoList_Activos(pParam) Then
                    R = tbl.Data
                Else
                    R = GenereDSError(tbl.MSG_Error)
                End If
            Else
                R = GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            R = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return R
    End Function
    ''' <summary>
    ''' Like ServicioExterno_CargarArticulo, this returns Nothing rather than an error DataSet when
    ''' the connection check fails or List_Servicio_Empresa returns False; only an exception yields
    ''' an error DataSet.
    ''' </summary>
    Public Function ServicioExterno_ListServicioEmpresa(pConexion As String, pParam As ParamFilter) As DataSet
        Dim R As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim tbl As New TServicioExterno(_Transaccion.Conexion)
                If tbl.List_Servicio_Empresa(pParam) Then
                    R = tbl.Data
                End If
            End If
        Catch ex As Exception
            R = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return R


    End Function
#End Region
#Region "Modificaciones WinServices"
    ''' <summary>
    ''' Reports only True or False. An invalid connection, a False result from
    ''' Actualizacion_DatosWinServices and an exception all give False, and no error text is kept,
    ''' so the cause of a failure is not available to the caller.
    ''' </summary>
    Public Function ServicioExterno_ActualizacionWinServices(pConexion As String, pDatos As TRegServicioExterno) As Boolean
        Dim R As Boolean = False
        Try
            If ValidarConexion(pConexion) Then
                Dim tbl As New TServicioExterno(_Transaccion.Conexion)
                tbl.Col = pDatos
                If tbl.Actualizacion_DatosWinServices() Then
                    R = True
                End If
            End If
        Catch ex As Exception
            R = False
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return R
    End Function
    ''' <summary>
    ''' Returns the Long produced by Consecutivo for the given company and authorizer. Both an
    ''' invalid connection and an exception return 0, so a result of 0 cannot be told apart from a 0
    ''' computed by Consecutivo itself.
    ''' </summary>
    Public Function ServicioExterno_Consecutivo(pConexion As String, pEmp_Id As Integer, pAutorizador_Id As Integer) As Long
        Dim R As Long = 0
        Try
            If ValidarConexion(pConexion) Then
                With New TServicioExterno(_Transaccion.Conexion)
                    .Col.Emp_Id = pEmp_Id
                    .Col.Autorizador_Id = pAutorizador_Id
                    R = .Consecutivo()
                End With
            End If
        Catch ex As Exception
            R = 0
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return R
    End Function
#End Region
#End Region
#Region "Servicio_Externo_Tipo"
    ''' <summary>
    ''' Inserts a service type through TTipo_Servicio_Externo. "ID:" is followed by the Tipo_Id held
    ''' by tbl.Col after Insert, so type 3 yields "ID:3"; failures return the error text as in the
    ''' other inserts.
    ''' </summary>
    Public Function Servicio_Externo_Tipo_Insert(pConexion As String, pDatos As TRegServicio_Externo_Tipo) As String
        Dim R As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim tbl As New TTipo_Servicio_Externo(_Transaccion.Conexion)
                tbl.Col = pDatos
                If Not tbl.Insert() Then
                    R = tbl.MSG_Error
                Else
                    R = "ID:" & tbl.Col.Tipo_Id
                End If
            Else
                R = "Conexion invalid!"
            End If
        Catch ex As Exception
            R = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return R
    End Function

    ''' <summary>
    ''' Saves the whole type record through Modify; an empty string means success.
    ''' </summary>
    Public Function Servicio_Externo_Tipo_Update(pConexion As String, pDatos As TRegServicio_Externo_Tipo) As String
        Dim R As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim tbl As New TTipo_Servicio_Externo(_Transaccion.Conexion)
                tbl.Col = pDatos
                If Not tbl.Modify() Then
                    R = tbl.MSG_Error
                End If
            Else
                R = "Conexion invalid!"
            End If
        Catch ex As Exception
            R = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return R
    End Function

    ''' <summary>
    ''' Copies only Emp_Id and Tipo_Id into the table's Col. This delete key has two parts, company
    ''' and type id, while the service delete also uses the authorizer.
    ''' </summary>
    Public Function Servicio_Externo_Tipo_Delete(pConexion As String, pDatos As TRegServicio_Externo_Tipo) As String
        Dim R As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim tbl As New TTipo_Servicio_Externo(_Transaccion.Conexion)
                tbl.Col.Emp_Id = pDatos.Emp_Id
                tbl.Col.Tipo_Id = pDatos.Tipo_Id

                If Not tbl.Remove() Then
                    R = tbl.MSG_Error
                End If
            Else
                R = "Conexion invalid!"
            End If
        Catch ex As Exception
            R = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return R
    End Function

    ''' <summary>
    ''' Looks up one service type by company and type id, returning its Col record on a hit and
    ''' Nothing on a miss or any failure.
    ''' </summary>
    Public Function Servicio_Externo_Tipo_ListKey(pConexion As String, pEmp_Id As Integer, pTipo_Id As Integer) As TRegServicio_Externo_Tipo
        Dim R As TRegServicio_Externo_Tipo = Nothing
        Try
            If ValidarConexion(pConexion) Then
                With New TTipo_Servicio_Externo(_Transaccion.Conexion)
                    .Col.Emp_Id = pEmp_Id
                    .Col.Tipo_Id = pTipo_Id
                    If .ListKey() Then
                        R = .Col
                    End If
                End With
            End If
        Catch ex As Exception
            R = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return R
    End Function

    ''' <summary>
    ''' Typed-list counterpart of ServicioExternoTipo_List, built by Lista on
    ''' TTipo_Servicio_Externo. Any failure returns Nothing rather than an empty list.
    ''' </summary>
    Public Function Servicio_Externo_Tipo_Lista(pConexion As String, pParam As ParamFilter) As List(Of TRegServicio_Externo_Tipo)
        Dim R As List(Of TRegServicio_Externo_Tipo) = Nothing
        Try
            If ValidarConexion(pConexion) Then
                R = New TTipo_Servicio_Externo(_Transaccion.Conexion) _
                        .Lista(pParam)
            End If
        Catch ex As Exception
            R = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return R
    End Function
#End Region
#Region "ServicioExternoComision"
    ''' <summary>
    ''' Inserts a commission; on success the result is "ID:" followed by the Comision_Id held by
    ''' tbl.Col after Insert, and otherwise it is error text, as in the other inserts.
    ''' </summary>
    Public Function ServicioExternoComision_Insert(pConexion As String, pDatos As TRegServicioExternoComision) As String
        Dim R As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim tbl As New TServicioExternoComision(_Transaccion.Conexion)
                tbl.Col = pDatos
                If Not tbl.Insert() Then
                    R = tbl.MSG_Error
                Else
                    R = "ID:" & tbl.Col.Comision_Id
                End If
            Else
                R = "Conexion invalid!"
            End If
        Catch ex As Exception
            R = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return R
    End Function

    ''' <summary>
    ''' Saves the whole commission record through Modify; an empty string means success, and
    ''' anything else is error text.
    ''' </summary>
    Public Function ServicioExternoComision_Update(pConexion As String, pDatos As TRegServicioExternoComision) As String
        Dim R As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim tbl As New TServicioExternoComision(_Transaccion.Conexion)
                tbl.Col = pDatos
                If Not tbl.Modify() Then
                    R = tbl.MSG_Error
                End If
            Else
                R = "Conexion invalid!"
            End If
        Catch ex As Exception
            R = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return R
    End Function
    ''' <summary>
    ''' Copies the four key fields (company, authorizer, service and commission id) from pDatos into
    ''' the table's Col. No other field of pDatos reaches Remove, and an empty string means the
    ''' delete succeeded.
    ''' </summary>
    Public Function ServicioExternoComision_Delete(pConexion As String, pDatos As TRegServicioExternoComision) As String
        Dim R As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim tbl As New TServicioExternoComision(_Transaccion.Conexion)
                tbl.Col.Emp_Id = pDatos.Emp_Id
                tbl.Col.Autorizador_Id = pDatos.Autorizador_Id
                tbl.Col.Servicio_Id = pDatos.Servicio_Id
                tbl.Col.Comision_Id = pDatos.Comision_Id
                If Not tbl.Remove() Then
                    R = tbl.MSG_Error
                End If
            Else
                R = "Conexion invalid!"
            End If
        Catch ex As Exception
            R = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return R
    End Function

#End Region
#End Region

End Class

' Facade methods on the partial TCatalogo class that run insert, update, delete, key lookup and
' list operations on several catalog and security data objects. Each method first checks pConexion
' with ValidarConexion. It then builds a data object over the connection held by _Transaccion,
' loads the caller's key fields, record (Col) or DataSet (Data) into it, makes one call, and turns
' the result into a return value. Write methods mostly return an empty string on success and error
' text otherwise. Lookups return the record, the list or Nothing, and most DataSet methods return
' an error DataSet built by GenereDSError. Every method closes _Transaccion.Conexion in Finally,
' so no call leaves the connection open for the next one.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.Catalogos

Partial Public Class TCatalogo
    Inherits TControlBusiness

#Region "SucursalOffline"

    ''' <summary>
    ''' Returns Obj.Data when the filtered query succeeds. A failed query, an invalid connection or
    ''' an exception each return the DataSet from GenereDSError instead, so callers must inspect the
    ''' DataSet to tell results from an error.
    ''' </summary>
    Public Function SucursalOffline_ObtenerSucursalesFueraLinea(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        Dim Ds As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) Then
                ' The data object shares the connection that Finally closes, so it is only usable
                ' within this call.
                Dim Obj As New Seguridad.TSucursalOffLine(_Transaccion.Conexion)
                If Obj.ObtenerSucursalesFueraLinea(pParam) Then
                    Ds = Obj.Data
                Else
                    Ds = GenereDSError(Obj.MSG_Error)
                End If
            Else
                Ds = GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            Ds = GenereDSError(ex.Message)
        Finally
            ' Runs on every path, including the invalid-connection branch and after an exception,
            ' so the shared connection is closed whether or not anything was opened for this call.
            _Transaccion.Conexion.Close()
        End Try
        Return Ds
    End Function

    ''' <summary>
    ''' The caller treats an empty string as success. Any other value is the data object's
    ''' MSG_Error, the fixed invalid-connection text or an exception message.
    ''' </summary>
    Public Function Sucursales_Offline_Insertar(ByVal pConexion As String, ByVal pParam As ParamFilter) As String
        Dim MSG_Error As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New Seguridad.TSucursalOffLine(_Transaccion.Conexion)
                If Not Obj.Sucursales_Offline_Insertar(pParam) Then
                    MSG_Error = Obj.MSG_Error
                Else
                    ' Success leaves the empty string that the caller checks for.
                    MSG_Error = ""
                End If
            Else
                MSG_Error = "Conexion invalid!"
            End If
        Catch ex As Exception
            MSG_Error = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return MSG_Error
    End Function

    ''' <summary>
    ''' There is no Else branch because MSG_Error already starts empty, so success returns an empty
    ''' string.
    ''' </summary>
    Public Function Sucursales_Offline_Borrar(ByVal pConexion As String, ByVal pParam As ParamFilter) As String
        Dim MSG_Error As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New Seguridad.TSucursalOffLine(_Transaccion.Conexion)
                If Not Obj.Sucursales_Offline_Borrar(pParam) Then
                    MSG_Error = Obj.MSG_Error
                End If
            Else
                MSG_Error = "Conexion invalid!"
            End If
        Catch ex As Exception
            MSG_Error = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return MSG_Error
    End Function

#End Region

#Region "Tipo Sucursal"

    ''' <summary>
    ''' Unlike the other insert methods here, success does not return an empty string but "ID:" plus
    ''' the new TipoSucursal_Id. Callers must check for that prefix rather than for an empty result.
    ''' </summary>
    Public Function TipoSucursal_Insert(ByVal pConexion As String, ByVal pDatos As TRegTipoSucursal) As String
        Dim MSG_Error As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New Catalogos.TTipoSucursal(_Transaccion.Conexion)

                ' The whole record from the caller becomes the object's Col before Insert runs, so
                ' every field the caller filled goes into the insert.
                Obj.Col = pDatos

                If Not Obj.Insert() Then
                    MSG_Error = Obj.MSG_Error
                Else
                    ' The id is read from Obj.Col after Insert and not from pDatos. For example,
                    ' an id of 7 gives "ID:7", because the integer is converted by string
                    ' concatenation.
                    MSG_Error = "ID:" & Obj.Col.TipoSucursal_Id
                End If
            Else
                MSG_Error = "Conexion invalid!"
            End If
        Catch ex As Exception
            MSG_Error = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return MSG_Error
    End Function

    ''' <summary>
    ''' Modify works from the caller's full record, and success returns an empty string.
    ''' </summary>
    Public Function TipoSucursal_Update(ByVal pConexion As String, ByVal pDatos As TRegTipoSucursal) As String
        Dim MSG_Error As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New Catalogos.TTipoSucursal(_Transaccion.Conexion)

                Obj.Col = pDatos

                If Not Obj.Modify() Then
                    MSG_Error = Obj.MSG_Error
                End If
            Else
                MSG_Error = "Conexion invalid!"
            End If
        Catch ex As Exception
            MSG_Error = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return MSG_Error
    End Function

    ''' <summary>
    ''' Deletion is keyed by the pair Emp_Id and TipoSucursal_Id. Only these two fields are written
    ''' into the object's own Col, and every other field keeps whatever value the object starts
    ''' with.
    ''' </summary>
    Public Function TipoSucursal_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pTipoSucursal_Id As Integer) As String
        Dim MSG_Error As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New Catalogos.TTipoSucursal(_Transaccion.Conexion)

                Obj.Col.Emp_Id = pEmp_Id
                Obj.Col.TipoSucursal_Id = pTipoSucursal_Id

                If Not Obj.Remove() Then
                    MSG_Error = Obj.MSG_Error
                End If
            Else
                MSG_Error = "Conexion invalid!"
            End If
        Catch ex As Exception
            MSG_Error = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return MSG_Error
    End Function

    ''' <summary>
    ''' Returns Obj.Col only when ListKey reports a hit. A miss, an invalid connection and an
    ''' exception all return Nothing, so a Nothing result cannot tell "not found" from an error.
    ''' </summary>
    Public Function TipoSucursal_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pTipoSucursal_Id As Integer) As TRegTipoSucursal
        Dim pDatos As TRegTipoSucursal = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New Catalogos.TTipoSucursal(_Transaccion.Conexion)

                Obj.Col.Emp_Id = pEmp_Id
                Obj.Col.TipoSucursal_Id = pTipoSucursal_Id

                If Obj.ListKey() Then
                    pDatos = Obj.Col
                End If
            End If
        Catch ex As Exception
            ' The exception text is dropped here, unlike in the string-returning methods.
            pDatos = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return pDatos
    End Function

    ''' <summary>
    ''' Passes through whatever Lista returns for the filter. An invalid connection or an exception
    ''' both give Nothing, with no error text.
    ''' </summary>
    Public Function TipoSucursal_Lista(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegTipoSucursal)
        Dim pDatos As List(Of TRegTipoSucursal) = Nothing

        Try
            If ValidarConexion(pConexion) Then
                ' The data object is created and used in one expression because only the list it
                ' returns is needed.
                pDatos = New Catalogos.TTipoSucursal(_Transaccion.Conexion).Lista(pParam)
            End If
        Catch ex As Exception
            pDatos = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return pDatos
    End Function

#End Region

#Region "Vendedor por Usuario"

    ''' <summary>
    ''' Unlike TipoSucursal_Insert, success here returns an empty string and no generated id.
    ''' </summary>
    Public Function Vendedor_x_Usuario_Insert(ByVal pConexion As String, ByVal pDatos As TRegVendedorxUsuario) As String
        Dim MSG_Error As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New Catalogos.TVendedorxUsuario(_Transaccion.Conexion)

                ' The caller's record is loaded as Col, so Insert uses every field the caller
                ' supplied.
                Obj.Col = pDatos

                If Not Obj.Insert() Then
                    MSG_Error = Obj.MSG_Error
                End If
            Else
                MSG_Error = "Conexion invalid!"
            End If
        Catch ex As Exception
            MSG_Error = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return MSG_Error
    End Function

    ''' <summary>
    ''' Modify runs on the caller's full record, and success returns an empty string.
    ''' </summary>
    Public Function Vendedor_x_Usuario_Update(ByVal pConexion As String, ByVal pDatos As TRegVendedorxUsuario) As String
        Dim MSG_Error As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New Catalogos.TVendedorxUsuario(_Transaccion.Conexion)

                Obj.Col = pDatos

                If Not Obj.Modify() Then
                    MSG_Error = Obj.MSG_Error
                End If
            Else
                MSG_Error = "Conexion invalid!"
            End If
        Catch ex As Exception
            MSG_Error = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return MSG_Error
    End Function

    ''' <summary>
    ''' Deletion is keyed by Usuario_Id alone, the only field set on Col before Remove.
    ''' </summary>
    Public Function Vendedor_x_Usuario_Delete(ByVal pConexion As String, ByVal pUsuario_Id As Integer) As String
        Dim MSG_Error As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New Catalogos.TVendedorxUsuario(_Transaccion.Conexion)

                Obj.Col.Usuario_Id = pUsuario_Id

                If Not Obj.Remove() Then
                    MSG_Error = Obj.MSG_Error
                End If
            Else
                MSG_Error = "Conexion invalid!"
            End If
        Catch ex As Exception
            MSG_Error = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return MSG_Error
    End Function

    ''' <summary>
    ''' Looks up the record by Usuario_Id alone. Nothing is returned for a miss, an invalid
    ''' connection or an exception alike.
    ''' </summary>
    Public Function Vendedor_x_Usuario_ListKey(ByVal pConexion As String, ByVal pUsuario_Id As Integer) As TRegVendedorxUsuario
        Dim pDatos As TRegVendedorxUsuario = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New Catalogos.TVendedorxUsuario(_Transaccion.Conexion)

                Obj.Col.Usuario_Id = pUsuario_Id

                If Obj.ListKey() Then
                    pDatos = Obj.Col
                End If
            End If
        Catch ex As Exception
            pDatos = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return pDatos
    End Function

    ''' <summary>
    ''' Follows the same DataSet pattern as SucursalOffline_ObtenerSucursalesFueraLinea: the query
    ''' data on success, and a GenereDSError DataSet for a failed List, an invalid connection or an
    ''' exception.
    ''' </summary>
    Public Function Vendedor_x_Usuario_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        Dim Ds As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New Catalogos.TVendedorxUsuario(_Transaccion.Conexion)
                If Obj.List(pParam) Then
                    Ds = Obj.Data
                Else
                    Ds = GenereDSError(Obj.MSG_Error)
                End If
            Else
                Ds = GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            Ds = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Ds
    End Function

#End Region

#Region "AUTORIZADOR DE SERVICIOS"

    ''' <summary>
    ''' Inserts the caller's record as given. An empty string means success.
    ''' </summary>
    Public Function Autorizador_Servicio_Insert(ByVal pConexion As String, ByVal pDatos As TRegAutorizadorServicio) As String
        Dim MSG_Error As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New Catalogos.TAutorizadorServicio(_Transaccion.Conexion)

                Obj.Col = pDatos

                If Not Obj.Insert() Then
                    MSG_Error = Obj.MSG_Error
                End If
            Else
                MSG_Error = "Conexion invalid!"
            End If
        Catch ex As Exception
            MSG_Error = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return MSG_Error
    End Function

    ''' <summary>
    ''' Modify works from the full record supplied by the caller.
    ''' </summary>
    Public Function Autorizador_Servicio_Update(ByVal pConexion As String, ByVal pDatos As TRegAutorizadorServicio) As String
        Dim MSG_Error As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New Catalogos.TAutorizadorServicio(_Transaccion.Conexion)

                Obj.Col = pDatos

                If Not Obj.Modify() Then
                    MSG_Error = Obj.MSG_Error
                End If
            Else
                MSG_Error = "Conexion invalid!"
            End If
        Catch ex As Exception
            MSG_Error = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return MSG_Error
    End Function

    ''' <summary>
    ''' Deletion is keyed by the pair Emp_Id and Autorizador_Id.
    ''' </summary>
    Public Function Autorizador_Servicio_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pAutorizador_Id As Integer) As String
        Dim MSG_Error As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New Catalogos.TAutorizadorServicio(_Transaccion.Conexion)

                Obj.Col.Emp_Id = pEmp_Id
                Obj.Col.Autorizador_Id = pAutorizador_Id

                If Not Obj.Remove() Then
                    MSG_Error = Obj.MSG_Error
                End If

                ' Clearing the local reference closes nothing, because the connection is still
                ' closed by Finally.
                Obj = Nothing
            Else
                MSG_Error = "Conexion invalid!"
            End If
        Catch ex As Exception
            MSG_Error = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return MSG_Error
    End Function

    ''' <summary>
    ''' Looks up the record by Emp_Id and Autorizador_Id. Nothing is returned for a miss, an invalid
    ''' connection or an exception.
    ''' </summary>
    Public Function Autorizador_Servicio_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pAutorizador_Id As Integer) As TRegAutorizadorServicio
        Dim pDatos As TRegAutorizadorServicio = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New Catalogos.TAutorizadorServicio(_Transaccion.Conexion)

                Obj.Col.Emp_Id = pEmp_Id
                Obj.Col.Autorizador_Id = pAutorizador_Id

                If Obj.ListKey() Then
                    pDatos = Obj.Col
                End If

                Obj = Nothing
            End If
        Catch ex As Exception
            pDatos = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return pDatos
    End Function

    ''' <summary>
    ''' Returns Lista's result for the filter, or Nothing on an invalid connection or an exception.
    ''' </summary>
    Public Function Autorizador_Servicio_Lista(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegAutorizadorServicio)
        Dim pDatos As List(Of TRegAutorizadorServicio) = Nothing

        Try
            If ValidarConexion(pConexion) Then
                pDatos = New Catalogos.TAutorizadorServicio(_Transaccion.Conexion).Lista(pParam)
            End If
        Catch ex As Exception
            pDatos = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return pDatos
    End Function

    ''' <summary>
    ''' Unlike the other DataSet methods, a failed Conciliacion_List or an invalid connection
    ''' returns Nothing here. Only an exception produces a GenereDSError DataSet, so callers must
    ''' handle both Nothing and an error DataSet.
    ''' </summary>
    Public Function Autorizador_Servicio_Conciliacion_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        Dim Ds As DataSet = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New Catalogos.TAutorizadorServicio(_Transaccion.Conexion)

                If Obj.Conciliacion_List(pParam) Then
                    Ds = Obj.Data
                End If

                Obj = Nothing
            End If
        Catch ex As Exception
            Ds = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Ds
    End Function


    ''' <summary>
    ''' Takes no filter. As in the reconciliation list, a failed List_WinServices or an invalid
    ''' connection returns Nothing, and only exceptions produce an error DataSet.
    ''' </summary>
    Public Function Autorizador_Servicio_List_WinServices(ByVal pConexion As String) As DataSet
        Dim Ds As DataSet = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New Catalogos.TAutorizadorServicio(_Transaccion.Conexion)

                If Obj.List_WinServices() Then
                    Ds = Obj.Data
                End If
            End If
        Catch ex As Exception
            Ds = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Ds
    End Function

    ''' <summary>
    ''' Writes the key pair and the new Autorizador_Param_Cadena flag into Col, then asks the object
    ''' to store the flag. The result is True only when that call succeeds. An invalid connection, a
    ''' failure and an exception all return False with no message.
    ''' </summary>
    Public Function Autorizador_Servicio_Actualiza_Parametrizacion_Cadena(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pAutorizador_Id As Integer, ByVal pParamCadena As Boolean) As Boolean
        Dim pDatos As Boolean = False

        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New Catalogos.TAutorizadorServicio(_Transaccion.Conexion)

                Obj.Col.Emp_Id = pEmp_Id
                Obj.Col.Autorizador_Id = pAutorizador_Id
                Obj.Col.Autorizador_Param_Cadena = pParamCadena

                ' Called without parentheses, which Visual Basic accepts for a member that takes
                ' no arguments. Its Boolean result decides the return value.
                If Obj.Actualiza_Parametrizacion_Cadena Then
                    pDatos = True
                End If
            End If
        Catch ex As Exception
            pDatos = False
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return pDatos
    End Function

    ''' <summary>
    ''' Assigning Nothing to a Long gives 0. For an invalid connection or an exception the method
    ''' therefore returns 0, which a caller cannot tell apart from a real value of 0.
    ''' </summary>
    Public Function Autorizador_Servicio_Consecutivo(ByVal pConexion As String, ByVal pEmp_Id As Integer) As Long
        Dim Indice As Long = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New Catalogos.TAutorizadorServicio(_Transaccion.Conexion)

                Obj.Col.Emp_Id = pEmp_Id

                ' Consecutivo is read after Emp_Id is set, so its value depends on that company
                ' key. Any exception it raises falls through to the catch and returns 0.
                Indice = Obj.Consecutivo
            End If
        Catch ex As Exception
            Indice = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return Indice
    End Function

#End Region

#Region "AUTORIZADOR DE SERVICIOS X SUCURSAL"

    ''' <summary>
    ''' Inserts the caller's record as given. An empty string means success, and otherwise the data
    ''' object's MSG_Error is returned.
    ''' </summary>
    Public Function Autorizador_Servicio_x_Sucursal_Insert(ByVal pConexion As String, ByVal pDatos As TRegAutorizadorServicioXSucursal) As String
        Dim MSG_Error As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New Catalogos.TAutorizadorServicioXSucursal(_Transaccion.Conexion)

                Obj.Col = pDatos

                If Not Obj.Insert() Then
                    MSG_Error = Obj.MSG_Error
                End If
            Else
                MSG_Error = "Conexion invalid!"
            End If
        Catch ex As Exception
            MSG_Error = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return MSG_Error
    End Function

    ''' <summary>
    ''' Modify runs on the caller's single record. Compare
    ''' Autorizador_Servicio_x_Sucursal_ModifyList, which passes a whole DataSet to the same kind of
    ''' object.
    ''' </summary>
    Public Function Autorizador_Servicio_x_Sucursal_Update(ByVal pConexion As String, ByVal pDatos As TRegAutorizadorServicioXSucursal) As String
        Dim MSG_Error As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New Catalogos.TAutorizadorServicioXSucursal(_Transaccion.Conexion)

                Obj.Col = pDatos

                If Not Obj.Modify() Then
                    MSG_Error = Obj.MSG_Error
                End If
            Else
                MSG_Error = "Conexion invalid!"
            End If
        Catch ex As Exception
            MSG_Error = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return MSG_Error
    End Function

    ''' <summary>
    ''' Deletion is keyed by the three fields Emp_Id, Autorizador_Id and Suc_Id.
    ''' </summary>
    Public Function Autorizador_Servicio_x_Sucursal_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pAutorizador_Id As Integer, ByVal pSuc_Id As Integer) As String
        Dim MSG_Error As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New Catalogos.TAutorizadorServicioXSucursal(_Transaccion.Conexion)

                Obj.Col.Emp_Id = pEmp_Id
                Obj.Col.Autorizador_Id = pAutorizador_Id
                Obj.Col.Suc_Id = pSuc_Id

                If Not Obj.Remove() Then
                    MSG_Error = Obj.MSG_Error
                End If
            Else
                MSG_Error = "Conexion invalid!"
            End If
        Catch ex As Exception
            MSG_Error = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return MSG_Error
    End Function

    ''' <summary>
    ''' Looks up the record by the same three-part key used for deletion. Nothing is returned for a
    ''' miss, an invalid connection or an exception.
    ''' </summary>
    Public Function Autorizador_Servicio_x_Sucursal_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pAutorizador_Id As Integer, ByVal pSuc_Id As Integer) As TRegAutorizadorServicioXSucursal
        Dim pDatos As TRegAutorizadorServicioXSucursal = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New Catalogos.TAutorizadorServicioXSucursal(_Transaccion.Conexion)

                Obj.Col.Emp_Id = pEmp_Id
                Obj.Col.Autorizador_Id = pAutorizador_Id
                Obj.Col.Suc_Id = pSuc_Id

                If Obj.ListKey() Then
                    pDatos = Obj.Col
                End If
            End If
        Catch ex As Exception
            pDatos = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return pDatos
    End Function

    ''' <summary>
    ''' Returns Lista's result for the filter, or Nothing on an invalid connection or an exception.
    ''' </summary>
    Public Function Autorizador_Servicio_x_Sucursal_Lista(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegAutorizadorServicioXSucursal)
        Dim pDatos As List(Of TRegAutorizadorServicioXSucursal) = Nothing

        Try
            If ValidarConexion(pConexion) Then
                pDatos = New Catalogos.TAutorizadorServicioXSucursal(_Transaccion.Conexion).Lista(pParam)
            End If
        Catch ex As Exception
            pDatos = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return pDatos
    End Function

    ''' <summary>
    ''' Returns the ListAutorizador data on success. A failed query, an invalid connection or an
    ''' exception each return a GenereDSError DataSet.
    ''' </summary>
    Public Function Autorizador_Servicio_x_Sucursal_ListAutorizador(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        Dim Ds As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New Catalogos.TAutorizadorServicioXSucursal(_Transaccion.Conexion)
                If Obj.ListAutorizador(pParam) Then
                    Ds = Obj.Data
                Else
                    Ds = GenereDSError(Obj.MSG_Error)
                End If
            Else
                Ds = GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            Ds = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Ds
    End Function

    ''' <summary>
    ''' Hands the caller's whole DataSet to the object as Data and calls the same Modify that the
    ''' single-record update uses. Col is never set here, so how Modify treats Data is decided
    ''' inside the data object.
    ''' </summary>
    Public Function Autorizador_Servicio_x_Sucursal_ModifyList(ByVal pConexion As String, ByVal pDatos As DataSet) As String
        Dim MSG_Error As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New Catalogos.TAutorizadorServicioXSucursal(_Transaccion.Conexion)

                Obj.Data = pDatos

                If Not Obj.Modify() Then
                    MSG_Error = Obj.MSG_Error
                End If
            Else
                MSG_Error = "Conexion invalid!"
            End If
        Catch ex As Exception
            MSG_Error = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return MSG_Error
    End Function

#End Region

#Region "AUTORIZADOR DE SERVICIOS X CADENA"

    ''' <summary>
    ''' Inserts the caller's record, keyed by company, authorizer and Cadena_Id. An empty string
    ''' means success.
    ''' </summary>
    Public Function Autorizador_Servicio_x_Cadena_Insert(ByVal pConexion As String, ByVal pDatos As TRegAutorizadorServicioXCadena) As String
        Dim MSG_Error As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New Catalogos.TAutorizadorServicioXCadena(_Transaccion.Conexion)

                Obj.Col = pDatos

                If Not Obj.Insert() Then
                    MSG_Error = Obj.MSG_Error
                End If

                ' Dropping the reference has no effect on the connection, which Finally still
                ' closes.
                Obj = Nothing
            Else
                MSG_Error = "Conexion invalid!"
            End If
        Catch ex As Exception
            MSG_Error = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return MSG_Error
    End Function

    ''' <summary>
    ''' Modify works from the caller's full record, and success returns an empty string.
    ''' </summary>
    Public Function Autorizador_Servicio_x_Cadena_Update(ByVal pConexion As String, ByVal pDatos As TRegAutorizadorServicioXCadena) As String
        Dim MSG_Error As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New Catalogos.TAutorizadorServicioXCadena(_Transaccion.Conexion)

                Obj.Col = pDatos

                If Not Obj.Modify() Then
                    MSG_Error = Obj.MSG_Error
                End If

                Obj = Nothing
            Else
                MSG_Error = "Conexion invalid!"
            End If
        Catch ex As Exception
            MSG_Error = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return MSG_Error
    End Function

    ''' <summary>
    ''' Deletion is keyed by the three fields Emp_Id, Autorizador_Id and Cadena_Id.
    ''' </summary>
    Public Function Autorizador_Servicio_x_Cadena_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pAutorizador_Id As Integer, ByVal pCadena_Id As Integer) As String
        Dim MSG_Error As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New Catalogos.TAutorizadorServicioXCadena(_Transaccion.Conexion)

                Obj.Col.Emp_Id = pEmp_Id
                Obj.Col.Autorizador_Id = pAutorizador_Id
                Obj.Col.Cadena_Id = pCadena_Id

                If Not Obj.Remove() Then
                    MSG_Error = Obj.MSG_Error
                End If

                Obj = Nothing
            Else
                MSG_Error = "Conexion invalid!"
            End If
        Catch ex As Exception
            MSG_Error = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return MSG_Error
    End Function

#End Region

End Class

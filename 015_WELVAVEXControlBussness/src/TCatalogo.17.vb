' Exposes catalog operations for video programs, program-by-branch assignments, file-system
' images, customer types and customers as thin wrappers. Each method checks the connection string
' with ValidarConexion, builds the matching table object on the inherited _Transaccion.Conexion,
' fills the key fields or the whole record in its Col, and calls one table operation. The result
' is folded into one of four return shapes. Write calls return a string that is empty on success,
' or "ID:" plus the new key after most inserts. Single-record reads return the record or Nothing,
' DataSet reads return the table's Data or a DataSet from GenereDSError, and list reads return the
' table's list or Nothing. The connection is shared through _Transaccion, and each method closes
' it in its Finally block whether the operation succeeded, failed or threw.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Catalogos

Partial Public Class TCatalogo
    Inherits TControlBusiness
    ''' <summary>
    ''' Deletes one video program identified by company and program id. Returns an empty string on
    ''' success. Otherwise it returns the table's MSG_Error, the fixed "Conexion invalid!" text or
    ''' the exception message, so callers test for an empty string rather than a Boolean.
    ''' </summary>
    Public Function Video_Programa_Delete(pConexion As String, pEmp_Id As Int32, pPrograma As Integer) As String
        Dim MSG_Error As String = ""
        Try
            ' ValidarConexion gates every operation. When it returns False no table object is
            ' built, yet the Finally block still calls Close on _Transaccion.Conexion.
            If ValidarConexion(pConexion) Then
                ' The table object is bound to the shared connection, so it is created only after
                ' ValidarConexion has passed and is used before the Finally block closes that
                ' connection.
                Dim _Table As New WELVAVEX.Catalogos.TVideoPrograma(_Transaccion.Conexion)
                ' Only the key fields are filled in Col; Remove is called with just these two
                ' values set.
                _Table.Col.Emp_Id = pEmp_Id
                _Table.Col.Programa_Id = pPrograma

                ' A False from Remove leaves the reason in the table's MSG_Error, which is passed
                ' back unchanged.
                If Not _Table.Remove() Then
                    MSG_Error = _Table.MSG_Error
                End If
            Else
                MSG_Error = "Conexion invalid!"
            End If
        Catch ex As Exception
            MSG_Error = ex.Message
        Finally
            ' Runs on every path, including the rejected-connection and exception paths, so each
            ' call ends with Close called on the shared connection.
            _Transaccion.Conexion.Close()
        End Try
        Return MSG_Error
    End Function

    ''' <summary>
    ''' Reads one video program by company and program id. Returns the filled Col record when
    ''' ListKey finds it. It returns Nothing when the row is not found, when the connection is
    ''' rejected or when an exception occurs, and the caller cannot tell these three cases apart.
    ''' </summary>
    Public Function Video_Programa_ListKey(pConexion As String, pEmp_Id As Int32, pPrograma As Integer) As TRegVideoPrograma
        Dim _Tabla As TRegVideoPrograma = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim _Table As New WELVAVEX.Catalogos.TVideoPrograma(_Transaccion.Conexion)
                _Table.Col.Emp_Id = pEmp_Id
                _Table.Col.Programa_Id = pPrograma

                ' ListKey works on the same Col whose key fields were just set, and that Col
                ' object is what gets returned.
                If _Table.ListKey Then
                    _Tabla = _Table.Col
                End If
            End If
        Catch ex As Exception
            ' The exception message is dropped here, unlike the string and DataSet methods, which
            ' return it to the caller.
            _Tabla = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return _Tabla
    End Function

    ''' <summary>
    ''' Returns the filtered program rows as a DataSet. A failed List, a rejected connection or an
    ''' exception each become the result of GenereDSError with the message, so callers inspect the
    ''' returned DataSet for that error form rather than checking for Nothing.
    ''' </summary>
    Public Function Video_Programa_List(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As DataSet
        Dim _Data As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim _Table As New WELVAVEX.Catalogos.TVideoPrograma(_Transaccion.Conexion)

                If _Table.List(pParam) Then
                    _Data = _Table.Data
                Else
                    ' GenereDSError wraps the table's message so the return type stays a DataSet
                    ' on failure.
                    _Data = GenereDSError(_Table.MSG_Error)
                End If
            Else
                _Data = GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            _Data = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return _Data
    End Function

    ''' <summary>
    ''' Returns the program list produced by TVideoPrograma.Lista for the filter. Nothing comes back
    ''' on a rejected connection or an exception; otherwise the value is whatever Lista returns,
    ''' with no further check here.
    ''' </summary>
    Public Function Video_Programa_Lista(pConexion As String, pParam As ParamFilter) As List(Of TRegVideoPrograma)
        Dim _Data As List(Of TRegVideoPrograma) = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim _Table As New TVideoPrograma(_Transaccion.Conexion)
                _Data = _Table.Lista(pParam)
            End If
        Catch ex As Exception
            _Data = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return _Data
    End Function

    ''' <summary>
    ''' Inserts a program-by-branch record taken from pDatos. On success the result is "ID:"
    ''' followed by Col.Programa_Id, for example "ID:15" when the program id is 15. An error message
    ''' comes back in the same string, so callers separate success from failure by that prefix.
    ''' </summary>
    Public Function Video_ProgramaXSucursal_Insert(pConexion As String, pDatos As TRegVideoProgramaXSucursal) As String
        Dim MSG_Error As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim _Table As New WELVAVEX.Catalogos.TVideoProgramaXSucursal(_Transaccion.Conexion)
                _Table.Col = pDatos
                If Not _Table.Insert() Then
                    MSG_Error = _Table.MSG_Error
                Else
                    ' The id is read from Col after Insert runs, so the caller receives whatever
                    ' value Col holds once Insert returns.
                    MSG_Error = "ID:" & _Table.Col.Programa_Id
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
    ''' Updates a program-by-branch record through Modify. Success is an empty string, unlike the
    ''' insert, which reports the id.
    ''' </summary>
    Public Function Video_ProgramaXSucursal_Update(pConexion As String, pDatos As TRegVideoProgramaXSucursal) As String
        Dim MSG_Error As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim _Table As New WELVAVEX.Catalogos.TVideoProgramaXSucursal(_Transaccion.Conexion)
                _Table.Col = pDatos
                If Not _Table.Modify() Then
                    MSG_Error = _Table.MSG_Error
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
    ''' Deletes program-by-branch data given the company and program id.
    ''' </summary>
    Public Function Video_ProgramaXSucursal_Delete(pConexion As String, pEmp_Id As Int32, pPrograma As Integer) As String
        Dim MSG_Error As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim _Table As New WELVAVEX.Catalogos.TVideoProgramaXSucursal(_Transaccion.Conexion)
                ' Only Emp_Id and Programa_Id are filled before Remove. Suc_Id keeps whatever
                ' value a new record starts with, whereas the matching ListKey below also sets it.
                _Table.Col.Emp_Id = pEmp_Id
                _Table.Col.Programa_Id = pPrograma

                If Not _Table.Remove() Then
                    MSG_Error = _Table.MSG_Error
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
    ''' Reads one program-by-branch record from three key parts: company, program and branch.
    ''' Returns Nothing when the record is not found, on a rejected connection or on an exception.
    ''' </summary>
    Public Function Video_ProgramaXSucursal_ListKey(pConexion As String, pEmp_Id As Int32, pPrograma As Integer, pSuc_Id As Integer) As TRegVideoProgramaXSucursal
        Dim _Tabla As TRegVideoProgramaXSucursal = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim _Table As New WELVAVEX.Catalogos.TVideoProgramaXSucursal(_Transaccion.Conexion)
                _Table.Col.Emp_Id = pEmp_Id
                _Table.Col.Programa_Id = pPrograma
                _Table.Col.Suc_Id = pSuc_Id

                If _Table.ListKey Then
                    _Tabla = _Table.Col
                End If
            End If
        Catch ex As Exception
            _Tabla = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return _Tabla
    End Function

    ''' <summary>
    ''' DataSet form of the program-by-branch listing, with the same GenereDSError handling for
    ''' failure, rejected connection and exception as Video_Programa_List.
    ''' </summary>
    Public Function Video_ProgramaXSucursal_List(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As DataSet
        Dim _Data As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim _Table As New WELVAVEX.Catalogos.TVideoProgramaXSucursal(_Transaccion.Conexion)

                If _Table.List(pParam) Then
                    _Data = _Table.Data
                Else
                    _Data = GenereDSError(_Table.MSG_Error)
                End If
            Else
                _Data = GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            _Data = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return _Data
    End Function

    ''' <summary>
    ''' Returns the list built by ObtenerLocalizacionVideoProgramaAsociado for the filter, or
    ''' Nothing on a rejected connection or an exception.
    ''' </summary>
    Public Function Video_Programa_x_Sucursal_ObtenerLocVideoAsoc(pConexion As String, pParam As ParamFilter) As List(Of TRegVideoProgramaXSucursal)
        Dim _Data As List(Of TRegVideoProgramaXSucursal) = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim _Table As New TVideoProgramaXSucursal(_Transaccion.Conexion)
                _Data = _Table.ObtenerLocalizacionVideoProgramaAsociado(pParam)
            End If
        Catch ex As Exception
            _Data = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return _Data
    End Function

    ''' <summary>
    ''' Saves a whole DataSet of program-by-branch rows with one Save call. The rows come from pData
    ''' while the company and program ids go into Col, and all three are assigned before Save runs.
    ''' </summary>
    Public Function Video_Programa_x_Sucursal_Save(pConexion As String, pData As DataSet, pEmp_Id As Int32, pPrograma_Id As Integer) As String
        Dim MSG_Error As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim _Table As New WELVAVEX.Catalogos.TVideoProgramaXSucursal(_Transaccion.Conexion)
                _Table.Data = pData
                _Table.Col.Emp_Id = pEmp_Id
                _Table.Col.Programa_Id = pPrograma_Id
                If Not _Table.Save() Then
                    MSG_Error = _Table.MSG_Error
                End If
            Else
                ' This branch returns "Conexión inválida" rather than the "Conexion invalid!" text
                ' used by the other methods, so a caller that matches on the message text has to
                ' accept both forms.
                MSG_Error = "Conexión inválida"
            End If
        Catch ex As Exception
            MSG_Error = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return MSG_Error
    End Function

    ''' <summary>
    ''' Inserts an image record. On success it returns "ID:" plus Col.Consecutivo, for example
    ''' "ID:8", so the reported id is the consecutive number rather than a company or user id.
    ''' </summary>
    Public Function ImagenFS_Insert(pConexion As String, pDatos As TRegImagenFS) As String
        Dim MSG_Error As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim _Table As New TImagenFS(_Transaccion.Conexion)
                _Table.Col = pDatos
                If Not _Table.Insert() Then
                    MSG_Error = _Table.MSG_Error
                Else
                    MSG_Error = "ID:" & _Table.Col.Consecutivo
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
    ''' Deletes image data keyed by company and user id; neither the consecutive number nor the name
    ''' is set on Col before Remove.
    ''' </summary>
    Public Function ImagenFS_Delete(pConexion As String, pEmp_Id As Int32, pUsuario_Id As Int32) As String
        Dim MSG_Error As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim _Table As New WELVAVEX.Catalogos.TImagenFS(_Transaccion.Conexion)
                _Table.Col.Emp_Id = pEmp_Id
                _Table.Col.Usuario_Id = pUsuario_Id

                If Not _Table.Remove() Then
                    MSG_Error = _Table.MSG_Error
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
    ''' Looks up an image by company and name: the pUsuario_Nombre argument is stored in Col.Nombre,
    ''' not in a user id field. Returns Nothing when the image is not found, on a rejected
    ''' connection or on an exception.
    ''' </summary>
    Public Function ImagenFS_ListKey(pConexion As String, pEmp_Id As Int32, pUsuario_Nombre As String) As TRegImagenFS
        Dim _Tabla As TRegImagenFS = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim _Table As New TImagenFS(_Transaccion.Conexion)
                _Table.Col.Emp_Id = pEmp_Id
                _Table.Col.Nombre = pUsuario_Nombre

                If _Table.ListKey Then
                    _Tabla = _Table.Col
                End If
            End If
        Catch ex As Exception
            _Tabla = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return _Tabla
    End Function
    ''' <summary>
    ''' Returns TImagenFS.Lista for the filter, or Nothing on a rejected connection or an exception.
    ''' </summary>
    Public Function ImagenFS_Lista(pConexion As String, pParam As ParamFilter) As List(Of TRegImagenFS)
        Dim _Data As List(Of TRegImagenFS) = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim _Table As New WELVAVEX.Catalogos.TImagenFS(_Transaccion.Conexion)
                _Data = _Table.Lista(pParam)
            End If
        Catch ex As Exception
            _Data = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return _Data
    End Function
    ''' <summary>
    ''' Inserts a customer type. Success returns "ID:" plus Col.Tipo_Id, for example "ID:3" when the
    ''' type id is 3.
    ''' </summary>
    Public Function TipoCliente_Insert(pConexion As String, pDatos As TRegTipoCliente) As String
        Dim MSG_Error As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim _Table As New WELVAVEX.Catalogos.TTipoCliente(_Transaccion.Conexion)
                _Table.Col = pDatos
                If Not _Table.Insert() Then
                    MSG_Error = _Table.MSG_Error
                Else
                    MSG_Error = "ID:" & _Table.Col.Tipo_Id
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
    ''' Updates a customer type through Modify, returning an empty string on success and the error
    ''' text otherwise.
    ''' </summary>
    Public Function TipoCliente_Update(pConexion As String, pDatos As TRegTipoCliente) As String
        Dim MSG_Error As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim _Table As New WELVAVEX.Catalogos.TTipoCliente(_Transaccion.Conexion)
                _Table.Col = pDatos
                If Not _Table.Modify() Then
                    MSG_Error = _Table.MSG_Error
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
    ''' Deletes a customer type by company and type id, returning an empty string on success.
    ''' </summary>
    Public Function TipoCliente_Delete(pConexion As String, pEmp_Id As Int32, pTipo_Id As Integer) As String
        Dim MSG_Error As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim _Table As New WELVAVEX.Catalogos.TTipoCliente(_Transaccion.Conexion)
                _Table.Col.Emp_Id = pEmp_Id
                _Table.Col.Tipo_Id = pTipo_Id

                If Not _Table.Remove() Then
                    MSG_Error = _Table.MSG_Error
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
    ''' Reads one customer type by company and type id. Nothing covers not found, rejected
    ''' connection and exception alike.
    ''' </summary>
    Public Function TipoCliente_ListKey(pConexion As String, pEmp_Id As Int32, pTipo_Id As Integer) As TRegTipoCliente
        Dim _Tabla As TRegTipoCliente = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim _Table As New WELVAVEX.Catalogos.TTipoCliente(_Transaccion.Conexion)
                _Table.Col.Emp_Id = pEmp_Id
                _Table.Col.Tipo_Id = pTipo_Id

                If _Table.ListKey Then
                    _Tabla = _Table.Col
                End If
            End If
        Catch ex As Exception
            _Tabla = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return _Tabla
    End Function

    ''' <summary>
    ''' Customer type list from TTipoCliente.Lista, or Nothing on a rejected connection or an
    ''' exception.
    ''' </summary>
    Public Function TipoCliente_Lista(pConexion As String, pParam As ParamFilter) As List(Of TRegTipoCliente)
        Dim _Data As List(Of TRegTipoCliente) = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim _Table As New TTipoCliente(_Transaccion.Conexion)
                _Data = _Table.Lista(pParam)
            End If
        Catch ex As Exception
            _Data = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return _Data
    End Function

    ''' <summary>
    ''' Inserts a customer and returns "ID:" plus Col.Cliente_Id on success. Cliente_Insert_ID at
    ''' the end runs the same insert but returns the id as an Integer.
    ''' </summary>
    Public Function Cliente_Insert(pConexion As String, pDatos As TRegCliente) As String
        Dim MSG_Error As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim _Table As New WELVAVEX.Catalogos.TCliente(_Transaccion.Conexion)
                _Table.Col = pDatos
                If Not _Table.Insert() Then
                    MSG_Error = _Table.MSG_Error
                Else
                    MSG_Error = "ID:" & _Table.Col.Cliente_Id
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
    ''' Updates a customer through Modify, returning an empty string on success.
    ''' </summary>
    Public Function Cliente_Update(pConexion As String, pDatos As TRegCliente) As String
        Dim MSG_Error As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim _Table As New WELVAVEX.Catalogos.TCliente(_Transaccion.Conexion)
                _Table.Col = pDatos
                If Not _Table.Modify() Then
                    MSG_Error = _Table.MSG_Error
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
    ''' Deletes a customer by company and customer id. Cadena_Id is not set here, although both key
    ''' lookups below set it.
    ''' </summary>
    Public Function Cliente_Delete(pConexion As String, pEmp_Id As Int32, pCliente_Id As Integer) As String
        Dim MSG_Error As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim _Table As New WELVAVEX.Catalogos.TCliente(_Transaccion.Conexion)
                _Table.Col.Emp_Id = pEmp_Id
                _Table.Col.Cliente_Id = pCliente_Id

                If Not _Table.Remove() Then
                    MSG_Error = _Table.MSG_Error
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
    ''' Reads one customer from company, chain and customer id. In the signature pCadena_Id comes
    ''' before pCliente_Id, so positional callers must keep that order. The order of the assignments
    ''' into Col does not matter, only that all three are set before ListKey.
    ''' </summary>
    Public Function Cliente_ListKey(pConexion As String, pEmp_Id As Int32, pCadena_Id As Int32, pCliente_Id As Integer) As TRegCliente
        Dim _Tabla As TRegCliente = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim _Table As New WELVAVEX.Catalogos.TCliente(_Transaccion.Conexion)
                _Table.Col.Emp_Id = pEmp_Id
                _Table.Col.Cliente_Id = pCliente_Id
                _Table.Col.Cadena_Id = pCadena_Id

                If _Table.ListKey Then
                    _Tabla = _Table.Col
                End If
            End If
        Catch ex As Exception
            _Tabla = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return _Tabla
    End Function

    ''' <summary>
    ''' Looks a customer up by identification instead of by id. pIdentificacion_Id goes into
    ''' Col.Cedula and ListKey_Identificacion is called, with company and chain as the other key
    ''' parts. Returns Nothing when not found, on a rejected connection or on an exception.
    ''' </summary>
    Public Function Cliente_ListKey_Identificacion(pConexion As String, pEmp_Id As Int32, pCadena_Id As Int32, pIdentificacion_Id As String) As TRegCliente
        Dim _Tabla As TRegCliente = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim _Table As New WELVAVEX.Catalogos.TCliente(_Transaccion.Conexion)
                _Table.Col.Emp_Id = pEmp_Id
                _Table.Col.Cedula = pIdentificacion_Id
                _Table.Col.Cadena_Id = pCadena_Id

                If _Table.ListKey_Identificacion Then
                    _Tabla = _Table.Col
                End If
            End If
        Catch ex As Exception
            _Tabla = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return _Tabla
    End Function

    ''' <summary>
    ''' Finds a single customer from a ParamFilter rather than from key fields. ListKeyMayoreo
    ''' receives the filter directly, and Col is returned when it succeeds; Nothing is returned
    ''' otherwise.
    ''' </summary>
    Public Function Cliente_ListKeyMayoreo(pConexion As String, pParam As ParamFilter) As TRegCliente
        Dim _Tabla As TRegCliente = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim _Table As New WELVAVEX.Catalogos.TCliente(_Transaccion.Conexion)

                If _Table.ListKeyMayoreo(pParam) Then
                    _Tabla = _Table.Col
                End If
            End If
        Catch ex As Exception
            _Tabla = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return _Tabla
    End Function

    ''' <summary>
    ''' Customer rows as a DataSet. List failures, a rejected connection and exceptions all come
    ''' back as a GenereDSError DataSet carrying the message.
    ''' </summary>
    Public Function Cliente_List(pConexion As String, pParam As WELVAVEX.AccesoTablas.ParamFilter) As DataSet
        Dim _Data As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim _Table As New WELVAVEX.Catalogos.TCliente(_Transaccion.Conexion)

                If _Table.List(pParam) Then
                    _Data = _Table.Data
                Else
                    _Data = GenereDSError(_Table.MSG_Error)
                End If
            Else
                _Data = GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            _Data = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return _Data
    End Function

    ''' <summary>
    ''' Customer list from TCliente.Lista, or Nothing on a rejected connection or an exception.
    ''' </summary>
    Public Function Cliente_Lista(pConexion As String, pParam As ParamFilter) As List(Of TRegCliente)
        Dim _Data As List(Of TRegCliente) = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim _Table As New TCliente(_Transaccion.Conexion)
                _Data = _Table.Lista(pParam)
            End If
        Catch ex As Exception
            _Data = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return _Data
    End Function

    ''' <summary>
    ''' Same shape as Cliente_Lista but calls ListaPorFiltro, so the filter is handled by that
    ''' method instead of Lista.
    ''' </summary>
    Public Function Cliente_Lista_Por_Filtro(pConexion As String, pParam As ParamFilter) As List(Of TRegCliente)
        Dim _Data As List(Of TRegCliente) = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim _Table As New TCliente(_Transaccion.Conexion)
                _Data = _Table.ListaPorFiltro(pParam)
            End If
        Catch ex As Exception
            _Data = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return _Data
    End Function

    ''' <summary>
    ''' Returns the DataSet that TCliente.Consulta leaves in Data for one company and customer id,
    ''' or a GenereDSError DataSet on failure or exception.
    ''' </summary>
    Public Function Cliente_Consulta(pConexion As String, _EmpId As Integer, _ClienteId As Integer) As DataSet
        Dim _Data As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim _Table As New WELVAVEX.Catalogos.TCliente(_Transaccion.Conexion)
                If _Table.Consulta(_EmpId, _ClienteId) Then
                    _Data = _Table.Data

                Else
                    _Data = GenereDSError(_Table.MSG_Error)
                End If
            Else
                _Data = GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            _Data = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return _Data
    End Function

    ''' <summary>
    ''' Passes twelve filter values straight through to TCliente.ConsultaEnvioCorreos and returns
    ''' its Data on success. The values are positional, so the order here must match that method's
    ''' parameter list. Civil status, sex, customer type, profession and month arrive as strings,
    ''' and the amount range travels alongside the pFiltroMonto flag.
    ''' </summary>
    Public Function ConsultaEnvioCorreos(pConexion As String, pEmp_Id As Int32, pEstado_Civil As String, pSexo As String, pTipoCliente As String, pProfesion As String, pMes As String, pFiltroMonto As Boolean, pFechaDesde As Date, pFechaHasta As Date, pMontoDesde As Double, pMontoHasta As Double, pRecibeCorreos As Boolean) As DataSet
        Dim _Data As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim _Table As New WELVAVEX.Catalogos.TCliente(_Transaccion.Conexion)

                If _Table.ConsultaEnvioCorreos(pEmp_Id, pEstado_Civil, pSexo, pTipoCliente, pProfesion, pMes, pFiltroMonto, pFechaDesde, pFechaHasta, pMontoDesde, pMontoHasta, pRecibeCorreos) Then
                    _Data = _Table.Data
                Else
                    _Data = GenereDSError(_Table.MSG_Error)
                End If
            Else
                _Data = GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            _Data = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return _Data
    End Function

    ''' <summary>
    ''' Inserts a customer and returns its id as an Integer instead of a message. Zero is returned
    ''' for a rejected connection and for any error, so the error text is lost and zero is the only
    ''' failure signal.
    ''' </summary>
    Public Function Cliente_Insert_ID(pConexion As String, pDatos As TRegCliente) As Integer
        ' Holds the id to return; it stays 0 unless one of the branches below assigns the customer
        ' id.
        Dim MSG_Error As Integer = 0
        Try
            If ValidarConexion(pConexion) Then
                Dim _Table As New WELVAVEX.Catalogos.TCliente(_Transaccion.Conexion)
                _Table.Col = pDatos
                If Not _Table.Insert() Then
                    ' A False from Insert with an empty MSG_Error is still treated as success. For
                    ' example, if Insert returns False, MSG_Error is "" and Col.Cliente_Id is 57,
                    ' the method returns 57. A non-empty message is thrown instead and caught
                    ' below, which turns the result into 0.
                    If _Table.MSG_Error = "" Then
                        MSG_Error = _Table.Col.Cliente_Id
                    Else
                        Throw New Exception(_Table.MSG_Error)
                    End If
                Else
                    MSG_Error = _Table.Col.Cliente_Id
                End If
            End If
        Catch ex As Exception
            ' Both the thrown MSG_Error and any other exception end up here, and only 0 reaches
            ' the caller.
            MSG_Error = 0
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return MSG_Error
    End Function

End Class

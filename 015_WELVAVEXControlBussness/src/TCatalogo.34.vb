' Wraps catalog operations for task definitions, questions, news and subdocuments as methods of
' TCatalogo. Each method builds one data-access object (TTareaDefinicion, TPreguntas, TNoticias or
' TSubDocumento) on _Transaccion.Conexion, runs one operation, and closes that connection in a
' Finally block. Every method except Noticias_Listado first checks pConexion with ValidarConexion.
' The return type sets how failures appear: String methods return an error text, record and
' List(Of) methods return Nothing, and most DataSet methods return a set built by GenereDSError.
' Every method catches exceptions, so failures reach callers only through these return values.
Imports System
Imports System.Data
Imports System.Data.SqlClient

Imports WELVAVEX.Catalogos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.Comunicacion
Imports WELVAVEX.Inventario

Partial Public Class TCatalogo
    Inherits TControlBusiness

    ''' <summary>
    ''' Looks up one task definition by the composite key of company, branch and task. It returns
    ''' Obj.Col when ListKey returns True. It returns Nothing when the connection is rejected, when
    ''' ListKey returns False, or when an exception occurs, so callers cannot tell these cases
    ''' apart.
    ''' </summary>
    Public Function TareaDefinicion_ListKey(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pSuc_id As Integer, ByVal pTarea_id As Integer) As TRegTareaDefinicion
        Dim bus As TRegTareaDefinicion = Nothing
        Try
            ' Validation runs before the data object is built, and the object is given
            ' _Transaccion.Conexion rather than pConexion, so it works on whatever connection the
            ' transaction holds after this check.
            If ValidarConexion(pConexion) Then
                Dim Obj As New TTareaDefinicion(Me._Transaccion.Conexion)
                Obj.Col.Emp_id = pEmp_id
                Obj.Col.Suc_id = pSuc_id
                Obj.Col.Tarea_id = pTarea_id
                ' The record is read from Obj.Col only after ListKey returns True; the three key
                ' fields set above are the lookup input.
                If Obj.ListKey() Then
                    bus = Obj.Col
                End If
            End If
        Catch ex As Exception
            ' The exception is discarded, so only the Nothing result reaches the caller.
            bus = Nothing
        Finally
            ' Runs on every path, including a rejected connection or an exception, so each call
            ' ends by closing the shared connection.
            _Transaccion.Conexion.Close()
        End Try
        Return bus
    End Function
    ''' <summary>
    ''' Returns the filtered rows as a DataSet. On failure it still returns a DataSet, built by
    ''' GenereDSError from MSG_Error, the fixed bad-connection text, or the exception message.
    ''' Callers must therefore tell error sets from data by their content, not by testing for
    ''' Nothing.
    ''' </summary>
    Public Function TareaDefinicion_List(ByVal pConexion As String, pParam As ParamFilter) As DataSet
        Dim bus As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New TTareaDefinicion(Me._Transaccion.Conexion)
                If Obj.List(pParam) Then
                    bus = Obj.Data
                Else
                    bus = Me.GenereDSError(Obj.MSG_Error)
                End If
            Else
                bus = Me.GenereDSError("Conexión inválida")
            End If
        Catch ex As Exception
            bus = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return bus
    End Function

#Region "Preguntas"
    ''' <summary>
    ''' Returns one of three things: Obj.MSG_Error on failure, a connection message, or "ID:"
    ''' followed by the Pregunta_id read back from Obj.Col after Insert. For an id of 42 the result
    ''' is "ID:42", so callers strip the three-character prefix to get the key.
    ''' </summary>
    Public Function Preguntas_Insert(ByVal pConexion As String, ByVal pDatos As TRegPreguntas) As String
        Dim bus As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New TPreguntas(Me._Transaccion.Conexion)
                Obj.Col = pDatos
                If Not Obj.Insert Then
                    bus = Obj.MSG_Error
                Else
                    bus = "ID:" & Obj.Col.Pregunta_id
                End If
            Else
                ' The invalid-connection text differs across these methods ("Conexion invalid!"
                ' here, "Conexión inválida" elsewhere), so callers that match on messages must
                ' accept both.
                bus = "Conexion invalid!"
            End If
        Catch ex As Exception
            bus = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return bus
    End Function

    ''' <summary>
    ''' Success returns an empty string, unlike Preguntas_Insert, which returns the ID; any
    ''' non-empty result is an error text.
    ''' </summary>
    Public Function Preguntas_Update(ByVal pConexion As String, ByVal pDatos As TRegPreguntas) As String
        Dim bus As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New TPreguntas(Me._Transaccion.Conexion)
                Obj.Col = pDatos
                If Not Obj.Modify Then
                    bus = Obj.MSG_Error
                End If
            Else
                bus = "Conexion invalid!"
            End If
        Catch ex As Exception
            bus = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return bus
    End Function

    ''' <summary>
    ''' Only Emp_id and Pregunta_id are set on the fresh record before Remove, so these two values
    ''' form the key the deletion runs with.
    ''' </summary>
    Public Function Preguntas_Delete(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pPregunta_id As Integer) As String
        Dim bus As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New TPreguntas(Me._Transaccion.Conexion)
                Obj.Col.Emp_id = pEmp_id
                Obj.Col.Pregunta_id = pPregunta_id
                If Not Obj.Remove() Then
                    bus = Obj.MSG_Error
                End If
            Else
                bus = "Conexión inválida"
            End If
        Catch ex As Exception
            bus = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return bus
    End Function

    ''' <summary>
    ''' Same contract as TareaDefinicion_ListKey, but keyed by company and question id. Nothing
    ''' covers a bad connection, a False from ListKey and an exception alike.
    ''' </summary>
    Public Function Preguntas_ListKey(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pPregunta_id As Integer) As TRegPreguntas
        Dim bus As TRegPreguntas = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New TPreguntas(Me._Transaccion.Conexion)
                Obj.Col.Emp_id = pEmp_id
                Obj.Col.Pregunta_id = pPregunta_id
                If Obj.ListKey() Then
                    bus = Obj.Col
                End If
            End If
        Catch ex As Exception
            bus = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return bus
    End Function

    ''' <summary>
    ''' Passes company and branch straight to List_Preguntas instead of through a ParamFilter;
    ''' failures come back as an error DataSet.
    ''' </summary>
    Public Function Preguntas_PV_List(ByVal pConexion As String, ByVal pEmp_id As Integer, pSuc_Id As Integer) As DataSet
        Dim bus As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim obj As New TPreguntas(Me._Transaccion.Conexion)
                If obj.List_Preguntas(pEmp_id, pSuc_Id) Then
                    bus = obj.Data
                Else
                    bus = Me.GenereDSError(obj.MSG_Error)
                End If
            Else
                bus = Me.GenereDSError("Conexión inválida")
            End If
        Catch ex As Exception
            bus = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return bus
    End Function

    Public Function Preguntas_List(ByVal pConexion As String, pParam As ParamFilter) As DataSet
        Dim bus As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New TPreguntas(Me._Transaccion.Conexion)
                If Obj.List(pParam) Then
                    bus = Obj.Data
                Else
                    bus = Me.GenereDSError(Obj.MSG_Error)
                End If
            Else
                bus = Me.GenereDSError("Conexión inválida")
            End If
        Catch ex As Exception
            bus = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return bus
    End Function

    ''' <summary>
    ''' Returns whatever obj.Lista yields for the filter. A rejected connection or an exception both
    ''' give Nothing, so Nothing does not mean an empty result.
    ''' </summary>
    Public Function Preguntas_Lista(ByVal pConexion As String, pParam As ParamFilter) As List(Of TRegPreguntas)
        Dim bus As List(Of TRegPreguntas) = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim obj As New TPreguntas(Me._Transaccion.Conexion)
                bus = obj.Lista(pParam)
            End If
        Catch ex As Exception
            bus = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return bus
    End Function

    ''' <summary>
    ''' Reads question locations for the filter into Obj.Data. The DataSet returned is either those
    ''' rows or an error set from GenereDSError.
    ''' </summary>
    Public Function Preguntas_Obtener_Localizacion(ByVal pConexion As String, pParam As ParamFilter) As DataSet
        Dim bus As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New TPreguntas(Me._Transaccion.Conexion)
                If Obj.Obtener_Localizaciones(pParam) Then
                    bus = Obj.Data
                Else
                    bus = Me.GenereDSError(Obj.MSG_Error)
                End If
            Else
                bus = Me.GenereDSError("Conexión inválida")
            End If
        Catch ex As Exception
            bus = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return bus
    End Function

    ''' <summary>
    ''' The caller's DataSet is handed to the object through its Data property before
    ''' Salvar_Localizaciones runs, so the rows to save must already be in pData. An empty string
    ''' means the save returned True.
    ''' </summary>
    Public Function Preguntas_Salvar_Localizacion(ByVal pConexion As String, ByVal pData As DataSet) As String
        Dim bus As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New TPreguntas(Me._Transaccion.Conexion)
                Obj.Data = pData
                If Not Obj.Salvar_Localizaciones() Then
                    bus = Obj.MSG_Error
                End If
            Else
                bus = "Conexión inválida"
            End If
        Catch ex As Exception
            bus = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return bus
    End Function

    ''' <summary>
    ''' The question key is set on Obj.Col before the call because ListaSucursalesXPregunta takes no
    ''' arguments. The method returns Nothing on a bad connection or an exception.
    ''' </summary>
    Public Function Pregunta_ListaSucursalesXPregunta(ByVal pConexion As String, _
                                                     ByVal pEmpresa_Id As Integer, _
                                                     ByVal pPregunta_Id As Integer) As List(Of TRegPreguntaXSucursal)
        Dim bus As List(Of TRegPreguntaXSucursal) = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim obj As New TPreguntas(Me._Transaccion.Conexion)
                obj.Col.Emp_id = pEmpresa_Id
                obj.Col.Pregunta_id = pPregunta_Id
                bus = obj.ListaSucursalesXPregunta()
            End If
        Catch ex As Exception
            bus = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return bus
    End Function

    ''' <summary>
    ''' pEsCedi is passed unchanged to InsertSucursales along with the record placed in Obj.Col. The
    ''' result is empty on success, otherwise an error text.
    ''' </summary>
    Public Function Pregunta_InsertSucursales(ByVal pConexion As String, ByVal pDatos As TRegPreguntas, ByVal pEsCedi As Boolean) As String
        Dim bus As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New TPreguntas(Me._Transaccion.Conexion)
                Obj.Col = pDatos
                If Not Obj.InsertSucursales(pEsCedi) Then
                    bus = Obj.MSG_Error
                End If
            Else
                bus = "Conexión inválida"
            End If
        Catch ex As Exception
            bus = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return bus
    End Function

#End Region

#Region "Noticias"

    ''' <summary>
    ''' Same flow as Preguntas_Salvar_Localizacion, but through TNoticias: pData goes into Obj.Data
    ''' before the save, and an empty string means success.
    ''' </summary>
    Public Function Noticias_Salvar_Localizacion(ByVal pConexion As String, ByVal pData As DataSet) As String
        Dim bus As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New TNoticias(Me._Transaccion.Conexion)
                Obj.Data = pData
                If Not Obj.Salvar_Localizaciones() Then
                    bus = Obj.MSG_Error
                End If
            Else
                bus = "Conexión inválida"
            End If
        Catch ex As Exception
            bus = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return bus
    End Function

    ''' <summary>
    ''' Unlike Preguntas_Obtener_Localizacion, this returns a typed list from Lista_Localizacion
    ''' rather than a DataSet, and Nothing on a bad connection or an exception.
    ''' </summary>
    Public Function Noticias_Obtener_Localizacion(ByVal pConexion As String, pParam As ParamFilter) As List(Of TRegNoticiaSucursal)
        Dim bus As List(Of TRegNoticiaSucursal) = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New TNoticias(Me._Transaccion.Conexion)
                bus = Obj.Lista_Localizacion(pParam)
            End If
        Catch ex As Exception
            bus = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return bus
    End Function

    ''' <summary>
    ''' Returns "ID:" plus the Noticias_id read from Obj.Col after Insert. The &amp; operator turns
    ''' the Long id into text, so an id of 1500 yields "ID:1500".
    ''' </summary>
    Public Function Noticias_Insert(ByVal pConexion As String, ByVal pDatos As TRegNoticias) As String
        Dim bus As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New TNoticias(Me._Transaccion.Conexion)
                Obj.Col = pDatos
                If Not Obj.Insert Then
                    bus = Obj.MSG_Error
                Else
                    bus = "ID:" & Obj.Col.Noticias_id
                End If
            Else
                bus = "Conexion invalid!"
            End If
        Catch ex As Exception
            bus = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return bus
    End Function

    Public Function Noticias_Update(ByVal pConexion As String, ByVal pDatos As TRegNoticias) As String
        Dim bus As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New TNoticias(Me._Transaccion.Conexion)
                Obj.Col = pDatos
                If Not Obj.Modify Then
                    bus = Obj.MSG_Error
                Else
                    ' Update also returns the "ID:" prefix on success. For news, success is
                    ' signalled by that prefix, not by an empty string as in Preguntas_Update.
                    bus = "ID:" & Obj.Col.Noticias_id
                End If
            Else
                bus = "Conexion invalid!"
            End If
        Catch ex As Exception
            bus = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return bus
    End Function

    ''' <summary>
    ''' The news id is a Long while the company id stays Integer; both are set on Obj.Col as the key
    ''' for Remove.
    ''' </summary>
    Public Function Noticias_Delete(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pNoticias_id As Long) As String
        Dim bus As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New TNoticias(Me._Transaccion.Conexion)
                Obj.Col.Emp_id = pEmp_id
                Obj.Col.Noticias_id = pNoticias_id
                If Not Obj.Remove() Then
                    bus = Obj.MSG_Error
                End If
            Else
                bus = "Conexion invalid!"
            End If
        Catch ex As Exception
            bus = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return bus
    End Function

    ''' <summary>
    ''' Fills the news record through ListKey on the company and news key. It returns Nothing for a
    ''' rejected connection, a False result or an exception.
    ''' </summary>
    Public Function Noticias_ListKey(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pNoticias_id As Long) As TRegNoticias
        Dim bus As TRegNoticias = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New TNoticias(Me._Transaccion.Conexion)
                Obj.Col.Emp_id = pEmp_id
                Obj.Col.Noticias_id = pNoticias_id
                If Obj.ListKey() Then
                    bus = Obj.Col
                End If
            End If
        Catch ex As Exception
            bus = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return bus
    End Function

    ''' <summary>
    ''' Returns obj.Lista's result for the filter, or Nothing when the connection is rejected or an
    ''' exception is thrown.
    ''' </summary>
    Public Function Noticias_Lista(ByVal pConexion As String, pParam As ParamFilter) As List(Of TRegNoticias)
        Dim bus As List(Of TRegNoticias) = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim obj As New TNoticias(Me._Transaccion.Conexion)
                bus = obj.Lista(pParam)
            End If
        Catch ex As Exception
            bus = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return bus
    End Function

    ''' <summary>
    ''' Takes no connection string and never calls ValidarConexion, so it runs on whatever
    ''' connection _Transaccion already holds. The Finally still closes that connection afterwards.
    ''' </summary>
    Public Function Noticias_Listado() As DataSet
        Dim bus As DataSet = Nothing

        Try
            Dim Obj As New TNoticias(Me._Transaccion.Conexion)
            If Obj.Listado_Noticias() Then
                bus = Obj.Data
            Else
                bus = Me.GenereDSError(Obj.MSG_Error)
            End If
        Catch ex As Exception
            bus = Me.GenereDSError(ex.Message)
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return (bus)
    End Function

    ''' <summary>
    ''' Filter values are copied onto Obj.Col before the connection check: Empresa to Emp_id,
    ''' Sucursal to Suc_Id, and FechaDesde to Fecha_Inicial. If pParam is Nothing, the access throws
    ''' here, and the Catch returns the message as an error DataSet.
    ''' </summary>
    Public Function Noticias_Listado_X_Sucursal(ByVal pConexion As String, pParam As ParamFilter) As DataSet
        Dim bus As DataSet = Nothing

        Try
            Dim Obj As New TNoticias(Me._Transaccion.Conexion)
            Obj.Col.Emp_id = pParam.Empresa
            Obj.Col.Suc_Id = pParam.Sucursal
            Obj.Col.Fecha_Inicial = pParam.FechaDesde
            If ValidarConexion(pConexion) Then
                If Obj.Listado_Noticias_X_Sucursal() Then
                    bus = Obj.Data
                Else
                    bus = Me.GenereDSError(Obj.MSG_Error)
                End If
            Else
                ' This path returns an error DataSet carrying the fixed text, so the result is
                ' never Nothing.
                bus = Me.GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            bus = Me.GenereDSError(ex.Message)
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return (bus)
    End Function

    ''' <summary>
    ''' Same setup as Noticias_Listado_X_Sucursal, with the same three filter fields copied before
    ''' validation. The only difference is the call to Listado_Noticias_X_Sucursal_Todas.
    ''' </summary>
    Public Function Noticias_Listado_X_Sucursal_Todas(ByVal pConexion As String, pParam As ParamFilter) As DataSet
        Dim bus As DataSet = Nothing

        Try
            Dim Obj As New TNoticias(Me._Transaccion.Conexion)
            Obj.Col.Emp_id = pParam.Empresa
            Obj.Col.Suc_Id = pParam.Sucursal
            Obj.Col.Fecha_Inicial = pParam.FechaDesde
            If ValidarConexion(pConexion) Then
                If Obj.Listado_Noticias_X_Sucursal_Todas() Then
                    bus = Obj.Data
                Else
                    bus = Me.GenereDSError(Obj.MSG_Error)
                End If
            Else
                bus = Me.GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            bus = Me.GenereDSError(ex.Message)
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return (bus)
    End Function
#End Region

    ' 
    ' SubDocumento
    ' 
    Public Function SubDocumento_Insert(ByVal pConexion As String, ByVal pDatos As TRegSubDocumento) As String
        ' Returns "ID:" with the SubDoc_Id read from Obj.Col after Insert, or an error text. For a
        ' SubDoc_Id of 7 the caller gets "ID:7".
        Dim bus As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New TSubDocumento(Me._Transaccion.Conexion)
                Obj.Col = pDatos
                If Not Obj.Insert Then
                    bus = Obj.MSG_Error
                Else
                    bus = "ID:" & Obj.Col.SubDoc_Id
                End If
            Else
                bus = "Conexion invalid!"
            End If
        Catch ex As Exception
            bus = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return bus
    End Function

    ''' <summary>
    ''' Success returns an empty string; any other result is MSG_Error, the connection text, or an
    ''' exception message.
    ''' </summary>
    Public Function SubDocumento_Update(ByVal pConexion As String, ByVal pDatos As TRegSubDocumento) As String
        Dim bus As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New TSubDocumento(Me._Transaccion.Conexion)
                Obj.Col = pDatos
                If Not Obj.Modify Then
                    bus = Obj.MSG_Error
                End If
            Else
                bus = "Conexion invalid!"
            End If
        Catch ex As Exception
            bus = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return bus
    End Function

    ''' <summary>
    ''' Subdocuments use a three-part key of company, document and subdocument, all set on Obj.Col
    ''' before Remove.
    ''' </summary>
    Public Function SubDocumento_Delete(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pDoc_Id As Integer, ByVal pSubDoc_Id As Integer) As String
        Dim bus As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New TSubDocumento(Me._Transaccion.Conexion)
                Obj.Col.Emp_Id = pEmp_Id
                Obj.Col.Doc_Id = pDoc_Id
                Obj.Col.SubDoc_Id = pSubDoc_Id
                If Not Obj.Remove() Then
                    bus = Obj.MSG_Error
                End If
            Else
                bus = "Conexion invalid!"
            End If
        Catch ex As Exception
            bus = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return bus
    End Function

    ''' <summary>
    ''' Fills Obj.Col through ListKey on the three-part key and returns it. It returns Nothing for a
    ''' rejected connection, a False result or an exception.
    ''' </summary>
    Public Function SubDocumento_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pDoc_Id As Integer, ByVal pSubDoc_Id As Integer) As TRegSubDocumento
        Dim bus As TRegSubDocumento = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New TSubDocumento(Me._Transaccion.Conexion)
                Obj.Col.Emp_Id = pEmp_Id
                Obj.Col.Doc_Id = pDoc_Id
                Obj.Col.SubDoc_Id = pSubDoc_Id
                If Obj.ListKey() Then
                    bus = Obj.Col
                End If
            End If
        Catch ex As Exception
            bus = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return bus
    End Function

    ''' <summary>
    ''' Same key and return contract as SubDocumento_ListKey, but the record is filled through
    ''' GetSubDocumento instead of ListKey.
    ''' </summary>
    Public Function SubDocumento_GetSubDocumento(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pDoc_Id As Integer, ByVal pSubDoc_Id As Integer) As TRegSubDocumento
        Dim bus As TRegSubDocumento = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New TSubDocumento(Me._Transaccion.Conexion)
                Obj.Col.Emp_Id = pEmp_Id
                Obj.Col.Doc_Id = pDoc_Id
                Obj.Col.SubDoc_Id = pSubDoc_Id
                If Obj.GetSubDocumento() Then
                    bus = Obj.Col
                End If
            End If
        Catch ex As Exception
            bus = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return bus
    End Function

    ''' <summary>
    ''' Unlike the other DataSet methods, an invalid connection returns Nothing, not an error
    ''' DataSet. A False result from the lookup or an exception produces GenereDSError, so callers
    ''' must test for Nothing before reading tables.
    ''' </summary>
    Public Function SubDocumento_GetSubDocumento_Tipo_Consecutivo(ByVal pConexion As String) As DataSet
        Dim bus As DataSet = Nothing
        Try
            ' With no Else branch, a rejected connection leaves bus as the Nothing it was declared
            ' with.
            If ValidarConexion(pConexion) Then
                Dim Obj As New TSubDocumento(Me._Transaccion.Conexion)
                If Obj.GetSubDocumento_Tipo_Consecutivo() Then
                    bus = Obj.Data
                Else
                    bus = GenereDSError(Obj.MSG_Error)
                End If
            End If
        Catch ex As Exception
            bus = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return bus
    End Function

    ''' <summary>
    ''' pSuc_Id_FE is forwarded to obj.Lista together with the filter. Nothing means a bad
    ''' connection or an exception.
    ''' </summary>
    Public Function SubDocumento_Lista(ByVal pConexion As String, pParam As ParamFilter, pSuc_Id_FE As Boolean) As List(Of TRegSubDocumento)
        Dim bus As List(Of TRegSubDocumento) = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim obj As New TSubDocumento(Me._Transaccion.Conexion)
                bus = obj.Lista(pParam, pSuc_Id_FE)
            End If
        Catch ex As Exception
            bus = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return bus
    End Function

    ''' <summary>
    ''' Takes the same arguments as SubDocumento_Lista but returns a DataSet from List_PV, with
    ''' error sets from GenereDSError instead of Nothing.
    ''' </summary>
    Public Function SubDocumento_List_PV(ByVal pConexion As String, pParam As ParamFilter, pSuc_Id_FE As Boolean) As DataSet
        Dim bus As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New TSubDocumento(Me._Transaccion.Conexion)
                If Obj.List_PV(pParam, pSuc_Id_FE) Then
                    bus = Obj.Data
                Else
                    bus = Me.GenereDSError(Obj.MSG_Error)
                End If
            Else
                bus = Me.GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            bus = Me.GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return bus
    End Function


End Class

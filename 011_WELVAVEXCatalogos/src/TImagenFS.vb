' Stores and retrieves named images in the Imagen_FS table, keyed by company (Emp_Id), user
' (Usuario_Id) and name. The record in _Cols is the state that every method shares: callers fill
' it before Insert, ListKey or Remove, and ListKey and Record_Load copy database values back into
' it. Insert runs three steps in order: a duplicate-name check against other users, deletion of
' rows with the same company and name, then the insert. Lista returns lightweight records instead
' of filling _Cols.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES

Public Class TImagenFS
    Inherits TManagerTable

    ''' <summary>
    ''' Current record read by the query and delete methods and written by ListKey, Record_Load and
    ''' Insert.
    ''' </summary>
    Private _Cols As TRegImagenFS = New TRegImagenFS
    Private _Conexion As WELVAVEX.AccesoDatos.Acceso_Generico

    Public Sub New(ByVal pConexion As WELVAVEX.AccesoDatos.Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    Public Property Col() As TRegImagenFS
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegImagenFS)
            _Cols = value
        End Set
    End Property

    ''' <summary>
    ''' Returns False with _MsgError set, rather than throwing, when the name is taken by another
    ''' user, when the prior delete fails, or when any step raises an exception.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            Dim _vqlItem As String = ""

            ' For example, with Emp_Id 5, Usuario_Id 7 and Nombre "logo", a row for user 9 named
            ' "logo" in company 5 makes this True, so nothing is deleted or inserted.
            If ExisteImagenNombre(_Cols.Emp_Id, _Cols.Usuario_Id, _Cols.Nombre) Then
                _MsgError = "Ya existe una Imagen registrado con ese nombre."
                Return False
            End If

            ' The delete runs only after the check above finds no other user's row with this name,
            ' so re-saving a name replaces the earlier image rather than adding a second row with
            ' it.
            If RemoveExist(_Cols.Emp_Id, _Cols.Nombre) Then
                ' The insert uses its own SqlConnection built from the connection string, so it
                ' does not take part in any transaction open on _Transaccion.
                Using Conx As New SqlClient.SqlConnection(Me._Transaccion.Conexion.StringDeConexion)

                    Dim cmd As New SqlClient.SqlCommand("INSERT INTO [dbo].[Imagen_FS]([Imagen],[Emp_Id],[Usuario_Id],[Fecha],[Nombre]) VALUES(@Imagen, @Emp_Id, @Usuario_Id, GETDATE(), @Nombre); SELECT @@IDENTITY", Conx)
                    ' The VarBinary size comes from the byte array's length, so Imagen must be set
                    ' before Insert.
                    cmd.Parameters.Add("@Imagen", SqlDbType.VarBinary, _Cols.Imagen.Length).Value = _Cols.Imagen
                    cmd.Parameters.Add("@Emp_Id", SqlDbType.Int).Value = _Cols.Emp_Id
                    cmd.Parameters.Add("@Usuario_Id", SqlDbType.Int).Value = _Cols.Usuario_Id
                    cmd.Parameters.Add("@Nombre", SqlDbType.VarChar).Value = _Cols.Nombre
                    cmd.Connection.Open()
                    ' SELECT @@IDENTITY returns the identity generated by the insert, and the code
                    ' stores it in Consecutivo so the caller can see the new row's number.
                    _Cols.Consecutivo = CLng(cmd.ExecuteScalar())
                End Using
                Me._Transaccion.Conexion.Close()
            Else
                Return False
            End If

            Return True
        Catch ex As Exception
            Save_Msg(ex)
            _MsgError = ex.Message.ToString
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Filters by the Emp_Id and Nombre in _Cols and copies only Consecutivo, Imagen and Nombre
    ''' from the first matching row back into _Cols.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Dim _vSql As WELVAVEX.AccesoDatos.TQuery

        Try
            _vSql = New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
            _vSql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Id"))
            _vSql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Consecutivo"))
            _vSql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"))
            _vSql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Usuario_Id"))
            _vSql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Imagen"))
            _vSql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Nombre"))
            _vSql.From(New WELVAVEX.AccesoDatos.TFrom("Imagen_FS", "A"))
            _vSql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            _vSql.Where(New TField("A", "Nombre"), OperadoresFiltros.Igual, New TValue(_Cols.Nombre))

            If _vSql.Open Then
                _Eof = False
                Clear()
                _Data.Tables.Add(_vSql.Data)

                ' When no row matches, Rows(0) raises an exception, which the catch turns into
                ' False with _MsgError set.
                With _Data.Tables(0).Rows(0)
                    _Cols.Consecutivo = .Item("Consecutivo")
                    _Cols.Imagen = .Item("Imagen")
                    _Cols.Nombre = .Item("Nombre")
                End With
            Else
                Throw New Exception(_vSql.MSG_Error)
            End If

            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function


    Public Overrides Function Modify() As Boolean
        Try

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False

        End Try
    End Function

    ''' <summary>
    ''' Deletes every image of the company and user in _Cols, whatever the name, inside a
    ''' transaction that is committed on success and rolled back on a failed delete or an exception.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            _Transaccion.BeginTransaction()
            Dim oDelete As New WELVAVEX.AccesoDatos.TDelete(_Transaccion.Conexion)
            oDelete.Table = "Imagen_FS"
            oDelete.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            oDelete.Where(New TField("Usuario_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Usuario_Id))
            If oDelete.Execute() Then
                _Transaccion.Commit()
                Return True
            Else
                Save_Msg(Me, oDelete.MSG_Error, "Remove")
                _MsgError = oDelete.MSG_Error
                _Transaccion.RollBack()
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Return False
        End Try
    End Function

    Public Overrides Function List(Param As ParamFilter) As Boolean
        Try

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
                _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns Nothing on failure, not an empty list, so callers must test for Nothing before using
    ''' the result.
    ''' </summary>
    Public Function Lista(Param As ParamFilter) As List(Of TRegImagenFS)

        Try
            Dim oSql As WELVAVEX.AccesoDatos.TQuery = New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
            Dim xLista As New List(Of TRegImagenFS)

            ' Usuario_Id is aliased as Id, and the projection below reads it back under that
            ' alias.
            oSql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Usuario_Id", "Id"))
            oSql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Nombre", "Nombre"))
            oSql.From(New WELVAVEX.AccesoDatos.TFrom("Imagen_FS", "A"))
            oSql.Where(New WELVAVEX.AccesoDatos.TField("Emp_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Param.Empresa))

            ' Empresa_Nombre narrows by a set of names with the IN operator, and Empresa_Id
            ' narrows to one user. Any other TipoFiltro lists every image of the company.
            If Param.TipoFiltro = TParam.Empresa_Nombre Then
                oSql.Where(New WELVAVEX.AccesoDatos.TField("A", "Nombre"), OperadoresFiltros.En, New WELVAVEX.AccesoDatos.TConjunto(Param.Nombre))
            ElseIf Param.TipoFiltro = TParam.Empresa_Id Then
                oSql.Where(New WELVAVEX.AccesoDatos.TField("A", "Usuario_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Param.Id))
            End If

            oSql.OrdenBy(New WELVAVEX.AccesoDatos.TField("A", "Nombre"))

            If oSql.Open Then

                ' Each row becomes a record with only Usuario_Id and Nombre set, so the image
                ' bytes are not loaded here.
                xLista = (From A In oSql.Data.Rows
                    Select New TRegImagenFS() With {.Usuario_Id = A("Id"), .Nombre = A("Nombre")}).ToList()

            Else
                Throw New Exception(oSql.MSG_Error)
            End If

            Return xLista

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Resets _Cols and then takes only Usuario_Id and Emp_Id from the first row of _Data, which
    ''' must already hold at least one row.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()

        With _Data.Tables(0).Rows(0)
            _Cols.Usuario_Id = .Item("Usuario_Id")
            _Cols.Emp_Id = .Item("Emp_Id")
        End With
    End Sub

    ''' <summary>
    ''' IDENT_CURRENT gives the table's last identity value. A NULL result is mapped to 1, and a
    ''' failed query throws to the caller because this method has no catch.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim _vSql As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)

        _vSql.Selected(New WELVAVEX.AccesoDatos.TField(" IDENT_CURRENT('Imagen_FS') AS Maximo"))

        If _vSql.Open Then
            If IsDBNull(_vSql.Data.Rows(0).Item("Maximo")) Then
                Return 1
            Else
                Return _vSql.Data.Rows(0).Item("Maximo")
            End If
        Else
            Throw New Exception(_vSql.MSG_Error)
        End If
    End Function

    ''' <summary>
    ''' Deletes by company and name only, not by user. It records failures in _MsgError without
    ''' logging them and reports them as False.
    ''' </summary>
    Private Function RemoveExist(ByVal pEmp_id As Integer, ByVal pUsuario_Nombre As String) As Boolean
        Try
            Dim oDelete As New WELVAVEX.AccesoDatos.TDelete(_Transaccion.Conexion)
            oDelete.Table = "Imagen_FS"
            oDelete.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_id))
            oDelete.Where(New TField("Nombre"), OperadoresFiltros.Igual, New TValue(pUsuario_Nombre))

            If Not oDelete.Execute Then
                Throw New Exception(oDelete.MSG_Error)
            End If

            Return True
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Counts rows in the same company with the same name that belong to a different user, so the
    ''' caller's own images never count as duplicates.
    ''' </summary>
    Public Function ExisteImagenNombre(pEmp_Id As Integer, pUsuario_Id As Integer, pNombre As String) As Boolean
        Dim Valor As Boolean = False

        Try
            Dim oSql As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)

            oSql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Usuario_Id", "Id"))
            oSql.Selected(New WELVAVEX.AccesoDatos.TField("A", "Nombre", "Nombre"))
            oSql.From(New WELVAVEX.AccesoDatos.TFrom("Imagen_FS", "A"))
            oSql.Where(New WELVAVEX.AccesoDatos.TField("Emp_Id"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(pEmp_Id))
            oSql.Where(New WELVAVEX.AccesoDatos.TField("Usuario_Id"), OperadoresFiltros.Diferente, New WELVAVEX.AccesoDatos.TValue(pUsuario_Id))
            oSql.Where(New WELVAVEX.AccesoDatos.TField("Nombre"), OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(pNombre))

            If oSql.Open Then
                Valor = oSql.Data.Rows.Count > 0
            Else
                Throw New Exception(oSql.MSG_Error)
            End If

        Catch ex As Exception
                Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            ' Unlike the other methods, this rethrows after logging, so a failed query reaches the
            ' caller's own exception handler instead of being read as "no duplicate".
            Throw
        End Try

        Return Valor

    End Function

End Class

' Manages rows of the Caracteristica_Grupo table for the one record held in _Cols. It inserts,
' updates, deletes and loads a row by CaracterGrupo_Id, and lists a company's groups ordered by
' CaracterGrupo_Orden. Each operation builds a statement with the TInsert, TUpdate, TDelete or
' TQuery builders on the connection of the inherited _Transaccion. On failure it logs through
' Save_Msg and leaves the text in _MsgError, returning False or Nothing instead of throwing.
' ListKey fills _Cols through Record_Load, and Subir_Nivel and Bajar_Nivel rely on that load
' before swapping the order value with the neighbouring group of the same company.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES.Metodos

Public Class TCaracteristicaGrupo
    Inherits TManagerTable

    ''' <summary>
    ''' _Cols holds the current record. It is the input for every write and the key for ListKey, and
    ''' it receives both the result of Record_Load and the new Id from Insert.
    ''' </summary>
    Private _Cols As New TRegCaracteristicaGrupo

    Public Sub New(ByVal pConexion As WELVAVEX.AccesoDatos.Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    Public Property Col As TRegCaracteristicaGrupo
        Get
            Return (_Cols)
        End Get
        Set(ByVal value As TRegCaracteristicaGrupo)
            _Cols = value
        End Set
    End Property

    ''' <summary>
    ''' Writes company, name, order and user from _Cols with the current local time. Imagen is not
    ''' written here and is set through Modify_Imagen. Returns False with _MsgError set when the
    ''' statement fails or throws.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            Dim _Sql As New TInsert(_Transaccion.Conexion)

            _Sql.Table = "Caracteristica_Grupo"
            _Sql.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            _Sql.Into("CaracterGrupo_Nombre", New TValue(_Cols.Nombre))
            _Sql.Into("CaracterGrupo_Orden", New TValue(_Cols.Orden))
            _Sql.Into("Usuario_Id", New TValue(_Cols.Usuario_Id))
            _Sql.Into("Fecha_Ultima_Actualizacion", New TValue(Now))

            If _Sql.Execute Then
                Dim _QueryMax As New TQuery(_Transaccion.Conexion)
                ' Fills _Cols.Id with the identity last generated on this connection. If this query
                ' fails, Id keeps its old value and Insert still returns True.
                _QueryMax.Selected(New TField("@@IDENTITY"))
                If _QueryMax.Open Then
                    _Cols.Id = _QueryMax.Data.Rows(0)(0)
                End If

                Return True
            Else
                Save_Msg(Me, _Sql.MSG_Error, "Insert")
                _MsgError = _Sql.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message

            Return False
        End Try
    End Function

    ''' <summary>
    ''' Updates only the name, user and timestamp of the row whose CaracterGrupo_Id equals _Cols.Id.
    ''' Order is changed only through Subir_Nivel and Bajar_Nivel, and the company is never changed
    ''' here.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim _Sql As New TUpdate(_Transaccion.Conexion)

            _Sql.Table = "Caracteristica_Grupo"
            _Sql.SetValue("CaracterGrupo_Nombre", New TValue(_Cols.Nombre))
            _Sql.SetValue("Usuario_Id", New TValue(_Cols.Usuario_Id))
            _Sql.SetValue("Fecha_Ultima_Actualizacion", New TValue(Now))
            _Sql.Where(New TField("CaracterGrupo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Id))

            If _Sql.Execute Then
                Return True
            Else
                Save_Msg(Me, _Sql.MSG_Error, "Modify")
                _MsgError = _Sql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message

            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletion is refused while the group still has subgroups, listed through
    ''' TCaracteristicaSubGrupo with no extra filter, so a group is only deleted once its subgroup
    ''' list is empty.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            'obtener subgrupos del grupo
            Dim _TablaSubgrupo As New TCaracteristicaSubGrupo(_Transaccion.Conexion)
            Dim ListaSubgrupos = _TablaSubgrupo.Lista_Grupo(_Cols.Id, New WELVAVEX.AccesoTablas.ParamFilter With {
                .TipoFiltro = TParam.Todos
            })

            ' This refusal sets _MsgError without calling Save_Msg, so the message reaches the
            ' caller but is not logged.
            If ListaSubgrupos.Count > 0 Then
                _MsgError = "El grupo que desea eliminar tiene subgrupos asociados."
                Return False
            End If


            Dim _Sql As New TDelete(_Transaccion.Conexion)

            _Sql.Table = "Caracteristica_Grupo"
            _Sql.Where(New TField("CaracterGrupo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Id))

            If _Sql.Execute Then
                Return True
            Else
                Save_Msg(Me, _Sql.MSG_Error, "Remove")
                _MsgError = _Sql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message

            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads the single row whose CaracterGrupo_Id equals _Cols.Id. The aliases Id, Nombre, Orden
    ''' and Imagen, plus the plain Emp_Id, are the column names Record_Load reads, so the two must
    ''' change together.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim _Sql As New TQuery(_Transaccion.Conexion)

            _Sql.Selected(New TField("A", "CaracterGrupo_Id", "Id"))
            _Sql.Selected(New TField("A", "Emp_Id"))
            _Sql.Selected(New TField("A", "CaracterGrupo_Nombre", "Nombre"))
            _Sql.Selected(New TField("A", "CaracterGrupo_Orden", "Orden"))
            _Sql.Selected(New TField("A", "CaracterGrupo_Imagen", "Imagen"))

            _Sql.From(New TFrom("Caracteristica_Grupo", "A", True))

            _Sql.Where(New TField("CaracterGrupo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Id))

            If _Sql.Open Then
                If _Sql.RowCount > 0 Then
                    _Eof = False
                    Me.Clear()
                    _Data.Tables.Add(_Sql.Data)
                    Record_Load()

                    Return True
                Else
                    ' When no row matches, _Cols is reinitialised, so the key that was searched is
                    ' no longer held in _Cols afterwards.
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()

                    Return False
                End If
            Else
                Save_Msg(Me, _Sql.MSG_Error, "ListKey")
                _MsgError = _Sql.MSG_Error

                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message

            Return False
        End Try
    End Function

    ''' <summary>
    ''' Always filters by Param.Empresa. TipoFiltro Id adds an exact Id match and Nombre adds a
    ''' Parecido match on the name; any other value lists all groups of the company. An empty match
    ''' returns an empty list, while a failed query returns Nothing with _MsgError set. Only Id,
    ''' Nombre and Orden are filled in each item.
    ''' </summary>
    Public Function Lista(ByVal Param As ParamFilter) As List(Of TRegCaracteristicaGrupo)
        Try
            Dim _Sql As New TQuery(_Transaccion.Conexion)

            Dim __Lista As New List(Of TRegCaracteristicaGrupo)

            _Sql.Selected(New TField("A", "CaracterGrupo_Id", "Id"))
            _Sql.Selected(New TField("A", "CaracterGrupo_Nombre", "Nombre"))
            _Sql.Selected(New TField("A", "CaracterGrupo_Orden", "Orden"))

            _Sql.From(New TFrom("Caracteristica_Grupo", "A", True))
            _Sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))

            If Param.TipoFiltro = TParam.Id Then
                _Sql.Where(New TField("A", "CaracterGrupo_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            ElseIf Param.TipoFiltro = TParam.Nombre Then
                _Sql.Where(New TField("A", "CaracterGrupo_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            End If

            _Sql.OrdenBy(New TField("A", "CaracterGrupo_Orden"), TipoOrden.Ascendente)
            If _Sql.Open Then
                __Lista = (From A In _Sql.Data.Rows Select New TRegCaracteristicaGrupo() With {.Id = A("Id"), .Nombre = A("Nombre"), .Orden = A("Orden")}).ToList
            Else
                Throw New Exception(_Sql.MSG_Error)
            End If

            Return __Lista
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message

            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Writes only the image column, with user and timestamp, and leaves name and order untouched.
    ''' </summary>
    Public Function Modify_Imagen() As Boolean
        Try
            Dim _Sql As New TUpdate(_Transaccion.Conexion)

            _Sql.Table = "Caracteristica_Grupo"
            _Sql.SetValue("CaracterGrupo_Imagen", New TValue(_Cols.Imagen))
            _Sql.SetValue("Usuario_Id", New TValue(_Cols.Usuario_Id))
            _Sql.SetValue("Fecha_Ultima_Actualizacion", New TValue(Now))

            _Sql.Where(New TField("CaracterGrupo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Id))

            If _Sql.Execute Then
                Return True
            Else
                Save_Msg(Me, _Sql.MSG_Error, "Modify_Imagen")
                _MsgError = _Sql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message

            Return False
        End Try
    End Function

    ''' <summary>
    ''' Moves the group one place up by swapping its Orden with the group of the same company that
    ''' holds Orden - 1. For example, if this group has Orden 3 and group 17 has Orden 2, this one
    ''' becomes 2 and group 17 becomes 3. At Orden 1 the target is 0, so nothing changes and the
    ''' result is False with no new _MsgError.
    ''' </summary>
    Public Function Subir_Nivel() As Boolean
        Dim __Result = False
        Try
            ' The user is captured before ListKey because Record_Load reinitialises _Cols and does
            ' not read Usuario_Id back from the row.
            Dim _QuienModifica = _Cols.Usuario_Id

            If Not (ListKey()) Then
                Return __Result
            End If

            Dim _OrdenActual = _Cols.Orden
            Dim _OrdenDestino = _OrdenActual - 1
            If _OrdenDestino > 0 Then
                Dim _GrupoIdAModificar = ObtenerGrupoIdXOrden(_OrdenDestino)

                If _GrupoIdAModificar > 0 Then
                    ' The first update gives this group the target order and the second gives the
                    ' neighbour the old order. A failure of either is rethrown with _MsgError into
                    ' the Catch, which logs under Subir_Nivel and returns False.
                    If Not Modificar_Orden(_Cols.Id, _OrdenDestino, _QuienModifica) Then
                        Throw New Exception(_MsgError)
                    End If
                    If Not Modificar_Orden(_GrupoIdAModificar, _OrdenActual, _QuienModifica) Then
                        Throw New Exception(_MsgError)
                    End If
                    __Result = True
                End If
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Subir_Nivel")
            _MsgError = ex.Message
            __Result = False
        End Try
        Return __Result
    End Function

    ''' <summary>
    ''' Mirrors Subir_Nivel, swapping with the group at Orden + 1 instead. For example, a group at
    ''' Orden 3 moves to 4 only if some group of the company has Orden 4; for the last group
    ''' ObtenerGrupoIdXOrden returns 0 and the result is False.
    ''' </summary>
    Public Function Bajar_Nivel() As Boolean
        Dim __Result = False
        Try
            Dim _QuienModifica = _Cols.Usuario_Id
            If Not (ListKey()) Then
                Return __Result
            End If

            Dim _OrdenActual = _Cols.Orden
            Dim _OrdenDestino = _OrdenActual + 1
            If _OrdenDestino > 0 Then
                Dim _GrupoIdAModificar = ObtenerGrupoIdXOrden(_OrdenDestino)

                If _GrupoIdAModificar > 0 Then
                    If Not Modificar_Orden(_Cols.Id, _OrdenDestino, _QuienModifica) Then
                        Throw New Exception(_MsgError)
                    End If
                    If Not Modificar_Orden(_GrupoIdAModificar, _OrdenActual, _QuienModifica) Then
                        Throw New Exception(_MsgError)
                    End If
                    __Result = True
                End If
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Bajar_Nivel")
            _MsgError = ex.Message
            __Result = False
        End Try
        Return __Result
    End Function

    ''' <summary>
    ''' Reads the first row of the first table in _Data. Nombre and Imagen become empty strings when
    ''' NULL, while Id, Emp_Id and Orden are assigned directly.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        Dim DR As DataRow
        DR = _Data.Tables(0).Rows(0)
        With DR
            _Cols.Id = .Item("Id")
            _Cols.Emp_Id = .Item("Emp_Id")
            _Cols.Nombre = IIf(IsDBNull(.Item("Nombre")), "", .Item("Nombre"))
            _Cols.Orden = .Item("Orden")
            _Cols.Imagen = IIf(IsDBNull(.Item("Imagen")), "", .Item("Imagen"))
        End With
        DR = Nothing
    End Sub

    ''' <summary>
    ''' Finds the CaracterGrupo_Id of the group belonging to _Cols.Emp_Id with the given order.
    ''' Returns 0 when no group has that order or the query fails; the failure is left in _MsgError.
    ''' </summary>
    Private Function ObtenerGrupoIdXOrden(ByVal pOrden As Integer) As Integer
        Dim result As Integer = 0
        Try
            Dim _Query As New TQuery(_Transaccion.Conexion)

            _Query.Selected(New TField("A", "CaracterGrupo_Id"))

            _Query.From(New TFrom("Caracteristica_Grupo", "A", True))

            _Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            _Query.Where(New TField("A", "CaracterGrupo_Orden"), OperadoresFiltros.Igual, New TValue(pOrden))

            If _Query.Open Then
                If _Query.RowCount > 0 Then
                    _Eof = False
                    ' Replaces the contents of _Data with this result, so after the call _Data
                    ' holds the neighbour's id row rather than the row ListKey loaded, while _Cols
                    ' stays as it was. If several groups share the order, the first returned row
                    ' is used.
                    Me.Clear()
                    _Data.Tables.Add(_Query.Data)
                    result = _Data.Tables(0).Rows(0).Item("CaracterGrupo_Id")
                End If
            Else
                Save_Msg(Me, _Query.MSG_Error, "ObtenerGrupoIdXOrden")
                _MsgError = _Query.MSG_Error
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Sets order, user and timestamp for the given group id without reading _Cols, so the same
    ''' routine can update both the current group and its neighbour.
    ''' </summary>
    Private Function Modificar_Orden(pGrupoId As Integer, pNuevoOrden As Integer, pUsuarioId As Integer) As Boolean
        Try
            Dim _Sql As New TUpdate(_Transaccion.Conexion)

            _Sql.Table = "Caracteristica_Grupo"
            _Sql.SetValue("CaracterGrupo_Orden", New TValue(pNuevoOrden))
            _Sql.SetValue("Usuario_Id", New TValue(pUsuarioId))
            _Sql.SetValue("Fecha_Ultima_Actualizacion", New TValue(Now))

            _Sql.Where(New TField("CaracterGrupo_Id"), OperadoresFiltros.Igual, New TValue(pGrupoId))

            If Not _Sql.Execute Then
                Save_Msg(Me, _Sql.MSG_Error, "Modificar_Orden")
                _MsgError = _Sql.MSG_Error
                Return False
            End If
            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Modificar_Orden")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

End Class

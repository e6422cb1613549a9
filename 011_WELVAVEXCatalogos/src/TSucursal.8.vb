' Builds and runs branch (Sucursal) listing queries through the TQuery builder on the shared
' transaction connection. Each method adds selected columns, source tables, WHERE filters and
' ordering, then opens the query. On success, List_ALL maps the rows into a returned list, while
' the other methods set _Eof from the row count, call Clear and add the result table to _Data, so
' callers read the rows from this instance. Failures are not rethrown: they are logged with
' Save_Msg, copied to _MsgError, and reported as False or Nothing. The handheld transfer listing
' first loads the caller's own branch to decide, by its type, which branches to return.
Imports System.Data
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Torverix
Imports WELVAVEX.MENSAJES

Partial Public Class TSucursal
    Inherits TManagerTable

    ''' <summary>
    ''' Table and column names the transfer queries below use.
    ''' </summary>
    Private Const _Tabla As String = "Sucursal"
    ''' <summary>
    ''' These names are used by the Central and Cadena transfer queries; the Punto case spells the
    ''' same columns out as literals, so a renamed column must be changed in both places.
    ''' </summary>
    Private Class _Fields
        Public Const Emp_Id As String = "Emp_Id"
        Public Const Suc_Id As String = "Suc_Id"
        Public Const Suc_Nombre As String = "Suc_Nombre"
        Public Const Suc_Tipo As String = "Suc_Tipo"
        Public Const Suc_Activo As String = "Suc_Activo"
        Public Const Cadena_Id As String = "Cadena_Id"
    End Class

    ''' <summary>
    ''' Returns the branches of company Param.Empresa that the logged-in user (_Usuario) is assigned
    ''' to in Seg_Sucursal_x_Usuario, filtered by the CEDI flag and sorted by name, as Id/Nombre
    ''' records; returns Nothing on failure and leaves _Data untouched.
    ''' </summary>
    Public Function List_ALL(ByVal Param As ParamFilter) As List(Of TRegSucursal)
        Try
            Dim Lista As List(Of TRegSucursal) = Nothing
            Dim Sql As New TQuery(_Transaccion.Conexion)

            Sql.Selected(New TField("A", "Suc_Id", "Id"))
            Sql.Selected(New TField("A", "Suc_Nombre", "Nombre"))

            Sql.From(New TFrom("Sucursal", "A", True))
            ' Both tables are plain FROM entries joined only by the WHERE equalities below, so a
            ' branch is listed only when the user has a matching assignment row.
            Sql.From(New TFrom("Seg_Sucursal_x_Usuario", "B", True))

            Sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            ' Excludes branch ids of zero or less from every listing.
            Sql.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Mayor, New TValue(0))
            Sql.Where(New TField("A", "Suc_Cedi"), OperadoresFiltros.Igual, New TValue(Param.EsCedi))

            Sql.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            Sql.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
            Sql.Where(New TField("B", "Usuario_Id"), OperadoresFiltros.Igual, New TValue(_Usuario.Usuario_Id))

            ' TipoFiltro selects one extra filter: _Codigo matches Param.Id exactly, _Nombre
            ' applies a Parecido match on Param.Nombre, and any other value adds no filter, so
            ' every permitted branch is returned.
            If Param.TipoFiltro = TParam._Codigo Then
                Sql.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            ElseIf Param.TipoFiltro = TParam._Nombre Then
                Sql.Where(New TField("A", "Suc_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            End If

            Sql.OrdenBy(New TField("A", "Suc_Nombre"), TipoOrden.Ascendente)

            If Sql.Open Then

                ' Rows are read through the aliases Id and Nombre given in Selected, so renaming
                ' an alias requires the same change here.
                Lista = (From A In Sql.Data.Rows
                      Select New TRegSucursal With {.Suc_Id = A("Id"),
                                                    .Nombre = A("Nombre")}).ToList
            Else
                ' Throwing sends an open failure into the Catch, which logs it and returns
                ' Nothing.
                Throw New Exception(Sql.MSG_Error)
            End If

            Return Lista

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

#Region "Traslados"

    ''' <summary>
    ''' Requires _Cols.Emp_Id and _Cols.Suc_Id to identify the caller's branch; returns True after
    ''' listing the branches selected by that branch's type, or False when the branch is not found
    ''' or a query fails. A type matching no Case still returns True and leaves _Data as it was.
    ''' </summary>
    Public Function List_x_Tipo_Traslado_HandHeld() As Boolean
        Try

            ' A separate instance performs the key lookup, so ListKey's load does not replace this
            ' instance's _Data or _Cols before the listing is built.
            Dim Sucursal As New TSucursal(_Transaccion.Conexion)
            Sucursal.Col.Emp_Id = _Cols.Emp_Id
            Sucursal.Col.Suc_Id = _Cols.Suc_Id
            Dim Sql As New TQuery(_Transaccion.Conexion)

            ' When ListKey fails, _MsgError is set to the not-found message and execution falls
            ' through to Return False.
            If Sucursal.ListKey Then

                With Sucursal.Col
                    ' Example: a Central branch gets every active Central branch in its chain; a
                    ' Cadena branch gets every active Cadena branch in its chain; a Punto branch
                    ' gets only itself.
                    Select Case .Tipo
                        Case TTipo_Suc._Central
                            Sql.Selected(New TField("A", _Fields.Suc_Id, "Id"))
                            Sql.Selected(New TField("A", _Fields.Suc_Nombre, "Nombre"))

                            Sql.From(New TFrom(_Tabla, "A", True))
                            Sql.Where(New TField("A", _Fields.Emp_Id), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                            Sql.Where(New TField("A", _Fields.Suc_Id), OperadoresFiltros.Mayor, New TValue(0))
                            Sql.Where(New TField("A", _Fields.Suc_Tipo), OperadoresFiltros.Igual, New TValue(TTipo_Suc._Central))
                            Sql.Where(New TField("A", _Fields.Suc_Activo), OperadoresFiltros.Igual, New TValue(1))
                            ' Cadena_Id comes from the looked-up branch's Col, not from _Cols,
                            ' because it is not part of the key this instance was given.
                            Sql.Where(New TField("A", _Fields.Cadena_Id), OperadoresFiltros.Igual, New TValue(.Cadena_Id))

                            Sql.OrdenBy(New TField("A", _Fields.Suc_Nombre), TipoOrden.Ascendente)

                            If Sql.Open Then
                                ' _Eof is taken from the new result before the data set is
                                ' replaced, so an empty result leaves _Eof True with an empty
                                ' table in _Data.
                                _Eof = Sql.RowCount <= 0
                                Clear()
                                _Data.Tables.Add(Sql.Data)
                                _MsgError = ""
                            Else
                                Save_Msg(Me, Sql.MSG_Error, "List_x_Tipo_Traslado")
                                _MsgError = Sql.MSG_Error
                                Return False
                            End If

                        Case TTipo_Suc._Cadena
                            Sql.Selected(New TField("A", _Fields.Suc_Id, "Id"))
                            Sql.Selected(New TField("A", _Fields.Suc_Nombre, "Nombre"))

                            Sql.From(New TFrom(_Tabla, "A", True))
                            Sql.Where(New TField("A", _Fields.Emp_Id), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                            Sql.Where(New TField("A", _Fields.Suc_Id), OperadoresFiltros.Mayor, New TValue(0))
                            Sql.Where(New TField("A", _Fields.Cadena_Id), OperadoresFiltros.Igual, New TValue(.Cadena_Id))
                            Sql.Where(New TField("A", _Fields.Suc_Tipo), OperadoresFiltros.Igual, New TValue(TTipo_Suc._Cadena))
                            Sql.Where(New TField("A", _Fields.Suc_Activo), OperadoresFiltros.Igual, New TValue(1))

                            Sql.OrdenBy(New TField("A", _Fields.Suc_Nombre), TipoOrden.Ascendente)

                            If Sql.Open Then
                                _Eof = Sql.RowCount <= 0
                                Clear()
                                _Data.Tables.Add(Sql.Data)
                                _MsgError = ""
                            Else
                                Save_Msg(Me, Sql.MSG_Error, "List_x_Tipo_Traslado")
                                _MsgError = Sql.MSG_Error
                                Return False
                            End If

                        Case TTipo_Suc._Punto

                            Sql.Selected(New TField("A", _Fields.Suc_Id, "Id"))
                            Sql.Selected(New TField("A", _Fields.Suc_Nombre, "Nombre"))

                            Sql.From(New TFrom("Sucursal", "A", True))

                            Sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                            ' Matching on the caller's own Suc_Id limits the result to at most
                            ' that one row, and to none if the branch is inactive.
                            Sql.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                            Sql.Where(New TField("A", "Suc_Tipo"), OperadoresFiltros.Igual, New TValue(TTipo_Suc._Punto))
                            Sql.Where(New TField("A", "Suc_Activo"), OperadoresFiltros.Igual, New TValue(1))

                            If Sql.Open Then
                                _Eof = Sql.RowCount <= 0
                                Clear()
                                _Data.Tables.Add(Sql.Data)
                                _MsgError = ""
                            Else
                                Save_Msg(Me, Sql.MSG_Error, "List_x_Tipo_Traslado")
                                _MsgError = Sql.MSG_Error
                                Return False
                            End If

                    End Select
                End With

                Return True
            Else
                _MsgError = "La sucursal no existe"
            End If

            Return False

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

#End Region

#Region "Alertas"

    ''' <summary>
    ''' Lists active branches of company Param.Empresa visible to the user whose id is passed in
    ''' Param.Id, not _Usuario, with branch type and an Alerta_Activa text flag, ordered by company
    ''' and branch name.
    ''' </summary>
    Public Function ObtenerSucursalesXTipoSucursal(ByVal Param As ParamFilter) As Boolean
        Try
            ' Example: a branch with no row in LDCOM_Alerta_x_Sucursal has J.Suc_Id null, ISNULL
            ' turns it into 0 and the WHEN gives "False"; a branch with an alert row for Suc_Id 5
            ' falls to the default "True". The flag is text, not a boolean.
            Dim Alerta_Activa = New TCase(New TIsNull(New TField("J", "Suc_Id"), New TValue(0)), New TValue("True"), "Alerta_Activa")
            Alerta_Activa.AddWhen(New TValue(0), New TValue("False"))

            ' Although E is a left join, the WHERE filter on F needs E's columns to match, so
            ' companies without branches still drop out.
            Dim Sucursal = New TJoin(TTipoJoin.Left, "Sucursal", "E", True)
            Sucursal.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("E", "Emp_Id"))
            Sucursal.Where(New TField("E", "Suc_Id"), OperadoresFiltros.Mayor, New TValue(0))

            ' Left join: branches with no row in LDCOM_Alerta_x_Sucursal are still returned,
            ' with a null J.Suc_Id.
            Dim Alertas = New TJoin(TTipoJoin.Left, "LDCOM_Alerta_x_Sucursal", "J", True)
            Alertas.Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TField("J", "Emp_Id"))
            Alertas.Where(New TField("E", "Suc_Id"), OperadoresFiltros.Igual, New TField("J", "Suc_Id"))

            Dim Seg_Sucursal_x_Usuario = New TJoin(TTipoJoin.Left, "Seg_Sucursal_x_Usuario", "F", True)
            Seg_Sucursal_x_Usuario.Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TField("F", "Emp_Id"))
            Seg_Sucursal_x_Usuario.Where(New TField("E", "Suc_Id"), OperadoresFiltros.Igual, New TField("F", "Suc_Id"))

            ' Left join: branches whose TipoSucursal_Id has no Tipo_Sucursal row are still listed,
            ' with null type id and name.
            Dim TipoSucursal = New TJoin(TTipoJoin.Left, "Tipo_Sucursal", "H", True)
            TipoSucursal.Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TField("H", "Emp_Id"))
            TipoSucursal.Where(New TField("E", "TipoSucursal_Id"), OperadoresFiltros.Igual, New TField("H", "TipoSucursal_Id"))

            Dim Sql As New TQuery(_Transaccion.Conexion)
            With Sql
                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "Emp_Nombre"))
                .Selected(New TField("E", "Suc_Id"))
                .Selected(New TField("E", "Suc_Nombre"))
                .Selected(New TField("E", "Suc_CEDI"))
                .Selected(New TField("E", "Suc_Activo"))
                .Selected(New TField("H", "TipoSucursal_Id"))
                .Selected(New TField("H", "TipoSucursal_Nombre"))
                .Selected(Alerta_Activa)

                .From(New TFrom("Empresa", "A", True))
                .From(Sucursal)
                .From(Alertas)
                .From(Seg_Sucursal_x_Usuario)
                .From(TipoSucursal)

                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
                ' Filtering on F in the WHERE clause drops branches with no assignment row for
                ' this user, so the F left join behaves as an inner join.
                .Where(New TField("F", "Usuario_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
                .Where(New TField("E", "Suc_Activo"), OperadoresFiltros.Igual, New TValue(1))

                .OrdenBy(New TField("A", "Emp_Nombre"), TipoOrden.Ascendente)
                .OrdenBy(New TField("E", "Suc_Nombre"), TipoOrden.Ascendente)

                If .Open Then
                    _Eof = .RowCount <= 0
                    Clear()
                    _Data.Tables.Add(Sql.Data)
                    _MsgError = ""
                    _Cols.Initialize()

                    Return True
                Else
                    ' Routes an open failure into the Catch, which logs it under this method's
                    ' name.
                    Throw New Exception(Sql.MSG_Error)
                End If
            End With

        Catch ex As Exception
            Save_Msg(Me, ex.Message, "ObtenerSucursalesXTipoSucursal")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

#End Region


    ''' <summary>
    ''' Lists the same user-permitted branches as List_ALL, with the branch type name and phone
    ''' added and an optional zone filter; the rows go to _Data instead of being returned.
    ''' </summary>
    Public Function List_TipoSucursal(ByVal Param As ParamFilter) As Boolean
        Try
            Dim Sql As New TQuery(_Transaccion.Conexion)

            Sql.Selected(New TField("A", "Suc_Id", "Id"))
            Sql.Selected(New TField("A", "Suc_Nombre", "Nombre"))
            Sql.Selected(New TField("C", "TipoSucursal_Nombre", "TipoSucursal"))
            ' Consumers read these columns by their aliases, including the accented "Teléfono".
            Sql.Selected(New TField("A", "Suc_Telefono", "Teléfono"))

            Sql.From(New TFrom("Sucursal", "A", True))
            Sql.From(New TFrom("Seg_Sucursal_x_Usuario", "B", True))
            ' Tipo_Sucursal is joined through WHERE equalities, so, unlike the left join in the
            ' alerts query, a branch whose type has no matching row is left out.
            Sql.From(New TFrom("Tipo_Sucursal", "C", True))

            Sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            Sql.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Mayor, New TValue(0))
            Sql.Where(New TField("A", "Suc_Cedi"), OperadoresFiltros.Igual, New TValue(Param.EsCedi))

            Sql.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            Sql.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
            Sql.Where(New TField("B", "Usuario_Id"), OperadoresFiltros.Igual, New TValue(_Usuario.Usuario_Id))

            Sql.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            Sql.Where(New TField("C", "TipoSucursal_Id"), OperadoresFiltros.Igual, New TField("A", "TipoSucursal_Id"))

            If Param.TipoFiltro = TParam._Codigo Then
                Sql.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            ElseIf Param.TipoFiltro = TParam._Nombre Then
                Sql.Where(New TField("A", "Suc_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            End If

            ' An empty Zonas string skips the zone filter; otherwise the whole string is handed to
            ' TConjunto as the set for the En filter on Zona_Id.
            If Not Param.Zonas = "" Then
                Sql.Where(New TField("A", "Zona_Id"), OperadoresFiltros.En, New TConjunto(Param.Zonas))
            End If

            Sql.OrdenBy(New TField("A", "Suc_Nombre"), TipoOrden.Ascendente)

            If Sql.Open Then
                _Eof = Sql.RowCount <= 0
                Clear()
                _Data.Tables.Add(Sql.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                ' Open failures are logged under the name "List" and returned as False without
                ' throwing.
                Save_Msg(Me, Sql.MSG_Error, "List")
                _MsgError = Sql.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

End Class

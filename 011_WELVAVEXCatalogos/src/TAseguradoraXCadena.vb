' Maps the Aseguradora_x_Cadena table, which links an Aseguradora_Id, a Cadena_Id and a
' Cliente_Id, onto the TManagerTable insert, modify, remove and list pattern. Each method builds a
' statement with the TInsert, TUpdate, TDelete or TQuery builders and runs it on the inherited
' _Transaccion connection. The shared _Cols record supplies the key and filter values. After
' ListKey or ListKey_Cliente, _Cols also receives the loaded row. Failures are not thrown to
' callers: they are logged through Save_Msg, stored in _MsgError and reported as False (Nothing
' for Lista), so callers fill _Cols first and then read _Cols, _Data or _MsgError.
#Region "Imports"

Imports WELVAVEX.AccesoDatos

#End Region

Public Class TAseguradoraXCadena
    Inherits WELVAVEX.AccesoTablas.TManagerTable

    ''' <summary>
    ''' Single record buffer shared by every method: it is the input for Insert, Modify, Remove and
    ''' the lookups, and the output of Record_Load, so its contents change as a side effect of most
    ''' calls.
    ''' </summary>
    Private _Cols As New WELVAVEX.AccesoTablas.TRegAseguradoraXCadena

    ''' <summary>
    ''' Hands the connection to the base class; every statement below runs on _Transaccion.Conexion
    ''' rather than on pConexion directly.
    ''' </summary>
    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    Public Property Col() As WELVAVEX.AccesoTablas.TRegAseguradoraXCadena
        Get
            Col = _Cols
        End Get
        Set(ByVal value As WELVAVEX.AccesoTablas.TRegAseguradoraXCadena)
            _Cols = value
        End Set
    End Property

    Public Overrides Function Insert() As Boolean
        ' Any exception is caught here and turned into a False result with _MsgError set, so a
        ' caller must check the return value instead of relying on exceptions.
        Try
            Dim Sql As New TInsert(_Transaccion.Conexion)

            Sql.Table = "Aseguradora_x_Cadena"

            Sql.Into("Aseguradora_Id", New TValue(_Cols.Aseg_Id))
            Sql.Into("Cadena_Id", New TValue(_Cols.Cadena_Id))
            Sql.Into("Cliente_Id", New TValue(_Cols.Cliente_Id))
            Sql.Into("Usuario_Id", New TValue(_Cols.Usuario_Id))
            ' The update stamp comes from the local clock at insert time, not from any value held
            ' in _Cols.
            Sql.Into("Fec_Actualizacion", New TValue(Now))


            If Sql.Execute Then
                Dim Sql_Id As New TQuery(_Transaccion.Conexion)

                Sql_Id.Selected(New TField("@@IDENTITY"))
                If Sql_Id.Open Then
                    ' Only the new key is written back into _Cols; if this query fails the method
                    ' still returns True and _Cols.Id keeps its previous value.
                    _Cols.Id = Sql_Id.Data.Rows(0).Item(0)
                End If

                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Sql.MSG_Error, "Insert")
                _MsgError = Sql.MSG_Error
                Return False
            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    Public Overrides Function Modify() As Boolean
        Try
            Dim Sql As New TUpdate(_Transaccion.Conexion)

            Sql.Table = "Aseguradora_x_Cadena"

            ' The update targets the single row whose key equals _Cols.Id, so Id must be set, for
            ' example by ListKey or Insert, before calling.
            Sql.Where(New TField("Aseguradora_x_Cadena_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Id))

            If Sql.Execute Then
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Sql.MSG_Error, "Modify")
                _MsgError = Sql.MSG_Error
                Return False
            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    Public Overrides Function Remove() As Boolean
        Try
            Dim Sql As New TDelete(_Transaccion.Conexion)

            Sql.Table = "Aseguradora_x_Cadena"

            ' Deletes by key only; with _Cols.Id not yet loaded, the filter uses whatever Id value
            ' _Cols currently holds.
            Sql.Where(New TField("Aseguradora_x_Cadena_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Id))

            If Sql.Execute Then
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Sql.MSG_Error, "Remove")
                _MsgError = Sql.MSG_Error
                Return False
            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    Public Overrides Function ListKey() As Boolean
        Try
            Dim Sql As New TQuery(_Transaccion.Conexion)

            Sql.Selected(New TField("A", "Aseguradora_x_Cadena_Id"))
            Sql.Selected(New TField("A", "Aseguradora_Id"))
            Sql.Selected(New TField("A", "Cadena_Id"))
            Sql.Selected(New TField("A", "Cliente_Id"))
            Sql.Selected(New TField("A", "Usuario_Id"))

            Sql.From(New TFrom("Aseguradora_x_Cadena", "A", True))

            ' Looks up one row by primary key taken from _Cols.Id.
            Sql.Where(New TField("Aseguradora_x_Cadena_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Id))

            If Sql.Open Then
                If Sql.RowCount > 0 Then
                    _Eof = False
                    ' Clear runs before the new table is added so that _Data.Tables(0), which
                    ' Record_Load reads, is this query's result.
                    Clear()
                    _Data.Tables.Add(Sql.Data)
                    Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    ' On a missing key the buffer is reset, so stale values from an earlier load
                    ' cannot be mistaken for a match.
                    _Cols.Initialize()
                    Return False
                End If
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Sql.MSG_Error, "ListKey")
                _MsgError = Sql.MSG_Error
                Return False
            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    Public Overrides Function List(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
        Try
            Dim Sql As New TQuery(_Transaccion.Conexion)

            ' Columns are aliased here (the key becomes "Id"), so these rows do not match the
            ' column names Record_Load reads; List therefore leaves _Cols empty instead of loading
            ' a row.
            Sql.Selected(New TField("A", "Aseguradora_x_Cadena_Id", "Id"))
            Sql.Selected(New TField("A", "Aseguradora_Id", "Aseguradora_Id"))
            Sql.Selected(New TField("A", "Cadena_Id", "Cadena_Id"))
            Sql.Selected(New TField("A", "Usuario_Id", "Usuario_Id"))
            Sql.Selected(New TField("A", "Cliente_Id", "Cliente_Id"))

            Sql.From(New TFrom("Aseguradora_x_Cadena", "A", True))

            ' The filter value comes from _Cols.Aseg_Id, not from Param, so set Aseg_Id before
            ' calling.
            Sql.Where(New TField("Aseguradora_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Aseg_Id))

            Sql.OrdenBy(New TField("A", "Aseguradora_x_Cadena_Id"), TipoOrden.Ascendente)

            If Sql.Open Then
                ' An empty result is still a success: the method returns True and signals no rows
                ' through _Eof alone.
                _Eof = (Sql.RowCount <= 0)
                Clear()
                _Data.Tables.Add(Sql.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Sql.MSG_Error, "List")
                _MsgError = Sql.MSG_Error
                Return False
            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Same query as List but returns detached records. It filters on Param.Id and leaves _Data and
    ''' _Cols untouched.
    ''' </summary>
    Public Function Lista(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As List(Of WELVAVEX.AccesoTablas.TRegAseguradoraXCadena)
        Try
            Dim Sql As New TQuery(_Transaccion.Conexion)

            Dim oListaReg As New List(Of WELVAVEX.AccesoTablas.TRegAseguradoraXCadena)

            Sql.Selected(New TField("A", "Aseguradora_x_Cadena_Id", "Id"))
            Sql.Selected(New TField("A", "Aseguradora_Id", "Aseguradora_Id"))
            Sql.Selected(New TField("A", "Cadena_Id", "Cadena_Id"))
            Sql.Selected(New TField("A", "Usuario_Id", "Usuario_Id"))
            Sql.Selected(New TField("A", "Cliente_Id", "Cliente_Id"))

            Sql.From(New TFrom("Aseguradora_x_Cadena", "A", True))

            Sql.Where(New TField("Aseguradora_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))

            Sql.OrdenBy(New TField("A", "Aseguradora_x_Cadena_Id"), TipoOrden.Ascendente)

            If Sql.Open Then
                ' Each DataRow is read by the aliased names set above, so renaming an alias
                ' requires the matching change here.
                oListaReg = (From A In Sql.Data.Rows Select New WELVAVEX.AccesoTablas.TRegAseguradoraXCadena With _
                                        {
                                     .Id = A("Id"),
                                     .Aseg_Id = A("Aseguradora_Id"),
                                     .Cadena_Id = A("Cadena_Id"),
                                     .Usuario_Id = A("Usuario_Id"),
                                     .Cliente_Id = A("Cliente_Id")
                                        }).ToList
            Else
                ' Thrown so the single Catch below handles the failure; the caller then gets
                ' Nothing, while a query with no matching rows yields an empty list.
                Throw New Exception(Sql.MSG_Error)
            End If
            Return oListaReg

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reports whether a row already exists with the same Cadena_Id, Cliente_Id and Aseguradora_Id
    ''' as the values in _Cols.
    ''' </summary>
    Public Function ExisteCadenaAsociada() As Boolean
        Try
            Dim Sql As New TQuery(_Transaccion.Conexion)

            Sql.Selected(New TField("A", "Aseguradora_x_Cadena_Id"))

            Sql.From(New TFrom("Aseguradora_x_Cadena", "A", True))

            Sql.Where(New TField("Cadena_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Cadena_Id))
            Sql.Where(New TField("Cliente_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Cliente_Id))
            Sql.Where(New TField("Aseguradora_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Aseg_Id))

            ' False is returned both for "no match" and for a failed query; only in the failure
            ' case is _MsgError set here.
            If Sql.Open Then
                If Sql.RowCount > 0 Then
                    Return True
                Else
                    Return False
                End If
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Sql.MSG_Error, "ExisteCadenaAsociada")
                _MsgError = Sql.MSG_Error
                Return False
            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads the first row matching _Cols.Aseg_Id and _Cols.Cadena_Id into _Cols. Cliente_Id is
    ''' selected but not used as a filter.
    ''' </summary>
    Public Function ListKey_Cliente() As Boolean
        Try
            Dim Sql As New TQuery(_Transaccion.Conexion)

            Sql.Selected(New TField("A", "Aseguradora_x_Cadena_Id"))
            Sql.Selected(New TField("A", "Aseguradora_Id"))
            Sql.Selected(New TField("A", "Cadena_Id"))
            Sql.Selected(New TField("A", "Cliente_Id"))
            Sql.Selected(New TField("A", "Usuario_Id"))

            Sql.From(New TFrom("Aseguradora_x_Cadena", "A", True))

            Sql.Where(New TField("Aseguradora_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Aseg_Id))
            Sql.Where(New TField("Cadena_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Cadena_Id))

            If Sql.Open Then
                If Sql.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    _Data.Tables.Add(Sql.Data)
                    Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                ' Routed through the Catch, which logs under this method's name instead of
                ' ex.Source.
                Throw New Exception(Sql.MSG_Error)
            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "ListKey_Cliente")
            _MsgError = ex.Message
            Return False
        End Try

    End Function


    Protected Overrides Function GetNext_Identity() As Long
        Return 0
    End Function

    ''' <summary>
    ''' Precondition: _Data.Tables(0) exists and has at least one row with the unaliased column
    ''' names. ListKey and ListKey_Cliente guarantee this by checking RowCount before calling.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()

        With _Data.Tables(0).Rows(0)
            _Cols.Id = .Item("Aseguradora_x_Cadena_Id")
            _Cols.Aseg_Id = .Item("Aseguradora_Id")
            _Cols.Cadena_Id = .Item("Cadena_Id")
            _Cols.Cliente_Id = .Item("Cliente_Id")
            ' A NULL Usuario_Id becomes 0, so a stored NULL reads back as _Cols.Usuario_Id = 0;
            ' IIf evaluates both branches, which is harmless here because reading a DBNull item
            ' does not throw.
            _Cols.Usuario_Id = IIf(Not IsDBNull(.Item("Usuario_Id")), .Item("Usuario_Id"), 0)
        End With
    End Sub

End Class

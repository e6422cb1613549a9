' Reads and writes rows of the Convenio_x_Cadena table using the TInsert, TUpdate, TDelete and
' TQuery builders, each created on the connection of the inherited _Transaccion. The Col record is
' the shared state. Callers fill its fields before calling Insert, Modify, Remove or a lookup, and
' the lookups write results back into it through Record_Load. Query results go into the inherited
' _Data set, and Record_Load reads the first table of that set. The public methods catch failures,
' pass them to Save_Msg, keep the text in _MsgError and report them through their return value.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES

Public Class TConvenioXCadena
    Inherits TManagerTable

    ''' <summary>
    ''' Current record. Insert, Modify, Remove and the lookups take their keys from it, so it must
    ''' be filled before those calls. The Col setter replaces the whole object.
    ''' </summary>
    Private _Cols As New TRegConvenioXCadena
    Sub New(pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub
    Public Property Col() As TRegConvenioXCadena
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegConvenioXCadena)
            _Cols = value
        End Set
    End Property
    ''' <summary>
    ''' Writes four id columns from Col and stamps Convenio_Fec_Actualizacion with the local clock.
    ''' Convenio_x_Cadena_Id is not sent, so the database assigns it. On success the new identity is
    ''' read back into Col.Id, so a later Modify or Remove targets the inserted row.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            Dim Oinsert As New TInsert(_Transaccion.Conexion)
            Oinsert.Table = "Convenio_x_Cadena"
            Oinsert.Into("Convenio_Id", New TValue(_Cols.Convenio_Id))
            Oinsert.Into("Cadena_Id", New TValue(_Cols.Cadena_Id))
            Oinsert.Into("Cliente_Id", New TValue(_Cols.Cliente_Id))
            Oinsert.Into("Usuario_Id", New TValue(_Cols.Usuario_Id))
            Oinsert.Into("Convenio_Fec_Actualizacion", New TValue(Now))

            If Oinsert.Execute Then
                Dim oQuery As New TQuery(_Transaccion.Conexion)
                oQuery.Selected(New TField("@@IDENTITY"))
                If oQuery.Open() Then
                    ' @@IDENTITY returns this connection's latest identity value. Insert still
                    ' returns True if this lookup fails, and Id then keeps its previous value.
                    _Cols.Id = oQuery.Data.Rows(0)(0)
                End If

                Return True
            Else
                Save_Msg(Me, Oinsert.MSG_Error, "Insert")
                _MsgError = Oinsert.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False

        End Try
    End Function
    ''' <summary>
    ''' Rewrites the four id columns and the update stamp of the row whose Convenio_x_Cadena_Id
    ''' equals Col.Id, so Col.Id must come from Insert or a lookup. As far as this code checks, the
    ''' result is True whenever Execute succeeds, whether or not any row matched.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim oUpdate As New TUpdate(_Transaccion.Conexion)
            oUpdate.Table = "Convenio_x_Cadena"
            oUpdate.SetValue("Convenio_Id", New TValue(_Cols.Convenio_Id))
            oUpdate.SetValue("Cadena_Id", New TValue(_Cols.Cadena_Id))
            oUpdate.SetValue("Cliente_Id", New TValue(_Cols.Cliente_Id))
            oUpdate.SetValue("Usuario_Id", New TValue(_Cols.Usuario_Id))
            oUpdate.SetValue("Convenio_Fec_Actualizacion", New TValue(Now))

            oUpdate.Where(New TField("Convenio_x_Cadena_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Id))

            If oUpdate.Execute Then
                Return True
            Else
                Save_Msg(Me, oUpdate.MSG_Error, "Modify")
                _MsgError = oUpdate.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Deletes the row keyed by Col.Id. Col itself is not cleared, so its fields still hold the
    ''' removed values afterwards.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim oDelete As New TDelete(_Transaccion.Conexion)
            oDelete.Table = "Convenio_x_Cadena"
            oDelete.Where(New TField("Convenio_x_Cadena_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Id))
            If oDelete.Execute Then
                Return True
            Else
                Save_Msg(Me, oDelete.MSG_Error, "Remove")
                _MsgError = oDelete.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Loads the row whose key is Col.Id. On a hit the result replaces _Data and Record_Load copies
    ''' it into Col. On no match, Col is reset, _Eof is set and False is returned with "No hay
    ''' datos" in _MsgError, which is how callers tell a miss from a query failure.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim oSelect As New TQuery(_Transaccion.Conexion)
            oSelect.Selected(New TField("A", "Convenio_x_Cadena_Id"))
            oSelect.Selected(New TField("A", "Convenio_Id"))
            oSelect.Selected(New TField("A", "Cadena_Id"))
            oSelect.Selected(New TField("A", "Cliente_Id"))
            oSelect.Selected(New TField("A", "Usuario_Id"))
            oSelect.From(New TFrom("Convenio_x_Cadena", "A", True))
            oSelect.Where(New TField("Convenio_x_Cadena_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Id))

            If oSelect.Open() Then

                If oSelect.RowCount > 0 Then
                    _Eof = False
                    ' Clear runs before the add so that _Data holds only this result and Tables(0)
                    ' in Record_Load is this query.
                    Clear()
                    _Data.Tables.Add(oSelect.Data)
                    Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Save_Msg(Me, oSelect.MSG_Error, "ListKey")
                _MsgError = oSelect.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Fills _Data with every row for Col.Convenio_Id, ordered by key; the Param argument is not
    ''' read. An empty result still returns True, with _Eof True. The columns are aliased (Id,
    ''' Convenio_Id, and so on) and Col is reset rather than loaded, so callers read the rows from
    ''' _Data.
    ''' </summary>
    Public Overrides Function List(Param As ParamFilter) As Boolean
        Try
            Dim oSelect As New TQuery(_Transaccion.Conexion)

            oSelect.Selected(New TField("A", "Convenio_x_Cadena_Id", "Id"))
            oSelect.Selected(New TField("A", "Convenio_Id", "Convenio_Id"))
            oSelect.Selected(New TField("A", "Cadena_Id", "Cadena_Id"))
            oSelect.Selected(New TField("A", "Usuario_Id", "Usuario_Id"))
            oSelect.Selected(New TField("A", "Cliente_Id", "Cliente_Id"))

            oSelect.From(New TFrom("Convenio_x_Cadena", "A", True))

            oSelect.Where(New TField("Convenio_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Convenio_Id))

            oSelect.OrdenBy(New TField("A", "Convenio_x_Cadena_Id"), TipoOrden.Ascendente)

            If oSelect.Open Then
                _Eof = oSelect.RowCount <= 0
                Clear()
                _Data.Tables.Add(oSelect.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, oSelect.MSG_Error, "List")
                _MsgError = oSelect.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Runs the same query as List, but filtered by Param.Id, and returns the rows as new records
    ''' instead of storing them; Col and _Data are untouched. No rows gives an empty list. A failed
    ''' query is thrown into the Catch and yields Nothing, so callers must check for Nothing before
    ''' using the result.
    ''' </summary>
    Public Function Lista(ByVal Param As ParamFilter) As List(Of TRegConvenioXCadena)

        Try
            Dim oSelect As New TQuery(_Transaccion.Conexion)
            Dim aListado As New List(Of TRegConvenioXCadena)
            oSelect.Selected(New TField("A", "Convenio_x_Cadena_Id", "Id"))
            oSelect.Selected(New TField("A", "Convenio_Id", "Convenio_Id"))
            oSelect.Selected(New TField("A", "Cadena_Id", "Cadena_Id"))
            oSelect.Selected(New TField("A", "Usuario_Id", "Usuario_Id"))
            oSelect.Selected(New TField("A", "Cliente_Id", "Cliente_Id"))

            oSelect.From(New TFrom("Convenio_x_Cadena", "A", True))

            ' The filter comes from the argument here, unlike List, which filters on
            ' Col.Convenio_Id.
            oSelect.Where(New TField("Convenio_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))

            oSelect.OrdenBy(New TField("A", "Convenio_x_Cadena_Id"), TipoOrden.Ascendente)

            If oSelect.Open Then
                aListado = (From A In oSelect.Data.Rows
                                 Select New TRegConvenioXCadena With {
                                     .Id = A("Id"),
                                     .Convenio_Id = A("Convenio_Id"),
                                     .Cadena_Id = A("Cadena_Id"),
                                     .Usuario_Id = A("Usuario_Id"),
                                     .Cliente_Id = A("Cliente_Id")
                                                             }).ToList()
            Else
                Throw New Exception(oSelect.MSG_Error)
            End If

            Return aListado
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try


    End Function
    ''' <summary>
    ''' Returns True when at least one row has the same Cadena_Id, Cliente_Id and Convenio_Id as
    ''' Col, which shows whether Insert would add a row with those three values again. It loads
    ''' nothing into Col or _Data. A failed query also returns False, with the error kept in
    ''' _MsgError.
    ''' </summary>
    Public Function ExisteCadenaAsociada() As Boolean
        Try
            Dim oSelect As New TQuery(_Transaccion.Conexion)


            oSelect.Selected(New TField("A", "Convenio_x_Cadena_Id"))
            oSelect.From(New TFrom("Convenio_x_Cadena", "A", True))

            oSelect.Where(New TField("Cadena_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Cadena_Id))
            oSelect.Where(New TField("Cliente_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Cliente_Id))
            oSelect.Where(New TField("Convenio_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Convenio_Id))

            If oSelect.Open Then
                If oSelect.RowCount > 0 Then
                    Return True
                Else
                    Return False
                End If
            Else
                Save_Msg(Me, oSelect.MSG_Error, "ExisteCadenaAsociada")
                _MsgError = oSelect.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Works like ListKey but finds the row by Col.Convenio_Id and Col.Cadena_Id instead of by Id.
    ''' If several rows match, Record_Load takes only the first one returned, and no order is set.
    ''' </summary>
    Public Function ListKey_Cliente() As Boolean
        Try
            Dim oSelect As New TQuery(_Transaccion.Conexion)
            oSelect.Selected(New TField("A", "Convenio_x_Cadena_Id"))
            oSelect.Selected(New TField("A", "Convenio_Id"))
            oSelect.Selected(New TField("A", "Cadena_Id"))
            oSelect.Selected(New TField("A", "Cliente_Id"))
            oSelect.Selected(New TField("A", "Usuario_Id"))
            oSelect.From(New TFrom("Convenio_x_Cadena", "A", True))
            oSelect.Where(New TField("Convenio_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Convenio_Id))
            oSelect.Where(New TField("Cadena_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Cadena_Id))
            If oSelect.Open() Then

                If oSelect.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    _Data.Tables.Add(oSelect.Data)
                    Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                ' The query error is thrown to the Catch below so that it is recorded under this
                ' method's name.
                Throw New Exception(oSelect.MSG_Error)
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "ListKey_Cliente")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns 0, since Nothing converts to the Long default. New keys come from the identity read
    ''' in Insert instead.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Return Nothing
    End Function
    ''' <summary>
    ''' Copies the first row of the first table in _Data into Col, so a non-empty table must have
    ''' been added first, as ListKey and ListKey_Cliente do. It expects the unaliased column names
    ''' those two select. Initialize runs first so that no field keeps a value from an earlier
    ''' record.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Id = .Item("Convenio_x_Cadena_Id")
            _Cols.Convenio_Id = .Item("Convenio_Id")
            _Cols.Cadena_Id = .Item("Cadena_Id")
            _Cols.Cliente_Id = .Item("Cliente_Id")
            ' Usuario_Id is the only column checked for DBNull here. A null becomes 0, while a
            ' null in any other column goes to its property assignment unchanged.
            _Cols.Usuario_Id = IIf(Not IsDBNull(.Item("Usuario_Id")), .Item("Usuario_Id"), 0)
        End With
    End Sub
End Class

' Maps rows of the Cliente_Tarjeta table (cards linked to a company and a client) onto the record
' held in _Cols, and writes them back through the TInsert, TUpdate, TDelete and TQuery builders on
' the inherited transaction's connection. Insert, Modify, Remove and ListKey act on the one row
' keyed by Emp_Id, Cliente_Id and Tarjeta_Detalle_Id in _Cols, so callers fill those fields first.
' List and Lista read all cards of one client, joined with the Tarjeta table. Asociar_Tarjetas
' syncs a client's cards from two tables already placed in _Data: it deletes the cards of table 1,
' then inserts or updates each card of table 0. Failures are logged with Save_Msg and kept in
' _MsgError, and the method returns False or Nothing instead of throwing.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES.Metodos
Public Class TClienteTarjeta
    Inherits TManagerTable

    ''' <summary>
    ''' Current record shared by every method: writes and key lookups read its fields, while
    ''' ListKey, List, Record_Load, Existe_Tarjeta_Asociada and Asociar_Tarjetas overwrite them.
    ''' </summary>
    Private _Cols As TRegClienteTarjeta

#Region " CONSTRUCTORES "
    Public Sub New(ByVal pConexion As WELVAVEX.AccesoDatos.Acceso_Generico)
        MyBase.New(pConexion)
        _Cols = New TRegClienteTarjeta
    End Sub
#End Region

#Region " PROPERTYS "
    ''' <summary>
    ''' Setting Col replaces the record that the next Insert, Modify, Remove or ListKey will use as
    ''' its values and key.
    ''' </summary>
    Public Property Col() As TRegClienteTarjeta
        Get
            Return _Cols
        End Get
        Set(ByVal Value As TRegClienteTarjeta)
            _Cols = Value
        End Set
    End Property
#End Region

#Region " METODOS "
    Public Overrides Function Insert() As Boolean
        Try
            Dim _Insert As New TInsert(_Transaccion.Conexion)

            ' The detail id is always computed here, so any Tarjeta_Detalle_Id the caller set is
            ' overwritten; for example, if the client already has ids 1, 2 and 5, the new row gets
            ' 6. If GetNext_Identity throws, the Catch below returns False with its message.
            _Cols.Tarjeta_Detalle_Id = GetNext_Identity()

            _Insert.Table = "Cliente_Tarjeta"
            _Insert.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            _Insert.Into("Cliente_Id", New TValue(_Cols.Cliente_Id))
            _Insert.Into("Tarjeta_Detalle_Id", New TValue(_Cols.Tarjeta_Detalle_Id))
            _Insert.Into("Tarjeta_Id", New TValue(_Cols.Tarjeta_Id))
            ' The record's property names differ from the columns (Nombre to Tarjeta_Nombre,
            ' Numero to Tarjeta_Numero, and so on); Modify, ListKey and Record_Load use the same
            ' mapping.
            _Insert.Into("Tarjeta_Nombre", New TValue(_Cols.Nombre))
            _Insert.Into("Tarjeta_Numero", New TValue(_Cols.Numero))
            _Insert.Into("Tarjeta_Vence", New TValue(_Cols.Vence))
            _Insert.Into("Tarjeta_Codigo", New TValue(_Cols.Codigo))
            _Insert.Into("Tarjeta_Fec_Ult_Actualizacion", New TValue(_Cols.Fec_Ult_Actualizacion))

            If _Insert.Execute Then
                Return True
            Else
                ' The failure is both logged under the method name and kept in _MsgError, so the
                ' caller can read the reason after getting False.
                Save_Msg(Me, _Insert.MSG_Error, "Insert")
                _MsgError = _Insert.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Insert")
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    Public Overrides Function Modify() As Boolean
        Try
            Dim _Update As New TUpdate(_Transaccion.Conexion)

            _Update.Table = "Cliente_Tarjeta"
            ' The three key columns appear only in the Where below, so an update can change which
            ' Tarjeta_Id a row points to but never moves it to another company, client or detail
            ' id.
            _Update.SetValue("Tarjeta_Id", New TValue(_Cols.Tarjeta_Id))
            _Update.SetValue("Tarjeta_Nombre", New TValue(_Cols.Nombre))
            _Update.SetValue("Tarjeta_Numero", New TValue(_Cols.Numero))
            _Update.SetValue("Tarjeta_Vence", New TValue(_Cols.Vence))
            _Update.SetValue("Tarjeta_Codigo", New TValue(_Cols.Codigo))
            _Update.SetValue("Tarjeta_Fec_Ult_Actualizacion", New TValue(_Cols.Fec_Ult_Actualizacion))

            _Update.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            _Update.Where(New TField("Cliente_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Cliente_Id))
            _Update.Where(New TField("Tarjeta_Detalle_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Tarjeta_Detalle_Id))

            If _Update.Execute Then
                Return True
            Else
                Save_Msg(Me, _Update.MSG_Error, "Update")
                _MsgError = _Update.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Update")
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    Public Overrides Function Remove() As Boolean
        Try
            Dim _Delete As New TDelete(_Transaccion.Conexion)

            _Delete.Table = "Cliente_Tarjeta"

            ' The full three-part key is used, so only the single card row identified by _Cols is
            ' targeted.
            _Delete.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            _Delete.Where(New TField("Cliente_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Cliente_Id))
            _Delete.Where(New TField("Tarjeta_Detalle_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Tarjeta_Detalle_Id))

            If _Delete.Execute Then
                Return True
            Else
                Save_Msg(Me, _Delete.MSG_Error, "Remove")
                _MsgError = _Delete.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Remove")
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Loads one row by its full key into _Data and, through Record_Load, into _Cols.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim _Query As New TQuery(_Transaccion.Conexion)

            _Query.Selected(New TField("A", "Emp_Id"))
            _Query.Selected(New TField("A", "Cliente_Id"))
            _Query.Selected(New TField("A", "Tarjeta_Detalle_Id"))
            _Query.Selected(New TField("A", "Tarjeta_Id"))
            _Query.Selected(New TField("A", "Tarjeta_Nombre"))
            _Query.Selected(New TField("A", "Tarjeta_Numero"))
            _Query.Selected(New TField("A", "Tarjeta_Vence"))
            _Query.Selected(New TField("A", "Tarjeta_Codigo"))
            _Query.Selected(New TField("A", "Tarjeta_Fec_Ult_Actualizacion"))

            _Query.From(New TFrom("Cliente_Tarjeta", "A", True))

            _Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            _Query.Where(New TField("A", "Cliente_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Cliente_Id))
            _Query.Where(New TField("A", "Tarjeta_Detalle_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Tarjeta_Detalle_Id))

            If _Query.Open Then
                If _Query.RowCount > 0 Then
                    _Eof = False
                    ' Clear runs before the new table is added, so the result becomes table 0,
                    ' which is the table Record_Load reads.
                    Clear()
                    _Data.Tables.Add(_Query.Data)
                    Record_Load()
                    Return True
                Else
                    ' An empty result is reported as False, like a failure, but only this branch
                    ' sets _Eof and resets _Cols; callers tell "not found" apart by _Eof or the
                    ' "No hay datos" message.
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                ' On a query failure _Data, _Eof and _Cols keep their previous contents.
                Save_Msg(Me, _Query.MSG_Error, "ListKey")
                _MsgError = _Query.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, "ListKey")
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    Public Overrides Function List(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
        Try
            Dim _Query As New TQuery(_Transaccion.Conexion)

            ' The CASE tests ISNULL(B.Tarjeta_Nombre, '') and, through the AddWhen below, shows a
            ' null or empty name from Tarjeta as "Indefinido"; the column comes back named Tipo.
            Dim oCase As New TCase(New TIsNull(New TField("B", "Tarjeta_Nombre"), New TValue("")), New TField("B", "Tarjeta_Nombre"), "Tipo")
            oCase.AddWhen(New TValue(""), New TValue("Indefinido"))

            ' Inner join on company and Tarjeta_Id, so a client card whose Tarjeta_Id has no
            ' Tarjeta row for the same company is left out of the list.
            Dim oJoin As New TJoin(TTipoJoin.Inner, "Tarjeta", "B", True)
            oJoin.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            oJoin.Where(New TField("B", "Tarjeta_Id"), OperadoresFiltros.Igual, New TField("A", "Tarjeta_Id"))


            ' Campos a Extraer del Select
            _Query.Selected(oCase)
            ' These aliases, accents included, are the column names of the result; Lista reads its
            ' rows back by exactly these names.
            _Query.Selected(New TField("A", "Tarjeta_Nombre", "Nombre"))
            _Query.Selected(New TField("A", "Tarjeta_Numero", "Número"))
            _Query.Selected(New TField("A", "Tarjeta_Vence", "Vence"))
            _Query.Selected(New TField("A", "Tarjeta_Codigo", "Código"))
            _Query.Selected(New TField("A", "Tarjeta_Detalle_Id", "Detalle_Id"))


            ' Tablas a Extraer
            _Query.From(New TFrom("Cliente_Tarjeta", "A", True))
            _Query.From(oJoin)

            ' Filtros de Busqueda
            _Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            _Query.Where(New TField("A", "Cliente_Id"), OperadoresFiltros.Igual, New TValue(Param.Cliente))

            If _Query.Open Then
                ' List returns True even with no rows; emptiness is signalled only through _Eof.
                _Eof = _Query.RowCount <= 0
                Clear()
                _Data.Tables.Add(_Query.Data)
                _MsgError = ""
                ' The record is reset because the listed rows are not loaded into _Cols, so _Cols
                ' no longer describes any particular card after a List.
                _Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, _Query.MSG_Error, "List")
                _MsgError = _Query.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "List")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs the same query as List but returns typed records instead of filling _Data, leaving
    ''' _Data and _Eof untouched. Only the six selected values are set on each record; the others
    ''' keep the defaults of a new TRegClienteTarjeta. An empty result gives an empty list, a
    ''' failure gives Nothing.
    ''' </summary>
    Public Function Lista(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As List(Of TRegClienteTarjeta)
        Try
            Dim _Query As New TQuery(_Transaccion.Conexion)
            Dim oLista As New List(Of TRegClienteTarjeta)
            Dim oCase As New TCase(New TIsNull(New TField("B", "Tarjeta_Nombre"), New TValue("")), New TField("B", "Tarjeta_Nombre"), "Tipo")
            oCase.AddWhen(New TValue(""), New TValue("Indefinido"))

            Dim oJoin As New TJoin(TTipoJoin.Inner, "Tarjeta", "B", True)
            oJoin.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            oJoin.Where(New TField("B", "Tarjeta_Id"), OperadoresFiltros.Igual, New TField("A", "Tarjeta_Id"))


            ' Campos a Extraer del Select
            _Query.Selected(oCase)
            _Query.Selected(New TField("A", "Tarjeta_Nombre", "Nombre"))
            _Query.Selected(New TField("A", "Tarjeta_Numero", "Número"))
            _Query.Selected(New TField("A", "Tarjeta_Vence", "Vence"))
            _Query.Selected(New TField("A", "Tarjeta_Codigo", "Código"))
            _Query.Selected(New TField("A", "Tarjeta_Detalle_Id", "Detalle_Id"))


            ' Tablas a Extraer
            _Query.From(New TFrom("Cliente_Tarjeta", "A", True))
            _Query.From(oJoin)

            ' Filtros de Busqueda
            _Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            _Query.Where(New TField("A", "Cliente_Id"), OperadoresFiltros.Igual, New TValue(Param.Cliente))

            If _Query.Open Then
                ' Rows are cast to Object and indexed late-bound by the alias names chosen in the
                ' Select above.
                oLista = (From A In _Query.Data.Rows.Cast(Of Object)
                         Select New TRegClienteTarjeta With {
                                         .Nombre = A("Nombre"),
                                         .Numero = A("Número"),
                                         .Vence = A("Vence"),
                                         .Codigo = A("Código"),
                                         .Tarjeta_Detalle_Id = A("Detalle_Id"),
                                         .Tipo = A("Tipo")
                                         }).ToList
            Else
                ' Throwing sends the failure to the Catch, so it follows the same
                ' log-and-return-Nothing path as any other exception, logged under ex.Source.
                Throw New Exception(_Query.MSG_Error)
            End If
            Return oLista
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Precondition: _Data holds at least two tables, table 0 with the cards to keep and table 1
    ''' with the cards to remove, both carrying Emp_Id, Cliente_Id, Tarjeta_Id and Tarjeta_Numero.
    ''' If table 1 is missing, the exception is caught and False is returned.
    ''' </summary>
    Public Function Asociar_Tarjetas() As Boolean
        Dim rowTarjeta As DataRow

        Try
            ' Company and client come from the first row of table 0, or else of table 1; if both
            ' are empty, _Cols keeps the keys it already had, and those keys drive every insert
            ' and update below.
            If _Data.Tables(0).Rows.Count > 0 Then
                _Cols.Emp_Id = _Data.Tables(0).Rows(0)("Emp_Id")
                _Cols.Cliente_Id = _Data.Tables(0).Rows(0)("Cliente_Id")
            ElseIf _Data.Tables(1).Rows.Count > 0 Then
                _Cols.Emp_Id = _Data.Tables(1).Rows(0)("Emp_Id")
                _Cols.Cliente_Id = _Data.Tables(1).Rows(0)("Cliente_Id")
            End If

            ' Deletions run before the upserts, so a card listed in both tables is deleted and
            ' then inserted again with a freshly computed detail id.
            If Eliminar_Tarjetas_Excluidas() Then
                rowTarjeta = Nothing
                For Each rowTarjeta In _Data.Tables(0).Rows
                    _Cols.Tarjeta_Id = rowTarjeta("Tarjeta_Id")
                    _Cols.Nombre = rowTarjeta("Tarjeta_Nombre")
                    _Cols.Numero = rowTarjeta("Tarjeta_Numero")
                    _Cols.Vence = rowTarjeta("Tarjeta_Vence")
                    _Cols.Codigo = rowTarjeta("Tarjeta_Codigo")
                    ' Every card saved in this pass gets the same kind of timestamp, the current
                    ' local time, whether it is inserted or updated.
                    _Cols.Fec_Ult_Actualizacion = Now

                    ' Processing stops at the first failing card; the deletions and saves already
                    ' done are not undone here, so whether they persist depends on how the caller
                    ' ends _Transaccion.
                    If Not Asociar_Nuevas_Tarjetas() Then
                        Return False
                    End If
                Next

                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Reads only the first row of table 0, so callers must first ensure it exists, as ListKey does
    ''' through its RowCount check.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        Dim Row As DataRow
        _Cols.Initialize()
        Row = _Data.Tables(0).Rows(0)
        _Cols.Emp_Id = Row("Emp_Id")
        _Cols.Cliente_Id = Row("Cliente_Id")
        _Cols.Tarjeta_Detalle_Id = Row("Tarjeta_Detalle_Id")
        _Cols.Tarjeta_Id = Row("Tarjeta_Id")
        _Cols.Nombre = Row("Tarjeta_Nombre")
        _Cols.Numero = Row("Tarjeta_Numero")
        _Cols.Vence = Row("Tarjeta_Vence")
        _Cols.Codigo = Row("Tarjeta_Codigo")
        _Cols.Fec_Ult_Actualizacion = Row("Tarjeta_Fec_Ult_Actualizacion")
        Row = Nothing
    End Sub
    ''' <summary>
    ''' Next detail id is MAX(Tarjeta_Detalle_Id) + 1 within the company and client in _Cols, so
    ''' those must be set first. With no rows the aggregate is null and 1 is returned; a maximum of
    ''' 4 gives 5. A query failure is thrown rather than returned, which Insert's Catch turns into
    ''' False.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim _Query As New TQuery(_Transaccion.Conexion)
        _Query.Selected(New TMax(New TField("A", "Tarjeta_Detalle_Id"), "Maximo"))
        _Query.From(New TFrom("Cliente_Tarjeta", "A", True))
        _Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
        _Query.Where(New TField("A", "Cliente_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Cliente_Id))
        If _Query.Open Then
            If IsDBNull(_Query.Data.Rows(0)("Maximo")) Then
                Return 1
            Else
                Return (_Query.Data.Rows(0)("Maximo") + 1)
            End If
        Else
            Throw New Exception(_Query.MSG_Error)
        End If
    End Function
    ''' <summary>
    ''' A card counts as already linked when company, client, Tarjeta_Id and Tarjeta_Numero all
    ''' match. On a match the found detail id is copied into _Cols so that Modify updates that
    ''' existing row. A query failure also returns False, so the caller then goes on to Insert.
    ''' </summary>
    Private Function Existe_Tarjeta_Asociada() As Boolean
        Try
            Dim _Query As New TQuery(_Transaccion.Conexion)
            _Query.Selected(New TField("Tarjeta_Detalle_Id"))
            _Query.From(New TFrom("Cliente_Tarjeta", True))
            _Query.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            _Query.Where(New TField("Cliente_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Cliente_Id))
            _Query.Where(New TField("Tarjeta_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Tarjeta_Id))
            _Query.Where(New TField("Tarjeta_Numero"), OperadoresFiltros.Igual, New TValue(_Cols.Numero))

            If _Query.Open Then
                If _Query.RowCount > 0 Then
                    _Cols.Tarjeta_Detalle_Id = _Query.Data.Rows(0)("Tarjeta_Detalle_Id")
                    Return True
                Else
                    Return False
                End If
            Else
                Save_Msg(Me, _Query.MSG_Error, "Existe_Tarjeta_Asociada")
                _MsgError = _Query.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Upsert for the card in _Cols: update the matching row if one exists, otherwise insert a new
    ''' one with a new detail id.
    ''' </summary>
    Private Function Asociar_Nuevas_Tarjetas() As Boolean
        If Existe_Tarjeta_Asociada() Then
            Return Modify()
        Else
            Return Insert()
        End If
    End Function
    ''' <summary>
    ''' Deletes, for each row of table 1, the cards matching that row's own company, client,
    ''' Tarjeta_Id and number, not the values in _Cols. An empty table 1 returns True with nothing
    ''' deleted.
    ''' </summary>
    Private Function Eliminar_Tarjetas_Excluidas() As Boolean
        Try
            Dim _Delete As New TDelete(_Transaccion.Conexion)
            Dim rowTarjeta As DataRow = Nothing
            For Each rowTarjeta In _Data.Tables(1).Rows
                ' A single TDelete is reused, so it is cleared before each row to keep Where
                ' conditions from piling up across rows.
                _Delete.Clear()

                _Delete.Table = "Cliente_Tarjeta"

                _Delete.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(rowTarjeta("Emp_Id")))
                _Delete.Where(New TField("Cliente_Id"), OperadoresFiltros.Igual, New TValue(rowTarjeta("Cliente_Id")))
                _Delete.Where(New TField("Tarjeta_Id"), OperadoresFiltros.Igual, New TValue(rowTarjeta("Tarjeta_Id")))
                _Delete.Where(New TField("Tarjeta_Numero"), OperadoresFiltros.Igual, New TValue(rowTarjeta("Tarjeta_Numero")))

                If _Delete.Execute Then
                    _Delete.Clear()
                Else
                    Save_Msg(Me, _Delete.MSG_Error, "Eliminar_Proveedores_Excluidos")
                    _MsgError = _Delete.MSG_Error
                    Return False
                End If
            Next

            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
#End Region

End Class

' Reads and writes rows of the Laboratorio_Descuento_Venta_Cadena table over the transaction's
' connection, using _Cols as the one current record. Insert, Modify and Remove take their values
' from _Cols. ListKey and ListKey_Cliente put the first matching row into _Data and copy it into
' _Cols through Record_Load. List fills _Data but leaves _Cols reset, and Lista returns typed
' records without touching either. The query methods log failures with Save_Msg, store the text in
' _MsgError, and return False (or Nothing) instead of throwing, so callers must set the needed
' _Cols fields before each call and check the result.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES
Public Class TDescuentoVentaLaboratorioCadena
    Inherits TManagerTable
    ''' <summary>
    ''' Current record, shared by every method: write methods read it, the key lookups filter on its
    ''' fields, and successful reads overwrite or reset it.
    ''' </summary>
    Private _Cols As New TRegLaboratorioDescuentoVentaCadena
    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    Public Property Col As TRegLaboratorioDescuentoVentaCadena
        Get
            Return _Cols
        End Get
        Set(value As TRegLaboratorioDescuentoVentaCadena)
            _Cols = value
        End Set
    End Property

    Public Overrides Function Insert() As Boolean
        Try

            ' Laboratorio_Fec_Actualizacion is stamped with the local time on every insert and
            ' update, so callers never supply it.
            Dim Query As New WELVAVEX.AccesoDatos.TInsert(_Transaccion.Conexion)
            Query.Table = "Laboratorio_Descuento_Venta_Cadena"
            Query.Into("Laboratorio_Descuento_Venta_Id", New TValue(_Cols.DescuentoVenta))
            Query.Into("Cadena_Id", New TValue(_Cols.Cadena))
            Query.Into("Cliente_Id", New TValue(_Cols.Cliente))
            Query.Into("Laboratorio_Fec_Actualizacion", New TValue(Now))

            ' A failed identity read still returns True; _Cols.Id then keeps whatever value it had
            ' before the insert.
            If Query.Execute Then
                Dim Consulta As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
                ' @@IDENTITY gives the last identity value this connection generated. It is read
                ' on the same connection right after the insert.
                Consulta.Selected(New TField("@@IDENTITY"))
                If Consulta.Open Then
                    ' The single identity value comes back as the first column of the first row
                    ' and is converted with CInt, so Modify and Remove can use the new Id
                    ' immediately.
                    _Cols.Id = CInt(Consulta.Data.Rows(0)(0))
                End If
                Return True
            End If
            ' The query's error text is both logged under the method name and kept in _MsgError
            ' for the caller.
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Query.MSG_Error, "Insert")
            _MsgError = Query.MSG_Error
            Return False
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    Public Overrides Function Modify() As Boolean
        Try
            Dim Query As New WELVAVEX.AccesoDatos.TUpdate(_Transaccion.Conexion)
            Query.Table = "Laboratorio_Descuento_Venta_Cadena"
            Query.SetValue("Laboratorio_Descuento_Venta_Id", New TValue(_Cols.DescuentoVenta))
            Query.SetValue("Cadena_Id", New TValue(_Cols.Cadena))
            Query.SetValue("Cliente_Id", New TValue(_Cols.Cliente))
            Query.SetValue("Laboratorio_Fec_Actualizacion", New TValue(Now))
            ' The row is located only by _Cols.Id, so Id must be loaded first, for example by
            ' Insert or ListKey; all three data columns are overwritten from _Cols.
            Query.Where(New TField("Laboratorio_Descuento_Venta_Cadena_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Id))
            If Query.Execute Then
                Return True
            End If
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Query.MSG_Error, "Modify")
            _MsgError = Query.MSG_Error
            Return False
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    Public Overrides Function Remove() As Boolean
        Try
            Dim Query As New WELVAVEX.AccesoDatos.TDelete(_Transaccion.Conexion)
            Query.Table = "Laboratorio_Descuento_Venta_Cadena"
            ' Deletion targets the single row whose key equals _Cols.Id.
            Query.Where(New TField("Laboratorio_Descuento_Venta_Cadena_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Id))
            If Query.Execute Then
                Return True
            End If
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Query.MSG_Error, "Remove")
            _MsgError = Query.MSG_Error
            Return False
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    Public Overrides Function ListKey() As Boolean
        Try
            Dim Consulta As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
            Consulta.Selected(New TField("A", "Laboratorio_Descuento_Venta_Cadena_Id"))
            Consulta.Selected(New TField("A", "Laboratorio_Descuento_Venta_Id"))
            Consulta.Selected(New TField("A", "Cadena_Id"))
            Consulta.Selected(New TField("A", "Cliente_Id"))
            Consulta.From(New TFrom("Laboratorio_Descuento_Venta_Cadena", "A", True))
            ' Lookup by primary key, so at most one row is expected; the filter field is written
            ' without the A alias used in the select list.
            Consulta.Where(New TField("Laboratorio_Descuento_Venta_Cadena_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Id))
            If Consulta.Open Then
                ' A query that runs but finds nothing still returns False, sets _Eof and the "No
                ' hay datos" message, and resets _Cols so stale values aren't left behind.
                If Consulta.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    ' Record_Load reads _Data.Tables(0).Rows(0), so the result table must be added
                    ' before it runs.
                    _Data.Tables.Add(Consulta.Data)
                    Record_Load()
                    Return True
                End If
                _Eof = True
                _MsgError = "No hay datos"
                _Cols.Initialize()
                Return False
            End If
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Consulta.MSG_Error, "ListKey")
            _MsgError = Consulta.MSG_Error
            Return False
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    Public Overrides Function List(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
        Try
            Dim Consulta As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
            Consulta.Selected(New TField("A", "Laboratorio_Descuento_Venta_Cadena_Id", "Id"))
            Consulta.Selected(New TField("A", "Laboratorio_Descuento_Venta_Id", "Laboratorio_Descuento_Venta_Id"))
            Consulta.Selected(New TField("A", "Cadena_Id", "Cadena_Id"))
            Consulta.Selected(New TField("A", "Cliente_Id", "Cliente_Id"))
            Consulta.From(New TFrom("Laboratorio_Descuento_Venta_Cadena", "A", True))
            ' Param is not read; rows are filtered by _Cols.Id, and the key column is returned
            ' under the alias Id.
            Consulta.Where(New TField("Laboratorio_Descuento_Venta_Cadena_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Id))
            Consulta.OrdenBy(New TField("A", "Laboratorio_Descuento_Venta_Cadena_Id"), TipoOrden.Ascendente)
            If Consulta.Open Then
                ' An empty result still returns True with _Eof set to True; _Cols is reset either
                ' way, so it never holds a listed row.
                _Eof = IIf(Consulta.RowCount > 0, False, True)
                Clear()
                _Data.Tables.Add(Consulta.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            End If
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Consulta.MSG_Error, "List")
            _MsgError = Consulta.MSG_Error
            Return False
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns all rows whose Laboratorio_Descuento_Venta_Id equals Param.Id, ordered by key; an
    ''' empty list when none match, Nothing on failure, with _Data and _Cols left unchanged.
    ''' </summary>
    Public Function Lista(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As List(Of TRegLaboratorioDescuentoVentaCadena)
        Try
            Dim Query As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
            Dim Resultado As New List(Of TRegLaboratorioDescuentoVentaCadena)
            Query.Selected(New TField("A", "Laboratorio_Descuento_Venta_Cadena_Id", "Id"))
            Query.Selected(New TField("A", "Laboratorio_Descuento_Venta_Id", "Laboratorio_Descuento_Venta_Id"))
            Query.Selected(New TField("A", "Cadena_Id", "Cadena_Id"))
            Query.Selected(New TField("A", "Cliente_Id", "Cliente_Id"))
            Query.From(New TFrom("Laboratorio_Descuento_Venta_Cadena", "A", True))
            Query.Where(New TField("Laboratorio_Descuento_Venta_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            Query.OrdenBy(New TField("A", "Laboratorio_Descuento_Venta_Cadena_Id"), TipoOrden.Ascendente)
            If Query.Open Then
                ' Each row becomes a new record, read by the aliases chosen above, so renaming an
                ' alias in the select list means changing the matching key here.
                Resultado = (From A In Query.Data.Rows
                             Let x = New WELVAVEX.AccesoTablas.TRegLaboratorioDescuentoVentaCadena With
                             {.Id = A("Id"),
                              .DescuentoVenta = A("Laboratorio_Descuento_Venta_Id"),
                              .Cadena = A("Cadena_Id"),
                              .Cliente = A("Cliente_Id")}
                             Select x).ToList
            Else

                ' Throwing sends the failure to the catch block, which logs it and makes the
                ' method return Nothing.
                Throw New Exception(Query.MSG_Error)
            End If
            Return Resultado

        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Filters on Cadena, Cliente and DescuentoVenta taken from _Cols and returns True when a row
    ''' is found; False covers both "not found" and a failed query, and only the failure path sets
    ''' _MsgError.
    ''' </summary>
    Public Function ExisteCadenaAsociada() As Boolean
        Try
            Dim Consulta As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
            Consulta.Selected(New TField("A", "Laboratorio_Descuento_Venta_Cadena_Id"))
            Consulta.From(New TFrom("Laboratorio_Descuento_Venta_Cadena", "A", True))
            Consulta.Where(New TField("Cadena_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Cadena))
            Consulta.Where(New TField("Cliente_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Cliente))
            Consulta.Where(New TField("Laboratorio_Descuento_Venta_Id"), OperadoresFiltros.Igual, New TValue(_Cols.DescuentoVenta))
            If Consulta.Open Then
                If Consulta.RowCount > 0 Then
                    Return True
                End If
                Return False
            End If
            Metodos.Save_Msg(Me, Consulta.MSG_Error, "ExisteCadenaAsociada")
            _MsgError = Consulta.MSG_Error
            Return False
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    Public Function ListKey_Cliente() As Boolean
        Try
            Dim Consulta As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
            Consulta.Selected(New TField("A", "Laboratorio_Descuento_Venta_Cadena_Id"))
            Consulta.Selected(New TField("A", "Laboratorio_Descuento_Venta_Id"))
            Consulta.Selected(New TField("A", "Cadena_Id"))
            Consulta.Selected(New TField("A", "Cliente_Id"))
            Consulta.From(New TFrom("Laboratorio_Descuento_Venta_Cadena", "A", True))
            ' The filters use DescuentoVenta and Cadena from _Cols; Cliente is returned but not
            ' filtered, and when several rows match only the first is loaded into _Cols.
            Consulta.Where(New TField("Laboratorio_Descuento_Venta_Id"), OperadoresFiltros.Igual, New TValue(_Cols.DescuentoVenta))
            Consulta.Where(New TField("Cadena_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Cadena))
            If Consulta.Open Then
                If Consulta.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    _Data.Tables.Add(Consulta.Data)
                    Record_Load()
                    Return True
                End If
                _Eof = True
                _MsgError = "No hay datos"
                _Cols.Initialize()
                Return False
            End If
            ' Failure is thrown so the catch block logs it under this method's name.
            Throw New Exception(Consulta.MSG_Error)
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
    ''' Expects the unaliased column names that ListKey and ListKey_Cliente select; a List result,
    ''' whose key column is aliased Id, can't be loaded here.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Id = .Item("Laboratorio_Descuento_Venta_Cadena_Id")
            _Cols.DescuentoVenta = .Item("Laboratorio_Descuento_Venta_Id")
            _Cols.Cadena = .Item("Cadena_Id")
            _Cols.Cliente = .Item("Cliente_Id")
        End With
    End Sub
End Class

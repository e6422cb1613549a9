' Reads and writes delivery addresses in the Entrega_Direcciones table, whose rows are keyed by
' the pair Emp_id and Entrega_id, and holds the current record in a TRegDirecciones exposed as
' Col. Insert, Modify and Remove take their key and values from Col and run TInsert, TUpdate or
' TDelete statements on Transaccion.Conexion. ListKey and List run TQuery selections whose result
' table is placed in _Data, and ListKey then copies its first row into Col through Record_Load.
' Lista runs the same filtered query as List but returns TRegDirecciones objects instead of
' filling _Data. On failure each method returns False or Nothing and leaves the error text in
' _MsgError.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES.Metodos
Public Class TDirecciones
    Inherits TManagerTable
    Dim _Cols As New WELVAVEX.AccesoTablas.TRegDirecciones
    Sub New(ByVal pConexion As WELVAVEX.AccesoDatos.Acceso_Generico)
        MyBase.New(pConexion)
    End Sub
    Property Col() As TRegDirecciones
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegDirecciones)
            _Cols = value
        End Set
    End Property
    Public Overrides Function Insert() As Boolean
        Try
            ' The key is assigned here and overwrites any Entrega_id the caller put in Col.
            ' GetNext_Identity filters by Col.Emp_id, so Emp_id must be set before Insert; with
            ' stored ids 1, 2 and 5 for that company the new row gets 6. If that query fails it
            ' throws, and the Catch below turns it into False.
            Col.Entrega_id = GetNext_Identity()
            Dim _Insert As New WELVAVEX.AccesoDatos.TInsert(Transaccion.Conexion)
            _Insert.Table = "Entrega_Direcciones"
            _Insert.Into("Emp_id", New TValue(_Cols.Emp_id))
            _Insert.Into("Entrega_id", New TValue(_Cols.Entrega_id))
            _Insert.Into("Entrega_Nombre", New TValue(_Cols.Nombre))
            _Insert.Into("Entrega_Direccion", New TValue(_Cols.Direccion))

            ' The update timestamp comes from the local clock through Now, not from Col, so
            ' callers cannot choose it.
            _Insert.Into("Entrega_Fec_Actualizacion", New TValue(Now))
            If _Insert.Execute Then
                Return True
            Else
                ' Save_Msg records the failure under the label "Insert", and _MsgError keeps the
                ' same text for the caller to read.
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
            Dim _Update As New WELVAVEX.AccesoDatos.TUpdate(Transaccion.Conexion)
            _Update.Table = "Entrega_Direcciones"
            ' Only the name, the address and the timestamp change; Emp_id and Entrega_id act
            ' purely as the filter below, so a record is never moved to another key.
            _Update.SetValue("Entrega_Nombre", New TValue(_Cols.Nombre))
            _Update.SetValue("Entrega_Direccion", New TValue(_Cols.Direccion))
            _Update.SetValue("Entrega_Fec_Actualizacion", New TValue(Now))
            ' Both Where conditions apply, so a row is matched only when the company and the
            ' delivery id are both equal to Col's values.
            _Update.Where(New TField("Emp_id"), OperadoresFiltros.IGUAL, New TValue(_Cols.Emp_id))
            _Update.Where(New TField("Entrega_id"), OperadoresFiltros.IGUAL, New TValue(_Cols.Entrega_id))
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
            Dim _Delete As New WELVAVEX.AccesoDatos.TDelete(Transaccion.Conexion)
            _Delete.Table = "Entrega_Direcciones"
            ' Remove uses the same two-column key as Modify, so Col.Emp_id and Col.Entrega_id must
            ' both be set beforehand.
            _Delete.Where(New TField("Emp_id"), OperadoresFiltros.IGUAL, New TValue(_Cols.Emp_id))
            _Delete.Where(New TField("Entrega_id"), OperadoresFiltros.IGUAL, New TValue(_Cols.Entrega_id))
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
    Public Overrides Function ListKey() As Boolean
        Try
            Dim _select As New WELVAVEX.AccesoDatos.TQuery(Transaccion.Conexion)
            _select.Selected(New TField("A", "Emp_id"))
            _select.Selected(New TField("A", "Entrega_id"))
            _select.Selected(New TField("A", "Entrega_Nombre"))
            _select.Selected(New TField("A", "Entrega_Direccion"))


            _select.From(New TFrom("Entrega_Direcciones", "A", True))

            ' The lookup uses the key currently in Col, so a caller sets Col.Emp_id and
            ' Col.Entrega_id first and reads the loaded values back from Col afterwards.
            _select.Where(New TField("A", "Emp_id"), OperadoresFiltros.IGUAL, New AccesoDatos.TValue(_Cols.Emp_id))
            _select.Where(New TField("A", "Entrega_id"), OperadoresFiltros.IGUAL, New TValue(_Cols.Entrega_id))
            If _select.Open Then
                ' An empty result gives False with Eof True and the message "No hay datos", and
                ' Col is reset. _Data is left as it was in this branch, and no Save_Msg is written
                ' because this is not a query failure.
                If _select.RowCount > 0 Then
                    _Eof = False
                    ' Record_Load reads _Data.Tables(0), so the order Clear, Add and then
                    ' Record_Load is what makes it read this query's result.
                    Me.Clear()
                    _Data.Tables.Add(_select.Data)
                    Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Save_Msg(Me, _select.MSG_Error, "ListKey")
                _MsgError = _select.MSG_Error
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
            Dim _select As New WELVAVEX.AccesoDatos.TQuery(Transaccion.Conexion)
            ' Columns are aliased Id and Nombre, so consumers of _Data after List read those
            ' names, not the table's column names.
            _select.Selected(New TField("A", "Entrega_id", "Id"))
            _select.Selected(New TField("A", "Entrega_Nombre", "Nombre"))
            _select.From(New TFrom("Entrega_Direcciones", "A", True))
            _select.Where(New TField("A", "Emp_id"), OperadoresFiltros.IGUAL, New AccesoDatos.TValue(Param.Empresa))
            ' TipoFiltro selects the extra filter: TParam.Id matches one Entrega_id exactly,
            ' TParam.Descripcion matches names through Parecido with TConjunto, and any other
            ' value lists every address of the company.
            If Param.TipoFiltro = AccesoTablas.TParam.Id Then
                _select.Where(New TField("A", "Entrega_id"), OperadoresFiltros.IGUAL, New AccesoDatos.TValue(Param.Id))
            ElseIf Param.TipoFiltro = AccesoTablas.TParam.Descripcion Then
                _select.Where(New TField("A", "Entrega_Nombre"), OperadoresFiltros.Parecido, New AccesoDatos.TConjunto(Param.Nombre))
            End If
            _select.OrdenBy(New TField("A", "Entrega_Nombre"), TipoOrden.ASCENDENTE)
            If _select.Open Then
                ' List returns True even when nothing matches; an empty result shows up only as
                ' Eof being True.
                _Eof = (_select.RowCount <= 0)
                Me.Clear()
                _Data.Tables.Add(_select.Data)
                _MsgError = ""
                ' Col is reset after a listing, so it never holds one of the listed rows.
                _Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, _select.MSG_Error, "List")
                _MsgError = _select.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "List")
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    Public Function Lista(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As List(Of TRegDirecciones)
        Try
            Dim _select As New WELVAVEX.AccesoDatos.TQuery(Transaccion.Conexion)
            Dim Items As New List(Of TRegDirecciones)

            _select.Selected(New TField("A", "Entrega_id", "Id"))
            _select.Selected(New TField("A", "Entrega_Nombre", "Nombre"))


            _select.From(New TFrom("Entrega_Direcciones", "A", True))
            _select.Where(New TField("A", "Emp_id"), OperadoresFiltros.IGUAL, New AccesoDatos.TValue(Param.Empresa))
            If Param.TipoFiltro = AccesoTablas.TParam.Id Then
                _select.Where(New TField("A", "Entrega_id"), OperadoresFiltros.IGUAL, New AccesoDatos.TValue(Param.Id))
            ElseIf Param.TipoFiltro = AccesoTablas.TParam.Descripcion Then
                _select.Where(New TField("A", "Entrega_Nombre"), OperadoresFiltros.Parecido, New AccesoDatos.TConjunto(Param.Nombre))
            End If
            _select.OrdenBy(New TField("A", "Entrega_Nombre"), TipoOrden.ASCENDENTE)
            If _select.Open Then
                ' When no row matches, Items stays the empty list created above, so callers get an
                ' empty list for no data and Nothing for a failed query.
                If _select.RowCount > 0 Then
                    ' Each item carries only Entrega_id and Nombre from the aliased columns; its
                    ' other fields keep their default values.
                    Items = (From q In _select.Data.Rows Select _
                             New TRegDirecciones With {.Entrega_id = q("Id"), _
                                                  .Nombre = q("Nombre")}).ToList()
                End If
            Else
                ' This branch neither calls Save_Msg nor sets _MsgError, so the query's error text
                ' is not kept.
                Items = Nothing
            End If
            Return Items
        Catch ex As Exception
            ' Unlike the other methods, the label passed to Save_Msg is the exception's Source
            ' rather than a fixed method name.
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function
    Protected Overrides Sub Record_Load()
        ' Initialize runs first, so any field not copied below keeps its reset value. Only row 0
        ' is read, and callers must ensure that a row exists, as ListKey does by checking
        ' RowCount.
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Emp_id = .Item("Emp_id")
            _Cols.Entrega_id = .Item("Entrega_id")
            _Cols.Nombre = .Item("Entrega_Nombre")
            _Cols.Direccion = .Item("Entrega_Direccion")

        End With
    End Sub
    ''' <summary>
    ''' Next number = highest Entrega_id for Col.Emp_id plus 1. MAX returns DBNull when the company
    ''' has no rows, which gives 1. A failed query throws with the query's error.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim Consulta As New WELVAVEX.AccesoDatos.TQuery(Transaccion.Conexion)

        ' An aggregate without grouping returns one row even when no row matches, which is why
        ' Rows(0) can be read below without checking RowCount.
        Consulta.Selected(New AccesoDatos.TMax(New TField("A", "Entrega_id"), "Maximo"))
        Consulta.From(New TFrom("Entrega_Direcciones", "A", True))
        Consulta.Where(New TField("A", "Emp_id"), OperadoresFiltros.IGUAL, New AccesoDatos.TValue(_Cols.Emp_id))
        If Consulta.Open Then
            If IsDBNull(Consulta.Data.Rows(0).Item("Maximo")) = True Then
                Return 1
            Else
                Return (Consulta.Data.Rows(0).Item("Maximo") + 1)
            End If
        Else
            Throw New Exception(Consulta.MSG_Error)
        End If
    End Function

End Class

' Persists and reads inventory valuation statistics rows in the Estadistica_Valuacion_Inventario
' table, using the record held in _Cols as both the input and the output buffer. Insert, Modify
' and Remove build a single command from _Cols and run it on the inherited transaction's
' connection. ListKey and List run the same five-key query; ListKey copies the first row back into
' _Cols through Record_Load, while List keeps the rows in _Data and resets _Cols. Every method
' that reports failure returns False and leaves the reason in _MsgError, so callers must set the
' key fields of _Cols first and check the Boolean result.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES

Public Class TValuacion_Inventario_Resumen
    Inherits TManagerTable
    ''' <summary>
    ''' The single working record shared by every method; the key fields must be filled before
    ''' Modify, Remove, ListKey, List or GetNext_Identity, since each one filters on them.
    ''' </summary>
    Private _Cols As New TRegValuacion_Inventario_Resumen
    Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub
    ''' <summary>
    ''' The setter replaces the whole record object, so any reference a caller kept to the previous
    ''' record no longer feeds later Insert or Modify calls.
    ''' </summary>
    Public Property Col() As TRegValuacion_Inventario_Resumen
        Get
            Return _Cols
        End Get
        Set(ByVal pValor As TRegValuacion_Inventario_Resumen)
            _Cols = pValor
        End Set
    End Property

    ''' <summary>
    ''' Writes all fifteen columns, key and value alike; nothing in this method checks whether the
    ''' key already exists, so whatever happens on a duplicate is left to the Execute call and its
    ''' MSG_Error.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try

            Dim insert_ As New TInsert(_Transaccion.Conexion)
            insert_.Table = "Estadistica_Valuacion_Inventario"

            insert_.Into("Emp_id", New TValue(_Cols.Emp_id))
            insert_.Into("Periodo_id", New TValue(_Cols.Periodo_id))
            insert_.Into("Suc_id", New TValue(_Cols.Suc_id))
            insert_.Into("Articulo_id", New TValue(_Cols.Articulo_id))
            insert_.Into("Estadistica_Costo_Bruto", New TValue(_Cols.Costo_Bruto))
            insert_.Into("Estadistica_Costo_Actual", New TValue(_Cols.Costo_Actual))
            insert_.Into("Estadistica_Precio1", New TValue(_Cols.Precio1))
            insert_.Into("Estadistica_Precio2", New TValue(_Cols.Precio2))
            insert_.Into("Estadistica_Precio3", New TValue(_Cols.Precio3))
            insert_.Into("Estadistica_Precio4", New TValue(_Cols.Precio4))
            insert_.Into("Estadistica_Precio5", New TValue(_Cols.Precio5))
            insert_.Into("Estadistica_Precio6", New TValue(_Cols.Precio6))
            insert_.Into("Estadistica_Existencia", New TValue(_Cols.Existencia))
            insert_.Into("Estadistica_Transito", New TValue(_Cols.Transito))
            insert_.Into("Bodega_id", New TValue(_Cols.Bodega_id))
            ' A False from Execute is turned into an exception so that it reaches the same Catch
            ' as unexpected errors, giving a single path that logs through Save_Msg and fills
            ' _MsgError.
            If insert_.Execute Then
                Return True
            Else
                Throw New Exception(insert_.MSG_Error)
            End If
        Catch ex As Exception
            Save_Msg(ex)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Only the ten value columns are set; the five key columns appear solely in the Where clauses,
    ''' so a row's key cannot be changed here, and to move a row it must be removed and inserted
    ''' again.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try

            Dim update As New TUpdate(_Transaccion.Conexion)
            update.Table = "Estadistica_Valuacion_Inventario"

            update.SetValue("Estadistica_Costo_Bruto", New TValue(_Cols.Costo_Bruto))
            update.SetValue("Estadistica_Costo_Actual", New TValue(_Cols.Costo_Actual))
            update.SetValue("Estadistica_Precio1", New TValue(_Cols.Precio1))
            update.SetValue("Estadistica_Precio2", New TValue(_Cols.Precio2))
            update.SetValue("Estadistica_Precio3", New TValue(_Cols.Precio3))
            update.SetValue("Estadistica_Precio4", New TValue(_Cols.Precio4))
            update.SetValue("Estadistica_Precio5", New TValue(_Cols.Precio5))
            update.SetValue("Estadistica_Precio6", New TValue(_Cols.Precio6))
            update.SetValue("Estadistica_Existencia", New TValue(_Cols.Existencia))
            update.SetValue("Estadistica_Transito", New TValue(_Cols.Transito))

            ' The filters on Emp_id, Periodo_id, Suc_id, Articulo_id and Bodega_id are combined
            ' into a single match on the full key, so the update is meant to touch just the row
            ' whose key equals the one held in _Cols.
            update.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            update.Where(New TField("Periodo_id"), OperadoresFiltros.Igual, New TValue(_Cols.Periodo_id))
            update.Where(New TField("Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
            update.Where(New TField("Articulo_id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_id))
            update.Where(New TField("Bodega_id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_id))
            If update.Execute Then
                Return True
            Else
                Throw New Exception(update.MSG_Error)
            End If
        Catch ex As Exception
            Save_Msg(ex)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes by the same five-column key used by Modify and ListKey; only the key fields of _Cols
    ''' matter here, and the value fields are ignored.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try

            Dim delete_ As New TDelete(_Transaccion.Conexion)
            delete_.Table = "Estadistica_Valuacion_Inventario"
            delete_.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            delete_.Where(New TField("Periodo_id"), OperadoresFiltros.Igual, New TValue(_Cols.Periodo_id))
            delete_.Where(New TField("Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
            delete_.Where(New TField("Articulo_id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_id))
            delete_.Where(New TField("Bodega_id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_id))
            If delete_.Execute Then
                Return True
            Else
                Throw New Exception(delete_.MSG_Error)
            End If
        Catch ex As Exception
            Save_Msg(ex)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads one row by its full key into _Cols and returns True only when the row is found; a
    ''' missing row is a normal False result, not an exception, so Save_Msg is not called on that
    ''' path.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim select_ As New TQuery(_Transaccion.Conexion)
            select_.Selected(New TField("A", "Emp_id"))
            select_.Selected(New TField("A", "Periodo_id"))
            select_.Selected(New TField("A", "Suc_id"))
            select_.Selected(New TField("A", "Articulo_id"))
            select_.Selected(New TField("A", "Estadistica_Costo_Bruto"))
            select_.Selected(New TField("A", "Estadistica_Costo_Actual"))
            select_.Selected(New TField("A", "Estadistica_Precio1"))
            select_.Selected(New TField("A", "Estadistica_Precio2"))
            select_.Selected(New TField("A", "Estadistica_Precio3"))
            select_.Selected(New TField("A", "Estadistica_Precio4"))
            select_.Selected(New TField("A", "Estadistica_Precio5"))
            select_.Selected(New TField("A", "Estadistica_Precio6"))
            select_.Selected(New TField("A", "Estadistica_Existencia"))
            select_.Selected(New TField("A", "Estadistica_Transito"))
            select_.Selected(New TField("A", "Bodega_id"))
            select_.From(New TFrom("Estadistica_Valuacion_Inventario", "A", True))
            select_.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            select_.Where(New TField("A", "Periodo_id"), OperadoresFiltros.Igual, New TValue(_Cols.Periodo_id))
            select_.Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
            select_.Where(New TField("A", "Articulo_id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_id))
            select_.Where(New TField("A", "Bodega_id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_id))

            If select_.Open Then
                If select_.RowCount > 0 Then
                    ' _Eof is set False before loading, so code that checks it after a successful
                    ' ListKey sees that a current record exists.
                    _Eof = False
                    Me.Clear()
                    ' Record_Load reads Tables(0) row 0, so this path relies on the result table
                    ' sitting at index 0 after Clear has run.
                    _Data.Tables.Add(select_.Data)
                    Call Record_Load()
                    Return True
                Else
                    ' With zero rows, _Cols is also reset, so the key the caller searched for is
                    ' lost and must be set again before another call.
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Throw New Exception(select_.MSG_Error)
            End If
        Catch ex As Exception
            Save_Msg(ex)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs the same keyed query as ListKey but keeps the result set in _Data instead of loading it
    ''' into _Cols.
    ''' </summary>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try
            Dim select_ As New TQuery(_Transaccion.Conexion)
            select_.Selected(New TField("A", "Emp_id"))
            select_.Selected(New TField("A", "Periodo_id"))
            select_.Selected(New TField("A", "Suc_id"))
            select_.Selected(New TField("A", "Articulo_id"))
            select_.Selected(New TField("A", "Estadistica_Costo_Bruto"))
            select_.Selected(New TField("A", "Estadistica_Costo_Actual"))
            select_.Selected(New TField("A", "Estadistica_Precio1"))
            select_.Selected(New TField("A", "Estadistica_Precio2"))
            select_.Selected(New TField("A", "Estadistica_Precio3"))
            select_.Selected(New TField("A", "Estadistica_Precio4"))
            select_.Selected(New TField("A", "Estadistica_Precio5"))
            select_.Selected(New TField("A", "Estadistica_Precio6"))
            select_.Selected(New TField("A", "Estadistica_Existencia"))
            select_.Selected(New TField("A", "Estadistica_Transito"))
            select_.Selected(New TField("A", "Bodega_id"))
            select_.From(New TFrom("Estadistica_Valuacion_Inventario", "A", True))
            select_.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            select_.Where(New TField("A", "Periodo_id"), OperadoresFiltros.Igual, New TValue(_Cols.Periodo_id))
            select_.Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
            select_.Where(New TField("A", "Articulo_id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_id))
            select_.Where(New TField("A", "Bodega_id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_id))

            If select_.Open Then
                ' An empty result still counts as success: for example, with 0 rows _Eof becomes
                ' True but the method still returns True, so callers must test _Eof rather than
                ' the return value to detect no data.
                _Eof = select_.RowCount <= 0
                Me.Clear()
                _Data.Tables.Add(select_.Data)
                _MsgError = ""
                ' _Cols is reset after the query, so after List it no longer holds the filter keys
                ' or any row's values.
                _Cols.Initialize()
                Return True
            Else
                Throw New Exception(select_.MSG_Error)
            End If
        Catch ex As Exception
            Save_Msg(ex)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copies the first row of the first table in _Data into _Cols, so it must run only after _Data
    ''' holds a table with at least one row, as ListKey guarantees by checking RowCount first.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        ' Initialize runs first so that _Cols starts from its initial state before the row's
        ' values are copied over it.
        _Cols.Initialize()
        Dim Dr As DataRow = _Data.Tables(0).Rows(0)
        ' Each column is assigned straight from the DataRow, with no check for DBNull, so it
        ' depends on the row's values being assignable to the matching _Cols properties.
        _Cols.Emp_id = Dr("Emp_id")
        _Cols.Periodo_id = Dr("Periodo_id")
        _Cols.Suc_id = Dr("Suc_id")
        _Cols.Articulo_id = Dr("Articulo_id")
        _Cols.Costo_Bruto = Dr("Estadistica_Costo_Bruto")
        _Cols.Costo_Actual = Dr("Estadistica_Costo_Actual")
        _Cols.Precio1 = Dr("Estadistica_Precio1")
        _Cols.Precio2 = Dr("Estadistica_Precio2")
        _Cols.Precio3 = Dr("Estadistica_Precio3")
        _Cols.Precio4 = Dr("Estadistica_Precio4")
        _Cols.Precio5 = Dr("Estadistica_Precio5")
        _Cols.Precio6 = Dr("Estadistica_Precio6")
        _Cols.Existencia = Dr("Estadistica_Existencia")
        _Cols.Transito = Dr("Estadistica_Transito")
        _Cols.Bodega_id = Dr("Bodega_id")

        Dr = Nothing
    End Sub

    ''' <summary>
    ''' Returns the stored maximum plus one. With no matching row the maximum is DBNull and the
    ''' result is 1, and a failed query raises its error. For example, a maximum of 7 yields 8.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        ' Unlike the other methods this one has no Try block, so a failed Open propagates to the
        ' caller and neither Save_Msg nor _MsgError is touched.
        Dim Query As New TQuery(_Transaccion.Conexion)
        Query.Selected(New TMax(New TField("A", "Emp_Id, Suc_Id, Bodega_Id"), "Maximo"))
        Query.From(New TFrom("Estadistica_Valuacion_Inventario", "A", True))
        ' Uses the same five key filters as ListKey, so the maximum is taken only over rows that
        ' match the key currently held in _Cols.
        Query.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
        Query.Where(New TField("A", "Periodo_id"), OperadoresFiltros.Igual, New TValue(_Cols.Periodo_id))
        Query.Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
        Query.Where(New TField("A", "Articulo_id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_id))
        Query.Where(New TField("A", "Bodega_id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_id))

        If Query.Open Then
            Return If(IsDBNull(Query.Data.Rows(0)("Maximo")), 1, Query.Data.Rows(0)("Maximo") + 1)
        Else
            Throw New Exception(Query.MSG_Error)
        End If

    End Function
End Class

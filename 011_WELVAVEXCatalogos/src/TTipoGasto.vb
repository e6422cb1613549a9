' Keeps the rows of the Tipo_Gasto table, which are keyed by company and expense-type id. It
' builds on a base table manager that supplies the transaction connection, the shared data set,
' the end-of-data flag and the error text. Insert, Modify and Remove take their key and name from
' the Col record and each runs one statement. ListKey reads one row back into that record through
' Record_Load. List fills the shared data set with an id/name grid, and Lista returns the same
' rows as typed records. These six methods log failures with Save_Msg, copy the text into
' _MsgError and return False or Nothing. GetNext_Identity throws instead, and Insert catches it.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES
Imports Welvavex.Parametros
Public Class TTipoGasto
    Inherits TManagerTable
    ''' <summary>
    ''' The current record. Writes and key lookups read from it, and ListKey fills it. It is reset
    ''' by Initialize after List and after a ListKey that finds nothing.
    ''' </summary>
    Private _Cols As TRegTipoGasto = New TRegTipoGasto
    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub
    Public Property Col() As TRegTipoGasto
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegTipoGasto)
            _Cols = value
        End Set
    End Property
    ''' <summary>
    ''' Emp_id must be set before calling, because the new id is numbered within that company. A
    ''' failure in GetNext_Identity lands in this method's Catch and returns False.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            Dim _qryInsert As New TInsert(Me._Transaccion.Conexion)
            _qryInsert.Table = "Tipo_Gasto"
            ' Any id the caller set is overwritten. The chosen id stays in the record, so callers
            ' can read it after a successful insert. For example, if ids 1, 2 and 5 exist for the
            ' company, the new id is 6. With no rows the new id is 1.
            _Cols.TipoGasto_id = Me.GetNext_Identity()
            _qryInsert.Into("Emp_id", New TValue(_Cols.Emp_id))
            _qryInsert.Into("TipoGasto_id", New TValue(_Cols.TipoGasto_id))
            _qryInsert.Into("TipoGasto_Nombre", New TValue(_Cols.Nombre))
            _qryInsert.Into("TipoGasto_Fec_Actualizacion", New TValue(Now))
            If _qryInsert.Execute Then
                Return True
            Else
                Call Save_Msg(Me, _qryInsert.MSG_Error, "Insert")
                _MsgError = _qryInsert.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Only the name and the update timestamp change. Both key fields must already hold the row's
    ''' values, because together they select the row.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim _qryUptate As New TUpdate(Me._Transaccion.Conexion)
            _qryUptate.Table = "Tipo_Gasto"
            _qryUptate.SetValue("TipoGasto_Nombre", New TValue(_Cols.Nombre))
            _qryUptate.SetValue("TipoGasto_Fec_Actualizacion", New TValue(Now))
            _qryUptate.Where(New TField("Emp_id"), , New TValue(_Cols.Emp_id))
            _qryUptate.Where(New TField("TipoGasto_id"), , New TValue(_Cols.TipoGasto_id))
            If _qryUptate.Execute Then
                Return True
            Else
                Call Save_Msg(Me, _qryUptate.MSG_Error, "Modify")
                _MsgError = _qryUptate.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Deletes the one row matching both the company and the expense-type id held in the record.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim _qryDelete As New TDelete(Me._Transaccion.Conexion)
            _qryDelete.Table = "Tipo_Gasto"

            _qryDelete.Where(New TField("Emp_id"), , New TValue(_Cols.Emp_id))
            _qryDelete.Where(New TField("TipoGasto_id"), , New TValue(_Cols.TipoGasto_id))
            If _qryDelete.Execute Then
                Return True
            Else
                Call Save_Msg(Me, _qryDelete.MSG_Error, "Remove")
                _MsgError = _qryDelete.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    Public Overrides Function ListKey() As Boolean
        Try
            Dim _sql As New TQuery(Me._Transaccion.Conexion)
            _sql.Selected(New TField("A", "Emp_id"))
            _sql.Selected(New TField("A", "TipoGasto_id"))
            _sql.Selected(New TField("A", "TipoGasto_Nombre"))

            _sql.From(New TFrom("Tipo_Gasto", "A"))
            _sql.Where(New TField("Emp_id"), , New TValue(_Cols.Emp_id))
            _sql.Where(New TField("TipoGasto_id"), , New TValue(_Cols.TipoGasto_id))

            If _sql.Open Then
                ' On a hit, Clear empties the data set first so that Tables(0) is this query's
                ' result when Record_Load reads it. On a miss, False comes back with _Eof set. A
                ' query error also returns False but leaves _Eof unchanged, so a caller can only
                ' tell the two cases apart by checking _Eof.
                If _sql.RowCount > 0 Then
                    _Eof = False
                    Call Clear()
                    _Data.Tables.Add(_sql.Data)
                    Call Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Call Save_Msg(Me, _sql.MSG_Error, "ListKey")
                _MsgError = _sql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Always filters by company. A TipoFiltro of Nombre adds a Parecido match on the name, and ID
    ''' adds an exact id match. Any other value lists every row of the company. Results are sorted
    ''' by name.
    ''' </summary>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try
            Dim _sql As New TQuery(Me._Transaccion.Conexion)
            Dim _Tmp As New TParametrosGeneral(_Transaccion.Conexion)

            _sql.Selected(New TField("A", "TipoGasto_id", "Id"))
            _sql.Selected(New TField("A", "TipoGasto_Nombre", "Nombre"))

            _sql.From(New TFrom("Tipo_Gasto", "A"))
            _sql.Where(New TField("Emp_id"), , New TValue(Param.Empresa))
            If Param.TipoFiltro = TParam.Nombre Then
                _sql.Where(New TField("A", "TipoGasto_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            ElseIf Param.TipoFiltro = TParam.ID Then
                _sql.Where(New TField("A", "TipoGasto_Id"), , New TValue(Param.Id))
            End If


            _sql.OrdenBy(New TField("A", "TipoGasto_Nombre"))
            If _sql.Open Then
                ' An empty result still returns True, so callers must check _Eof. The record is
                ' reset because the grid rows are not loaded into it.
                _Eof = _sql.RowCount <= 0
                Call Clear()
                _Data.Tables.Add(_sql.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                Call Save_Msg(Me, _sql.MSG_Error, "List")
                _MsgError = _sql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Runs the same query as List but returns the rows as records that carry only the id and name;
    ''' Emp_id is not filled. An empty result gives an empty list. A failed query is thrown into
    ''' this method's own Catch, which returns Nothing.
    ''' </summary>
    Public Function Lista(ByVal Param As ParamFilter) As List(Of TRegTipoGasto)
        Try
            Dim _sql As New TQuery(Me._Transaccion.Conexion)
            Dim _Lista As List(Of TRegTipoGasto) = New List(Of TRegTipoGasto)
            Dim _Tmp As New TParametrosGeneral(_Transaccion.Conexion)

            _sql.Selected(New TField("A", "TipoGasto_id", "Id"))
            _sql.Selected(New TField("A", "TipoGasto_Nombre", "Nombre"))

            _sql.From(New TFrom("Tipo_Gasto", "A"))
            _sql.Where(New TField("Emp_id"), , New TValue(Param.Empresa))
            If Param.TipoFiltro = TParam.Nombre Then
                _sql.Where(New TField("A", "TipoGasto_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            ElseIf Param.TipoFiltro = TParam.ID Then
                _sql.Where(New TField("A", "TipoGasto_Id"), , New TValue(Param.Id))
            End If


            _sql.OrdenBy(New TField("A", "TipoGasto_Nombre"))
            If _sql.Open Then
                ' Each row is read by the aliases Id and Nombre given in the select list above.
                ' Renaming those aliases would break this mapping.
                _Lista = _sql.Data.Rows.Cast(Of Object)() _
                                                    .Select(Function(A) New TRegTipoGasto With {
                                                                            .TipoGasto_id = A("Id"),
                                                                            .Nombre = A("Nombre")}) _
                                                    .ToList()
            Else
                Throw New Exception(_sql.MSG_Error)
            End If
            Return _Lista
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Maps the first row of the first table into the record. Only ListKey calls it, and only after
    ''' a non-empty result, so Rows(0) exists.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        Call Me._Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Emp_id = .Item("Emp_id")
            _Cols.TipoGasto_id = .Item("TipoGasto_id")

            ' A null name becomes an empty string. The two key columns are copied without a null
            ' check.
            _Cols.Nombre = IIf(Not IsDBNull(.Item("TipoGasto_Nombre")), .Item("TipoGasto_Nombre"), "")

        End With
    End Sub

    Protected Overrides Function GetNext_Identity() As Long
        Dim _Sql As New TQuery(Me._Transaccion.Conexion)

        ' MAX is taken per company, so ids repeat across companies and are unique only together
        ' with Emp_id.
        _Sql.Selected(New TMax(New TField("A", "TipoGasto_id"), "Maximo"))

        _Sql.From(New TFrom("Tipo_Gasto", "A"))
        _Sql.Where(New TField("Emp_id"), , New TValue(Me._Cols.Emp_id))

        If _Sql.Open Then
            ' MAX returns null when the company has no rows yet, which makes the first id 1.
            If IsDBNull(_Sql.Data.Rows(0).Item("Maximo")) Then
                Return 1
            Else
                Return _Sql.Data.Rows(0).Item("Maximo") + 1
            End If
        Else
            Throw New Exception(_Sql.MSG_Error)
        End If
    End Function
End Class

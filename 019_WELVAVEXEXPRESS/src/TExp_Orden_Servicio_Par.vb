' Reads rows of the Exp_Orden_Servicio_Par table through the TQuery builder inherited from
' TManagerTable; only reading is implemented. The _Cols record plays two roles: callers fill its
' key fields before a query, and ListKey overwrites it with the row it finds. ListKey fetches one
' row by its full key and loads it through Record_Load, while Lista returns a separate list and
' leaves _Cols and the inherited data set untouched. Failures are logged through Save_Msg and kept
' in _MsgError rather than thrown.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES

Public Class TExp_Orden_Servicio_Par
    Inherits TManagerTable

    ''' <summary>
    ''' Used for both query input and output: Emp_Id, CC_Id, Orden_Id and Servicio_id are read as
    ''' filter values, and after a successful ListKey every field holds the matched row.
    ''' </summary>
    Private _Cols As New TRegExp_Orden_Servicio_Par
    Public Sub New(pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    ''' <summary>
    ''' Assigning a new record replaces the shared object, so the caller's instance becomes both the
    ''' filter source and the target that Record_Load writes into.
    ''' </summary>
    Public Property Col As TRegExp_Orden_Servicio_Par
        Get
            Return _Cols
        End Get
        Set(value As TRegExp_Orden_Servicio_Par)
            _Cols = value
        End Set
    End Property

    Public Overrides Function Insert() As Boolean
        Throw New NotImplementedException()
    End Function

    Public Overrides Function Remove() As Boolean
        Throw New NotImplementedException()
    End Function

    Public Overrides Function Modify() As Boolean
        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' Looks up one row by Emp_Id, Orden_Id, CC_Id and Servicio_Id, all taken from _Cols, so these
    ''' must be set first. When no row matches, it sets _Eof, stores "No hay datos" and calls
    ''' _Cols.Initialize, which discards the keys the caller supplied.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim _Qry As New TQuery(_Transaccion.Conexion)

            With _Qry
                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "CC_Id"))
                .Selected(New TField("A", "Orden_Id"))
                .Selected(New TField("A", "Servicio_id"))
                .Selected(New TField("A", "Servicio_Monto"))
                .Selected(New TField("A", "Servicio_Impuesto"))
                .Selected(New TField("A", "Servicio_Total"))
                .From(New TFrom("Exp_Orden_Servicio_Par", "A", True))

                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("A", "Orden_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Orden_Id))
                .Where(New TField("A", "CC_Id"), OperadoresFiltros.Igual, New TValue(_Cols.CC_Id))
                .Where(New TField("A", "Servicio_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Servicio_id))
            End With

            ' A query that runs but finds nothing is handled apart from a failed Open; on failure
            ' _Cols is left as it was and the query's own message is kept.
            If _Qry.Open Then
                If _Qry.RowCount > 0 Then
                    _Eof = False
                    ' Clear runs before the new table is added because Record_Load reads only
                    ' _Data.Tables(0); if several rows match, only the first is loaded.
                    Clear()
                    _Data.Tables.Add(_Qry.Data)
                    Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Save_Msg(Me, _Qry.MSG_Error, "ListKey")
                _MsgError = _Qry.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "ListKey")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function List(Param As ParamFilter) As Boolean
        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' Returns the service rows for the Emp_Id and CC_Id in _Cols, narrowed to one order only when
    ''' Orden_Id is positive; with Orden_Id = 0 the rows of every order come back. An empty list
    ''' means no match, while Nothing means the query failed or threw, so callers must check for
    ''' Nothing before iterating.
    ''' </summary>
    Public Function Lista() As List(Of TRegExp_Orden_Servicio_Par)
        Dim _List As List(Of TRegExp_Orden_Servicio_Par) = Nothing
        Try
            Dim _Qry As New TQuery(_Transaccion.Conexion)

            With _Qry
                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "CC_Id"))
                .Selected(New TField("A", "Orden_Id"))
                .Selected(New TField("A", "Servicio_id"))
                .Selected(New TField("A", "Servicio_Monto"))
                .Selected(New TField("A", "Servicio_Impuesto"))
                .Selected(New TField("A", "Servicio_Total"))
                .From(New TFrom("Exp_Orden_Servicio_Par", "A", True))

                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                If _Cols.Orden_Id > 0 Then
                    .Where(New TField("A", "Orden_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Orden_Id))
                End If

                .Where(New TField("A", "CC_Id"), OperadoresFiltros.Igual, New TValue(_Cols.CC_Id))
            End With

            If _Qry.Open Then
                If _Qry.Data.Rows.Count > 0 Then
                    ' Each row becomes a new record filled by column name through late binding on
                    ' Object, so column names here must match the selected fields.
                    _List = _Qry.Data.Rows.Cast(Of Object).[Select](
                        Function(A) New TRegExp_Orden_Servicio_Par With {
                             .Emp_Id = A("Emp_Id"),
                             .Orden_Id = A("Orden_Id"),
                             .CC_Id = A("CC_Id"),
                             .Servicio_id = A("Servicio_id"),
                             .Servicio_Monto = A("Servicio_Monto"),
                             .Servicio_Impuesto = A("Servicio_Impuesto"),
                             .Servicio_Total = A("Servicio_Total")
                        }).ToList()
                Else
                    _List = New List(Of TRegExp_Orden_Servicio_Par)
                End If
            Else
                Save_Msg(Me, _Qry.MSG_Error, "Lista")
                _MsgError = _Qry.MSG_Error
                _List = Nothing
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Lista")
            _MsgError = ex.Message
            _List = Nothing
        End Try

        Return _List
    End Function

    Protected Overrides Function GetNext_Identity() As Long
        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' Precondition: _Data.Tables(0) has at least one row, which ListKey guarantees by checking
    ''' RowCount before calling this; an empty table would throw here.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()

        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id = .Item("Emp_Id")
            _Cols.Orden_Id = .Item("Orden_Id")
            _Cols.CC_Id = .Item("CC_Id")
            _Cols.Servicio_id = .Item("Servicio_id")
            _Cols.Servicio_Monto = .Item("Servicio_Monto")
            _Cols.Servicio_Impuesto = .Item("Servicio_Impuesto")
            _Cols.Servicio_Total = .Item("Servicio_Total")
        End With
    End Sub
End Class

' Reads rows of Exp_Suborden_Detalle through TQuery; write operations are not provided. A single
' TRegExp_Suborden_Detalle in _Cols carries the key values in and, after ListKey, the found row
' out. ListKey needs the full five-part key and loads the match through Record_Load into the
' inherited data set. ListaPorOrden takes the order number as an argument and returns a separate
' list without changing _Cols. Errors are logged with Save_Msg under the method's name and copied
' into _MsgError.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES

Public Class TExp_Suborden_Detalle
    Inherits TManagerTable
    ''' <summary>
    ''' Holds the filter keys read by ListKey and ListaPorOrden and, after a successful ListKey,
    ''' every column of the loaded row.
    ''' </summary>
    Private _Cols As New TRegExp_Suborden_Detalle
    Public Sub New(pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    ''' <summary>
    ''' Replacing this record replaces what ListKey filters on and what Record_Load fills.
    ''' </summary>
    Public Property Col As TRegExp_Suborden_Detalle
        Get
            Return _Cols
        End Get
        Set(value As TRegExp_Suborden_Detalle)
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
    ''' Matches on Emp_Id, Suc_Id, Orden_Id, CC_Id and Articulo_Id from _Cols, so all five must be
    ''' set before the call. On no match it returns False with _Eof set and _Cols reset by
    ''' Initialize, losing the supplied keys. On a failed query or exception it returns False and
    ''' leaves _Cols unchanged.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim _Qry As New TQuery(_Transaccion.Conexion)

            With _Qry
                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "Suc_Id"))
                .Selected(New TField("A", "Orden_Id"))
                .Selected(New TField("A", "CC_Id"))
                .Selected(New TField("A", "Articulo_Id"))
                .Selected(New TField("A", "Detalle_Pedido"))
                .Selected(New TField("A", "Detalle_Facturar"))
                .Selected(New TField("A", "Detalle_Precio_Unit"))
                .Selected(New TField("A", "Detalle_Precio_Original"))
                .From(New TFrom("Exp_Suborden_Detalle", "A", True))

                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                .Where(New TField("A", "Orden_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Orden_Id))
                .Where(New TField("A", "CC_Id"), OperadoresFiltros.Igual, New TValue(_Cols.CC_Id))
                .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))
            End With

            ' A successful Open with zero rows is a normal miss, not an error, and is not logged.
            If _Qry.Open Then
                If _Qry.RowCount > 0 Then
                    _Eof = False
                    ' Clearing first keeps the new result at _Data.Tables(0), the only table
                    ' Record_Load reads; with several matches only the first row is loaded.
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
    ''' Filters on Emp_Id and CC_Id from _Cols plus pOrdenId, but not on Suc_Id or Articulo_Id, so
    ''' the list spans every Suc_Id and article of that order. Unlike Lista in the order-service
    ''' class, the order filter is always applied, so pOrdenId = 0 matches only rows whose Orden_Id
    ''' is 0.
    ''' </summary>
    Public Function ListaPorOrden(pOrdenId As Integer) As List(Of TRegExp_Suborden_Detalle)
        Dim _List As List(Of TRegExp_Suborden_Detalle) = Nothing
        Try
            Dim _Qry As New TQuery(_Transaccion.Conexion)

            With _Qry
                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "Suc_Id"))
                .Selected(New TField("A", "Orden_Id"))
                .Selected(New TField("A", "CC_Id"))
                .Selected(New TField("A", "Articulo_Id"))
                .Selected(New TField("A", "Detalle_Pedido"))
                .Selected(New TField("A", "Detalle_Facturar"))
                .Selected(New TField("A", "Detalle_Precio_Unit"))
                .Selected(New TField("A", "Detalle_Precio_Original"))
                .From(New TFrom("Exp_Suborden_Detalle", "A", True))

                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                ' The order number comes from the argument, so _Cols.Orden_Id is ignored here and
                ' this call does not alter it.
                .Where(New TField("A", "Orden_Id"), OperadoresFiltros.Igual, New TValue(pOrdenId))
                .Where(New TField("A", "CC_Id"), OperadoresFiltros.Igual, New TValue(_Cols.CC_Id))
            End With

            If _Qry.Open Then
                If _Qry.Data.Rows.Count > 0 Then
                    ' Every selected column is copied by name into a new record through late
                    ' binding; a column missing from the select list would fail here and end in
                    ' the Catch, returning Nothing.
                    _List = _Qry.Data.Rows.Cast(Of Object).[Select](
                        Function(A) New TRegExp_Suborden_Detalle With {
                             .Emp_Id = A("Emp_Id"),
                             .Suc_Id = A("Suc_Id"),
                             .Orden_Id = A("Orden_Id"),
                             .CC_Id = A("CC_Id"),
                             .Articulo_Id = A("Articulo_Id"),
                             .Detalle_Pedido = A("Detalle_Pedido"),
                             .Detalle_Facturar = A("Detalle_Facturar"),
                             .Detalle_Precio_Unit = A("Detalle_Precio_Unit"),
                             .Detalle_Precio_Original = A("Detalle_Precio_Original")
                        }).ToList()
                Else
                    ' Empty list for a query that ran and found nothing, so callers can tell it
                    ' apart from the Nothing returned on failure.
                    _List = New List(Of TRegExp_Suborden_Detalle)
                End If
            Else
                Save_Msg(Me, _Qry.MSG_Error, "ListaPorOrden")
                _MsgError = _Qry.MSG_Error
                _List = Nothing
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, "ListaPorOrden")
            _MsgError = ex.Message
            _List = Nothing
        End Try

        Return _List
    End Function

    Protected Overrides Function GetNext_Identity() As Long
        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' Expects at least one row in _Data.Tables(0), which ListKey ensures through its RowCount
    ''' check; all nine fields of _Cols are overwritten from the first row.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()

        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id = .Item("Emp_Id")
            _Cols.Suc_Id = .Item("Suc_Id")
            _Cols.Orden_Id = .Item("Orden_Id")
            _Cols.CC_Id = .Item("CC_Id")
            _Cols.Articulo_Id = .Item("Articulo_Id")
            _Cols.Detalle_Pedido = .Item("Detalle_Pedido")
            _Cols.Detalle_Facturar = .Item("Detalle_Facturar")
            _Cols.Detalle_Precio_Unit = .Item("Detalle_Precio_Unit")
            _Cols.Detalle_Precio_Original = .Item("Detalle_Precio_Original")
        End With
    End Sub
End Class

' Keeps the Aseguradora_Articulo table, which pairs an Aseguradora_Id with an Articulo_Id and a
' discount, in step with the single record held in Col. Insert, Modify and Remove build statements
' from Col's values over the connection of the inherited _Transaccion. ListKey and
' ListKey_Articulo read the matching rows into the inherited _Data and copy the first one back
' into Col through Record_Load. List fills _Data without loading Col, while Lista returns its rows
' as a new list of records. The public query and write methods catch their errors, log them with
' Save_Msg and leave the text in _MsgError, returning False or Nothing instead of throwing.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Mensajes
Public Class TAseguradoraArticulo
    Inherits TManagerTable
    ''' <summary>
    ''' Current record. Callers fill it through Col before Insert, Modify or Remove. Record_Load
    ''' overwrites it, and Initialize resets it after a lookup miss and after List.
    ''' </summary>
    Private _Cols As TRegAseguradoraArticulo
    Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
        _Cols = New TRegAseguradoraArticulo()
    End Sub
    ''' <summary>
    ''' The getter hands out the same instance, so changes made on the returned object are what the
    ''' next Insert or Modify writes.
    ''' </summary>
    Public Property Col() As TRegAseguradoraArticulo
        Get
            Col = _Cols
        End Get
        Set(ByVal value As TRegAseguradoraArticulo)
            _Cols = value
        End Set
    End Property
    ''' <summary>
    ''' Col.Id is not sent. The key is read back afterwards, and the update date is the time of the
    ''' call, not a value from Col.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            Dim VInsert As New TInsert(_Transaccion.Conexion)
            VInsert.Table = "Aseguradora_Articulo"
            VInsert.Into("Aseguradora_Id", New TValue(_Cols.Aseguradora_Id))
            VInsert.Into("Articulo_Id", New TValue(_Cols.Articulo_Id))
            VInsert.Into("Aseguradora_Articulo_Descuento", New TValue(_Cols.Articulo_Descuento))
            VInsert.Into("ArticuloAseg_Fec_Actualizacion", New TValue(Now))
            If VInsert.Execute Then
                Dim Qconsult As TQuery = New TQuery(_Transaccion.Conexion)
                ' Reads this session's identity back so Col.Id refers to the new row. If this read
                ' fails, Insert still returns True and Col.Id keeps its previous value.
                Qconsult.Selected(New TField("@@IDENTITY"))
                If (Qconsult.Open) Then
                    ' The first column of the first row of the result is taken as the new key.
                    _Cols.Id = Qconsult.Data.Rows(0).Item(0)
                End If
                Return True
            Else
                ' The message is logged under the method name and kept in _MsgError for the
                ' caller.
                Save_Msg(Me, VInsert.MSG_Error, "Insert")
                _MsgError = VInsert.MSG_Error
                Return False
            End If
        Catch ex As Exception
            ' Exceptions are logged with their Source rather than the method name.
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    Public Overrides Function Modify() As Boolean
        Try
            Dim Modif As New TUpdate(_Transaccion.Conexion)
            Modif.Table = "Aseguradora_Articulo"
            ' The ids, the discount and the update date from Col are written. The row is
            ' matched by Col.Id alone.
            Modif.SetValue("Aseguradora_Id", New TValue(_Cols.Aseguradora_Id))
            Modif.SetValue("Articulo_Id", New TValue(_Cols.Articulo_Id))
            Modif.SetValue("Aseguradora_Articulo_Descuento", New TValue(_Cols.Articulo_Descuento))
            ' Now comes from the machine running this code at the moment of the call.
            Modif.SetValue("ArticuloAseg_Fec_Actualizacion", New TValue(Now))
            Modif.Where(New TField("Aseguradora_Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Id))
            If Modif.Execute Then
                Return True
            Else
                Save_Msg(Me, Modif.MSG_Error, "Modify")
                _MsgError = Modif.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Unlike Modify, the delete adds a condition on Col.Aseguradora_Id as well as Col.Id.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim VDelete As New TDelete(_Transaccion.Conexion)
            VDelete.Table = "Aseguradora_Articulo"
            VDelete.Where(New TField("Aseguradora_Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Id))
            VDelete.Where(New TField("Aseguradora_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Aseguradora_Id))

            If VDelete.Execute Then
                Return True
            Else
                Save_Msg(Me, VDelete.MSG_Error, "Remove")
                _MsgError = VDelete.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Looks up the row whose key is Col.Id. On a miss, Col is reset by Initialize, so the Id used
    ''' for the lookup is lost afterwards. A miss and a query failure both return False, but only a
    ''' miss sets _Eof to True.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim Consult As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
            Consult.Selected(New TField("A", "Aseguradora_Articulo_Id"))
            Consult.Selected(New TField("A", "Aseguradora_Id"))
            Consult.Selected(New TField("A", "Articulo_Id"))
            Consult.Selected(New TField("A", "Aseguradora_Articulo_Descuento"))
            Consult.From(New TFrom("Aseguradora_Articulo", "A", True))
            Consult.Where(New TField("Aseguradora_Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Id))
            If Consult.Open Then
                If Consult.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    _Data.Tables.Add(Consult.Data)
                    ' Record_Load reads Tables(0).Rows(0), so it needs this result to be the first
                    ' table in _Data and to have a row. The RowCount check guards the second need.
                    Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Save_Msg(Me, Consult.MSG_Error, "ListKey")
                _MsgError = Consult.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' TipoFiltro selects the filter. Nombre matches Articulo_Id with Parecido against
    ''' Param.Articulo, and ID matches the link key against Param.Id. Any other value adds no
    ''' filter, and every row is returned ordered by Articulo_Id.
    ''' </summary>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try
            Dim Consult As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
            Consult.Selected(New TField("A", "Aseguradora_Articulo_Id"))
            Consult.Selected(New TField("A", "Aseguradora_Id"))
            Consult.Selected(New TField("A", "Articulo_Id"))
            Consult.Selected(New TField("A", "Aseguradora_Articulo_Descuento"))
            Consult.From(New TFrom("Aseguradora_Articulo", "A", True))
            If Param.TipoFiltro = TParam.Nombre Then
                Consult.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Parecido, New TConjunto(Param.Articulo))
            ElseIf Param.TipoFiltro = TParam.ID Then
                Consult.Where(New TField("A", "Aseguradora_Articulo_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            End If
            Consult.OrdenBy(New TField("A", "Articulo_Id"), TipoOrden.Ascendente)
            If (Consult.Open) Then
                ' An empty result still returns True. For example, 0 rows gives _Eof = True and a
                ' True result, so callers must check _Eof rather than the return value.
                _Eof = (Consult.RowCount <= 0)
                Clear()
                _Data.Tables.Add(Consult.Data)
                _MsgError = ""
                ' List leaves the rows in _Data only. Col is reset instead of loaded from the
                ' first row.
                _Cols.Initialize()
                Return True
            End If
            Save_Msg(Me, Consult.MSG_Error, "List")
            _MsgError = Consult.MSG_Error
            Return False
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Rows are always restricted to Aseguradora_Id = Param.Id. Param.Nombre then narrows them:
    ''' with Nombre it is matched against Articulo_Id with Parecido, and with ID it is compared to
    ''' the link's own key. No rows yields an empty list, and a failure yields Nothing.
    ''' </summary>
    Public Function Lista(ByVal Param As ParamFilter) As List(Of TRegAseguradoraArticulo)
        Try
            Dim Consult As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
            Dim DListado As List(Of TRegAseguradoraArticulo) = New List(Of TRegAseguradoraArticulo)
            ' The aliases give the columns the names that the LINQ projection below reads, such as
            ' A("Id").
            Consult.Selected(New TField("A", "Aseguradora_Articulo_Id", "Id"))
            Consult.Selected(New TField("A", "Aseguradora_Id", "Aseguradora_Id"))
            Consult.Selected(New TField("A", "Articulo_Id", "Articulo_Id"))
            Consult.Selected(New TField("A", "Aseguradora_Articulo_Descuento", "Articulo_Descuento"))
            Consult.From(New TFrom("Aseguradora_Articulo", "A", True))
            Consult.Where(New TField("A", "Aseguradora_Id"), OperadoresFiltros.Igual, New TConjunto(Param.Id))
            If Param.TipoFiltro = TParam.Nombre Then
                Consult.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            ElseIf Param.TipoFiltro = TParam.ID Then
                Consult.Where(New TField("A", "Aseguradora_Articulo_Id"), OperadoresFiltros.Igual, New TValue(Param.Nombre))
            End If
            Consult.OrdenBy(New TField("A", "Articulo_Id"), TipoOrden.Ascendente)
            If (Consult.Open) Then
                DListado = (From A In Consult.Data.Rows Select New TRegAseguradoraArticulo With {
                                .Id = A("Id"),
                                .Aseguradora_Id = A("Aseguradora_Id"),
                                .Articulo_Id = A("Articulo_Id"),
                                .Articulo_Descuento = A("Articulo_Descuento")}).ToList()
            Else
                ' Throwing sends a failed query to the Catch, where it is logged and Nothing is
                ' returned.
                Throw New Exception(Consult.MSG_Error)
            End If
            Lista = DListado
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Lista = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Finds the link for the pair Col.Aseguradora_Id and Col.Articulo_Id. A hit, a miss and an
    ''' error are handled the same way as in ListKey, except that errors are logged under a fixed
    ''' name.
    ''' </summary>
    Public Function ListKey_Articulo() As Boolean
        Try
            Dim Consult As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
            Consult.Selected(New TField("A", "Aseguradora_Articulo_Id"))
            Consult.Selected(New TField("A", "Aseguradora_Id"))
            Consult.Selected(New TField("A", "Articulo_Id"))
            Consult.Selected(New TField("A", "Aseguradora_Articulo_Descuento"))
            Consult.From(New TFrom("Aseguradora_Articulo", "A", True))
            Consult.Where(New TField("Aseguradora_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Aseguradora_Id))
            Consult.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))
            If Consult.Open Then
                If Consult.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    _Data.Tables.Add(Consult.Data)
                    Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Throw New Exception(Consult.MSG_Error)
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "ListKey_Articulo")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Protected Overrides Function GetNext_Identity() As Long
        Return 0

    End Function
    ''' <summary>
    ''' Copies the first row of _Data's first table into Col, so at least one row must be loaded
    ''' before calling it. Id and Aseguradora_Id are copied without a null check.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        Dim Fila As DataRow = _Data.Tables(0).Rows(0)
        _Cols.Id = Fila("Aseguradora_Articulo_Id")
        _Cols.Aseguradora_Id = Fila("Aseguradora_Id")
        ' A DBNull Articulo_Id becomes an empty string, and a DBNull discount on the next line
        ' becomes 0.
        _Cols.Articulo_Id = IIf(Not IsDBNull(Fila("Articulo_Id")), Fila("Articulo_Id"), "")
        _Cols.Articulo_Descuento = IIf(Not IsDBNull(Fila("Aseguradora_Articulo_Descuento")), Fila("Aseguradora_Articulo_Descuento"), 0)
        Fila = Nothing
    End Sub
End Class

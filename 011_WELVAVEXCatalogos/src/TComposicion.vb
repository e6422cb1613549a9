' Keeps the rows of Articulo_Composicion, where each row says that an article (Articulo_Id) of a
' company (Emp_Id) contains a component article (Primario_Id) in a given quantity. The current key
' and quantity live in _Cols. Insert, Modify, Remove and ListKey act on that one row, while List
' loads an article's whole component list into _Data and Guardar_Composicion writes such a list
' back in one pass. After rows are added or removed, the article's composite flag is recomputed
' from the rows left and written through TArticulo. Most methods catch failures, log them with
' Save_Msg, keep the text in _MsgError and return False instead of throwing.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES.Metodos
Public Class TComposicion
    Inherits TManagerTable
    ''' <summary>
    ''' Current row: the key and quantity that the write statements use, and the target that
    ''' Record_Load fills. The Col setter replaces the whole object.
    ''' </summary>
    Private _Cols As New TRegComposicion
    Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub
    Public Property Col() As WELVAVEX.AccesoTablas.TRegComposicion
        Get
            Return _Cols
        End Get
        Set(ByVal Value As WELVAVEX.AccesoTablas.TRegComposicion)
            _Cols = Value
        End Set
    End Property
    ''' <summary>
    ''' Adds the row described by _Cols, stamped with the current time. Only when the insert
    ''' succeeds is the composite flag recomputed, so the article is marked composite once it has
    ''' its first component.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try

            Dim _sql As New TInsert(_Transaccion.Conexion)
            _sql.Table = "Articulo_Composicion"
            _sql.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            _sql.Into("Articulo_Id", New TValue(_Cols.Articulo_Id))
            _sql.Into("Primario_Id", New TValue(_Cols.Primario_Id))
            _sql.Into("Composicion_Cantidad", New TValue(_Cols.Cantidad))
            _sql.Into("Composicion_Fec_Actualizacion", New TValue(Now))
            If _sql.Execute Then
                ' Throwing sends a flag-update failure to the catch below, so it is logged and
                ' reported as False just like a failed insert.
                If Not Modificar_EsCompuesto() Then Throw New Exception(MSG_Error)
                Return True
            Else
                Save_Msg(Me, _sql.MSG_Error, "Insert")
                _MsgError = _sql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Changes only the quantity and timestamp of the row matched by all three key fields. The
    ''' composite flag is not recomputed because the set of rows stays the same. In a Boolean
    ''' function, Return Nothing yields False.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try

            Dim _sql As New TUpdate(_Transaccion.Conexion)
            _sql.Table = "Articulo_Composicion"
            _sql.SetValue("Composicion_Cantidad", New TValue(_Cols.Cantidad))
            _sql.SetValue("Composicion_Fec_Actualizacion", New TValue(Now))
            _sql.Where(New TField("Emp_Id"), , New TValue(_Cols.Emp_Id))
            _sql.Where(New TField("Articulo_Id"), , New TValue(_Cols.Articulo_Id))
            _sql.Where(New TField("Primario_Id"), , New TValue(_Cols.Primario_Id))
            If _sql.Execute Then
                Return True
            Else
                Save_Msg(Me, _sql.MSG_Error, "Modify")
                _MsgError = _sql.MSG_Error
                Return Nothing
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Deletes the single row matched by the full key, then recomputes the composite flag. Removing
    ''' an article's last component therefore clears its flag.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try

            Dim _sql As New TDelete(_Transaccion.Conexion)
            _sql.Table = "Articulo_Composicion"
            _sql.Where(New TField("Emp_Id"), , New TValue(_Cols.Emp_Id))
            _sql.Where(New TField("Articulo_Id"), , New TValue(_Cols.Articulo_Id))
            _sql.Where(New TField("Primario_Id"), , New TValue(_Cols.Primario_Id))
            If _sql.Execute Then
                If Not Modificar_EsCompuesto() Then Throw New Exception(MSG_Error)
                Return True
            Else
                Save_Msg(Me, _sql.MSG_Error, "Remove")
                _MsgError = _sql.MSG_Error
                Return Nothing
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Loads the one row matching the full key in _Cols. On a hit, _Data is replaced and _Cols is
    ''' refreshed from it. On a miss, _Eof is set, _Cols is reset and False is returned with "No hay
    ''' datos".
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try


            Dim _sql As New TQuery(_Transaccion.Conexion)
            _sql.Selected(New TField("A", "Emp_Id"))
            _sql.Selected(New TField("A", "Articulo_Id"))
            _sql.Selected(New TField("A", "Primario_Id"))
            _sql.Selected(New TField("A", "Composicion_Cantidad"))
            _sql.From(New TFrom("Articulo_Composicion", "A", True))
            _sql.Where(New TField("A", "Emp_Id"), , New TValue(_Cols.Emp_Id))
            _sql.Where(New TField("A", "Articulo_Id"), , New TValue(_Cols.Articulo_Id))
            _sql.Where(New TField("A", "Primario_Id"), , New TValue(_Cols.Primario_Id))

            If _sql.Open() Then
                If _sql.RowCount > 0 Then
                    _Eof = False
                    ' Clear must run before the add so that Tables(0) is this result, which is the
                    ' table Record_Load reads.
                    Clear()
                    _Data.Tables.Add(_sql.Data)
                    Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"

                    _Cols.Initialize()
                    Return False
                End If
            Else
                Save_Msg(Me, _sql.MSG_Error, "ListKey")
                _MsgError = _sql.MSG_Error
                Return Nothing
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Lists the components of Param.Articulo. The id is first resolved with Determina_Equivalente,
    ''' so an equivalent id reads the composition of the article it maps to. A nonzero Sucursal adds
    ''' Articulo_x_Sucursal for that branch and a Costo column; with Sucursal 0 only name and
    ''' quantity are read. The aliases Id and Cantidad are the column names Guardar_Composicion
    ''' reads back.
    ''' </summary>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try
            Dim _sql As New TQuery(_Transaccion.Conexion)
            If Param.Sucursal <> 0 Then
                With _sql
                    .Selected(New TField("A", "Primario_Id", "Id"))
                    .Selected(New TField("B", "Articulo_Nombre", "Nombre"))
                    .Selected(New TField("A", "Composicion_Cantidad", "Cantidad"))
                    .Selected(New TField("C", "AxS_Costo_Actual", "Costo"))
                    .From(New TFrom("Articulo_Composicion", "A", True))
                    .From(New TFrom("Articulo_Info", "B", True))
                    .From(New TFrom("Articulo_x_Sucursal", "C", True))
                    .Where(New TField("B", "Emp_Id"), , New TField("A", "Emp_Id"))
                    .Where(New TField("B", "Articulo_Id"), , New TField("A", "Primario_Id"))
                    .Where(New TField("C", "Emp_Id"), , New TField("A", "Emp_Id"))
                    .Where(New TField("C", "Articulo_Id"), , New TField("A", "Primario_Id"))
                    .Where(New TField("A", "Emp_Id"), , New TValue(Param.Empresa))
                    .Where(New TField("A", "Articulo_Id"), , New TValue(Determina_Equivalente(Param.Empresa, Param.Articulo)))
                    .Where(New TField("C", "Suc_Id"), , New TValue(Param.Sucursal))
                    .OrdenBy(New TField("B", "Articulo_Nombre"))
                End With
            Else
                With _sql
                    .Selected(New TField("A", "Primario_Id", "Id"))
                    .Selected(New TField("B", "Articulo_Nombre", "Nombre"))
                    .Selected(New TField("A", "Composicion_Cantidad", "Cantidad"))
                    .From(New TFrom("Articulo_Composicion", "A", True))
                    .From(New TFrom("Articulo_Info", "B", True))
                    .Where(New TField("A", "Emp_Id"), , New TValue(Param.Empresa))
                    .Where(New TField("A", "Articulo_Id"), , New TValue(Determina_Equivalente(Param.Empresa, Param.Articulo)))
                    .Where(New TField("B", "Emp_Id"), , New TField("A", "Emp_Id"))
                    .Where(New TField("B", "Articulo_Id"), , New TField("A", "Primario_Id"))
                    .OrdenBy(New TField("B", "Articulo_Nombre"))
                End With
            End If


            ' Unlike ListKey, an empty result still returns True. _Eof tells the caller there are
            ' no rows, and _Cols is reset rather than loaded, since the rows are components rather
            ' than a single record.
            If _sql.Open() Then
                _Eof = (_sql.RowCount <= 0)
                Clear()
                _Data.Tables.Add(_sql.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, _sql.MSG_Error, "List")
                _MsgError = _sql.MSG_Error
                Return Nothing
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Replaces the whole composition of _Cols.Emp_Id and _Cols.Articulo_Id. It deletes every
    ''' existing row for that article, then inserts one row per row of _Data.Tables(0), reusing
    ''' _Cols as the insert buffer. For example, a table of 3 rows gives one delete, 3 inserts and a
    ''' flag of True, while an empty table gives only the delete and a flag of False.
    ''' </summary>
    Public Function Guardar_Composicion() As Boolean
        Try

            Dim _sql As New TDelete(_Transaccion.Conexion)
            _sql.Table = "Articulo_Composicion"
            _sql.Where(New TField("Emp_Id"), , New TValue(_Cols.Emp_Id))
            _sql.Where(New TField("Articulo_Id"), , New TValue(_Cols.Articulo_Id))
            If _sql.Execute Then
                ' Requires _Data to hold a table at index 0 with Id and Cantidad columns, as List
                ' produces. A null Cantidad makes CDbl throw, and the catch handles it.
                For Each dr As DataRow In _Data.Tables(0).Rows
                    _Cols.Primario_Id = CStr(dr.Item("Id"))
                    _Cols.Cantidad = CDbl(dr.Item("Cantidad"))
                    ' The first failed insert ends the loop. The delete and any earlier inserts
                    ' have already been sent on the connection.
                    If Not Insert() Then Return Nothing
                Next
                ' The flag comes from the in-memory row count, not from querying the table again.
                Dim _CompuestoTemp As Boolean = False
                If _Data.Tables(0).Rows.Count > 0 Then _CompuestoTemp = True
                Dim _Param As New WELVAVEX.AccesoTablas.ParamFilter
                _Param.Empresa = _Cols.Emp_Id
                _Param.Articulo = _Cols.Articulo_Id
                Dim oArt As New WELVAVEX.Catalogos.TArticulo(_Transaccion.Conexion)
                oArt.ModificarArticuloCompuesto(_Param, _CompuestoTemp)
                Return True
            Else
                Save_Msg(Me, _sql.MSG_Error, "Guardar_Composicion")
                _MsgError = _sql.MSG_Error
                Return Nothing
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function
    Private Sub ActualizarCant()
        Dim _sql As New TUpdate(_Transaccion.Conexion)
        _sql.Table = "Articulo_Composicion"
        _sql.SetValue("Composicion_Cantidad", New TValue(_Cols.Cantidad))
        _sql.SetValue("Composicion_Fec_Actualizacion", New TValue(Now))
        _sql.Where(New TField("Emp_Id"), , New TValue(_Cols.Emp_Id))
        _sql.Where(New TField("Articulo_Id"), , New TValue(_Cols.Articulo_Id))
        _sql.Where(New TField("Primario_Id"), , New TValue(_Cols.Primario_Id))
        _sql.Execute()
    End Sub
    ''' <summary>
    ''' Copies the first row of _Data.Tables(0) into a freshly reset _Cols, so at least one row must
    ''' exist, as ListKey checks. A null quantity becomes 0 through the "0" fallback, while the key
    ''' columns are converted directly.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id = CInt(.Item("Emp_Id"))
            _Cols.Articulo_Id = CStr(.Item("Articulo_Id"))
            _Cols.Primario_Id = CStr(.Item("Primario_Id"))
            _Cols.Cantidad = CDbl(IIf(Not IsDBNull(.Item("Composicion_Cantidad")), .Item("Composicion_Cantidad"), "0"))
        End With
    End Sub
    ''' <summary>
    ''' No identity is generated, because rows are keyed by the Emp_Id, Articulo_Id and Primario_Id
    ''' values the caller puts in _Cols.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Return 1
    End Function
    ''' <summary>
    ''' Maps an article id to the Articulo_Id registered for it. It first looks in
    ''' Articulo_Equivalente by Equivalente_Id, then in Dum14 by Dum_Id, and returns pArt_id
    ''' unchanged if neither has a row. For example, if "X" is stored as an equivalent of "Y", the
    ''' result is "Y". A failed query or an exception also returns pArt_id and leaves the message in
    ''' _MsgError.
    ''' </summary>
    Public Function Determina_Equivalente(ByVal pEmp_id As Integer, ByVal pArt_id As String) As String
        Try
            Dim _SQLpri As New TQuery(_Transaccion.Conexion)
            _SQLpri.Selected(New TField("A", "Articulo_Id"))
            _SQLpri.From(New TFrom("Articulo_Equivalente", "A", True))
            _SQLpri.Where(New TField("Emp_Id"), , New TValue(pEmp_id))
            _SQLpri.Where(New TField("A", "Equivalente_Id"), , New TValue(pArt_id))

            If _SQLpri.Open() Then
                If _SQLpri.RowCount > 0 Then
                    Return CStr(_SQLpri.Data.Rows(0).Item("Articulo_Id"))
                Else
                    ' Clear lets the same query object run the second lookup without the first
                    ' lookup's fields and conditions.
                    _SQLpri.Clear()
                    _SQLpri.Selected(New TField("A", "Articulo_Id"))
                    _SQLpri.From(New TFrom("Dum14", "A", True))
                    _SQLpri.Where(New TField("Emp_Id"), , New TValue(pEmp_id))
                    _SQLpri.Where(New TField("A", "Dum_Id"), , New TValue(pArt_id))
                    If _SQLpri.Open() Then
                        If _SQLpri.RowCount > 0 Then
                            Return CStr(_SQLpri.Data.Rows(0).Item("Articulo_Id"))
                        Else
                            Return pArt_id
                        End If
                    Else
                        _MsgError = _SQLpri.MSG_Error
                        Return pArt_id
                    End If
                End If
            Else
                _MsgError = _SQLpri.MSG_Error
                Return pArt_id
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return pArt_id
        End Try
    End Function
    ''' <summary>
    ''' Checks whether any Articulo_Composicion row remains for _Cols.Articulo_Id and _Cols.Emp_Id,
    ''' and passes True or False to TArticulo.Modificar_EsCompuesto. Insert and Remove depend on its
    ''' False result to report a failed flag update.
    ''' </summary>
    Private Function Modificar_EsCompuesto() As Boolean
        Try

            Dim _Compuesto As Boolean = False
            Dim _SQLArt As New TQuery(_Transaccion.Conexion)
            _SQLArt.Selected(New TField("A", "Articulo_Id"))
            _SQLArt.From(New TFrom("Articulo_Composicion", "A", True))
            _SQLArt.Where(New TField("A", "Articulo_Id"), , New TValue(_Cols.Articulo_Id))
            _SQLArt.Where(New TField("A", "Emp_Id"), , New TValue(_Cols.Emp_Id))
            If _SQLArt.Open Then
                If _SQLArt.RowCount > 0 Then _Compuesto = True
            Else
                Save_Msg(Me, _SQLArt.MSG_Error, "Modificar_EsCompuesto")
                _MsgError = _SQLArt.MSG_Error
                Return False
            End If
            Dim _oArt As New TArticulo(_Transaccion.Conexion)
            _oArt.Modificar_EsCompuesto(_Cols.Articulo_Id, _Compuesto)
            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Modificar_EsCompuesto")
            _MsgError = ex.Message
            Return False
        End Try
    End Function
End Class

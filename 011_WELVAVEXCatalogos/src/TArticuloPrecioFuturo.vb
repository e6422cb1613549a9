' Reads and writes scheduled price changes through the query builders, with Col as the one record
' every method reads its key from and loads into. Insert, Modify and Remove each open a
' transaction on _Transaccion, run the header statement and the detail helpers inside it, and
' commit. On failure they log the error, store it in _MsgError and roll back. ListKey loads a
' header into _Data and Col through Record_Load, then reads its lists with the key that row
' supplied. The helpers report failures as exceptions so the calling method's Catch handles them.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

''' <summary>
''' Scheduled price changes: a header in Precio_Futuro_Enc (description, application date, state,
''' user), its article prices in Precio_Futuro_Det and the branches it goes to in
''' Precio_Futuro_Det_Sucursal. A header is keyed by Emp_Id, Suc_Id and PF_Id; PF_Id is numbered per
''' company.
''' </summary>
Public Class TArticuloPrecioFuturo
    Inherits WELVAVEX.AccesoTablas.TManagerTable

    ''' <summary>
    ''' Shared by every method: writes take their key and values from it, and ListKey and
    ''' Record_Load replace it with a new record.
    ''' </summary>
    Private _Cols As New TRegArticuloPrecioFuturoEncabezado

    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    ''' <summary>
    ''' The setter replaces the whole record, so a caller can fill one and then call Insert, Modify
    ''' or Remove.
    ''' </summary>
    Public Property Col() As TRegArticuloPrecioFuturoEncabezado
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegArticuloPrecioFuturoEncabezado)
            _Cols = value
        End Set
    End Property

    ''' <summary>
    ''' Writes the header under the company's next PF_Id (left in Col.PF_Id) with its detail and
    ''' branch rows, in one transaction.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            ' GetNext_Identity reads the numbering after BeginTransaction, so that read shares the
            ' transaction with the inserts that use it.
            _Transaccion.BeginTransaction()
            ' Example: headers 1, 2 and 5 in the company give PF_Id 6. The number is kept in Col
            ' for the detail rows and for the caller.
            _Cols.PF_Id = CInt(GetNext_Identity())
            Dim Ins As New TInsert(_Transaccion.Conexion)
            Ins.Table = "Precio_Futuro_Enc"
            Ins.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            Ins.Into("Suc_Id", New TValue(_Cols.Suc_Id))
            Ins.Into("PF_Id", New TValue(_Cols.PF_Id))
            Ins.Into("PF_Descripcion", New TValue(_Cols.Descripcion))
            Ins.Into("PF_Fecha_Aplicacion", New TValue(_Cols.Fecha_Aplicacion))
            Ins.Into("PF_Estado", New TValue(_Cols.Estado))
            Ins.Into("Usuario_Id", New TValue(_Cols.Usuario))
            Ins.Into("PF_Fec_Actualizacion", New TValue(Now))
            ' A failed statement becomes an exception, so the single Catch below rolls back the
            ' header and its lists together.
            If Not Ins.Execute Then Throw New Exception(Ins.MSG_Error)
            Guardar_Detalle()
            _Transaccion.Commit()
            Return True
        Catch ex As Exception
            ' Logged under this class's type name, then kept in _MsgError for the caller.
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Rewrites the header's fields, and replaces its detail and branch rows with Col's lists.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            _Transaccion.BeginTransaction()
            Dim Upd As New TUpdate(_Transaccion.Conexion)
            Upd.Table = "Precio_Futuro_Enc"
            Upd.SetValue("PF_Descripcion", New TValue(_Cols.Descripcion))
            Upd.SetValue("PF_Fecha_Aplicacion", New TValue(_Cols.Fecha_Aplicacion))
            Upd.SetValue("PF_Estado", New TValue(_Cols.Estado))
            Upd.SetValue("Usuario_Id", New TValue(_Cols.Usuario))
            Upd.SetValue("PF_Fec_Actualizacion", New TValue(Now))
            ' The Where uses the full three-column key, so only that one header changes.
            Upd.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Upd.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            Upd.Where(New TField("PF_Id"), OperadoresFiltros.Igual, New TValue(_Cols.PF_Id))
            If Not Upd.Execute Then Throw New Exception(Upd.MSG_Error)
            ' Delete then re-insert: with Col.Detalle or Col.Sucursal left Nothing, the old rows
            ' are still deleted and none are written back, so the header ends up without that
            ' list.
            Borrar_Detalle()
            Guardar_Detalle()
            _Transaccion.Commit()
            Return True
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes the header of Col's company, branch and PF_Id with its detail and branch rows.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            _Transaccion.BeginTransaction()
            ' Child rows go first; if the header delete then fails, RollBack restores them.
            Borrar_Detalle()
            Dim Del As New TDelete(_Transaccion.Conexion)
            Del.Table = "Precio_Futuro_Enc"
            Del.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Del.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            Del.Where(New TField("PF_Id"), OperadoresFiltros.Igual, New TValue(_Cols.PF_Id))
            If Not Del.Execute Then Throw New Exception(Del.MSG_Error)
            _Transaccion.Commit()
            Return True
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads the header of Col's company and PF_Id with its detail and branch lists.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim Qry As TQuery = Consulta_Encabezado()
            ' Suc_Id is not filtered: GetNext_Identity numbers PF_Id over the whole company, so
            ' Emp_Id and PF_Id find one header among the rows this class writes, and the caller
            ' need not know the branch.
            Qry.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Qry.Where(New TField("A", "PF_Id"), OperadoresFiltros.Igual, New TValue(_Cols.PF_Id))
            If Not Qry.Open Then
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Qry.MSG_Error, "ListKey")
                _MsgError = Qry.MSG_Error
                Return False
            End If
            ' An empty result counts as a failure here, and Initialize resets Col so no stale
            ' record remains.
            If Qry.RowCount <= 0 Then
                _Eof = True
                _MsgError = "No hay datos"
                _Cols.Initialize()
                Return False
            End If
            _Eof = False
            Clear()
            _Data.Tables.Add(Qry.Data)
            ' Record_Load replaces Col with the row just read, which fills in Suc_Id. It must run
            ' before Lista_Detalle, which filters by Col.Suc_Id.
            Record_Load()
            ' Either list query throws on failure, which the Catch below turns into False, with
            ' Col already replaced by the header.
            _Cols.Detalle = Lista_Detalle()
            _Cols.Sucursal = Lista_Sucursal()
            Return True
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The headers of Param.Empresa, newest first; TParam.Sucursal keeps one branch's.
    ''' </summary>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try
            Dim Qry As TQuery = Consulta_Encabezado()
            Qry.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            ' Any other TipoFiltro lists every branch of the company.
            If Param.TipoFiltro = TParam.Sucursal Then
                Qry.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Param.Sucursal))
            End If
            ' PF_Id grows by one with each insert, so descending order puts the newest headers
            ' first.
            Qry.OrdenBy("A", "PF_Id", TipoOrden.Descendente)
            If Qry.Open Then
                ' No rows is not an error: the method returns True with _Eof set.
                _Eof = Qry.RowCount <= 0
                Clear()
                _Data.Tables.Add(Qry.Data)
                _MsgError = ""
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Qry.MSG_Error, "List")
                _MsgError = Qry.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The headers (without their lists) of Col.Emp_Id. Nothing on error.
    ''' </summary>
    Public Function Lista() As List(Of TRegArticuloPrecioFuturoEncabezado)
        Try
            Dim Qry As TQuery = Consulta_Encabezado()
            Qry.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Qry.OrdenBy("A", "PF_Id", TipoOrden.Descendente)
            If Not Qry.Open Then Throw New Exception(Qry.MSG_Error)
            ' No rows gives an empty list; Nothing only follows an error.
            Dim Resultado As New List(Of TRegArticuloPrecioFuturoEncabezado)
            ' Encabezado builds each header, and its Detalle and Sucursal lists are not loaded.
            For Each Fila As DataRow In Qry.Data.Rows
                Resultado.Add(Encabezado(Fila))
            Next
            Return Resultado
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The scheduled price changes (PF_Id 0 excluded) that go to branch pSucursalId.
    ''' </summary>
    Public Function ListaXSucursal(ByVal pSucursalId As Integer) As List(Of TRegArticuloPrecioFuturoSucursal)
        Try
            Dim Qry As New TQuery(_Transaccion.Conexion)
            Qry.Selected(New TField("A", "Emp_Id"))
            Qry.Selected(New TField("A", "PF_Id"))
            Qry.Selected(New TField("A", "Suc_Id"))
            Qry.From(New TFrom("Precio_Futuro_Det_Sucursal", "A", True))
            ' There is no Emp_Id filter, so rows of every company that sends a change to this
            ' branch come back, and Emp_Id is read from each row.
            Qry.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pSucursalId))
            Qry.Where(New TField("A", "PF_Id"), OperadoresFiltros.Diferente, New TValue(0))
            If Not Qry.Open Then Throw New Exception(Qry.MSG_Error)
            Return (From Fila As DataRow In Qry.Data.Rows
                    Select New TRegArticuloPrecioFuturoSucursal With {.Emp_Id = CInt(Fila("Emp_Id")),
                                                                     .PF_Id = CInt(Fila("PF_Id")),
                                                                     .Suc_Id = CInt(Fila("Suc_Id"))}).ToList
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The base select has no filters or order, and its columns are exactly those Encabezado reads.
    ''' A caller adds Where and OrdenBy and passes the rows to Encabezado.
    ''' </summary>
    Private Function Consulta_Encabezado() As TQuery
        Dim Qry As New TQuery(_Transaccion.Conexion)
        Qry.Selected(New TField("A", "Emp_Id"))
        Qry.Selected(New TField("A", "Suc_Id"))
        Qry.Selected(New TField("A", "PF_Id"))
        Qry.Selected(New TField("A", "PF_Descripcion"))
        Qry.Selected(New TField("A", "PF_Fecha_Aplicacion"))
        Qry.Selected(New TField("A", "PF_Estado"))
        Qry.Selected(New TField("A", "Usuario_Id"))
        Qry.From(New TFrom("Precio_Futuro_Enc", "A", True))
        Return Qry
    End Function

    Private Function Encabezado(ByVal Fila As DataRow) As TRegArticuloPrecioFuturoEncabezado
        Dim Reg As New TRegArticuloPrecioFuturoEncabezado
        Reg.Initialize()
        Reg.Emp_Id = CInt(Fila("Emp_Id"))
        Reg.Suc_Id = CInt(Fila("Suc_Id"))
        Reg.PF_Id = CInt(Fila("PF_Id"))
        ' A NULL description or state becomes "" and a NULL user becomes 0. A NULL application
        ' date keeps the value Initialize gave.
        Reg.Descripcion = IIf(IsDBNull(Fila("PF_Descripcion")), "", Fila("PF_Descripcion"))
        If Not IsDBNull(Fila("PF_Fecha_Aplicacion")) Then Reg.Fecha_Aplicacion = Fila("PF_Fecha_Aplicacion")
        Reg.Estado = IIf(IsDBNull(Fila("PF_Estado")), "", Fila("PF_Estado"))
        Reg.Usuario = IIf(IsDBNull(Fila("Usuario_Id")), 0, Fila("Usuario_Id"))
        Return Reg
    End Function

    Private Function Lista_Detalle() As List(Of TRegArticuloPrecioFuturoDetalle)
        Dim Qry As New TQuery(_Transaccion.Conexion)
        Qry.Selected(New TField("A", "Articulo_Id"))
        ' Builds PF_Precio1 to PF_Precio6, which are matched to Precio_1 to Precio_6 below.
        For i As Integer = 1 To 6
            Qry.Selected(New TField("A", "PF_Precio" & i))
        Next
        Qry.From(New TFrom("Precio_Futuro_Det", "A", True))
        Qry.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
        Qry.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
        Qry.Where(New TField("A", "PF_Id"), OperadoresFiltros.Igual, New TValue(_Cols.PF_Id))
        ' Throws rather than returning Nothing, so ListKey's Catch reports the failure.
        If Not Qry.Open Then Throw New Exception(Qry.MSG_Error)
        ' The key fields come from Col, not from the rows, since the Where already fixes them.
        Return (From Fila As DataRow In Qry.Data.Rows
                Select New TRegArticuloPrecioFuturoDetalle With {.Emp_Id = _Cols.Emp_Id, .Suc_Id = _Cols.Suc_Id, .PF_Id = _Cols.PF_Id,
                                                                 .Articulo_Id = Fila("Articulo_Id"),
                                                                 .Precio_1 = Fila("PF_Precio1"), .Precio_2 = Fila("PF_Precio2"),
                                                                 .Precio_3 = Fila("PF_Precio3"), .Precio_4 = Fila("PF_Precio4"),
                                                                 .Precio_5 = Fila("PF_Precio5"), .Precio_6 = Fila("PF_Precio6")}).ToList
    End Function

    Private Function Lista_Sucursal() As List(Of TRegArticuloPrecioFuturoSucursal)
        Dim Qry As New TQuery(_Transaccion.Conexion)
        Qry.Selected(New TField("A", "Suc_Id"))
        Qry.From(New TFrom("Precio_Futuro_Det_Sucursal", "A", True))
        Qry.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
        ' Filtered by company and PF_Id only: in this table Suc_Id is the branch the change goes
        ' to, as Guardar_Detalle writes it, not the header's branch.
        Qry.Where(New TField("A", "PF_Id"), OperadoresFiltros.Igual, New TValue(_Cols.PF_Id))
        If Not Qry.Open Then Throw New Exception(Qry.MSG_Error)
        Return (From Fila As DataRow In Qry.Data.Rows
                Select New TRegArticuloPrecioFuturoSucursal With {.Emp_Id = _Cols.Emp_Id, .PF_Id = _Cols.PF_Id,
                                                                 .Suc_Id = CInt(Fila("Suc_Id"))}).ToList
    End Function

    ''' <summary>
    ''' Writes Col's detail and branch lists under Col's key; a list left Nothing writes nothing.
    ''' </summary>
    Private Sub Guardar_Detalle()
        If _Cols.Detalle IsNot Nothing Then
            ' One insert runs per item, and the first that fails throws so the caller's RollBack
            ' undoes those already written. An empty list, like Nothing, writes no rows.
            For Each Det As TRegArticuloPrecioFuturoDetalle In _Cols.Detalle
                Dim Ins As New TInsert(_Transaccion.Conexion)
                Ins.Table = "Precio_Futuro_Det"
                Ins.Into("Emp_Id", New TValue(_Cols.Emp_Id))
                Ins.Into("Suc_Id", New TValue(_Cols.Suc_Id))
                Ins.Into("PF_Id", New TValue(_Cols.PF_Id))
                Ins.Into("Articulo_Id", New TValue(Det.Articulo_Id))
                Ins.Into("PF_Precio1", New TValue(Det.Precio_1))
                Ins.Into("PF_Precio2", New TValue(Det.Precio_2))
                Ins.Into("PF_Precio3", New TValue(Det.Precio_3))
                Ins.Into("PF_Precio4", New TValue(Det.Precio_4))
                Ins.Into("PF_Precio5", New TValue(Det.Precio_5))
                Ins.Into("PF_Precio6", New TValue(Det.Precio_6))
                If Not Ins.Execute Then Throw New Exception(Ins.MSG_Error)
            Next
        End If
        If _Cols.Sucursal IsNot Nothing Then
            For Each Suc As TRegArticuloPrecioFuturoSucursal In _Cols.Sucursal
                Dim Ins As New TInsert(_Transaccion.Conexion)
                Ins.Table = "Precio_Futuro_Det_Sucursal"
                Ins.Into("Emp_Id", New TValue(_Cols.Emp_Id))
                Ins.Into("PF_Id", New TValue(_Cols.PF_Id))
                ' Suc_Id here is the target branch from the list, not Col.Suc_Id.
                Ins.Into("Suc_Id", New TValue(Suc.Suc_Id))
                If Not Ins.Execute Then Throw New Exception(Ins.MSG_Error)
            Next
        End If
    End Sub

    Private Sub Borrar_Detalle()
        Dim Del As New TDelete(_Transaccion.Conexion)
        Del.Table = "Precio_Futuro_Det"
        ' Detail rows are found by the header's full key.
        Del.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
        Del.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
        Del.Where(New TField("PF_Id"), OperadoresFiltros.Igual, New TValue(_Cols.PF_Id))
        If Not Del.Execute Then Throw New Exception(Del.MSG_Error)
        Del = New TDelete(_Transaccion.Conexion)
        Del.Table = "Precio_Futuro_Det_Sucursal"
        ' Branch rows carry the target branch in Suc_Id, so only company and PF_Id are matched.
        Del.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
        Del.Where(New TField("PF_Id"), OperadoresFiltros.Igual, New TValue(_Cols.PF_Id))
        If Not Del.Execute Then Throw New Exception(Del.MSG_Error)
    End Sub

    Protected Overrides Sub Record_Load()
        ' Reads the first row of the first table. The new record replaces Col and drops any lists
        ' it held until ListKey reloads them.
        _Cols = Encabezado(_Data.Tables(0).Rows(0))
    End Sub

    ''' <summary>
    ''' MAX(PF_Id) + 1 within the company; 1 for the first one.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim Qry As New TQuery(_Transaccion.Conexion)
        ' Takes the MAX over the company's headers, under the column name Maximo read below.
        Qry.Selected(New TMax(New TField("A", "PF_Id"), "Maximo"))
        Qry.From(New TFrom("Precio_Futuro_Enc", "A", True))
        Qry.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
        If Not Qry.Open Then Throw New Exception(Qry.MSG_Error)
        ' With no headers MAX gives NULL, which is caught here so the first PF_Id is 1.
        If Not IsDBNull(Qry.Data.Rows(0).Item("Maximo")) Then
            ' Example: a maximum of 5 returns 6.
            Return Qry.Data.Rows(0).Item("Maximo") + 1
        End If
        Return 1
    End Function

End Class

' Reads and updates lines of the Exp_Suborden_Detalle_Par table through the query and update
' builders, using the connection held by the base manager. The Col record is both input and
' output: callers set its key fields first. ListKey then loads one matching row back into Col, and
' ListaPorOrden returns every line of an order as a new list. Modificar_DetPedido and
' Modificar_DetFactuar each write one column back for the five-part key taken from Col, while
' Picking_Auditar_Producto_Orden takes its key from parameters. Failures are logged with Save_Msg
' and kept in _MsgError, and the caller gets False or Nothing instead of an exception.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES

Public Class TExp_Suborden_Detalle_Par
    Inherits WELVAVEX.AccesoTablas.TManagerTable

    ''' <summary>
    ''' Shared state for most methods: its key fields are read as filters, and ListKey overwrites it
    ''' with the loaded row, so keys must be set again before each call.
    ''' </summary>
    Private _Cols As New WELVAVEX.AccesoTablas.TRegExp_Suborden_Detalle_Par
    Public Property Col() As WELVAVEX.AccesoTablas.TRegExp_Suborden_Detalle_Par
        Get
            Return _Cols
        End Get
        Set(value As WELVAVEX.AccesoTablas.TRegExp_Suborden_Detalle_Par)
            _Cols = value
        End Set
    End Property

    ''' <summary>
    ''' The connection goes to the base class; every query and update below is built on
    ''' _Transaccion.Conexion from it.
    ''' </summary>
    Public Sub New(pConexion As AccesoDatos.Acceso_Generico)
        MyBase.New(pConexion)
    End Sub


    ''' <summary>
    ''' Insert, Remove, Modify, List and GetNext_Identity throw NotImplementedException, so callers
    ''' must use the named methods of this class instead.
    ''' </summary>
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
    ''' Filters on all five key fields from _Cols. When rows come back, the result replaces _Data
    ''' and Record_Load copies the first row into _Cols.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim oDatos As New TQuery(_Transaccion.Conexion)
            With oDatos
                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "Suc_Id"))
                .Selected(New TField("A", "Orden_Id"))
                .Selected(New TField("A", "CC_Id"))
                .Selected(New TField("A", "Articulo_Id"))
                .Selected(New TField("A", "Detalle_Pedido"))
                .Selected(New TField("A", "Detalle_Facturar"))
                .Selected(New TField("A", "Detalle_Precio_Unit"))
                .Selected(New TField("A", "Detalle_Precio_Original"))

                .From(New TFrom("Exp_Suborden_Detalle_Par", "A"))

                .Where(New TField("A", "Emp_Id"), _Cols.Emp_Id)
                .Where(New TField("A", "Suc_Id"), _Cols.Suc_Id)
                .Where(New TField("A", "Orden_Id"), _Cols.Orden_Id)
                .Where(New TField("A", "CC_Id"), _Cols.CC_Id)
                .Where(New TField("A", "Articulo_Id"), _Cols.Articulo_Id)

                ' Open returning False means the query itself failed, which differs from an empty
                ' result; the builder's error is logged under this method's name.
                If .Open Then
                    If .RowCount > 0 Then
                        _Eof = False
                        ' Clear runs before the new table is added so that Tables(0), which
                        ' Record_Load reads, is this result and not an earlier one.
                        Clear()
                        _Data.Tables.Add(.Data)
                        Record_Load()
                        Return True
                    Else
                        ' With no match, Eof is set and _Cols is reinitialized, so the key values
                        ' the caller supplied do not survive the call.
                        _Eof = True
                        _MsgError = "No hay datos"
                        _Cols.Initialize()
                        Return False
                    End If
                Else
                    Call Save_Msg(Me, .MSG_Error, "ListKey")
                    _MsgError = .MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, "ListKey")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function List(Param As AccesoTablas.ParamFilter) As Boolean
        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' Filters only on Emp_Id, CC_Id and Orden_Id, so every branch and article line of the order is
    ''' returned; _Data and _Cols are left untouched. No rows gives an empty list, while a failure
    ''' gives Nothing, so callers must check for both.
    ''' </summary>
    Public Function ListaPorOrden() As List(Of WELVAVEX.AccesoTablas.TRegExp_Suborden_Detalle_Par)

        Try
            Dim oDatos As New TQuery(_Transaccion.Conexion)

            With oDatos

                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "Suc_Id"))
                .Selected(New TField("A", "Orden_Id"))
                .Selected(New TField("A", "CC_Id"))
                .Selected(New TField("A", "Articulo_Id"))
                .Selected(New TField("A", "Detalle_Pedido"))
                .Selected(New TField("A", "Detalle_Facturar"))
                .Selected(New TField("A", "Detalle_Precio_Unit"))
                .Selected(New TField("A", "Detalle_Precio_Original"))

                .From(New TFrom("Exp_Suborden_Detalle_Par", "A"))

                .Where(New TField("A", "Emp_Id"), _Cols.Emp_Id)
                .Where(New TField("A", "CC_Id"), _Cols.CC_Id)
                .Where(New TField("A", "Orden_Id"), _Cols.Orden_Id)

                If .Open Then
                    If .Data.Rows.Count > 0 Then
                        '-------------- VALIDAR Y LLENAR QUERY
                        Return (From DtRow In .Data.Rows
                                Select New WELVAVEX.AccesoTablas.TRegExp_Suborden_Detalle_Par() With {
                                    .Emp_Id = DtRow("Emp_Id"),
                                    .Suc_Id = DtRow("Suc_Id"),
                                    .Orden_Id = DtRow("Orden_Id"),
                                    .CC_Id = DtRow("CC_Id"),
                                    .Articulo_Id = DtRow("Articulo_Id"),
                                    .Detalle_Pedido = DtRow("Detalle_Pedido"),
                                    .Detalle_Facturar = DtRow("Detalle_Facturar"),
                                    .Detalle_Precio_Unit = DtRow("Detalle_Precio_Unit"),
                                    .Detalle_Precio_Original = DtRow("Detalle_Precio_Original")
                                    }).ToList
                    Else
                        Return New List(Of WELVAVEX.AccesoTablas.TRegExp_Suborden_Detalle_Par)
                    End If
                Else
                    Call Save_Msg(Me, .MSG_Error, "ListaPorOrden")
                    _MsgError = .MSG_Error
                    Return Nothing
                End If
            End With
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, "ListaPorOrden")
            _MsgError = ex.Message
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Writes only Detalle_Pedido for the line matching all five keys in _Cols; the usual flow is
    ''' ListKey, change Col.Detalle_Pedido, then call this.
    ''' </summary>
    Public Function Modificar_DetPedido() As Boolean

        Try
            Dim oDatos As New TUpdate(_Transaccion.Conexion)

            With oDatos
                .Table = "Exp_Suborden_Detalle_Par"

                .SetValue("Detalle_Pedido", _Cols.Detalle_Pedido)

                .Where("Emp_Id", _Cols.Emp_Id)
                .Where("CC_Id", _Cols.CC_Id)
                .Where("Orden_Id", _Cols.Orden_Id)
                .Where("Suc_Id", _Cols.Suc_Id)
                .Where("Articulo_Id", _Cols.Articulo_Id)


                If .Execute() Then
                    Return True
                Else
                    Call Save_Msg(Me, .MSG_Error, "Modificar_Totales")
                    _MsgError = .MSG_Error
                    Return False
                End If

            End With

        Catch ex As Exception
            ' Here the location logged is the exception's Source, not this method's name.
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Same pattern as Modificar_DetPedido, but only Detalle_Facturar is written, for the five keys
    ''' in _Cols.
    ''' </summary>
    Public Function Modificar_DetFactuar() As Boolean

        Try
            Dim oDatos As New TUpdate(_Transaccion.Conexion)

            With oDatos
                .Table = "Exp_Suborden_Detalle_Par"

                .SetValue("Detalle_Facturar", _Cols.Detalle_Facturar)

                .Where("Emp_Id", _Cols.Emp_Id)
                .Where("CC_Id", _Cols.CC_Id)
                .Where("Orden_Id", _Cols.Orden_Id)
                .Where("Suc_Id", _Cols.Suc_Id)
                .Where("Articulo_Id", _Cols.Articulo_Id)


                If .Execute() Then
                    Return True
                Else
                    Call Save_Msg(Me, .MSG_Error, "Modificar_Totales")
                    _MsgError = .MSG_Error
                    Return False
                End If

            End With

        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Marks one order line as audited in picking: it stores the audited quantity, the status "AP"
    ''' and the user. The key comes from the untyped parameters, not from Col, so _Cols is neither
    ''' read nor changed.
    ''' </summary>
    Public Function Picking_Auditar_Producto_Orden(usuarioId, empresaId, sucursalId, ordenId, callCenterId, productoId, cantidadAuditada) As Boolean

        Try
            Dim oDatos As New TUpdate(_Transaccion.Conexion)

            With oDatos
                .Table = "Exp_Suborden_Detalle_Par"

                .SetValue("Detalle_Cantidad_Picking", cantidadAuditada)
                .SetValue("Estatus_Picking", "AP")
                .SetValue("Usuario_Id_Picking", usuarioId)
                ' The date is passed as a TField expression instead of a value, so it comes from
                ' the database server's GETDATE() rather than the client clock.
                .SetValue("Detalle_Fec_Picking", New TField("GETDATE()"))

                .Where("Emp_Id", empresaId)
                .Where("Suc_Id", sucursalId)
                .Where("Orden_id", ordenId)
                .Where("CC_Id", callCenterId)
                .Where("Articulo_Id", productoId)


                If .Execute() Then
                    Return True
                Else
                    Call Save_Msg(Me, .MSG_Error, "Picking_Auditar_Producto_Orden")
                    _MsgError = .MSG_Error
                    Return False
                End If

            End With

        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function


    Protected Overrides Function GetNext_Identity() As Long
        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' Requires _Data.Tables(0) to have at least one row; ListKey calls this only after checking
    ''' RowCount &gt; 0. Initialize runs first so that fields not loaded here do not keep values
    ''' from an earlier record.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        Me._Cols.Initialize()

        Dim DtRow As DataRow = _Data.Tables(0).Rows(0)
        Me._Cols.Emp_Id = DtRow("Emp_Id")
        Me._Cols.Suc_Id = DtRow("Suc_Id")
        Me._Cols.Orden_Id = DtRow("Orden_Id")
        Me._Cols.CC_Id = DtRow("CC_Id")
        Me._Cols.Articulo_Id = DtRow("Articulo_Id")
        Me._Cols.Detalle_Pedido = DtRow("Detalle_Pedido")
        Me._Cols.Detalle_Facturar = DtRow("Detalle_Facturar")
        Me._Cols.Detalle_Precio_Unit = DtRow("Detalle_Precio_Unit")
        Me._Cols.Detalle_Precio_Original = DtRow("Detalle_Precio_Original")
        ' Only the local reference is cleared; the row stays in _Data.
        DtRow = Nothing

    End Sub

End Class

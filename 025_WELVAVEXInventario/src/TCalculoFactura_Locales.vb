' Reads and writes the invoice and expense rows attached to a slip in table
' Boleta_Local_Factura_Gasto, keyed by company, branch, slip and invoice id. The single-row
' methods (Insert, Modify, Remove, ListKey) take their keys and values from the _Cols record, and
' ListKey fills that record back through Record_Load. List and CalculoGasto_Externo instead leave
' their results as a table in _Data and reset _Cols. GuardaFacturas replaces a slip's whole
' invoice set: it deletes every row of the slip, then inserts each row of the "Facturas" table
' held in _Data. Every statement runs on the inherited _Transaccion connection, and the public
' methods report failure by returning False with the text in _MsgError.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Public Class TCalculoFactura_Locales
    Inherits TManagerTable

    ''' <summary>
    ''' Record buffer shared by all methods. Insert, Modify, Remove, ListKey, EliminaFacturas and
    ''' GetNext_Identity read their keys and values from it. Record_Load writes into it, and List
    ''' and CalculoGasto_Externo reset it with Initialize.
    ''' </summary>
    Private _Cols As New TRegCalculoFactura_Locales

#Region " Constructores "

    ''' <summary>
    ''' The connection is handed to TManagerTable. Every method below builds its statement on
    ''' _Transaccion.Conexion from that base class.
    ''' </summary>
    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub
#End Region

#Region " Propiedades "
    ''' <summary>
    ''' Exposes the _Cols buffer itself. A caller fills its fields before Insert, Modify, Remove,
    ''' ListKey or GuardaFacturas, and the setter swaps in a different record object.
    ''' </summary>
    Public Property Col() As TRegCalculoFactura_Locales
        Get
            Return _Cols
        End Get
        Set(ByVal Value As TRegCalculoFactura_Locales)
            _Cols = Value
        End Set
    End Property
#End Region

#Region " Implementacion de Metodos Virtuales "

    ''' <summary>
    ''' Adds one row built from _Cols. Emp_id, Suc_id and Boleta_id must be set first, because
    ''' GetNext_Identity uses them to choose the invoice number.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Dim _Ins As TInsert

        Try
            _Ins = New TInsert(_Transaccion.Conexion)

            With _Ins
                .Table = "Boleta_Local_Factura_Gasto"
                .Into("Emp_id", New TValue(_Cols.Emp_id))
                .Into("Suc_id", New TValue(_Cols.Suc_id))
                .Into("Bodega_id", New TValue(_Cols.Bodega_id))
                .Into("Boleta_id", New TValue(_Cols.Boleta_id))
                ' The id is computed here, not taken from _Cols. A slip holding invoices 1, 2 and
                ' 5 gets 6. The value is not written back to _Cols.Factura_id, so a later Modify
                ' or Remove of this row needs that field set by the caller. An exception thrown by
                ' GetNext_Identity is caught below and turned into False.
                .Into("Factura_id", New TValue(GetNext_Identity()))
                .Into("Factura_moneda_id", New TValue(_Cols.Moneda_id))
                .Into("Factura_proveedor_id", New TValue(_Cols.Prov_id))
                .Into("Factura_tipo", New TValue(_Cols.tipo_id))
                .Into("Factura_cxp", New TValue(_Cols.cxp))
                .Into("Factura_Gasto", New TValue(_Cols.Gasto))
                .Into("Factura_subtotal_gravado", New TValue(_Cols.subtotal_gravado))
                .Into("Factura_subtotal_exento", New TValue(_Cols.subtotal_exento))
                .Into("Factura_desc_gravado", New TValue(_Cols.desc_gravado))
                .Into("Factura_desc_exento", New TValue(_Cols.desc_exento))
                .Into("Factura_impuesto", New TValue(_Cols.impuesto))
                .Into("Factura_total", New TValue(_Cols.total))
                .Into("Factura_fecha", New TValue(_Cols.fecha))

                If .Execute Then
                    Return True
                Else
                    _MsgError = _Ins.MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Updates the row identified by the four-part key in _Cols. The key columns and Bodega_id are
    ''' neither changed nor used as filters.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Dim _Upt As TUpdate

        Try
            _Upt = New TUpdate(_Transaccion.Conexion)

            With _Upt
                .Table = "Boleta_Local_Factura_Gasto"
                .SetValue("Factura_moneda_id", New TValue(_Cols.Moneda_id))
                .SetValue("Factura_proveedor_id", New TValue(_Cols.Prov_id))
                .SetValue("Factura_tipo", New TValue(_Cols.tipo_id))
                .SetValue("Factura_cxp", New TValue(_Cols.cxp))
                .SetValue("Factura_Gasto", New TValue(_Cols.Gasto))
                .SetValue("Factura_subtotal_gravado", New TValue(_Cols.subtotal_gravado))
                .SetValue("Factura_subtotal_exento", New TValue(_Cols.subtotal_exento))
                .SetValue("Factura_desc_gravado", New TValue(_Cols.desc_gravado))
                .SetValue("Factura_desc_exento", New TValue(_Cols.desc_exento))
                .SetValue("Factura_impuesto", New TValue(_Cols.impuesto))
                .SetValue("Factura_total", New TValue(_Cols.total))
                .SetValue("Factura_fecha", New TValue(_Cols.fecha))

                .Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
                .Where(New TField("Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
                .Where(New TField("Boleta_id"), OperadoresFiltros.Igual, New TValue(_Cols.Boleta_id))
                .Where(New TField("Factura_id"), OperadoresFiltros.Igual, New TValue(_Cols.Factura_id))

                If .Execute Then
                    Return True
                Else
                    _MsgError = _Upt.MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes at most the single invoice matching the four-part key. EliminaFacturas deletes all
    ''' invoices of the slip instead.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Dim _Del As TDelete

        Try
            _Del = New TDelete(_Transaccion.Conexion)

            With _Del
                .Table = "Boleta_Local_Factura_Gasto"
                .Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
                .Where(New TField("Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
                .Where(New TField("Boleta_id"), OperadoresFiltros.Igual, New TValue(_Cols.Boleta_id))
                .Where(New TField("Factura_id"), OperadoresFiltros.Igual, New TValue(_Cols.Factura_id))

                If .Execute Then
                    Return True
                Else
                    _MsgError = _Del.MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Looks up one invoice by the four-part key in _Cols. The selected column names are exactly
    ''' the ones Record_Load reads, so the two must change together.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Dim _Qry As TQuery

        Try
            _Qry = New TQuery(_Transaccion.Conexion)

            With _Qry
                .Selected(New TField("A", "Emp_id"))
                .Selected(New TField("A", "Suc_id"))
                .Selected(New TField("A", "Bodega_id"))
                .Selected(New TField("A", "Boleta_id"))
                .Selected(New TField("A", "Factura_id"))
                .Selected(New TField("A", "Factura_moneda_id"))
                .Selected(New TField("A", "Factura_proveedor_id"))
                .Selected(New TField("A", "Factura_tipo"))
                .Selected(New TField("A", "Factura_cxp"))
                .Selected(New TField("A", "Factura_Gasto"))
                .Selected(New TField("A", "Factura_subtotal_gravado"))
                .Selected(New TField("A", "Factura_subtotal_exento"))
                .Selected(New TField("A", "Factura_desc_gravado"))
                .Selected(New TField("A", "Factura_desc_exento"))
                .Selected(New TField("A", "Factura_impuesto"))
                .Selected(New TField("A", "Factura_total"))
                .Selected(New TField("A", "Factura_fecha"))
                .From(New TFrom("Boleta_Local_Factura_Gasto", "A", True))
                .Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
                .Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
                .Where(New TField("A", "Boleta_id"), OperadoresFiltros.Igual, New TValue(_Cols.Boleta_id))
                .Where(New TField("A", "Factura_id"), OperadoresFiltros.Igual, New TValue(_Cols.Factura_id))

                If .Open Then
                    ' Finding no row is reported as failure here, unlike List. _Eof is set, a
                    ' message is left, and _Cols is reset so no stale values remain.
                    If .RowCount > 0 Then
                        _Eof = False
                        Clear()
                        _Data.Tables.Add(_Qry.Data)
                        ' Copies the first row of the new table into _Cols. Callers then read the
                        ' found invoice through Col.
                        Record_Load()
                        Return True
                    Else
                        _Eof = True
                        _MsgError = "No hay datos"
                        _Cols.Initialize()
                        Return False
                    End If
                Else
                    _MsgError = _Qry.MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Lists all invoices of one slip, chosen by Param.Empresa, Param.Sucursal and Param.Id, with
    ''' names added from five lookup tables. The result stays in _Data as a table for the caller to
    ''' read. It is not loaded into _Cols.
    ''' </summary>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Dim _Qry As TQuery

        Try
            _Qry = New TQuery(_Transaccion.Conexion)

            With _Qry
                .Selected(New TField("A", "Emp_id"))
                .Selected(New TField("A", "Suc_id"))
                .Selected(New TField("E", "Suc_Nombre"))
                .Selected(New TField("A", "Bodega_id"))
                .Selected(New TField("F", "Bodega_Nombre"))
                .Selected(New TField("A", "Boleta_id"))
                .Selected(New TField("A", "Detalle_id"))
                .Selected(New TField("A", "Factura_id"))
                .Selected(New TField("A", "moneda_id"))
                .Selected(New TField("C", "Moneda_nombre", "Factura_moneda_nombre"))
                .Selected(New TField("A", "prov_id"))
                .Selected(New TField("D", "Prov_Nombre", "Factura_proveedor_nombre"))
                .Selected(New TField("A", "Factura_tipo_id"))
                .Selected(New TField("B", "Factura_tipo_Nombre"))
                .Selected(New TField("A", "Factura_cxp"))
                .Selected(New TField("A", "Factura_Gasto"))
                .Selected(New TField("A", "Factura_subtotal_gravado"))
                .Selected(New TField("A", "Factura_subtotal_exento"))
                .Selected(New TField("A", "Factura_desc_gravado"))
                .Selected(New TField("A", "Factura_desc_exento"))
                .Selected(New TField("A", "Factura_impuesto"))
                .Selected(New TField("A", "Factura_total"))
                .Selected(New TField("A", "Factura_fecha"))
                .From(New TFrom("Boleta_Local_Factura_Gasto", "A", True))
                .From(New TFrom("Factura_Tipo", "B", True))
                .From(New TFrom("Moneda", "C", True))
                .From(New TFrom("Proveedor", "D", True))
                .From(New TFrom("Sucursal", "E", True))
                .From(New TFrom("Bodega", "F", True))

                .Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
                .Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TValue(Param.Sucursal))
                .Where(New TField("A", "Boleta_id"), OperadoresFiltros.Igual, New TValue(Param.Id))

                ' From here the equality conditions tie each lookup alias to A. Each one matches
                ' on Emp_id plus its own key: B on invoice type, C on currency, D on supplier, E
                ' on branch, and F on branch and warehouse.
                .Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TField("B", "Emp_id"))
                .Where(New TField("A", "Factura_tipo_id"), OperadoresFiltros.Igual, New TField("B", "Factura_tipo_id"))
                .Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TField("C", "Emp_id"))
                .Where(New TField("A", "moneda_id"), OperadoresFiltros.Igual, New TField("C", "Moneda_id"))
                .Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TField("D", "Emp_id"))
                .Where(New TField("A", "prov_id"), OperadoresFiltros.Igual, New TField("D", "Prov_id"))
                .Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TField("E", "Emp_id"))
                .Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TField("E", "Suc_id"))
                .Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TField("F", "Emp_id"))
                .Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TField("F", "Suc_id"))
                .Where(New TField("A", "Bodega_id"), OperadoresFiltros.Igual, New TField("F", "Bodega_id"))
                If .Open Then
                    ' An empty result still returns True, so a caller tells "no invoices" apart
                    ' from a failed query only through _Eof.
                    _Eof = (.RowCount <= 0)
                    Clear()
                    _Data.Tables.Add(_Qry.Data)
                    _MsgError = ""
                    _Cols.Initialize()
                    Return True
                Else
                    _MsgError = _Qry.MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

#End Region

#Region " Métodos Públicos "

    ''' <summary>
    ''' Replaces the slip's invoices as a whole: delete first, then insert. Both steps use the slip
    ''' key in _Cols, and the new rows come from _Data.Tables("Facturas"). If the insert fails, the
    ''' delete has already run, and whether it persists depends on the surrounding transaction.
    ''' </summary>
    Public Function GuardaFacturas() As Boolean
        Try
            If Not Me.EliminaFacturas() Then Return False
            If Not Me.InsertaFacturas() Then Return False
            Return True
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns, in column Gasto_Externo, the slip's summed invoice cost: exento plus gravado, minus
    ''' both discounts, plus tax. For example, 100 + 200 - (20 + 10) + 26 = 296 per row, and these
    ''' figures are summed over all of the slip's rows.
    ''' </summary>
    Public Function CalculoGasto_Externo(ByVal Param As ParamFilter) As Boolean
        Dim _Qry As TQuery

        Try
            _Qry = New TQuery(_Transaccion.Conexion)

            With _Qry
                .Selected(New TSum(New TExpOperation(New TExpOperation(New TExpOperation(New TField("A", "Factura_Subtotal_Exento"), OperacionExp.Suma, New TField("A", "Factura_Subtotal_Gravado")), OperacionExp.Resta, New TExpOperation(New TField("A", "Factura_Desc_Gravado"), OperacionExp.Suma, New TField("A", "Factura_Desc_Exento"))), OperacionExp.Suma, New TField("A", "Factura_Impuesto")), "Gasto_Externo"))
                .From(New TFrom("Boleta_Local_Factura_Gasto", "A", True))

                .Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
                .Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TValue(Param.Sucursal))
                .Where(New TField("A", "Boleta_id"), OperadoresFiltros.Igual, New TValue(Param.Id))

                If .Open Then
                    ' A SUM with no GROUP BY yields one row even when no invoice matches. Because
                    ' of that, Rows(0) below always exists and _Eof comes out False.
                    _Eof = (.RowCount <= 0)
                    Clear()
                    ' With no matching invoices, SUM gives NULL, whose text is empty. It is
                    ' replaced by 0 so callers always read a number.
                    If String.IsNullOrEmpty(_Qry.Data.Rows(0)("Gasto_Externo").ToString) Then
                        _Qry.Data.Rows(0)("Gasto_Externo") = 0
                        _Data.Tables.Add(_Qry.Data)
                    Else
                        _Data.Tables.Add(_Qry.Data)
                    End If

                    _MsgError = ""
                    _Cols.Initialize()
                    Return True
                Else
                    _MsgError = _Qry.MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

#End Region

#Region " Métodos Protegidos "

    ''' <summary>
    ''' Reads only the first row of _Data's first table, using ListKey's column names. List's result
    ''' uses other names (moneda_id, prov_id, Factura_tipo_id) and is never passed here.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        Dim _Row As DataRow

        _Cols.Initialize()
        _Row = _Data.Tables(0).Rows(0)

        _Cols.Emp_id = _Row("Emp_id")
        _Cols.Suc_id = _Row("Suc_id")
        _Cols.Bodega_id = _Row("Bodega_id")
        _Cols.Boleta_id = _Row("Boleta_id")
        _Cols.Factura_id = _Row("Factura_id")
        _Cols.Moneda_id = _Row("Factura_moneda_id")
        _Cols.Prov_id = _Row("Factura_proveedor_id")
        _Cols.tipo_id = _Row("Factura_tipo")
        _Cols.cxp = _Row("Factura_cxp")
        _Cols.Gasto = _Row("Factura_Gasto")
        _Cols.subtotal_gravado = _Row("Factura_subtotal_gravado")
        _Cols.subtotal_exento = _Row("Factura_subtotal_exento")
        _Cols.desc_gravado = _Row("Factura_desc_gravado")
        _Cols.desc_exento = _Row("Factura_desc_exento")
        _Cols.impuesto = _Row("Factura_impuesto")
        _Cols.total = _Row("Factura_total")
        _Cols.fecha = _Row("Factura_fecha")

        _Row = Nothing
    End Sub

    ''' <summary>
    ''' The next id is the highest Factura_id within the company, branch and slip, plus 1. It is
    ''' 1 when the slip has no invoices (MAX gives NULL).
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim _Qry As TQuery

        _Qry = New TQuery(_Transaccion.Conexion)

        With _Qry
            .Selected(New TMax(New TField("A", "Factura_id"), "Maximo"))
            .From(New TFrom("Boleta_Local_Factura_Gasto", "A", True))

            .Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            .Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
            .Where(New TField("A", "Boleta_id"), OperadoresFiltros.Igual, New TValue(_Cols.Boleta_id))

            If .Open Then
                If IsDBNull(.Data.Rows(0).Item("Maximo")) Then
                    Return 1
                Else
                    Return .Data.Rows(0).Item("Maximo") + 1
                End If
            Else
                ' Throwing instead of returning a value means a failed lookup aborts the caller.
                ' Insert catches the exception and reports it in _MsgError.
                Throw New Exception(.MSG_Error)
            End If
        End With
    End Function

#End Region

#Region " Métodos Privados "

    ''' <summary>
    ''' Deletes every invoice of the slip given by Emp_id, Suc_id and Boleta_id in _Cols. A slip
    ''' with no invoices is not an error here, as long as Execute succeeds.
    ''' </summary>
    Private Function EliminaFacturas() As Boolean
        Dim _Del As TDelete

        Try
            _Del = New TDelete(_Transaccion.Conexion)
            With _Del
                .Table = "Boleta_Local_Factura_Gasto"
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
                .Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
                .Where(New TField("Boleta_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Boleta_id))
                If .Execute Then
                    Return True
                Else
                    MENSAJES.Metodos.Save_Msg(Me, _Del.MSG_Error, "Elimina Facturas Locales")
                    _MsgError = _Del.MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Inserts each row of _Data.Tables("Facturas") in order. If that table is absent, the lookup
    ''' gives Nothing and the resulting exception is caught and reported as False.
    ''' </summary>
    Private Function InsertaFacturas() As Boolean
        Dim _Ins As TInsert
        Dim _Corre As Integer
        Dim _Row As DataRow

        Try
            If _Data.Tables("Facturas").Rows.Count > 0 Then
                _Ins = New TInsert(_Transaccion.Conexion)

                ' Detalle_Id is renumbered 1, 2, 3… in row order on every save, whatever values
                ' the source rows held. Factura_Id, by contrast, is copied from each row.
                _Corre = 1
                For Each _Row In _Data.Tables("Facturas").Rows
                    With _Ins
                        .Table = "Boleta_Local_Factura_Gasto"
                        .Into("Emp_Id", New TValue(_Row.Item("Emp_Id")))
                        .Into("Suc_Id", New TValue(_Row.Item("Suc_Id")))
                        .Into("Bodega_Id", New TValue(_Row.Item("Bodega_Id")))
                        .Into("Boleta_Id", New TValue(_Row.Item("Boleta_Id")))
                        .Into("Detalle_Id", New TValue(_Corre))
                        .Into("Factura_Id", New TValue(_Row.Item("Factura_Id")))
                        .Into("Moneda_id", New TValue(_Row.Item("Moneda_id")))
                        .Into("Prov_id", New TValue(_Row.Item("prov_id")))
                        .Into("Factura_tipo_id", New TValue(_Row.Item("Factura_tipo_id")))
                        .Into("Factura_cxp", New TValue(_Row.Item("Factura_cxp")))
                        .Into("Factura_Gasto", New TValue(_Row.Item("Factura_Gasto")))
                        .Into("Factura_subtotal_gravado", New TValue(_Row.Item("Factura_subtotal_gravado")))
                        .Into("Factura_subtotal_exento", New TValue(_Row.Item("Factura_subtotal_exento")))
                        .Into("Factura_desc_gravado", New TValue(_Row.Item("Factura_desc_gravado")))
                        .Into("Factura_desc_exento", New TValue(_Row.Item("Factura_desc_exento")))
                        .Into("Factura_impuesto", New TValue(_Row.Item("Factura_impuesto")))
                        .Into("Factura_total", New TValue(_Row.Item("Factura_total")))
                        .Into("Factura_fecha", New TValue(_Row.Item("Factura_fecha")))

                        If .Execute Then
                            ' The same TInsert object is reused for every row. It is cleared after
                            ' each successful row so the next row's Into calls start fresh.
                            .Clear()
                        Else
                            MENSAJES.Metodos.Save_Msg(Me, _Ins.MSG_Error, "Insertar Facturas Locales")
                            _MsgError = _Ins.MSG_Error
                            ' Stops at the first failed row. Rows inserted before it were already
                            ' executed.
                            Return False
                        End If
                    End With
                    _Corre += 1
                Next
                Return True
            End If
            ' An empty Facturas table counts as success. Combined with GuardaFacturas, this leaves
            ' the slip with no invoices.
            Return True
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

#End Region

End Class

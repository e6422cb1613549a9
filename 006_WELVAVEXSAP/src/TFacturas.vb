' Reads document headers of a chosen type from SAP_Factura_Encabezado that still have
' Numero_Factura_SAP equal to 0. Each header becomes a TRegSAPFacturaEncabezado carrying its
' detail lines and the SAP number of any invoice it returns. List drives the read: for every
' header row it calls List_Detalle and BuscaFacturaDevolucion on the same transaction connection,
' and keeps the header in Col only when the detail read did not fail. Actualizar_Referencia_SAP
' walks that same Col, so the expected order is List, then setting Numero_Factura_SAP on each
' record, then the update. All these methods share the inherited _MsgError, and List and
' List_Detalle also share _Eof, so later calls overwrite earlier values.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES.Metodos

Public Class TFacturas
    Inherits TManagerTable

    ''' <summary>
    ''' Headers collected by List and consumed by Actualizar_Referencia_SAP. List only appends and
    ''' never clears, so calling it twice on one instance keeps the first call's records too;
    ''' assigning Col replaces the list both methods use.
    ''' </summary>
    Private _Cols As New List(Of TRegSAPFacturaEncabezado)
    Public Property Col As List(Of TRegSAPFacturaEncabezado)
        Get
            Return _Cols
        End Get
        Set(value As List(Of TRegSAPFacturaEncabezado))
            _Cols = value
        End Set
    End Property

    Public Sub New(pConexion As WELVAVEX.AccesoDatos.Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

#Region "Metodos"
    ''' <summary>
    ''' Insert, Modify, Remove and ListKey each return False without touching the database. Headers
    ''' in this class are only read by List and updated through Actualizar_Referencia_SAP.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Return False
    End Function

    Public Overrides Function Modify() As Boolean
        Return False
    End Function

    Public Overrides Function Remove() As Boolean
        Return False
    End Function

    Public Overrides Function ListKey() As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Returns True when the header query runs, even when it yields no rows or some headers were
    ''' dropped for a failed detail read. Returns False and sets _MsgError when the query fails or
    ''' any row conversion throws, for instance on a DBNull read with CStr or CInt. In that case
    ''' records added before the failing row stay in _Cols.
    ''' </summary>
    Public Overrides Function List(Param As ParamFilter) As Boolean
        Try
            ' Left join, so a client with no matching accounting class still yields its header.
            ' The class row must match the client's company, chain and code, with partner type
            ' 'C'.
            Dim WJoin As New TJoin(TTipoJoin.Left, "SAP_ClaseContable", "CC", True)
            WJoin.Where(New TField("CC", "Emp_id"), OperadoresFiltros.IGUAL, New TField("B", "Emp_id"))
            WJoin.Where(New TField("CC", "Cadena_id"), OperadoresFiltros.IGUAL, New TField("B", "Cadena_id"))
            WJoin.Where(New TField("CC", "Tipo_SocioNegocio"), OperadoresFiltros.IGUAL, New TValue("C"))
            WJoin.Where(New TField("CC", "Codigo_Socio"), OperadoresFiltros.IGUAL, New TField("B", "Cliente_id"))

            Dim Query As New TQuery(_Transaccion.Conexion)
            Query.Selected(New TField("A", "Emp_Id"))
            Query.Selected(New TField("A", "TipoDoc_id"))
            Query.Selected(New TField("A", "Suc_Id"))
            Query.Selected(New TField("A", "Caja_Id"))
            Query.Selected(New TField("A", "Factura_Id"))
            Query.Selected(New TField("A", "Documento"))
            Query.Selected(New TField("A", "Cliente_Id"))
            Query.Selected(New TField("B", "Codigo_Interfaz", "Cliente_Codigo_Interfaz"))
            Query.Selected(New TField("A", "Factura_Fecha"))
            Query.Selected(New TField("A", "Factura_Vencimiento"))
            Query.Selected(New TField("A", "Moneda_id"))
            Query.Selected(New TField("C", "Codigo_Interfaz", "Moneda_Codigo_Interfaz"))
            Query.Selected(New TField("A", "Vendedor_Id"))
            Query.Selected(New TField("D", "Codigo_Interfaz", "Vendedor_Codigo_Interfaz"))
            Query.Selected(New TField("A", "Numero_Factura_SAP"))
            Query.Selected(New TField("E", "Cadena_id"))
            ' A missing class comes back as an empty string instead of DBNull, so the CStr into
            ' Codigo_Clase does not throw for clients without one.
            Query.Selected(New TIsNull(New TField("CC", "ClaseContable"), New TValue(""), "ClaseContable"))

            Query.From(New TFrom("SAP_Factura_Encabezado", "A", True))
            Query.From(New TFrom("Cliente", "B", True))
            Query.From(WJoin)
            Query.From(New TFrom("Moneda", "C", True))
            Query.From(New TFrom("Vendedor", "D", True))
            Query.From(New TFrom("Sucursal", "E", True))

            Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.IGUAL, New TValue(Param.Empresa))
            ' The chain is filtered through the branch table E, so only headers whose branch
            ' belongs to Param.Cadena are read.
            Query.Where(New TField("E", "Cadena_id"), OperadoresFiltros.IGUAL, New TValue(Param.Cadena))
            ' Asking for Factura also brings Repuesto documents: the IN set is the two enum
            ' members' integer codes joined by a comma. Every other type is matched exactly.
            If Param.TipoDoc = TTipoDoc.Factura Then
                Query.Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.EN, New TConjunto(CInt(TTipoDoc.Factura).ToString & "," & CInt(TTipoDoc.Repuesto).ToString))
            Else
                Query.Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.IGUAL, New TValue(Param.TipoDoc))
            End If
            ' Only headers whose Numero_Factura_SAP is still 0 are read, and that is the column
            ' Actualizar_Referencia_SAP later fills.
            Query.Where(New TField("A", "Numero_Factura_SAP"), OperadoresFiltros.IGUAL, New TValue(0))
            ' These equalities act as inner joins on company plus key, so a header with no
            ' matching client, currency, seller or branch row is left out entirely.
            Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.IGUAL, New TField("B", "Emp_id"))
            Query.Where(New TField("A", "Cliente_id"), OperadoresFiltros.IGUAL, New TField("B", "Cliente_id"))
            Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.IGUAL, New TField("C", "Emp_id"))
            Query.Where(New TField("A", "Moneda_id"), OperadoresFiltros.IGUAL, New TField("C", "Moneda_id"))
            Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.IGUAL, New TField("D", "Emp_id"))
            Query.Where(New TField("A", "Vendedor_Id"), OperadoresFiltros.IGUAL, New TField("D", "Vendedor_Id"))
            Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.IGUAL, New TField("E", "Emp_id"))
            Query.Where(New TField("A", "Suc_Id"), OperadoresFiltros.IGUAL, New TField("E", "Suc_Id"))


            If Query.Open Then
                _Eof = Query.RowCount <= 0
                _MsgError = ""

                For Each rw As DataRow In Query.Data.Rows
                    Dim Reg As New TRegSAPFacturaEncabezado
                    Reg.Emp_Id = CInt(rw("Emp_id"))
                    Reg.TipoDoc_id = CInt(rw("TipoDoc_id"))
                    Reg.Suc_Id = CInt(rw("Suc_Id"))
                    Reg.Caja_Id = CInt(rw("Caja_Id"))
                    Reg.Factura_Id = CStr(rw("Factura_Id"))
                    ' Documento is rebuilt as branch-caja-invoice, e.g. Suc_Id 2, Caja_Id 1 and
                    ' Factura_Id "45" give "2-1-45". The stored Documento column goes to
                    ' Numero_Factura_Devuelta instead.
                    Reg.Documento = rw("Suc_Id").ToString & "-" & rw("Caja_Id").ToString & "-" & rw("Factura_Id").ToString
                    Reg.Numero_Factura_Devuelta = CStr(rw("Documento"))
                    Reg.Cliente_Id = CInt(rw("Cliente_Id"))
                    Reg.Cliente_Codigo_Interfaz = CStr(rw("Cliente_Codigo_Interfaz"))
                    Reg.Factura_Fecha = CDate(rw("Factura_Fecha"))
                    Reg.Factura_Vencimiento = CDate(rw("Factura_Vencimiento"))
                    Reg.Moneda_id = CInt(rw("Moneda_id"))
                    Reg.Moneda_Codigo_Interfaz = CStr(rw("Moneda_Codigo_Interfaz"))
                    Reg.Vendedor_Id = CInt(rw("Vendedor_Id"))
                    Reg.Vendedor_Codigo_Interfaz = CStr(rw("Vendedor_Codigo_Interfaz"))
                    Reg.Numero_Factura_SAP = CInt(rw("Numero_Factura_SAP"))
                    Reg.Cadena_id = CInt(rw("Cadena_id"))
                    Reg.Codigo_Clase = CStr(rw("ClaseContable"))

                    ' Each call runs its own query per header on the same connection. List_Detalle
                    ' overwrites _Eof, and both calls may set _MsgError.
                    Reg.Detalle = List_Detalle(Reg)
                    ' A result of 0 means no referenced invoice was found, the document is
                    ' Credito_Venta, or the lookup failed; this loop cannot tell these apart.
                    Reg.Factura_Devuelta = BuscaFacturaDevolucion(Reg)

                    ' List_Detalle returns Nothing only on failure. A header with zero detail
                    ' lines is still kept with an empty list, while one whose detail read failed
                    ' is dropped and its message stays in _MsgError although List returns True.
                    If Not IsNothing(Reg.Detalle) Then _Cols.Add(Reg)
                Next

                ' Recomputed because each List_Detalle call overwrote _Eof with its own row count.
                _Eof = Query.RowCount <= 0
                Return True
            Else
                Save_Msg(Me, Query.MSG_Error, "List")
                _MsgError = Query.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads the detail lines of one header, stamping each with the same five cost centres that
    ''' TCentroCosto.RetornaCentroCostos returns for the header's company, branch and chain. Returns
    ''' an empty list when the header has no lines, and Nothing when the query fails or a conversion
    ''' throws.
    ''' </summary>
    Public Function List_Detalle(ByVal pEncabezado As TRegSAPFacturaEncabezado) As List(Of TRegSAPFacturaDetalle)
        Try
            Dim CentroCosto As TCentroCosto = TCentroCosto.RetornaCentroCostos(Me._Transaccion, pEncabezado.Emp_Id, pEncabezado.Suc_Id, pEncabezado.Cadena_id)
            Dim _DetalleList As New List(Of TRegSAPFacturaDetalle)

            ' Left join to the chain's SAPImpuestoExento parameter. The chain value comes from the
            ' header, not the detail row, so every line of one header gets the same value, or ""
            ' when the parameter row is absent.
            Dim WJoin4 As New TJoin(TTipoJoin.Left, "Parametro_Cadena", "B", True)
            WJoin4.Where(New TField("B", "Emp_id"), OperadoresFiltros.IGUAL, New TField("A", "Emp_id"))
            WJoin4.Where(New TField("B", "Cadena_id"), OperadoresFiltros.IGUAL, New TValue(pEncabezado.Cadena_id))
            WJoin4.Where(New TField("B", "Parametro_Nombre"), OperadoresFiltros.IGUAL, New TValue("SAPImpuestoExento"))

            Dim WSelect As New TQuery(_Transaccion.Conexion)
            ' The window expression goes in as the field name with an empty table alias.
            WSelect.Selected(New TField("", "row_number() over(order by Orden)", "PosicionSAP"))
            WSelect.Selected(New TField("A", "Orden"))
            WSelect.From(New TFrom("SAP_Factura_Detalle", "A", True))
            WSelect.From(New TFrom("SAP_Factura_Devolucion", "B", True))
            WSelect.Where(New TField("B", "Emp_Id"), OperadoresFiltros.IGUAL, New TValue(pEncabezado.Emp_Id))
            WSelect.Where(New TField("B", "TipoDoc_id"), OperadoresFiltros.IGUAL, New TValue(pEncabezado.TipoDoc_id))
            WSelect.Where(New TField("B", "Suc_id"), OperadoresFiltros.IGUAL, New TValue(pEncabezado.Suc_Id))
            WSelect.Where(New TField("B", "Caja_id"), OperadoresFiltros.IGUAL, New TValue(pEncabezado.Caja_Id))
            WSelect.Where(New TField("B", "Factura_id"), OperadoresFiltros.IGUAL, New TValue(pEncabezado.Factura_Id))
            WSelect.Where(New TField("A", "Emp_Id"), OperadoresFiltros.IGUAL, New TField("B", "Emp_Id"))
            WSelect.Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.IGUAL, New TField("B", "FactTipoDoc_id"))
            WSelect.Where(New TField("A", "Suc_id"), OperadoresFiltros.IGUAL, New TField("B", "FactSuc_id"))
            WSelect.Where(New TField("A", "Caja_id"), OperadoresFiltros.IGUAL, New TField("B", "FactCaja_id"))
            WSelect.Where(New TField("A", "Factura_id"), OperadoresFiltros.IGUAL, New TField("B", "FactFactura_id"))

            ' Joined on Orden, so in the example above a current line with Orden 5 gets position
            ' 2, and one with Orden 7 finds no match.
            Dim WJoin As New TJoin(TTipoJoin.Left, WSelect, "C")
            WJoin.Where(New TField("C", "Orden"), OperadoresFiltros.IGUAL, New TField("A", "Orden"))

            Dim Query As New TQuery(_Transaccion.Conexion)
            Query.Selected(New TField("A", "Emp_Id"))
            Query.Selected(New TField("A", "TipoDoc_id"))
            Query.Selected(New TField("A", "Suc_Id"))
            Query.Selected(New TField("A", "Caja_Id"))
            Query.Selected(New TField("A", "Factura_Id"))
            Query.Selected(New TField("A", "Documento"))
            Query.Selected(New TField("A", "NumLinea"))
            Query.Selected(New TField("A", "Cuenta_Conta"))
            Query.Selected(New TField("A", "Monto"))
            Query.Selected(New TField("A", "Credito"))
            Query.Selected(New TField("A", "Descripcion"))
            Query.Selected(New TField("A", "Requiere_Impuesto"))

            ' Credito_Venta keeps its own Orden. Every other type reports its line's position in
            ' the returned invoice, or 0 when no line there shares its Orden, including when the
            ' document references no invoice at all.
            If pEncabezado.TipoDoc_id = TTipoDoc.Credito_Venta Then
                Query.Selected(New TField("A", "Orden"))
            Else
                Query.Selected(New TIsNull(New TField("C", "PosicionSAP"), New TValue(0), "Orden"))
            End If

            ' FYI: en la tabla parametro cadena existe un SAPImpuestoExento=yes por cadena. 
            ' Si el valor es en blanco, es porque no existe 

            Query.Selected(New TIsNull(New TField("B", "Parametro_Valor"), New TValue(""), "Impuesto_Exento"))

            Query.Selected(New TField("A", "Tipo_Cuenta", "Tipo_Cuenta"))

            Query.From(New TFrom("SAP_Factura_Detalle", "A", True))
            Query.From(WJoin4)
            ' Must agree with the branch above: the C subquery is joined only when PosicionSAP is
            ' selected, and the Credito_Venta select never refers to C.
            If Not pEncabezado.TipoDoc_id = TTipoDoc.Credito_Venta Then
                Query.From(WJoin)
            End If
            Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.IGUAL, New TValue(pEncabezado.Emp_Id))
            Query.Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.IGUAL, New TValue(pEncabezado.TipoDoc_id))
            Query.Where(New TField("A", "Suc_id"), OperadoresFiltros.IGUAL, New TValue(pEncabezado.Suc_Id))
            Query.Where(New TField("A", "Caja_id"), OperadoresFiltros.IGUAL, New TValue(pEncabezado.Caja_Id))
            Query.Where(New TField("A", "Factura_id"), OperadoresFiltros.IGUAL, New TValue(pEncabezado.Factura_Id))
            ' Sorting uses the raw A.Orden, not the remapped value, so lines keep their stored
            ' order.
            Query.OrdenBy(New TField("A", "Orden"), TipoOrden.Ascendente)

            If Query.Open Then
                _Eof = Query.RowCount <= 0
                _MsgError = ""

                For Each rw As DataRow In Query.Data.Rows
                    Dim _Det As New TRegSAPFacturaDetalle
                    _Det.Emp_Id = CInt(rw("Emp_id"))
                    _Det.TipoDoc_id = CInt(rw("TipoDoc_id"))
                    _Det.Suc_Id = CInt(rw("Suc_Id"))
                    _Det.Caja_Id = CInt(rw("Caja_Id"))
                    _Det.Factura_Id = CStr(rw("Factura_Id"))
                    _Det.Documento = CStr(rw("Documento"))
                    _Det.NumLinea = CInt(rw("NumLinea"))
                    _Det.Cuenta_Conta = CStr(rw("Cuenta_Conta"))
                    ' Cost centres come from the single lookup made before the query, not from the
                    ' row, so they repeat on every line.
                    _Det.Centro_Costo = CentroCosto.CentroCosto
                    _Det.Centro_Costo2 = CentroCosto.CentroCosto2
                    _Det.Centro_Costo3 = CentroCosto.CentroCosto3
                    _Det.Centro_Costo4 = CentroCosto.CentroCosto4
                    _Det.Centro_Costo5 = CentroCosto.CentroCosto5
                    _Det.Monto = CDbl(rw("Monto"))
                    _Det.Credito = CBool(rw("Credito"))
                    _Det.Descripcion = CStr(rw("Descripcion"))
                    _Det.Requiere_Impuesto = CBool(rw("Requiere_Impuesto"))
                    _Det.Orden = CInt(rw("Orden"))
                    _Det.Impuesto_Exento = CStr(rw("Impuesto_Exento"))
                    _Det.Tipo_Cuenta = CInt(rw("Tipo_Cuenta"))

                    _DetalleList.Add(_Det)
                Next

                Return _DetalleList
            Else
                Save_Msg(Me, Query.MSG_Error, "List")
                _MsgError = Query.MSG_Error
                Return Nothing
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the Numero_Factura_SAP of the invoice that this document points to in
    ''' SAP_Factura_Devolucion, taking the first row if several match. Credito_Venta documents skip
    ''' the lookup and get 0. Failures are logged and stored in _MsgError but still return 0.
    ''' </summary>
    Public Function BuscaFacturaDevolucion(ByVal pEncabezado As TRegSAPFacturaEncabezado) As Integer
        Dim _Numero_Factura_SAP As Integer = 0
        Try
            If Not pEncabezado.TipoDoc_id = TTipoDoc.Credito_Venta Then

                Dim Query As New TQuery(_Transaccion.Conexion)
                Query.Selected(New TField("B", "Numero_Factura_SAP"))
                Query.From(New TFrom("SAP_Factura_Devolucion", "A", True))
                Query.From(New TFrom("SAP_Factura_Encabezado", "B", True))
                Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.IGUAL, New TValue(pEncabezado.Emp_Id))
                Query.Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.IGUAL, New TValue(pEncabezado.TipoDoc_id))
                Query.Where(New TField("A", "Suc_id"), OperadoresFiltros.IGUAL, New TValue(pEncabezado.Suc_Id))
                Query.Where(New TField("A", "Caja_id"), OperadoresFiltros.IGUAL, New TValue(pEncabezado.Caja_Id))
                Query.Where(New TField("A", "Factura_id"), OperadoresFiltros.IGUAL, New TValue(pEncabezado.Factura_Id))
                Query.Where(New TField("B", "Emp_Id"), OperadoresFiltros.IGUAL, New TField("A", "Emp_Id"))
                Query.Where(New TField("B", "TipoDoc_id"), OperadoresFiltros.IGUAL, New TField("A", "FactTipoDoc_id"))
                Query.Where(New TField("B", "Suc_id"), OperadoresFiltros.IGUAL, New TField("A", "FactSuc_Id"))
                Query.Where(New TField("B", "Caja_id"), OperadoresFiltros.IGUAL, New TField("A", "FactCaja_Id"))
                Query.Where(New TField("B", "Factura_id"), OperadoresFiltros.IGUAL, New TField("A", "FactFactura_Id"))
                If Query.Open Then
                    If Query.RowCount > 0 Then
                        ' Rows(0) is read only after RowCount is checked, so an empty result
                        ' leaves the default of 0.
                        _Numero_Factura_SAP = CInt(Query.Data.Rows(0).Item("Numero_Factura_SAP"))
                    End If
                Else
                    Save_Msg(Me, Query.MSG_Error, "List")
                    _MsgError = Query.MSG_Error
                End If
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
        End Try
        Return _Numero_Factura_SAP
    End Function

    ''' <summary>
    ''' Writes each record's Numero_Factura_SAP in Col back to its header row, keyed by company,
    ''' type, branch, caja and invoice. Records read by List carry 0, so the caller must assign the
    ''' SAP numbers first or the update writes 0 again. An exception ends the loop, so later records
    ''' are not updated.
    ''' </summary>
    Public Function Actualizar_Referencia_SAP() As Boolean
        Try
            Dim Wupd As New TUpdate(_Transaccion.Conexion)
            Dim WOk As Boolean = True
            For Each Reg As TRegSAPFacturaEncabezado In _Cols
                ' The single TUpdate is reused, so it is cleared before each record's table, value
                ' and key are set.
                Wupd.Clear()
                Wupd.Table = "SAP_Factura_Encabezado"
                Wupd.SetValue("Numero_Factura_SAP", New TValue(Reg.Numero_Factura_SAP))
                Wupd.Where(New TField("Emp_Id"), OperadoresFiltros.IGUAL, New TValue(Reg.Emp_Id))
                Wupd.Where(New TField("TipoDoc_id"), OperadoresFiltros.IGUAL, New TValue(Reg.TipoDoc_id))
                Wupd.Where(New TField("Suc_Id"), OperadoresFiltros.IGUAL, New TValue(Reg.Suc_Id))
                Wupd.Where(New TField("Caja_Id"), OperadoresFiltros.IGUAL, New TValue(Reg.Caja_Id))
                Wupd.Where(New TField("Factura_Id"), OperadoresFiltros.IGUAL, New TValue(Reg.Factura_Id))
                ' A failed update is logged and the loop goes on to the next header. The function
                ' then returns False, and _MsgError holds only the last failure.
                If Not Wupd.Execute Then
                    Save_Msg(Me, Wupd.MSG_Error, "List")
                    _MsgError = Wupd.MSG_Error
                    WOk = False
                End If
            Next
            Return WOk
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Does nothing; this class fills its records through List rather than loading a single record.
    ''' </summary>
    Protected Overrides Sub Record_Load()
    End Sub

    ''' <summary>
    ''' Always returns 1; this class inserts nothing, so it never needs a real next key.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Return 1
    End Function

End Class

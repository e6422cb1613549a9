' Records and reads layaway documents. Insert runs a fixed chain of insert steps inside one
' transaction and commits only when every step reports success. ListKey, List and ReImprimir read
' by the key held in _Cols (Emp_Id, Suc_Id, Caja_Id, Factura_Id), so that key must be set before
' they are called; List_Recibo can fill it from a receipt first. Modify writes the total from the
' loaded _Data back with a timestamp check. Every method reports failure through _MsgError and a
' False result rather than by throwing.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports Welvavex.Parametros
Imports WELVAVEX.Catalogos
Imports WELVAVEX.Inventario
Imports NReco.PdfGenerator
Partial Public Class TApartadoEncabezado
    Inherits TManagerTable


    ''' <summary>
    ''' Holds the current layaway's key and values; its four key fields are the filter for every
    ''' query and update below, and ListKey writes its results back into it.
    ''' </summary>
    Private _Cols As TRegApartado
    ''' <summary>
    ''' Created with the same connection so List_Recibo can look up a receipt and take the layaway
    ''' key from it.
    ''' </summary>
    Private _Recibo As TRecibo
    Private _ParamSuc As TParametrosSucursal
    Private _OperacionCaja As TOperacionCaja
    ''' <summary>
    ''' Created up front so ReImprimir can fill it without a prior setter call.
    ''' </summary>
    Private _RegFactura As New TRegFactura
    Private _Caja As TCaja
    Private _RegCaja As TRegCaja
    ''' <summary>
    ''' Starts False and is only read or written through the Sincroniza property.
    ''' </summary>
    Private Sincronizacion As Boolean = False

    ''' <summary>
    ''' The base constructor receives the connection first; _Recibo and _OperacionCaja share that
    ''' same connection object.
    ''' </summary>
    Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
        _Cols = New TRegApartado
        _Recibo = New TRecibo(pConexion, False)
        _OperacionCaja = New TOperacionCaja(pConexion)
    End Sub

    Public Property Col() As TRegApartado
        Get
            Return _Cols
        End Get
        Set(ByVal Value As TRegApartado)
            _Cols = Value
        End Set
    End Property

    Public Property RegFactura As TRegFactura
        Get
            Return _RegFactura
        End Get
        Set(ByVal value As TRegFactura)
            _RegFactura = value
        End Set
    End Property

    Public Property Caja As TCaja
        Get
            Return _Caja
        End Get
        Set(ByVal value As TCaja)
            _Caja = value
        End Set
    End Property

    Public Property RegCaja As TRegCaja
        Get
            Return _RegCaja
        End Get
        Set(ByVal value As TRegCaja)
            _RegCaja = value
        End Set
    End Property

    Public Property Sincroniza As Boolean
        Get
            Return Sincronizacion
        End Get
        Set(ByVal Value As Boolean)
            Sincronizacion = Value
        End Set
    End Property


    ''' <summary>
    ''' Every step runs in one transaction, in the order written, so a failure at any point undoes
    ''' the rows written by the earlier steps.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            _Transaccion.BeginTransaction()
            ' Each step signals failure by returning False with text in _MsgError; raising it here
            ' sends control to the single rollback path, so no later step runs.
            If Not Insertar_Encabezado() Then Throw New Exception(_MsgError)
            If Not Insertar_Detalle() Then Throw New Exception(_MsgError)
            If Not Insertar_Detalle_Promocion() Then Throw New Exception(_MsgError)
            If Not Insertar_Detalle_Descuento() Then Throw New Exception(_MsgError)
            If Not Insertar_Detalle_Impuestos() Then Throw New Exception(_MsgError)
            If Not Insertar_Apartado() Then Throw New Exception(_MsgError)
            If Not Insertar_Recibo() Then Throw New Exception(_MsgError)
            If Not Insertar_Movimiento_Inventario() Then Throw New Exception(_MsgError)
            If Not Insertar_Detalle_Serie() Then Throw New Exception(_MsgError)

            If Not Insertar_Observaciones() Then Throw New Exception(_MsgError)

            _Transaccion.Commit()
            Return True
        Catch ex As Exception
            ' The failure is logged and its message kept in _MsgError before the rollback, and the
            ' caller receives only False.
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes the total and a new update timestamp to the Apartado row. The WHERE clause also
    ''' requires the stored timestamp to equal _Cols.Fecha_Act, so a row whose timestamp has since
    ''' changed is not matched and the method returns False.
    ''' </summary>
    Public Overrides Function Modify() As Boolean

        Try

            Dim Mods As New TUpdate(Me._Transaccion.Conexion)
            Dim Dr As DataRow


            ' Precondition: _Data must contain a table named "Apartado" whose first row has Total
            ' and FechaActualizar columns; if it does not, the exception is caught and the result
            ' is False.
            Dr = _Data.Tables("Apartado").Rows(0)
            Mods.Table = "Apartado"
            Mods.SetValue("Apdo_Total", New TValue(Dr("Total")))
            Mods.SetValue("Apartado_Fec_Actualizacion", New TValue(Dr("FechaActualizar")))
            Mods.Where(New TField("Apartado_Fec_Actualizacion"), OperadoresFiltros.Igual, New TValue(_Cols.Fecha_Act))
            Mods.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Mods.Where(New TField("TipoDoc_id"), OperadoresFiltros.Igual, New TValue(TTipoDoc.Apartado))
            Mods.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            Mods.Where(New TField("Caja_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
            Mods.Where(New TField("Factura_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Factura_Id))
            If Mods.Execute Then
                ' A successful statement that matched no row still counts as a failure, e.g. when
                ' the key is wrong or the timestamp no longer matches.
                If Mods.RowAfected > 0 Then
                    Modify = True
                Else
                    ' The message carries both the library error text and the generated SQL.
                    _MsgError = "Apartado " + Mods.MSG_Error + Mods.SQL
                    Modify = False
                End If
            Else
                _MsgError = "Apartado " + Mods.MSG_Error + Mods.SQL
                Modify = False
            End If
        Catch ex As Exception
            _MsgError = "Apartado " + ex.Message
            Modify = False
        End Try

    End Function

    ''' <summary>
    ''' Always returns False without touching any data.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Uses two lookups. The header supplies the client name; if the header is found, the Apartado
    ''' row then supplies dates, status, total, balance and amount paid.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean

        Try
            Dim _Qy As New TQuery(Me._Transaccion.Conexion)

            '<-- Llama a la cabecera principal 	
            _Qy.Clear()

            _Qy.Selected(New TField("A", "Factura_Cliente"))

            _Qy.From(New TFrom("Apartado_Encabezado", "A", True))

            _Qy.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            _Qy.Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.Igual, New TValue(TTipoDoc.Apartado))
            _Qy.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            _Qy.Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
            _Qy.Where(New TField("A", "Factura_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Factura_Id))
            ' The header must also have Tipo_Id 2; a header with any other Tipo_Id is treated as
            ' not found.
            _Qy.Where(New TField("A", "Tipo_Id"), OperadoresFiltros.Igual, New TValue(2))
            If _Qy.Open Then
                If _Qy.RowCount > 0 Then

                    _Eof = False
                    ' Tables(0) is read right after the add, so the row comes from this query only
                    ' if Clear() leaves _Data without tables.
                    Clear()

                    'inserta la fila
                    _Data.Tables.Add(_Qy.Data)

                    Dim Dr As DataRow
                    Dr = _Data.Tables(0).Rows(0)
                    ' Assigned without a DBNull check; a null client name raises an exception,
                    ' which the outer Catch turns into False.
                    _Cols.Cliente_Nombre = Dr("Factura_Cliente")
                    Dr = Nothing

                    ' The same query object is reused for the second lookup, so it is cleared
                    ' before new fields are selected.
                    _Qy.Clear()

                    _Qy.Selected(New TField("A", "Cliente_Id"))
                    _Qy.Selected(New TField("A", "Apdo_Fecha"))
                    _Qy.Selected(New TField("A", "Apdo_Vencimiento"))
                    _Qy.Selected(New TField("A", "Apdo_Estado"))
                    _Qy.Selected(New TField("A", "Apdo_Total"))
                    _Qy.Selected(New TField("A", "Apdo_Saldo"))
                    _Qy.Selected(New TField("A", "Apdo_Cancelado"))

                    _Qy.From(New TFrom("Apartado", "A", True))

                    _Qy.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                    _Qy.Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.Igual, New TValue(TTipoDoc.Apartado))
                    _Qy.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                    _Qy.Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
                    _Qy.Where(New TField("A", "Factura_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Factura_Id))

                    If _Qy.Open Then
                        If _Qy.RowCount > 0 Then

                            _Eof = False
                            Clear()

                            'inserta la fila
                            _Data.Tables.Add(_Qy.Data)

                            Dim _Dr As DataRow
                            _Dr = _Data.Tables(0).Rows(0)
                            ' TipoDoc_id is set from the constant rather than read from the row,
                            ' because the filter above already fixes it.
                            _Cols.TipoDoc_id = TTipoDoc.Apartado
                            _Cols.Cliente_Id = _Dr("Cliente_Id")
                            _Cols.Fecha = _Dr("Apdo_Fecha")
                            _Cols.Vencimiento = _Dr("Apdo_Vencimiento")
                            _Cols.Estado = _Dr("Apdo_Estado")
                            _Cols.Total = _Dr("Apdo_Total")
                            _Cols.Saldo = _Dr("Apdo_Saldo")
                            _Cols.Cancelado = _Dr("Apdo_Cancelado")
                            _Dr = Nothing

                            ListKey = True
                        Else
                            ' If the header exists but the Apartado row does not, the result is
                            ' False, _Eof stays False and _MsgError is not set.
                            ListKey = False
                        End If
                    Else
                        MENSAJES.Metodos.Save_Msg(Me, _Qy.MSG_Error, "ListKey")
                        _MsgError = _Qy.MSG_Error
                        Return False
                    End If
                Else
                    ' When the header is not found, _Eof is set and _Cols is reset through
                    ' Initialize before returning False.
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()

                    Return False

                End If
            Else
                MENSAJES.Metodos.Save_Msg(Me, _Qy.MSG_Error, "ListKey")
                _MsgError = _Qy.MSG_Error
                Return False
            End If

        Catch ex As Exception

            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The Param argument is not read; the filter comes entirely from the key in _Cols.
    ''' </summary>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean

        Try
            Dim _Qy As New TQuery(_Transaccion.Conexion)

            '<-- Llama a la cabecera principal 	

            _Qy.Selected(New TField("A", "Emp_Id"))
            _Qy.Selected(New TField("A", "TipoDoc_id"))
            _Qy.Selected(New TField("A", "Suc_Id"))
            _Qy.Selected(New TField("A", "Caja_Id"))
            _Qy.Selected(New TField("A", "Factura_Id"))
            _Qy.Selected(New TField("A", "Tipo_Id"))
            _Qy.Selected(New TField("A", "Bodega_Id"))
            _Qy.Selected(New TField("A", "Cliente_Id"))
            _Qy.Selected(New TField("A", "Usuario_Id"))
            _Qy.Selected(New TField("A", "Vendedor_Id"))
            _Qy.Selected(New TField("A", "Factura_Fecha"))
            _Qy.Selected(New TField("A", "Factura_Articulos"))
            _Qy.Selected(New TField("A", "Factura_Cliente"))
            _Qy.Selected(New TField("A", "Factura_Puntos"))

            _Qy.Selected(New TField("A", "Factura_Costo"))
            _Qy.Selected(New TField("A", "Factura_Exento"))
            _Qy.Selected(New TField("A", "Factura_Exento_Bruto"))
            _Qy.Selected(New TField("A", "Factura_Gravado"))
            _Qy.Selected(New TField("A", "Factura_Gravado_Bruto"))
            _Qy.Selected(New TField("A", "Factura_Subtotal"))
            _Qy.Selected(New TField("A", "Factura_Descuento"))
            _Qy.Selected(New TField("A", "Factura_Impuesto"))
            _Qy.Selected(New TField("A", "Factura_Gasto"))
            _Qy.Selected(New TField("A", "Factura_Total_Sin_Redondeo"))
            _Qy.Selected(New TField("A", "Factura_Total"))

            _Qy.From(New TFrom("Apartado_Encabezado", "A", True))

            _Qy.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            _Qy.Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.Igual, New TValue(TTipoDoc.Apartado))
            _Qy.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            _Qy.Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
            _Qy.Where(New TField("A", "Factura_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Factura_Id))

            If _Qy.Open Then

                ' A query that returns no rows still returns True; callers must check _Eof to
                ' learn that nothing was found.
                _Eof = _Qy.RowCount <= 0
                Clear()

                'inserta la fila
                _Data.Tables.Add(_Qy.Data)
                _MsgError = ""
                ' _Cols is reinitialized after the load, so the header values are available only
                ' in _Data.
                _Cols.Initialize()
                Return True
            Else
                MENSAJES.Metodos.Save_Msg(Me, _Qy.MSG_Error, "List")
                _MsgError = _Qy.MSG_Error
                Return False
            End If

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Resolves the layaway key from the first receipt row returned, then loads the layaway through
    ''' ListKey. The company comes from Param.Empresa, while branch, register and document id come
    ''' from the receipt's Suc_Documento, Caja_Documento and Documento_Id.
    ''' </summary>
    Public Function List_Recibo(ByVal Param As ParamFilter) As Boolean
        If _Recibo.List(Param) Then
            _Cols.Emp_Id = Param.Empresa
            ' This method has no Try block, so a receipt query that returns no rows raises an
            ' exception to the caller here.
            _Cols.Suc_Id = _Recibo.Data.Tables(0).Rows(0)("Suc_Documento")
            _Cols.Caja_Id = _Recibo.Data.Tables(0).Rows(0)("Caja_Documento")
            _Cols.Factura_Id = _Recibo.Data.Tables(0).Rows(0)("Documento_Id")

            Return ListKey()
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Starts False and becomes True only after the header loads. Header and detail are read into
    ''' the base class through the table names passed, and then _RegFactura gets the due date,
    ''' amounts and receipt id.
    ''' </summary>
    Public Function ReImprimir(ByVal pTipo_Documento As Integer) As Boolean
        ReImprimir = False

        Try
            If Consulta_Encabezado("Apartado_Encabezado", pTipo_Documento) Then

                ' The result of the detail load is not checked, so a detail failure does not
                ' change the outcome.
                Consulta_Detalle("Apartado_Detalle", pTipo_Documento)
                ReImprimir = True
            End If

            If ReImprimir Then
                Dim _Qy As New TQuery(Me._Transaccion.Conexion)
                _Qy.Selected(New TField("A", "Apdo_Vencimiento"))
                _Qy.Selected(New TField("A", "Apdo_Saldo"))
                _Qy.Selected(New TField("A", "Apdo_Cancelado"))
                _Qy.Selected(New TField("B", "Recibo_Id"))
                _Qy.From(New TFrom("Apartado", "A", True))
                ' Apartado and Recibo are listed together with no join column between them; each
                ' is filtered on its own by the same branch, register and document id from _Cols.
                _Qy.From(New TFrom("Recibo", "B", True))
                _Qy.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                ' The document type filter uses the argument, while the receipt filters ignore the
                ' document type.
                _Qy.Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.Igual, New TValue(pTipo_Documento))
                _Qy.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                _Qy.Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
                _Qy.Where(New TField("A", "Factura_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Factura_Id))

                _Qy.Where(New TField("B", "Suc_Documento"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                _Qy.Where(New TField("B", "Caja_Documento"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
                _Qy.Where(New TField("B", "Documento_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Factura_Id))

                If _Qy.Open Then
                    ' When several receipts match, only the first row's Recibo_Id is used.
                    If _Qy.RowCount > 0 Then
                        ' A null layaway column falls back to Nothing or 0.
                        _RegFactura.Vencimiento = IIf(Not IsDBNull(_Qy.Data.Rows(0)("Apdo_Vencimiento")), _Qy.Data.Rows(0)("Apdo_Vencimiento"), Nothing)
                        _RegFactura.Monto_Cancelado = IIf(Not IsDBNull(_Qy.Data.Rows(0)("Apdo_Cancelado")), _Qy.Data.Rows(0)("Apdo_Cancelado"), 0)
                        _RegFactura.Monto_Saldo = IIf(Not IsDBNull(_Qy.Data.Rows(0)("Apdo_Saldo")), _Qy.Data.Rows(0)("Apdo_Saldo"), 0)
                        ' A null receipt id becomes an empty string rather than Nothing.
                        _RegFactura.Recibo_Id = IIf(Not IsDBNull(_Qy.Data.Rows(0)("Recibo_Id")), _Qy.Data.Rows(0)("Recibo_Id"), "")
                        ReImprimir = True
                    Else
                        ' A missing Apartado or Recibo row turns the result to False, but the
                        ' observations below are still loaded.
                        ReImprimir = False
                    End If
                Else
                    MENSAJES.Metodos.Save_Msg(Me, _Qy.MSG_Error, "ReImprimir")
                    _MsgError = _Qy.MSG_Error
                    ReImprimir = False
                End If

                ' A False result with an empty _MsgError is taken to mean there are no
                ' observations and is not treated as an error; a non-empty message is raised and
                ' handled by the Catch.
                If Not Carga_Observaciones_Reimpresion("Apartado_Detalle_Observacion") Then
                    If _MsgError <> "" Then Throw New Exception(_MsgError)
                End If

            End If

        Catch ex As Exception
            ' The exception is logged and its text stored, but it is not rethrown; the caller sees
            ' only the return value and _MsgError.
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
        End Try


    End Function

End Class

' Loads sales documents into the table manager's shared _Data dataset, either one document by its
' key or a filtered summary list. ListKey_SinVerificarSaldo reads a header from Ticket_Encabezado,
' left-joined to Factura_Devolucion, using the five key values already set in _Cols. It then
' appends detail, tax, service and service-tax tables, taking a different set of helpers when the
' header is not found there and Consultar_Historico returns True. List runs the same filters
' against Ticket_Encabezado and Factura_Encabezado and unions the two result sets. Both methods
' signal failure by returning False with the reason left in _MsgError.
Imports WELVAVEX.Catalogos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports Welvavex.Parametros
Imports WELVAVEX.Inventario.TTickets
Imports WELVAVEX.CuentasXCobrar
Imports System.Timers
Imports WELVAVEX.Comunicacion
Imports WELVAVEX.MENSAJES
Imports System.Math

Partial Public Class TFacturaInv
    Inherits TManagerTable


    ''' <summary>
    ''' Callers must fill _Cols.Emp_Id, TipoDoc_id, Suc_Id, Caja_Id and Factura_Id before calling.
    ''' Returns True when the document is found by the header query or when Consultar_Historico
    ''' succeeds, and False otherwise.
    ''' </summary>
    Public Function ListKey_SinVerificarSaldo() As Boolean
        Try
            Dim Sql As New TQuery(Me._Transaccion.Conexion)

            ' These tables start as Nothing, and each one is added to _Data only when its Cargar_*
            ' call returns True.
            Dim DtCompraInvFormaPago As DataTable = Nothing
            Dim DtFacturaServicio As DataTable = Nothing
            Dim DtImpuestoSetvicios As DataTable = Nothing

            ' Column Factura_Servicios equals A.Factura_Servicios when no linked return exists
            ' (Devolucion_Id null, turned into 0 by TIsNull) and 0 otherwise. For example, an
            ' invoice whose matching Factura_Devolucion row has Devolucion_Id 7 reports 0.
            Dim CsCS As New TCase(New TIsNull(New TField("FD", "Devolucion_Id"), New TValue(0)), New TValue(0), "Factura_Servicios")
            CsCS.AddWhen(New TValue(0), New TField("A", "Factura_Servicios"))
            ' The left join keeps invoices that have no return row; FD columns are then null,
            ' which the CASE above handles.
            Dim JFD As New TJoin(TTipoJoin.Left, "Factura_Devolucion", "FD", True)
            ' The header's key is matched against the invoice-side columns of Factura_Devolucion
            ' (TipoDoc_Factura, Suc_Factura, Caja_Factura), not against the return's own key.
            JFD.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("FD", "Emp_Id"))
            JFD.Where(New TField("A", "TipoDoc_Id"), OperadoresFiltros.Igual, New TField("FD", "TipoDoc_Factura"))
            JFD.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("FD", "Suc_Factura"))
            JFD.Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TField("FD", "Caja_Factura"))
            JFD.Where(New TField("A", "Factura_Id"), OperadoresFiltros.Igual, New TField("FD", "Factura_Id"))

            Sql.Selected(New TField("A", "Emp_Id"))
            Sql.Selected(New TField("A", "TipoDoc_id"))
            Sql.Selected(New TField("A", "Suc_Id"))
            Sql.Selected(New TField("A", "Caja_Id"))
            Sql.Selected(New TField("A", "Factura_Id"))
            Sql.Selected(New TField("A", "Tipo_Id"))
            Sql.Selected(New TField("A", "SubDoc_id"))
            Sql.Selected(New TField("A", "Bodega_Id"))
            Sql.Selected(New TField("A", "Cliente_Id"))
            Sql.Selected(New TField("A", "Operacion_id"))
            Sql.Selected(New TField("A", "Cierre_id"))
            Sql.Selected(New TField("A", "Usuario_Id"))
            Sql.Selected(New TField("A", "Vendedor_Id"))
            Sql.Selected(New TField("A", "Factura_Fecha"))
            Sql.Selected(New TField("A", "Factura_Articulos"))
            Sql.Selected(New TField("A", "Factura_Cliente"))
            Sql.Selected(New TField("A", "Factura_Puntos"))
            Sql.Selected(New TField("A", "Factura_Costo"))
            Sql.Selected(New TField("A", "Factura_Exento"))
            Sql.Selected(New TField("A", "Factura_Exento_Bruto"))
            Sql.Selected(New TField("A", "Factura_Gravado"))
            Sql.Selected(New TField("A", "Factura_Gravado_Bruto"))
            Sql.Selected(New TField("A", "Factura_Subtotal"))
            Sql.Selected(New TField("A", "Factura_Descuento"))
            Sql.Selected(New TField("A", "Factura_Impuesto"))
            Sql.Selected(New TField("A", "Factura_Gasto"))
            Sql.Selected(New TField("A", "Factura_Total_Sin_Redondeo"))
            Sql.Selected(New TField("A", "Factura_Redondeo"))
            Sql.Selected(New TField("A", "Factura_Total"))
            Sql.Selected(New TField("A", "Factura_Saldo"))
            Sql.Selected(New TField("A", "Factura_Porc_Desc_Global"))
            Sql.Selected(New TField("A", "Factura_AcumMonedero"))
            Sql.Selected(New TField("A", "MonederoTarj_id"))
            Sql.Selected(New TField("A", "Factura_OnLine"))
            Sql.Selected(New TField("A", "Factura_FP_Efectivo"))
            Sql.Selected(New TField("A", "Factura_FP_Tarjeta"))
            Sql.Selected(New TField("A", "Factura_FP_Cheque"))
            Sql.Selected(New TField("A", "Factura_FP_Monedero"))
            Sql.Selected(New TField("A", "Factura_FP_NotaCredito"))
            Sql.Selected(New TField("A", "Factura_FP_Cupon"))
            Sql.Selected(New TField("A", "Factura_FP_Puntos"))
            Sql.Selected(New TField("A", "Factura_Costo_Dolar"))
            Sql.Selected(New TField("A", "Factura_Cedi"))
            Sql.Selected(New TField("A", "PreFactura_id"))
            Sql.Selected(New TField("A", "Serie_id"))
            Sql.Selected(New TField("A", "Resolucion_id"))
            Sql.Selected(New TField("A", "Identificacion_Id"))
            Sql.Selected(New TField("A", "Identificacion_Nombre"))
            Sql.Selected(New TField("A", "Identificacion_Direccion"))
            Sql.Selected(New TField("A", "Factura_Estado"))
            Sql.Selected(New TField("A", "Factura_Descuento_FP"))
            Sql.Selected(New TField("A", "Factura_Descuento_Tarjeta_FP"))
            Sql.Selected(New TField("A", "Factura_Numero"))
            Sql.Selected(CsCS)
            Sql.Selected(New TField("A", "Factura_Exonera_Tipo"))
            Sql.Selected(New TField("A", "Factura_Exonera_NumDoc"))
            Sql.Selected(New TField("A", "Factura_Exonera_Nombre"))
            Sql.Selected(New TField("A", "Factura_Exonera_Fecha"))
            Sql.Selected(New TField("A", "Factura_Exonera_Porcentaje"))
            Sql.From(New TFrom("Ticket_Encabezado", "A", True))
            Sql.From(JFD)
            ' All five key parts from _Cols are filtered by equality, so the query targets exactly
            ' one document key.
            Sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_Id))
            Sql.Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.Igual, New TValue(Me._Cols.TipoDoc_id))
            Sql.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Suc_Id))
            Sql.Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Caja_Id))
            Sql.Where(New TField("A", "Factura_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Factura_Id))

            ' A failed query is logged through Metodos.Save_Msg with "ListKey" as context, and its
            ' error text is copied to _MsgError for the caller.
            If (Not Sql.Open()) Then
                Metodos.Save_Msg(Me, Sql.MSG_Error, "ListKey")
                Me._MsgError = Sql.MSG_Error
                Return False
            End If

            ' Clear is called only on this path, before the header is added. The history path
            ' below adds its tables without calling Clear.
            If Sql.RowCount > 0 Then
                Me._Eof = False
                Me.Clear()

                ' The header table is named "Encabezado" so that consumers of _Data can find it by
                ' name.
                Sql.Data.TableName = "Encabezado"

                Me._Data.Tables.Add(Sql.Data)

                ' Return documents get the return-specific detail plus the Consultar_Devolucion
                ' table. Every other document type gets only the ordinary detail table.
                If Me._Cols.TipoDoc_id = TTipoDoc.Devolucion Then

                    Me._Data.Tables.Add(Me.Consultar_Detalle_Devolucion(False))
                    Me._Data.Tables.Add(Me.Consultar_Devolucion)
                Else
                    Me._Data.Tables.Add(Me.Consultar_Detalle(False))
                End If

                ' The False argument here matches the one given to the detail query. The history
                ' branch passes True to the same three loaders.
                If Me.Cargar_Impuestos(False, DtCompraInvFormaPago) Then

                    Me._Data.Tables.Add(DtCompraInvFormaPago)
                End If

                If Me.Cargar_Servicios(False, DtFacturaServicio) Then

                    Me._Data.Tables.Add(DtFacturaServicio)
                End If

                If Me.Cargar_Servicios_Impuestos(False, DtImpuestoSetvicios) Then

                    Me._Data.Tables.Add(DtImpuestoSetvicios)
                End If

                Return True
            ElseIf Me.Consultar_Historico Then

                ' This branch adds no header table itself and leaves _Eof unchanged; it only
                ' appends the historic detail and the related tables.
                If Me._Cols.TipoDoc_id = TTipoDoc.Devolucion Then

                    Me._Data.Tables.Add(Me.Consultar_Detalle_Historico_Devolucion(False))
                    Me._Data.Tables.Add(Me.Consultar_Devolucion)
                Else
                    Me._Data.Tables.Add(Me.Consultar_Detalle_Historico(False))
                End If

                ' The True argument selects the historic variant of the taxes, matching the
                ' historic detail loaded just above.
                If Me.Cargar_Impuestos(True, DtCompraInvFormaPago) Then

                    Me._Data.Tables.Add(DtCompraInvFormaPago)
                End If

                If Me.Cargar_Servicios(True, DtFacturaServicio) Then

                    Me._Data.Tables.Add(DtFacturaServicio)
                End If

                If Me.Cargar_Servicios_Impuestos(True, DtImpuestoSetvicios) Then

                    Me._Data.Tables.Add(DtImpuestoSetvicios)
                End If

                Return True
            Else
                ' The document is neither in the header query nor in the history, so _Eof is set
                ' to True and a fixed message is returned.
                Me._Eof = True
                Me._MsgError = "No hay datos"
                Return False
            End If
        Catch ex As Exception
            ' Any exception is logged with its Source as context and turned into a False result
            ' instead of propagating.
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Produces summary rows with the columns Id, Tipo, Fecha and Total, drawn from both header
    ''' tables, and appends them to _Data.
    ''' </summary>
    Public Overrides Function List(ByVal pParam As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
        Try


            ' Tipo is "CRÉDITO" when TipoDoc_id equals TTipoDoc.Credito and "CONTADO" for any
            ' other value. The same CASE object is used in both queries so that the union columns
            ' line up.
            Dim CsTipo As New TCase(New TField("A", "TipoDoc_id"), New TValue("CONTADO"), "Tipo")
            CsTipo.AddWhen(New TValue(TTipoDoc.Credito), New TValue("CRÉDITO"))

            Dim Un As New TUnion(Me._Transaccion.Conexion)
            ' sqlDevoluciones reads Ticket_Encabezado and sqlFactufas reads Factura_Encabezado;
            ' both are built on the same connection as the union.
            Dim sqlDevoluciones As New TQuery(Me._Transaccion.Conexion)
            Dim sqlFactufas As New TQuery(Me._Transaccion.Conexion)

            sqlDevoluciones.Selected(New TField("A", "Factura_Id", "Id"))
            sqlDevoluciones.Selected(CsTipo)
            ' Fecha comes back as text in month-day-year form, not as a date value.
            sqlDevoluciones.Selected(New TDateTOString(New TField("A", "Factura_Fecha"), FormatoFechas.MMddYYYY, "Fecha"))
            sqlDevoluciones.Selected(New TField("A", "Factura_Total", "Total"))
            sqlDevoluciones.From(New TFrom("Ticket_Encabezado", "A", True))
            sqlDevoluciones.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pParam.Empresa))
            ' A TipoElemento of 100 acts as "all", which here means only Contado and Credito,
            ' through an IN set. For example, 100 gives TipoDoc_Id IN (Contado,Credito), while any
            ' other value filters on equality with that value.
            If pParam.TipoElemento <> 100 Then
                sqlDevoluciones.Where(New TField("A", "TipoDoc_Id"), OperadoresFiltros.Igual, New TValue(pParam.TipoElemento))

            Else
                sqlDevoluciones.Where(New TField("A", "TipoDoc_Id"), OperadoresFiltros.En, New TConjunto(TTipoDoc.Contado & "," & TTipoDoc.Credito))

            End If
            sqlDevoluciones.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pParam.Sucursal))
            sqlDevoluciones.Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TValue(pParam.Caja))
            ' Both date bounds are inclusive.
            sqlDevoluciones.Where(New TField("A", "Factura_Fecha"), OperadoresFiltros.MayorOIgual, New TValue(pParam.FechaDesde))
            sqlDevoluciones.Where(New TField("A", "Factura_Fecha"), OperadoresFiltros.MenorOIgual, New TValue(pParam.FechaHasta))

            ' A Cliente value of 0 or less applies no client filter.
            If pParam.Cliente > 0 Then
                sqlDevoluciones.Where(New TField("A", "Cliente_Id"), OperadoresFiltros.Igual, New TValue(pParam.Cliente))

            End If

            ' The columns must match the first query in number, order and alias for the union to
            ' combine the rows.
            sqlFactufas.Selected(New TField("A", "Factura_Id", "Id"))
            sqlFactufas.Selected(CsTipo)
            sqlFactufas.Selected(New TDateTOString(New TField("A", "Factura_Fecha"), FormatoFechas.MMddYYYY, "Fecha"))
            sqlFactufas.Selected(New TField("A", "Factura_Total", "Total"))
            sqlFactufas.From(New TFrom("Factura_Encabezado", "A", True))
            sqlFactufas.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pParam.Empresa))
            ' The type filter repeats the rule of the first query, so both sources are restricted
            ' in the same way.
            If pParam.TipoElemento <> 100 Then
                sqlFactufas.Where(New TField("A", "TipoDoc_Id"), OperadoresFiltros.Igual, New TValue(pParam.TipoElemento))
            Else
                sqlFactufas.Where(New TField("A", "TipoDoc_Id"), OperadoresFiltros.En, New TConjunto(TTipoDoc.Contado & "," & TTipoDoc.Credito))
            End If
            sqlFactufas.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pParam.Sucursal))
            sqlFactufas.Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TValue(pParam.Caja))
            sqlFactufas.Where(New TField("A", "Factura_Fecha"), OperadoresFiltros.MayorOIgual, New TValue(pParam.FechaDesde))
            sqlFactufas.Where(New TField("A", "Factura_Fecha"), OperadoresFiltros.MenorOIgual, New TValue(pParam.FechaHasta))

            ' The client filter again applies only for a positive Cliente, as in the first query.
            If pParam.Cliente > 0 Then
                sqlFactufas.Where(New TField("A", "Cliente_Id"), OperadoresFiltros.Igual, New TValue(pParam.Cliente))

            End If

            Un.AddSql(sqlDevoluciones)
            Un.AddSql(sqlFactufas)
            ' When Open succeeds but returns no rows, the result is False with "No hay facturas",
            ' and nothing is logged.
            If Un.Open Then
                If Un.RowCount > 0 Then
                    ' The union result is appended to _Data; existing tables are not cleared
                    ' first.
                    Me._Data.Tables.Add(Un.Data)


                    Return True
                Else
                    Me._MsgError = "No hay facturas"
                    Return False
                End If
            End If

            ' This point is reached only when Open fails, so the union's error is logged under
            ' "List" and passed back in _MsgError.
            Metodos.Save_Msg(Me, Un.MSG_Error, "List")
            Me._MsgError = Un.MSG_Error

            Return False
        Catch ex As Exception
            ' Exceptions thrown while building or opening the queries are logged and reported as
            ' False, the same way as in ListKey_SinVerificarSaldo.
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function


End Class

' Deletes the express orders linked to one EcoVenta id, and checks whether an order has inventory
' movements in state RE or AP. Eliminar_Orden_Completa_Por_Eco_Venta walks each order header in
' turn. For each one it deletes the suborders through the suborder manager, removes their
' inventory movements, may queue negative committed-stock rows, and then marks the header with
' status B through Borrar_Orden. The two Verificar_Movimiento_Aplicado queries and ListaPorOrden
' only read. ListaPorOrden takes its keys from _Cols, so Emp_Id, CC_Id and Orden_Id must be set
' before calling it. Each method reports a failure by setting _MsgError and returning False or
' Nothing, and all work goes through the connection held in _Transaccion.
Imports WELVAVEX.AccesoDatos
Imports System.Data.SqlClient
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Inventario
Imports Welvavex.Parametros

Partial Public Class TExp_Orden_Encabezado_Par
    Inherits TManagerTable


    ''' <summary>
    ''' Processes the orders from ListaPorEcoVenta one by one and stops at the first one that fails.
    ''' Changes already sent for earlier orders are not undone here. Returns True only when every
    ''' order was processed; an empty or missing list is reported as an order not found.
    ''' </summary>
    Public Function Eliminar_Orden_Completa_Por_Eco_Venta(pEcoVentaId As Long, pUsuario As String) As Boolean
        Try
            Dim Encontro As Boolean = False

            ' The company parameter is read inside its own Try, so a missing or failing parameter
            ' only turns off the committed-stock step and does not abort the deletion. Only the
            ' value SI turns that step on.
            Try
                Dim moOp As New TParametrosEmpresa(_Transaccion.Conexion)
                If moOp.ParametroValor(_Cols.Emp_Id, "Comprometer_Existencia_Express_Preventa") = "SI" Then Encontro = True

            Catch ex As Exception
                Encontro = False
            End Try

            ' An empty result is thrown into the outer Catch, so the caller gets False with this
            ' message in _MsgError.
            Dim Registros As List(Of TRegExp_Orden_Encabezado_Par) = ListaPorEcoVenta(pEcoVentaId)
            If IsNothing(Registros) OrElse Registros.Count = 0 Then
                Throw New Exception($"No se encontró la orden con número {pEcoVentaId}.")
            Else
                For Each R As TRegExp_Orden_Encabezado_Par In Registros
                    If R.Estatus_id = "D" OrElse R.Estatus_id = "E" OrElse R.Estatus_id = "O" OrElse R.Estatus_id = "I" Then
                        ' The suborder manager is scoped to this order's company and call center
                        ' before listing, and ListaPorOrden receives the order id as an argument.
                        Dim oSubOrden As New TExp_Suborden_Encabezado_Par(_Transaccion.Conexion)
                        With oSubOrden
                            .Col.Emp_Id = _Cols.Emp_Id
                            .Col.CC_ID = R.CC_Id

                            Dim Lista As List(Of TRegExp_Suborden_Encabezado_Par) = .ListaPorOrden(R.Orden_Id)
                            If Not IsNothing(Lista) Then
                                For Each Sub_Orden As TRegExp_Suborden_Encabezado_Par In Lista
                                    ' Each suborder is deleted before its inventory movement is
                                    ' removed. A failed suborder deletion aborts the whole method
                                    ' with the suborder manager's message.
                                    If Not .Borrar_Orden(_Cols.Emp_Id, Sub_Orden.Suc_Id, Sub_Orden.CC_ID, Sub_Orden.Orden_Id) Then Throw New Exception(.MSG_Error)

                                    ' A Mov_Id of zero or less means the suborder has no movement
                                    ' to remove. Otherwise the movement is located by company,
                                    ' branch, warehouse (Mov_Bodega) and movement id.
                                    If Sub_Orden.Mov_Id > 0 Then
                                        With New TMovimiento(_Transaccion.Conexion, False)
                                            .Col.Emp_Id = Sub_Orden.Emp_Id
                                            .Col.Suc_Id = Sub_Orden.Suc_Id
                                            .Col.Bodega_Id = Sub_Orden.Mov_Bodega
                                            .Col.Mov_Id = Sub_Orden.Mov_Id
                                            .Remove()
                                        End With
                                    End If
                                Next
                            End If
                        End With

                        ' Runs only when the company parameter was SI. The detail lines are listed
                        ' through DD's columns, which are set just below, and not through an
                        ' argument.
                        If Encontro = True Then
                            Dim DD As New TExp_Suborden_Detalle_Par(_Transaccion.Conexion)
                            DD.Col.Emp_Id = _Cols.Emp_Id
                            DD.Col.CC_Id = R.CC_Id
                            DD.Col.Orden_Id = R.Orden_Id

                            Dim Lista_Detalle As List(Of TRegExp_Suborden_Detalle_Par) = DD.ListaPorOrden
                            If Not IsNothing(Lista_Detalle) AndAlso Lista_Detalle.Count > 0 Then

                                ' One branch-parameter reader and one queue writer are reused for
                                ' all detail lines. The writer's Col is overwritten on each pass
                                ' before Insert.
                                Dim moOps As New TParametrosSucursal(_Transaccion.Conexion)

                                Dim moCompro As New TColaComprometido(_Transaccion.Conexion)
                                With moCompro
                                    For Each oD As TRegExp_Suborden_Detalle_Par In Lista_Detalle
                                        Dim Bodega_Facturacion As Integer = 0
                                        ' When the branch parameter is found, its value comes back
                                        ' in MSG_Error and is converted to Integer. A non-numeric
                                        ' value throws, and the outer Catch turns that into False.
                                        ' When the parameter is not found, the deletion stops with an error.
                                        If moOps.ObtieneParametroSucursal(_Cols.Emp_Id, oD.Suc_Id, "Bodega_Facturacion") Then Bodega_Facturacion = moOps.MSG_Error Else Throw New Exception(String.Format("No se encontró el parámetro Bodega_Facturacion de la sucursal {0}.", oD.Suc_Id))

                                        With .Col
                                            .Emp_id = oD.Emp_Id
                                            .Suc_id = oD.Suc_Id
                                            .Articulo_id = oD.Articulo_Id
                                            .Fecha = Now
                                            ' The queued quantity is the billed quantity negated,
                                            ' so a line with Detalle_Facturar 5 writes Cantidad -5
                                            ' into the branch's billing warehouse.
                                            .Cantidad = oD.Detalle_Facturar * -1
                                            .Bodega_id = Bodega_Facturacion
                                            ' Lines from the order's billing branch (Suc_Factura)
                                            ' get document type EXF and lines from any other
                                            ' branch get EXA. For example, Suc_Factura 3 with a
                                            ' line from branch 7 gives EXA.
                                            .Documento_Tipo = If(oD.Suc_Id = R.Suc_Factura, "EXF", "EXA")
                                            .Documento_Id = oD.Orden_Id
                                        End With
                                        .Insert()
                                    Next
                                End With
                            End If
                        End If

                        ' The header is soft-deleted last, after its suborders, movements and
                        ' queue rows. If this fails, those earlier changes stay in place and the
                        ' method returns False with Borrar_Orden's message.
                        If Not Borrar_Orden(_Cols.Emp_Id, R.CC_Id, R.Orden_Id, pUsuario) Then Throw New Exception(_MsgError)
                    Else
                        Throw New Exception("No se puede eliminar está orden el estado en que se encuentra no lo permite")
                    End If
                Next
            End If

            Return True
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Soft-deletes one order header: the row keyed by company, call center and order id gets
    ''' status B plus the deletion time and user, and no row is physically removed. Returns the
    ''' result of Execute and copies the update's error message into _MsgError when it fails.
    ''' </summary>
    Public Function Borrar_Orden(pEmp_Id As Integer, pCC_Id As Integer, pOrden_Id As Integer, pUsuario As String) As Boolean
        Try
            Dim oUpdate As New TUpdate(_Transaccion.Conexion)
            With oUpdate
                .Table = "Exp_Orden_Encabezado_Par"
                .SetValue("Estatus_id", New TValue("B"))
                .SetValue("Orden_Fec_Borrado", New TValue(Now))
                .SetValue("Orden_Usuario_Borrado", New TValue(pUsuario))
                .Where(New TField("Emp_Id"), , New TValue(pEmp_Id))
                .Where(New TField("CC_Id"), , New TValue(pCC_Id))
                .Where(New TField("Orden_Id"), , New TValue(pOrden_Id))

                If .Execute Then
                    Return True
                Else
                    _MsgError = .MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Lists the order header once per suborder whose inventory movement is in state RE or AP, so a
    ''' non-empty result means at least one such movement exists. Returns Nothing, not an empty
    ''' list, both when no row matches (_Eof True, "No hay datos") and when the query fails, which
    ''' is also logged through Save_Msg.
    ''' </summary>
    Public Function Verificar_Movimiento_Aplicado(pEmpresa As Integer, pCallCenter As Integer, pOrden_Id As Long) As List(Of TRegExp_Orden_Encabezado_Par)
        Try
            Dim Lista As List(Of TRegExp_Orden_Encabezado_Par) = Nothing

            'Debe buscar si la suborden tiene mov_id >0 y el estado inventario = 'RE','AP'

            Dim vConjunto As String = "'RE','AP'"

            ' Suborders join on company, call center and order, and movements join on company,
            ' branch, warehouse and movement id. Both joins are LEFT, but the Mov_Estado filter
            ' rejects rows where no movement matched, because a null state is never in the set.
            ' Orders without such a movement therefore return no rows.
            Dim oJoin As New TJoin(TTipoJoin.Left, "Exp_Suborden_Encabezado_Par", "B", True)
            oJoin.Where(New TField("A", "Emp_Id"), , New TField("B", "Emp_Id"))
            oJoin.Where(New TField("A", "CC_ID"), , New TField("B", "CC_ID"))
            oJoin.Where(New TField("A", "Orden_Id"), , New TField("B", "Orden_Id"))

            Dim oJoin2 As New TJoin(TTipoJoin.Left, "Mov_Inventario_Encabezado", "C", True)
            oJoin2.Where(New TField("B", "Emp_Id"), , New TField("C", "Emp_Id"))
            oJoin2.Where(New TField("B", "Suc_Id"), , New TField("C", "Suc_Id"))
            oJoin2.Where(New TField("B", "Suborden_Mov_Bodega"), , New TField("C", "Bodega_Id"))
            oJoin2.Where(New TField("B", "Suborden_Mov_Id"), , New TField("C", "Mov_Id"))

            Dim qMovs As New TQuery(_Transaccion.Conexion)
            With qMovs
                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "CC_Id"))
                .Selected(New TField("A", "Orden_Id"))
                .Selected(New TField("A", "Estatus_id"))
                .Selected(New TField("A", "Orden_Suc_Factura"))
                .Selected(New TField("A", "Orden_Req_Factura"))
                .Selected(New TField("A", "Orden_Observaciones"))
                .Selected(New TField("A", "Orden_Fec_Activar"))

                .From(New TFrom("Exp_Orden_Encabezado_Par", "A", True))
                .From(oJoin)
                .From(oJoin2)
                ' The set is passed to TConjunto as a ready-quoted list for the IN filter on the
                ' movement state.
                .Where(New TField("A", "Emp_Id"), , New TValue(pEmpresa))
                .Where(New TField("A", "CC_ID"), , New TValue(pCallCenter))
                .Where(New TField("A", "Orden_ID"), , New TValue(pOrden_Id))
                ' debe estar recien aplicado
                .Where(New TField("C", "Mov_Estado"), OperadoresFiltros.En, New TConjunto(vConjunto))

                If .Open Then
                    If .RowCount > 0 Then
                        Lista = New List(Of TRegExp_Orden_Encabezado_Par)
                        For Each C As DataRow In .Data.Rows
                            ' Emp_Id is filled from the row read.
                            Lista.Add(New TRegExp_Orden_Encabezado_Par With {.Emp_Id = C("Emp_Id"),
                                .CC_Id = C("CC_Id"),
                                .Orden_Id = C("Orden_Id"),
                                .Estatus_id = C("Estatus_id"),
                                .Suc_Factura = C("Orden_Suc_Factura"),
                                .Req_Factura = C("Orden_Req_Factura"),
                                .Observaciones = C("Orden_Observaciones"),
                                .Fec_Activar = C("Orden_Fec_Activar")})
                        Next
                        ' _Eof False marks that rows were found. Clear() runs only on this path,
                        ' not on the empty or failed ones.
                        _Eof = False
                        Clear()
                    Else
                        _Eof = True
                        _MsgError = "No hay datos"
                        Return Nothing
                    End If
                Else
                    Call Save_Msg(Me, .MSG_Error, "Verificar_Movimiento_Aplicado")
                    _MsgError = .MSG_Error
                    Return Nothing
                End If
            End With

            Return Lista
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, "Verificar_Movimiento_Aplicado")
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Runs the same query as Verificar_Movimiento_Aplicado with one extra filter on the suborder's
    ''' branch, so only movements of pSucursal count. The empty and failure cases also return
    ''' Nothing.
    ''' </summary>
    Public Function Verificar_Movimiento_Aplicado_Sucursal(pEmpresa As Integer, pCallCenter As Integer, pOrden_Id As Long, pSucursal As Integer) As List(Of TRegExp_Orden_Encabezado_Par)
        Try
            Dim Lista As List(Of TRegExp_Orden_Encabezado_Par) = Nothing

            'Debe buscar si la suborden tiene mov_id >0 y el estado inventario = 'RE','AP'

            Dim vConjunto As String = "'RE','AP'"

            Dim oJoin As New TJoin(TTipoJoin.Left, "Exp_Suborden_Encabezado_Par", "B", True)
            oJoin.Where(New TField("A", "Emp_Id"), , New TField("B", "Emp_Id"))
            oJoin.Where(New TField("A", "CC_ID"), , New TField("B", "CC_ID"))
            oJoin.Where(New TField("A", "Orden_Id"), , New TField("B", "Orden_Id"))

            Dim oJoin2 As New TJoin(TTipoJoin.Left, "Mov_Inventario_Encabezado", "C", True)
            oJoin2.Where(New TField("B", "Emp_Id"), , New TField("C", "Emp_Id"))
            oJoin2.Where(New TField("B", "Suc_Id"), , New TField("C", "Suc_Id"))
            oJoin2.Where(New TField("B", "Suborden_Mov_Bodega"), , New TField("C", "Bodega_Id"))
            oJoin2.Where(New TField("B", "Suborden_Mov_Id"), , New TField("C", "Mov_Id"))

            Dim qMovs As New TQuery(_Transaccion.Conexion)
            With qMovs
                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "CC_Id"))
                .Selected(New TField("A", "Orden_Id"))
                .Selected(New TField("A", "Estatus_id"))
                .Selected(New TField("A", "Orden_Suc_Factura"))
                .Selected(New TField("A", "Orden_Req_Factura"))
                .Selected(New TField("A", "Orden_Observaciones"))
                .Selected(New TField("A", "Orden_Fec_Activar"))

                .From(New TFrom("Exp_Orden_Encabezado_Par", "A", True))
                .From(oJoin)
                .From(oJoin2)
                .Where(New TField("A", "Emp_Id"), , New TValue(pEmpresa))
                .Where(New TField("A", "CC_ID"), , New TValue(pCallCenter))
                .Where(New TField("A", "Orden_ID"), , New TValue(pOrden_Id))
                ' debe estar recien aplicado
                .Where(New TField("C", "Mov_Estado"), OperadoresFiltros.En, New TConjunto(vConjunto))
                ' Filters on the suborder's Suc_Id, which is also the branch used to join the
                ' movement.
                .Where(New TField("B", "Suc_Id"), , New TValue(pSucursal))

                If .Open Then
                    If .RowCount > 0 Then
                        Lista = New List(Of TRegExp_Orden_Encabezado_Par)
                        For Each C As DataRow In .Data.Rows
                            ' Unlike Verificar_Movimiento_Aplicado, Emp_Id here comes from
                            ' _Cols.Emp_Id and not from the row or from pEmpresa.
                            Lista.Add(New TRegExp_Orden_Encabezado_Par With {.Emp_Id = _Cols.Emp_Id,
                                .CC_Id = C("CC_Id"),
                                .Orden_Id = C("Orden_Id"),
                                .Estatus_id = C("Estatus_id"),
                                .Suc_Factura = C("Orden_Suc_Factura"),
                                .Req_Factura = C("Orden_Req_Factura"),
                                .Observaciones = C("Orden_Observaciones"),
                                .Fec_Activar = C("Orden_Fec_Activar")})
                        Next
                        _Eof = False
                        Clear()
                    Else
                        _Eof = True
                        _MsgError = "No hay datos"
                        Return Nothing
                    End If
                Else
                    Call Save_Msg(Me, .MSG_Error, "Verificar_Movimiento_Aplicado_Sucursal")
                    _MsgError = .MSG_Error
                    Return Nothing
                End If
            End With

            Return Lista
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, "Verificar_Movimiento_Aplicado_Sucursal")
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Reads one order header keyed by _Cols.Emp_Id, CC_Id and Orden_Id, which must be set
    ''' beforehand. Returns a record built from the first row only, or Nothing when there is no row
    ''' or an error occurs.
    ''' </summary>
    Public Function ListaPorOrden() As TRegExp_Orden_Encabezado_Par
        Try
            Dim qRegistros As New TQuery(_Transaccion.Conexion)
            With qRegistros
                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "CC_Id"))
                .Selected(New TField("A", "Orden_Id"))
                .Selected(New TField("A", "Estatus_id"))
                .Selected(New TField("A", "Orden_Suc_Factura"))

                .From(New TFrom("Exp_Orden_Encabezado_Par", "A", True))
                .Where(New TField("A", "Emp_Id"), , New TValue(_Cols.Emp_Id))
                .Where(New TField("A", "CC_Id"), , New TValue(_Cols.CC_Id))
                .Where(New TField("A", "Orden_Id"), , New TValue(_Cols.Orden_Id))

                If .Open Then
                    If .RowCount > 0 Then
                        ' Only the first row is read, and Emp_Id is copied from _Cols and not from
                        ' the row.
                        Dim Reg As New TRegExp_Orden_Encabezado_Par With {.Emp_Id = _Cols.Emp_Id,
                                .CC_Id = qRegistros.Data.Rows(0)("CC_Id"),
                                .Orden_Id = qRegistros.Data.Rows(0)("Orden_Id"),
                                .Estatus_id = qRegistros.Data.Rows(0)("Estatus_id"),
                            .Suc_Factura = qRegistros.Data.Rows(0)("Orden_Suc_Factura")}

                        _Eof = False
                        Clear()

                        Return Reg
                    Else
                        _Eof = True
                        _MsgError = "No hay datos"
                        Return Nothing
                    End If
                Else
                    ' An open failure is rethrown so the Catch logs it with Save_Msg and returns
                    ' Nothing. The no-row case above is not logged.
                    Throw New Exception(.MSG_Error)
                End If
            End With
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, "ListaPorOrden")
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function
End Class

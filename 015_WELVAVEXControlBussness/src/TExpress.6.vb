' Handles express "Par" orders: printing moves order and suborder statuses forward, full deletion
' marks the order "B" and releases or queues its inventory, and smaller calls check applied
' movements, update tracking status or coordinates, and read an order header. Every method works
' through the inherited _Transaccion and closes _Transaccion.Conexion in its Finally, so each call
' leaves the connection closed. Printing and deletion open a transaction first, check the
' connection with ValidarConexion, then commit only when no exception was thrown. Errors come back
' as a message string, and an empty string means success.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.ControlBussness.TControlBusiness

Partial Public Class TExpress
    Inherits TControlBusiness

#Region "Express Par"

#Region "Express Encabezado Par "

    ''' <summary>
    ''' Returns an empty string after a commit, or the exception message after a rollback. Suborder
    ''' and header statuses move forward by the same rule: "O" becomes "I" and "V" becomes "F".
    ''' </summary>
    Public Function Exp_Orden_Encabezado_Par_Imprime(pConexion As String, pEmpresa As Integer, pCallCenter As Integer, pOrden As Long, pSucursal As Integer) As String
        Exp_Orden_Encabezado_Par_Imprime = String.Empty
        ' The transaction is opened before the connection is checked. Every path then ends in
        ' Commit or RollBack, and the Finally closes the connection.
        _Transaccion.BeginTransaction()
        Try
            If ValidarConexion(pConexion) Then

                Dim Bandera As Boolean = False

                Dim Cls_Sub_Det_Inv_Par = New EXPRESS.TExp_Suborden_Encabezado_Par(_Transaccion.Conexion)
                Dim Rgs_Sub_Det_Inv_Par As TRegExp_Suborden_Encabezado_Par

                ' The time analysis is keyed only by company, call center and order, not by
                ' branch. It runs before any status is touched and inside the same transaction.
                Dim Cols_Analsiis_Tiempos As EXPRESS.TExpAnalisisTiemposPorOrdenPAR = New EXPRESS.TExpAnalisisTiemposPorOrdenPAR(_Transaccion.Conexion)
                Cols_Analsiis_Tiempos.Col.Emp_Id = pEmpresa
                Cols_Analsiis_Tiempos.Col.CC_id = pCallCenter
                Cols_Analsiis_Tiempos.Col.Orden_Id = pOrden
                Cols_Analsiis_Tiempos.Exp_Analiza_Tiempo_Ordenes_Par()

                Cls_Sub_Det_Inv_Par.Col.Emp_Id = pEmpresa
                Cls_Sub_Det_Inv_Par.Col.Suc_Id = pSucursal
                Cls_Sub_Det_Inv_Par.Col.CC_ID = pCallCenter
                Cls_Sub_Det_Inv_Par.Col.Orden_Id = pOrden

                Rgs_Sub_Det_Inv_Par = New TRegExp_Suborden_Encabezado_Par

                ' Col is read back after ListKey and tested for Nothing. The suborder is addressed
                ' by the pSucursal branch given by the caller.
                Cls_Sub_Det_Inv_Par.ListKey()
                Rgs_Sub_Det_Inv_Par = Cls_Sub_Det_Inv_Par.Col
                If IsNothing(Rgs_Sub_Det_Inv_Par) Then
                    Throw New Exception("")
                End If
                ' Both sides are upper-cased, so "o" and "v" match as well. Example: a suborder in
                ' "V" is set to "F" and one in "O" to "I". Any other status leaves the suborder as
                ' it is, and processing goes on to the header.
                If Rgs_Sub_Det_Inv_Par.Estatus_Id.ToString.ToUpper() = "O".ToUpper() Or Rgs_Sub_Det_Inv_Par.Estatus_Id.ToString().ToUpper() = "V".ToUpper() Then
                    If Rgs_Sub_Det_Inv_Par.Estatus_Id.ToString().ToUpper() = "V".ToUpper() Then
                        If Not Cls_Sub_Det_Inv_Par.Modifica_OrdenEstado(pEmpresa, pSucursal, pCallCenter, pOrden, "F", False) Then
                            Throw New Exception("")
                        End If
                    Else
                        If Not Cls_Sub_Det_Inv_Par.Modifica_OrdenEstado(pEmpresa, pSucursal, pCallCenter, pOrden, "I", False) Then
                            Throw New Exception("")
                        End If
                    End If
                End If

                ' The same Col is re-keyed with Suc_Id -1 before ListaPorOrden. Bandera becomes
                ' True when that list is Nothing or empty, and that decides which header rule
                ' applies below.
                Cls_Sub_Det_Inv_Par.Col.Emp_Id = pEmpresa
                Cls_Sub_Det_Inv_Par.Col.Suc_Id = -1
                Cls_Sub_Det_Inv_Par.Col.CC_ID = pCallCenter
                Cls_Sub_Det_Inv_Par.Col.Orden_Id = pOrden

                Dim Lista_Encabezado As New List(Of TRegExp_Suborden_Encabezado_Par)
                Lista_Encabezado = Cls_Sub_Det_Inv_Par.ListaPorOrden("")

                If Not IsNothing(Lista_Encabezado) Then
                    If Lista_Encabezado.Count = 0 Then
                        Bandera = True
                    End If
                Else
                    Bandera = True
                End If

                Dim ClsExp_Orden_Encabezado_Par As New EXPRESS.TExp_Orden_Encabezado_Par(_Transaccion.Conexion)
                ClsExp_Orden_Encabezado_Par.Col.Emp_Id = pEmpresa
                ClsExp_Orden_Encabezado_Par.Col.CC_Id = pCallCenter
                ClsExp_Orden_Encabezado_Par.Col.Orden_Id = pOrden
                Dim RgsExp_Orden_Encabezado_Par As New TRegExp_Orden_Encabezado_Par()
                If Not ClsExp_Orden_Encabezado_Par.ListKey() Then
                    Throw New Exception(ClsExp_Orden_Encabezado_Par.MSG_Error)
                End If

                RgsExp_Orden_Encabezado_Par = ClsExp_Orden_Encabezado_Par.Col

                If IsNothing(RgsExp_Orden_Encabezado_Par) Then
                    Throw New Exception("")
                End If

                ' When Bandera is True, the header must be in "O" or "V", or the whole print rolls
                ' back. "V" gets "F" and Fec_Factura, "O" gets "I", and both get Fec_Imprime.
                If Bandera Then
                    If RgsExp_Orden_Encabezado_Par.Estatus_id.ToString.ToUpper() = "O".ToUpper() Or RgsExp_Orden_Encabezado_Par.Estatus_id.ToString().ToUpper() = "V".ToUpper() Then
                        If RgsExp_Orden_Encabezado_Par.Estatus_id.ToString.ToUpper() = "V".ToUpper() Then
                            RgsExp_Orden_Encabezado_Par.Estatus_id = "F"
                            RgsExp_Orden_Encabezado_Par.Fec_Factura = Now
                        Else
                            RgsExp_Orden_Encabezado_Par.Estatus_id = "I"
                        End If
                        RgsExp_Orden_Encabezado_Par.Fec_Imprime = Now
                        ClsExp_Orden_Encabezado_Par.Col = RgsExp_Orden_Encabezado_Par
                        If Not ClsExp_Orden_Encabezado_Par.Modicar() Then
                            Throw New Exception(ClsExp_Orden_Encabezado_Par.MSG_Error)
                        End If
                    Else
                        Throw New Exception("")
                    End If
                Else
                    ' When suborders were listed, only a header in "V" changes: it becomes "F"
                    ' with Fec_Factura, and Fec_Imprime is left unset. Example: a header in "O"
                    ' with listed suborders is not written at all.
                    If RgsExp_Orden_Encabezado_Par.Estatus_id.ToString.ToUpper() = "V".ToUpper() Then
                        RgsExp_Orden_Encabezado_Par.Estatus_id = "F"
                        RgsExp_Orden_Encabezado_Par.Fec_Factura = Now
                        ClsExp_Orden_Encabezado_Par.Col = RgsExp_Orden_Encabezado_Par
                        If Not ClsExp_Orden_Encabezado_Par.Modicar() Then
                            Throw New Exception(ClsExp_Orden_Encabezado_Par.MSG_Error)
                        End If
                    End If
                End If
            Else
                Throw New Exception("Conexion invalid!")
            End If


            _Transaccion.Commit()
        Catch ex As Exception
            _Transaccion.RollBack()
            Exp_Orden_Encabezado_Par_Imprime = ex.Message.ToString
        Finally
            _Transaccion.Conexion.Close()
        End Try

    End Function

    ''' <summary>
    ''' Deletion is allowed only for headers in "D", "E", "O" or "I". Any other status returns the
    ''' refusal message, and nothing is written.
    ''' </summary>
    Public Function Exp_Orden_Encabezado_Par_Eliminar_Orden_Completo(pConexion As String, pEmpresa As Integer, pCallCenter As Integer, pOrden As Long, pUsuario As String) As String
        Exp_Orden_Encabezado_Par_Eliminar_Orden_Completo = ""
        _Transaccion.BeginTransaction()
        Try
            If ValidarConexion(pConexion) Then

                Dim Cargo_Mercancia As Boolean = False

                Dim Cls_Parametros_Empresa As New Welvavex.Parametros.TParametrosEmpresa(_Transaccion.Conexion)

                Try
                    ' Any exception while reading the company parameter is swallowed and treated
                    ' as False. A missing parameter therefore turns off the commitment queue
                    ' instead of blocking the delete.
                    Cargo_Mercancia = Cls_Parametros_Empresa.ParametroValor(pEmpresa, "Comprometer_Existencia_Express_Preventa") = "SI"
                Catch ex As Exception
                    Cargo_Mercancia = False
                End Try

                Dim Sucursal_Orden As Integer = 0
                Dim Lista_Detalle_Suborden_Par_Comprometer_Total As New List(Of TRegExp_Suborden_Detalle_Par)
                Dim Rgs_Suborden_Detalle_Par_Comprometer As TRegExp_Suborden_Detalle_Par

                Dim RgsExp_Orden_Encabezado_Par As New TRegExp_Orden_Encabezado_Par()
                Dim ClsExp_Orden_Encabezado_Par As New EXPRESS.TExp_Orden_Encabezado_Par(_Transaccion.Conexion)
                ClsExp_Orden_Encabezado_Par.Col.Emp_Id = pEmpresa
                ClsExp_Orden_Encabezado_Par.Col.CC_Id = pCallCenter
                ClsExp_Orden_Encabezado_Par.Col.Orden_Id = pOrden
                If Not ClsExp_Orden_Encabezado_Par.ListKey() Then
                    Throw New Exception(ClsExp_Orden_Encabezado_Par.MSG_Error)
                End If
                RgsExp_Orden_Encabezado_Par = ClsExp_Orden_Encabezado_Par.Col
                If IsNothing(RgsExp_Orden_Encabezado_Par) Then
                    Throw New Exception("No se encontro el número de orden")
                End If
                ' Sucursal_Orden keeps the invoicing branch. It later separates "EXF" queue lines
                ' from "EXA" lines.
                Sucursal_Orden = RgsExp_Orden_Encabezado_Par.Suc_Factura
                Dim Estatus = RgsExp_Orden_Encabezado_Par.Estatus_id
                If RgsExp_Orden_Encabezado_Par.Estatus_id = "D" Or RgsExp_Orden_Encabezado_Par.Estatus_id = "E" Or RgsExp_Orden_Encabezado_Par.Estatus_id = "O" Or RgsExp_Orden_Encabezado_Par.Estatus_id = "I" Then

                    ' These assignments change only the in-memory record. The stored header is
                    ' changed by Borrar_Orden at the end, which receives only the keys and the
                    ' user.
                    RgsExp_Orden_Encabezado_Par.Estatus_id = "B"
                    RgsExp_Orden_Encabezado_Par.Usuario_Borrado = pUsuario
                    RgsExp_Orden_Encabezado_Par.Fec_Borrado = Now

                    Dim Cls_Sub_Det_Inv_Par = New EXPRESS.TExp_Suborden_Encabezado_Par(_Transaccion.Conexion)
                    Cls_Sub_Det_Inv_Par.Col.Emp_Id = pEmpresa
                    Cls_Sub_Det_Inv_Par.Col.Suc_Id = -1
                    Cls_Sub_Det_Inv_Par.Col.CC_ID = pCallCenter
                    Cls_Sub_Det_Inv_Par.Col.Orden_Id = pOrden

                    Dim Lista_Encabezado As New List(Of TRegExp_Suborden_Encabezado_Par)
                    ' Suborder headers are listed with Suc_Id -1. Suborder details are listed by
                    ' company, call center and order only.
                    Lista_Encabezado = Cls_Sub_Det_Inv_Par.ListaPorOrden("")

                    Dim Cls_Sub_Det_Inv_Det_Par = New EXPRESS.TExp_Suborden_Detalle_Par(_Transaccion.Conexion)
                    Cls_Sub_Det_Inv_Det_Par.Col.Emp_Id = pEmpresa
                    Cls_Sub_Det_Inv_Det_Par.Col.CC_Id = pCallCenter
                    Cls_Sub_Det_Inv_Det_Par.Col.Orden_Id = pOrden

                    Dim Lista_Det As New List(Of TRegExp_Suborden_Detalle_Par)
                    Lista_Det = Cls_Sub_Det_Inv_Det_Par.ListaPorOrden()

                    If Not IsNothing(Lista_Encabezado) Then

                        ' _Estatus_Orden is set to "B" before both Modifica_Estatus_Orden and the
                        ' Actualiza_Estatus_Orden callback run, because neither call is given a
                        ' status argument.
                        _Estatus_Orden = "B"
                        If Not Cls_Sub_Det_Inv_Par.Modifica_Estatus_Orden() Then
                            Throw New Exception(Cls_Sub_Det_Inv_Par.MSG_Error)
                        End If

                        Lista_Encabezado.ForEach(AddressOf Actualiza_Estatus_Orden)

                        For Each Subdet In Lista_Encabezado
                            Dim Lista_Mov_Detalle As List(Of TRegMov_Inventario_Detalle)
                            Dim Rgs_Movimiento As TRegMovimiento
                            ' Only suborders at a branch other than the invoicing one that carry a
                            ' movement are handled. Example: with Suc_Factura 3, a suborder at
                            ' branch 5 with Mov_Id 120 is processed, while one at branch 3, or one
                            ' with Mov_Id 0, is skipped.
                            If Not (RgsExp_Orden_Encabezado_Par.Suc_Factura = Subdet.Suc_Id) And Subdet.Mov_Id > 0 Then
                                Dim Movimiento_Id As Long = Subdet.Mov_Id
                                Dim Sucursal_Movimiento As Integer = Subdet.Suc_Id
                                Dim Bodega_Movimiento As Integer = Subdet.Mov_Bodega
                                Dim Cls_Movimiento As New WELVAVEX.Inventario.TMovimiento(_Transaccion.Conexion, True)
                                Rgs_Movimiento = New TRegMovimiento
                                Cls_Movimiento.Col.Emp_Id = pEmpresa
                                Cls_Movimiento.Col.Suc_Id = Sucursal_Movimiento
                                Cls_Movimiento.Col.Bodega_Id = Bodega_Movimiento
                                Cls_Movimiento.Col.Mov_Id = Movimiento_Id
                                ' The movement is looked up by company, suborder branch, suborder
                                ' warehouse and movement id. When ListKey fails, the suborder is
                                ' passed over without error.
                                If Cls_Movimiento.ListKey() Then
                                    Rgs_Movimiento = Cls_Movimiento.Col
                                    Dim Cls_Mov_Detalle As New WELVAVEX.Inventario.TMov_Inventario_Detalle(_Transaccion.Conexion)
                                    If Not IsNothing(Rgs_Movimiento) Then
                                        ' A movement in "AP" or "RE" is kept. When commitment is
                                        ' on, its lines are collected for the queue. A movement in
                                        ' any other state is removed, and the suborder's movement
                                        ' references are reset to 0.
                                        If Rgs_Movimiento.Estado = "AP" Or Rgs_Movimiento.Estado = "RE" Then
                                            If Cargo_Mercancia Then
                                                Rgs_Suborden_Detalle_Par_Comprometer = Nothing
                                                Lista_Mov_Detalle = New List(Of TRegMov_Inventario_Detalle)
                                                Cls_Mov_Detalle.Col.Emp_Id = pEmpresa
                                                Cls_Mov_Detalle.Col.Suc_Id = Sucursal_Movimiento
                                                Cls_Mov_Detalle.Col.Bodega_Id = Bodega_Movimiento
                                                Cls_Mov_Detalle.Col.Mov_Id = Movimiento_Id
                                                Lista_Mov_Detalle = Cls_Mov_Detalle.Lista()
                                                If Not IsNothing(Lista_Mov_Detalle) Then
                                                    For Each Det_Mov In Lista_Mov_Detalle
                                                        ' Each movement line becomes a queue candidate at
                                                        ' the invoicing branch, using the movement's
                                                        ' quantity as Detalle_Facturar.
                                                        Rgs_Suborden_Detalle_Par_Comprometer = New TRegExp_Suborden_Detalle_Par
                                                        Rgs_Suborden_Detalle_Par_Comprometer.Emp_Id = pEmpresa
                                                        Rgs_Suborden_Detalle_Par_Comprometer.Suc_Id = RgsExp_Orden_Encabezado_Par.Suc_Factura
                                                        Rgs_Suborden_Detalle_Par_Comprometer.Articulo_Id = Det_Mov.Articulo_Id
                                                        Rgs_Suborden_Detalle_Par_Comprometer.Detalle_Facturar = Det_Mov.Cantidad
                                                        Rgs_Suborden_Detalle_Par_Comprometer.Orden_Id = pOrden
                                                        Lista_Detalle_Suborden_Par_Comprometer_Total.Add(Rgs_Suborden_Detalle_Par_Comprometer)
                                                        ' Suborder detail lines for the same branch and
                                                        ' article are dropped from Lista_Det, so the article
                                                        ' is queued once, from the movement. Example: if
                                                        ' branch 5 moved 4 of article 77, one candidate is
                                                        ' created at Suc_Factura with 4, and every branch 5
                                                        ' detail for article 77 leaves Lista_Det.
                                                        Lista_Det.RemoveAll(Function(o) o.Emp_Id = pEmpresa And o.Suc_Id = Sucursal_Movimiento And o.Articulo_Id = Det_Mov.Articulo_Id)
                                                    Next
                                                End If
                                            End If
                                        Else
                                            Cls_Movimiento.Col = Rgs_Movimiento
                                            Cls_Movimiento.RemoveSinTrans()
                                            Dim Cls_Suborden_Mov As New EXPRESS.TExp_Suborden_Encabezado_Par(_Transaccion.Conexion)
                                            Cls_Suborden_Mov.Modifica_OrdenMov(pEmpresa, Subdet.Suc_Id, pCallCenter, pOrden, 0, 0)
                                        End If
                                    End If
                                End If
                            End If
                        Next

                    End If

                    ' Queue quantities are negated. Example: Detalle_Facturar 4 gives Cantidad
                    ' -4.0. Lista_Det lines are handled first, then the lines collected from
                    ' movements.
                    If Cargo_Mercancia Then

                        Dim Rgs_Cola_Comprometido As New List(Of TRegColaComprometido)
                        Dim Cls_P_S As New Welvavex.Parametros.TParametrosSucursal(_Transaccion.Conexion)

                        For Each Det_Par_Comprometer In Lista_Det
                            Dim Rgs_Col As TRegColaComprometido
                            Rgs_Col = New TRegColaComprometido
                            Rgs_Col.Emp_id = Det_Par_Comprometer.Emp_Id
                            Rgs_Col.Suc_id = Det_Par_Comprometer.Suc_Id
                            Rgs_Col.Articulo_id = Det_Par_Comprometer.Articulo_Id
                            Rgs_Col.Fecha = Now
                            Rgs_Col.Cantidad = CDbl(Det_Par_Comprometer.Detalle_Facturar * -1)

                            ' Lines at the invoicing branch are queued as "EXF", and lines at any
                            ' other branch as "EXA". The warehouse comes from the branch parameter
                            ' "Bodega_Facturacion", read from MSG_Error. A non-numeric value makes
                            ' CInt throw, which rolls back the whole delete, as does a missing
                            ' parameter.
                            If Det_Par_Comprometer.Suc_Id = Sucursal_Orden Then
                                Rgs_Col.Documento_Tipo = "EXF"
                                If Cls_P_S.ObtieneParametroSucursal(Det_Par_Comprometer.Emp_Id, Det_Par_Comprometer.Suc_Id, "Bodega_Facturacion") Then
                                    Rgs_Col.Bodega_id = CInt(Cls_P_S.MSG_Error)
                                Else
                                    Throw New Exception(String.Format("No se encontró el parámetro Bodega_Facturacion de la sucursal {0}.", Det_Par_Comprometer.Suc_Id))
                                End If
                            Else
                                Rgs_Col.Documento_Tipo = "EXA"
                                If Cls_P_S.ObtieneParametroSucursal(Det_Par_Comprometer.Emp_Id, Det_Par_Comprometer.Suc_Id, "Bodega_Facturacion") Then
                                    Rgs_Col.Bodega_id = CInt(Cls_P_S.MSG_Error)
                                Else
                                    Throw New Exception(String.Format("No se encontró el parámetro Bodega_Facturacion de la sucursal {0}.", Det_Par_Comprometer.Suc_Id))
                                End If
                            End If
                            Rgs_Col.Documento_Id = Det_Par_Comprometer.Orden_Id

                            Rgs_Cola_Comprometido.Add(Rgs_Col)
                        Next

                        ' Lines collected from movements carry Suc_Id equal to Suc_Factura, yet
                        ' they are always typed "EXA".
                        If Lista_Detalle_Suborden_Par_Comprometer_Total.Count > 0 Then

                            For Each Det_Par_Comprometer In Lista_Detalle_Suborden_Par_Comprometer_Total
                                Dim Rgs_Col As TRegColaComprometido
                                Rgs_Col = New TRegColaComprometido
                                Rgs_Col.Emp_id = Det_Par_Comprometer.Emp_Id
                                Rgs_Col.Suc_id = Det_Par_Comprometer.Suc_Id
                                Rgs_Col.Articulo_id = Det_Par_Comprometer.Articulo_Id
                                Rgs_Col.Fecha = Now
                                Rgs_Col.Cantidad = CDbl(Det_Par_Comprometer.Detalle_Facturar * -1)

                                Rgs_Col.Documento_Tipo = "EXA"
                                ' The warehouse is read from the line's own branch, which here is
                                ' the invoicing branch. A missing parameter, or a non-numeric one,
                                ' aborts the delete.
                                If Cls_P_S.ObtieneParametroSucursal(Det_Par_Comprometer.Emp_Id, Det_Par_Comprometer.Suc_Id, "Bodega_Facturacion") Then
                                    Rgs_Col.Bodega_id = CInt(Cls_P_S.MSG_Error)
                                Else
                                    Throw New Exception(String.Format("No se encontró el parámetro Bodega_Facturacion de la sucursal {0}.", Det_Par_Comprometer.Suc_Id))
                                End If

                                Rgs_Col.Documento_Id = Det_Par_Comprometer.Orden_Id

                                Rgs_Cola_Comprometido.Add(Rgs_Col)
                            Next
                        End If

                        ' All queue rows are built before any insert. A parameter failure in
                        ' either loop therefore throws before any queue row is written.
                        Dim Cls = New WELVAVEX.Inventario.TColaComprometido(_Transaccion.Conexion)
                        For Each RRg In Rgs_Cola_Comprometido
                            Cls.Col = RRg
                            Cls.Insert()
                        Next
                    End If

                    ' The header delete runs last, after the movements and the queue. If it fails,
                    ' its MSG_Error is thrown and everything above is rolled back.
                    If Not ClsExp_Orden_Encabezado_Par.Borrar_Orden(RgsExp_Orden_Encabezado_Par.Emp_Id, RgsExp_Orden_Encabezado_Par.CC_Id, RgsExp_Orden_Encabezado_Par.Orden_Id, pUsuario) Then Throw New Exception(ClsExp_Orden_Encabezado_Par.MSG_Error)

                Else
                    Throw New Exception("No se puede eliminar esta orden el estado en que se encuentra no lo permite")
                End If
            Else
                Throw New Exception("Conexion invalid!")
            End If


            _Transaccion.Commit()
        Catch ex As Exception
            _Transaccion.RollBack()
            Exp_Orden_Encabezado_Par_Eliminar_Orden_Completo = ex.Message.ToString
        Finally
            _Transaccion.Conexion.Close()
        End Try

    End Function

    ''' <summary>
    ''' This returns a message when an applied movement exists for the order or the connection does
    ''' not validate, and an empty string when none exists. No transaction is opened.
    ''' </summary>
    Public Function Exp_Orden_Encabezado_Par_Verifica_Movimientos_Aplicados(pConexion As String, pEmpresa As Integer, pCallCenter As Integer, pOrden_Id As Long) As String
        Exp_Orden_Encabezado_Par_Verifica_Movimientos_Aplicados = String.Empty
        Dim RgsOrden As List(Of TRegExp_Orden_Encabezado_Par)
        Try
            If ValidarConexion(pConexion) Then
                ' Any list that is not Nothing produces the message, even an empty one. Only a
                ' Nothing result counts as "no applied movements".
                RgsOrden = New EXPRESS.TExp_Orden_Encabezado_Par(_Transaccion.Conexion).Verificar_Movimiento_Aplicado(pEmpresa, pCallCenter, pOrden_Id)
                If Not IsNothing(RgsOrden) Then
                    Exp_Orden_Encabezado_Par_Verifica_Movimientos_Aplicados = "Hay movimientos aplicados para la orden"
                End If
            Else
                Exp_Orden_Encabezado_Par_Verifica_Movimientos_Aplicados = "Conexion invalid!"
            End If

        Catch ex As Exception
            Exp_Orden_Encabezado_Par_Verifica_Movimientos_Aplicados = ex.Message.ToString
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' The connection is not checked, and no transaction is opened. Cls works directly on
    ''' _Transaccion.Conexion. The early Return of MSG_Error still runs the Finally, which closes
    ''' the connection.
    ''' </summary>
    Public Function Exp_Orden_Encabezado_Par_Modifica_Estatus(pDato As TRegExp_Orden_Encabezado_Par) As String
        Exp_Orden_Encabezado_Par_Modifica_Estatus = ""
        Try
            Dim Cls As New EXPRESS.TExp_Orden_Encabezado_Par(_Transaccion.Conexion)
            Cls.Col = pDato
            If Not Cls.ModicarEstatusTracking() Then
                Return Cls.MSG_Error
            End If
        Catch ex As Exception
            Exp_Orden_Encabezado_Par_Modifica_Estatus = ex.Message.ToString
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Works like the tracking-status update, but checks the connection first and calls
    ''' ModicarCoordenadas. An invalid connection returns the "Conexion invalid!" message without
    ''' touching the record.
    ''' </summary>
    Public Function Exp_Orden_Encabezado_Par_Modifica_Coordenadas(pConexion As String, pDato As TRegExp_Orden_Encabezado_Par) As String
        Exp_Orden_Encabezado_Par_Modifica_Coordenadas = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Cls As New EXPRESS.TExp_Orden_Encabezado_Par(_Transaccion.Conexion)
                Cls.Col = pDato
                If Not Cls.ModicarCoordenadas() Then
                    Return Cls.MSG_Error
                End If
            Else
                Exp_Orden_Encabezado_Par_Modifica_Coordenadas = "Conexion invalid!"
            End If
        Catch ex As Exception
            Exp_Orden_Encabezado_Par_Modifica_Coordenadas = ex.Message.ToString
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Branch-scoped form of the applied-movement check: pSucursal is passed on to the data class.
    ''' The result follows the same rule, so only a Nothing list returns an empty string.
    ''' </summary>
    Public Function Exp_Orden_Encabezado_Par_Verifica_Movimientos_Aplicados_Sucursal(pConexion As String, pEmpresa As Integer, pCallCenter As Integer, pOrden_Id As Long, pSucursal As Integer) As String
        Exp_Orden_Encabezado_Par_Verifica_Movimientos_Aplicados_Sucursal = String.Empty
        Dim RgsOrden As List(Of TRegExp_Orden_Encabezado_Par)
        Try
            If ValidarConexion(pConexion) Then
                RgsOrden = New EXPRESS.TExp_Orden_Encabezado_Par(_Transaccion.Conexion).Verificar_Movimiento_Aplicado_Sucursal(pEmpresa, pCallCenter, pOrden_Id, pSucursal)
                If Not IsNothing(RgsOrden) Then
                    Exp_Orden_Encabezado_Par_Verifica_Movimientos_Aplicados_Sucursal = "Hay movimientos aplicados para la orden"
                End If
            Else
                Exp_Orden_Encabezado_Par_Verifica_Movimientos_Aplicados_Sucursal = "Conexion invalid!"
            End If

        Catch ex As Exception
            Exp_Orden_Encabezado_Par_Verifica_Movimientos_Aplicados_Sucursal = ex.Message.ToString
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns the loaded header when ListKey succeeds and Nothing when an exception is raised.
    ''' When the connection is invalid or ListKey fails, execution reaches End Function, and the
    ''' function's default value is returned.
    ''' </summary>
    Public Function Exp_Orden_Encabezado_Detalle(pConexion As String, pEmpresa As Integer, pCallcenter As Integer, pOrden As Long) As TRegExp_Orden_Encabezado
        Try
            If ValidarConexion(pConexion) Then
                Dim Cls As New EXPRESS.TExp_Orden_Encabezado(_Transaccion.Conexion)

                Cls.Col.Emp_Id = pEmpresa
                Cls.Col.CC_Id = pCallcenter
                Cls.Col.Orden_Id = pOrden
                Dim RgsOrden As New TRegExp_Orden_Encabezado()
                If Cls.ListKey() Then
                    Return Cls.Col
                End If
            End If
        Catch ex As Exception
            Return Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

#End Region

#End Region

End Class

' Builds read-only views of express orders for callers: the payment breakdown of one order, and
' monitor data (order lists, order times, detail lines, items, counts and branch lists). Each
' public function first passes the connection string to ValidarConexion. It then creates a table
' or monitor object on the shared Me._Transaccion.Conexion, copies or forwards that object's
' results, and closes the connection in Finally, so no call leaves it open for the next one.
' Exceptions are caught inside each function and turned into a Nothing result. Only the payment
' function wraps its reads in BeginTransaction, Commit and RollBack; the monitor functions read
' without a transaction.
Option Strict Off
Imports System.Data.SqlClient
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports Newtonsoft.Json
Partial Public Class TExpress : Inherits TControlBusiness

#Region "Tipos de Pago Orden"
    ''' <summary>
    ''' Turns the stored payment rows of one order into TReg_Tipos_Pago_Orden records with display
    ''' names. EsPar chooses the source table, TExp_Orden_Pago_Par when True and TExp_Orden_Pago
    ''' otherwise, and both branches map a row the same way. Each source row yields exactly one
    ''' output record. The result is an empty list when Lista yields Nothing, and Nothing when any
    ''' exception occurs, including an invalid connection.
    ''' </summary>
    Public Function Exp_Orden_Tipo_Pagos(ByVal pConexion As String, ByVal pEmpresa As Integer, ByVal pCallCenter As Integer, pOrden As Long, ByVal EsPar As Boolean) As List(Of WELVAVEX.AccesoTablas.TReg_Tipos_Pago_Orden)
        Dim Odts As New List(Of WELVAVEX.AccesoTablas.TReg_Tipos_Pago_Orden)
        ' The transaction is opened before the connection check, so the Catch block can roll it
        ' back on every failure path, including the "Conexion invalid!" throw. The catalog lookups
        ' below run on this same connection.
        Me._Transaccion.BeginTransaction()
        Try
            If Me.ValidarConexion(pConexion) Then
                If EsPar = True Then
                    ' Lista is read only after Emp_Id, CC_Id and Orden_Id have been loaded into
                    ' Col from the caller's arguments.
                    Dim oTablePago As New WELVAVEX.EXPRESS.TExp_Orden_Pago_Par(Me._Transaccion.Conexion)
                    oTablePago.Col.Emp_Id = pEmpresa
                    oTablePago.Col.CC_Id = pCallCenter
                    oTablePago.Col.Orden_Id = pOrden
                    ' The new list is replaced at once by Lista's result. If Lista returns
                    ' Nothing, the loop is skipped and Odts is returned empty rather than Nothing.
                    Dim odtp As New List(Of TRegExp_Orden_Pago_Par)
                    odtp = oTablePago.Lista
                    If Not IsNothing(odtp) Then
                        For Each dt As TRegExp_Orden_Pago_Par In odtp
                            ' The three catalog ids are read once here. Only the lookup chosen by
                            ' Tipo_Id uses one of them; the others are ignored for that row.
                            Dim monedaId As Integer = dt.Moneda_Id
                            Dim tarjetaId As Integer = dt.Tarjeta_id
                            Dim BancoId As Integer = dt.Banco_Id

                            Dim oRegPagoOrden As New TReg_Tipos_Pago_Orden
                            oRegPagoOrden.Emp_Id = pEmpresa
                            oRegPagoOrden.CC_Id = pCallCenter
                            oRegPagoOrden.Orden_Id = pOrden
                            oRegPagoOrden.Pago_Id = dt.Pago_Id
                            oRegPagoOrden.Moneda_Id = dt.Moneda_Id
                            ' Banco_Id and Tarjeta_id start at 0, and every name and number field
                            ' starts as "". Fields that the chosen case does not fill are
                            ' therefore never Nothing. Only case 2 sets Tarjeta_id, and only case
                            ' 4 sets Banco_Id.
                            oRegPagoOrden.Banco_Id = 0
                            oRegPagoOrden.Tarjeta_id = 0
                            oRegPagoOrden.Pago_Total = dt.Pago_Total
                            oRegPagoOrden.Pago_Total_Moneda = dt.Pago_Total_Moneda
                            oRegPagoOrden.Pago_Total_Tipo_Cambio = dt.Pago_Total_Tipo_Cambio

                            oRegPagoOrden.Banco_Nombre = ""
                            oRegPagoOrden.Banco_Numero = ""
                            oRegPagoOrden.Tarjeta_Nombre = ""
                            oRegPagoOrden.Moneda_Nombre = ""
                            oRegPagoOrden.Tarjeta_Numero = ""
                            oRegPagoOrden.Tarjeta_Aprobacion = ""

                            '1: Efectivo; 2: Tarjeta Credito; 3: Cortesia; 4: Tarjeta Prepago; 5: Pago a Credito; 6: Cheques
                            Select Case dt.Tipo_Id
                                ' Cash: Moneda_Nombre is filled only when TMoneda.ListKey returns
                                ' True for the company and currency. If no currency matches, the
                                ' name stays "" and the record is still added.
                                Case 1
                                    Dim oTableMoneda As New WELVAVEX.Catalogos.TMoneda(Me._Transaccion.Conexion)
                                    oTableMoneda.Col.Emp_Id = pEmpresa
                                    oTableMoneda.Col.Moneda_Id = monedaId
                                    If oTableMoneda.ListKey Then
                                        oRegPagoOrden.Moneda_Nombre = oTableMoneda.Col.Nombre
                                    End If
                                    oRegPagoOrden.Tipo_Id = 1
                                    oRegPagoOrden.Nombre_Tipo = Me.Retorna_Nombre_Tipo_Pago(1)
                                ' Credit card: the card name comes from TTarjeta. The payment
                                ' number and approval are copied from Pago_Numero and
                                ' Pago_Aprovacion. Moneda_Id is still copied, but Moneda_Nombre
                                ' stays "" because no currency lookup is done here.
                                Case 2
                                    Dim oTableTarjeta As New WELVAVEX.Catalogos.TTarjeta(Me._Transaccion.Conexion)
                                    oTableTarjeta.Col.Emp_Id = pEmpresa
                                    oTableTarjeta.Col.Tarjeta_Id = tarjetaId
                                    If oTableTarjeta.ListKey Then
                                        oRegPagoOrden.Tarjeta_Nombre = oTableTarjeta.Col.Nombre
                                    End If
                                    oRegPagoOrden.Tipo_Id = 2
                                    oRegPagoOrden.Tarjeta_id = tarjetaId
                                    oRegPagoOrden.Tarjeta_Numero = dt.Pago_Numero
                                    oRegPagoOrden.Tarjeta_Aprobacion = dt.Pago_Aprovacion
                                    oRegPagoOrden.Nombre_Tipo = Me.Retorna_Nombre_Tipo_Pago(2)
                                ' Prepaid card: the bank name comes from TBanco, and Pago_Numero
                                ' is stored as Banco_Numero rather than Tarjeta_Numero. Tarjeta_id
                                ' stays 0 for this type.
                                Case 4
                                    Dim oTableBanco As New WELVAVEX.Catalogos.TBanco(Me._Transaccion.Conexion)
                                    oTableBanco.Col.Emp_Id = pEmpresa
                                    oTableBanco.Col.Banco_Id = BancoId
                                    If oTableBanco.ListKey Then
                                        oRegPagoOrden.Banco_Nombre = oTableBanco.Col.Nombre
                                    End If
                                    oRegPagoOrden.Tipo_Id = 4
                                    oRegPagoOrden.Nombre_Tipo = Me.Retorna_Nombre_Tipo_Pago(4)
                                    oRegPagoOrden.Banco_Id = BancoId
                                    oRegPagoOrden.Banco_Numero = dt.Pago_Numero
                                ' Every other type gets the cash treatment first: a currency name
                                ' lookup, Tipo_Id 1 and the cash name. That value is then
                                ' overwritten for 3, 5, 6 and 7. For example, Tipo_Id 6 ends with
                                ' the currency name, Tipo_Id 6 and Retorna_Nombre_Tipo_Pago(6). An
                                ' unlisted value such as 9 is reported as type 1 with the cash
                                ' name.
                                Case Else

                                    Dim oTableMoneda As New WELVAVEX.Catalogos.TMoneda(Me._Transaccion.Conexion)
                                    oTableMoneda.Col.Emp_Id = pEmpresa
                                    oTableMoneda.Col.Moneda_Id = monedaId
                                    If oTableMoneda.ListKey Then
                                        oRegPagoOrden.Moneda_Nombre = oTableMoneda.Col.Nombre
                                    End If

                                    oRegPagoOrden.Tipo_Id = 1
                                    oRegPagoOrden.Nombre_Tipo = Me.Retorna_Nombre_Tipo_Pago(1)

                                    If dt.Tipo_Id = 3 Then
                                        oRegPagoOrden.Tipo_Id = 3
                                        oRegPagoOrden.Nombre_Tipo = Me.Retorna_Nombre_Tipo_Pago(3)
                                    ElseIf dt.Tipo_Id = 5 Then
                                        oRegPagoOrden.Tipo_Id = 5
                                        oRegPagoOrden.Nombre_Tipo = Me.Retorna_Nombre_Tipo_Pago(5)
                                    ElseIf dt.Tipo_Id = 6 Then
                                        oRegPagoOrden.Tipo_Id = 6
                                        oRegPagoOrden.Nombre_Tipo = Me.Retorna_Nombre_Tipo_Pago(6)
                                    ElseIf dt.Tipo_Id = 7 Then
                                        oRegPagoOrden.Tipo_Id = 7
                                        oRegPagoOrden.Nombre_Tipo = Me.Retorna_Nombre_Tipo_Pago(7)
                                    End If

                            End Select

                            ' Records are added in the order Lista returned its rows.
                            Odts.Add(oRegPagoOrden)
                        Next
                    End If
                Else
                    ' This branch matches the Par branch line for line; only the source table and
                    ' its row type differ. Any change to the mapping must be made in both branches
                    ' to keep the two outputs alike.
                    Dim oTablePago As New WELVAVEX.EXPRESS.TExp_Orden_Pago(Me._Transaccion.Conexion)
                    oTablePago.Col.Emp_Id = pEmpresa
                    oTablePago.Col.CC_Id = pCallCenter
                    oTablePago.Col.Orden_Id = pOrden
                    Dim odtp As New List(Of TRegExp_Orden_Pago)
                    odtp = oTablePago.Lista
                    If Not IsNothing(odtp) Then
                        For Each dt As TRegExp_Orden_Pago In odtp
                            Dim monedaId As Integer = dt.Moneda_Id
                            Dim tarjetaId As Integer = dt.Tarjeta_id
                            Dim BancoId As Integer = dt.Banco_Id

                            Dim oRegPagoOrden As New TReg_Tipos_Pago_Orden
                            oRegPagoOrden.Emp_Id = pEmpresa
                            oRegPagoOrden.CC_Id = pCallCenter
                            oRegPagoOrden.Orden_Id = pOrden
                            oRegPagoOrden.Pago_Id = dt.Pago_Id
                            oRegPagoOrden.Moneda_Id = dt.Moneda_Id
                            oRegPagoOrden.Banco_Id = 0
                            oRegPagoOrden.Tarjeta_id = 0
                            oRegPagoOrden.Pago_Total = dt.Pago_Total
                            oRegPagoOrden.Pago_Total_Moneda = dt.Pago_Total_Moneda
                            oRegPagoOrden.Pago_Total_Tipo_Cambio = dt.Pago_Total_Tipo_Cambio

                            oRegPagoOrden.Banco_Nombre = ""
                            oRegPagoOrden.Banco_Numero = ""
                            oRegPagoOrden.Tarjeta_Nombre = ""
                            oRegPagoOrden.Moneda_Nombre = ""
                            oRegPagoOrden.Tarjeta_Numero = ""
                            oRegPagoOrden.Tarjeta_Aprobacion = ""

                            '1: Efectivo; 2: Tarjeta Credito; 3: Cortesia; 4: Tarjeta Prepago; 5: Pago a Credito; 6: Cheques
                            Select Case dt.Tipo_Id
                                ' Cash: the currency name is filled only when the lookup finds a
                                ' match; otherwise it stays "".
                                Case 1
                                    Dim oTableMoneda As New WELVAVEX.Catalogos.TMoneda(Me._Transaccion.Conexion)
                                    oTableMoneda.Col.Emp_Id = pEmpresa
                                    oTableMoneda.Col.Moneda_Id = monedaId
                                    If oTableMoneda.ListKey Then
                                        oRegPagoOrden.Moneda_Nombre = oTableMoneda.Col.Nombre
                                    End If
                                    oRegPagoOrden.Tipo_Id = 1
                                    oRegPagoOrden.Nombre_Tipo = Me.Retorna_Nombre_Tipo_Pago(1)
                                ' Credit card: the card name, number and approval are filled here,
                                ' while the currency name stays "".
                                Case 2
                                    Dim oTableTarjeta As New WELVAVEX.Catalogos.TTarjeta(Me._Transaccion.Conexion)
                                    oTableTarjeta.Col.Emp_Id = pEmpresa
                                    oTableTarjeta.Col.Tarjeta_Id = tarjetaId
                                    If oTableTarjeta.ListKey Then
                                        oRegPagoOrden.Tarjeta_Nombre = oTableTarjeta.Col.Nombre
                                    End If
                                    oRegPagoOrden.Tipo_Id = 2
                                    oRegPagoOrden.Tarjeta_id = tarjetaId
                                    oRegPagoOrden.Tarjeta_Numero = dt.Pago_Numero
                                    oRegPagoOrden.Tarjeta_Aprobacion = dt.Pago_Aprovacion
                                    oRegPagoOrden.Nombre_Tipo = Me.Retorna_Nombre_Tipo_Pago(2)
                                ' Prepaid card: Pago_Numero goes to Banco_Numero, and only this
                                ' case sets Banco_Id.
                                Case 4
                                    Dim oTableBanco As New WELVAVEX.Catalogos.TBanco(Me._Transaccion.Conexion)
                                    oTableBanco.Col.Emp_Id = pEmpresa
                                    oTableBanco.Col.Banco_Id = BancoId
                                    If oTableBanco.ListKey Then
                                        oRegPagoOrden.Banco_Nombre = oTableBanco.Col.Nombre
                                    End If
                                    oRegPagoOrden.Tipo_Id = 4
                                    oRegPagoOrden.Nombre_Tipo = Me.Retorna_Nombre_Tipo_Pago(4)
                                    oRegPagoOrden.Banco_Id = BancoId
                                    oRegPagoOrden.Banco_Numero = dt.Pago_Numero
                                ' The record defaults to type 1 with a currency lookup. Types 3,
                                ' 5, 6 and 7 then overwrite Tipo_Id and Nombre_Tipo, and any other
                                ' value stays reported as cash.
                                Case Else

                                    Dim oTableMoneda As New WELVAVEX.Catalogos.TMoneda(Me._Transaccion.Conexion)
                                    oTableMoneda.Col.Emp_Id = pEmpresa
                                    oTableMoneda.Col.Moneda_Id = monedaId
                                    If oTableMoneda.ListKey Then
                                        oRegPagoOrden.Moneda_Nombre = oTableMoneda.Col.Nombre
                                    End If

                                    oRegPagoOrden.Tipo_Id = 1
                                    oRegPagoOrden.Nombre_Tipo = Me.Retorna_Nombre_Tipo_Pago(1)

                                    If dt.Tipo_Id = 3 Then
                                        oRegPagoOrden.Tipo_Id = 3
                                        oRegPagoOrden.Nombre_Tipo = Me.Retorna_Nombre_Tipo_Pago(3)
                                    ElseIf dt.Tipo_Id = 5 Then
                                        oRegPagoOrden.Tipo_Id = 5
                                        oRegPagoOrden.Nombre_Tipo = Me.Retorna_Nombre_Tipo_Pago(5)
                                    ElseIf dt.Tipo_Id = 6 Then
                                        oRegPagoOrden.Tipo_Id = 6
                                        oRegPagoOrden.Nombre_Tipo = Me.Retorna_Nombre_Tipo_Pago(6)
                                    ElseIf dt.Tipo_Id = 7 Then
                                        oRegPagoOrden.Tipo_Id = 7
                                        oRegPagoOrden.Nombre_Tipo = Me.Retorna_Nombre_Tipo_Pago(7)
                                    End If

                            End Select

                            Odts.Add(oRegPagoOrden)
                        Next
                    End If
                End If

            Else
                ' The exception exists only to reach the Catch block below, which rolls back and
                ' returns Nothing. The message never reaches the caller.
                Throw New Exception("Conexion invalid!")
            End If
            ' Commit runs only after every row has been mapped, so all catalog reads for the order
            ' fall inside one transaction.
            Me._Transaccion.Commit()
        Catch ex As Exception
            Me._Transaccion.RollBack()
            ' Any partly built list is discarded. A failure on the third row, for instance,
            ' returns Nothing, not the first two records.
            Odts = Nothing
        Finally
            ' The connection is closed on every path, whether after Commit or after RollBack.
            Me._Transaccion.Conexion.Close()
        End Try
        Return Odts
    End Function
#End Region

#Region "Orden Monitor"
    ''' <summary>
    ''' Passes the company, call center, branch, state and active date unchanged to
    ''' TExp_Orden_Monitor.Obtener_Ordenes and returns its list. It returns Nothing when
    ''' ValidarConexion is False or when any exception occurs, so callers cannot tell the two cases
    ''' apart.
    ''' </summary>
    Public Function Exp_Orden_Monitor_Obtener_Ordenes(ByVal pConexion As String, _
                                                      ByVal pEmpresaId As Int32, _
                                                      ByVal pCallCenterId As Int32, _
                                                      ByVal pSucursalId As Int32, _
                                                      ByVal pEstado As EEstado_Orden, _
                                                      pFechaActiva As Date _
                                                      ) As List(Of TRegExp_Orden_Monitor)

        ' dts starts as Nothing and is replaced only by the call result, so Nothing is the value
        ' returned for every failed path.
        Dim dts As List(Of TRegExp_Orden_Monitor) = Nothing

        Try
            If Me.ValidarConexion(pConexion) Then

                Dim objOrdenMonitorControl As New WELVAVEX.EXPRESS.TExp_Orden_Monitor(Me._Transaccion.Conexion)

                dts = objOrdenMonitorControl.Obtener_Ordenes(pEmpresaId, pCallCenterId, pSucursalId, pEstado, pFechaActiva)

            End If

        Catch ex As Exception
            dts = Nothing
        Finally
            ' Finally closes the connection even when ValidarConexion returned False and no query
            ' ran.
            Me._Transaccion.Conexion.Close()
        End Try

        Return dts
    End Function

    ''' <summary>
    ''' Works like Exp_Orden_Monitor_Obtener_Ordenes but has no date argument. It delegates to
    ''' Obtener_Tiempos_Ordenes on the same TExp_Orden_Monitor class.
    ''' </summary>
    Public Function Exp_Orden_Monitor_Obtener_Tiempos_Ordenes(ByVal pConexion As String, _
                                                              ByVal pEmpresaId As Int32, _
                                                              ByVal pCallCenterId As Int32, _
                                                              ByVal pSucursalId As Int32, _
                                                              ByVal pEstado As EEstado_Orden _
                                                              ) As List(Of TRegExp_Orden_Monitor)

        Dim dts As List(Of TRegExp_Orden_Monitor) = Nothing

        Try
            If Me.ValidarConexion(pConexion) Then

                Dim objOrdenMonitorControl As New WELVAVEX.EXPRESS.TExp_Orden_Monitor(Me._Transaccion.Conexion)

                dts = objOrdenMonitorControl.Obtener_Tiempos_Ordenes(pEmpresaId, pCallCenterId, pSucursalId, pEstado)

            End If

        Catch ex As Exception
            ' An exception is swallowed here, and the caller receives Nothing with no error
            ' detail.
            dts = Nothing
        Finally
            Me._Transaccion.Conexion.Close()
        End Try

        Return dts
    End Function

#End Region

#Region "Orden Monitor Detalle"

    ''' <summary>
    ''' Gets the detail lines of one order group from TExp_Orden_Monitor_Detalle. pEsEcommerce and
    ''' pOrdenGrupo are passed through unchanged. The result is Nothing on an invalid connection or
    ''' on any exception.
    ''' </summary>
    Public Function Exp_Orden_Monitor_Obtener_Detalles_Orden(ByVal pConexion As String, _
                                                             ByVal pEmpresaId As Int32, _
                                                             ByVal pCallCenterId As Int32, _
                                                             ByVal pEsEcommerce As Boolean, _
                                                             ByVal pOrdenGrupo As Int64 _
                                                             ) As List(Of TRegExp_Orden_Monitor_Detalle)

        Dim dts As List(Of TRegExp_Orden_Monitor_Detalle) = Nothing

        Try
            If Me.ValidarConexion(pConexion) Then

                Dim objMonitorDetalleControl As New WELVAVEX.EXPRESS.TExp_Orden_Monitor_Detalle(Me._Transaccion.Conexion)

                dts = objMonitorDetalleControl.Obtener_Detalles_Orden(pEmpresaId, pCallCenterId, pEsEcommerce, pOrdenGrupo)

            End If

        Catch ex As Exception
            dts = Nothing
        Finally
            ' The connection is closed whether or not the query ran.
            Me._Transaccion.Conexion.Close()
        End Try

        Return dts
    End Function
#End Region

#Region "Orden Monitor Conteo"
    ''' <summary>
    ''' Returns a single count record rather than a list, taken from TExp_Orden_Monitor_Conteo for
    ''' the company and call center. No branch or state filter is applied here. The result is
    ''' Nothing on any failure.
    ''' </summary>
    Public Function Exp_Orden_Monitor_Obtener_Conteo_Ordenes(ByVal pConexion As String, _
                                                             ByVal pEmpresaId As Int32, _
                                                             ByVal pCallCenterId As Int32 _
                                                             ) As TRegExp_Orden_Monitor_Conteo

        Dim Dts As TRegExp_Orden_Monitor_Conteo = Nothing

        Try
            If Me.ValidarConexion(pConexion) Then

                Dim objOrdenMonitorControl As New WELVAVEX.EXPRESS.TExp_Orden_Monitor_Conteo(Me._Transaccion.Conexion)

                Dts = objOrdenMonitorControl.Obtener_Conteo_Ordenes(pEmpresaId, pCallCenterId)

            End If

        Catch ex As Exception
            Dts = Nothing
        Finally
            Me._Transaccion.Conexion.Close()
        End Try

        Return Dts
    End Function
#End Region

#Region "Orden Monitor Sucursales"
    ''' <summary>
    ''' Returns branches as pairs of an Int32 key and a String value from
    ''' Obtener_Sucursales_Monitoreo, filtered by company, call center and order state. It uses the
    ''' same TExp_Orden_Monitor class as the order list.
    ''' </summary>
    Public Function Exp_Orden_Monitor_Obtener_Sucursales(ByVal pConexion As String, _
                                                         ByVal pEmpresaId As Int32, _
                                                         ByVal pCallCenterId As Int32, _
                                                         ByVal pEstado As EEstado_Orden _
                                                         ) As List(Of KeyValuePair(Of Int32, String))

        Dim Dts As List(Of KeyValuePair(Of Int32, String)) = Nothing

        Try
            If Me.ValidarConexion(pConexion) Then

                Dim objOrdenMonitorControl As New WELVAVEX.EXPRESS.TExp_Orden_Monitor(Me._Transaccion.Conexion)

                Dts = objOrdenMonitorControl.Obtener_Sucursales_Monitoreo(pEmpresaId, pCallCenterId, pEstado)

            End If

        Catch ex As Exception
            ' A failed lookup gives Nothing rather than an empty list of pairs.
            Dts = Nothing
        Finally
            Me._Transaccion.Conexion.Close()
        End Try

        Return Dts
    End Function
#End Region

#Region "Orden Monitor Articulo"
    ''' <summary>
    ''' Gets the items of one order group from TExp_Orden_Monitor_Articulo. It takes the same four
    ''' filters as Exp_Orden_Monitor_Obtener_Detalles_Orden, so a caller can use one key for both
    ''' views. It returns Nothing on an invalid connection or on any exception.
    ''' </summary>
    Public Function Exp_Orden_Monitor_Obtener_Articulos_Orden(ByVal pConexion As String, _
                                                             ByVal pEmpresaId As Int32, _
                                                             ByVal pCallCenterId As Int32, _
                                                             ByVal pEsEcommerce As Boolean, _
                                                             ByVal pOrdenGrupo As Int64 _
                                                             ) As List(Of TRegExp_Orden_Monitor_Articulo)

        Dim dts As List(Of TRegExp_Orden_Monitor_Articulo) = Nothing

        Try
            If Me.ValidarConexion(pConexion) Then

                Dim objTable As New WELVAVEX.EXPRESS.TExp_Orden_Monitor_Articulo(Me._Transaccion.Conexion)

                dts = objTable.Obtener_Articulos_Detalle_Orden(pEmpresaId, pCallCenterId, pEsEcommerce, pOrdenGrupo)

            End If

        Catch ex As Exception
            dts = Nothing
        Finally
            ' The connection is closed on every path, matching the other monitor functions.
            Me._Transaccion.Conexion.Close()
        End Try

        Return dts
    End Function
#End Region


End Class

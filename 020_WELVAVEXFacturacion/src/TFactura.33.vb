' Reads back the saved detail of an existing invoice so that it can be reprinted: its service
' lines, items pending delivery, coupon discounts and external service transactions. Each method
' builds a TQuery on the connection of _Transaccion over the table named in pTabla, aliased A. It
' filters that table by the five-part invoice key already held in _Cols (Emp_Id, TipoDoc_id,
' Suc_Id, Caja_Id, Factura_Id), so _Cols must be filled before any call. Results land in _Cols:
' services in Servicios, pending items in Pendiente_Entrega, and coupons and external services as
' named tables added to the DataSet _Cols.Detalle. Exceptions are caught, their message is stored
' in _MsgError and the method returns False.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Inventario
Imports WELVAVEX.Catalogos
Imports WELVAVEX.CuentasXCobrar
Imports WELVAVEX.Parametros
Imports System.Security.Cryptography
Imports NReco.PdfGenerator
Imports WELVAVEX.Seguridad
Imports QRCoder
Imports Neodynamic.WinControls.BarcodeProfessional
Imports WELVAVEX.ASIENTOSLDCOM
Imports WELVAVEX.INTERFAZAPI
Imports WELVAVEX.InterfazConta
Imports WELVAVEX.MENSAJES
Partial Public Class TFactura
    Inherits WELVAVEX.AccesoTablas.TManagerTable

    ''' <summary>
    ''' Loads the service lines of the invoice into _Cols.Servicios. Where the service still has a
    ''' sales tax, it recalculates the tax percentage and the total from the current tax setup.
    ''' Otherwise it keeps the figures that were saved with the line. Returns True only when at
    ''' least one row comes back. Returns False when there are no rows, and also after any error,
    ''' with the message left in _MsgError.
    ''' </summary>
    Private Function Carga_Servicios_Reimpresion(ByVal pTabla As String) As Boolean
        Try
            Dim Query As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
            Dim QTmp As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)

            Dim sumDetalle As New WELVAVEX.AccesoDatos.TSum(New TField("A", "Detalle_Total"), "Servicios")

            ' Joins each PV_Servicio_Impuesto row to its Impuesto row by company and tax id, and
            ' only to taxes flagged Impuesto_Aplica_Venta = 1. Because this is a left join, a
            ' service tax that does not apply to sales still gives a row, but with a null
            ' Impuesto_Porcentaje. The outer query then treats that null as "no current tax".
            Dim JoinImpuesto As New WELVAVEX.AccesoDatos.TJoin(WELVAVEX.AccesoDatos.TTipoJoin.Left, "Impuesto", "Imp")
            With JoinImpuesto
                .Where(New WELVAVEX.AccesoDatos.TField("Imp", "Emp_Id"),
                     WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("PVSI", "Emp_Id"))
                .Where(New WELVAVEX.AccesoDatos.TField("Imp", "Impuesto_Id"),
                     WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("PVSI", "Impuesto_Id"))
                .Where(New WELVAVEX.AccesoDatos.TField("Imp", "Impuesto_Aplica_Venta"),
                     WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(1))
            End With

            ' QTmp is never opened by itself. It only serves as the derived table "tmp" in
            ' JoinFuera, giving one row per service and tax pair with that tax's percentage. A
            ' service with two rows in PV_Servicio_Impuesto therefore produces two result lines
            ' for one saved line.
            With QTmp
                .Selected(New TField("PVSI", "Emp_Id"))
                .Selected(New TField("PVSI", "Servicio_Id"))
                .Selected(New TField("PVSI", "Impuesto_Id"))
                .Selected(New TField("Imp", "Impuesto_Porcentaje"))
                .From(New TFrom("PV_Servicio_Impuesto", "PVSI"))
                .From(JoinImpuesto)
            End With


            ' Left join to PV_Servicio supplies Servicio_Nombre and Servicio_Donacion. A saved
            ' line whose service is no longer in PV_Servicio is still returned, but those two
            ' columns are null.
            Dim JoinSvs As New WELVAVEX.AccesoDatos.TJoin(WELVAVEX.AccesoDatos.TTipoJoin.Left, "PV_Servicio", "PVS")
            With JoinSvs
                .Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"),
                     WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("PVS", "Emp_Id"))
                .Where(New WELVAVEX.AccesoDatos.TField("A", "Servicio_Id"),
                     WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("PVS", "Servicio_Id"))
            End With

            ' This is a left join, so a saved service line with no row in PV_Servicio_Impuesto
            ' comes back with null tax columns and uses the saved figures.
            Dim JoinFuera As New WELVAVEX.AccesoDatos.TJoin(WELVAVEX.AccesoDatos.TTipoJoin.Left, QTmp, "tmp")
            ' The derived tax table is matched only on company and service, not on tax id. So the
            ' current tax setup of the service decides the percentage, whatever tax was stored
            ' with the saved line.
            With JoinFuera
                .Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"),
                     WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("tmp", "Emp_Id"))
                .Where(New WELVAVEX.AccesoDatos.TField("A", "Servicio_Id"),
                     WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("tmp", "Servicio_Id"))
            End With


            With Query
                .Selected(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"))
                .Selected(New WELVAVEX.AccesoDatos.TField("A", "TipoDoc_id"))
                .Selected(New WELVAVEX.AccesoDatos.TField("A", "Suc_Id"))
                .Selected(New WELVAVEX.AccesoDatos.TField("A", "Caja_Id"))
                .Selected(New WELVAVEX.AccesoDatos.TField("A", "Factura_Id"))
                .Selected(New WELVAVEX.AccesoDatos.TField("A", "Servicio_id"))
                .Selected(New WELVAVEX.AccesoDatos.TField("PVS", "Servicio_Nombre"))
                .Selected(New WELVAVEX.AccesoDatos.TField("PVS", "Servicio_Donacion"))
                .Selected(New WELVAVEX.AccesoDatos.TField("A", "Detalle_Monto"))
                ' Takes the current percentage when a sales tax row matched, and falls back to the
                ' Detalle_Impuesto saved with the line when none did.
                .Selected(New WELVAVEX.AccesoDatos.TField("case when tmp.Impuesto_Porcentaje is null then A.Detalle_Impuesto else tmp.Impuesto_Porcentaje end Detalle_Impuesto"))
                ' With a current tax the total is rebuilt from the net amount. For example,
                ' Detalle_Monto 100 with Impuesto_Porcentaje 16 gives 100 * (1 + 16/100) = 116.
                ' Without a current tax, the saved Detalle_Total is printed as is.
                .Selected(New WELVAVEX.AccesoDatos.TField("case when tmp.Impuesto_Porcentaje is null then A.Detalle_Total else A.Detalle_Monto * (1 + (tmp.Impuesto_Porcentaje /100)) end Detalle_Total"))
                .Selected(New WELVAVEX.AccesoDatos.TField("A", "Detalle_Saldo"))

                ' Tiene_Imp carries the matched tax id. It holds -100 when no sales tax row
                ' matched, so callers can test for -100 to tell untaxed lines apart.
                .Selected(New WELVAVEX.AccesoDatos.TField("isnull(tmp.Impuesto_Id,-100) Tiene_Imp"))
                ' Returns 0 instead of null when there is no current tax, so that consumers of
                ' _Cols.Servicios always read a number here.
                .Selected(New WELVAVEX.AccesoDatos.TField("case when tmp.Impuesto_Porcentaje is null then 0 else tmp.Impuesto_Porcentaje end Impuesto_Porcentaje"))

                ' The caller chooses the source table. It must contain every A column selected
                ' here, including Detalle_Monto, Detalle_Impuesto, Detalle_Total and
                ' Detalle_Saldo.
                .From(New WELVAVEX.AccesoDatos.TFrom(pTabla, "A"))
                .From(JoinSvs)
                .From(JoinFuera)
                ' These five equality filters pin the query to the single invoice whose key is
                ' held in _Cols. The same key filters repeat in every loader below.
                .Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_id"),
                     WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Me._Cols.Emp_Id))
                .Where(New WELVAVEX.AccesoDatos.TField("A", "TipoDoc_id"),
                       WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Me._Cols.TipoDoc_id))
                .Where(New WELVAVEX.AccesoDatos.TField("A", "Suc_id"),
                       WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Me._Cols.Suc_Id))
                .Where(New WELVAVEX.AccesoDatos.TField("A", "Caja_id"),
                       WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Me._Cols.Caja_Id))
                .Where(New WELVAVEX.AccesoDatos.TField("A", "Factura_id"),
                       WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Me._Cols.Factura_Id))
                ' This filter matches the Detalle_Total column, so a line is dropped only when
                ' its printed total is 0.
                .Where(New WELVAVEX.AccesoDatos.TField("", "case when tmp.Impuesto_Porcentaje is null then A.Detalle_Total else A.Detalle_Monto * (1 + (tmp.Impuesto_Porcentaje /100)) end"),
                       WELVAVEX.AccesoDatos.OperadoresFiltros.Diferente, New WELVAVEX.AccesoDatos.TValue(0))
            End With

            ' A failed Open is turned into an exception, so that the catch block records
            ' Query.MSG_Error in _MsgError. An empty result returns False without touching
            ' _Cols.Servicios, which keeps whatever value it held before.
            If Query.Open Then
                If Query.RowCount > 0 Then
                    _Cols.Servicios = Query.Data
                    Return True
                End If
            Else
                Throw New System.Exception(Query.MSG_Error)
            End If

            Return False
        Catch ex As Exception
            _MsgError = ex.Message()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads the items of the invoice that are pending delivery into _Cols.Pendiente_Entrega, with
    ''' the article name and the delivery flag Detalle_Domicilio. Returns False only when an
    ''' exception is raised. A failed Open still returns True, leaves Pendiente_Entrega as Nothing
    ''' and records no error message.
    ''' </summary>
    Private Function Carga_Pendiente_Entrega_Reimpresion(ByVal pTabla As String) As Boolean

        Dim Cargo As Boolean = True

        Try

            Dim Q1 As New TQuery(_Transaccion.Conexion)

            With Q1
                .Selected(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"))
                .Selected(New WELVAVEX.AccesoDatos.TField("A", "TipoDoc_id"))
                .Selected(New WELVAVEX.AccesoDatos.TField("A", "Suc_Id"))
                .Selected(New WELVAVEX.AccesoDatos.TField("A", "Caja_Id"))
                .Selected(New WELVAVEX.AccesoDatos.TField("A", "Factura_Id"))
                .Selected(New WELVAVEX.AccesoDatos.TField("A", "Articulo_id"))
                .Selected(New WELVAVEX.AccesoDatos.TField("B", "Articulo_Nombre"))
                .Selected(New WELVAVEX.AccesoDatos.TField("A", "Detalle_Cantidad"))
                .Selected(New WELVAVEX.AccesoDatos.TField("A", "Detalle_Domicilio"))
                .From(New WELVAVEX.AccesoDatos.TFrom(pTabla, "A"))
                ' Listing Articulo as a second From and matching it in Where works as an inner
                ' join. Any saved line whose article has no row in Articulo for the same company
                ' is left out of the result.
                .From(New WELVAVEX.AccesoDatos.TFrom("Articulo", "B"))
                .Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("B", "Emp_Id"))
                .Where(New WELVAVEX.AccesoDatos.TField("A", "Articulo_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("B", "Articulo_Id"))

                .Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_id"),
                       WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Me._Cols.Emp_Id))
                .Where(New WELVAVEX.AccesoDatos.TField("A", "TipoDoc_id"),
                       WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Me._Cols.TipoDoc_id))
                .Where(New WELVAVEX.AccesoDatos.TField("A", "Suc_id"),
                       WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Me._Cols.Suc_Id))
                .Where(New WELVAVEX.AccesoDatos.TField("A", "Caja_id"),
                       WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Me._Cols.Caja_Id))
                .Where(New WELVAVEX.AccesoDatos.TField("A", "Factura_id"),
                       WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Me._Cols.Factura_Id))
            End With

            ' The result is assigned even when it has no rows. Callers must therefore check for
            ' both Nothing and an empty result.
            If Q1.Open Then
                Me._Cols.Pendiente_Entrega = Q1.Data
            Else
                Me._Cols.Pendiente_Entrega = Nothing
            End If

        Catch ex As Exception
            Cargo = False
            Me._MsgError = ex.Message
        End Try

        Return Cargo

    End Function

    ''' <summary>
    ''' Loads the coupon and promotion discounts applied to the invoice lines. They are added as a
    ''' table named CuponDescuento to _Cols.Detalle, which must already exist; otherwise the
    ''' resulting exception makes the method return False. Returns True when Open fails or when no
    ''' rows come back, in both cases adding nothing.
    ''' </summary>
    Private Function Carga_Cupones_Reimpresion(ByVal pTabla As String) As Boolean

        Dim Cargo As Boolean = True

        Try

            Dim Q1 As New TQuery(_Transaccion.Conexion)

            With Q1
                .Selected(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"))
                .Selected(New WELVAVEX.AccesoDatos.TField("A", "TipoDoc_id"))
                .Selected(New WELVAVEX.AccesoDatos.TField("A", "Suc_Id"))
                .Selected(New WELVAVEX.AccesoDatos.TField("A", "Caja_Id"))
                .Selected(New WELVAVEX.AccesoDatos.TField("A", "Factura_Id"))
                .Selected(New WELVAVEX.AccesoDatos.TField("A", "Detalle_Id"))
                .Selected(New WELVAVEX.AccesoDatos.TField("A", "Articulo_Id"))
                .Selected(New WELVAVEX.AccesoDatos.TField("B", "Articulo_Nombre"))
                .Selected(New WELVAVEX.AccesoDatos.TField("A", "Promocion_Cupon_Id"))
                .Selected(New WELVAVEX.AccesoDatos.TField("A", "Promocion_Nombre"))
                .Selected(New WELVAVEX.AccesoDatos.TField("A", "Promocion_Cupon_Tipo"))
                .Selected(New WELVAVEX.AccesoDatos.TField("A", "Promocion_Cupon_Descuento"))
                .Selected(New WELVAVEX.AccesoDatos.TField("A", "Promocion_Cupon_Porcentaje"))
                .Selected(New WELVAVEX.AccesoDatos.TField("A", "Promocion_Cupon_Monto"))
                .Selected(New WELVAVEX.AccesoDatos.TField("A", "Promocion_Cupon_Piezas_Base"))
                .Selected(New WELVAVEX.AccesoDatos.TField("A", "Promocion_Cupon_Piezas_Nocobradas"))
                .Selected(New WELVAVEX.AccesoDatos.TField("A", "Detalle_Cupon_Monto"))

                .From(New WELVAVEX.AccesoDatos.TFrom(pTabla, "A"))
                .From(New WELVAVEX.AccesoDatos.TFrom("Articulo", "B"))
                .Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_id"),
                       WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Me._Cols.Emp_Id))
                .Where(New WELVAVEX.AccesoDatos.TField("A", "TipoDoc_id"),
                       WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Me._Cols.TipoDoc_id))
                .Where(New WELVAVEX.AccesoDatos.TField("A", "Suc_id"),
                       WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Me._Cols.Suc_Id))
                .Where(New WELVAVEX.AccesoDatos.TField("A", "Caja_id"),
                       WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Me._Cols.Caja_Id))
                .Where(New WELVAVEX.AccesoDatos.TField("A", "Factura_id"),
                       WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Me._Cols.Factura_Id))
                ' Rows with Detalle_Id 0 are excluded, so only discounts tied to a detail line are
                ' loaded.
                .Where(New WELVAVEX.AccesoDatos.TField("A", "Detalle_Id"),
                      WELVAVEX.AccesoDatos.OperadoresFiltros.Diferente, New WELVAVEX.AccesoDatos.TValue(0))
                ' Articulo is joined by these equalities, so a coupon row whose article is missing
                ' from Articulo is dropped. The rows are sorted by coupon type so that discounts
                ' of the same type print together.
                .Where(New WELVAVEX.AccesoDatos.TField("B", "Emp_Id"),
                       WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"))
                .Where(New WELVAVEX.AccesoDatos.TField("B", "Articulo_Id"),
                       WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TField("A", "Articulo_Id"))
                .OrdenBy(New WELVAVEX.AccesoDatos.TField("A", "Promocion_Cupon_Tipo"))
            End With

            If Q1.Open Then
                If Q1.RowCount > 0 Then
                    ' The table name is what later readers of _Cols.Detalle use to find these
                    ' rows. Adding a second table with the same name, for example by calling this
                    ' loader twice on one DataSet, makes DataSet raise an exception. That
                    ' exception is caught, and the method returns False.
                    Q1.Data.TableName = "CuponDescuento"
                    _Cols.Detalle.Tables.Add(Q1.Data)
                End If
            End If

        Catch ex As Exception
            Cargo = False
            Me._MsgError = ex.Message
        End Try

        Return Cargo

    End Function

    ''' <summary>
    ''' Loads the external service transactions recorded for the invoice, such as the authorizer,
    ''' provider, authorization number, reference and commission. They are added as a table named
    ''' Servicio_Externo to _Cols.Detalle. No catalog is joined, so service and article names come
    ''' from the saved rows exactly as stored. The same rules as the coupon loader apply: True when
    ''' Open fails or when there are no rows, and False after an exception such as a duplicate table
    ''' name or a missing Detalle.
    ''' </summary>
    Private Function Carga_ServExterno_Reimpresion(ByVal pTabla As String) As Boolean

        Dim Cargo As Boolean = True

        Try

            Dim Q1 As New TQuery(_Transaccion.Conexion)

            With Q1
                .Selected(New WELVAVEX.AccesoDatos.TField("A", "Emp_Id"))
                .Selected(New WELVAVEX.AccesoDatos.TField("A", "TipoDoc_id"))
                .Selected(New WELVAVEX.AccesoDatos.TField("A", "Suc_Id"))
                .Selected(New WELVAVEX.AccesoDatos.TField("A", "Caja_Id"))
                .Selected(New WELVAVEX.AccesoDatos.TField("A", "Factura_Id"))
                .Selected(New WELVAVEX.AccesoDatos.TField("A", "Servicio_Id"))
                .Selected(New WELVAVEX.AccesoDatos.TField("A", "Servicio_Nombre"))
                .Selected(New WELVAVEX.AccesoDatos.TField("A", "Autorizador_Id"))
                .Selected(New WELVAVEX.AccesoDatos.TField("A", "FechaTransaccion"))
                .Selected(New WELVAVEX.AccesoDatos.TField("A", "Articulo_Id"))
                .Selected(New WELVAVEX.AccesoDatos.TField("A", "Articulo_Nombre"))
                .Selected(New WELVAVEX.AccesoDatos.TField("A", "pMonto"))
                .Selected(New WELVAVEX.AccesoDatos.TField("A", "pApMaterno"))
                .Selected(New WELVAVEX.AccesoDatos.TField("A", "pSKU"))
                .Selected(New WELVAVEX.AccesoDatos.TField("A", "pTipoMensaje"))
                .Selected(New WELVAVEX.AccesoDatos.TField("A", "pTipoServicio"))
                .Selected(New WELVAVEX.AccesoDatos.TField("A", "rCodigoRespuesta"))
                .Selected(New WELVAVEX.AccesoDatos.TField("A", "Proveedor"))
                .Selected(New WELVAVEX.AccesoDatos.TField("A", "NumAutorizacion"))
                .Selected(New WELVAVEX.AccesoDatos.TField("A", "Mensaje"))
                .Selected(New WELVAVEX.AccesoDatos.TField("A", "pReferencia"))
                .Selected(New WELVAVEX.AccesoDatos.TField("A", "Comision"))
                .From(New WELVAVEX.AccesoDatos.TFrom(pTabla, "A"))
                .Where(New WELVAVEX.AccesoDatos.TField("A", "Emp_id"),
                       WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Me._Cols.Emp_Id))
                .Where(New WELVAVEX.AccesoDatos.TField("A", "TipoDoc_id"),
                       WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Me._Cols.TipoDoc_id))
                .Where(New WELVAVEX.AccesoDatos.TField("A", "Suc_id"),
                       WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Me._Cols.Suc_Id))
                .Where(New WELVAVEX.AccesoDatos.TField("A", "Caja_id"),
                       WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Me._Cols.Caja_Id))
                .Where(New WELVAVEX.AccesoDatos.TField("A", "Factura_id"),
                       WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New WELVAVEX.AccesoDatos.TValue(Me._Cols.Factura_Id))
            End With

            If Q1.Open Then
                If Q1.RowCount > 0 Then
                    ' The name Servicio_Externo is the key under which this table is found in
                    ' _Cols.Detalle. A table with that name must not already be there.
                    Q1.Data.TableName = "Servicio_Externo"
                    _Cols.Detalle.Tables.Add(Q1.Data)
                End If
            End If

        Catch ex As Exception
            Cargo = False
            Me._MsgError = ex.Message
        End Try

        Return Cargo

    End Function


End Class

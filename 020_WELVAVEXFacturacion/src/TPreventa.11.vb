' Loads the child rows of one preventa into DataTables: articles pending delivery, service taxes,
' services, discounts, discount notes and coupons. Each method builds a TQuery on the connection
' held by _Transaccion, lists its columns, filters on the key held in _Cols (Emp_Id, TipoDoc_id,
' Suc_Id, and Factura_Id matched against Preventa_Id), opens the query and names the result table.
' The ByRef methods report success as True or False, while the two reprint methods return the
' table itself or Nothing. An exception stores its message in the shared _MsgError field; a query
' that merely fails to open returns the failure value without touching _MsgError. _Cols must
' already hold the preventa key before any of these methods runs.
Imports System.Data.SqlClient
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.Catalogos
Imports WELVAVEX.CuentasXCobrar
Imports WELVAVEX.Inventario
Imports WELVAVEX.Seguridad
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES

Partial Public Class TPreventa
    Inherits TManagerTable

#Region "Cargar Preventa"

#Region "Asignadas"

#Region "Pendiente Entrega"
    ''' <summary>
    ''' Fills pDtPendiente_Entrega with the preventa's articles still pending delivery, with ordered
    ''' quantity, delivered quantity and the home delivery flag, plus the article name from
    ''' Articulo. The parameter is only assigned when the query opens, so on failure the caller's
    ''' variable keeps whatever it held before.
    ''' </summary>
    Private Function Cargar_Pendiente_Entrega(ByRef pDtPendiente_Entrega As DataTable)
        Try
            ' The query is built on the transaction's connection, so the read runs on the same
            ' connection as the rest of the transaction's work.
            Dim lQry As New TQuery(_Transaccion.Conexion)

            lQry.Selected(New TField("A", "Emp_Id"))
            lQry.Selected(New TField("A", "TipoDoc_id"))
            lQry.Selected(New TField("A", "Suc_Id"))
            lQry.Selected(New TField("A", "Preventa_Id"))
            lQry.Selected(New TField("A", "Articulo_Id"))
            lQry.Selected(New TField("B", "Articulo_Nombre"))
            lQry.Selected(New TField("A", "Detalle_Cantidad"))
            lQry.Selected(New TField("A", "Detalle_Entregado"))
            lQry.Selected(New TField("A", "Detalle_Domicilio"))

            ' The two From entries, together with the two field-to-field Where conditions below,
            ' form an inner join. Matching on Emp_Id as well as Articulo_id keeps each detail row
            ' paired only with the article of its own company, instead of one row per company that
            ' shares the article id.
            lQry.From(New TFrom("PV_Preventa_Detalle_Pendiente_Entrega", "A", True))
            lQry.From(New TFrom("Articulo", "B", True))
            lQry.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            lQry.Where(New TField("A", "Articulo_id"), OperadoresFiltros.Igual, New TField("B", "Articulo_id"))
            lQry.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            lQry.Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.Igual, New TValue(_Cols.TipoDoc_id))
            lQry.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            ' _Cols has no Preventa_Id; the preventa number is read from its Factura_Id member,
            ' and every loader in this class uses the same mapping.
            lQry.Where(New TField("A", "Preventa_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Factura_Id))


            ' Open reports whether the query ran, and the rows are then read from lQry.Data. The
            ' table name is the key callers use to find this table; the reprint loader below uses
            ' the same name.
            If lQry.Open Then
                lQry.Data.TableName = "Pendiente_Entrega"
                pDtPendiente_Entrega = lQry.Data
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            ' The exception is swallowed here. A caller that gets False must read _MsgError to
            ' learn the cause.
            _MsgError = ex.Message
            Return False
        End Try

    End Function
#End Region

#Region "Servicio Impuesto"
    ''' <summary>
    ''' Loads one row per tax applied to each service detail line, keyed by Detalle_Id and
    ''' Impuesto_Id. There is no join, so the rows carry ids, percentage and amount but no names.
    ''' </summary>
    Private Function Cargar_Servicio_Impuesto(ByRef pDtServicio_Impuesto As DataTable)
        Try
            Dim lQry As New TQuery(_Transaccion.Conexion)

            lQry.Selected(New TField("A", "Emp_Id"))
            lQry.Selected(New TField("A", "TipoDoc_id"))
            lQry.Selected(New TField("A", "Suc_Id"))
            lQry.Selected(New TField("A", "Preventa_Id"))
            lQry.Selected(New TField("A", "Detalle_Id"))
            lQry.Selected(New TField("A", "Servicio_Id"))
            lQry.Selected(New TField("A", "Impuesto_Id"))
            lQry.Selected(New TField("A", "Impuesto_Porc"))
            lQry.Selected(New TField("A", "Impuesto_Monto"))

            lQry.From(New TFrom("PV_Preventa_Detalle_Servicio_Impuesto", "A", True))
            lQry.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            lQry.Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.Igual, New TValue(_Cols.TipoDoc_id))
            lQry.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            lQry.Where(New TField("A", "Preventa_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Factura_Id))


            If lQry.Open Then
                lQry.Data.TableName = "Servicio_Impuesto"
                pDtServicio_Impuesto = lQry.Data
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function
#End Region

#End Region

#Region "Reimprimir"
#Region "Servicio"
    ''' <summary>
    ''' Builds the service lines used when reprinting, each joined to PV_Servicio for its name.
    ''' Failure returns Nothing instead of False, so callers must test the result for Nothing before
    ''' using it.
    ''' </summary>
    Private Function Cargar_Servicio_Reimprimir() As DataTable
        Try
            Dim lQry As New TQuery(_Transaccion.Conexion)

            lQry.Selected(New TField("A", "Emp_Id"))
            lQry.Selected(New TField("A", "TipoDoc_id"))
            lQry.Selected(New TField("A", "Suc_Id"))
            lQry.Selected(New TField("A", "Preventa_Id"))
            lQry.Selected(New TField("A", "Servicio_Id"))
            lQry.Selected(New TField("B", "Servicio_Nombre"))
            lQry.Selected(New TField("A", "Detalle_Monto"))
            lQry.Selected(New TField("A", "Detalle_Impuesto"))
            lQry.Selected(New TField("A", "Detalle_Total"))

            lQry.From(New TFrom("PV_Preventa_Detalle_Servicio", "A", True))
            lQry.From(New TFrom("PV_Servicio", "B", True))
            ' Both join conditions are needed for the same reason as the article join: the service
            ' id alone could match services of other companies.
            lQry.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            lQry.Where(New TField("A", "Servicio_id"), OperadoresFiltros.Igual, New TField("B", "Servicio_id"))

            lQry.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            lQry.Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.Igual, New TValue(_Cols.TipoDoc_id))
            lQry.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            lQry.Where(New TField("A", "Preventa_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Factura_Id))

            ' Only lines whose Detalle_Total is above zero are reprinted. For example, a service
            ' line with total 0 is left out, and one with total 15.50 is kept.
            lQry.Where(New TField("A", "Detalle_Total"), OperadoresFiltros.Mayor, New TValue(0))


            If lQry.Open Then
                lQry.Data.TableName = "Servicio"
                Return lQry.Data
            Else
                Return Nothing
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function
#End Region

#Region "Pendiente Entrega"
    ''' <summary>
    ''' Returns the same pending delivery rows as Cargar_Pendiente_Entrega, but without the quantity
    ''' columns. It gives the caller the table directly, with Nothing on failure.
    ''' </summary>
    Private Function Cargar_Pendiente_Entrega_Reimprimir() As DataTable
        Try
            Dim lQry As New TQuery(_Transaccion.Conexion)

            lQry.Selected(New TField("A", "Emp_Id"))
            lQry.Selected(New TField("A", "TipoDoc_id"))
            lQry.Selected(New TField("A", "Suc_Id"))
            lQry.Selected(New TField("A", "Preventa_Id"))
            lQry.Selected(New TField("A", "Articulo_Id"))
            lQry.Selected(New TField("B", "Articulo_Nombre"))
            ' Constant zero columns named Detalle_Monto, Detalle_Impuesto and Detalle_Total give
            ' this table the same amount columns as the service reprint table. Pending articles
            ' therefore show zero amounts.
            lQry.Selected(New TValue(0, "Detalle_Monto"))
            lQry.Selected(New TValue(0, "Detalle_Impuesto"))
            lQry.Selected(New TValue(0, "Detalle_Total"))

            lQry.From(New TFrom("PV_Preventa_Detalle_Pendiente_Entrega", "A", True))
            lQry.From(New TFrom("Articulo", "B", True))
            lQry.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            lQry.Where(New TField("A", "Articulo_id"), OperadoresFiltros.Igual, New TField("B", "Articulo_id"))
            lQry.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            lQry.Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.Igual, New TValue(_Cols.TipoDoc_id))
            lQry.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            lQry.Where(New TField("A", "Preventa_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Factura_Id))


            If lQry.Open Then
                lQry.Data.TableName = "Pendiente_Entrega"
                Return lQry.Data
            Else
                Return Nothing
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return Nothing
        End Try

    End Function
#End Region
#End Region

#Region "Detalle Descuento"
    ''' <summary>
    ''' Loads the discounts applied to each detail line of the preventa, one row per Detalle_Id,
    ''' Articulo_Id and Descuento_Id combination.
    ''' </summary>
    Private Function Cargar_Descuentos(ByRef pDtDescuentos As DataTable) As Boolean
        Try
            Dim lQry As New TQuery(_Transaccion.Conexion)

            lQry.Selected(New TField("A", "Emp_Id"))
            lQry.Selected(New TField("A", "TipoDoc_id"))
            lQry.Selected(New TField("A", "Suc_Id"))
            lQry.Selected(New TField("A", "Preventa_Id"))
            lQry.Selected(New TField("A", "Detalle_Id"))
            lQry.Selected(New TField("A", "Articulo_Id"))
            lQry.Selected(New TField("A", "Descuento_Id"))
            ' The third argument gives the column its name in the result. Callers read Nombre,
            ' Monto, Porcentaje and Origen, not the Descuento_ column names.
            lQry.Selected(New TField("A", "Descuento_Nombre", "Nombre"))
            lQry.Selected(New TField("A", "Descuento_Monto", "Monto"))
            lQry.Selected(New TField("A", "Descuento_Porcentaje", "Porcentaje"))
            lQry.Selected(New TField("A", "Descuento_Origen", "Origen"))

            lQry.From(New TFrom("PV_Preventa_Detalle_Descuento", "A", True))
            lQry.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            lQry.Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.Igual, New TValue(_Cols.TipoDoc_id))
            lQry.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            lQry.Where(New TField("A", "Preventa_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Factura_Id))


            If lQry.Open Then
                lQry.Data.TableName = "Descuentos"
                pDtDescuentos = lQry.Data
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

#Region "Detalle Descuento Notas"
    ''' <summary>
    ''' Mirrors Cargar_Descuentos but reads PV_Preventa_Detalle_Descuento_Nota. It uses the same
    ''' column aliases, so the two tables share one layout and differ only in source and table name.
    ''' </summary>
    Private Function Cargar_Descuento_Notas(ByRef pDtDescuentoNotas As DataTable) As Boolean
        Try
            Dim lQry As New TQuery(_Transaccion.Conexion)

            lQry.Selected(New TField("A", "Emp_Id"))
            lQry.Selected(New TField("A", "TipoDoc_id"))
            lQry.Selected(New TField("A", "Suc_Id"))
            lQry.Selected(New TField("A", "Preventa_Id"))
            lQry.Selected(New TField("A", "Detalle_Id"))
            lQry.Selected(New TField("A", "Articulo_Id"))
            lQry.Selected(New TField("A", "Descuento_Id"))
            lQry.Selected(New TField("A", "Descuento_Nombre", "Nombre"))
            lQry.Selected(New TField("A", "Descuento_Monto", "Monto"))
            lQry.Selected(New TField("A", "Descuento_Porcentaje", "Porcentaje"))
            lQry.Selected(New TField("A", "Descuento_Origen", "Origen"))

            lQry.From(New TFrom("PV_Preventa_Detalle_Descuento_Nota", "A", True))
            lQry.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            lQry.Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.Igual, New TValue(_Cols.TipoDoc_id))
            lQry.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            lQry.Where(New TField("A", "Preventa_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Factura_Id))

            ' A distinct table name, Descuento_Notas, keeps this result apart from the Descuentos
            ' table even though the columns are identical.
            If lQry.Open Then
                lQry.Data.TableName = "Descuento_Notas"
                pDtDescuentoNotas = lQry.Data
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function
#End Region

#End Region

#Region "Cupones"
    ''' <summary>
    ''' Loads the coupon promotions applied to each detail line, including coupon type, discount,
    ''' percentage, fixed amount, base and uncharged piece counts, and the amount applied to the
    ''' line in Detalle_Cupon_Monto.
    ''' </summary>
    Private Function Cargar_Cupones_Descuentos(ByRef pDtCuponesDescuento As DataTable) As Boolean
        Try
            Dim lQry As New TQuery(_Transaccion.Conexion)

            lQry.Selected(New TField("A", "Emp_Id"))
            lQry.Selected(New TField("A", "TipoDoc_id"))
            lQry.Selected(New TField("A", "Suc_Id"))
            lQry.Selected(New TField("A", "Preventa_Id"))
            lQry.Selected(New TField("A", "Detalle_Id"))
            lQry.Selected(New TField("A", "Articulo_Id"))
            lQry.Selected(New TField("A", "Promocion_Cupon_Id"))
            lQry.Selected(New TField("A", "Promocion_Nombre"))
            lQry.Selected(New TField("A", "Promocion_Cupon_Tipo"))
            lQry.Selected(New TField("A", "Promocion_Cupon_Descuento"))
            lQry.Selected(New TField("A", "Promocion_Cupon_Porcentaje"))
            lQry.Selected(New TField("A", "Promocion_Cupon_Monto"))
            lQry.Selected(New TField("A", "Promocion_Cupon_Piezas_Base"))
            lQry.Selected(New TField("A", "Promocion_Cupon_Piezas_Nocobradas"))
            lQry.Selected(New TField("A", "Detalle_Cupon_Monto"))

            ' The coupon table is read alone, without a join, so the promotion name comes from the
            ' stored Promocion_Nombre column.
            lQry.From(New TFrom("PV_Preventa_Detalle_Cupon", "A", True))

            lQry.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            lQry.Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.Igual, New TValue(_Cols.TipoDoc_id))
            lQry.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            lQry.Where(New TField("A", "Preventa_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Factura_Id))

            ' On success the table is named CuponDescuento, which differs from the method and
            ' parameter names; callers must look it up by that exact name.
            If lQry.Open Then
                lQry.Data.TableName = "CuponDescuento"
                pDtCuponesDescuento = lQry.Data
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            ' As in the other loaders, the failure reason is left only in _MsgError, and
            ' pDtCuponesDescuento is not assigned.
            _MsgError = ex.Message
            Return False
        End Try
    End Function
#End Region

#End Region

End Class

' Helpers for the order's transactional work, all built on the connection of the shared
' _Transaccion: one query sums sale taxes per service for a company and cost center, two queries
' total the pending queue quantity of an item in a warehouse, and the rest bump a monitoring
' counter and insert order header, order history and suborder header rows. The write helpers catch
' their own exceptions and return False with a prefixed message in _MsgError, so callers must test
' the result and read _MsgError rather than expect an exception. Insertar_Orden_Encabezado reads
' _Encabezado.Rows(0), so that table must be filled before it is called.
Option Strict Off
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos

Partial Public Class TExpOrden
    Inherits TManagerTable

#Region "Metodos Transaccionales"
    ''' <summary>
    ''' Chains inner joins Exp_Parametros to PV_Servicio to PV_Servicio_Impuesto to Impuesto, all
    ''' matched on Emp_Id, then sums the tax percentages per Servicio_Id for the given company and
    ''' cost center. Returns Nothing when the query fails to open or finds no rows, so callers must
    ''' check for Nothing before use. Example: a service with sale taxes of 13 and 2 percent comes
    ''' back as one row with Impuesto_Porcentaje 15.
    ''' </summary>
    Protected Function Determina_Impuestos_Servicio(ByVal pEmp_Id As Integer, pCC_Id As Integer) As DataTable
        Dim Join As New TJoin(TTipoJoin.Inner, "PV_Servicio", "B", True)
        Join.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_id")) ' Asocia las tablas por emp_id--------------
        Join.Where(New TField("B", "Servicio_Id"), OperadoresFiltros.Igual, New TField("A", "Servicio_Id")) ' Asocia las tablas por servicio--------------

        Dim Join1 As New TJoin(TTipoJoin.Inner, "PV_Servicio_Impuesto", "C", True)
        Join1.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id")) ' Asocia los impuestos aplicables 
        Join1.Where(New TField("C", "Servicio_Id"), OperadoresFiltros.Igual, New TField("B", "Servicio_Id")) ' Asocia los impuestos aplicables  

        Dim Join2 As New TJoin(TTipoJoin.Inner, "Impuesto", "D", True)
        Join2.Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id")) ' Asocia las tablas por emp_id--------------
        Join2.Where(New TField("D", "Impuesto_Id"), OperadoresFiltros.Igual, New TField("C", "Impuesto_Id")) ' Asocia los impuestos aplicables 
        ' Only taxes flagged as applying to sales (Impuesto_Aplica_Venta = 1) enter the sum; any
        ' other tax row is dropped by the inner join.
        Join2.Where(New TField("D", "Impuesto_Aplica_Venta"), OperadoresFiltros.Igual, New TValue(1))

        Dim Impuestos As New TQuery(_Transaccion.Conexion)
        Impuestos.Selected(New TField("A", "Servicio_Id"))
        ' Each null percentage becomes 0.0 before summing, so a service whose matching percentages
        ' are all null yields 0 instead of a null total.
        Impuestos.Selected(New TSum(New TIsNull(New TField("D", "Impuesto_Porcentaje"), New TValue(0.0)), "Impuesto_Porcentaje"))
        Impuestos.From(New TFrom("Exp_Parametros", "A", True))
        Impuestos.From(Join)
        Impuestos.From(Join1)
        Impuestos.From(Join2)

        Impuestos.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
        Impuestos.Where(New TField("A", "CC_Id"), OperadoresFiltros.Igual, New TValue(pCC_Id))
        ' Grouping on the parameter table's Servicio_Id gives one row per service configured for
        ' this company and cost center.
        Impuestos.GroupBy("A", "Servicio_Id")
        If Impuestos.Open AndAlso Impuestos.RowCount > 0 Then
            Impuestos.Data.TableName = "Impuestos_Servicio"
            Determina_Impuestos_Servicio = Impuestos.Data
        Else
            Determina_Impuestos_Servicio = Nothing
        End If
    End Function

    ''' <summary>
    ''' Adds 1 to Monitoreo in Exp_Control_Monitoreo for the current _Cols.Emp_Id and Suc_Id. The
    ''' increment is sent as the expression Monitoreo + 1, so the database computes the new value
    ''' instead of this code reading and rewriting it.
    ''' </summary>
    Private Function Actualizar_Control_Monitoreo() As Boolean
        Try
            Dim Tabla As New TUpdate(_Transaccion.Conexion)

            With Tabla
                .Clear()
                .Table = "Exp_Control_Monitoreo"
                .SetValue("Monitoreo", New TExpOperation(New TField("Monitoreo"), OperacionExp.Suma, New TValue(1)))
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                ' A failed update is turned into an exception so the catch below stores the
                ' library's message, prefixed with the table name, in _MsgError.
                If Not .Execute() Then
                    Throw New Exception(.MSG_Error)
                End If

            End With
            Return True
        Catch ex As Exception
            _MsgError = "Exp_Control_Monitoreo " & ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Totals Cola_Cantidad in Inv_Cola_Comprometido for one company, branch, warehouse and item.
    ''' Rows of 3 and 2.5 give 5.5. A query that fails to open also returns 0, so callers cannot
    ''' tell a failure from an empty queue.
    ''' </summary>
    Private Function Consultar_Cola_Comprometido(pEmp_Id As Integer, pSuc_Id As Integer, pBodega_Id As Integer, pArticulo_Id As String) As Double
        Dim Fn_Cantidad As Double = 0

        Dim Qry As New TQuery(_Transaccion.Conexion)
        ' IsNull wraps the Sum here, unlike the tax query, because a SUM over no matching rows is
        ' null; without it the CDbl below would fail on DBNull.
        Qry.Selected(New TIsNull(New TSum(New TField("A", "Cola_Cantidad")), New TValue(0), "Cantidad"))
        Qry.From(New TFrom("Inv_Cola_Comprometido", "A", True))
        Qry.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
        Qry.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pSuc_Id))
        Qry.Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(pBodega_Id))
        Qry.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(pArticulo_Id))

        If Qry.Open AndAlso Qry.RowCount > 0 Then
            Fn_Cantidad = CDbl(Qry.Data.Rows(0)("Cantidad"))
        End If


        Return Fn_Cantidad
    End Function

    ''' <summary>
    ''' Same lookup and rules as Consultar_Cola_Comprometido, but totals the Inv_Cola_Existencias
    ''' queue instead.
    ''' </summary>
    Private Function Consultar_Cola_Existencia(pEmp_Id As Integer, pSuc_Id As Integer, pBodega_Id As Integer, pArticulo_Id As String) As Double
        Dim Fn_Cantidad As Double = 0


        Dim Qry As New TQuery(_Transaccion.Conexion)
        Qry.Selected(New TIsNull(New TSum(New TField("A", "Cola_Cantidad")), New TValue(0), "Cantidad"))
        Qry.From(New TFrom("Inv_Cola_Existencias", "A", True))
        Qry.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
        Qry.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pSuc_Id))
        Qry.Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(pBodega_Id))
        Qry.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(pArticulo_Id))

        If Qry.Open AndAlso Qry.RowCount > 0 Then
            Fn_Cantidad = CDbl(Qry.Data.Rows(0)("Cantidad"))
        End If

        Return Fn_Cantidad
    End Function


    ''' <summary>
    ''' Copies the first row of _Encabezado into Exp_Orden_Encabezado_Par, then reuses the same
    ''' TInsert to add an Exp_Orden_Historico row for the same order. A missing column or an empty
    ''' _Encabezado raises an error that ends as False with an "Encabezado" message.
    ''' </summary>
    Private Function Insertar_Orden_Encabezado() As Boolean
        Try
            Dim Tabla As New TInsert(_Transaccion.Conexion)

            Dim row As DataRow = _Encabezado.Rows(0)

            With Tabla

                .Table = "Exp_Orden_Encabezado_Par"
                .Into("Emp_Id", New TValue(row("Emp_Id")))
                .Into("CC_Id", New TValue(row("CC_Id")))
                .Into("Orden_Id", New TValue(row("Orden_Id"))) '_Orden_Id
                .Into("Ubicacion_Id", New TValue(row("Ubicacion_Id")))
                .Into("Cliente_Id", New TValue(row("Cliente_Id"))) '_Cliente_Id
                .Into("Zona_Id", New TValue(row("Zona_Id")))
                .Into("Estatus_Id", New TValue(row("Estatus_Id"))) '_Estatus_Id
                .Into("Orden_Inicio_Registro", New TValue(row("Fecha_Inicio"))) '_Orden_Inicio
                .Into("Orden_Fin_Registro", New TValue(row("Fecha_Fin"))) '_Orden_Fin
                .Into("Orden_Fec_Activar", New TValue(row("Fecha_Activar"))) '_Orden_Activar
                ' The dispatch, invoice, route, deletion, completion, postponement and
                ' modification dates are written as the fixed date 1900-01-01 rather than taken
                ' from the row.
                .Into("Orden_Fec_Despacho", New TValue(CDate("1900-01-01"))) '_Orden_Despacho
                .Into("Orden_Fec_Factura", New TValue(CDate("1900-01-01")))
                .Into("Orden_Fec_Ruta", New TValue(CDate("1900-01-01")))
                .Into("Orden_Fec_Borrado", New TValue(CDate("1900-01-01")))
                .Into("Orden_Fec_Terminada", New TValue(CDate("1900-01-01")))
                .Into("Orden_Fec_Pospuesto", New TValue(CDate("1900-01-01")))
                .Into("Orden_Fec_Modificado", New TValue(CDate("1900-01-01")))
                .Into("Orden_Usuario_Registro", New TValue(row("Usuario_Registro"))) '_Orden_Usuario
                .Into("Orden_Total", New TValue(row("Total")))
                .Into("Orden_Num_SubOrdenes", New TValue(row("Num_SubOrdenes")))
                .Into("Orden_Suc_Factura", New TValue(row("Suc_Factura"))) '_Suc_Factura_Id
                .Into("Orden_Observaciones", New TValue(row("Observaciones")))
                ' Consecutivo_Reparto starts at -1, and Orden_Ecommerce below is fixed to True for
                ' every header written here.
                .Into("Consecutivo_Reparto", New TValue(-1))
                .Into("Orden_TipoDoc", New TValue(row("TipoDoc")))
                .Into("Orden_Cliente", New TValue(row("Cliente_Nombre"))) '_Cliente_Nombre
                .Into("Orden_Fec_Ruta_Prom", New TValue(CDate("1900-01-01")))
                .Into("Orden_Ubicacion_Nombre", New TValue(row("Ubicacion_Nombre")))
                .Into("Orden_Nivel1_Nombre", New TValue(row("Nivel1_Nombre")))
                .Into("Orden_Nivel2_Nombre", New TValue(row("Nivel2_Nombre")))
                .Into("Orden_Nivel3_Nombre", New TValue(row("Nivel3_Nombre")))
                .Into("Orden_Nivel4_Nombre", New TValue(row("Nivel4_Nombre")))
                .Into("Orden_Ubicacion_Referencia", New TValue(row("Referencia")))
                .Into("Orden_Ubicacion_Direccion", New TValue(row("Direccion")))
                .Into("Orden_Ubicacion_Localidad", New TValue(row("Localidad")))
                .Into("Orden_Ubicacion_Num_Localidad", New TValue(row("Num_Localidad")))
                .Into("Orden_Color_Nombre", New TValue(row("Color_Nombre")))
                .Into("Orden_Ubicacion_Lado", New TValue(row("Ubicacion_Lado")))
                .Into("Identificacion_Id", New TValue(row("Identificacion_Id")))
                .Into("Orden_Ecommerce", New TValue(True))
                .Into("SubDoc_Id", New TValue(row("SubDoc_Id")))
                .Into("Eco_Venta_Id", New TValue(row("Eco_Venta_Id")))
                .Into("Orden_Tipo_Entrega", New TValue(row("Orden_Tipo_Entrega")))
                .Into("Suc_Id_eCommerce", New TValue(row("Suc_Id_eCommerce")))
                .Into("Venta_Tarjeta_Valida", New TValue(row("Venta_Tarjeta_Valida")))


                ' If the header insert fails, the exception skips the history insert, so a history
                ' row is never written without its header.
                If Not .Execute() Then
                    Throw New Exception(.MSG_Error)
                End If
                ' Resets the builder so the header's table and columns are not carried into the
                ' history insert.
                .Clear()
                .Table = "Exp_Orden_Historico"
                .Into("Emp_Id", New TValue(row("Emp_Id")))
                .Into("CC_Id", New TValue(row("CC_Id")))
                .Into("Orden_Id", New TValue(row("Orden_Id"))) '_Orden_Id
                .Into("Ubicacion_Id", New TValue(row("Ubicacion_Id")))
                .Into("Cliente_Id", New TValue(row("Cliente_Id"))) '_Cliente_Id
                ' The history entry's Fecha_Ingreso comes from the order's activation date, not
                ' from the current time.
                .Into("Fecha_Ingreso", New TValue(row("Fecha_Activar")))

                If Not .Execute() Then
                    Throw New Exception(.MSG_Error)
                End If

            End With
            Return True
        Catch ex As Exception
            _MsgError = "Encabezado " & ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Copies the given row column by column into Exp_SubOrden_Encabezado_Par. Unlike the order
    ''' header, no value is fixed here, so every date and movement field must already be set in Row.
    ''' Failures return False with a "Suborden Encabezado" message.
    ''' </summary>
    Private Function Insertar_Suborden_Encabezado(Row As DataRow) As Boolean
        Try
            Dim Tabla As New TInsert(_Transaccion.Conexion)

            With Tabla
                .Clear()
                .Table = "Exp_SubOrden_Encabezado_Par"
                .Into("Emp_Id", New TValue(Row("Emp_Id")))
                .Into("Suc_Id", New TValue(Row("Suc_Id")))
                .Into("Orden_Id", New TValue(Row("Orden_Id"))) '_Orden_Id
                .Into("CC_ID", New TValue(Row("CC_ID")))
                .Into("Suborden_Total", New TValue(Row("Suborden_Total")))
                .Into("Estatus_Id", New TValue(Row("Estatus_Id")))  '_Estatus_Id
                .Into("Suborden_Fec_Activar", New TValue(Row("Suborden_Fec_Activar"))) '_Orden_Activar
                .Into("Suborden_Fec_Despacho", New TValue(Row("Suborden_Fec_Despacho")))
                .Into("Suborden_Mov_Bodega", New TValue(Row("Suborden_Mov_Bodega")))
                .Into("Suborden_Mov_Id", New TValue(Row("Suborden_Mov_Id")))
                .Into("Suborden_Fec_Imprime", New TValue(Row("Suborden_Fec_Imprime")))
                ' A failed insert is raised so the catch records the library's message in
                ' _MsgError.
                If Not .Execute() Then
                    Throw New Exception(.MSG_Error)
                End If
            End With
            Return True
        Catch ex As Exception
            _MsgError = "Suborden Encabezado " & ex.Message
            Return False
        End Try
    End Function

#End Region

End Class

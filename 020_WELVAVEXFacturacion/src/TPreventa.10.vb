' Loads the stored parts of a preventa (sales order) from the database into memory: its detail
' lines, the customer's price list, and the taxes, charges, serial numbers and services of its
' lines. Every method builds a TQuery on the shared transaction connection
' `_Transaccion.Conexion`. The rows are filtered by key values already held in `_Cols`, so those
' keys must be set before any of these methods is called. The detail lines are stored in
' `_Cols.Detalle`, the price list in `_ListaPrecios`, and the other tables are handed back through
' ByRef parameters. Failures return False, and any exception message is kept in `_MsgError`.
Imports System.Data.SqlClient

Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Catalogos
Imports WELVAVEX.Facturacion.TFacturacion.ModeOpenTable
Imports WELVAVEX.Inventario
Imports WELVAVEX.ASIENTOSLDCOM
Imports WELVAVEX.MENSAJES.Metodos


Partial Public Class TPreventa
    Inherits TManagerTable

    ''' <summary>
    ''' Reads the detail lines of the table named by pTabla for the preventa identified by `_Cols`
    ''' Emp_Id, TipoDoc_id, Suc_Id and Preventa_Id. Each line gets its article names from Articulo
    ''' and its weight unit symbol from Unidad, and the lines come back sorted by article name. On
    ''' success the result replaces `_Cols.Detalle` with a new DataSet holding just this one table.
    ''' </summary>
    Private Function Consulta_Detalle(ByVal pTabla As String) As Boolean
        Try


            ' Because this is an inner join, a line whose article has no matching Unidad row for
            ' its Unidad_Id_Peso (within the same company) is left out of the result.
            Dim Join As New TJoin(((TTipoJoin.INNER)), "Unidad", "U", True)
            ' If the unit symbol is null, it is returned as an empty string under the name
            ' Unidad_Simbolo.
            Dim IsNull As New TIsNull(New TField("U", "Unidad_Simbolo"), New TValue(""), "Unidad_Simbolo")


            ' The join links the article (B) to its weight unit on both the company and the unit
            ' id, so units of another company never match.
            Join.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("U", "Emp_Id"))
            Join.Where(New TField("B", "Unidad_Id_Peso"), OperadoresFiltros.Igual, New TField("U", "Unidad_id"))

            Dim QDetalle As New TQuery(_Transaccion.Conexion)
            QDetalle.Selected(New TField("A", "Emp_Id"))
            QDetalle.Selected(New TField("A", "TipoDoc_id"))
            QDetalle.Selected(New TField("A", "Suc_Id"))
            QDetalle.Selected(New TField("A", "Preventa_Id"))
            QDetalle.Selected(New TField("A", "Detalle_Id"))
            QDetalle.Selected(New TField("A", "Articulo_Id"))
            QDetalle.Selected(New TField("B", "Articulo_Nombre"))
            QDetalle.Selected(New TField("B", "Articulo_Nombre_Corto"))
            QDetalle.Selected(New TField("A", "Bodega_Id"))
            QDetalle.Selected(New TField("A", "Detalle_Fecha", "Fecha"))
            QDetalle.Selected(New TField("A", "Detalle_Cantidad", "Cantidad"))
            QDetalle.Selected(New TField("A", "Detalle_Costo_Unitario", "Costo_Unitario"))
            QDetalle.Selected(New TField("A", "Detalle_Costo_Unitario_Dolar", "Costo_Unitario_Dolar"))
            QDetalle.Selected(New TField("A", "Detalle_Tipo_Cambio", "Tipo_Cambio")) 'VFP
            QDetalle.Selected(New TField("A", "Detalle_Precio_Unitario", "Precio_Unitario"))
            QDetalle.Selected(New TField("A", "Detalle_Descuento_Monto", "Descuento_Monto"))
            ' The same column is selected twice under two aliases, so readers of the table can use
            ' either name; Descuento_Porc and Desc_Porc below work the same way.
            QDetalle.Selected(New TField("A", "Detalle_Descuento_Monto", "Desc_Monto")) 'VFP
            QDetalle.Selected(New TField("A", "Detalle_Descuento_Porc", "Descuento_Porc"))
            QDetalle.Selected(New TField("A", "Detalle_Descuento_Porc", "Desc_Porc")) 'VFP
            QDetalle.Selected(New TField("A", "Detalle_Gasto_Monto", "Gasto_Monto"))
            QDetalle.Selected(New TField("A", "Detalle_Impuesto_Monto", "Impuesto_Monto"))
            QDetalle.Selected(New TField("A", "Detalle_Impuesto_Porc", "Impuesto_Porc"))
            QDetalle.Selected(New TField("A", "Detalle_Total", "Total"))
            QDetalle.Selected(New TField("A", "Detalle_Porc_Precio_Sug", "Porc_Precio_Sug"))
            QDetalle.Selected(New TField("A", "Detalle_Factor_Unidades", "Factor_Unidades"))
            QDetalle.Selected(New TField("A", "Detalle_Tiene_Serie", "Tiene_Serie"))  'VFP
            QDetalle.Selected(New TField("A", "Detalle_Interfaz_Autorizacion")) '29-08-2017
            QDetalle.Selected(IsNull)
            QDetalle.From(New TFrom(pTabla, "A", True))
            ' Articulo is linked to the detail table through the Where conditions below, on Emp_Id
            ' and Articulo_Id, not through a TJoin.
            QDetalle.From(New TFrom("Articulo", "B", True))
            QDetalle.From(Join)
            QDetalle.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            QDetalle.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            QDetalle.Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.Igual, New TValue(_Cols.TipoDoc_id))
            QDetalle.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            QDetalle.Where(New TField("A", "Preventa_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Preventa_Id))
            QDetalle.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))
            QDetalle.OrdenBy(New TField("B", "Articulo_Nombre"), TipoOrden.Ascendente)

            ' If the query fails, the error is logged through `Save_Msg`, kept in `_MsgError`, and
            ' the existing `_Cols.Detalle` is left as it was.
            If QDetalle.Open Then
                _Cols.Detalle = New DataSet
                _Cols.Detalle.Tables.Add(QDetalle.Data)
            Else
                Save_Msg(Me, QDetalle.MSG_Error, "Consulta_Detalle")
                _MsgError = QDetalle.MSG_Error
                Return False
            End If
            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Finds the price list assigned to the customer `_Cols.Cliente_Id` and stores its id in
    ''' `_ListaPrecios`. `_Eof` is set only when the query opens: True when the customer has no
    ''' list, False when one is found. After a query error or an exception, `_Eof` keeps its earlier
    ''' value.
    ''' </summary>
    Private Function Determinar_Lista_Precios() As Boolean
        Try

            ' The id is reset first, so every path that returns False leaves `_ListaPrecios` at 0.
            _ListaPrecios = 0

            Dim Q As New TQuery(_Transaccion.Conexion)
            Q.Selected(New TField("E", "ListaP_Id"))
            Q.From(New TFrom("PV_Lista_Precios_Encabezado", "E", True))
            Q.From(New TFrom("PV_Lista_Precios_Clientes", "C", True))
            Q.Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            ' Only lists with a positive id count, so an id of 0 never appears as a real list.
            Q.Where(New TField("E", "ListaP_Id"), OperadoresFiltros.Mayor, New TValue(0))
            Q.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("E", "Emp_Id"))
            Q.Where(New TField("C", "ListaP_Id"), OperadoresFiltros.Igual, New TField("E", "ListaP_Id"))
            Q.Where(New TField("C", "Cliente_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Cliente_Id))
            If Q.Open() Then
                If Q.RowCount > 0 Then
                    _Eof = False
                    ' The query has no ordering, so if a customer belongs to several lists,
                    ' whichever row the database returns first is taken. The column name differs
                    ' only in case from the selected ListaP_Id, and DataTable resolves column
                    ' names without regard to case.
                    _ListaPrecios = CLng(Q.Data.Rows(0)("ListaP_id"))
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    Return False
                End If
            Else
                _MsgError = (Q.MSG_Error)
                Return False
            End If
        Catch ex As Exception
            _MsgError = (ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads the tax rows of each preventa detail line into pDtImpuestos, naming the table
    ''' "Impuestos". pDtImpuestos is assigned only when the query opens; otherwise it keeps whatever
    ''' the caller passed in.
    ''' </summary>
    Private Function Cargar_Impuestos(ByRef pDtImpuestos As DataTable) As Boolean
        Try
            Dim Q As New TQuery(_Transaccion.Conexion)
            Q.Selected(New TField("A", "Emp_Id"))
            Q.Selected(New TField("A", "Suc_Id"))
            Q.Selected(New TField("A", "Preventa_Id"))
            Q.Selected(New TField("A", "Detalle_Id"))
            Q.Selected(New TField("A", "Articulo_Id"))
            Q.Selected(New TField("A", "Impuesto_Id"))

            'En lo que se migra el modulo de BELE se cambio el nombre de un campo
            Q.Selected(New TField("A", "Impuesto_Porc", "Porc"))
            Q.Selected(New TField("A", "Impuesto_Cant", "Cant"))
            Q.Selected(New TField("A", "Impuesto_Precio", "Precio"))
            Q.Selected(New TField("A", "Impuesto_Porc_Original", "Porc_Original"))
            Q.Selected(New TField("A", "Impuesto_Porc_Exoneracion", "Porc_Exoneracion"))

            Q.From(New TFrom("PV_Preventa_Detalle_Impuestos", "A", True))
            Q.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Q.Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.Igual, New TValue(_Cols.TipoDoc_id))
            Q.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            ' Preventa_Id is compared with `_Cols.Factura_Id`, so that field must hold the
            ' preventa number before this call. The same holds for `Cargar_Gasto`, `Cargar_Series`
            ' and `Cargar_Servicio`.
            Q.Where(New TField("A", "Preventa_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Factura_Id))
            If Q.Open Then
                Q.Data.TableName = "Impuestos"
                pDtImpuestos = Q.Data
                Return True
            End If
            Return False
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads the charge (gasto) rows of each detail line into pDtGasto, naming the table "Gasto".
    ''' As with the taxes, the parameter is assigned only when the query opens.
    ''' </summary>
    Private Function Cargar_Gasto(ByRef pDtGasto As DataTable) As Boolean
        Try
            Dim Q As New TQuery(_Transaccion.Conexion)
            Q.Selected(New TField("A", "Emp_Id"))
            Q.Selected(New TField("A", "Suc_Id"))
            Q.Selected(New TField("A", "Preventa_Id"))
            Q.Selected(New TField("A", "Detalle_Id"))
            Q.Selected(New TField("A", "Articulo_Id"))
            Q.Selected(New TField("A", "Gasto_Id"))
            Q.Selected(New TField("A", "Gasto_Valor", "Valor"))
            Q.Selected(New TField("A", "Gasto_Monto", "Monto"))
            Q.Selected(New TField("A", "Gasto_Total", "Total"))

            Q.From(New TFrom("PV_Preventa_Gasto", "A", True))
            Q.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Q.Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.Igual, New TValue(_Cols.TipoDoc_id))
            Q.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            Q.Where(New TField("A", "Preventa_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Factura_Id))
            If Q.Open Then
                Q.Data.TableName = "Gasto" 'Corregido, 's' no esta en el de la Factura '16-10-2017
                pDtGasto = Q.Data
                Return True
            End If
            Return False
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads the serial numbers sold on the preventa that have not been returned (Detalle_Devuelto
    ''' is False), joined to Articulo_Info for the article name. The stored serial comes back as
    ''' Serie_ant. The constant columns Serie (empty), Reinicia (False) and Estado (empty) are added
    ''' so the table already carries those columns. The table is named "Series".
    ''' </summary>
    Private Function Cargar_Series(ByRef pDtSeries As DataTable, ByRef pCargarVencidas As Boolean)
        Try
            Dim SerQuery As New TQuery(_Transaccion.Conexion)
            SerQuery.Selected(New TField("A", "Emp_Id"))
            SerQuery.Selected(New TField("A", "TipoDoc_id"))
            SerQuery.Selected(New TField("A", "Suc_Id"))
            SerQuery.Selected(New TField("A", "Preventa_Id"))
            SerQuery.Selected(New TField("A", "Articulo_Id"))
            SerQuery.Selected(New TField("B", "Articulo_Nombre"))
            SerQuery.Selected(New TField("A", "Detalle_Id"))
            SerQuery.Selected(New TField("A", "Detalle_Serie", "Serie_ant"))
            SerQuery.Selected(New TField("A", "Detalle_Fecha"))
            SerQuery.Selected(New TField("A", "Detalle_DiasGarantia"))
            SerQuery.Selected(New TField("A", "Detalle_Devuelto"))
            SerQuery.Selected(New TField("A", "Detalle_Fecha_Dev"))
            SerQuery.Selected(New TValue("", "Serie"))
            SerQuery.Selected(New TValue(False, "Reinicia"))
            SerQuery.Selected(New TValue("", "Estado"))
            SerQuery.From(New TFrom("PV_Preventa_Detalle_Serie", "A", True))
            SerQuery.From(New TFrom("Articulo_Info", "B", True))
            SerQuery.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            SerQuery.Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.Igual, New TValue(_Cols.TipoDoc_id))
            SerQuery.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            SerQuery.Where(New TField("A", "Preventa_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Factura_Id))
            SerQuery.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            SerQuery.Where(New TField("A", "Articulo_id"), OperadoresFiltros.Igual, New TField("B", "Articulo_id"))
            SerQuery.Where(New TField("A", "Detalle_Devuelto"), OperadoresFiltros.Igual, New TValue(False))

            ' When pCargarVencidas is False, only serials still under warranty are kept: the sale
            ' date plus the warranty days must be later than the current time. For example, a sale
            ' dated the 1st with 30 days of warranty is included until the 31st. When it is True,
            ' this filter is skipped and expired serials are loaded as well.
            If pCargarVencidas = False Then
                SerQuery.Where(New TExpOperation(New TField("A", "Detalle_Fecha"), OperacionExp.Suma, New TField("A", "Detalle_DiasGarantia")), OperadoresFiltros.Mayor, New TValue(Now))
            End If
            If SerQuery.Open Then
                SerQuery.Data.TableName = "Series"
                pDtSeries = SerQuery.Data
                Return True
            End If
            Return False
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads the service lines of the preventa into pDtServicio, with each service's name taken
    ''' from PV_Servicio, and names the table "Servicio". A line is returned only if a PV_Servicio
    ''' row exists for it with the same company and service id.
    ''' </summary>
    Private Function Cargar_Servicio(ByRef pDtServicio As DataTable)
        Try
            Dim SerQuery As New TQuery(_Transaccion.Conexion)
            SerQuery.Selected(New TField("A", "Emp_Id"))
            SerQuery.Selected(New TField("A", "TipoDoc_id"))
            SerQuery.Selected(New TField("A", "Suc_Id"))
            SerQuery.Selected(New TField("A", "Preventa_Id"))
            SerQuery.Selected(New TField("A", "Servicio_Id"))
            SerQuery.Selected(New TField("B", "Servicio_Nombre"))
            SerQuery.Selected(New TField("A", "Detalle_Monto"))
            SerQuery.Selected(New TField("A", "Detalle_Impuesto"))
            SerQuery.Selected(New TField("A", "Detalle_Total"))
            SerQuery.From(New TFrom("PV_Preventa_Detalle_Servicio", "A", True))
            SerQuery.From(New TFrom("PV_Servicio", "B", True))
            SerQuery.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            SerQuery.Where(New TField("A", "Servicio_id"), OperadoresFiltros.Igual, New TField("B", "Servicio_id"))
            SerQuery.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            SerQuery.Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.Igual, New TValue(_Cols.TipoDoc_id))
            SerQuery.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            SerQuery.Where(New TField("A", "Preventa_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Factura_Id))
            If SerQuery.Open Then
                SerQuery.Data.TableName = "Servicio"
                pDtServicio = SerQuery.Data
                Return True
            End If
            Return False
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function


End Class

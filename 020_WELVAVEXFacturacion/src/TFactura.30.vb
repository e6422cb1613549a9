#Region "Información General"

' Nombre:       Tabla Encabezado de la Factura (TFactura)
' Objetivo:     Encargada de ejecutar el CRUD del Encabezado de la Tabla de Facturación
' Creación:   12/05/2005 


#End Region

#Region "Librerias"
Option Strict Off
Option Explicit On

Imports WELVAVEX.AccesoDatos.TStandarQuery
Imports WELVAVEX.AccesoDatos.TStandarForm
Imports WELVAVEX.AccesoDatos.TStandarForm.TSequence
Imports WELVAVEX.AccesoTablas.TAccesoColumnas
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoTablas.ManagerTable
Imports WELVAVEX.Parametros.TAplicacion

Imports WELVAVEX.MENSAJES

#End Region

#Region "TFactura"

Partial Public Class TFactura
    Inherits TManagerTable

#Region "Variables"

#End Region

    ''' <summary>
    ''' Reads the pending-delivery lines of the invoice whose key is currently held in _Cols. It
    ''' returns True and hands back the result through pDtPendiente_Entrega only when the query
    ''' opens. On a failed Open it returns False, leaves the caller's table untouched and does not
    ''' set _MsgError. Unlike the other loaders it takes no history flag, so it always reads the
    ''' Factura_ table and never a Ticket_ table.
    ''' </summary>
    Private Function Cargar_Pendiente_Entrega(ByRef pDtPendiente_Entrega As DataTable)
        Try
            ' The query is built on the connection of the transaction in _Transaccion, so
            ' _Transaccion must already hold an open transaction before any loader here is called.
            Dim objSql As New AccesoDatos.TQuery(_Transaccion.Conexion)
            'TFactura.Cargar_Pendiente_Entrega: Se cargan los articulos pendientes de entrega que tenia la factura
            objSql.Selected(New AccesoDatos.TField("A", "Emp_Id"))
            ' Besides the five invoice key columns, each row carries the article with its ordered
            ' quantity, delivered quantity and home-delivery value, so a caller can work out what
            ' is still to be delivered per article.
            objSql.Selected(New AccesoDatos.TField("A", "TipoDoc_id"))
            objSql.Selected(New AccesoDatos.TField("A", "Suc_Id"))
            objSql.Selected(New AccesoDatos.TField("A", "Caja_Id"))
            objSql.Selected(New AccesoDatos.TField("A", "Factura_Id"))
            objSql.Selected(New AccesoDatos.TField("A", "Articulo_id"))
            objSql.Selected(New AccesoDatos.TField("A", "Detalle_Cantidad"))
            objSql.Selected(New AccesoDatos.TField("A", "Detalle_Entregado"))
            objSql.Selected(New AccesoDatos.TField("A", "Detalle_Domicilio"))
            objSql.From(New AccesoDatos.TFrom("Factura_Detalle_Pendiente_Entrega", "A", True))

            ' Five equality filters on the key values read from _Cols: company, document type,
            ' branch, till and invoice number. _Cols must be filled with the target invoice's key
            ' before the call. For example, Emp_Id 1, TipoDoc_id 2, Suc_Id 3, Caja_Id 4 and
            ' Factura_Id 150 bring back only rows stored under exactly that combination.
            objSql.Where(New AccesoDatos.TField("A", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Emp_Id))
            objSql.Where(New AccesoDatos.TField("A", "TipoDoc_id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.TipoDoc_id))
            objSql.Where(New AccesoDatos.TField("A", "Suc_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Suc_Id))
            objSql.Where(New AccesoDatos.TField("A", "Caja_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Caja_Id))
            objSql.Where(New AccesoDatos.TField("A", "Factura_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Factura_Id))

            ' Open decides the outcome. When it succeeds the result table is renamed and then
            ' handed to the caller, so the caller receives the same DataTable under its new name.
            If objSql.Open Then
                ' Each loader gives its table its own name: Pendiente_Entrega, Servicio_Impuesto,
                ' Descuentos, Descuento_Notas, Encabezado and Promociones. These names are how
                ' callers tell the tables apart, so changing one means changing every place that
                ' looks it up by that name.
                objSql.Data.TableName = "Pendiente_Entrega"
                pDtPendiente_Entrega = objSql.Data
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            ' Exceptions are not rethrown. The message is kept in _MsgError and the caller sees
            ' only False, so callers must read _MsgError to find out why a load failed.
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads the tax lines applied to services on the current invoice. It returns True and the
    ''' table through pDtServicio_Impuesto when Open succeeds, and False otherwise.
    ''' </summary>
    Private Function Cargar_Servicio_Impuesto(ByVal pBuscar_Histo As Boolean, ByRef pDtServicio_Impuesto As DataTable)
        Try
            Dim objsql As New AccesoDatos.TQuery(_Transaccion.Conexion)

            ' Each row repeats the five invoice key columns, then identifies the service and tax
            ' and gives the tax percentage and amount.
            objsql.Selected(New AccesoDatos.TField("A", "Emp_Id"))
            objsql.Selected(New AccesoDatos.TField("A", "TipoDoc_id"))
            objsql.Selected(New AccesoDatos.TField("A", "Suc_Id"))
            objsql.Selected(New AccesoDatos.TField("A", "Caja_Id"))

            objsql.Selected(New AccesoDatos.TField("A", "Factura_Id"))
            objsql.Selected(New AccesoDatos.TField("A", "Servicio_id"))
            objsql.Selected(New AccesoDatos.TField("A", "Impuesto_Id"))

            objsql.Selected(New AccesoDatos.TField("A", "Impuesto_Porc"))
            objsql.Selected(New AccesoDatos.TField("A", "Impuesto_Monto"))

            ' pBuscar_Histo chooses the source. True reads the Factura_ table and False reads the
            ' Ticket_ table. The columns and filters are the same either way, so both tables must
            ' share this layout.
            If pBuscar_Histo Then
                objsql.From(New AccesoDatos.TFrom("Factura_Detalle_Servicio_Impuesto", "A", True))
            Else
                objsql.From(New AccesoDatos.TFrom("Ticket_Detalle_Servicio_Impuesto", "A", True))
            End If


            ' The same five-key equality filter as in the other loaders, so _Cols must already
            ' identify the invoice.
            objsql.Where(New AccesoDatos.TField("A", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Emp_Id))
            objsql.Where(New AccesoDatos.TField("A", "TipoDoc_id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.TipoDoc_id))
            objsql.Where(New AccesoDatos.TField("A", "Suc_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Suc_Id))
            objsql.Where(New AccesoDatos.TField("A", "Caja_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Caja_Id))

            objsql.Where(New AccesoDatos.TField("A", "Factura_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Factura_Id))

            ' On success the table is named Servicio_Impuesto before it is handed back. On a
            ' failed Open the ByRef argument keeps whatever it held before.
            If objsql.Open Then
                objsql.Data.TableName = "Servicio_Impuesto"
                pDtServicio_Impuesto = objsql.Data
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            ' The error text goes into _MsgError and is not rethrown, matching the other loaders.
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Loads the discounts applied to each detail line of the current invoice. With pBuscar_Histo
    ''' True it reads Factura_Detalle_Descuento, and with False it reads Ticket_Detalle_Descuento.
    ''' It returns True and the table through pDtDescuentos only when Open succeeds.
    ''' </summary>
    Private Function Cargar_Descuentos(ByVal pBuscar_Histo As Boolean, ByRef pDtDescuentos As DataTable) As Boolean
        Try
            Dim objsql As New AccesoDatos.TQuery(_Transaccion.Conexion)

            objsql.Selected(New AccesoDatos.TField("A", "Emp_Id"))
            objsql.Selected(New AccesoDatos.TField("A", "TipoDoc_id"))
            objsql.Selected(New AccesoDatos.TField("A", "Suc_Id"))
            objsql.Selected(New AccesoDatos.TField("A", "Caja_Id"))

            objsql.Selected(New AccesoDatos.TField("A", "Factura_Id"))
            ' Detalle_Id and Articulo_Id tie each discount to one detail line. A line with several
            ' discounts yields several rows with the same Detalle_Id.
            objsql.Selected(New AccesoDatos.TField("A", "Detalle_Id"))
            objsql.Selected(New AccesoDatos.TField("A", "Articulo_Id"))

            objsql.Selected(New AccesoDatos.TField("A", "Descuento_Id"))
            ' These four columns are selected with a second name as the third argument: Nombre,
            ' Monto, Porcentaje and Origen. Cargar_Descuento_Notas uses the exact same field list
            ' and names, so the two tables have the same shape. Any column change here should be
            ' made there as well.
            objsql.Selected(New AccesoDatos.TField("A", "Descuento_Nombre", "Nombre"))
            objsql.Selected(New AccesoDatos.TField("A", "Descuento_Monto", "Monto"))
            objsql.Selected(New AccesoDatos.TField("A", "Descuento_Porcentaje", "Porcentaje"))
            objsql.Selected(New AccesoDatos.TField("A", "Descuento_Origen", "Origen"))

            ' pBuscar_Histo switches between the Factura_ and Ticket_ discount tables. Nothing
            ' else in the query changes.
            If pBuscar_Histo Then
                objsql.From(New AccesoDatos.TFrom("Factura_Detalle_Descuento", "A", True))
            Else
                objsql.From(New AccesoDatos.TFrom("Ticket_Detalle_Descuento", "A", True))
            End If

            ' The rows are restricted to the invoice whose five key values are set in _Cols.
            objsql.Where(New AccesoDatos.TField("A", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Emp_Id))
            objsql.Where(New AccesoDatos.TField("A", "TipoDoc_id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.TipoDoc_id))
            objsql.Where(New AccesoDatos.TField("A", "Suc_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Suc_Id))
            objsql.Where(New AccesoDatos.TField("A", "Caja_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Caja_Id))

            objsql.Where(New AccesoDatos.TField("A", "Factura_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Factura_Id))

            ' When Open succeeds the table is named Descuentos, which keeps it apart from the
            ' Descuento_Notas table that has the same columns.
            If objsql.Open Then
                objsql.Data.TableName = "Descuentos"
                pDtDescuentos = objsql.Data
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            ' Failures are turned into False, with the exception message kept in _MsgError.
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads the note-type discounts per detail line of the current invoice. It selects and filters
    ''' exactly like Cargar_Descuentos but reads from the _Nota tables. It returns True and the
    ''' table through pDtDescuento_Notas only when Open succeeds.
    ''' </summary>
    Private Function Cargar_Descuento_Notas(ByVal pBuscar_Histo As Boolean, ByRef pDtDescuento_Notas As DataTable) As Boolean
        Try
            Dim objsql As New AccesoDatos.TQuery(_Transaccion.Conexion)

            objsql.Selected(New AccesoDatos.TField("A", "Emp_Id"))
            objsql.Selected(New AccesoDatos.TField("A", "TipoDoc_id"))
            objsql.Selected(New AccesoDatos.TField("A", "Suc_Id"))
            objsql.Selected(New AccesoDatos.TField("A", "Caja_Id"))

            objsql.Selected(New AccesoDatos.TField("A", "Factura_Id"))
            objsql.Selected(New AccesoDatos.TField("A", "Detalle_Id"))
            objsql.Selected(New AccesoDatos.TField("A", "Articulo_Id"))

            ' The discount columns use the same second names as in Cargar_Descuentos, so code
            ' written for one table's columns also works on the other.
            objsql.Selected(New AccesoDatos.TField("A", "Descuento_Id"))
            objsql.Selected(New AccesoDatos.TField("A", "Descuento_Nombre", "Nombre"))
            objsql.Selected(New AccesoDatos.TField("A", "Descuento_Monto", "Monto"))
            objsql.Selected(New AccesoDatos.TField("A", "Descuento_Porcentaje", "Porcentaje"))
            objsql.Selected(New AccesoDatos.TField("A", "Descuento_Origen", "Origen"))

            ' True reads Factura_Detalle_Descuento_Nota and False reads
            ' Ticket_Detalle_Descuento_Nota.
            If pBuscar_Histo Then
                objsql.From(New AccesoDatos.TFrom("Factura_Detalle_Descuento_Nota", "A", True))
            Else
                objsql.From(New AccesoDatos.TFrom("Ticket_Detalle_Descuento_Nota", "A", True))
            End If


            ' The same five-key equality filter taken from _Cols.
            objsql.Where(New AccesoDatos.TField("A", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Emp_Id))
            objsql.Where(New AccesoDatos.TField("A", "TipoDoc_id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.TipoDoc_id))
            objsql.Where(New AccesoDatos.TField("A", "Suc_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Suc_Id))
            objsql.Where(New AccesoDatos.TField("A", "Caja_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Caja_Id))

            objsql.Where(New AccesoDatos.TField("A", "Factura_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Factura_Id))

            If objsql.Open Then
                ' The name Descuento_Notas sets this result apart from the Descuentos table, whose
                ' columns are identical.
                objsql.Data.TableName = "Descuento_Notas"
                pDtDescuento_Notas = objsql.Data
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            ' The exception message is stored in _MsgError and the method returns False.
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads the header row of the current invoice: its references, dates, amounts and a breakdown
    ''' of amounts by payment type. It returns True and the table through pDtEncabezado when Open
    ''' succeeds, and False when Open fails or an exception is caught.
    ''' </summary>
    Private Function Cargar_Encabezado(ByVal pBuscar_Histo As Boolean, ByRef pDtEncabezado As DataTable) As Boolean
        Try
            Dim objSql As New AccesoDatos.TQuery(_Transaccion.Conexion)
            ' TFactura.Cargar_Encabezado(): Se obtienen los datos del Encabezado de la Factura
            objSql.Selected(New AccesoDatos.TField("Emp_Id"))
            ' Unlike the detail loaders, this query uses no table alias. Fields and filters are
            ' named by column alone, and the source is passed to TFrom without an alias.
            objSql.Selected(New AccesoDatos.TField("TipoDoc_id"))
            objSql.Selected(New AccesoDatos.TField("Suc_Id"))
            objSql.Selected(New AccesoDatos.TField("Caja_Id"))
            objSql.Selected(New AccesoDatos.TField("Factura_Id"))
            ' After the five key columns come the header's references, such as type, sub-document,
            ' warehouse, customer, user, seller, closing, entry and pre-invoice. These are
            ' followed by the money totals and the Factura_FP_ amounts split by payment type.
            objSql.Selected(New AccesoDatos.TField("Tipo_Id"))
            objSql.Selected(New AccesoDatos.TField("SubDoc_id"))
            objSql.Selected(New AccesoDatos.TField("Bodega_Id"))
            objSql.Selected(New AccesoDatos.TField("Cliente_Id"))
            objSql.Selected(New AccesoDatos.TField("Afiliado_Id"))
            objSql.Selected(New AccesoDatos.TField("CF_Tarjeta_Id"))
            objSql.Selected(New AccesoDatos.TField("Operacion_id"))
            objSql.Selected(New AccesoDatos.TField("Cierre_id"))
            objSql.Selected(New AccesoDatos.TField("Usuario_Id"))
            objSql.Selected(New AccesoDatos.TField("Vendedor_Id"))
            objSql.Selected(New AccesoDatos.TField("Factura_Fecha"))
            objSql.Selected(New AccesoDatos.TField("Factura_Articulos"))
            objSql.Selected(New AccesoDatos.TField("Factura_Cliente"))
            objSql.Selected(New AccesoDatos.TField("Factura_Puntos"))
            objSql.Selected(New AccesoDatos.TField("Factura_Costo"))
            objSql.Selected(New AccesoDatos.TField("Factura_Exento"))
            objSql.Selected(New AccesoDatos.TField("Factura_Exento_Bruto"))
            objSql.Selected(New AccesoDatos.TField("Factura_Gravado"))
            objSql.Selected(New AccesoDatos.TField("Factura_Gravado_Bruto"))
            objSql.Selected(New AccesoDatos.TField("Factura_Subtotal"))
            objSql.Selected(New AccesoDatos.TField("Factura_Descuento"))
            objSql.Selected(New AccesoDatos.TField("Factura_Descuento_Exento"))
            objSql.Selected(New AccesoDatos.TField("Factura_Descuento_Gravado"))
            objSql.Selected(New AccesoDatos.TField("Factura_Impuesto"))
            objSql.Selected(New AccesoDatos.TField("Factura_Gasto"))
            objSql.Selected(New AccesoDatos.TField("Factura_Total_Sin_Redondeo"))
            objSql.Selected(New AccesoDatos.TField("Factura_Redondeo"))
            objSql.Selected(New AccesoDatos.TField("Factura_Total"))
            objSql.Selected(New AccesoDatos.TField("Factura_Saldo"))
            objSql.Selected(New AccesoDatos.TField("Factura_Porc_Desc_Global"))
            objSql.Selected(New AccesoDatos.TField("Factura_AcumMonedero"))
            objSql.Selected(New AccesoDatos.TField("MonederoTarj_id"))
            objSql.Selected(New AccesoDatos.TField("Factura_OnLine"))
            objSql.Selected(New AccesoDatos.TField("Factura_FP_Efectivo"))
            objSql.Selected(New AccesoDatos.TField("Factura_FP_Tarjeta"))
            objSql.Selected(New AccesoDatos.TField("Factura_FP_Cheque"))
            objSql.Selected(New AccesoDatos.TField("Factura_FP_Monedero"))
            objSql.Selected(New AccesoDatos.TField("Factura_FP_NotaCredito"))
            objSql.Selected(New AccesoDatos.TField("Factura_FP_Cupon"))
            objSql.Selected(New AccesoDatos.TField("Factura_FP_Puntos"))
            objSql.Selected(New AccesoDatos.TField("Factura_FP_Apartado"))
            objSql.Selected(New AccesoDatos.TField("Factura_FP_CoPago"))
            objSql.Selected(New AccesoDatos.TField("Factura_Costo_Dolar"))
            objSql.Selected(New AccesoDatos.TField("Factura_Cedi"))
            objSql.Selected(New AccesoDatos.TField("PreFactura_id"))
            objSql.Selected(New AccesoDatos.TField("Factura_Servicios"))
            objSql.Selected(New AccesoDatos.TField("Factura_Costo_Bonificacion"))
            objSql.Selected(New AccesoDatos.TField("Asiento_id"))
            objSql.Selected(New AccesoDatos.TField("Factura_Apartado_Id"))
            objSql.Selected(New AccesoDatos.TField("Factura_Cambio_Efectivo"))
            objSql.Selected(New AccesoDatos.TField("Factura_Numero_CAI"))

            ' pBuscar_Histo chooses between Factura_Encabezado for True and Ticket_Encabezado for
            ' False. Both are read with the same column list, so a column added here must exist in
            ' both tables.
            If pBuscar_Histo Then
                objSql.From(New AccesoDatos.TFrom("Factura_Encabezado", True))
            Else
                objSql.From(New AccesoDatos.TFrom("Ticket_Encabezado", True))
            End If

            ' The five equality filters come from _Cols, so the query returns only the header rows
            ' stored under that invoice key.
            objSql.Where(New AccesoDatos.TField("Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Emp_Id))
            objSql.Where(New AccesoDatos.TField("TipoDoc_id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.TipoDoc_id))
            objSql.Where(New AccesoDatos.TField("Suc_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Suc_Id))
            objSql.Where(New AccesoDatos.TField("Caja_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Caja_Id))
            objSql.Where(New AccesoDatos.TField("Factura_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Factura_Id))
            If objSql.Open Then
                ' The result is named Encabezado before being handed to the caller through
                ' pDtEncabezado.
                objSql.Data.TableName = "Encabezado"
                pDtEncabezado = objSql.Data
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            ' Exceptions are swallowed into _MsgError and reported as False.
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads the promotions applied to detail lines of the current invoice. The result comes back
    ''' through the parameter named pDtEncabezado, which here receives the promotions table, not a
    ''' header. It returns True on a successful Open and False otherwise.
    ''' </summary>
    Private Function Cargar_Promociones(ByVal pBuscar_Histo As Boolean, ByRef pDtEncabezado As DataTable) As Boolean
        Try
            Dim objSql As New AccesoDatos.TQuery(_Transaccion.Conexion)
            objSql.Selected(New AccesoDatos.TField("Emp_Id"))
            objSql.Selected(New AccesoDatos.TField("TipoDoc_id"))
            objSql.Selected(New AccesoDatos.TField("Suc_Id"))
            objSql.Selected(New AccesoDatos.TField("Caja_Id"))
            objSql.Selected(New AccesoDatos.TField("Factura_Id"))
            objSql.Selected(New AccesoDatos.TField("Detalle_Id"))
            objSql.Selected(New AccesoDatos.TField("Articulo_Id"))
            ' Each row ties a promotion's type, id, name and price to one detail line and article
            ' of the invoice.
            objSql.Selected(New AccesoDatos.TField("Promocion_Tipo"))
            objSql.Selected(New AccesoDatos.TField("Promocion_Id"))
            objSql.Selected(New AccesoDatos.TField("Promocion_Nombre"))
            objSql.Selected(New AccesoDatos.TField("Promocion_Precio"))

            ' True reads Factura_Detalle_Promocion and False reads Ticket_Detalle_Promocion, with
            ' no alias, as in Cargar_Encabezado.
            If pBuscar_Histo Then
                objSql.From(New AccesoDatos.TFrom("Factura_Detalle_Promocion", True))
            Else
                objSql.From(New AccesoDatos.TFrom("Ticket_Detalle_Promocion", True))
            End If


            ' The invoice is selected by the same five key values held in _Cols.
            objSql.Where(New AccesoDatos.TField("Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Emp_Id))
            objSql.Where(New AccesoDatos.TField("TipoDoc_id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.TipoDoc_id))
            objSql.Where(New AccesoDatos.TField("Suc_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Suc_Id))
            objSql.Where(New AccesoDatos.TField("Caja_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Caja_Id))
            objSql.Where(New AccesoDatos.TField("Factura_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Factura_Id))
            If objSql.Open Then
                ' The table is named Promociones, so it is told apart by this name and not by the
                ' parameter it came through.
                objSql.Data.TableName = "Promociones"
                pDtEncabezado = objSql.Data
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            ' As in every loader here, the exception message is stored in _MsgError and False is
            ' returned.
            _MsgError = ex.Message
            Return False
        End Try
    End Function

End Class
#End Region

' Loads the stored detail of one invoice or ticket, picked by the company, document type, branch,
' register and invoice ids already held in _Cols, so those fields must be set before any of these
' methods runs. Every query is built with TQuery on the current transaction's connection and
' filters on the same five keys, except the price-list lookup, which keys on the customer.
' Consulta_Detalle puts its rows in a new DataSet on _Cols.Detalle. The tax, serial and service
' loaders return a named DataTable through a ByRef parameter, reading the Factura_ tables when
' pBuscar_Histo is true and the Ticket_ tables otherwise. A caught exception always ends in False
' with its message in _MsgError.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.SIFMensajes
Imports WELVAVEX.SIFConstantes
Imports WELVAVEX.ComercialConstantes
Imports WELVAVEX.Catalogos
Imports WELVAVEX.Inventario
Imports WELVAVEX.ContabilidadConstantes
Imports WELVAVEX.ConfiguracionConstantes
Imports WELVAVEX.SeguridadConstantes
Imports WELVAVEX.FacturacionConstantes
Imports WELVAVEX.FacturacionMensajes
Imports WELVAVEX.FACTURACIONELECTRONICA
Imports ldIntConta = WELVAVEX.InterfazConta.Constantes
Imports WELVAVEX.ContaMensajes

Partial Public Class TFactura
    Inherits TManagerTable

    ''' <summary>
    ''' Reads every detail line of the document from the table the caller names in pTabla, adding
    ''' five computed columns that split each line into exempt and taxed amounts and prices with
    ''' tax. On failure it logs through Save_Msg as well as setting _MsgError.
    ''' </summary>
    Private Function Consulta_Detalle(ByVal pTabla As String) As Boolean
        Try
            ' Exempt total per line: price times quantity when the tax amount is zero or negative,
            ' otherwise 0. For example, price 10, quantity 3 and tax 0 give 30, but tax 1.3 gives
            ' 0.
            Dim _Total_Exento As New TCase(Nothing, New TValue(0), "Detalle_Total_Exento")
            _Total_Exento.AddWhen(New TField("A", "Detalle_Impuesto_Monto"), OperadoresFiltros.MenorOIgual, New TValue(0), New TExpOperation(New TField("A", "Detalle_Precio_Unitario"), OperacionExp.Mult, New TField("A", "Detalle_Cantidad")))

            ' Taxed total is the complement of the exempt total: a line with price 10, quantity 3
            ' and tax 1.3 gives 30 here and 0 in Detalle_Total_Exento. So for any line at most one
            ' of the two is nonzero.
            Dim _Total_Gravado As New TCase(Nothing, New TValue(0), "Detalle_Total_Gravado")
            _Total_Gravado.AddWhen(New TField("A", "Detalle_Impuesto_Monto"), OperadoresFiltros.Mayor, New TValue(0), New TExpOperation(New TField("A", "Detalle_Precio_Unitario"), OperacionExp.Mult, New TField("A", "Detalle_Cantidad")))

            ' Per-unit price after discount, with the discount amount subtracted directly and not
            ' multiplied by quantity. For example, price 10 and discount 1.5 give 8.5.
            Dim PrecioDescuento As New TExpOperation(New TField("A", "Detalle_Precio_Unitario"), OperacionExp.Resta, New TField("A", "Detalle_Descuento_Monto"), "DETALLE_PRECIO_UNIT_DESC")

            ' Unit price with tax, adding the tax amount as a per-unit value. Price 10 with tax
            ' 1.3 gives 11.3, and an untaxed line just returns its price of 10.
            Dim PrecioUnitarioIva As New TCase(Nothing, New TValue(0), "DETALLE_PRECIO_UNIT_IVA")
            PrecioUnitarioIva.AddWhen(New TField("A", "Detalle_Impuesto_Monto"), OperadoresFiltros.Mayor, New TValue(0), New TExpOperation(New TField("A", "Detalle_Precio_Unitario"), OperacionExp.Suma, New TField("A", "Detalle_Impuesto_Monto")))
            PrecioUnitarioIva.AddWhen(New TField("A", "Detalle_Impuesto_Monto"), OperadoresFiltros.MenorOIgual, New TValue(0), New TField("A", "Detalle_Precio_Unitario"))

            ' Taxed total including tax: (price + tax) × quantity, so 10, 1.3 and 3 give 33.9.
            ' Unlike DETALLE_PRECIO_UNIT_IVA, untaxed lines get 0 here.
            Dim TotalGravadoIva As New TCase(Nothing, New TValue(0), "DETALLE_TOTAL_GRAV_IVA")
            TotalGravadoIva.AddWhen(New TField("A", "Detalle_Impuesto_Monto"), OperadoresFiltros.Mayor, New TValue(0), New TExpOperation(New TExpOperation(New TField("A", "Detalle_Precio_Unitario"), OperacionExp.Suma, New TField("A", "Detalle_Impuesto_Monto")), OperacionExp.Mult, New TField("A", "Detalle_Cantidad")))

            ' Runs on the transaction's connection, so it sees rows written earlier in the same
            ' transaction.
            Dim cmd As New TQuery(_Transaccion.Conexion)
            cmd.Selected(New TField("A", "Emp_Id"))
            cmd.Selected(New TField("A", "TipoDoc_id"))
            cmd.Selected(New TField("A", "Suc_Id"))
            cmd.Selected(New TField("A", "Caja_Id"))
            cmd.Selected(New TField("A", "Factura_Id"))
            cmd.Selected(New TField("A", "Detalle_Id"))
            cmd.Selected(New TField("A", "Articulo_Id"))
            ' The line's stored article name is exposed under the alias Articulo_Nombre, which is
            ' the column name consumers of _Cols.Detalle read. The sort below still uses the
            ' underlying column.
            cmd.Selected(New TField("A", "Detalle_Articulo_Nombre", "Articulo_Nombre"))
            cmd.Selected(New TField("A", "Bodega_Id"))
            cmd.Selected(New TField("A", "Detalle_Fecha"))
            cmd.Selected(New TField("A", "Detalle_Cantidad"))
            cmd.Selected(New TField("A", "Detalle_Saldo"))
            cmd.Selected(New TField("A", "Detalle_Costo_Unitario"))
            cmd.Selected(New TField("A", "Detalle_Precio_Unitario"))
            cmd.Selected(New TField("A", "Detalle_Descuento_Monto"))
            cmd.Selected(New TField("A", "Detalle_Descuento_Porc"))
            cmd.Selected(New TField("A", "Detalle_Impuesto_Monto"))
            cmd.Selected(New TField("A", "Detalle_Impuesto_Porc"))
            cmd.Selected(New TField("A", "Detalle_Gasto_Monto"))
            cmd.Selected(New TField("A", "Detalle_Puntaje"))
            cmd.Selected(New TField("A", "Detalle_Total"))
            cmd.Selected(_Total_Exento)
            cmd.Selected(_Total_Gravado)
            cmd.Selected(PrecioDescuento)
            cmd.Selected(PrecioUnitarioIva)
            cmd.Selected(TotalGravadoIva)
            cmd.Selected(New TField("A", "Detalle_AcumMonedero"))
            cmd.Selected(New TField("A", "Detalle_PorcMonedero"))
            cmd.Selected(New TField("A", "Detalle_Regalo"))
            cmd.Selected(New TField("A", "Detalle_Porc_Precio_Sug"))
            cmd.Selected(New TField("A", "Detalle_Factor_Unidades"))
            cmd.Selected(New TField("A", "Detalle_Unidad_Simbolo"))
            cmd.Selected(New TField("A", "Detalle_Peso_Total"))
            cmd.From(New TFrom(pTabla, "A", True))
            ' These five equalities together identify a single document.
            cmd.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            cmd.Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.Igual, New TValue(_Cols.TipoDoc_id))
            cmd.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            cmd.Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
            cmd.Where(New TField("A", "Factura_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Factura_Id))
            cmd.OrdenBy(New TField("A", "Detalle_Articulo_Nombre"), TipoOrden.Ascendente)

            ' Each successful call replaces _Cols.Detalle with a fresh DataSet holding only this
            ' result table, dropping any detail loaded before. An empty result still returns True.
            If cmd.Open Then
                _Cols.Detalle = New DataSet
                _Cols.Detalle.Tables.Add(cmd.Data)
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, cmd.MSG_Error, "Consulta_Detalle")
                _MsgError = cmd.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Finds the price list assigned to _Cols.Cliente_Id by joining the list header and
    ''' list-customer tables on company and list id. List 0 is excluded by the ListaP_Id &gt; 0
    ''' filter.
    ''' </summary>
    Private Function Determinar_Lista_Precios() As Boolean
        Try
            ' Reset first, so any failure or missing assignment leaves _ListaPrecios at 0.
            _ListaPrecios = 0
            Dim cmd As New TQuery(_Transaccion.Conexion)
            cmd.Selected(New TField("E", "ListaP_Id"))
            cmd.From(New TFrom("PV_Lista_Precios_Encabezado", "E", True))
            cmd.From(New TFrom("PV_Lista_Precios_Clientes", "C", True))
            cmd.Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            cmd.Where(New TField("E", "ListaP_Id"), OperadoresFiltros.Mayor, New TValue(0))
            cmd.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("E", "Emp_Id"))
            cmd.Where(New TField("C", "ListaP_Id"), OperadoresFiltros.Igual, New TField("E", "ListaP_Id"))
            cmd.Where(New TField("C", "Cliente_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Cliente_Id))
            If cmd.Open Then
                ' _Eof is set only on this branch and the one below. It tells "customer has no
                ' list" (True) from "list found" (False), while query errors leave it unchanged.
                If cmd.RowCount > 0 Then
                    _Eof = False
                    ' Only the first row is used, and the query has no ordering, so if a customer
                    ' is on several lists the database's row order decides. DataTable column
                    ' lookup is case-insensitive, so "ListaP_id" matches the selected ListaP_Id.
                    _ListaPrecios = cmd.Data.Rows(0).Item("ListaP_id")
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    Return False
                End If
            Else
                _MsgError = cmd.MSG_Error
                Return False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads the per-line tax rows of the document, renaming the rate, quantity, price, original
    ''' rate and exemption rate columns to short names. The result comes back in pDtImpuestos as a
    ''' table named "Impuestos", and an empty result still counts as success. TipoDoc_id is filtered
    ''' on but not returned.
    ''' </summary>
    Private Function Cargar_Impuestos(ByVal pBuscar_Histo As Boolean, ByRef pDtImpuestos As DataTable) As Boolean
        Try
            Dim cmd As New TQuery(_Transaccion.Conexion)
            cmd.Selected(New TField("A", "Emp_Id"))
            cmd.Selected(New TField("A", "Suc_Id"))
            cmd.Selected(New TField("A", "Caja_Id"))
            cmd.Selected(New TField("A", "Factura_Id"))
            cmd.Selected(New TField("A", "Detalle_Id"))
            cmd.Selected(New TField("A", "Articulo_Id"))
            cmd.Selected(New TField("A", "Impuesto_Id"))
            cmd.Selected(New TField("A", "Impuesto_Porc", "Porc"))
            cmd.Selected(New TField("A", "Impuesto_Cant", "Cant"))
            cmd.Selected(New TField("A", "Impuesto_Precio", "Precio"))
            cmd.Selected(New TField("A", "Impuesto_Porc_Original", "Porc_Original"))
            cmd.Selected(New TField("A", "Impuesto_Porc_Exoneracion", "Porc_Exoneracion"))
            ' pBuscar_Histo chooses between the invoice history tables and the ticket tables. The
            ' same switch is used in the serial and service loaders.
            If pBuscar_Histo Then
                cmd.From(New TFrom("Factura_Detalle_Impuestos", "A", True))
            Else
                cmd.From(New TFrom("Ticket_Detalle_Impuestos", "A", True))
            End If
            cmd.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            cmd.Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.Igual, New TValue(_Cols.TipoDoc_id))
            cmd.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            cmd.Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
            cmd.Where(New TField("A", "Factura_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Factura_Id))
            If cmd.Open Then
                cmd.Data.TableName = "Impuestos"
                pDtImpuestos = cmd.Data
                Return True
            Else
                _MsgError = cmd.MSG_Error
                Return False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads the serial numbers recorded on the document's lines that have not been returned,
    ''' joined to Articulo_Info for the article name. The result comes back in pDtSeries as table
    ''' "Series". The function has no As clause, so its Boolean result is returned as Object, and
    ''' pCargarVencidas is only read.
    ''' </summary>
    Private Function Cargar_Series(ByVal pBuscar_Histo As Boolean, ByRef pDtSeries As DataTable, ByRef pCargarVencidas As Boolean)
        Try
            Dim cmd As New TQuery(_Transaccion.Conexion)
            cmd.Selected(New TField("A", "Emp_Id"))
            cmd.Selected(New TField("A", "TipoDoc_id"))
            cmd.Selected(New TField("A", "Suc_Id"))
            cmd.Selected(New TField("A", "Caja_Id"))
            cmd.Selected(New TField("A", "Factura_Id"))
            cmd.Selected(New TField("A", "Articulo_Id"))
            cmd.Selected(New TField("B", "Articulo_Nombre"))
            cmd.Selected(New TField("A", "Detalle_Id"))
            ' The stored serial is exposed as Serie_ant, while Serie, Reinicia and Estado below
            ' are constant columns ("" , False, "") that exist so the returned table already has
            ' them for the caller to fill.
            cmd.Selected(New TField("A", "Detalle_Serie", "Serie_ant"))
            cmd.Selected(New TField("A", "Detalle_Fecha"))
            cmd.Selected(New TField("A", "Detalle_DiasGarantia"))
            cmd.Selected(New TField("A", "Detalle_Devuelto"))
            cmd.Selected(New TField("A", "Detalle_Fecha_Dev"))
            cmd.Selected(New TValue("", "Serie"))
            cmd.Selected(New TValue(False, "Reinicia"))
            cmd.Selected(New TValue("", "Estado"))

            If pBuscar_Histo Then
                cmd.From(New TFrom("Factura_Detalle_Serie", "A", True))
            Else
                cmd.From(New TFrom("Ticket_Detalle_Serie", "A", True))
            End If
            cmd.From(New TFrom("Articulo_Info", "B", True))
            cmd.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            cmd.Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.Igual, New TValue(_Cols.TipoDoc_id))
            cmd.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            cmd.Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
            cmd.Where(New TField("A", "Factura_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Factura_Id))
            cmd.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            cmd.Where(New TField("A", "Articulo_id"), OperadoresFiltros.Igual, New TField("B", "Articulo_id"))
            ' Lines marked as returned are never loaded.
            cmd.Where(New TField("A", "Detalle_Devuelto"), OperadoresFiltros.Igual, New TValue(False))

            ' Unless expired warranties are requested, only serials whose sale date plus warranty
            ' days falls after the local clock's Now are kept. This relies on the database adding
            ' a day count to a date. A serial sold 30 days ago with 90 warranty days is kept, and
            ' one with 20 warranty days is dropped.
            If pCargarVencidas = False Then
                cmd.Where(New TExpOperation(New TField("A", "Detalle_Fecha"), OperacionExp.Suma, New TField("A", "Detalle_DiasGarantia")), OperadoresFiltros.Mayor, New TValue(Now))
            End If

            ' On a failed Open this branch returns False without writing _MsgError, so the caller
            ' sees whatever message was there before.
            If cmd.Open Then
                cmd.Data.TableName = "Series"
                pDtSeries = cmd.Data
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads the document's service lines (amount, tax, total and balance per service) into
    ''' pDtServicio as table "Servicios". Like Cargar_Series it has no As clause and returns its
    ''' Boolean as Object.
    ''' </summary>
    Private Function Cargar_Servicios(ByVal pBuscar_Histo As Boolean, ByRef pDtServicio As DataTable)
        Try
            Dim cmd As New TQuery(_Transaccion.Conexion)
            cmd.Selected(New TField("A", "Emp_Id"))
            cmd.Selected(New TField("A", "TipoDoc_id"))
            cmd.Selected(New TField("A", "Suc_Id"))
            cmd.Selected(New TField("A", "Caja_Id"))
            cmd.Selected(New TField("A", "Factura_Id"))
            cmd.Selected(New TField("A", "Servicio_id"))
            cmd.Selected(New TField("A", "Detalle_Monto"))
            cmd.Selected(New TField("A", "Detalle_Impuesto"))
            cmd.Selected(New TField("A", "Detalle_Total"))
            cmd.Selected(New TField("A", "Detalle_Saldo"))
            If pBuscar_Histo Then
                cmd.From(New TFrom("Factura_Detalle_Servicio", "A", True))
            Else
                cmd.From(New TFrom("Ticket_Detalle_Servicio", "A", True))
            End If
            cmd.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            cmd.Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.Igual, New TValue(_Cols.TipoDoc_id))
            cmd.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            cmd.Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
            cmd.Where(New TField("A", "Factura_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Factura_Id))

            ' Success includes an empty table. A failed Open returns False without changing
            ' _MsgError.
            If cmd.Open Then
                cmd.Data.TableName = "Servicios"
                pDtServicio = cmd.Data
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

End Class

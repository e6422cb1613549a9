' Lists card payments recorded at cash registers, taken from both invoice payments and ticket
' payments, for one company, a set of branches and a date range. Generar_Query discards any single
' query or stored procedure, empties _Datos, and builds two queries with matching columns on the
' transaction's connection. Both queries go into the inherited _Union in that order. LlenarDataSet
' passes the combined result through GenerarEncabezado and stores the returned copy in _Datos.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas


Public Class TRepVentas_Tarjeta_Caja
    Inherits TReporteBase

    Public Sub New(ByVal pParamRep As TParamRep)
        MyBase.new(pParamRep, "DsReportes")
    End Sub

    ''' <summary>
    ''' Setting _Query and _Store_Procedure to Nothing leaves _Union as the only source of this
    ''' report's rows.
    ''' </summary>
    Protected Overrides Sub Generar_Query()

        _Query = Nothing
        _Store_Procedure = Nothing

        Dim _queryFacturas As New WELVAVEX.AccesoDatos.TQuery(Transaccion.Conexion)
        Dim _queryTickets As New WELVAVEX.AccesoDatos.TQuery(Transaccion.Conexion)
        ' Emptying the tables first keeps a second run from adding another table with the same
        ' name, which DataSet.Tables.Add rejects.
        _Datos.Tables.Clear()

        ' Invoice side: payments are read from Factura_Forma_Pago and given branch, document type
        ' and card names.
        With _queryFacturas
            .Selected(New TField("FP", "Suc_Id", "Suc_Id"))
            .Selected(New TField("S", "Suc_Nombre", "Suc_Nombre"))
            .Selected(New TField("FP", "Caja_id", "Caja_id"))
            .Selected(New TField("FP", "TipoDoc_Id", "TipoDoc_Id"))
            .Selected(New TField("TD", "Tipo_Nombre", "Tipo_Nombre"))
            .Selected(New TField("FP", "Factura_Id", "Factura_Id"))
            .Selected(New TField("FP", "Tarjeta_Id", "Tarjeta_Id"))
            .Selected(New TField("T", "Tarjeta_Nombre", "Tarjeta_Nombre"))
            .Selected(New TField("FP", "Pago_Numero", "Pago_Numero"))
            .Selected(New TField("FP", "Pago_Aprovacion", "Pago_Aprovacion"))
            .Selected(New TField("FP", "Pago_Total", "Pago_Total"))
            .Selected(New TField("FP", "Pago_Fecha", "Pago_Fecha"))

            .From(New TFrom("Sucursal", "S", True))
            .From(New TFrom("Factura_Forma_Pago", "FP", True))
            .From(New TFrom("Tipo_Documento", "TD", True))
            .From(New TFrom("Tarjeta", "T", True))

            ' Every link also matches Emp_Id, so branch, card and document type rows come only
            ' from the payment's own company. The document type key on that table is Tipo_Id.
            .Where(New TField("FP", "Emp_Id"), OperadoresFiltros.Igual, New TField("S", "Emp_Id"))
            .Where(New TField("FP", "Suc_Id"), OperadoresFiltros.Igual, New TField("S", "Suc_Id"))
            .Where(New TField("FP", "Emp_Id"), OperadoresFiltros.Igual, New TField("T", "Emp_Id"))
            .Where(New TField("FP", "Tarjeta_Id"), OperadoresFiltros.Igual, New TField("T", "Tarjeta_Id"))
            .Where(New TField("FP", "Emp_Id"), OperadoresFiltros.Igual, New TField("TD", "Emp_Id"))
            .Where(New TField("FP", "TipoDoc_Id"), OperadoresFiltros.Igual, New TField("TD", "Tipo_Id"))

            .Where(New TField("FP", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("FP", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
            ' Rows with Caja_Id 0 or Factura_Id 0 are left out, so only payments tied to both a
            ' register and a document remain.
            .Where(New TField("FP", "Caja_Id"), OperadoresFiltros.Diferente, New TValue(0))
            .Where(New TField("FP", "Factura_Id"), OperadoresFiltros.Diferente, New TValue(0))
            ' Both date bounds are inclusive and compared as yyyyMMdd text, so the whole last day
            ' of the range counts whatever its time.
            .Where(New TDateTOString(New TField("FP", "Pago_Fecha"), FormatoFechas.yyyyMMdd), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            .Where(New TDateTOString(New TField("FP", "Pago_Fecha"), FormatoFechas.yyyyMMdd), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))
            ' FormasPago.Tarjeta is 2, so only payment rows whose Tipo_Id is 2 are kept.
            .Where(New TField("FP", "Tipo_Id"), OperadoresFiltros.Igual, New TValue(FormasPago.Tarjeta))

        End With

        ' Ticket side: it repeats the invoice query against Ticket_Forma_Pago with the same
        ' filters, keyed by Ticket_Id.
        With _queryTickets
            .Selected(New TField("FP", "Suc_Id", "Suc_Id"))
            .Selected(New TField("S", "Suc_Nombre", "Suc_Nombre"))
            .Selected(New TField("FP", "Caja_id", "Caja_id"))
            .Selected(New TField("FP", "TipoDoc_Id", "TipoDoc_Id"))
            .Selected(New TField("TD", "Tipo_Nombre", "Tipo_Nombre"))
            ' Ticket_Id is exposed as Factura_Id so both queries return the same column names in
            ' the same order for the union.
            .Selected(New TField("FP", "Ticket_Id", "Factura_Id"))
            .Selected(New TField("FP", "Tarjeta_Id", "Tarjeta_Id"))
            .Selected(New TField("T", "Tarjeta_Nombre", "Tarjeta_Nombre"))
            .Selected(New TField("FP", "Pago_Numero", "Pago_Numero"))
            .Selected(New TField("FP", "Pago_Aprovacion", "Pago_Aprovacion"))
            .Selected(New TField("FP", "Pago_Total", "Pago_Total"))
            .Selected(New TField("FP", "Pago_Fecha", "Pago_Fecha"))

            .From(New TFrom("Sucursal", "S", True))
            .From(New TFrom("Ticket_Forma_Pago", "FP", True))
            .From(New TFrom("Tipo_Documento", "TD", True))
            .From(New TFrom("Tarjeta", "T", True))

            .Where(New TField("FP", "Emp_Id"), OperadoresFiltros.Igual, New TField("S", "Emp_Id"))
            .Where(New TField("FP", "Suc_Id"), OperadoresFiltros.Igual, New TField("S", "Suc_Id"))
            .Where(New TField("FP", "Emp_Id"), OperadoresFiltros.Igual, New TField("T", "Emp_Id"))
            .Where(New TField("FP", "Tarjeta_Id"), OperadoresFiltros.Igual, New TField("T", "Tarjeta_Id"))
            .Where(New TField("FP", "Emp_Id"), OperadoresFiltros.Igual, New TField("TD", "Emp_Id"))
            .Where(New TField("FP", "TipoDoc_Id"), OperadoresFiltros.Igual, New TField("TD", "Tipo_Id"))

            .Where(New TField("FP", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("FP", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))
            .Where(New TField("FP", "Caja_Id"), OperadoresFiltros.Diferente, New TValue(0))
            .Where(New TField("FP", "Ticket_Id"), OperadoresFiltros.Diferente, New TValue(0))
            .Where(New TDateTOString(New TField("FP", "Pago_Fecha"), FormatoFechas.yyyyMMdd), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            .Where(New TDateTOString(New TField("FP", "Pago_Fecha"), FormatoFechas.yyyyMMdd), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))
            .Where(New TField("FP", "Tipo_Id"), OperadoresFiltros.Igual, New TValue(FormasPago.Tarjeta))
            ' Only this query carries a sort, by branch name.
            .OrdenBy("S", "Suc_Nombre")
        End With

        ' Invoices are added before tickets, and both queries must keep the same column count and
        ' order for their rows to combine.
        _Union.AddSql(_queryFacturas)
        _Union.AddSql(_queryTickets)

    End Sub

    ''' <summary>
    ''' When Dt is Nothing no table is added.
    ''' </summary>
    Protected Overrides Sub LlenarDataSet(ByVal Dt As System.Data.DataTable)
        If IsNothing(Dt) = False Then
            Dt.TableName = "VentasxTarjetaCaja"
            _Datos.Tables.Add(GenerarEncabezado(Dt))
        End If
    End Sub

    ''' <summary>
    ''' Dt is renamed VentasxTarjetaCaja, but the copy that is returned, and that ends up in _Datos,
    ''' is named VentasxTarjeta_Caja.
    ''' </summary>
    Private Function GenerarEncabezado(ByVal Dt As DataTable) As DataTable
        Dim dt_encabezado As New DataTable
        Dt.TableName = "VentasxTarjetaCaja"
        dt_encabezado = Dt.Copy
        dt_encabezado.TableName = "VentasxTarjeta_Caja"

        Return dt_encabezado
    End Function

    ''' <summary>
    ''' Only Tarjeta is used in this class, as the payment type filter on both queries.
    ''' </summary>
    Public Enum FormasPago
        Efectivo = 1
        Tarjeta = 2
        Cupones = 3
        Cheque = 4
        MonedaExtranjera = 5
        NotaCredito = 6
        Monedero = 7
        Puntos = 8
    End Enum

End Class

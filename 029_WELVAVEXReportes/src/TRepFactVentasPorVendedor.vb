' Builds a sales-by-vendor report that combines invoices and tickets. Generar_Query builds two
' queries of the same shape: one over invoice headers and lines, one over ticket headers and
' lines. Each joins its lines to Vendedor, Articulo and Sucursal and filters them by the report
' parameters. It adds both queries to _Union. LlenarDataSet then takes the returned table, names
' it and stores it in _Datos.
#Region "Option/Imports"

Option Explicit On
Option Strict On
Option Infer On

Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

#End Region

Public Class TRepFactVentasPorVendedor
    Inherits TReporteBase

#Region "Constructores"

    Public Sub New(pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub

#End Region

#Region "Metodos"
    Protected Overrides Sub Generar_Query()


        ' _Query is cleared because this report hands its SQL to the base class through _Union,
        ' which receives both queries at the end.
        _Query = Nothing

        Dim Qr As New TQuery(_Transaccion.Conexion)
        Dim Qr2 As New TQuery(_Transaccion.Conexion)

        ' Cant, Costo and Precio are single instances shared by both queries, so editing one of
        ' these expressions changes the invoice half and the ticket half alike.
        Dim Cant = New TSum(New TField("B", "Detalle_Cantidad"), "Detalle_Cantidad")

        ' The multiplication happens per detail line before summing. A line with unit cost 2.50
        ' and quantity 4 adds 10.00 to Detalle_Costo. Detalle_Precio is built the same way from
        ' the unit price.
        Dim Costo = New TSum(New TField("B", "Detalle_Costo_Unitario * B.Detalle_Cantidad"), "Detalle_Costo")
        Dim Precio = New TSum(New TField("B", "Detalle_Precio_Unitario * B.Detalle_Cantidad"), "Detalle_Precio")

        With Qr

            ' The selected columns here must stay in the same number and order as in Qr2, because
            ' a union pairs columns by position.
            .Selected(New TField("C", "Vendedor_Id"))
            .Selected(New TField("C", "Vendedor_Nombre_Completo"))

            .Selected(New TField("E", "Suc_id"))
            .Selected(New TField("E", "Suc_Nombre"))

            .Selected(New TField("D", "Articulo_id"))
            .Selected(New TField("D", "Articulo_Nombre"))

            .Selected(Cant)
            .Selected(Costo)
            .Selected(Precio)

            .From(New TFrom("Factura_Encabezado", "A", True))
            .From(New TFrom("Factura_Detalle", "B", True))
            .From(New TFrom("Vendedor", "C", True))
            .From(New TFrom("Articulo", "D", True))
            .From(New TFrom("Sucursal", "E", True))


            ' Header and line are matched on the whole key: Emp_Id, Suc_id, Caja_Id and
            ' Factura_Id. If one part is dropped, a line could be paired with headers from other
            ' branches or registers that reuse the same number.
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.igual, New TField("B", "Emp_id"))
            .Where(New TField("A", "suc_Id"), OperadoresFiltros.igual, New TField("B", "Suc_id"))
            .Where(New TField("A", "Caja_Id"), OperadoresFiltros.igual, New TField("B", "Caja_Id"))
            .Where(New TField("A", "Factura_Id"), OperadoresFiltros.igual, New TField("B", "Factura_id"))


            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.igual, New TField("C", "Emp_Id"))
            .Where(New TField("A", "Vendedor_Id"), OperadoresFiltros.igual, New TField("C", "Vendedor_Id"))

            'Articulos
            .Where(New TField("B", "Emp_Id"), OperadoresFiltros.igual, New TField("D", "Emp_Id"))
            .Where(New TField("B", "Articulo_id"), OperadoresFiltros.igual, New TField("D", "Articulo_id"))

            'Sucursal
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.igual, New TField("E", "Emp_Id"))
            .Where(New TField("A", "Suc_id"), OperadoresFiltros.igual, New TField("E", "Suc_id"))

            'Empresa
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.igual, New TValue(_Param.Empresa))

            'Sucursales
            .Where(New TField("A", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))

            'Fecha Inicial y Final
            .Where(New TDateTOString(New TField("A", "Factura_Fecha"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))

            ' Both bounds compare the invoice date as a YYYYMMdd string, and both comparisons
            ' include equality. Invoices dated on Fecha_Inicio or on Fecha_Fin are therefore kept.
            .Where(New TDateTOString(New TField("A", "Factura_Fecha"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))

            ' When Articulos is empty no article filter is added and every article is reported.
            ' The branch and vendor filters are always applied, with no such empty check.
            If _Param.Articulos <> "" Then
                .Where(New TField("B", "Articulo_Id"), OperadoresFiltros.En, New TConjunto(_Param.Articulos))

            End If

            'Vendedor
            .Where(New TField("A", "Vendedor_Id"), OperadoresFiltros.En, New TConjunto(_Param.Vendedores))

        End With

        With Qr2

            .Selected(New TField("C", "Vendedor_Id"))
            .Selected(New TField("C", "Vendedor_Nombre_Completo"))
            .Selected(New TField("E", "Suc_id"))
            .Selected(New TField("E", "Suc_Nombre"))

            .Selected(New TField("D", "Articulo_id"))
            .Selected(New TField("D", "Articulo_Nombre"))

            .Selected(Cant)
            .Selected(Costo)
            .Selected(Precio)

            ' The ticket half reads Ticket_Encabezado and Ticket_Detalle but keeps the same
            ' aliases A and B, so the joins and filters below mirror those of Qr.
            .From(New TFrom("Ticket_Encabezado", "A", True))
            .From(New TFrom("Ticket_Detalle", "B", True))
            .From(New TFrom("Vendedor", "C", True))
            .From(New TFrom("Articulo", "D", True))
            .From(New TFrom("Sucursal", "E", True))

            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.igual, New TField("B", "Emp_id"))
            ' Ticket lines are also matched on TipoDoc_Id, a key part the invoice join does not
            ' use.
            .Where(New TField("A", "TipoDoc_Id"), OperadoresFiltros.igual, New TField("B", "TipoDoc_Id"))
            .Where(New TField("A", "Suc_Id"), OperadoresFiltros.igual, New TField("B", "Suc_Id"))
            .Where(New TField("A", "Caja_Id"), OperadoresFiltros.igual, New TField("B", "Caja_Id"))
            .Where(New TField("A", "Factura_Id"), OperadoresFiltros.igual, New TField("B", "Factura_Id"))

            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.igual, New TField("C", "Emp_Id"))
            .Where(New TField("A", "Vendedor_Id"), OperadoresFiltros.igual, New TField("C", "Vendedor_Id"))

            'Articulos
            .Where(New TField("B", "Emp_Id"), OperadoresFiltros.igual, New TField("D", "Emp_Id"))
            .Where(New TField("B", "Articulo_id"), OperadoresFiltros.igual, New TField("D", "Articulo_id"))

            'Sucursal
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.igual, New TField("E", "Emp_Id"))
            .Where(New TField("A", "Suc_id"), OperadoresFiltros.igual, New TField("E", "Suc_id"))

            'Empresa
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.igual, New TValue(_Param.Empresa))

            'Sucursales
            .Where(New TField("A", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))

            'Fecha Inicial y Final
            .Where(New TDateTOString(New TField("A", "Factura_Fecha"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))

            .Where(New TDateTOString(New TField("A", "Factura_Fecha"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))

            If _Param.Articulos <> "" Then
                .Where(New TField("B", "Articulo_Id"), OperadoresFiltros.En, New TConjunto(_Param.Articulos))

            End If


            'Vendedor
            .Where(New TField("A", "Vendedor_Id"), OperadoresFiltros.En, New TConjunto(_Param.Vendedores))

        End With

        ' Invoices are added to the union first and tickets second. Both must be added before the
        ' base class runs _Union.
        _Union.AddSql(Qr)
        _Union.AddSql(Qr2)


    End Sub
    ''' <summary>
    ''' Does nothing when Dt is Nothing. Otherwise the table is renamed to Fact_VentasPorVendedor
    ''' before it goes into _Datos, so it is found there under that name.
    ''' </summary>
    Protected Overrides Sub LlenarDataSet(Dt As DataTable)
        If Not IsNothing(Dt) Then
            Dt.TableName = "Fact_VentasPorVendedor"
            _Datos.Tables.Add(Dt)
        End If
    End Sub
#End Region

End Class

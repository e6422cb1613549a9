Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports System.Data
Imports Welvavex.Parametros
Imports WELVAVEX.Catalogos

''' <summary>
''' Report of receipt slip detail lines at distribution centers, covering current and archived
''' slips.
''' </summary>
Public Class TRepInv_BoletaCEDIDetalle
    Inherits TReporteBase

    Public Sub New(ByVal pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub

    Protected Overrides Sub Generar_Query()

        ' This report supplies its queries through _Union, so _Query is left empty.
        _Query = Nothing

        Dim xSql As New TQuery(Transaccion.Conexion)
        Dim xSql2 As New TQuery(Transaccion.Conexion)

        ' ***** VARIABLES ***** '

        ' Objetos Temporales 
        Dim VCase As TCase

        ' Case
        VCase = New TCase(New TField("BE", "Boleta_Estado"), Nothing, "Boleta_Estado")

        With VCase

            .AddWhen(New TValue("GU"), New TValue("GUARDADO"))
            .AddWhen(New TValue("AP"), New TValue("APLICADO"))
            .AddWhen(New TValue("RP"), New TValue("RECIBIDO PROVEEDOR"))

        End With

        With xSql

            .Selected(New TField("A", "Emp_Id"))
            .Selected(New TField("A", "Suc_Id"))
            .Selected(New TField("B", "Suc_Nombre"))
            .Selected(New TField("A", "Bodega_Id"))
            .Selected(New TField("C", "Bodega_Nombre"))
            .Selected(New TField("A", "Boleta_Id"))
            .Selected(New TField("BE", "Cedi_Id"))
            .Selected(New TField("E", "Suc_Nombre", "Cedi_Nombre"))
            .Selected(New TField("BE", "Pedido_Id"))
            .Selected(New TField("BE", "SubPedido_Id"))
            .Selected(New TField("A", "Articulo_Id", "Articulo_Id"))
            .Selected(New TField("D", "Articulo_Nombre", "Detalle_Art_Nombre"))
            .Selected(New TField("A", "Detalle_Cantidad", "Detalle_Cantidad_Entrada"))
            .Selected(New TField("A", "Detalle_Costo_Bruto"))
            .Selected(New TField("A", "Detalle_Descuento"))
            .Selected(New TField("A", "Detalle_Costo_Neto"))
            .Selected(New TField("A", "Detalle_Impuesto"))
            ' VCase is shared by both queries and aliased Boleta_Estado, so the report gets the
            ' status text in place of the code. Only GU, AP and RP are mapped, and no else value
            ' is given.
            .Selected(VCase)

            .From(New TFrom("Boleta_CEDI_Detalle", "A", True))
            .From(New TFrom("Boleta_CEDI_Encabezado", "BE", True))
            .From(New TFrom("Sucursal", "B", True))
            .From(New TFrom("Bodega", "C", True))
            .From(New TFrom("Articulo_Info", "D", True))
            .From(New TFrom("Sucursal", "E", True))

            If Not _Param.TodosArticulos Then
                .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.En, New TConjunto(_Param.Articulos))
            End If
            ' Only one status is requested, so every row carries the same status text.
            .Where(New TField("BE", "Boleta_Estado"), OperadoresFiltros.Igual, New TValue(_Param.Estado))

            ' INNER JOINs
            .Where(New TField("BE", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            .Where(New TField("BE", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
            .Where(New TField("BE", "Bodega_Id"), OperadoresFiltros.Igual, New TField("A", "Bodega_Id"))
            .Where(New TField("BE", "Boleta_Id"), OperadoresFiltros.Igual, New TField("A", "Boleta_Id"))

            .Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            .Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))

            .Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            .Where(New TField("C", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
            .Where(New TField("C", "Bodega_Id"), OperadoresFiltros.Igual, New TField("A", "Bodega_Id"))

            .Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            .Where(New TField("D", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))

            ' INNER JOINs
            .Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TField("BE", "Emp_Id"))
            ' E is a second alias of Sucursal, joined through Cedi_Id instead of Suc_Id, so
            ' Cedi_Nombre is the distribution center's branch name and not the receiving branch's
            ' name.
            .Where(New TField("E", "Suc_Id"), OperadoresFiltros.Igual, New TField("BE", "Cedi_Id"))

            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("A", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))

            ' Creation dates are compared by day as year-month-day text, the form the date values
            ' take, so they sort in date order.
            .Where(New TDateTOString(New TField("BE", "Boleta_Fecha_Crea"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            .Where(New TDateTOString(New TField("BE", "Boleta_Fecha_Crea"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))

        End With

        ' This mirrors xSql but reads the _Hist tables, so archived slips appear alongside current
        ' ones. Filters changed in one query must be repeated here.
        With xSql2

            .Selected(New TField("A", "Emp_Id"))
            .Selected(New TField("A", "Suc_Id"))
            .Selected(New TField("B", "Suc_Nombre"))
            .Selected(New TField("A", "Bodega_Id"))
            .Selected(New TField("C", "Bodega_Nombre"))
            .Selected(New TField("A", "Boleta_Id"))
            .Selected(New TField("BE", "Cedi_Id"))
            .Selected(New TField("E", "Suc_Nombre", "Cedi_Nombre"))
            .Selected(New TField("BE", "Pedido_Id"))
            .Selected(New TField("BE", "SubPedido_Id"))
            .Selected(New TField("A", "Articulo_Id", "Articulo_Id"))
            .Selected(New TField("D", "Articulo_Nombre", "Detalle_Art_Nombre"))
            .Selected(New TField("A", "Detalle_Cantidad", "Detalle_Cantidad_Entrada"))
            .Selected(New TField("A", "Detalle_Costo_Bruto"))
            .Selected(New TField("A", "Detalle_Descuento"))
            .Selected(New TField("A", "Detalle_Costo_Neto"))
            .Selected(New TField("A", "Detalle_Impuesto"))
            .Selected(VCase)

            .From(New TFrom("Boleta_CEDI_Detalle_Hist", "A", True))
            .From(New TFrom("Boleta_CEDI_Encabezado_Hist", "BE", True))
            .From(New TFrom("Sucursal", "B", True))
            .From(New TFrom("Bodega", "C", True))
            .From(New TFrom("Articulo_Info", "D", True))
            .From(New TFrom("Sucursal", "E", True))

            If Not _Param.TodosArticulos Then
                .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.En, New TConjunto(_Param.Articulos))
            End If
            .Where(New TField("BE", "Boleta_Estado"), OperadoresFiltros.Igual, New TValue(_Param.Estado))

            ' INNER JOINs
            .Where(New TField("BE", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            .Where(New TField("BE", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
            .Where(New TField("BE", "Bodega_Id"), OperadoresFiltros.Igual, New TField("A", "Bodega_Id"))
            .Where(New TField("BE", "Boleta_Id"), OperadoresFiltros.Igual, New TField("A", "Boleta_Id"))

            .Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            .Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))

            .Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            .Where(New TField("C", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
            .Where(New TField("C", "Bodega_Id"), OperadoresFiltros.Igual, New TField("A", "Bodega_Id"))

            .Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            .Where(New TField("D", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))

            ' INNER JOINs
            .Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TField("BE", "Emp_Id"))
            .Where(New TField("E", "Suc_Id"), OperadoresFiltros.Igual, New TField("BE", "Cedi_Id"))

            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
            .Where(New TField("A", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Param.Sucursales))

            .Where(New TDateTOString(New TField("BE", "Boleta_Fecha_Crea"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio))
            .Where(New TDateTOString(New TField("BE", "Boleta_Fecha_Crea"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MenorOIgual, New TValue(_Param.Fecha_Fin))

            ' Ordering by Boleta_Id is set only on the archived query, the last one in the union.
            ' The current query declares none.
            .OrdenBy("A", "Boleta_Id", TipoOrden.Ascendente)

        End With

        ' Both queries are joined as a union, so they must keep the same selected columns in the
        ' same order. A column added to one must also be added to the other.
        _Union.AddSql(xSql)
        _Union.AddSql(xSql2)

    End Sub

    Protected Overrides Sub LlenarDataSet(Dt As DataTable)

        If Not IsNothing(Dt) Then
            ' The table name must match the table that the DsReportes dataset expects. A Nothing
            ' table leaves the dataset unchanged.
            Dt.TableName = "BoletaLocalDetalle"
            _Datos.Tables.Add(Dt)
        End If

    End Sub

End Class

Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

''' <summary>
''' Lists distribution-centre receipt headers by reading both the current table and its archive,
''' then joining the two result sets.
''' </summary>
Public Class TRepInv_BoletaCEDIResumen
    Inherits TReporteBase

    Sub New(ByVal pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub

    ''' <summary>
    ''' Both queries must keep the same column list, column order and aliases, because their
    ''' rows are combined in _Union.
    ''' </summary>
    Protected Overrides Sub Generar_Query()
        ' This report leaves _Query empty and builds its result from the two queries added to
        ' _Union.
        _Query = Nothing

        Dim mSql1 As New TQuery(Transaccion.Conexion)
        Dim mSql2 As New TQuery(Transaccion.Conexion)
        ' The same status CASE is used by both queries. Only GU, AP and RP get a text label,
        ' so adding a new status code means adding a When here.
        Dim mCase As New TCase(New TField("A", "Boleta_Estado"), Nothing, "Boleta_Estado")
        With mCase
            .AddWhen(New TValue("GU"), New TValue("GUARDADO"))
            .AddWhen(New TValue("AP"), New TValue("APLICADO"))
            .AddWhen(New TValue("RP"), New TValue("RECIBIDO PROVEEDOR"))
        End With


        With mSql1
            .Selected(New TField("A", "Emp_Id"))
            .Selected(New TField("A", "Suc_Id"))
            .Selected(New TField("B", "Suc_Nombre"))
            .Selected(New TField("A", "Bodega_Id"))
            .Selected(New TField("C", "Bodega_Nombre"))
            .Selected(New TField("A", "Boleta_Id"))
            .Selected(New TField("A", "Cedi_Id"))
            ' Sucursal is joined a second time as D so the CEDI name can come from the branch
            ' table. That makes it a separate column from the branch name in B.
            .Selected(New TField("D", "Suc_Nombre", "Cedi_Nombre"))
            .Selected(New TField("A", "Pedido_Id"))
            .Selected(New TField("A", "SubPedido_Id"))
            .Selected(New TField("A", "Boleta_Fecha_Crea", "Boleta_Fecha"))
            .Selected(New TField("A", "Boleta_Costo_Bruto", "Boleta_Subtotal"))
            .Selected(New TField("A", "Boleta_Descuento"))
            .Selected(New TField("A", "Boleta_Impuesto"))
            .Selected(New TField("A", "Boleta_Costo_Neto", "Boleta_Total"))
            .Selected(mCase)

            .From(New TFrom("Boleta_CEDI_Encabezado", "A", True))
            .From(New TFrom("Sucursal", "B", True))
            .From(New TFrom("Bodega", "C", True))
            .From(New TFrom("Sucursal", "D", True))

            .Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            .Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
            .Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            .Where(New TField("C", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
            .Where(New TField("C", "Bodega_Id"), OperadoresFiltros.Igual, New TField("A", "Bodega_Id"))
            .Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            ' The CEDI is matched as a branch: Cedi_Id is compared with Suc_Id, within the
            ' same company.
            .Where(New TField("D", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Cedi_Id"))

            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Param.Empresa))
            .Where(New TField("A", "Suc_Id"), OperadoresFiltros.En, New TConjunto(Me._Param.Sucursales))
            ' Creation dates are compared by day as year-month-day text, the form the date values
            ' take, so they sort in date order.
            .Where(New TDateTOString(New TField("A", "Boleta_Fecha_Crea"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MayorOIgual, New TValue(Me._Param.Fecha_Inicio))
            .Where(New TDateTOString(New TField("A", "Boleta_Fecha_Crea"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MenorOIgual, New TValue(Me._Param.Fecha_Fin))
            ' Only one status per run. The same filter is repeated on the archive query, so
            ' both halves return the same status.
            .Where(New TField("A", "Boleta_Estado"), OperadoresFiltros.Igual, New TValue(Me._Param.Estado))
        End With

        With mSql2
            .Selected(New TField("A", "Emp_Id"))
            .Selected(New TField("A", "Suc_Id"))
            .Selected(New TField("B", "Suc_Nombre"))
            .Selected(New TField("A", "Bodega_Id"))
            .Selected(New TField("C", "Bodega_Nombre"))
            .Selected(New TField("A", "Boleta_Id"))
            .Selected(New TField("A", "Cedi_Id"))
            .Selected(New TField("D", "Suc_Nombre", "Cedi_Nombre"))
            .Selected(New TField("A", "Pedido_Id"))
            .Selected(New TField("A", "SubPedido_Id"))
            .Selected(New TField("A", "Boleta_Fecha_Crea", "Boleta_Fecha"))
            .Selected(New TField("A", "Boleta_Costo_Bruto", "Boleta_Subtotal"))
            .Selected(New TField("A", "Boleta_Descuento"))
            .Selected(New TField("A", "Boleta_Impuesto"))
            .Selected(New TField("A", "Boleta_Costo_Neto", "Boleta_Total"))
            .Selected(mCase)

            ' Archived copy of the header table. Its columns and filters must stay in step
            ' with mSql1.
            .From(New TFrom("Boleta_CEDI_Encabezado_Hist", "A", True))
            .From(New TFrom("Sucursal", "B", True))
            .From(New TFrom("Bodega", "C", True))
            .From(New TFrom("Sucursal", "D", True))

            .Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            .Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
            .Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            .Where(New TField("C", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
            .Where(New TField("C", "Bodega_Id"), OperadoresFiltros.Igual, New TField("A", "Bodega_Id"))
            .Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            .Where(New TField("D", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Cedi_Id"))

            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Param.Empresa))
            .Where(New TField("A", "Suc_Id"), OperadoresFiltros.En, New TConjunto(Me._Param.Sucursales))
            .Where(New TDateTOString(New TField("A", "Boleta_Fecha_Crea"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MayorOIgual, New TValue(Me._Param.Fecha_Inicio))
            .Where(New TDateTOString(New TField("A", "Boleta_Fecha_Crea"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MenorOIgual, New TValue(Me._Param.Fecha_Fin))
            .Where(New TField("A", "Boleta_Estado"), OperadoresFiltros.Igual, New TValue(Me._Param.Estado))

            ' Sorting by Boleta_Id is declared only on the archive query, which is the last
            ' one added to the union.
            .OrdenBy("A", "Boleta_Id", TipoOrden.Ascendente)
        End With

        _Union.AddSql(mSql1)
        _Union.AddSql(mSql2)
    End Sub

    ''' <summary>
    ''' If Dt is Nothing, nothing is added, and the dataset then has no BoletaLocalResumen
    ''' table.
    ''' </summary>
    Protected Overrides Sub LlenarDataSet(ByVal Dt As System.Data.DataTable)
        If Not IsNothing(Dt) Then
            Dt.TableName = "BoletaLocalResumen"
            _Datos.Tables.Add(Dt)
        End If
    End Sub
End Class


''' <summary>
''' Lists foreign-supplier receipt lines from a single query. Status decides whether current or
''' archived tables are read.
''' </summary>
Public Class TRepInv_BoletaExteriorDetalle
    Inherits TReporteBase

    Sub New(ByVal pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub

    Protected Overrides Sub Generar_Query()
        ' Only GU and AP get a label here, unlike the CEDI report, which also handles RP.
        Dim mCase As New TCase(New TField("BE", "Boleta_Estado"), Nothing, "Boleta_Estado")
        With mCase
            .AddWhen(New TValue("GU"), New TValue("GUARDADO"))
            .AddWhen(New TValue("AP"), New TValue("APLICADO"))
        End With

        With _Query
            .Selected(New TField("A", "Emp_Id"))
            .Selected(New TField("A", "Suc_Id"))
            .Selected(New TField("B", "Suc_Nombre"))
            .Selected(New TField("A", "Bodega_Id"))
            .Selected(New TField("C", "Bodega_Nombre"))
            .Selected(New TField("A", "Boleta_Id"))
            .Selected(New TField("BE", "Calculo_Id"))
            .Selected(mCase)
            .Selected(New TField("BE", "Boleta_Fecha"))
            .Selected(New TField("A", "Articulo_Id", "Articulo_Id"))
            .Selected(New TField("D", "Articulo_Nombre", "Detalle_Art_Nombre"))
            .Selected(New TField("A", "Detalle_Cantidad", "Detalle_Cantidad_Entrada"))
            .Selected(New TField("A", "Detalle_Bonificacion"))
            .Selected(New TField("A", "Detalle_Costo_Bruto"))
            .Selected(New TField("A", "Detalle_Descuento"))
            .Selected(New TField("A", "Detalle_Costo_Neto"))
            .Selected(New TField("A", "Detalle_Impuesto"))

            ' Estado must not be Nothing, or ToUpper throws. GU reads the current tables, and
            ' any other status reads the _Hist tables.
            If Me._Param.Estado.ToUpper = "GU" Then
                .From(New TFrom("Boleta_Exterior_Detalle", "A", True))
                .From(New TFrom("Boleta_Exterior_Encabezado", "BE", True))
            Else
                .From(New TFrom("Boleta_Exterior_Detalle_Hist", "A", True))
                .From(New TFrom("Boleta_Exterior_Encabezado_Hist", "BE", True))
            End If
            .From(New TFrom("Sucursal", "B", True))
            .From(New TFrom("Bodega", "C", True))
            .From(New TFrom("Articulo_Info", "D", True))

            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Param.Empresa))
            .Where(New TField("A", "Suc_Id"), OperadoresFiltros.En, New TConjunto(Me._Param.Sucursales))
            .Where(New TDateTOString(New TField("BE", "Boleta_Fecha"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MayorOIgual, New TValue(Me._Param.Fecha_Inicio))
            .Where(New TDateTOString(New TField("BE", "Boleta_Fecha"), FormatoFechas.YYYYMMdd), OperadoresFiltros.MenorOIgual, New TValue(Me._Param.Fecha_Fin))
            If Not Me._Param.TodosArticulos Then
                .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.En, New TConjunto(Me._Param.Articulos))
            End If
            ' Status is filtered on the header (BE), and the receipt date also comes from BE,
            ' not from the detail lines.
            .Where(New TField("BE", "Boleta_Estado"), OperadoresFiltros.Igual, New TValue(Me._Param.Estado))

            ' Each line is tied to its header by the full key: company, branch, warehouse and
            ' receipt.
            .Where(New TField("BE", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            .Where(New TField("BE", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
            .Where(New TField("BE", "Bodega_Id"), OperadoresFiltros.Igual, New TField("A", "Bodega_Id"))
            .Where(New TField("BE", "Boleta_Id"), OperadoresFiltros.Igual, New TField("A", "Boleta_Id"))

            .Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            .Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
            .Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            .Where(New TField("C", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
            .Where(New TField("C", "Bodega_Id"), OperadoresFiltros.Igual, New TField("A", "Bodega_Id"))

            ' Article names are looked up per company, so Articulo_Info must have a row for
            ' each company and article pair, or the line is dropped.
            .Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            .Where(New TField("D", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))

            .OrdenBy("A", "Boleta_Id", TipoOrden.Ascendente)
        End With
    End Sub

    ''' <summary>
    ''' The result is stored as BoletaLocalDetalle. If Dt is Nothing, no table is added.
    ''' </summary>
    Protected Overrides Sub LlenarDataSet(ByVal Dt As System.Data.DataTable)
        If Not IsNothing(Dt) Then
            Dt.TableName = "BoletaLocalDetalle"
            _Datos.Tables.Add(Dt)
        End If
    End Sub

End Class

Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas.ProductosModule
Imports WELVAVEX.Catalogos
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.Parametros

#Region "Reportes Inventario"

#Region "Reporte_Movimientos_Traslados"
''' <summary>
''' Transfer report for one branch. Incoming transfers are those whose destination is the
''' branch; outgoing ones are those sent from it. Detallado gives one row per item line,
''' otherwise one row per movement header.
''' </summary>
Public Class TRepInv_MovimientosTraslados
    Inherits TReporteBase

    Public Sub New(ByVal pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub

    Protected Overrides Sub Generar_Query()
        With _Query
            If _Param.Detallado Then
                Dim Tipo As New TCase(New TField("T", "Tipo_Tipo_Movimiento"), Nothing, "Tipo")
                Tipo.AddWhen(New TValue(Tipo_Mov_Clasificacion.Tipo_Mov_Clasificacion_Entradas), New TValue("Entrada"))
                Tipo.AddWhen(New TValue(Tipo_Mov_Clasificacion.Tipo_Mov_Clasificacion_Salidas), New TValue("Salida"))

                Dim Cantidad_Det As New TCase(New TField("T", "Tipo_Tipo_Movimiento"), Nothing, "Detalle_Cantidad")
                Cantidad_Det.AddWhen(New TValue(Tipo_Mov_Clasificacion.Tipo_Mov_Clasificacion_Entradas), New TExpOperation(New TField("D", "Detalle_Cantidad"), OperacionExp.Mult, New TValue(1)))
                Cantidad_Det.AddWhen(New TValue(Tipo_Mov_Clasificacion.Tipo_Mov_Clasificacion_Salidas), New TExpOperation(New TField("D", "Detalle_Cantidad"), OperacionExp.Mult, New TValue(-1)))

                .Selected(Tipo)  'CLASIFICACION DEM MOVIMIENTO
                .Selected(New TField("E", "Suc_ID", "Suc_ID"))     'CODIGO DE LA SUCURSAL 
                .Selected(New TField("S", "Suc_Nombre", "Suc_Nombre"))     'NOMBRE DE LA SUCURSAL
                .Selected(New TField("E", "Suc_Destino", "Suc_Destino"))   'CODIGO DE LA SUCURSAL DE TRASLADO
                .Selected(New TField("SD", "Suc_Nombre", "Suc_Destino_Nombre"))   'NOMBRE DE LA SUCURSAl DE TRASLADO
                .Selected(New TField("E", "Tipo_ID", "Tipo_ID"))   'CODIGO DEL TIPO DE MOVIMIENTO
                .Selected(New TField("T", "Tipo_Nombre", "Tipo_Nombre"))   'NOMBRE DEL TIPO DE MOVIMIENTO
                .Selected(New TField("E", "Mov_ID", "Mov_ID"))     'CODIGO DEL MOVIMIENTO
                ' The column named Articulo_ID holds the article's principal code, not the
                ' internal ID used in the join below.
                .Selected(New TField("A", "Articulo_Codigo_Principal", "Articulo_ID"))       'CODIGO DEL ARTICULO
                .Selected(New TField("A", "Articulo_Nombre", "Articulo_Nombre"))                           'NOMBRE_DEL_ARTICULO
                .Selected(New TField("D", "Detalle_Cantidad", "Detalle_Cantidad"))
                .Selected(New TField("D", "Detalle_Costo_Unitario", "Detalle_Costo_Unitario"))  'Costo Unitario del Articulo
                .Selected(New TField("E", "Mov_Estado", "Mov_Estado"))
                .Selected(New TField("E", "Mov_Fecha", "Mov_Fecha"))
                .Selected(New TField("E", "Mov_Fecha_Recibido", "Mov_Fecha_Recibido"))
                .Selected(New TField("E", "Mov_Fecha_Aplicado", "Mov_Fecha_Aplicado"))
                .Selected(New TField("E", "Mov_Fecha_Anulado", "Mov_Fecha_Anulado"))

                .From(New TFrom("Sucursal", "S", True))
                .From(New TFrom("Sucursal", "SD", True))
                .From(New TFrom("Mov_Inventario_Encabezado", "E", True))
                .From(New TFrom("Mov_Inventario_Detalle", "D", True))
                .From(New TFrom("Tipo_Mov_Inventario", "T", True))
                .From(New TFrom("Articulo_Info", "A", True))
                'Filtro de Cabecera
                .Where(New TField("S", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
                ' S is the sending branch and SD the destination branch. Both joins are
                ' limited to the header's company, so a branch ID matches only within the same
                ' Emp_id.
                .Where(New TField("E", "Emp_id"), OperadoresFiltros.Igual, New TField("S", "Emp_id"))
                .Where(New TField("E", "Suc_id"), OperadoresFiltros.Igual, New TField("S", "Suc_id"))
                .Where(New TField("E", "Emp_id"), OperadoresFiltros.Igual, New TField("SD", "Emp_id"))
                .Where(New TField("E", "Suc_Destino"), OperadoresFiltros.Igual, New TField("SD", "Suc_id"))
                .Where(New TField("E", "Mov_Estado"), OperadoresFiltros.Igual, New TValue(_Param.Estado))
                ' Incoming transfers are matched on the destination branch and dated by
                ' receipt. Outgoing ones are matched on the sending branch and dated by the
                ' movement date. Switching the date column changes which movements fall in the
                ' range. Both days are inclusive: the date is compared as a date, from midnight of
                ' Fecha_Inicio to before midnight of the day after Fecha_Fin.
                If _Param.EsEntrada Then 'PARA EL TIPO DE MOVIMIENTO DE ENTRADA
                    .Where(New TField("E", "Suc_Destino"), OperadoresFiltros.Igual, New TValue(_Param.Sucursal))
                    .Where(New TField("E", "Mov_Fecha_Recibido"), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio.Date))
                    .Where(New TField("E", "Mov_Fecha_Recibido"), OperadoresFiltros.Menor, New TValue(_Param.Fecha_Fin.Date.AddDays(1)))
                Else 'PARA EL TIPO DE MOVIMIENTO DE SALIDA.
                    .Where(New TField("E", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Param.Sucursal))
                    .Where(New TField("E", "Mov_Fecha"), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio.Date))
                    .Where(New TField("E", "Mov_Fecha"), OperadoresFiltros.Menor, New TValue(_Param.Fecha_Fin.Date.AddDays(1)))
                End If

                ' Or evaluates both sides, and comparing Nothing with "" is True in VB, so a
                ' Nothing list does not throw. With no list, only the single Bodega is used.
                If IsNothing(_Param.Bodegas) Or _Param.Bodegas = "" Then
                    ' The warehouse filter applies to Bodega_Destino in both directions, not
                    ' to the sending warehouse.
                    .Where(New TField("E", "Bodega_Destino"), OperadoresFiltros.Igual, New TValue(_Param.Bodega))
                Else
                    .Where(New TField("E", "Bodega_Destino"), OperadoresFiltros.En, New TConjunto(_Param.Bodegas))
                End If

                'Filtros de Detalle
                .Where(New TField("D", "Emp_id"), OperadoresFiltros.Igual, New TField("E", "Emp_id"))
                ' Detail lines are tied to the header by company, branch, warehouse and
                ' movement together. Dropping any one of the four can mix in lines from
                ' another warehouse's movement with the same Mov_id.
                .Where(New TField("D", "Suc_id"), OperadoresFiltros.Igual, New TField("E", "Suc_id"))
                .Where(New TField("D", "Bodega_id"), OperadoresFiltros.Igual, New TField("E", "Bodega_id"))
                .Where(New TField("D", "Mov_id"), OperadoresFiltros.Igual, New TField("E", "Mov_id"))
                'Filtro de Tipo de Movimiento
                .Where(New TField("T", "Tipo_Tipo_Movimiento"), OperadoresFiltros.Igual, New TValue(Tipo_Mov_Clasificacion.Tipo_Mov_Clasificacion_Traslados))
                ' Movement types are per company, so the join needs both Emp_ID and Tipo_ID.
                .Where(New TField("T", "Emp_ID"), OperadoresFiltros.Igual, New TField("E", "Emp_ID"))
                .Where(New TField("T", "Tipo_ID"), OperadoresFiltros.Igual, New TField("E", "Tipo_ID"))
                'Filtro del Producto
                .Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TField("D", "Emp_id"))
                ' Joined on the internal Articulo_ID, not on the principal code shown in the
                ' report.
                .Where(New TField("A", "Articulo_ID"), OperadoresFiltros.Igual, New TField("D", "Articulo_ID"))
                ' The sort order groups rows by branch, then movement type, then date. Mov_ID
                ' breaks ties within a day so each movement's lines stay together.
                .OrdenBy("S", "Suc_Nombre", TipoOrden.Ascendente)
                .OrdenBy("T", "Tipo_Nombre", TipoOrden.Ascendente)
                .OrdenBy("E", "Mov_Fecha", TipoOrden.Ascendente)
                .OrdenBy("E", "Mov_ID", TipoOrden.Ascendente)
            Else

                Dim Tipo As New TCase(New TField("T", "Tipo_Tipo_Movimiento"), Nothing, "Tipo")
                Tipo.AddWhen(New TValue(Tipo_Mov_Clasificacion.Tipo_Mov_Clasificacion_Entradas), New TValue("Entrada"))
                Tipo.AddWhen(New TValue(Tipo_Mov_Clasificacion.Tipo_Mov_Clasificacion_Salidas), New TValue("Salida"))
                .Selected(Tipo)  'CLASIFICACION DEM MOVIMIENTO
                .Selected(New TField("E", "Suc_ID", "Suc_ID"))     'CODIGO DE LA SUCURSAL 
                .Selected(New TField("S", "Suc_Nombre", "Suc_Nombre"))     'NOMBRE DE LA SUCURSAL
                .Selected(New TField("E", "Suc_Destino", "Suc_Destino"))   'CODIGO DE LA SUCURSAL DE TRASLADO
                .Selected(New TField("SD", "Suc_Nombre", "Suc_Destino_Nombre"))   'NOMBRE DE LA SUCURSAl DE TRASLADO

                .Selected(New TField("E", "Mov_ID", "Mov_ID"))     'CODIGO DEL MOVIMIENTO
                .Selected(New TField("E", "Tipo_ID", "Tipo_ID"))   'CODIGO DEL TIPO DE MOVIMIENTO
                .Selected(New TField("T", "Tipo_Nombre", "Tipo_Nombre"))   'NOMBRE DEL TIPO DE MOVIMIENTO
                ' The header total is exposed as Mov_Costo_Total. No detail or article tables
                ' are joined here, so there is one row per movement.
                .Selected(New TField("E", "Mov_Total", "Mov_Costo_Total"))    'COSTO TOTAL DEL MOVIMIENTO
                .Selected(New TField("E", "Mov_Estado", "Mov_Estado"))     'Estado del Movimiento
                .Selected(New TField("E", "Mov_Fecha", "Mov_Fecha"))
                .Selected(New TField("E", "Mov_Fecha_Recibido", "Mov_Fecha_Recibido"))
                .Selected(New TField("E", "Mov_Fecha_Aplicado", "Mov_Fecha_Aplicado"))
                .Selected(New TField("E", "Mov_Fecha_Anulado", "Mov_Fecha_Anulado"))

                .From(New TFrom("Sucursal", "S", True))
                .From(New TFrom("Sucursal", "SD", True))
                .From(New TFrom("Mov_Inventario_Encabezado", "E", True))
                .From(New TFrom("Tipo_Mov_Inventario", "T", True))

                'Filtro de Cabecera
                .Where(New TField("S", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Param.Empresa))
                .Where(New TField("E", "Emp_id"), OperadoresFiltros.Igual, New TField("S", "Emp_id"))
                .Where(New TField("E", "Suc_id"), OperadoresFiltros.Igual, New TField("S", "Suc_id"))
                .Where(New TField("E", "Emp_id"), OperadoresFiltros.Igual, New TField("SD", "Emp_id"))
                .Where(New TField("E", "Suc_Destino"), OperadoresFiltros.Igual, New TField("SD", "Suc_id"))

                .Where(New TField("E", "Mov_Estado"), OperadoresFiltros.Igual, New TValue(_Param.Estado))
                If _Param.EsEntrada Then 'PARA EL TIPO DE MOVIMIENTO DE ENTRADA
                    .Where(New TField("E", "Suc_Destino"), OperadoresFiltros.Igual, New TValue(_Param.Sucursal))
                    .Where(New TField("E", "Mov_Fecha_Recibido"), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio.Date))
                    .Where(New TField("E", "Mov_Fecha_Recibido"), OperadoresFiltros.Menor, New TValue(_Param.Fecha_Fin.Date.AddDays(1)))
                Else 'PARA EL TIPO DE MOVIMIENTO DE SALIDA.
                    .Where(New TField("E", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Param.Sucursal))
                    .Where(New TField("E", "Mov_Fecha"), OperadoresFiltros.MayorOIgual, New TValue(_Param.Fecha_Inicio.Date))
                    .Where(New TField("E", "Mov_Fecha"), OperadoresFiltros.Menor, New TValue(_Param.Fecha_Fin.Date.AddDays(1)))
                End If
                If IsNothing(_Param.Bodegas) Or _Param.Bodegas = "" Then
                    .Where(New TField("E", "Bodega_Destino"), OperadoresFiltros.Igual, New TValue(_Param.Bodega))
                Else
                    .Where(New TField("E", "Bodega_Destino"), OperadoresFiltros.En, New TConjunto(_Param.Bodegas))
                End If
                'Filtro de Tipo de Movimiento
                .Where(New TField("T", "Tipo_Tipo_Movimiento"), OperadoresFiltros.Igual, New TValue(Tipo_Mov_Clasificacion.Tipo_Mov_Clasificacion_Traslados))

                .Where(New TField("T", "Emp_ID"), OperadoresFiltros.Igual, New TField("E", "Emp_ID"))
                .Where(New TField("T", "Tipo_ID"), OperadoresFiltros.Igual, New TField("E", "Tipo_ID"))

                .OrdenBy("S", "Suc_Nombre", TipoOrden.Ascendente)
                .OrdenBy("T", "Tipo_Nombre", TipoOrden.Ascendente)
                .OrdenBy("E", "Mov_Fecha", TipoOrden.Ascendente)
                .OrdenBy("E", "Mov_ID", TipoOrden.Ascendente)
            End If
        End With
    End Sub
    ''' <summary>
    ''' When Dt is Nothing no table is added, and the dataset has no MovimientosTraslados table.
    ''' </summary>
    Protected Overrides Sub LlenarDataSet(ByVal Dt As System.Data.DataTable)
        If Not IsNothing(Dt) Then
            ' The name is set before copying so that the copy keeps it.
            Dt.TableName = "MovimientosTraslados"
            Me._Datos.Tables.Add(GenerarEncabezado(Dt))
        End If
    End Sub
    Private Function GenerarEncabezado(ByVal Dt As System.Data.DataTable) As DataTable
        Dim _Dt As New DataTable("MovimientosTraslados")
        ' Copy replaces the table created on the line above. The returned table takes its
        ' name, schema and rows from Dt.
        _Dt = Dt.Copy()
        Return _Dt
    End Function

End Class
#End Region

#Region "Reporte_ExistenciasNegativas"
''' <summary>
''' Negative stock report. Rows come from the Rep_Inv_ExistenciasNeg stored procedure instead of
''' a built query.
''' </summary>
Public Class TRepInv_ExistenciasNegativas
    Inherits TReporteBase

    Public Sub New(ByVal pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub

    Protected Overrides Sub Generar_Query()
        ' Both are cleared so that only the stored procedure supplies the data.
        _Query = Nothing
        _Union = Nothing
        _Store_Procedure.ResultData = True
        _Store_Procedure.SpName = "Rep_Inv_ExistenciasNeg"
        ' Parameters are added in a fixed order: company, branch list, warehouse list.
        _Store_Procedure.Param(New TValue(_Param.Empresa), TTipoParamSP.Input)


        _Store_Procedure.Param(New TConjuntoString(_Param.Sucursales), TTipoParamSP.Input)
        _Store_Procedure.Param(New TConjuntoString(_Param.Bodegas), TTipoParamSP.Input)
    End Sub
    Protected Overrides Sub LlenarDataSet(ByVal Dt As System.Data.DataTable)
        If Not IsNothing(Dt) Then
            Dt.TableName = "ExistenciasNegativas"
            _Datos.Tables.Add(GenerarEncabezado(Dt))
        End If
    End Sub

    'Encabezado del dataset
    Private Function GenerarEncabezado(ByVal Dt As System.Data.DataTable) As DataTable
        Dim _Dt As New DataTable("ExistenciasNegativas")
        _Dt = Dt.Copy()
        ' Titulo is added empty; every row holds DBNull in it until it is set.
        _Dt.Columns.Add("Titulo")
        Return _Dt
    End Function

End Class
#End Region

#Region "Reporte_Kardex"
''' <summary>
''' Stock card report. Item movements per branch and warehouse over a date range come from the
''' Rep_Inv_Kardex stored procedure.
''' </summary>
Public Class TRepInv_Kardex
    Inherits TReporteBase

    Public Sub New(ByVal pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes")
        _Union = New TUnion(Transaccion.Conexion)
    End Sub

    Protected Overrides Sub Generar_Query()
        _Query = Nothing
        ' This clears the union created in the constructor; only the stored procedure supplies
        ' rows.
        _Union = Nothing
        _Store_Procedure.ResultData = True
        _Store_Procedure.SpName = "Rep_Inv_Kardex"
        ' Parameters are added in a fixed order: company, branches, warehouses, articles,
        ' start date, end date.
        _Store_Procedure.Param(New TValue(_Param.Empresa), TTipoParamSP.Input)
        _Store_Procedure.Param(New TConjuntoString(_Param.Sucursales), TTipoParamSP.Input)
        _Store_Procedure.Param(New TConjuntoString(_Param.Bodegas), TTipoParamSP.Input)
        If _Param.TodosArticulos Then
            ' When all articles are wanted, a single space is sent in place of an article
            ' list.
            _Store_Procedure.Param(New TValue(" "), TTipoParamSP.Input)
        Else
            ' Apostrophes are doubled before the list is built, e.g. A'1 becomes A''1.
            ' Articulos must not be Nothing here, or Replace throws NullReferenceException.
            Dim _Articulos As String = _Param.Articulos.Replace("'", "''")
            _Store_Procedure.Param(New TConjuntoString(_Articulos), TTipoParamSP.Input)
        End If

        _Store_Procedure.Param(New TValue(_Param.Fecha_Inicio), TTipoParamSP.Input)
        _Store_Procedure.Param(New TValue(_Param.Fecha_Fin), TTipoParamSP.Input)
    End Sub
    Protected Overrides Sub LlenarDataSet(ByVal Dt As System.Data.DataTable)
        If Not IsNothing(Dt) Then
            Dt.TableName = "Kardex"
            _Datos.Tables.Add(GenerarEncabezado(Dt))
        End If
    End Sub
    ''' <summary>
    ''' Copies Dt with its name and adds an empty Titulo column; the new table created on the
    ''' next line is replaced by the copy.
    ''' </summary>
    Private Function GenerarEncabezado(ByVal Dt As System.Data.DataTable) As DataTable
        Dim _Dt As New DataTable("Kardex")
        _Dt = Dt.Copy()
        _Dt.Columns.Add("Titulo")
        Return _Dt
    End Function

End Class
#End Region

#End Region

' Builds the product catalog export as one text line per article that can be sold, in fixed-width
' fields joined with semicolons. Generar_Query picks one equivalent code and one reference price
' per article through ranked subqueries, left-joins both onto the article table, and selects the
' single concatenated column. The base class is expected to run _Query and pass the resulting
' table to LlenarDataSet, which stores a copy named "CatalogoProductos" in _Datos.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Public Class TRepFact_CatalogoProductos
    Inherits TReporteBase

    Public Sub New(pParamRep As TParamRep)
        MyBase.New(pParamRep, "DsReportes")
    End Sub

    ''' <summary>
    ''' Each TConcat below takes the previous one as its first operand, so the fields nest in order
    ''' and only the last one, Sk_fechaCambio, is selected. Adding a field means inserting a link in
    ''' this chain and re-pointing the next one at it.
    ''' </summary>
    Protected Overrides Sub Generar_Query()
        ' -- Declaracion de campos agregados.
        Dim Sk_Articador As TConcat = New TConcat(New TField("", "Right('0000000000000' + IsNull(TmpE.Equivalente_Id, A.Articulo_Id), 13)"), New TField("", "'E'", ""), ";")
        ' The code field left-pads with zeros to 13 characters, using the equivalent when one
        ' exists and otherwise the article itself, so article '123' with no equivalent gives
        ' '0000000000123'. The id field left-pads with spaces to 20.
        Dim Sk_IdProducto As TConcat = New TConcat(Sk_Articador, New TField("", "Right(Space(20) + A.Articulo_Id, 20)"), ";")
        ' SubString cuts the name to 25 characters before padding, so longer names are truncated
        ' rather than widening the line; the long name below works the same way at 77.
        Dim Sk_DescripcionCorta As TConcat = New TConcat(Sk_IdProducto, New TField("", "Right(Space(25) + SubString(A.Articulo_Nombre_Corto, 1, 25), 25)"), ";")
        Dim Sk_Descripcion As TConcat = New TConcat(Sk_DescripcionCorta, New TField("", "Right(Space(77) + SubString(A.Articulo_Nombre , 1, 77), 77)"), ";")
        ' These fields are filled with spaces only, so they keep their width in the line but carry
        ' no data.
        Dim Sk_Proveedor As TConcat = New TConcat(Sk_Descripcion, New TField("", "Right(Space(4), 4)"), ";")
        Dim Sk_Marca As TConcat = New TConcat(Sk_Proveedor, New TField("", "Right(Space(4), 4)"), ";")
        Dim Sk_SubMarca As TConcat = New TConcat(Sk_Marca, New TField("", "Right(Space(4), 4)"), ";")
        Dim Sk_Bus As TConcat = New TConcat(Sk_SubMarca, New TField("", "Right(Space(20), 20)"), ";")
        Dim Sk_Generico As TConcat = New TConcat(Sk_Bus, New TField("", "Right(Space(20), 20)"), ";")
        ' The price keeps two decimals and drops the point, then zero-pads to 11. For example,
        ' 12.5 becomes '12.50', then '1250', then '00000001250'. A missing price becomes '0.00',
        ' which gives eleven zeros.
        Dim Sk_PrecioSugerido As TConcat = New TConcat(Sk_Generico, New TField("", "right('00000000000' + REPLACE(convert(varchar, cast( IsNull(TmpPF.AxS_Precio1,0) as numeric(36,2))),'.',''),11)"), ";")
        ' Format with 'yyMMdd' prints both dates as six digits.
        Dim SK_FechaIncurcion As TConcat = New TConcat(Sk_PrecioSugerido, New TField("", "Format(A.Articulo_Fec_Inclusion, 'yyMMdd')"), ";")
        Dim Sk_fechaCambio As TConcat = New TConcat(SK_FechaIncurcion, New TField("", "Format(A.Articulo_Fec_Actualizacion, 'yyMMdd')"), "Catalogo", ";")

        ' -- SubQuery que selecciona los equivalentes de los articulos.
        Dim SubQueryEquivalentes As New TQuery(_Transaccion.Conexion)
        With SubQueryEquivalentes
            .Selected(New TField("AE", "Emp_Id"))
            .Selected(New TField("AE", "Articulo_Id"))
            .Selected(New TField("AE", "Equivalente_Id"))
            ' Within each article, the row with the highest Equivalente_Principal gets Consecutivo
            ' 1.
            .Selected(New TField("", "Row_Number() Over(Partition By AE.Articulo_Id Order By AE.Articulo_Id Asc, AE.Equivalente_Principal Desc) Consecutivo"))
            .From(New TFrom("Articulo_Equivalente", "AE", True))
            .Where(New TField("AE", "Emp_Id"), OperadoresFiltros.igual, New TValue(_Param.Empresa))
        End With

        ' -- Se filtra lo equivalentes.
        Dim TmpEquivalentes As New TQuery(_Transaccion.Conexion)
        With TmpEquivalentes
            .Selected(New TField("TmpAE", "Emp_Id"))
            .Selected(New TField("TmpAE", "Articulo_Id"))
            .Selected(New TField("TmpAE", "Equivalente_Id"))
            .From(New TFrom(SubQueryEquivalentes, "TmpAE"))
            ' Keeping only Consecutivo 1 leaves at most one equivalent per article, so the join
            ' below cannot duplicate catalog lines.
            .Where(New TField("TmpAE", "Consecutivo"), OperadoresFiltros.igual, New TValue(1))
        End With

        ' A left join keeps articles that have no equivalent. Their TmpE columns are null, and the
        ' IsNull in the code field then falls back to Articulo_Id.
        Dim JnTmpEquivalente As New TJoin(TTipoJoin.Left, TmpEquivalentes, "TmpE")
        With JnTmpEquivalente
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.igual, New TField("TmpE", "Emp_Id"))
            .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.igual, New TField("TmpE", "Articulo_Id"))
        End With

        ' -- Subquery que seleccion el precio sugerido
        Dim JnSucursal As TJoin = New TJoin(TTipoJoin.Inner, "Sucursal", "S", True)
        With JnSucursal
            .Where(New TField("AxS", "Emp_Id"), OperadoresFiltros.igual, New TField("S", "Emp_Id"))
            .Where(New TField("AxS", "Suc_Id"), OperadoresFiltros.igual, New TField("S", "Suc_Id"))
        End With

        Dim SubQueryPrecios As New TQuery(_Transaccion.Conexion)
        With SubQueryPrecios
            .Selected(New TField("AxS", "Emp_Id"))
            .Selected(New TField("AxS", "Articulo_Id"))
            .Selected(New TField("AxS", "AxS_Precio1"))
            ' The price is taken from the active branch with the lowest Suc_Id for each article,
            ' and the outer query keeps only that row.
            .Selected(New TField("", "Row_Number() Over(Partition By AxS.Articulo_Id Order By AxS.Articulo_Id Asc, AxS.Suc_Id Asc) Consecutivo"))
            .From(New TFrom("Articulo_x_Sucursal", "AxS", True))
            .From(JnSucursal)
            .Where(New TField("AxS", "Emp_Id"), OperadoresFiltros.igual, New TValue(_Param.Empresa))
            .Where(New TField("S", "Suc_Activo"), OperadoresFiltros.igual, New TValue(1))
        End With

        Dim TmpPrecio As New TQuery(_Transaccion.Conexion)
        With TmpPrecio
            .Selected(New TField("TmpP", "Emp_Id"))
            .Selected(New TField("TmpP", "Articulo_Id"))
            .Selected(New TRound(New TField("TmpP", "AxS_Precio1"), 2, "AxS_Precio1", 0))
            .From(New TFrom(SubQueryPrecios, "TmpP"))
            .Where(New TField("TmpP", "Consecutivo"), OperadoresFiltros.igual, New TValue(1))
        End With

        Dim JnTmpPrecio As New TJoin(TTipoJoin.Left, TmpPrecio, "TmpPF")
        With JnTmpPrecio
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.igual, New TField("TmpPF", "Emp_Id"))
            .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.igual, New TField("TmpPF", "Articulo_Id"))
        End With

        ' -- Query principal.
        With _Query
            .Selected(Sk_fechaCambio)
            .From(New TFrom("Articulo", "A", True))
            .From(JnTmpEquivalente)
            .From(JnTmpPrecio)
            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.igual, New TValue(_Param.Empresa))
            .Where(New TField("A", "Articulo_Activo_Venta"), OperadoresFiltros.igual, New TValue(True))
            ' In SQL Server, ascending order places null values first, so articles without an
            ' equivalent come before those that have one.
            .OrdenBy(New TField("TmpE", "Equivalente_Id"), TipoOrden.Ascendente)
            .OrdenBy(New TField("A", "Articulo_Id"), TipoOrden.Ascendente)
        End With
    End Sub

    ''' <summary>
    ''' A null table adds nothing to _Datos. Otherwise the table is renamed and a copy of it is
    ''' added.
    ''' </summary>
    Protected Overloads Overrides Sub LlenarDataSet(ByVal Dt As DataTable)
        If Not IsNothing(Dt) Then
            Dt.TableName = "CatalogoProductos"
            _Datos.Tables.Add(GenerarEncabezado(Dt))
        End If
    End Sub

    Private Function GenerarEncabezado(Dt As DataTable) As DataTable
        Dim Dt_Encabezado As New DataTable("CatalogoProductos")
        Dt_Encabezado = Dt.Copy()
        Return Dt_Encabezado
    End Function
End Class

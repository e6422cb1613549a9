' Both public lists run one shared query built from Col's Emp_Id, Suc_Id and Articulo_Id, so those
' must be set before either call. The query inner-joins Articulo (A) to the branch row (B). It
' left-joins the article's tax (C), the branch's rate for that tax (D) and the main image (E), so
' an article missing any of these still appears. The Boolean flag only swaps the final filter: the
' article itself, or its substitutes through Articulo_Sugerido. The rows, sorted by name, are
' mapped into TRegArticuloFactAuto records.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

''' <summary>
''' Self-service (autogestión) lookups the façade (015 TCatalogos) calls: the article of Col at
''' the branch of Col, or the articles suggested for it (Articulo_Sugerido), each with its branch
''' price, tax and discount percentages and main image.
''' </summary>
Partial Public Class TArticuloXSucursal

    ''' <summary>
    ''' Returns the article in Col.Articulo_Id, as long as the branch carries it. An article with
    ''' two Impuesto_Articulo rows or two main images appears once per match.
    ''' </summary>
    Public Function Lista_Fact_Autogestion() As List(Of TRegArticuloFactAuto)
        Return Lista_Autogestion(False)
    End Function

    ''' <summary>
    ''' Returns the articles listed as Sustituto_Id of Col.Articulo_Id in Articulo_Sugerido, limited
    ''' to those that have an Articulo_X_Sucursal row for Col's branch.
    ''' </summary>
    Public Function Lista_Sugeridos_Autogestion() As List(Of TRegArticuloFactAuto)
        Return Lista_Autogestion(True)
    End Function

    ''' <summary>
    ''' Nothing on a query failure or exception, with the reason left in _MsgError.
    ''' </summary>
    Private Function Lista_Autogestion(ByVal pSugeridos As Boolean) As List(Of TRegArticuloFactAuto)
        Try
            ' Left joins keep articles with no tax or image; the IsNull expressions in the select
            ' then turn the missing values into 0 or an empty path.
            Dim join As New TJoin(TTipoJoin.Left, "Impuesto_Articulo", "C", True)
            join.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            join.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("C", "Articulo_Id"))
            ' The percentage comes from the branch's Impuesto_Sucursal row, matched through C's
            ' Impuesto_Id and B's Suc_id, so the same tax can have a different rate in each
            ' branch.
            Dim join2 As New TJoin(TTipoJoin.Left, "Impuesto_Sucursal", "D", True)
            join2.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
            join2.Where(New TField("C", "Impuesto_Id"), OperadoresFiltros.Igual, New TField("D", "Impuesto_Id"))
            join2.Where(New TField("D", "Suc_id"), OperadoresFiltros.Igual, New TField("B", "Suc_id"))
            ' Only an image flagged Imagen_Principal = 1 is joined.
            Dim join3 As New TJoin(TTipoJoin.Left, "Articulo_Imagenes", "E", True)
            join3.Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            join3.Where(New TField("E", "Articulo_id"), OperadoresFiltros.Igual, New TField("B", "Articulo_id"))
            join3.Where(New TField("E", "Imagen_Principal"), OperadoresFiltros.Igual, New TValue(1))

            Dim sql As New TQuery(_Transaccion.Conexion)
            sql.Selected(New TField("A", "Articulo_Id"))
            sql.Selected(New TField("A", "Articulo_Nombre"))
            ' Raw SQL expressions are passed as the field name with an empty table alias; the
            ' third argument names the result column that is read back below.
            sql.Selected(New TField("", "Isnull(E.Imagen_Path,'')", "Imagen"))
            sql.Selected(New TField("B", "AxS_Precio1", "Precio"))
            sql.Selected(New TField("", "IsNull(D.Impuesto_Porcentaje,0)", "Impuesto"))
            sql.Selected(New TField("", "IsNull(B.AxS_Porc_Descuento,0)", "Descuento"))
            sql.From(New TFrom("Articulo", "A", True))
            sql.From(New TFrom("Articulo_X_Sucursal", "B", True))
            sql.From(join)
            sql.From(join2)
            sql.From(join3)
            ' These WHERE conditions are what inner-join A and B, so an article without a row for
            ' Col's branch is left out.
            sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            sql.Where(New TField("A", "Articulo_id"), OperadoresFiltros.Igual, New TField("B", "Articulo_id"))
            sql.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            sql.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            ' Suggested mode adds S as another inner source. B must be a substitute of
            ' Col.Articulo_Id: a row S(Emp 1, Articulo 'A', Sustituto 'B') returns article B with
            ' B's branch price and tax.
            If pSugeridos Then
                sql.From(New TFrom("Articulo_Sugerido", "S", True))
                sql.Where(New TField("S", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
                sql.Where(New TField("S", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))
                sql.Where(New TField("S", "Sustituto_Id"), OperadoresFiltros.Igual, New TField("B", "Articulo_Id"))
            Else
                sql.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))
            End If
            sql.OrdenBy("A", "Articulo_Nombre", TipoOrden.Ascendente)
            ' An empty result gives an empty list, not Nothing, so callers can tell "no articles"
            ' apart from a failure.
            If sql.Open Then
                Return (From DR As DataRow In sql.Data.Rows
                        Select New TRegArticuloFactAuto With {.Articulo_Id = DR("Articulo_Id"),
                                                              .Articulo_Nombre = DR("Articulo_Nombre"),
                                                              .Imagen_Principal = DR("Imagen"),
                                                              .Precio = DR("Precio"),
                                                              .Impuesto_Porcentaje = DR("Impuesto"),
                                                              .Descuento_Porcentaje = DR("Descuento")}).ToList
            End If
            _MsgError = sql.MSG_Error
            Return Nothing
        Catch ex As Exception
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function
End Class

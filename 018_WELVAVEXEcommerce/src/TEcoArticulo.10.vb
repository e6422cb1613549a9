' Two lookups build SQL with the TQuery, TJoin and TFrom builders on the current transaction's
' connection. They target the articles whose Articulo_Variable_Conjunto equals _Cols.Articulo_Id
' and map each row into a TRegEcoArticulo carrying the company, article id, image path, attribute
' detail id and two names. The first method returns one image per attribute detail value within a
' branch. The second takes attribute detail ids, finds the articles that carry all of them, and
' returns one image per article. Both number rows with row_number() inside a derived table and
' keep only row 1; errors go to Save_Msg and _MsgError.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES

Partial Public Class TEcoArticulo
    Inherits TManagerTable

    ''' <summary>
    ''' Lists one image per value of the set's image-driving attribute, for example one picture per
    ''' colour, drawn from the set's child articles stocked in branch pSuc_Id. It reads _Cols.Emp_Id
    ''' and _Cols.Articulo_Id, so both must be loaded before the call.
    ''' </summary>
    Public Function Consultar_Imagenes_Articulos_Variacion(pSuc_Id As Integer) As List(Of TRegEcoArticulo)

        Try
            ' An empty id returns Nothing, while a failed query or an empty result returns an
            ' empty list, so callers must handle both.
            If _Cols.Articulo_Id = "" Then
                Return Nothing
            End If

            ' The inner join to Eco_Articulo_X_Sucursal is what lets the pSuc_Id filter below drop
            ' articles not linked to that branch.
            Dim tArticulos As New TJoin(TTipoJoin.Inner, "Eco_Articulo_X_Sucursal", "B")
            tArticulos.Where(New TField("A", "Emp_Id"), OperadoresFiltros.IGUAL, New TField("B", "Emp_Id"))
            tArticulos.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.IGUAL, New TField("B", "Articulo_Id"))

            Dim tImagenes As New TJoin(TTipoJoin.LEFT, "Eco_Articulo_Imagenes", "C")
            tImagenes.Where(New TField("A", "Emp_Id"), OperadoresFiltros.IGUAL, New TField("C", "Emp_Id"))
            tImagenes.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.IGUAL, New TField("C", "Articulo_Id"))

            Dim tDetalleAtributo As New TJoin(TTipoJoin.Inner, "Eco_Articulo_Atributo", "D")
            tDetalleAtributo.Where(New TField("A", "Emp_Id"), OperadoresFiltros.IGUAL, New TField("D", "Emp_Id"))
            tDetalleAtributo.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.IGUAL, New TField("D", "Articulo_Id"))

            ' Second alias of Eco_Articulo_Atributo, joined on the set article rather than the
            ' child, keeping only the set's attributes flagged Representar_Imagen = 1.
            Dim tDetalleValor As New TJoin(TTipoJoin.Inner, "Eco_Articulo_Atributo", "H")
            tDetalleValor.Where(New TField("A", "Emp_Id"), OperadoresFiltros.IGUAL, New TField("H", "Emp_Id"))
            tDetalleValor.Where(New TField("A", "Articulo_Variable_Conjunto"), OperadoresFiltros.IGUAL, New TField("H", "Articulo_Id"))
            tDetalleValor.Where(New TField("H", "Representar_Imagen"), OperadoresFiltros.IGUAL, New TValue(1))

            ' E and F resolve each child attribute row in D to its concrete value, and F must
            ' belong to the same attribute as D.
            Dim tDetalleAtributoValor As New TJoin(TTipoJoin.Inner, "Eco_Articulo_Atributo_Detalle", "E")
            tDetalleAtributoValor.Where(New TField("D", "Articulo_Atributo_Id"), OperadoresFiltros.IGUAL, New TField("E", "Articulo_Atributo_Id"))

            Dim tAtributoDetalle As New TJoin(TTipoJoin.Inner, "Eco_Atributo_Detalle", "F")
            tAtributoDetalle.Where(New TField("F", "Atributo_Detalle_Id"), OperadoresFiltros.IGUAL, New TField("E", "Atributo_Detalle_Id"))
            tAtributoDetalle.Where(New TField("D", "Atributo_Id"), OperadoresFiltros.IGUAL, New TField("F", "Atributo_Id"))

            Dim tAtributo As New TJoin(TTipoJoin.Inner, "Eco_Atributo", "G")
            tAtributo.Where(New TField("D", "Atributo_Id"), OperadoresFiltros.IGUAL, New TField("G", "Atributo_Id"))
            tAtributo.Where(New TField("G", "Emp_Id"), OperadoresFiltros.IGUAL, New TField("A", "Emp_Id"))
            ' Tying G to H restricts the output to values of the image-representing attribute, so
            ' a size attribute on the same child does not yield rows.
            tAtributo.Where(New TField("G", "Atributo_Id"), OperadoresFiltros.IGUAL, New TField("H", "Atributo_Id"))

            Dim tImagenesT As New TQuery(_Transaccion.Conexion)
            tImagenesT.Selected(New TField("A", "Articulo_Id"))
            tImagenesT.Selected(New TField("C", "Imagen_Path"))
            tImagenesT.Selected(New TField("F", "Nombre"))
            tImagenesT.Selected(New TField("G", "Nombre", "NombreAttr"))

            ' The row_number expression rides inside the column text after "E.". Each attribute
            ' detail value forms one partition, ordered by attribute id and then Imagen_Principal
            ' descending. If two red children each have a main and a secondary image, one of the
            ' main images gets id 1; ties between equal rows have no fixed winner.
            tImagenesT.Selected(New TField("E", "Atributo_Detalle_Id, row_number() over (partition by  E.Atributo_Detalle_Id order by  G.Atributo_Id, C.Imagen_Principal desc ) id"))
            tImagenesT.From(New TFrom("Eco_Articulo", "A"))
            ' Each join condition refers only to aliases added by earlier From calls, such as F to
            ' E and G to H, so this order has to be kept.
            tImagenesT.From(tArticulos)
            tImagenesT.From(tImagenes)
            tImagenesT.From(tDetalleAtributo)
            tImagenesT.From(tDetalleValor)
            tImagenesT.From(tAtributo)
            tImagenesT.From(tDetalleAtributoValor)
            tImagenesT.From(tAtributoDetalle)

            tImagenesT.Where(New TField("A", "Emp_Id"), OperadoresFiltros.IGUAL, New TValue(_Cols.Emp_Id))
            tImagenesT.Where(New TField("B", "Suc_Id"), OperadoresFiltros.IGUAL, New TValue(pSuc_Id))
            tImagenesT.Where(New TField("A", "Articulo_Estado"), OperadoresFiltros.IGUAL, New TValue("A"))
            tImagenesT.Where(New TField("A", "Articulo_Variable_Conjunto"), OperadoresFiltros.DIFERENTE, New TValue(""))
            tImagenesT.Where(New TField("A", "Articulo_Variable_Conjunto"), OperadoresFiltros.IGUAL, New TValue(_Cols.Articulo_Id))
            ' Excludes the set article itself, leaving only its variations.
            tImagenesT.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.DIFERENTE, New TField("A", "Articulo_Variable_Conjunto"))
            ' Rows with no image match get a NULL path from the left join, and NULL <> '' is not
            ' true in SQL, so those rows are dropped as well.
            tImagenesT.Where(New TField("C", "Imagen_Path"), OperadoresFiltros.Diferente, New TValue(""))


            ' The numbered query becomes derived table tmp so the outer filter on id = 1 can keep
            ' a single row per Atributo_Detalle_Id.
            Dim tQueryArt As New TQuery(_Transaccion.Conexion)
            With tQueryArt
                .Selected(New TField("tmp", "Articulo_Id"))
                .Selected(New TField("tmp", "Imagen_Path"))
                .Selected(New TField("tmp", "Atributo_Detalle_Id"))
                .Selected(New TField("tmp", "Nombre"))
                .Selected(New TField("tmp", "NombreAttr"))
                .From(New TFrom(tImagenesT, "tmp"))
                .Where(New TField("tmp", "id"), OperadoresFiltros.IGUAL, New TValue(1))
            End With

            If tQueryArt.Open Then
                If tQueryArt.RowCount > 0 Then
                    ' Item indexes follow the Selected order above: F.Nombre goes to
                    ' Articulo_Atributo_Nombre and G.Nombre (NombreAttr) goes to
                    ' Articulo_Atributo_Valor_Nombre, so reordering the Selected calls shifts
                    ' these fields.
                    Return (From P As DataRow In tQueryArt.Data.Rows Select New TRegEcoArticulo With {.Emp_Id = _Cols.Emp_Id, .Articulo_Id = P.Item(0), .Imagen = P.Item(1), .AtributoDetalleID = P.Item(2), .Articulo_Atributo_Nombre = P.Item(3), .Articulo_Atributo_Valor_Nombre = P.Item(4)}).ToList
                End If
            End If
            Return New List(Of TRegEcoArticulo)
        Catch ex As Exception
            ' After the error is logged and kept in _MsgError, the caller still gets an empty list
            ' rather than an exception.
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return New List(Of TRegEcoArticulo)
        End Try

    End Function

    ''' <summary>
    ''' Two steps. The first finds the variation articles of _Cols.Articulo_Id that carry every
    ''' requested attribute detail id. The second returns one image per matching article, labelled
    ''' with the value of the set's image-representing attribute.
    ''' </summary>
    Public Function Consultar_Articulos_Para_Detalle_Variacion(pArtAttrDetIds As Integer()) As List(Of TRegEcoArticulo)

        Try
            Dim tStrAppend As String = ""
            Dim lst_ars As New List(Of String)

            'Verifica q el parametro contenga elementos
            If Not IsNothing(pArtAttrDetIds) AndAlso pArtAttrDetIds.Length > 0 Then
                'Carga una cadena que se envia como parametro para encontrarlos productos que comparten dichos atributos
                If pArtAttrDetIds.Length = 1 Then
                    ' With Option Strict off, the integer converts implicitly to text for the IN
                    ' list.
                    tStrAppend = pArtAttrDetIds(0)
                Else
                    For Each detalleAtributo As Integer In pArtAttrDetIds
                        tStrAppend = tStrAppend & detalleAtributo & ","
                    Next
                    ' Trims the trailing comma; for example, [3, 7] builds "3,7," and becomes
                    ' "3,7".
                    tStrAppend = tStrAppend.Substring(0, tStrAppend.Length - 1)
                End If

                'ARMA LOS JOIN DE LA CONSULTA
                Dim tDetalleValor As New TJoin(TTipoJoin.Inner, "Eco_Articulo_Atributo", "B")
                tDetalleValor.Where(New TField("A", "Articulo_Atributo_Id"), OperadoresFiltros.IGUAL, New TField("B", "Articulo_Atributo_Id"))

                Dim tArticulos As New TJoin(TTipoJoin.Inner, "Eco_Articulo", "C")
                tArticulos.Where(New TField("C", "Articulo_Id"), OperadoresFiltros.IGUAL, New TField("B", "Articulo_Id"))
                tArticulos.Where(New TField("C", "Articulo_Estado"), OperadoresFiltros.IGUAL, New TValue("A"))
                tArticulos.Where(New TField("C", "Emp_Id"), OperadoresFiltros.IGUAL, New TValue(_Cols.Emp_Id))
                ' Only active variations of this company qualify, and the set article itself is
                ' excluded.
                tArticulos.Where(New TField("C", "Articulo_Id"), OperadoresFiltros.DIFERENTE, New TField("C", "Articulo_Variable_Conjunto"))

                ' LIMPIA Y PREPARA CONSULTA DE DATOS
                Dim tQuery As New TQuery(_Transaccion.Conexion)
                'SELECT
                tQuery.Selected(New TField("C", "Articulo_Id"))
                ' Counts how many of the requested details each article matched, for use by the
                ' HAVING clause.
                tQuery.Selected(New TField("COUNT(C.Articulo_Id)"))
                'FROM
                tQuery.From(New TFrom("Eco_Articulo_Atributo_Detalle", "A"))
                tQuery.From(tDetalleValor)
                tQuery.From(tArticulos)
                'WHERE
                tQuery.Where(New TField("A", "Atributo_Detalle_Id"), OperadoresFiltros.En, New TConjunto(tStrAppend))
                tQuery.Where(New TField("C", "Articulo_Variable_Conjunto"), OperadoresFiltros.IGUAL, New TValue(_Cols.Articulo_Id))

                ' The HAVING clause is appended to the group column text. With [3, 7], an article
                ' holding both gets a count of 2 and is kept, while one holding only 3 gets 1 and
                ' is dropped. Duplicate ids raise the required count without adding matches, so
                ' [5, 5] finds nothing.
                tQuery.GroupBy("C", "Articulo_Id having count(C.Articulo_Id) = " & pArtAttrDetIds.Length)

                If tQuery.Open AndAlso tQuery.RowCount > 0 Then
                    'Carga los ids de articulos
                    lst_ars = (From p As DataRow In tQuery.Data.Rows Select CStr(p.Item(0))).ToList
                End If

            End If

            'Verifica la ejecucion anterior
            If lst_ars.Count > 0 Then

                'TABLA TEMPORAL CON ID DE IMAGENES
                Dim qIdImg As New TQuery(_Transaccion.Conexion)
                ' Derived table that numbers each article's images, putting the main image first.
                qIdImg.From(New TFrom("Eco_Articulo_Imagenes", True))
                qIdImg.Selected(New TField("Articulo_Id"))
                qIdImg.Selected(New TField("Imagen_Path"))
                qIdImg.Selected(New TField("row_number() over (partition by  Articulo_Id order by Imagen_Principal  desc ) id"))
                qIdImg.Where(New TField("Emp_Id"), OperadoresFiltros.IGUAL, New TValue(_Cols.Emp_Id))
                Dim tStrArticulos = ""
                For Each tArticulo In lst_ars
                    ' Each id is quoted and its single quotes are doubled before it goes into the
                    ' IN list.
                    tStrArticulos += "'" & Replace(tArticulo, "'", "''") & "',"
                Next
                ' lst_ars is non-empty at this point, so the string always ends with a comma that
                ' can be removed.
                tStrArticulos = tStrArticulos.Substring(0, tStrArticulos.Length - 1)
                qIdImg.Where(New TField("Articulo_Id"), OperadoresFiltros.En, New TConjunto(tStrArticulos))

                'ARMA LOS JOIN DE LA CONSULTA
                'tabla imagenes de articulo de variacion
                Dim tDetalleValor As New TJoin(TTipoJoin.Inner, "Eco_Articulo_Atributo", "B")
                tDetalleValor.Where(New TField("B", "Emp_Id"), OperadoresFiltros.IGUAL, New TValue(_Cols.Emp_Id))
                tDetalleValor.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.IGUAL, New TField("B", "Articulo_Id"))

                Dim tDetalleAtributoValor As New TJoin(TTipoJoin.Inner, "Eco_Articulo_Atributo_Detalle", "C")
                tDetalleAtributoValor.Where(New TField("C", "Articulo_Atributo_Id"), OperadoresFiltros.IGUAL, New TField("B", "Articulo_Atributo_Id"))

                Dim tAtributoDetalle As New TJoin(TTipoJoin.Inner, "Eco_Atributo_Detalle", "D")
                tAtributoDetalle.Where(New TField("D", "Atributo_Detalle_Id"), OperadoresFiltros.IGUAL, New TField("C", "Atributo_Detalle_Id"))

                Dim tArticulos As New TJoin(TTipoJoin.Inner, "Eco_Articulo", "E")
                tArticulos.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.IGUAL, New TField("E", "Articulo_Id"))

                Dim tArticulosAtributo As New TJoin(TTipoJoin.Inner, "Eco_Articulo_Atributo", "F")
                tArticulosAtributo.Where(New TField("F", "Articulo_Id"), OperadoresFiltros.IGUAL, New TField("E", "Articulo_Variable_Conjunto"))
                tArticulosAtributo.Where(New TField("F", "Emp_Id"), OperadoresFiltros.IGUAL, New TField("E", "Emp_Id"))
                tArticulosAtributo.Where(New TField("F", "Representar_Imagen"), OperadoresFiltros.IGUAL, New TValue(1))

                'alias para Articulo_Atributo y Eco_Atributo para concatenar
                Dim tAtributo As New TJoin(TTipoJoin.Inner, "Eco_Atributo", "G")
                tAtributo.Where(New TField("D", "Atributo_Id"), OperadoresFiltros.IGUAL, New TField("G", "Atributo_Id"))
                tAtributo.Where(New TField("G", "Emp_Id"), OperadoresFiltros.IGUAL, New TField("B", "Emp_Id"))
                ' Requiring G to match both D's and F's attribute keeps only the detail of the
                ' image-driving attribute, giving one row per article.
                tAtributo.Where(New TField("G", "Atributo_Id"), OperadoresFiltros.IGUAL, New TField("F", "Atributo_Id"))

                ' LIMPIA Y PREPARA CONSULTA DE DATOS
                Dim tQuery As New TQuery(_Transaccion.Conexion)
                'SELECT
                tQuery.Selected(New TField("A", "Articulo_Id"))
                tQuery.Selected(New TField("A", "Imagen_Path"))
                tQuery.Selected(New TField("C", "Atributo_Detalle_Id"))
                tQuery.Selected(New TField("D", "Nombre"))
                tQuery.Selected(New TField("G", "Nombre", "NombreAttr"))
                'FROM
                tQuery.From(New TFrom(qIdImg, "A"))
                tQuery.From(tDetalleValor)
                tQuery.From(tDetalleAtributoValor)
                tQuery.From(tAtributoDetalle)
                tQuery.From(tArticulos)
                tQuery.From(tArticulosAtributo)
                tQuery.From(tAtributo)
                ' Keeps each article's first-ranked image. Articles with no image row drop out of
                ' the inner from.
                tQuery.Where(New TField("A", "id"), OperadoresFiltros.IGUAL, New TValue(1))
                If tQuery.Open Then
                    If tQuery.RowCount > 0 Then
                        ' Column mapping matches the first method: the detail name goes to
                        ' Articulo_Atributo_Nombre and the attribute name to
                        ' Articulo_Atributo_Valor_Nombre.
                        Return (From p As DataRow In tQuery.Data.Rows Select New TRegEcoArticulo With {.Emp_Id = _Cols.Emp_Id, .Articulo_Id = p.Item(0), .Imagen = p.Item(1), .AtributoDetalleID = p.Item(2), .Articulo_Atributo_Nombre = p.Item(3), .Articulo_Atributo_Valor_Nombre = p.Item(4)}).ToList
                    End If
                End If
            End If

            ' Nothing covers a null or empty id array, no article holding all the ids, a failed
            ' open, and zero rows. Unlike the first method, this one never returns an empty list.
            Return Nothing

        Catch ex As Exception
            ' Failures are logged and kept in _MsgError, and the method returns Nothing, the same
            ' as for "not found".
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try

    End Function

End Class

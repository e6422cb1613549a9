' Builds and runs article-listing queries for one company through the TQuery builder over the
' inherited transaction connection, and maps the result rows into TRegArticulo records. Lista uses
' one of two query shapes, chosen by EsDevProveedor. One is a general catalogue list with a
' computed Suelto column. The other joins Articulo_x_Proveedor and keeps only the given supplier's
' articles. Lista_Filtros_Categorias left-joins the article to Departamento, Marca, Casa,
' Tipo_Articulo and a category chain read from the deepest level upward, then filters by the sets
' carried in the parameter. Both methods return an empty list when the query does not open, and
' Nothing after an exception, with the message left in _MsgError.
Option Strict Off
Option Explicit On
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports Welvavex.Parametros
Imports System.Data.SqlClient
Imports WELVAVEX.Torverix
Imports WELVAVEX.MENSAJES

Partial Public Class TArticulo
	Inherits WELVAVEX.AccesoTablas.TManagerTable


    ''' <summary>
    ''' Returns the matching articles ordered by name. If Q.Open is false the result is an empty
    ''' list; if an exception is thrown it is Nothing, so callers can tell the two cases apart.
    ''' </summary>
    Public Function Lista(ByVal [Param] As ParamFilter) As List(Of TRegArticulo)
        Try

            Dim Articulos As New List(Of TRegArticulo)
            ' Receives the code from Determina_Equivalente, and only when filtering by code.
            Dim Articulo_Equi As String = ""
            Dim Q As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)

            ' Without EsDevProveedor only the Articulo table is queried. With it, the query also
            ' needs Articulo_x_Proveedor and maps different columns.
            If Not [Param].EsDevProveedor Then
                ' The computed Suelto column is based on Articulo_Codigo_Padre: AddWhen maps an
                ' empty parent code to "NO", and "SI" is the value given to the constructor for
                ' the other case.
                Dim Suelto As New TCase(New TField("A", "Articulo_Codigo_Padre"), New TValue("SI"), "[Suelto]")
                Suelto.AddWhen(New TValue(""), New TValue("NO"))

                Q.Selected(New TField("A", "Articulo_Id", "Id"))
                Q.Selected(New TField("A", "Articulo_Nombre", "Nombre"))
                Q.Selected(New TField("A", "Articulo_Codigo_Principal", "Principal"))
                Q.Selected(New TField("A", "Articulo_Factor_Unidades", "Factor"))
                Q.Selected(Suelto)

                Q.From(New TFrom("Articulo", "A", True))
                ' Emp_Id can stay unqualified here because Articulo is the only table in FROM; the
                ' supplier branch qualifies it since two tables share the column.
                Q.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue([Param].Empresa))

                ' When the flag is set, articles marked as external service are left out.
                If [Param].Filtrar_Servicio_Externo Then
                    Q.Where(New TField("Articulo_Servicio_Externo"), OperadoresFiltros.Igual, New TValue(False))
                End If

                ' Code filter: if Determina_Equivalente returns a code that differs from the typed
                ' one, that code must match exactly. Otherwise the typed code is used as a
                ' pattern. For example, a typed "123" resolved to "A-9" gives an exact match on
                ' "A-9", while a typed "123" that comes back unchanged gives a pattern match on
                ' "123".
                If [Param].TipoFiltro = TParam.Codigo Then
                    Articulo_Equi = Determina_Equivalente([Param].Empresa, [Param].Articulo)
                    If Articulo_Equi <> [Param].Articulo Then
                        Q.Where(New TField("A", "Articulo_ID"), OperadoresFiltros.Igual, New TValue(Articulo_Equi))
                    Else
                        Q.Where(New TField("A", "Articulo_ID"), OperadoresFiltros.Parecido, New TConjunto([Param].Articulo))
                    End If
                ElseIf [Param].TipoFiltro = TParam.Nombre Then
                    ' The field text is the expression Articulo_Nombre + A.Articulo_Id, so one
                    ' pattern is compared against name and code together.
                    Q.Where(New TField("A", "Articulo_Nombre + A.Articulo_Id"), OperadoresFiltros.Parecido, New TConjunto([Param].Nombre))
                End If

                Q.OrdenBy("A", "Articulo_Nombre", TipoOrden.Ascendente)
            Else
                ' The supplier branch selects Servicio_Externo instead of the Suelto case, and the
                ' mapping below reads that alias.
                Q.Selected(New TField("A", "Articulo_Id", "Id"))
                Q.Selected(New TField("A", "Articulo_Nombre", "Nombre"))
                Q.Selected(New TField("A", "Articulo_Codigo_Principal", "Principal"))
                Q.Selected(New TField("A", "Articulo_Factor_Unidades", "Factor"))
                Q.Selected(New TField("A", "Articulo_Servicio_Externo", "Servicio_Externo"))

                Q.From(New TFrom("Articulo", "A", True))
                ' The second table is tied to Articulo only by the column-to-column conditions
                ' added after the code and name filters.
                Q.From(New TFrom("Articulo_x_Proveedor", "B", True))

                Q.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue([Param].Empresa))
                ' Rows with a blank Articulo_Id are excluded.
                Q.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Diferente, New TValue(""))

                ' Unless Incluir_Hijos is requested, only articles with an empty
                ' Articulo_Codigo_Padre are kept.
                If [Param].TipoElemento <> Incluir_Hijos Then
                    Q.Where(New TField("Articulo_Codigo_Padre"), OperadoresFiltros.Igual, New TValue(""))
                End If

                If [Param].Filtrar_Servicio_Externo Then
                    Q.Where(New TField("Articulo_Servicio_Externo"), OperadoresFiltros.Igual, New TValue(False))
                End If

                If [Param].TipoFiltro = TParam.Codigo Then
                    Articulo_Equi = Determina_Equivalente([Param].Empresa, [Param].Articulo)

                    If Articulo_Equi <> [Param].Articulo Then
                        Q.Where(New TField("A", "Articulo_ID"), OperadoresFiltros.Igual, New TValue(Articulo_Equi))
                    Else
                        Q.Where(New TField("A", "Articulo_ID"), OperadoresFiltros.Parecido, New TConjunto([Param].Articulo))
                    End If

                ElseIf [Param].TipoFiltro = TParam.Nombre Then
                    ' In this branch the name pattern is compared against Articulo_Nombre alone,
                    ' not against name plus code.
                    Q.Where(New TField("A", "Articulo_Nombre"), OperadoresFiltros.Parecido, New TConjunto([Param].Nombre))
                End If

                Q.Where(New TField("B", "Prov_Id"), OperadoresFiltros.Igual, New TValue([Param].Proveedor))
                ' These two column comparisons act as the join between A and B; without them every
                ' supplier row would pair with every article.
                Q.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
                Q.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))

                Q.OrdenBy("A", "Articulo_Nombre", TipoOrden.Ascendente)

            End If

            ' The Select aliases ("Id", "Nombre", "Principal", "Factor", "Suelto",
            ' "Servicio_Externo") are the keys used to read each row, so renaming one means
            ' changing both places.
            If Q.Open Then
                If Not [Param].EsDevProveedor Then
                    ' Es_Suelto receives the "SI"/"NO" text produced by the CASE column.
                    Return Q.Data.Rows.Cast(Of Object).Select(Function(A) New TRegArticulo With {
                        .Articulo_Id = A("Id"),
                        .Nombre = A("Nombre"),
                        .Codigo_Principal = A("Principal"),
                        .Factor_Unidades = A("Factor"),
                        .Es_Suelto = A("Suelto")
                    }).ToList
                Else
                    ' The supplier mapping fills Servicio_Externo and leaves Es_Suelto at its
                    ' default.
                    Return Q.Data.Rows.Cast(Of Object).Select(Function(A) New TRegArticulo With {
                        .Articulo_Id = A("Id"),
                        .Nombre = A("Nombre"),
                        .Codigo_Principal = A("Principal"),
                        .Servicio_Externo = A("Servicio_Externo")
                    }).ToList
                End If
            End If

            ' Reached only when the query did not open.
            Return Articulos
        Catch ex As Exception
            ' The error is both logged and kept in _MsgError, so callers can read it after
            ' receiving Nothing.
            Save_Msg(Me, ex.Message, "Lista")
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns only Id and Nombre for articles of the company that match every filter set in the
    ''' parameter, with the same empty-list and Nothing results as Lista.
    ''' </summary>
    Public Function Lista_Filtros_Categorias(ByVal [Param] As ParamFilter) As List(Of TRegArticulo)
        Try

            Dim Lista As New List(Of TRegArticulo)
            Dim Q As New TQuery(Me._Transaccion.Conexion)

            ' Every join is a left join, so an article with no related row is still returned,
            ' unless a WHERE condition on that joined table rules the row out.
            Dim _Dep As New TJoin(TTipoJoin.Left, "Departamento", "B", True)
            _Dep.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            _Dep.Where(New TField("A", "Depto_Id"), OperadoresFiltros.Igual, New TField("B", "Depto_Id"))

            Dim _Marca As New TJoin(TTipoJoin.Left, "Marca", "C", True)
            _Marca.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            _Marca.Where(New TField("A", "Marca_Id"), OperadoresFiltros.Igual, New TField("C", "Marca_Id"))

            Dim _Casa As New TJoin(TTipoJoin.Left, "Casa", "D", True)
            _Casa.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
            _Casa.Where(New TField("A", "Casa_Id"), OperadoresFiltros.Igual, New TField("D", "Casa_Id"))

            Dim _Tipo As New TJoin(TTipoJoin.Left, "Tipo_Articulo", "E", True)
            _Tipo.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("E", "Emp_Id"))
            _Tipo.Where(New TField("A", "Tipo_Articulo_Id"), OperadoresFiltros.Igual, New TField("E", "Tipo_Articulo_Id"))

            ' F must match all six key columns, which means the complete category path down to the
            ' fourth subcategory level.
            Dim _SubCategoria4 As New TJoin(TTipoJoin.Left, "SubCategoria4_Articulo", "F", True)
            _SubCategoria4.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("F", "Emp_Id"))
            _SubCategoria4.Where(New TField("A", "Categoria_Id"), OperadoresFiltros.Igual, New TField("F", "Categoria_Id"))
            _SubCategoria4.Where(New TField("A", "SubCategoria_Id"), OperadoresFiltros.Igual, New TField("F", "SubCategoria_Id"))
            _SubCategoria4.Where(New TField("A", "SubCategoria2_Id"), OperadoresFiltros.Igual, New TField("F", "SubCategoria2_Id"))
            _SubCategoria4.Where(New TField("A", "SubCategoria3_Id"), OperadoresFiltros.Igual, New TField("F", "SubCategoria3_Id"))
            _SubCategoria4.Where(New TField("A", "SubCategoria4_Id"), OperadoresFiltros.Igual, New TField("F", "SubCategoria4_Id"))

            Dim _SubCategoria3 As New TJoin(TTipoJoin.Left, "SubCategoria3_Articulo", "G", True)
            _SubCategoria3.Where(New TField("F", "Emp_Id"), OperadoresFiltros.Igual, New TField("G", "Emp_Id"))
            _SubCategoria3.Where(New TField("F", "Categoria_Id"), OperadoresFiltros.Igual, New TField("G", "Categoria_Id"))
            _SubCategoria3.Where(New TField("F", "SubCategoria_Id"), OperadoresFiltros.Igual, New TField("G", "SubCategoria_Id"))
            _SubCategoria3.Where(New TField("F", "SubCategoria2_Id"), OperadoresFiltros.Igual, New TField("G", "SubCategoria2_Id"))
            _SubCategoria3.Where(New TField("F", "SubCategoria3_Id"), OperadoresFiltros.Igual, New TField("G", "SubCategoria3_Id"))

            Dim _SubCategoria2 As New TJoin(TTipoJoin.Left, "SubCategoria2_Articulo", "H", True)
            _SubCategoria2.Where(New TField("G", "Emp_Id"), OperadoresFiltros.Igual, New TField("H", "Emp_Id"))
            _SubCategoria2.Where(New TField("G", "Categoria_Id"), OperadoresFiltros.Igual, New TField("H", "Categoria_Id"))
            _SubCategoria2.Where(New TField("G", "SubCategoria_Id"), OperadoresFiltros.Igual, New TField("H", "SubCategoria_Id"))
            _SubCategoria2.Where(New TField("G", "SubCategoria2_Id"), OperadoresFiltros.Igual, New TField("H", "SubCategoria2_Id"))

            Dim _SubCategoria As New TJoin(TTipoJoin.Left, "SubCategoria_Articulo", "I", True)
            _SubCategoria.Where(New TField("H", "Emp_Id"), OperadoresFiltros.Igual, New TField("I", "Emp_Id"))
            _SubCategoria.Where(New TField("H", "Categoria_Id"), OperadoresFiltros.Igual, New TField("I", "Categoria_Id"))
            _SubCategoria.Where(New TField("H", "SubCategoria_Id"), OperadoresFiltros.Igual, New TField("I", "SubCategoria_Id"))

            Dim _Categoria As New TJoin(TTipoJoin.Left, "Categoria_Articulo", "J", True)
            _Categoria.Where(New TField("I", "Emp_Id"), OperadoresFiltros.Igual, New TField("J", "Emp_Id"))
            _Categoria.Where(New TField("I", "Categoria_Id"), OperadoresFiltros.Igual, New TField("J", "Categoria_Id"))

            ' _SubCategoria4 through _Categoria are added in chain order, so each alias exists
            ' before a later join refers to it.
            With Q
                .Selected(New TField("A", "Articulo_Id", "Id"))
                .Selected(New TField("A", "Articulo_Nombre", "Nombre"))
                .From(New TFrom("Articulo", "A", True))
                .From(_Dep)
                .From(_Casa)
                .From(_Marca)
                .From(_Tipo)
                .From(_SubCategoria4)
                .From(_SubCategoria3)
                .From(_SubCategoria2)
                .From(_SubCategoria)
                .From(_Categoria)

                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue([Param].Empresa))
                ' All set filters are added unconditionally; what an empty set does is left to
                ' TConjunto and TQuery.
                .Where(New TField("A", "Depto_Id"), OperadoresFiltros.En, New TConjunto([Param].Departamentos))
                .Where(New TField("A", "Casa_Id"), OperadoresFiltros.En, New TConjunto([Param].Casas))
                .Where(New TField("A", "Marca_Id"), OperadoresFiltros.En, New TConjunto([Param].Marcas))
                ' The category selection is checked against the Consecutivo column of the
                ' fourth-level row F, not against the separate category id columns on A.
                .Where(New TField("F", "Consecutivo"), OperadoresFiltros.En, New TConjunto([Param].Consecutivos))
                .Where(New TField("A", "Tipo_Articulo_id"), OperadoresFiltros.En, New TConjunto([Param].TipoArticulos))
                ' As in Lista, the pattern is compared against name and code concatenated.
                .Where(New TField("A", "Articulo_Nombre + A.Articulo_Id"), OperadoresFiltros.Parecido, New TConjunto([Param].Nombre))
            End With

            ' Only the Id and Nombre aliases are read into each record.
            If Q.Open Then
                Return Q.Data.Rows.Cast(Of Object).Select(Function(A) New TRegArticulo With {
                        .Articulo_Id = A("Id"),
                        .Nombre = A("Nombre")
                    }).ToList
            End If

            Return Lista
        Catch ex As Exception
            ' This method also logs under the name "Lista", so its log entries look the same as
            ' those of the other method.
            Save_Msg(Me, ex.Message, "Lista")
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

End Class

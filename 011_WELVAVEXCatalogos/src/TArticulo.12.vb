Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.Torverix
Imports WELVAVEX.MENSAJES
Imports Welvavex.Parametros

Partial Public Class TArticulo
    Inherits TManagerTable

    ''' <summary>
    ''' Returns articles reached through the category tree; the tree's depth comes from the general
    ''' parameters read on the transaction's connection. It returns an empty list when the query
    ''' does not open and Nothing when an exception is raised, with the message kept in _MsgError.
    ''' </summary>
    Public Function Lista_Filtrar_Asociar_Categorias(ByVal pParam As ParamFilter) As List(Of TRegArticulo)
        Try
            Dim Lista As New List(Of TRegArticulo)
            Dim Equivalente As String = ""

            ' If Load fails, regParam stays a freshly created record, so SubNivelesCategoria holds
            ' whatever default that new record carries.
            Dim regParam As New TRegParamGenerales
            Dim ParamG As New Welvavex.Parametros.TParametrosGeneral(_Transaccion.Conexion)
            If (ParamG.Load) Then
                regParam = ParamG.Param
            End If

            ' Each level joins to its parent on the parent's full key prefix: B1 matches A1 on
            ' company and category, C1 adds SubCategoria_Id, D1 adds SubCategoria2_Id, and E1 adds
            ' SubCategoria3_Id. All four joins are built here, but C1 to E1 are added to the query
            ' only at the depths checked further down.
            Dim JoinCat2 As New TJoin(TTipoJoin.Inner, "SubCategoria_Articulo", "B1", True)
            With JoinCat2
                .Where(New TField("A1", "Emp_Id"), OperadoresFiltros.Igual, New TField("B1", "Emp_Id"))
                .Where(New TField("A1", "Categoria_Id"), OperadoresFiltros.Igual, New TField("B1", "Categoria_Id"))
            End With
            Dim JoinCat3 As New TJoin(TTipoJoin.Inner, "SubCategoria2_Articulo", "C1", True)
            With JoinCat3
                .Where(New TField("C1", "Emp_Id"), OperadoresFiltros.Igual, New TField("B1", "Emp_Id"))
                .Where(New TField("C1", "Categoria_Id"), OperadoresFiltros.Igual, New TField("B1", "Categoria_Id"))
                .Where(New TField("C1", "SubCategoria_Id"), OperadoresFiltros.Igual, New TField("B1", "SubCategoria_Id"))
            End With
            Dim JoinCat4 As New TJoin(TTipoJoin.Inner, "SubCategoria3_Articulo", "D1", True)
            With JoinCat4
                .Where(New TField("D1", "Emp_Id"), OperadoresFiltros.Igual, New TField("C1", "Emp_Id"))
                .Where(New TField("D1", "Categoria_Id"), OperadoresFiltros.Igual, New TField("C1", "Categoria_Id"))
                .Where(New TField("D1", "SubCategoria_Id"), OperadoresFiltros.Igual, New TField("C1", "SubCategoria_Id"))
                .Where(New TField("D1", "SubCategoria2_Id"), OperadoresFiltros.Igual, New TField("C1", "SubCategoria2_Id"))
            End With
            Dim JoinCat5 As New TJoin(TTipoJoin.Inner, "SubCategoria4_Articulo", "E1", True)
            With JoinCat5
                .Where(New TField("E1", "Emp_Id"), OperadoresFiltros.Igual, New TField("D1", "Emp_Id"))
                .Where(New TField("E1", "Categoria_Id"), OperadoresFiltros.Igual, New TField("D1", "Categoria_Id"))
                .Where(New TField("E1", "SubCategoria_Id"), OperadoresFiltros.Igual, New TField("D1", "SubCategoria_Id"))
                .Where(New TField("E1", "SubCategoria2_Id"), OperadoresFiltros.Igual, New TField("D1", "SubCategoria2_Id"))
                .Where(New TField("E1", "SubCategoria3_Id"), OperadoresFiltros.Igual, New TField("D1", "SubCategoria3_Id"))
            End With
            Dim JoinArt As New TJoin(TTipoJoin.Inner, "Articulo", "A", True)

            ' Links the articles to the deepest level in use, matching on that level's whole key.
            ' For example, with SubNivelesCategoria = 3 the articles join to C1 on company,
            ' category, SubCategoria_Id and SubCategoria2_Id, and only JoinCat3 is added, so D1
            ' and E1 never appear in the SQL.
            With JoinArt
                Select Case regParam.SubNivelesCategoria
                    Case 5
                        .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("E1", "Emp_Id"))
                        .Where(New TField("A", "Categoria_Id"), OperadoresFiltros.Igual, New TField("E1", "Categoria_Id"))
                        .Where(New TField("A", "SubCategoria_Id"), OperadoresFiltros.Igual, New TField("E1", "SubCategoria_Id"))
                        .Where(New TField("A", "SubCategoria2_Id"), OperadoresFiltros.Igual, New TField("E1", "SubCategoria2_Id"))
                        .Where(New TField("A", "SubCategoria3_Id"), OperadoresFiltros.Igual, New TField("E1", "SubCategoria3_Id"))
                        .Where(New TField("A", "SubCategoria4_Id"), OperadoresFiltros.Igual, New TField("E1", "SubCategoria4_Id"))
                    Case 4
                        .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("D1", "Emp_Id"))
                        .Where(New TField("A", "Categoria_Id"), OperadoresFiltros.Igual, New TField("D1", "Categoria_Id"))
                        .Where(New TField("A", "SubCategoria_Id"), OperadoresFiltros.Igual, New TField("D1", "SubCategoria_Id"))
                        .Where(New TField("A", "SubCategoria2_Id"), OperadoresFiltros.Igual, New TField("D1", "SubCategoria2_Id"))
                        .Where(New TField("A", "SubCategoria3_Id"), OperadoresFiltros.Igual, New TField("D1", "SubCategoria3_Id"))
                    Case 3
                        .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("C1", "Emp_Id"))
                        .Where(New TField("A", "Categoria_Id"), OperadoresFiltros.Igual, New TField("C1", "Categoria_Id"))
                        .Where(New TField("A", "SubCategoria_Id"), OperadoresFiltros.Igual, New TField("C1", "SubCategoria_Id"))
                        .Where(New TField("A", "SubCategoria2_Id"), OperadoresFiltros.Igual, New TField("C1", "SubCategoria2_Id"))
                    Case 2
                        .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B1", "Emp_Id"))
                        .Where(New TField("A", "Categoria_Id"), OperadoresFiltros.Igual, New TField("B1", "Categoria_Id"))
                        .Where(New TField("A", "SubCategoria_Id"), OperadoresFiltros.Igual, New TField("B1", "SubCategoria_Id"))
                End Select
            End With

            Dim JoinProveedores As New TJoin(TTipoJoin.Inner, "Articulo_x_Proveedor", "B", True)
            JoinProveedores.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("B", "Articulo_Id"))

            Dim Obj As New WELVAVEX.AccesoDatos.TQuery(Me._Transaccion.Conexion)
            Obj.Selected(New TField("A", "Articulo_Id"))
            Obj.Selected(New TField("A", "Emp_Id"))
            Obj.Selected(New TField("A", "Articulo_Nombre"))
            ' The order of the From calls matters because each join refers to aliases declared
            ' before it: A1, then B1, then any of C1 to E1, then A.
            Obj.From(New TFrom("Categoria_Articulo", "A1", True))
            Obj.From(JoinCat2)
            If (regParam.SubNivelesCategoria >= 3) Then Obj.From(JoinCat3)
            If (regParam.SubNivelesCategoria >= 4) Then Obj.From(JoinCat4)
            If (regParam.SubNivelesCategoria >= 5) Then Obj.From(JoinCat5)
            Obj.From(JoinArt)
            Obj.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pParam.Empresa))

            If (pParam.Casas <> "Todas") Then Obj.Where(New TField("A", "Casa_Id"), OperadoresFiltros.En, New TConjunto(pParam.Casas))
            ' The category filter matches the Consecutivo of the same deepest level the articles
            ' joined to, so Categorias is read as a set of that level's consecutive numbers. At
            ' depth 4, for example, it tests D1.Consecutivo.
            If pParam.Categorias <> "Todas" Then
                Select Case regParam.SubNivelesCategoria
                    Case 5
                        Obj.Where(New TField("E1", "Consecutivo"), OperadoresFiltros.En, New TConjunto(pParam.Categorias))
                    Case 4
                        Obj.Where(New TField("D1", "Consecutivo"), OperadoresFiltros.En, New TConjunto(pParam.Categorias))
                    Case 3
                        Obj.Where(New TField("C1", "Consecutivo"), OperadoresFiltros.En, New TConjunto(pParam.Categorias))
                    Case 2
                        Obj.Where(New TField("B1", "Consecutivo"), OperadoresFiltros.En, New TConjunto(pParam.Categorias))
                End Select
            End If

            ' When Determina_Equivalente returns a code different from the one typed, the query
            ' asks for that code exactly. Otherwise the typed code is used as a Parecido pattern.
            If pParam.TipoFiltro = TParam.Articulo Then
                Equivalente = Determina_Equivalente(pParam.Empresa, pParam.Articulo)
                If (Equivalente <> pParam.Articulo) Then
                    Obj.Where(New TField("A", "Articulo_ID"), OperadoresFiltros.Igual, New TValue(Equivalente))
                Else
                    Obj.Where(New TField("A", "Articulo_ID"), OperadoresFiltros.Parecido, New TConjunto(pParam.Articulo))
                End If
            ElseIf pParam.TipoFiltro = TParam.Nombre Then
                ' The name and code are joined into one expression so a single pattern can match
                ' either of them.
                Obj.Where(New TField("A", "Articulo_Nombre + A.Articulo_Id"), OperadoresFiltros.Parecido, New TConjunto(pParam.Nombre))
            End If

            ' Results come back sorted by article name, ascending.
            Obj.OrdenBy("A", "Articulo_Nombre", TipoOrden.Ascendente)

            ' An article with several matching suppliers would produce one row per supplier, so
            ' DISTINCT keeps one row per article.
            If pParam.Proveedores <> "Todos" Then
                Obj.Distinct = True 'Excluir Componentes Repetidos
                Obj.From(JoinProveedores)
                Obj.Where(New TField("B", "Prov_Id"), OperadoresFiltros.En, New TConjunto(pParam.Proveedores))
            End If

            Obj.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pParam.Empresa))

            If (pParam.Casas <> "Todas") Then Obj.Where(New TField("A", "Casa_Id"), OperadoresFiltros.En, New TConjunto(pParam.Casas))

            ' Articles whose Articulo_Servicio_Externo equals 1 are left out.
            Obj.Where(New TField("A", "Articulo_Servicio_Externo"), OperadoresFiltros.Diferente, New TValue(1))

            ' The LINQ projection copies only Articulo_Id and Articulo_Nombre; Emp_Id is selected
            ' but not carried into the records.
            If Obj.Open Then
                Lista = (From A In Obj.Data.Rows Select New TRegArticulo With {.Articulo_Id = A("Articulo_Id"), .Nombre = A("Articulo_Nombre")}).ToList
            End If

            Return Lista
        Catch ex As System.Exception
            ' The error is logged through Save_Msg and also kept in _MsgError, so callers should
            ' check for Nothing and read that field.
            Save_Msg(Me, ex.Message, "Lista_Filtrar_Asociar")
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns articles filtered straight on Articulo without the category tree. Free text is
    ''' searched through equivalence codes, and suppliers, houses and categories narrow the result.
    ''' On error it logs, sets _MsgError and returns Nothing.
    ''' </summary>
    Public Function Lista_Filtrar_Asociar(ByVal pParam As ParamFilter) As List(Of TRegArticulo)
        Try
            Dim Lista As New List(Of TRegArticulo)

            Dim JoinProveedores As New TJoin(TTipoJoin.Inner, "Articulo_x_Proveedor", "B", True)
            JoinProveedores.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("B", "Articulo_Id"))

            Dim Obj As New WELVAVEX.AccesoDatos.TQuery(Me._Transaccion.Conexion)
            Obj.Selected(New TField("A", "Articulo_Id"))
            Obj.Selected(New TField("A", "Emp_Id"))
            Obj.Selected(New TField("A", "Articulo_Nombre"))
            Obj.From(New TFrom("Articulo", "A", True))

            ' With an empty Filtro there is no equivalence join, so articles without equivalences
            ' are still returned. Once a Filtro is given, the inner join keeps only articles that
            ' have at least one Articulo_Equivalente row, and DISTINCT folds their several
            ' equivalences into one row.
            If (pParam.Filtro <> "") Then

                Obj.Distinct = True 'Excluir Componentes Repetidos

                Dim JoinEquivalencia As New TJoin(TTipoJoin.Inner, "Articulo_Equivalente", "E", True)
                JoinEquivalencia.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("E", "Articulo_Id"))
                JoinEquivalencia.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("E", "Emp_Id"))
                Obj.From(JoinEquivalencia)

                ' The expression covers two aliases, so the alias argument is empty and the
                ' columns are qualified inside the text. The pattern can match either the article
                ' name or an equivalence code.
                Obj.Where(New TField("", "A.Articulo_Nombre + E.Equivalente_Id"), OperadoresFiltros.Parecido, New TConjunto(pParam.Filtro))
            End If

            ' If the equivalence join already set Distinct, setting it again changes nothing; the
            ' supplier join alone can also repeat rows.
            If pParam.Proveedores <> "Todos" Then
                Obj.Distinct = True 'Excluir Componentes Repetidos
                Obj.From(JoinProveedores)
                Obj.Where(New TField("B", "Prov_Id"), OperadoresFiltros.En, New TConjunto(pParam.Proveedores))
            End If

            Obj.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pParam.Empresa))

            ' Casas is passed as a set for an IN test against Casa_Id.
            If (pParam.Casas <> "Todas") Then Obj.Where(New TField("A", "Casa_Id"), OperadoresFiltros.En, New TConjunto(pParam.Casas))

            ' Subcategorias is applied whenever Categorias is restricted, so in that case the
            ' caller must also give a subcategory set. The two IN tests are independent, so any
            ' category in the set paired with any subcategory in the set passes.
            If (pParam.Categorias <> "Todas") Then
                Obj.Where(New TField("A", "Categoria_Id"), OperadoresFiltros.En, New TConjunto(pParam.Categorias))
                Obj.Where(New TField("A", "Subcategoria_Id"), OperadoresFiltros.En, New TConjunto(pParam.Subcategorias))
            End If

            Obj.Where(New TField("A", "Articulo_Servicio_Externo"), OperadoresFiltros.Diferente, New TValue(1))

            ' If the query does not open, the empty list created at the start is returned.
            If Obj.Open Then
                Lista = (From A In Obj.Data.Rows Select New TRegArticulo With {.Articulo_Id = A("Articulo_Id"), .Nombre = A("Articulo_Nombre")}).ToList
            End If

            Return Lista
        Catch ex As System.Exception
            Save_Msg(Me, ex.Message, "Lista_Filtrar_Asociar")
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function
End Class

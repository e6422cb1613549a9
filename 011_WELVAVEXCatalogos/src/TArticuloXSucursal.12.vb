' Collects, for each article at each selected branch, its cost, discount, six margins and six
' prices, and copies them into a temporary table. Obtener_Consulta_Principal builds, but does not
' run, a SELECT that walks Categoria_Articulo down to the configured sub-category depth, then
' Articulo, Articulo_X_Sucursal and Sucursal. It filters by the class's company, branch, article,
' provider, casa and category lists. Insertar_Datos_Consulta_Principal wraps that query as TMP in
' an INSERT ... SELECT, reading the aliases the first method assigns, so the two must change
' together. Both methods report failure the same way: the message goes to Save_Msg and _MsgError,
' and the caller gets Nothing or False.
Option Strict Off
Imports System.Data
Imports System.Data.SqlClient
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports Welvavex.Parametros
Imports WELVAVEX.MENSAJES

Partial Public Class TArticuloXSucursal
    Inherits TManagerTable

#Region "Descuentos Y Precios  "
    ''' <summary>
    ''' Returns the built TQuery, or Nothing when _Empresa is not positive, when _Sucursales is
    ''' empty, or when any step throws. pForma_Precio_Ult_Costo only chooses which cost column
    ''' appears as Costo.
    ''' </summary>
    Private Function Obtener_Consulta_Principal(ByVal pForma_Precio_Ult_Costo As Boolean) As TQuery
        Dim Query As TQuery = Nothing
        Dim TSU As TRegParamGenerales = Nothing
        ' TSU is set only when the general parameters load. Its SubNivelesCategoria then decides
        ' three things: which sub-category joins are added, which level Articulo joins to, and
        ' which level the category list filters on.
        Dim TG As TParametrosGeneral = New TParametrosGeneral(Me._Transaccion.Conexion)
        If TG.Load() Then
            TSU = TG.Param
        End If
        Try
            ' VB's And evaluates both tests. When either test fails, the Else branch throws, so no
            ' query is built without a company and a branch list.
            If _Empresa > 0 And Not String.IsNullOrEmpty(_Sucursales) Then
                '______________________________________________________________________________________________________
                Dim J As New TJoin(TTipoJoin.Left, "Sucursal", "B", True)
                With J
                    .Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
                    .Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
                End With
                '______________________________________________________________________________________________________
                Dim J2 As New TJoin(TTipoJoin.Left, "SubCategoria_Articulo", "B1", True)
                With J2
                    .Where(New TField("A1", "Emp_Id"), OperadoresFiltros.Igual, New TField("B1", "Emp_Id"))
                    .Where(New TField("A1", "Categoria_Id"), OperadoresFiltros.Igual, New TField("B1", "Categoria_Id"))
                End With
                '______________________________________________________________________________________________________
                Dim J3 As New TJoin(TTipoJoin.Left, "SubCategoria2_Articulo", "C1", True)
                With J3
                    .Where(New TField("C1", "Emp_Id"), OperadoresFiltros.Igual, New TField("B1", "Emp_Id"))
                    .Where(New TField("C1", "Categoria_Id"), OperadoresFiltros.Igual, New TField("B1", "Categoria_Id"))
                    .Where(New TField("C1", "SubCategoria_Id"), OperadoresFiltros.Igual, New TField("B1", "SubCategoria_Id"))
                End With
                '______________________________________________________________________________________________________
                Dim J4 As New TJoin(TTipoJoin.Left, "SubCategoria3_Articulo", "D1", True)
                With J4
                    .Where(New TField("D1", "Emp_Id"), OperadoresFiltros.Igual, New TField("C1", "Emp_Id"))
                    .Where(New TField("D1", "Categoria_Id"), OperadoresFiltros.Igual, New TField("C1", "Categoria_Id"))
                    .Where(New TField("D1", "SubCategoria_Id"), OperadoresFiltros.Igual, New TField("C1", "SubCategoria_Id"))
                    .Where(New TField("D1", "SubCategoria2_Id"), OperadoresFiltros.Igual, New TField("C1", "SubCategoria2_Id"))
                End With
                '______________________________________________________________________________________________________
                Dim J5 As New TJoin(TTipoJoin.Left, "SubCategoria4_Articulo", "E1", True)
                With J5
                    .Where(New TField("E1", "Emp_Id"), OperadoresFiltros.Igual, New TField("D1", "Emp_Id"))
                    .Where(New TField("E1", "Categoria_Id"), OperadoresFiltros.Igual, New TField("D1", "Categoria_Id"))
                    .Where(New TField("E1", "SubCategoria_Id"), OperadoresFiltros.Igual, New TField("D1", "SubCategoria_Id"))
                    .Where(New TField("E1", "SubCategoria2_Id"), OperadoresFiltros.Igual, New TField("D1", "SubCategoria2_Id"))
                    .Where(New TField("E1", "SubCategoria3_Id"), OperadoresFiltros.Igual, New TField("D1", "SubCategoria3_Id"))
                End With
                '______________________________________________________________________________________________________
                Dim J6 As New TJoin(TTipoJoin.Left, "Articulo_X_Sucursal", "A", True)
                With J6
                    .Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
                    .Where(New TField("C", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))
                    ' The raw SQL is split around the Igual operator using empty aliases, so the
                    ' two halves read together as ((C.Articulo_Codigo_Padre = '') Or
                    ' (C.Articulo_Codigo_Padre <> '' And Articulo_Hijo_Hereda_Precio = 0)). The
                    ' parentheses balance only across both halves. Example: a child with
                    ' Hereda_Precio = 1 fails both sides, gets no A row, and is later dropped by
                    ' the WHERE on A.Emp_Id.
                    .Where(New TField("", "((C.Articulo_Codigo_Padre"), OperadoresFiltros.Igual, New TField("", "'') Or (C.Articulo_Codigo_Padre <> '' And Articulo_Hijo_Hereda_Precio = 0))"))


                End With
                '______________________________________________________________________________________________________
                Dim J7 As New TJoin(TTipoJoin.Left, "Articulo", "C", True)
                With J7
                    ' Each case uses the alias that the matching >= tests below add: Hasta_SC4
                    ' uses E1 (J5), Hasta_SC3 uses D1 (J4), Hasta_SC2 uses C1 (J3), and Hasta_SC1
                    ' uses B1 (J2).
                    Select Case TSU.SubNivelesCategoria
                        Case EnumSubCategoria.Hasta_SC4
                            .Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("E1", "Emp_Id"))
                            .Where(New TField("C", "Categoria_Id"), OperadoresFiltros.Igual, New TField("E1", "Categoria_Id"))
                            .Where(New TField("C", "SubCategoria_Id"), OperadoresFiltros.Igual, New TField("E1", "SubCategoria_Id"))
                            .Where(New TField("C", "SubCategoria2_Id"), OperadoresFiltros.Igual, New TField("E1", "SubCategoria2_Id"))
                            .Where(New TField("C", "SubCategoria3_Id"), OperadoresFiltros.Igual, New TField("E1", "SubCategoria3_Id"))
                            .Where(New TField("C", "SubCategoria4_Id"), OperadoresFiltros.Igual, New TField("E1", "SubCategoria4_Id"))
                        Case EnumSubCategoria.Hasta_SC3
                            .Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("D1", "Emp_Id"))
                            .Where(New TField("C", "Categoria_Id"), OperadoresFiltros.Igual, New TField("D1", "Categoria_Id"))
                            .Where(New TField("C", "SubCategoria_Id"), OperadoresFiltros.Igual, New TField("D1", "SubCategoria_Id"))
                            .Where(New TField("C", "SubCategoria2_Id"), OperadoresFiltros.Igual, New TField("D1", "SubCategoria2_Id"))
                            .Where(New TField("C", "SubCategoria3_Id"), OperadoresFiltros.Igual, New TField("D1", "SubCategoria3_Id"))
                        Case EnumSubCategoria.Hasta_SC2
                            .Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("C1", "Emp_Id"))
                            .Where(New TField("C", "Categoria_Id"), OperadoresFiltros.Igual, New TField("C1", "Categoria_Id"))
                            .Where(New TField("C", "SubCategoria_Id"), OperadoresFiltros.Igual, New TField("C1", "SubCategoria_Id"))
                            .Where(New TField("C", "SubCategoria2_Id"), OperadoresFiltros.Igual, New TField("C1", "SubCategoria2_Id"))
                        Case EnumSubCategoria.Hasta_SC1
                            .Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("B1", "Emp_Id"))
                            .Where(New TField("C", "Categoria_Id"), OperadoresFiltros.Igual, New TField("B1", "Categoria_Id"))
                            .Where(New TField("C", "SubCategoria_Id"), OperadoresFiltros.Igual, New TField("B1", "SubCategoria_Id"))
                    End Select
                    ' The casa filter sits in the ON clause of a LEFT join, so an article of
                    ' another casa leaves C null rather than removing a row. The A join then finds
                    ' nothing, and the WHERE on A.Emp_Id removes the row.
                    If Not String.IsNullOrEmpty(_Casas) Then
                        .Where(New TField("C", "Casa_Id"), OperadoresFiltros.En, New TConjunto(_Casas))
                    End If
                End With
                '******************************************************************************************************
                Dim Q_Proveedores As TQuery = Nothing
                '******************************************************************************************************
                If Not String.IsNullOrEmpty(_Proveedores) Then
                    ' Built only when a provider list is given, for the same company as the main
                    ' query. It is later used as the set for an IN test on A.Articulo_Id, behind
                    ' the same emptiness check.
                    Q_Proveedores = New TQuery(Me._Transaccion.Conexion)
                    With Q_Proveedores
                        .Distinct = True
                        .Selected(New TField("P", "Articulo_Id"))
                        .From(New TFrom("Articulo_x_Proveedor", "P", True))
                        .Where(New TField("P", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Empresa))
                        .Where(New TField("P", "Prov_Id"), OperadoresFiltros.En, New TConjunto(_Proveedores))
                    End With
                End If
                '******************************************************************************************************
                Query = New TQuery(Me._Transaccion.Conexion)
                With Query

                    ' Insertar_Datos_Consulta_Principal reads these aliases from TMP, so renaming
                    ' one breaks the insert.
                    .Selected(New TField("A", "Emp_Id", "Emp"))
                    .Selected(New TField("A", "Suc_Id", "Suc"))
                    .Selected(New TField("B", "Suc_Tipo", "Tipo"))
                    .Selected(New TField("A", "Articulo_Id", "Art"))

                    ' Both branches use the alias Costo: AxS_Costo_Bruto when the flag is True,
                    ' AxS_Costo_Actual otherwise.
                    If pForma_Precio_Ult_Costo Then
                        .Selected(New TField("A", "AxS_Costo_Bruto", "Costo"))
                    Else
                        .Selected(New TField("A", "AxS_Costo_Actual", "Costo"))
                    End If

                    .Selected(New TField("A", "AxS_Descuento", "Des"))
                    .Selected(New TField("A", "AxS_Pronto_Pago", "PP"))
                    ' The six margins and six prices map one-to-one onto the Margen*_Ant and
                    ' Precio*_Ant columns of the temporary table.
                    .Selected(New TField("A", "AxS_Margen1", "Margen1_Ant"))
                    .Selected(New TField("A", "AxS_Margen2", "Margen2_Ant"))
                    .Selected(New TField("A", "AxS_Margen3", "Margen3_Ant"))
                    .Selected(New TField("A", "AxS_Margen4", "Margen4_Ant"))
                    .Selected(New TField("A", "AxS_Margen5", "Margen5_Ant"))
                    .Selected(New TField("A", "AxS_Margen6", "Margen6_Ant"))
                    .Selected(New TField("A", "AxS_Precio1", "Precio1_Ant"))
                    .Selected(New TField("A", "AxS_Precio2", "Precio2_Ant"))
                    .Selected(New TField("A", "AxS_Precio3", "Precio3_Ant"))
                    .Selected(New TField("A", "AxS_Precio4", "Precio4_Ant"))
                    .Selected(New TField("A", "AxS_Precio5", "Precio5_Ant"))
                    .Selected(New TField("A", "AxS_Precio6", "Precio6_Ant"))
                    .Selected(New TField("A", "AxS_Limite_Desc", "LimiteDesc"))

                    .Selected(New TField("C", "Articulo_Factor_Unitario"))
                    .Selected(New TField("C", "Articulo_Codigo_Hijo"))
                    .Selected(New TField("C", "Articulo_Codigo_Padre"))
                    .Selected(New TField("C", "Articulo_Hijo_Hereda_Precio"))

                    ' Order matters because each ON clause may refer only to aliases already
                    ' introduced: A1, then B1, then any of C1, D1 and E1, then C (which needs the
                    ' deepest level), then A (which needs C), then B (which needs A).
                    .From(New TFrom("Categoria_Articulo", "A1", True))
                    .From(J2)

                    ' Example: SubNivelesCategoria = 4 (Hasta_SC3) passes the tests for 3 and 4
                    ' but not 5. J3 and J4 are added, J5 is skipped, and J7 joins on D1.
                    If TSU.SubNivelesCategoria >= EnumSubCategoria.Hasta_SC2 Then
                        .From(J3)
                    End If

                    If TSU.SubNivelesCategoria >= EnumSubCategoria.Hasta_SC3 Then
                        .From(J4)
                    End If

                    If TSU.SubNivelesCategoria >= EnumSubCategoria.Hasta_SC4 Then
                        .From(J5)
                    End If

                    .From(J7)

                    .From(J6)

                    .From(J)
                    ' A null A.Emp_Id never equals _Empresa, so this WHERE discards every row
                    ' whose LEFT joins did not reach Articulo_X_Sucursal. In effect the chain acts
                    ' as inner joins down to A.
                    .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Empresa))


                    If Not String.IsNullOrEmpty(_Proveedores) Then
                        ' No literal value is passed here; the provider subquery is the set for
                        ' the IN test.
                        .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.En, Nothing, Q_Proveedores)
                    End If

                    If Not String.IsNullOrEmpty(_Sucursales) Then
                        .Where(New TField("A", "Suc_Id"), OperadoresFiltros.En, New TConjunto(_Sucursales))
                    Else
                        .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Mayor, New TValue(0))
                    End If

                    If Not String.IsNullOrEmpty(_Articulos) Then
                        .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.En, New TConjunto(_Articulos))
                    Else
                        ' Without an article list, only empty article ids are excluded, so every
                        ' other article of the chosen branches is returned.
                        .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Diferente, New TValue(""))
                    End If

                    ' The list is matched against Consecutivo of the same deepest level the
                    ' Articulo join uses, so it must hold consecutives of that level, not of
                    ' Categoria.
                    If _Categorias.Length <> 0 Then
                        ' Categorias que acepta el reporte (en forma de arreglo)
                        Select Case TSU.SubNivelesCategoria
                            Case EnumSubCategoria.Hasta_SC4
                                .Where(New TField("E1", "Consecutivo"), OperadoresFiltros.En, New TConjunto(_Categorias))
                            Case EnumSubCategoria.Hasta_SC3
                                .Where(New TField("D1", "Consecutivo"), OperadoresFiltros.En, New TConjunto(_Categorias))
                            Case EnumSubCategoria.Hasta_SC2
                                .Where(New TField("C1", "Consecutivo"), OperadoresFiltros.En, New TConjunto(_Categorias))
                            Case EnumSubCategoria.Hasta_SC1
                                .Where(New TField("B1", "Consecutivo"), OperadoresFiltros.En, New TConjunto(_Categorias))
                        End Select
                    End If
                End With
                '********************************************************************************************************************************************
                Return Query
            Else
                ' The caller never sees this exception. The Catch stores its message in _MsgError
                ' and the method falls through to Return Nothing.
                Throw New Exception("Los datos no son válidos.")
            End If
        Catch ex As Exception
            ' Every error while building the query ends here, so callers must test the result for
            ' Nothing and read _MsgError.
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Inserts the rows of pQuery into pTablaTemporal in a single INSERT ... SELECT that uses
    ''' pQuery as TMP. pQuery must expose Emp, Suc, Art, Precio1_Ant to Precio6_Ant and Margen1_Ant
    ''' to Margen6_Ant, as Obtener_Consulta_Principal's query does. Returns True on success, or
    ''' False with _MsgError set.
    ''' </summary>
    Private Function Insertar_Datos_Consulta_Principal(ByVal pTablaTemporal As String, ByVal pQuery As TQuery) As Boolean
        Try
            Dim Temp_Tabla_Al_Insert As New TInsert(Me._Transaccion.Conexion)
            With Temp_Tabla_Al_Insert
                .Table = pTablaTemporal
                .Into("Emp_Id", New TField("TMP", "Emp"))
                .Into("Suc_Id", New TField("TMP", "Suc"))
                .Into("Articulo_Id", New TField("TMP", "Art"))
                .Into("Precio1_Ant", New TField("TMP", "Precio1_Ant"))
                .Into("Precio2_Ant", New TField("TMP", "Precio2_Ant"))
                .Into("Precio3_Ant", New TField("TMP", "Precio3_Ant"))
                .Into("Precio4_Ant", New TField("TMP", "Precio4_Ant"))
                .Into("Precio5_Ant", New TField("TMP", "Precio5_Ant"))
                .Into("Precio6_Ant", New TField("TMP", "Precio6_Ant"))
                .Into("Margen1_Ant", New TField("TMP", "Margen1_Ant"))
                .Into("Margen2_Ant", New TField("TMP", "Margen2_Ant"))
                .Into("Margen3_Ant", New TField("TMP", "Margen3_Ant"))
                .Into("Margen4_Ant", New TField("TMP", "Margen4_Ant"))
                .Into("Margen5_Ant", New TField("TMP", "Margen5_Ant"))
                .Into("Margen6_Ant", New TField("TMP", "Margen6_Ant"))
                ' Valor1 to Valor6 are constants taken from the class fields, so every inserted
                ' row gets the same six values. Porc_Impuesto and Impuesto start at 0 on every
                ' row.
                .Into("Valor1", New TValue(_Valor1))
                .Into("Valor2", New TValue(_Valor2))
                .Into("Valor3", New TValue(_Valor3))
                .Into("Valor4", New TValue(_Valor4))
                .Into("Valor5", New TValue(_Valor5))
                .Into("Valor6", New TValue(_Valor6))
                .Into("Porc_Impuesto", New TValue(0))
                .Into("Impuesto", New TValue(0))

                .From(New TFrom(pQuery, "TMP"))

                ' A failed Execute becomes an exception carrying the insert's MSG_Error prefixed
                ' by the method name, so it is logged and stored like any other error before False
                ' is returned.
                If .Execute Then
                    Return True
                Else
                    Throw New Exception("Insertar_Datos_Consulta_Principal: " & .MSG_Error)
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

#End Region


End Class

''' <summary>
''' The values of TRegParamGenerales.SubNivelesCategoria: how many category levels are in use,
''' counting Categoria itself (2 = down to SubCategoria, 5 = down to SubCategoria4).
''' </summary>
Public Enum EnumSubCategoria
    ''' <summary>
    ''' The &gt;= tests in Obtener_Consulta_Principal rely on these values rising with depth.
    ''' Example: Hasta_SC3 = 4 passes the tests against 3 and 4 but not 5, so J3 and J4 are joined
    ''' and J5 is not.
    ''' </summary>
    Hasta_SC1 = 2
    Hasta_SC2 = 3
    Hasta_SC3 = 4
    Hasta_SC4 = 5
End Enum

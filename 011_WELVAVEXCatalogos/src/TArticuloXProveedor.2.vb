' Queries and associations over the Articulo_x_Proveedor table, built with TQuery using aliases A,
' B and C, where joins are written as Where equalities between fields of two aliases. Every List
' method follows one pattern. On a successful open it sets _Eof, clears the object, adds the
' result table to the shared _Data, blanks _MsgError and initializes _Cols. On failure it logs
' through MENSAJES, stores the text in _MsgError and returns False. The association methods read
' their keys from _Cols, or from the first two tables of _Data, and hand each article to
' AsociarArticulo_Detalle or VerificarArticuloEnProveedor, so those members must be filled before
' the calls.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Partial Public Class TArticuloXProveedor
    Inherits TManagerTable
#Region "Variables"
#End Region

#Region "Function"
    ''' <summary>
    ''' Lists the providers linked to one article of one company, joining A to Proveedor on both
    ''' Emp_Id and Prov_Id. Columns are aliased Id, Nombre, Parte, Factor and Costo, the same names
    ''' the article listings below use for their own rows.
    ''' </summary>
    Public Function ListPXA(ByVal Param As ParamFilter) As Boolean
        Try
            Dim Sql As New TQuery(_Transaccion.Conexion)
            Sql.Selected(New TField("A", "Prov_Id", "Id"))
            Sql.Selected(New TField("B", "Prov_Nombre", "Nombre"))
            Sql.Selected(New TField("A", "Prov_Parte", "Parte"))
            Sql.Selected(New TField("A", "Prov_Factor_Empaque", "Factor"))
            Sql.Selected(New TField("A", "Prov_costo", "Costo"))
            Sql.From(New TFrom("Articulo_x_Proveedor", "A", True))
            Sql.From(New TFrom("Proveedor", "B", True))
            Sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            Sql.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(Param.Articulo))
            Sql.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            Sql.Where(New TField("B", "Prov_Id"), OperadoresFiltros.Igual, New TField("A", "Prov_Id"))
            ' A Codigo filter narrows to the provider Param.Id and a Nombre filter needs an exact
            ' name match (Igual, not the Parecido used elsewhere); any other TipoFiltro adds no
            ' provider filter.
            If Param.TipoFiltro = TParam.Codigo Then
                Sql.Where(New TField("A", "Prov_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            ElseIf Param.TipoFiltro = TParam.Nombre Then
                Sql.Where(New TField("B", "Prov_Nombre"), OperadoresFiltros.Igual, New TValue(Param.Nombre))
            End If
            ' Only 0 or 1 restricts by the foreign flag; any other value, for example 2, returns
            ' foreign and local providers alike.
            If Param.ProvExtranjero = 0 Or Param.ProvExtranjero = 1 Then
                Sql.Where(New TField("B", "Prov_Extranjero"), OperadoresFiltros.Igual, New TValue(Param.ProvExtranjero))
            End If

            If Sql.Open Then
                ' _Eof is True exactly when the query returned no rows, so an empty result is
                ' still a success with Return True.
                _Eof = IIf(Sql.RowCount <= 0, True, False)
                ' Clear runs only after a successful open, so a failed query leaves whatever was
                ' loaded earlier in _Data.
                Clear()
                _Data.Tables.Add(Sql.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                MENSAJES.Metodos.Save_Msg(Me, Sql.MSG_Error, "ListPXA")
                _MsgError = Sql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns the packing factor for the full key already in _Cols (Emp_Id, Articulo_Id, Prov_Id),
    ''' taken from the first matching row; _Data, _Eof and _Cols are left untouched.
    ''' </summary>
    Public Function ListKey_Factor() As Double
        Try
            Dim Sql As New TQuery(_Transaccion.Conexion)
            Sql.Selected(New TField("A", "Prov_Factor_Empaque"))
            Sql.From(New TFrom("Articulo_x_Proveedor", "A", True))
            Sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Sql.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))
            Sql.Where(New TField("A", "Prov_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Prov_Id))
            If Sql.Open Then
                If Sql.RowCount > 0 Then
                    ' CDbl on a DBNull value throws, which the Catch below turns into 0.
                    Return CDbl(Sql.Data.Rows(0)("Prov_Factor_Empaque"))
                End If
            End If
        Catch ex As Exception
            ' An exception is logged and yields 0. When the open fails or no row matches, control reaches
            ' the end of the function and the Double default of 0 is returned, so callers cannot
            ' treat 0 as a valid factor.
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' Lists the articles linked to providers of one company, joined to Articulo_Info for the name
    ''' and the category, house and external-service filters.
    ''' </summary>
    Public Function ListAXP(ByVal Param As ParamFilter) As Boolean
        Try
            Dim Sql As New TQuery(_Transaccion.Conexion)
            Sql.Selected(New TField("A", "Articulo_Id", "Id"))
            Sql.Selected(New TField("B", "Articulo_Nombre", "Nombre"))
            Sql.Selected(New TField("A", "Prov_Parte", "Parte"))
            Sql.Selected(New TField("A", "Prov_Factor_Empaque", "Factor"))
            Sql.Selected(New TField("A", "Prov_costo", "Costo"))
            Sql.From(New TFrom("Articulo_x_Proveedor", "A", True))
            Sql.From(New TFrom("Articulo_Info", "B", True))
            Sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            ' A Proveedor of 0 drops the provider filter, so every provider's articles of the
            ' company are listed.
            If Not Param.Proveedor = 0 Then
                Sql.Where(New TField("A", "Prov_Id"), OperadoresFiltros.Igual, New TValue(Param.Proveedor))
            End If
            Sql.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            Sql.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))
            ' When set, articles flagged as external service are excluded; when not set, they are
            ' listed with the rest.
            If Param.Filtrar_Servicio_Externo Then
                Sql.Where(New TField("B", "Articulo_Servicio_Externo"), OperadoresFiltros.Igual, New TValue(False))
            End If
            If Param.TipoFiltro = TParam.Codigo Then
                ' The code filter uses the value Determina_Equivalente returns for the given
                ' company and article, not Param.Articulo directly, so the row matched can carry a
                ' different Articulo_Id than the one passed in.
                Sql.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(Determina_Equivalente(Param.Empresa, Param.Articulo)))
            ElseIf Param.TipoFiltro = TParam.Nombre Then
                ' Name search uses Parecido with a TConjunto, a partial match, unlike the exact
                ' provider-name match in ListPXA.
                Sql.Where(New TField("B", "Articulo_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            End If
            ' Categoria, Subcategoria and Casa each filter only when non-zero; zero means no
            ' restriction on that column.
            If Param.Categoria <> 0 Then
                Sql.Where(New TField("B", "Categoria_Id"), OperadoresFiltros.Igual, New TValue(Param.Categoria))
            End If
            If Param.Subcategoria <> 0 Then
                Sql.Where(New TField("B", "SubCategoria_Id"), OperadoresFiltros.Igual, New TValue(Param.Subcategoria))
            End If
            If Param.Casa <> 0 Then
                Sql.Where(New TField("B", "Casa_Id"), OperadoresFiltros.Igual, New TValue(Param.Casa))
            End If
            If Sql.Open Then
                _Eof = IIf(Sql.RowCount <= 0, True, False)
                Clear()
                _Data.Tables.Add(Sql.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                MENSAJES.Metodos.Save_Msg(Me, Sql.MSG_Error, "ListAXP")
                _MsgError = Sql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same provider-article listing as ListAXP, joined also to Articulo_x_Bodega, with an extra
    ''' Disponible column. Category, subcategory and house filters are not applied here. Because C
    ''' is joined per warehouse row, an article stocked in three warehouses of one provider appears
    ''' three times unless Sucursal or Bodega narrows it.
    ''' </summary>
    Public Function ListAXPXSXB(ByVal Param As ParamFilter) As Boolean
        Try
            Dim Sql As New TQuery(_Transaccion.Conexion)
            Sql.Selected(New TField("A", "Articulo_Id", "Id"))
            Sql.Selected(New TField("B", "Articulo_Nombre", "Nombre"))
            Sql.Selected(New TField("A", "Prov_Parte", "Parte"))
            Sql.Selected(New TField("A", "Prov_Factor_Empaque", "Factor"))
            Sql.Selected(New TField("A", "Prov_costo", "Costo"))
            ' Disponible is stock minus committed quantity; with AXB_Existencia 10 and
            ' AxB_Comprometido 3 the column holds 7.
            Sql.Selected(New TExpOperation(New TField("C", "AXB_Existencia"), OperacionExp.Resta, New TField("C", "AxB_Comprometido"), "Disponible"))
            Sql.From(New TFrom("Articulo_x_Proveedor", "A", True))
            Sql.From(New TFrom("Articulo_Info", "B", True))
            Sql.From(New TFrom("Articulo_x_Bodega", "C", True))
            Sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            If Not Param.Proveedor = 0 Then
                Sql.Where(New TField("A", "Prov_Id"), OperadoresFiltros.Igual, New TValue(Param.Proveedor))
            End If
            Sql.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            Sql.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))
            If Param.Filtrar_Servicio_Externo Then
                Sql.Where(New TField("B", "Articulo_Servicio_Externo"), OperadoresFiltros.Igual, New TValue(False))
            End If
            ' C is joined to B rather than to A; since B already equals A on Emp_Id and
            ' Articulo_Id, the stock rows belong to the same article.
            Sql.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            Sql.Where(New TField("C", "Articulo_Id"), OperadoresFiltros.Igual, New TField("B", "Articulo_Id"))
            If Param.TipoFiltro = TParam.Codigo Then
                Sql.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(Determina_Equivalente(Param.Empresa, Param.Articulo)))
            ElseIf Param.TipoFiltro = TParam.Nombre Then
                Sql.Where(New TField("B", "Articulo_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            End If
            ' Sucursal and Bodega filter only when non-zero; with both 0 every branch and
            ' warehouse row of the article is returned.
            If Param.Sucursal <> 0 Then
                Sql.Where(New TField("C", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Param.Sucursal))
            End If
            If Param.Bodega <> 0 Then
                Sql.Where(New TField("C", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(Param.Bodega))
            End If
            If Sql.Open Then
                _Eof = IIf(Sql.RowCount <= 0, True, False)
                Clear()
                _Data.Tables.Add(Sql.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                MENSAJES.Metodos.Save_Msg(Me, Sql.MSG_Error, "ListAXSXB")
                _MsgError = Sql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Lists articles with warehouse stock straight from Articulo, without any provider. Factor
    ''' comes from the article's unit factor and Costo is a constant, so the rows carry the same
    ''' aliases as ListAXPXSXB except Parte.
    ''' </summary>
    Public Function ListARXSUCXBOD(ByVal Param As ParamFilter) As Boolean
        Try
            Dim Sql As New TQuery(_Transaccion.Conexion)
            Sql.Selected(New TField("B", "Articulo_Id", "Id"))
            Sql.Selected(New TField("B", "Articulo_Nombre", "Nombre"))
            Sql.Selected(New TField("B", "Articulo_Factor_Unitario", "Factor"))
            ' A field with no table alias and the value 0 supplies the Costo column, so every row
            ' reports a cost of 0.
            Sql.Selected(New TField("", 0, "Costo"))
            Sql.Selected(New TExpOperation(New TField("C", "AXB_Existencia"), OperacionExp.Resta, New TField("C", "AxB_Comprometido"), "Disponible"))
            Sql.From(New TFrom("Articulo", "B", True))
            Sql.From(New TFrom("Articulo_x_Bodega", "C", True))
            Sql.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            Sql.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            Sql.Where(New TField("C", "Articulo_Id"), OperadoresFiltros.Igual, New TField("B", "Articulo_Id"))
            If Param.TipoFiltro = TParam.Codigo Then
                ' As in the provider listings, the code filter passes through
                ' Determina_Equivalente before matching Articulo_Id.
                Sql.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(Determina_Equivalente(Param.Empresa, Param.Articulo)))
            ElseIf Param.TipoFiltro = TParam.Nombre Then
                Sql.Where(New TField("B", "Articulo_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            End If
            If Param.Sucursal <> 0 Then
                Sql.Where(New TField("C", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Param.Sucursal))
            End If
            If Param.Bodega <> 0 Then
                Sql.Where(New TField("C", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(Param.Bodega))
            End If
            If Sql.Open Then
                _Eof = IIf(Sql.RowCount <= 0, True, False)
                Clear()
                _Data.Tables.Add(Sql.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                MENSAJES.Metodos.Save_Msg(Me, Sql.MSG_Error, "ListARXSUCXBOD")
                _MsgError = Sql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads the article named by _Cols.Emp_Id and _Cols.Articulo_Id and runs
    ''' AsociarArticulo_Detalle for it. If the article is variable and is the head of its set (its
    ''' own Id equals Variable_Conjunto), it repeats the detail step for every other article of that
    ''' set. If ListKey returns False, nothing is associated and the method still returns True.
    ''' </summary>
    Public Function AsociarArticulo(pAsociar_Agencias As Boolean) As Boolean
        Try
            Dim Articulo As New TArticulo(Me._Transaccion.Conexion)
            Articulo.Col.Emp_Id = _Cols.Emp_Id
            Articulo.Col.Articulo_Id = _Cols.Articulo_Id
            If Articulo.ListKey() Then
                ' _Codigo_Hijo is set before the first detail call, so the detail step for the
                ' loaded article sees that article's Codigo_Hijo.
                _Codigo_Hijo = Articulo.Col.Codigo_Hijo
                If Not AsociarArticulo_Detalle(pAsociar_Agencias) Then
                    ' A failed detail step is rethrown with its own _MsgError so the Catch logs it
                    ' and returns False; siblings already handled before a failure are not
                    ' revisited.
                    Throw New Exception(_MsgError)
                End If
                If Articulo.Col.Variable And (Articulo.Col.Articulo_Id = Articulo.Col.Variable_Conjunto) Then
                    ' The child code is blanked before the sibling loop, so the set members are
                    ' processed with an empty _Codigo_Hijo rather than the head's.
                    _Codigo_Hijo = ""
                    Dim sql As New TQuery(Me._Transaccion.Conexion)
                    sql.Selected(New TField("A", "Emp_Id"))
                    sql.Selected(New TField("A", "Articulo_Id"))
                    sql.From(New TFrom("Articulo", "A", True))
                    sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Articulo.Col.Emp_Id))
                    ' The head article itself is excluded here because it was already associated
                    ' above.
                    sql.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Diferente, New TValue(Articulo.Col.Articulo_Id))
                    sql.Where(New TField("A", "Articulo_Variable_Conjunto"), OperadoresFiltros.Igual, New TValue(Articulo.Col.Variable_Conjunto))

                    If (sql.Open) Then
                        If (sql.RowCount > 0) Then
                            For Each r As DataRow In sql.Data.Rows
                                ' The loop overwrites _Cols.Emp_Id and _Cols.Articulo_Id, so after
                                ' the call _Cols holds the key of the last sibling processed, not
                                ' the original article.
                                _Cols.Emp_Id = r("Emp_Id")
                                _Cols.Articulo_Id = r("Articulo_Id")
                                If Not AsociarArticulo_Detalle(pAsociar_Agencias) Then
                                    Throw New Exception(_MsgError)
                                End If
                            Next
                        End If
                    Else
                        Throw New Exception(sql.MSG_Error)
                    End If
                End If
            End If
            Return True
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Takes the provider and company from the first row of _Data table 0 and then table 1, with
    ''' table 1 winning when both have rows, and reads the columns ProveedorId and EmpId. After
    ''' Eliminar_Articulos_Excluidos succeeds, it copies each row of table 0 into _Cols and checks
    ''' that article against the provider.
    ''' </summary>
    Public Function AsociarProveedor(pAsociar_Agencias As Boolean) As Boolean
        Try
            If Not IsNothing(_Data.Tables(0)) Then
                If _Data.Tables(0).Rows.Count > 0 Then
                    _Cols.Prov_Id = _Data.Tables(0).Rows(0).Item("ProveedorId")
                    _Cols.Emp_Id = _Data.Tables(0).Rows(0).Item("EmpId")
                End If
            End If
            If Not IsNothing(_Data.Tables(1)) Then
                If _Data.Tables(1).Rows.Count > 0 Then
                    _Cols.Prov_Id = _Data.Tables(1).Rows(0).Item("ProveedorId")
                    _Cols.Emp_Id = _Data.Tables(1).Rows(0).Item("EmpId")
                End If
            End If
            ' When Eliminar_Articulos_Excluidos returns False the method returns False without
            ' touching any article.
            If Eliminar_Articulos_Excluidos() Then
                For Each R As DataRow In _Data.Tables(0).Rows
                    ' The row columns Id, Parte, Factor and Costo are the aliases the List methods
                    ' above produce, so table 0 is expected in that shape.
                    _Cols.Articulo_Id = R.Item("Id")
                    _Cols.Parte = R.Item("Parte")
                    _Cols.Factor_Empaque = R.Item("Factor")
                    _Cols.costo = R.Item("Costo")
                    VerificarArticuloEnProveedor(pAsociar_Agencias, _Cols.Articulo_Id)
                Next
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Checks a single article, the one in _Cols.Articulo_Id, against the provider, passing an
    ''' explicit agency list. Only an exception makes this return False.
    ''' </summary>
    Public Function AsociarProveedorArticulo(pAsociar_Agencias As Boolean, pAgencias As List(Of TRegProveedorAgencia)) As Boolean
        Try
            VerificarArticuloEnProveedor(pAsociar_Agencias, _Cols.Articulo_Id, pAgencias)
            Return True
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

#End Region

End Class

' Reads article data through the TQuery builder on the class's transaction connection. The results
' take two forms: variation records come back as a list, while every other query replaces the
' table held in _Data and reports success as a Boolean. Every method follows the same failure
' path: it logs through MENSAJES.Metodos.Save_Msg, copies the message into _MsgError, and returns
' Nothing or False. ListXNombreEmpresa and ListXNombreEmpresaProveedor read company and name from
' _Cols, so the caller must fill _Cols before calling them; the other methods take these values
' from Param.
Imports System.Data
Imports System.Data.SqlClient

Imports WELVAVEX.Torverix.Adm
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

#Region "Articulos"
Partial Public Class TArticulo
    Inherits WELVAVEX.AccesoTablas.TManagerTable
    
#Region "Metodos para listados de datos"
    ''' <summary>
    ''' Returns the attribute variations of one article. It leaves _Data, _Eof and _Cols untouched.
    ''' A caller tells the outcomes apart by the result: Nothing means failure, and an empty list
    ''' means the query ran but returned no rows.
    ''' </summary>
    Public Function Lista_VariacionesDisponibles(ByVal Param As ParamFilter) As List(Of TRegVariacion)
        Try
            Dim lista As New List(Of TRegVariacion)
            Dim sql As New TQuery(_Transaccion.Conexion)
            sql.Selected(New TField("A", "Variacion", "Variacion"))
            sql.Selected(New TField("A", "Atributo_Id", "AtributoId"))
            sql.Selected(New TField("A", "Articulo_Id", "ArticuloId"))
            sql.Selected(New TField("A", "Atributo_Nombre", "AtributoNombre"))
            sql.Selected(New TField("A", "Atributo_Detalle_Id", "AtributoDetalleId"))
            sql.Selected(New TField("A", "Atributo_Detalle_Nombre", "AtributoDetalleNombre"))
            ' The function arguments are written into the SQL text as literals rather than as
            ' parameters, so each embedded single quote is doubled to keep the string closed. For
            ' example, O'Neil becomes 'O''Neil'.
            sql.From(New TFrom("FN_Variaciones('" & Replace(CStr(Param.Empresa), "'", "''") & "','" & Replace(Param.Articulo, "'", "''") & "')", "A", False))
            If sql.Open() Then
                If sql.Data.Rows.Count > 0 Then
                    ' Each row maps by the aliases chosen above. The detail id lands in the
                    ' property spelled Artributo_Detalle_Id. Values are assigned straight from the
                    ' DataRow, so a DBNull column would fail the conversion and end up in the
                    ' Catch.
                    lista = (From DataRow In sql.Data.Rows
                            Select New TRegVariacion With {.Variacion = DataRow("Variacion"),
                                                           .Articulo_Id = DataRow("ArticuloId"),
                                                           .Atributo_Id = DataRow("AtributoId"),
                                                           .Atributo_Nombre = DataRow("AtributoNombre"),
                                                           .Artributo_Detalle_Id = DataRow("AtributoDetalleId"),
                                                           .Atributo_Detalle_Nombre = DataRow("AtributoDetalleNombre")}).ToList
                End If
                Return lista
            Else
                MENSAJES.Metodos.Save_Msg(Me, sql.MSG_Error, "Lista")
                _MsgError = sql.MSG_Error
                Return Nothing
            End If
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds the sale price list for one company and branch. The price comes from
    ''' Articulo_X_Sucursal, the tax from the branch's tax setup, and the image is the article's
    ''' principal one. The method returns True even when no rows match, in which case _Eof is True.
    ''' </summary>
    Public Function ListaPrecio(ByVal Param As ParamFilter) As Boolean
        Try
            ' The left joins keep articles that have no tax or image. However, an article with
            ' several Impuesto_Articulo rows, or several principal images, produces one result row
            ' per match.
            Dim join As New TJoin(TTipoJoin.Left, "Impuesto_Articulo", "C", True)
            join.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            join.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("C", "Articulo_Id"))

            Dim join2 As New TJoin(TTipoJoin.Left, "Impuesto_Sucursal", "D", True)
            join2.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
            join2.Where(New TField("C", "Impuesto_Id"), OperadoresFiltros.Igual, New TField("D", "Impuesto_Id"))
            ' The tax percentage is taken only from the Impuesto_Sucursal row for the same branch
            ' as the price row B, so the same tax can differ between branches.
            join2.Where(New TField("D", "Suc_id"), OperadoresFiltros.Igual, New TField("B", "Suc_id"))

            Dim join3 As New TJoin(TTipoJoin.Left, "Articulo_Imagenes", "E", True)
            join3.Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            join3.Where(New TField("E", "Articulo_id"), OperadoresFiltros.Igual, New TField("B", "Articulo_id"))
            join3.Where(New TField("E", "Imagen_Principal"), OperadoresFiltros.Igual, New TValue(1))

            Dim sql As New TQuery(_Transaccion.Conexion)
            ' Adds a CASE column aliased [Es suelto] over Articulo_Codigo_Padre. AddWhen maps an
            ' empty parent code to "NO", and "SI" is the value given to the constructor.
            Dim cl As New TCase(New TField("A", "Articulo_Codigo_Padre"), New TValue("SI"), "[Es suelto]")
            Dim res As String = ""
            cl.AddWhen(New TValue(""), New TValue("NO"))

            sql.Selected(New TField("A", "Articulo_Id", "Id"))
            sql.Selected(New TField("A", "Articulo_Nombre", "Nombre"))
            sql.Selected(New TField("A", "Articulo_Codigo_Principal", "Principal"))
            sql.Selected(New TField("A", "Articulo_Factor_Unidades", "Factor"))
            sql.Selected(New TField("B", "AxS_Precio1", "Precio"))
            ' When the left joins find no match, IsNull turns the missing values into a zero tax
            ' and an empty image path instead of NULL.
            sql.Selected(New TField("", "IsNull(D.Impuesto_Porcentaje,0)", "Impuesto"))
            sql.Selected(New TField("", "Isnull(E.Imagen_Path,'')", "Imagen"))
            sql.Selected(cl)

            sql.From(New TFrom("Articulo", "A", True))
            sql.From(New TFrom("Articulo_X_Sucursal", "B", True))
            sql.From(join)
            sql.From(join2)
            sql.From(join3)

            ' A and B are joined through these WHERE conditions rather than a TJoin. The same
            ' conditions restrict the rows to the requested company and branch.
            sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            sql.Where(New TField("A", "Articulo_id"), OperadoresFiltros.Igual, New TField("B", "Articulo_id"))
            sql.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            sql.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Param.Sucursal))
            ' A category of zero or less means no category filter.
            If Param.Categoria > 0 Then sql.Where(New TField("A", "Categoria_Id"), OperadoresFiltros.Igual, New TValue(Param.Categoria))

            ' For an id search, Determina_Equivalente is tried first. If it returns a different
            ' code, that code is matched exactly. If it returns the same text, the entered text is
            ' used as a partial match. For example, 123 unchanged gives a LIKE search on 123.
            If Param.TipoFiltro = TParam.Id Then
                res = Determina_Equivalente(Param.Empresa, Param.Articulo)
                If res <> Param.Articulo Then
                    sql.Where(New TField("A", "Articulo_ID"), OperadoresFiltros.Igual, New TValue(res))
                Else
                    sql.Where(New TField("A", "Articulo_ID"), OperadoresFiltros.Parecido, New TConjunto(Param.Articulo))
                End If
            ElseIf Param.TipoFiltro = TParam.Nombre Then
                sql.Where(New TField("A", "Articulo_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            End If

            sql.OrdenBy("A", "Articulo_Nombre", TipoOrden.Ascendente)
            If sql.Open Then
                ' _Eof is set from the row count before Clear() and the table swap. The new query
                ' table is then added, and _Cols is reset.
                _Eof = sql.RowCount <= 0
                Clear()
                _Data.Tables.Add(sql.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                MENSAJES.Metodos.Save_Msg(Me, sql.MSG_Error, "List")
                _MsgError = sql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Lists only articles flagged Articulo_Compuesto in Articulo_Info for the company. It returns
    ''' True even when nothing matches.
    ''' </summary>
    Public Function ListCompuestos(ByVal Param As ParamFilter) As Boolean
        Try
            Dim sql As New TQuery(_Transaccion.Conexion)

            sql.Selected(New TField("A", "Articulo_Id", "Id"))
            sql.Selected(New TField("A", "Articulo_Nombre", "Nombre"))

            sql.From(New TFrom("Articulo_Info", "A", True))
            sql.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            sql.Where(New TField("Articulo_Compuesto"), OperadoresFiltros.Igual, New TValue(True))

            If Param.TipoFiltro = TParam.Id Then
                ' Unlike ListaPrecio, the id is always replaced by its equivalent and matched
                ' exactly, with no partial fallback. The equivalent is also written back into
                ' Param.Articulo.
                Param.Articulo = Determina_Equivalente(Param.Empresa, Param.Articulo)
                sql.Where(New TField("A", "Articulo_ID"), OperadoresFiltros.Igual, New TValue(Param.Articulo))
            ElseIf Param.TipoFiltro = TParam.Nombre Then
                sql.Where(New TField("A", "Articulo_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            End If

            sql.OrdenBy("A", "Articulo_Nombre", TipoOrden.Ascendente)
            If sql.Open Then
                _Eof = sql.RowCount <= 0
                Clear()
                _Data.Tables.Add(sql.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                MENSAJES.Metodos.Save_Msg(Me, sql.MSG_Error, "ListCompuestos")
                _MsgError = sql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Searches articles by id or name for the company in _Cols.Emp_Id. Param is not read. Returns
    ''' False both on error and when no rows match; _MsgError is empty only in the no-rows case.
    ''' </summary>
    Public Function ListXNombreEmpresa(ByVal Param As ParamFilter) As Boolean
        Try
            ' _Cols.Nombre is replaced by its equivalent before the search. On success, _Cols
            ' keeps that replaced value because Initialize is not called.
            _Cols.Nombre = Determina_Equivalente(_Cols.Emp_Id, _Cols.Nombre)
            Dim sql As New TQuery(_Transaccion.Conexion)
            sql.Selected(New TField("A", "Emp_Id"))
            sql.Selected(New TField("A", "Articulo_Id"))
            sql.Selected(New TField("A", "Consecutivo"))
            ' The shown text joins id and name with a dash, but the filter matches the
            ' concatenation without the dash. For id A10 and name Tornillo, the display is
            ' A10-Tornillo and the text searched is A10Tornillo.
            sql.Selected(New TField("A", "Articulo_Id + '-' + Articulo_Nombre", "Articulo_Nombre"))
            sql.From(New TFrom("Articulo", "A", True))
            sql.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            sql.Where(New TField("Articulo_id + Articulo_Nombre"), OperadoresFiltros.Parecido, New TConjunto(_Cols.Nombre))

            If sql.Open Then
                ' Clear() runs only when rows exist. On the empty path, _Data keeps whatever it
                ' held before.
                If sql.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    _Data.Tables.Add(sql.Data)
                    Return True
                Else
                    _Eof = True
                    _MsgError = ""
                    _Cols.Initialize()
                    Return False
                End If
            Else
                MENSAJES.Metodos.Save_Msg(Me, sql.MSG_Error, "ListXNombreEmpresa")
                _MsgError = sql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same contract as ListXNombreEmpresa. Company and name come from _Cols, with no equivalent
    ''' lookup, and the supplier set comes from Param.Proveedores.
    ''' </summary>
    Public Function ListXNombreEmpresaProveedor(ByVal Param As ParamFilter) As Boolean
        Try
            Dim sql As New TQuery(_Transaccion.Conexion)
            sql.Selected(New TField("A", "Emp_Id"))
            sql.Selected(New TField("A", "Articulo_Id"))
            sql.Selected(New TField("A", "Articulo_Nombre"))

            sql.From(New TFrom("Articulo_Info", "A", True))
            sql.From(New TFrom("Articulo_x_Proveedor", "B", True))


            sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            sql.Where(New TField("A", "Articulo_Nombre"), OperadoresFiltros.Parecido, New TConjunto(_Cols.Nombre))
            sql.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            sql.Where(New TField("B", "Articulo_id"), OperadoresFiltros.Igual, New TField("A", "Articulo_id"))

            ' Only articles linked to one of the listed suppliers are kept. An article linked to
            ' several of them appears once per supplier.
            sql.Where(New TField("B", "Prov_Id"), OperadoresFiltros.En, New TConjunto(Param.Proveedores))

            If sql.Open Then
                If sql.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    _Data.Tables.Add(sql.Data)
                    Return True
                Else
                    _Eof = True
                    _MsgError = ""
                    _Cols.Initialize()
                    Return False
                End If
            Else
                MENSAJES.Metodos.Save_Msg(Me, sql.MSG_Error, "ListXNombreEmpresa")
                _MsgError = sql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Lists article ids and names for the company. Unlike ListaPrecio, an id search here is an
    ''' exact match with no equivalent lookup.
    ''' </summary>
    Public Function ListPrecio(ByVal Param As ParamFilter) As Boolean
        Try
            Dim sql As New TQuery(_Transaccion.Conexion)

            sql.Selected(New TField("A", "Articulo_Id", "Id"))
            sql.Selected(New TField("A", "Articulo_Nombre", "Nombre"))

            sql.From(New TFrom("Articulo", "A", True))
            sql.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))

            If Param.TipoFiltro = TParam.Id Then
                sql.Where(New TField("A", "Articulo_ID"), OperadoresFiltros.Igual, New TValue(Param.Articulo))
            ElseIf Param.TipoFiltro = TParam.Nombre Then
                sql.Where(New TField("A", "Articulo_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
            End If

            ' Each of these set filters is applied only when its text is non-empty, and it becomes
            ' an IN condition on the matching column. An empty string means no restriction on that
            ' column.
            If Param.Casas <> "" Then sql.Where(New TField("A", "Casa_Id"), OperadoresFiltros.En, New TConjunto(Param.Casas))
            If Param.Categorias <> "" Then sql.Where(New TField("A", "Categoria_Id"), OperadoresFiltros.En, New TConjunto(Param.Categorias))
            If Param.Subcategorias <> "" Then sql.Where(New TField("A", "SubCategoria_Id"), OperadoresFiltros.En, New TConjunto(Param.Subcategorias))
            If Param.TipoArticulos <> "" Then sql.Where(New TField("A", "Tipo_Articulo_Id"), OperadoresFiltros.En, New TConjunto(Param.TipoArticulos))


            sql.OrdenBy("A", "Articulo_Nombre", TipoOrden.Ascendente)
            ' Like ListaPrecio, this returns True even for zero rows. The caller checks _Eof to
            ' tell whether anything was found.
            If sql.Open Then
                _Eof = sql.RowCount <= 0
                Clear()
                _Data.Tables.Add(sql.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                MENSAJES.Metodos.Save_Msg(Me, sql.MSG_Error, "ListPrecio")
                _MsgError = sql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

#End Region
End Class
#End Region

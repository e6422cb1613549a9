' Loads default lookup rows for editing an item and copies an item's warehouse and purchasing rows
' to a new item id. Each Obtener_ method builds a TQuery on the current transaction's connection,
' filters by the company id in _Cols.Emp_Id and returns the result as a DataTable whose TableName
' tells the caller which default it holds. The subcategory loaders read the first row of earlier
' default tables already stored in _Data, so Categoria_Default, Subcategoria_Default,
' Subcategoria2_Default and Subcategoria3_Default must be loaded and non-empty, in that order,
' before the next level is asked for. Failures come back as Nothing or False, with exception text
' kept in _MsgError.
Imports System.Data
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.CuentasXCobrar
Imports WELVAVEX.MENSAJES

Partial Public Class TArticulo
    Inherits Accesotablas.TManagerTable

#Region "Propiedades - Miembros"

#End Region



#Region "Articulo"




#End Region

#Region "Articulo_x_Proveedor"


#End Region

#Region "Obtener Datos Iniciales Editar Item"

    ''' <summary>
    ''' Picks a default supplier for the company, limited to the chain given in pCadena_Id,
    ''' returning at most one row with Prov_Id and Prov_Nombre in a table named Proveedor_Default.
    ''' </summary>
    Private Function Obtener_Proveedor_Default(ByVal pCadena_Id As Integer) As DataTable

        Try
            Dim _Q As New TQuery(Me._Transaccion.Conexion)

            ' The Top 1 is written into the first field's text, so the selected list begins with
            ' it and the query yields at most one row, the first the database returns, since no
            ' ordering is set.
            _Q.Selected(New TField("Top 1 Prov_Id"))
            _Q.Selected(New TField("Prov_Nombre"))

            _Q.From(New TFrom("Proveedor", True))

            _Q.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            _Q.Where(New TField("Cadena_Id"), OperadoresFiltros.Igual, New TValue(pCadena_Id))
            If _Q.Open Then
                _Q.Data.TableName = "Proveedor_Default"
                Return _Q.Data
            Else
                ' A failed Open returns Nothing without setting _MsgError, so only the exception
                ' path leaves a message behind.
                Return Nothing
            End If

        Catch ex As Exception
            _MsgError = ex.Message
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Returns at most one Casa row for the company, named Casa_Default, following the same Top 1
    ''' pattern as the supplier default but with no chain filter.
    ''' </summary>
    Private Function Obtener_Casa_Default() As DataTable

        Try
            Dim _Q As New TQuery(Me._Transaccion.Conexion)

            _Q.Selected(New TField("Top 1 Casa_Id"))
            _Q.Selected(New TField("Casa_Nombre"))
            _Q.From(New TFrom("Casa", True))
            _Q.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))

            If _Q.Open Then
                _Q.Data.TableName = "Casa_Default"
                Return _Q.Data
            Else
                Return Nothing
            End If

        Catch ex As Exception
            _MsgError = ex.Message
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Returns at most one Marca row for the company as Marca_Default; only the company filter
    ''' applies.
    ''' </summary>
    Private Function Obtener_Marca_Default() As DataTable

        Try
            Dim _Q As New TQuery(Me._Transaccion.Conexion)

            _Q.Selected(New TField("Top 1 Marca_Id"))
            _Q.Selected(New TField("Marca_Nombre"))

            _Q.From(New TFrom("Marca", True))

            _Q.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))

            If _Q.Open Then
                _Q.Data.TableName = "Marca_Default"
                Return _Q.Data
            Else
                Return Nothing
            End If

        Catch ex As Exception
            _MsgError = ex.Message
            Return Nothing
        End Try

    End Function


    ''' <summary>
    ''' Returns at most one category row as Categoria_Default; the subcategory loaders below read
    ''' its Categoria_Id from _Data, so this table has to be stored first.
    ''' </summary>
    Private Function Obtener_Categoria_Default() As DataTable

        Try
            Dim _Q As New TQuery(Me._Transaccion.Conexion)

            _Q.Selected(New TField("Top 1 Categoria_Id"))
            _Q.Selected(New TField("Categoria_Nombre"))

            _Q.From(New TFrom("Categoria_Articulo", True))

            _Q.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))

            If _Q.Open Then
                _Q.Data.TableName = "Categoria_Default"
                Return _Q.Data
            Else
                Return Nothing
            End If

        Catch ex As Exception
            _MsgError = ex.Message
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Finds the first subcategory under the default category, so the chosen subcategory always
    ''' belongs to the category already picked.
    ''' </summary>
    Private Function Obtener_Subcategoria_Default() As DataTable

        Try
            Dim _Q As New TQuery(Me._Transaccion.Conexion)

            _Q.Selected(New TField("Top 1 Subcategoria_Id"))
            _Q.Selected(New TField("Subcategoria_Nombre"))

            _Q.From(New TFrom("Subcategoria_Articulo", True))

            _Q.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))

            ' Reads Categoria_Id from row 0 of Categoria_Default in _Data; if that table is absent
            ' the lookup gives Nothing and if it is empty Rows(0) throws, and either error is
            ' caught below, leaving Nothing and the message in _MsgError.
            _Q.Where(New TField("Categoria_Id"), OperadoresFiltros.Igual, New TValue(Me._Data.Tables("Categoria_Default").Rows(0)("Categoria_Id")))

            If _Q.Open Then
                _Q.Data.TableName = "Subcategoria_Default"
                Return _Q.Data
            Else
                Return Nothing
            End If

        Catch ex As Exception
            _MsgError = ex.Message
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Third level of the chain: filters by the default category and the default subcategory, both
    ''' taken from row 0 of their tables in _Data.
    ''' </summary>
    Private Function Obtener_Subcategoria2_Default() As DataTable

        Try
            Dim _Q As New TQuery(Me._Transaccion.Conexion)

            _Q.Selected(New TField("Top 1 Subcategoria2_Id"))
            _Q.Selected(New TField("Subcategoria2_Nombre"))

            _Q.From(New TFrom("Subcategoria2_Articulo", True))

            _Q.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))

            _Q.Where(New TField("Categoria_Id"), OperadoresFiltros.Igual, New TValue(Me._Data.Tables("Categoria_Default").Rows(0)("Categoria_Id")))
            ' The key is read as SubCategoria_Id, differing only in case from the selected
            ' Subcategoria_Id column; DataRow column lookup by name falls back to a
            ' case-insensitive match, so both refer to the same column.
            _Q.Where(New TField("SubCategoria_Id"), OperadoresFiltros.Igual, New TValue(Me._Data.Tables("Subcategoria_Default").Rows(0)("SubCategoria_Id")))

            If _Q.Open Then
                _Q.Data.TableName = "Subcategoria2_Default"
                Return _Q.Data
            Else
                Return Nothing
            End If

        Catch ex As Exception
            _MsgError = ex.Message
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Fourth level: needs Categoria_Default, Subcategoria_Default and Subcategoria2_Default
    ''' already in _Data, each with at least one row.
    ''' </summary>
    Private Function Obtener_Subcategoria3_Default() As DataTable

        Try
            Dim _Q As New TQuery(Me._Transaccion.Conexion)

            _Q.Selected(New TField("Top 1 Subcategoria3_Id"))
            _Q.Selected(New TField("Subcategoria3_Nombre"))

            _Q.From(New TFrom("Subcategoria3_Articulo", True))

            _Q.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))

            _Q.Where(New TField("Categoria_Id"), OperadoresFiltros.Igual, New TValue(Me._Data.Tables("Categoria_Default").Rows(0)("Categoria_Id")))
            _Q.Where(New TField("SubCategoria_Id"), OperadoresFiltros.Igual, New TValue(Me._Data.Tables("Subcategoria_Default").Rows(0)("SubCategoria_Id")))
            _Q.Where(New TField("SubCategoria2_Id"), OperadoresFiltros.Igual, New TValue(Me._Data.Tables("Subcategoria2_Default").Rows(0)("SubCategoria2_Id")))

            If _Q.Open Then
                _Q.Data.TableName = "Subcategoria3_Default"
                Return _Q.Data
            Else
                Return Nothing
            End If

        Catch ex As Exception
            _MsgError = ex.Message
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Deepest level: filters by all four earlier default ids, so for category 5, subcategory 2,
    ''' subcategory2 7 and subcategory3 1 it returns only a Subcategoria4 row carrying that whole
    ''' chain of ids.
    ''' </summary>
    Private Function Obtener_Subcategoria4_Default() As DataTable

        Try
            Dim _Q As New TQuery(Me._Transaccion.Conexion)

            _Q.Selected(New TField("Top 1 Subcategoria4_Id"))
            _Q.Selected(New TField("Subcategoria4_Nombre"))

            _Q.From(New TFrom("Subcategoria4_Articulo", True))

            _Q.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))

            _Q.Where(New TField("Categoria_Id"), OperadoresFiltros.Igual, New TValue(Me._Data.Tables("Categoria_Default").Rows(0)("Categoria_Id")))
            _Q.Where(New TField("SubCategoria_Id"), OperadoresFiltros.Igual, New TValue(Me._Data.Tables("Subcategoria_Default").Rows(0)("SubCategoria_Id")))
            _Q.Where(New TField("SubCategoria2_Id"), OperadoresFiltros.Igual, New TValue(Me._Data.Tables("Subcategoria2_Default").Rows(0)("SubCategoria2_Id")))
            _Q.Where(New TField("SubCategoria3_Id"), OperadoresFiltros.Igual, New TValue(Me._Data.Tables("Subcategoria3_Default").Rows(0)("SubCategoria3_Id")))

            If _Q.Open Then
                _Q.Data.TableName = "Subcategoria4_Default"
                Return _Q.Data
            Else
                Return Nothing
            End If

        Catch ex As Exception
            _MsgError = ex.Message
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Returns at most one department row for the company as Departamento_Default; it does not
    ''' depend on the other defaults.
    ''' </summary>
    Private Function Obtener_Departamento_Default() As DataTable

        Try
            Dim _Q As New TQuery(Me._Transaccion.Conexion)

            _Q.Selected(New TField("Top 1 Depto_Id"))
            _Q.Selected(New TField("Depto_Nombre"))

            _Q.From(New TFrom("Departamento", True))

            _Q.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))

            If _Q.Open Then
                _Q.Data.TableName = "Departamento_Default"
                Return _Q.Data
            Else
                Return Nothing
            End If

        Catch ex As Exception
            _MsgError = ex.Message
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Unlike the defaults, there is no Top 1 here, so every tax for the company is returned with
    ''' its id, name and percentage in a table named Obtener_Impuestos.
    ''' </summary>
    Private Function Obtener_Impuestos() As DataTable

        Try
            Dim _Q As New TQuery(Me._Transaccion.Conexion)

            _Q.Selected(New TField("Impuesto_Id"))
            _Q.Selected(New TField("Impuesto_Nombre"))
            _Q.Selected(New TField("Impuesto_Porcentaje"))

            _Q.From(New TFrom("Impuesto", True))

            _Q.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))

            If _Q.Open Then
                _Q.Data.TableName = "Obtener_Impuestos"
                Return _Q.Data
            Else
                Return Nothing
            End If

        Catch ex As Exception
            _MsgError = ex.Message
            Return Nothing
        End Try

    End Function

#End Region

#Region "Copiar Datos Articulo"


    ''' <summary>
    ''' Copies the source item's rows (the item in _Cols.Articulo_Id) into Articulo_x_Bodega and
    ''' then Articulo_x_Compra under pNuevo_Art_Id, using insert-from-select statements on the
    ''' current transaction's connection. Returns True only when both statements succeed.
    ''' </summary>
    Private Function CopiarBodegas(ByVal pNuevo_Art_Id As String) As Boolean
        Try

            Dim _Ins As New TInsert(Me._Transaccion.Conexion)
            Dim _OK As Boolean

            _Ins.Table = "Articulo_x_Bodega"
            ' Columns given as TField("A", ...) are read from each selected source row, while
            ' TValue columns are fixed for every inserted row, so each warehouse row of the source
            ' yields one row for the new item with the same company, branch and warehouse.
            _Ins.Into("Emp_Id", New TField("A", "Emp_Id"))
            _Ins.Into("Suc_Id", New TField("A", "Suc_Id"))
            _Ins.Into("Bodega_Id", New TField("A", "Bodega_Id"))
            _Ins.Into("Articulo_Id", New TValue(pNuevo_Art_Id))
            ' Stock counters start at zero: the new item inherits locations and settings, not
            ' quantities. For example, a source stocked in warehouses 1 and 2 produces two rows
            ' for the new item, both with existence 0.
            _Ins.Into("AxB_Comprometido", New TValue(0))
            _Ins.Into("AxB_Existencia", New TValue(0))
            _Ins.Into("AxB_Existencia_Consignacion", New TValue(0))
            _Ins.Into("AxB_Existencia_Firme", New TValue(0))

            ' Shelf positions and the active flag are copied as they are in the source rows.
            _Ins.Into("AxB_Posicion_A1", New TField("A", "AxB_Posicion_A1"))
            _Ins.Into("AxB_Posicion_A2", New TField("A", "AxB_Posicion_A2"))
            _Ins.Into("AxB_Posicion_A3", New TField("A", "AxB_Posicion_A3"))
            _Ins.Into("AxB_Posicion_B1", New TField("A", "AxB_Posicion_B1"))
            _Ins.Into("AxB_Posicion_B2", New TField("A", "AxB_Posicion_B2"))
            _Ins.Into("AxB_Posicion_B3", New TField("A", "AxB_Posicion_B3"))
            _Ins.Into("AxB_Promedio_Diario", New TValue(0))
            _Ins.Into("AxB_Promedio_Estacion", New TValue(0))
            _Ins.Into("AxB_Activo", New TField("A", "AxB_Activo"))
            ' The update timestamp is the current time, while the last sale, purchase, entry and
            ' exit dates all get the fixed date 1900-01-01 instead of the source's values.
            _Ins.Into("AxB_Fec_Actualizacion", New TValue(Now))
            _Ins.Into("AxB_Fec_Ult_Venta", New TValue(CDate("1900-01-01")))
            _Ins.Into("AxB_Fec_Ult_Compra", New TValue(CDate("1900-01-01")))
            _Ins.Into("AxB_Fec_Ult_Entrada", New TValue(CDate("1900-01-01")))
            _Ins.Into("AxB_Fec_Ult_Salida", New TValue(CDate("1900-01-01")))


            ' The source rows come from the same table under alias A, limited to the company and
            ' the source item id.
            _Ins.From(New TFrom("Articulo_x_Bodega", "A", True))
            _Ins.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_Id))
            _Ins.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Articulo_Id))
            _OK = _Ins.Execute

            If _OK Then

                ' The same builder is reused for the second statement, so it is cleared before the
                ' purchasing table and its columns are set.
                _Ins.Clear()

                ' Same pattern for purchasing data: one row per source warehouse row in
                ' Articulo_x_Compra, with totals and daily averages reset to zero.
                _Ins.Table = "Articulo_x_Compra"
                _Ins.Into("Emp_Id", New TField("A", "Emp_Id"))
                _Ins.Into("Suc_Id", New TField("A", "Suc_Id"))
                _Ins.Into("Bodega_Id", New TField("A", "Bodega_Id"))
                _Ins.Into("Articulo_Id", New TValue(pNuevo_Art_Id))

                _Ins.Into("AxC_Existencia_Total", New TValue(0))
                ' Transit quantity, ABC class, rotation limits, minimum quantity and the update
                ' date are copied from the source rather than reset, unlike the bodega step, which
                ' stamps the update time with Now.
                _Ins.Into("AxC_Transito", New TField("A", "AxC_Transito"))
                _Ins.Into("AxC_Promedio_Diario", New TValue(0))
                _Ins.Into("AxC_Promedio_Diario_60", New TValue(0))
                _Ins.Into("AxC_Promedio_Diario_90", New TValue(0))
                _Ins.Into("AxC_Promedio_Estacion", New TValue(0))
                _Ins.Into("AxC_Promedio_Utilidad_Diario", New TValue(0))
                _Ins.Into("AxC_ABC", New TField("A", "AxC_ABC"))
                _Ins.Into("AxC_ABC_Auto", New TField("A", "AxC_ABC_Auto"))
                _Ins.Into("AxC_Activo", New TField("A", "AxC_Activo"))
                _Ins.Into("AxC_Rotacion_Dias", New TField("A", "AxC_Rotacion_Dias"))
                _Ins.Into("AxC_Rotacion_Maximo", New TField("A", "AxC_Rotacion_Maximo"))
                _Ins.Into("AxC_Rotacion_Minimo", New TField("A", "AxC_Rotacion_Minimo"))
                _Ins.Into("AxC_Fec_Actualizacion", New TField("A", "AxC_Fec_Actualizacion"))
                _Ins.Into("AxC_Cantidad_Minima", New TField("A", "AxC_Cantidad_Minima"))


                _Ins.From(New TFrom("Articulo_x_Compra", "A", True))
                _Ins.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_Id))
                _Ins.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Articulo_Id))
                _OK = _Ins.Execute

                ' Reaching here means the bodega insert has already run; if this second insert
                ' fails, this method does not undo those rows.
                If _OK Then
                    Return True
                Else
                    WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, _Ins.MSG_Error, "CopiarBodegas")
                    Return False
                End If
            Else
                ' Execute failures are logged through Save_Msg under the name CopiarBodegas, but
                ' _MsgError is not set on this path.
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, _Ins.MSG_Error, "CopiarBodegas")
                Return False
            End If


        Catch ex As Exception
            ' Exceptions are logged with ex.Source as the origin instead of the method name, and
            ' the text is also kept in _MsgError.
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function




#End Region


End Class

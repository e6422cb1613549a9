' Loads article data from the Articulo table through TQuery in three ways: one detailed record
' joined with its provider-agency amounts, a filtered lookup list, or the list of variations of an
' article. Each method builds its select list, tables and conditions on a query bound to
' _Transaccion.Conexion, then opens it. ListKey_Orden_Local and List replace the contents of _Data
' with the result table and set _Eof. Lista_Variaciones instead returns its rows as a list of
' TRegArticulo. Errors are logged through Save_Msg and reported as False or Nothing rather than
' thrown.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES

Partial Public Class TArticulo
    Inherits TManagerTable


    ''' <summary>
    ''' Reads one article by _Cols.Emp_Id and _Cols.Articulo_Id, together with its
    ''' Articulo_X_Proveedor_Agencia row for _Agencia_id and _Prov_Id. Those four values must be set
    ''' before the call. It returns True only when a row comes back, after Record_Load_Orden_Local
    ''' has loaded it. No row and failure both return False; _Eof is True only in the no-row case.
    ''' </summary>
    Public Function ListKey_Orden_Local() As Boolean
        Try
            ' The query uses the connection of the current transaction, so it runs inside that
            ' transaction.
            Dim Qy As New TQuery(_Transaccion.Conexion)

            Qy.Selected(New TField("A", "Emp_Id"))
            Qy.Selected(New TField("A", "Articulo_Id"))
            Qy.Selected(New TField("A", "Casa_Id"))
            Qy.Selected(New TField("A", "Categoria_Id"))
            Qy.Selected(New TField("A", "SubCategoria_Id"))
            Qy.Selected(New TField("A", "Depto_Id"))
            Qy.Selected(New TField("A", "Marca_Id"))

            Qy.Selected(New TField("A", "Nauca_Id"))
            Qy.Selected(New TField("A", "Unidad_Id"))
            Qy.Selected(New TField("A", "Tipo_Articulo_Id"))

            Qy.Selected(New TField("A", "Articulo_Nombre"))
            Qy.Selected(New TField("A", "Articulo_Nombre_Corto"))
            Qy.Selected(New TField("A", "Articulo_Codigo_Principal"))
            Qy.Selected(New TField("A", "Articulo_Codigo_Conjunto"))
            Qy.Selected(New TField("A", "Articulo_Codigo_Interno"))
            Qy.Selected(New TField("A", "Articulo_Codigo_Padre"))
            Qy.Selected(New TField("A", "Articulo_Codigo_Hijo"))
            Qy.Selected(New TField("A", "Articulo_Custom1"))
            Qy.Selected(New TField("A", "Articulo_Custom2"))
            Qy.Selected(New TField("A", "Articulo_Custom3"))
            Qy.Selected(New TField("A", "Articulo_Custom4"))
            Qy.Selected(New TField("A", "Articulo_Custom5"))
            Qy.Selected(New TField("A", "Articulo_Factor_Unitario"))
            Qy.Selected(New TField("A", "Articulo_Observacion"))
            Qy.Selected(New TField("A", "Articulo_Puntaje"))
            Qy.Selected(New TField("A", "Articulo_ABC"))
            Qy.Selected(New TField("A", "Articulo_ABC_Auto"))
            Qy.Selected(New TField("A", "Articulo_Rotacion_Dias"))
            Qy.Selected(New TField("A", "Articulo_Rotacion_Maximo"))
            Qy.Selected(New TField("A", "Articulo_Rotacion_Minimo"))

            Qy.Selected(New TField("A", "Articulo_Costo_Actual"))
            Qy.Selected(New TField("A", "Articulo_Margen1"))
            Qy.Selected(New TField("A", "Articulo_Margen2"))
            Qy.Selected(New TField("A", "Articulo_Margen3"))
            Qy.Selected(New TField("A", "Articulo_Margen4"))
            Qy.Selected(New TField("A", "Articulo_Margen5"))
            Qy.Selected(New TField("A", "Articulo_Margen6"))
            Qy.Selected(New TField("A", "Articulo_Precio1"))
            Qy.Selected(New TField("A", "Articulo_Precio2"))
            Qy.Selected(New TField("A", "Articulo_Precio3"))
            Qy.Selected(New TField("A", "Articulo_Precio4"))
            Qy.Selected(New TField("A", "Articulo_Precio5"))
            Qy.Selected(New TField("A", "Articulo_Precio6"))

            Qy.Selected(New TField("A", "Articulo_Cliente_Frecuente"))
            Qy.Selected(New TField("A", "Articulo_Compuesto"))
            Qy.Selected(New TField("A", "Articulo_Precio_Compuesto"))
            Qy.Selected(New TField("A", "Articulo_Activo"))
            Qy.Selected(New TField("A", "Articulo_Permiso"))
            Qy.Selected(New TField("A", "Articulo_Precio_Etiqueta"))
            Qy.Selected(New TField("A", "Articulo_Precio_Fijo"))
            Qy.Selected(New TField("A", "Articulo_Fec_Actualizacion"))
            Qy.Selected(New TField("A", "Articulo_Vigencia_Inicio"))
            Qy.Selected(New TField("A", "Articulo_Vigencia_Fin"))

            Qy.Selected(New TField("A", "Articulo_Datos_Garantia"))
            Qy.Selected(New TField("A", "Articulo_Tiempo_Garantia"))
            Qy.Selected(New TField("A", "Articulo_Ultimo_costo"))
            Qy.Selected(New TField("A", "Articulo_Fecha_Act_UC"))
            Qy.Selected(New TField("A", "Articulo_Sugerencia"))
            Qy.Selected(New TField("A", "Articulo_Cantidad_Minima"))
            Qy.Selected(New TField("A", "Articulo_Costo_Actual_Dolar"))
            Qy.Selected(New TField("A", "Articulo_Ultimo_Costo_Dolar"))
            Qy.Selected(New TField("A", "Articulo_Tipo_Cambio"))
            Qy.Selected(New TField("A", "Articulo_Porc_Precio_Sugerido"))
            Qy.Selected(New TField("A", "Articulo_Factor_Unidades"))
            Qy.Selected(New TField("A", "Articulo_Guardar_Serie"))
            Qy.Selected(New TField("A", "Articulo_Tiempo_Garantia"))

            Qy.Selected(New TField("A", "Unidad_Id_Longitud"))
            Qy.Selected(New TField("A", "Articulo_Largo_Producto"))
            Qy.Selected(New TField("A", "Articulo_Ancho_Producto"))
            Qy.Selected(New TField("A", "Articulo_Alto_Producto"))
            Qy.Selected(New TField("A", "Articulo_Largo_Empaque"))
            Qy.Selected(New TField("A", "Articulo_Ancho_Empaque"))
            Qy.Selected(New TField("A", "Articulo_Alto_Empaque"))
            Qy.Selected(New TField("A", "Articulo_Cubicaje_Empaque"))
            Qy.Selected(New TField("A", "Articulo_Cubicaje_Producto"))
            Qy.Selected(New TField("A", "Unidad_Id_Volumen"))

            Qy.Selected(New TField("A", "Articulo_Peso_Empaque"))
            Qy.Selected(New TField("A", "Unidad_Id_Peso"))
            Qy.Selected(New TField("A", "Articulo_Temperatura_Minima"))
            Qy.Selected(New TField("A", "Articulo_Temperatura_Maxima"))
            Qy.Selected(New TField("A", "Unidad_Id_Temperatura"))
            Qy.Selected(New TField("A", "Articulo_Estiba_Maximo"))
            Qy.Selected(New TField("A", "Articulo_Ultimo_Calculo_Poliza"))
            Qy.Selected(New TField("A", "Articulo_Modelo"))


            Qy.Selected(New TField("A", "Articulo_Corporativo"))
            Qy.Selected(New TField("A", "Articulo_Decimales"))
            ' These four amounts come from the provider-agency table, so the whole read finds
            ' nothing unless that article, agency and provider row exists.
            Qy.Selected(New TField("B", "AxPA_Impuesto_Especifico"))
            Qy.Selected(New TField("B", "AxPA_Monto_Estiba"))
            Qy.Selected(New TField("B", "AxPA_Costo"))
            Qy.Selected(New TField("B", "AxPA_Bonificacion_Monto"))
            Qy.Selected(New TField("A", "Articulo_Hijo_Hereda_Precio"))
            Qy.Selected(New TField("A", "Articulo_Activo_Venta"))
            Qy.Selected(New TField("A", "Unidad_Tipo_Default"))
            Qy.Selected(New TField("A", "Articulo_Servicio_Externo"))


            ' Both tables are listed without a join clause. The B conditions below pin B to the
            ' same company and article values as A, so the result is at most the pairing of the
            ' article with its agency-provider row.
            Qy.From(New TFrom("Articulo", "A", True))
            Qy.From(New TFrom("Articulo_X_Proveedor_Agencia", "B", True))

            Qy.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))

            ' The id is replaced by the result of Determina_Equivalente before any article
            ' condition is added. The A and B filters on the next lines both read the replaced
            ' value.
            _Cols.Articulo_Id = Determina_Equivalente(_Cols.Emp_Id, _Cols.Articulo_Id)

            Qy.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))
            Qy.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Qy.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))
            Qy.Where(New TField("B", "Agencia_Id"), OperadoresFiltros.Igual, New TValue(_Agencia_id))
            Qy.Where(New TField("B", "Prov_Id"), OperadoresFiltros.Igual, New TValue(_Prov_Id))

            ' Order matters here: Clear empties _Data before the new table is added, and
            ' Record_Load_Orden_Local reads from that table. Loading before adding would find no
            ' data.
            If Qy.Open Then
                If (Qy.RowCount > 0) Then
                    _Eof = False
                    Clear()
                    _Data.Tables.Add(Qy.Data)
                    Record_Load_Orden_Local()
                    Return True
                Else
                    ' Not finding the article is not treated as an error: _MsgError is emptied and
                    ' _Cols reset, so a caller can tell "not found" (_Eof True) from a failed
                    ' open.
                    _Eof = True
                    _MsgError = ""
                    _Cols.Initialize()
                    Return False
                End If
            Else
                ' On a failed open only Save_Msg is called, so _MsgError keeps whatever it held
                ' before.
                Save_Msg(Me, Qy.MSG_Error, "ListKey")
                Return False
            End If

        Catch ex As Exception
            ' Exceptions from query building or loading end here, logged with the exception source
            ' and copied into _MsgError.
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Fills _Data with a lookup list filtered by Param, in one of two shapes. The general catalog
    ''' is used when EsDevProveedor is False. Otherwise the list is limited to articles linked to
    ''' Param.Proveedor in Articulo_x_Proveedor. Any successful open returns True, even with zero
    ''' rows, so callers check _Eof for emptiness.
    ''' </summary>
    Public Overrides Function List(Param As ParamFilter) As Boolean

        Try

            Dim Str_Articulo_Id As String = ""
            Dim Qy As New TQuery(_Transaccion.Conexion)

            If Not Param.EsDevProveedor Then

                ' Builds a computed column aliased "[Es suelto]" from Articulo_Codigo_Padre with
                ' the values "SI" and "NO". The added WHEN pairs an empty parent code with "NO".
                Dim IfCasoEsSuelto As New TCase(New TField("A", "Articulo_Codigo_Padre"), New TValue("SI"), "[Es suelto]")
                IfCasoEsSuelto.AddWhen(New TValue(""), New TValue("NO"))

                Qy.Selected(New TField("A", "Articulo_Id", "Id"))
                Qy.Selected(New TField("A", "Articulo_Nombre", "Nombre"))
                Qy.Selected(New TField("A", "Articulo_Codigo_Principal", "Principal"))
                Qy.Selected(New TField("A", "Articulo_Factor_Unidades", "Factor"))
                Qy.Selected(New TField("A", "Casa_Id", "Casa"))

                Qy.Selected(IfCasoEsSuelto)

                Qy.From(New TFrom("Articulo", "A", True))

                ' The field has no table alias; only Articulo is in this branch, so the name
                ' cannot be ambiguous.
                Qy.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))

                ' When requested, articles flagged as external services are left out.
                If Param.Filtrar_Servicio_Externo Then
                    Qy.Where(New TField("Articulo_Servicio_Externo"), OperadoresFiltros.Igual, New TValue(False))
                End If

                If Param.TipoFiltro = TParam.CodigoPrincipal Then

                    ' If Determina_Equivalente returns something other than the typed text, the
                    ' search is an exact match on the resolved id. Otherwise the typed text is
                    ' matched with Parecido. Example: "750100" resolving to "A15" gives
                    ' Articulo_ID = "A15", while "A15" left unchanged gives a Parecido match on
                    ' "A15".
                    Str_Articulo_Id = Determina_Equivalente(Param.Empresa, Param.Articulo)

                    If Str_Articulo_Id <> Param.Articulo Then
                        Qy.Where(New TField("A", "Articulo_ID"), OperadoresFiltros.Igual, New TValue(Str_Articulo_Id))
                    Else
                        Qy.Where(New TField("A", "Articulo_ID"), OperadoresFiltros.Parecido, New TConjunto(Param.Articulo))
                    End If

                ElseIf Param.TipoFiltro = TParam.Nombre Then
                    ' The field text is an expression joining name and id, so one search text is
                    ' matched against both together. The provider branch below matches on the name
                    ' alone.
                    Qy.Where(New TField("A", "Articulo_Nombre + A.Articulo_Id"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
                End If

                Qy.OrdenBy("A", "Articulo_Nombre", TipoOrden.Ascendente)

            Else

                ' This shape adds Servicio_Externo but has no "[Es suelto]" column, so callers
                ' reading the result must not assume the same columns in both branches.
                Qy.Selected(New TField("A", "Articulo_Id", "Id"))
                Qy.Selected(New TField("A", "Articulo_Nombre", "Nombre"))
                Qy.Selected(New TField("A", "Articulo_Codigo_Principal", "Principal"))
                Qy.Selected(New TField("A", "Articulo_Factor_Unidades", "Factor"))
                Qy.Selected(New TField("A", "Articulo_Servicio_Externo", "Servicio_Externo"))
                Qy.Selected(New TField("A", "Casa_Id", "Casa"))

                Qy.From(New TFrom("Articulo", "A", True))
                Qy.From(New TFrom("Articulo_x_Proveedor", "B", True))

                Qy.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
                ' Rows with an empty article id are excluded.
                Qy.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Diferente, New TValue(""))

                ' Unless TipoElemento asks to include children, only articles with an empty
                ' Articulo_Codigo_Padre are listed.
                If Param.TipoElemento <> Incluir_Hijos Then
                    Qy.Where(New TField("Articulo_Codigo_Padre"), OperadoresFiltros.Igual, New TValue(""))
                End If

                If Param.Filtrar_Servicio_Externo Then
                    Qy.Where(New TField("Articulo_Servicio_Externo"), OperadoresFiltros.Igual, New TValue(False))
                End If

                ' Same id resolution as the general branch: an exact match when an equivalent was
                ' found, Parecido otherwise.
                If Param.TipoFiltro = TParam.CodigoPrincipal Then

                    Str_Articulo_Id = Determina_Equivalente(Param.Empresa, Param.Articulo)

                    If Str_Articulo_Id <> Param.Articulo Then
                        Qy.Where(New TField("A", "Articulo_ID"), OperadoresFiltros.Igual, New TValue(Str_Articulo_Id))
                    Else
                        Qy.Where(New TField("A", "Articulo_ID"), OperadoresFiltros.Parecido, New TConjunto(Param.Articulo))
                    End If

                ElseIf Param.TipoFiltro = TParam.Nombre Then
                    Qy.Where(New TField("A", "Articulo_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))
                End If

                ' B is tied to A column to column and restricted to the requested provider. An
                ' article is listed once for each matching Articulo_x_Proveedor row.
                Qy.Where(New TField("B", "Prov_Id"), OperadoresFiltros.Igual, New TValue(Param.Proveedor))
                Qy.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
                Qy.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))
                Qy.OrdenBy("A", "Articulo_Nombre", TipoOrden.Ascendente)

            End If

            If Qy.Open Then
                ' _Eof is set from the row count while True is still returned. _Cols is reset so
                ' no record from an earlier read remains current after a list is loaded.
                _Eof = Qy.RowCount <= 0
                Clear()
                _Data.Tables.Add(Qy.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                ' Unlike ListKey_Orden_Local, a failed open here also copies the query error into
                ' _MsgError.
                Save_Msg(Me, Qy.MSG_Error, "List")
                _MsgError = Qy.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Returns the id and name of every other article in the company whose
    ''' Articulo_Variable_Conjunto equals Param.Articulo, excluding that article itself, ordered by
    ''' id. Param.Articulo is used as given, without Determina_Equivalente. Neither _Data nor _Eof
    ''' is touched.
    ''' </summary>
    Public Function Lista_Variaciones(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As List(Of WELVAVEX.AccesoTablas.TRegArticulo)

        Try

            ' Starts empty so a successful query with no rows returns an empty list rather than
            ' Nothing.
            Dim lista_Varioaciones As New List(Of WELVAVEX.AccesoTablas.TRegArticulo)

            Dim Qy As New TQuery(_Transaccion.Conexion)
            Qy.Selected(New TField("A", "Articulo_Id", "Id"))
            Qy.Selected(New TField("A", "Articulo_Nombre", "Nombre"))
            Qy.From(New TFrom("Articulo", "A", True))
            Qy.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            ' Only Param.Empresa and Param.Articulo are read here; the filter type and other
            ' ParamFilter settings have no effect on this method.
            Qy.Where(New TField("A", "Articulo_Variable_Conjunto"), OperadoresFiltros.Igual, New TValue(Param.Articulo))
            Qy.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Diferente, New TValue(Param.Articulo))
            Qy.OrdenBy("A", "Articulo_Id", TipoOrden.Ascendente)

            If Qy.Open Then

                If Qy.Data.Rows.Count > 0 Then
                    ' Maps each row through the aliases "Id" and "Nombre" set on the selected
                    ' fields above; renaming an alias there breaks this mapping. ToList replaces
                    ' the initial empty list.
                    lista_Varioaciones = (From A In Qy.Data.Rows Select New WELVAVEX.AccesoTablas.TRegArticulo With {
                                                        .Articulo_Id = A("Id"),
                                                        .Nombre = A("Nombre")}).ToList
                End If

                Return lista_Varioaciones
            Else
                ' A failed open returns Nothing, so callers must tell Nothing (error, see
                ' _MsgError) apart from an empty list (no variations).
                Save_Msg(Me, Qy.MSG_Error, "Lista")
                _MsgError = Qy.MSG_Error
                Return Nothing
            End If

        Catch ex As Exception
            ' Exceptions also return Nothing, after logging and setting _MsgError, the same as a
            ' failed open.
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try

    End Function


End Class

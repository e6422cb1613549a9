' Loads article rows for one company with a single select over the article table, matching the
' requested key either by article code or by name. ListKey_CP reads the company and key from
' _Cols, replaces the key with the value returned by Determina_Equivalente, and builds the query
' with TQuery, listing each column of TRegArticulo explicitly. The query runs on the connection of
' the current _Transaccion. A non-empty result is added to _Data after Me.Clear() and then loaded
' through Record_Load; an empty result resets _Cols and sets _Eof. Errors are logged through
' WELVAVEX.MENSAJES and returned as False rather than thrown.
Imports System.Data.SqlClient
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Precio

Imports WELVAVEX.AccesoDatos
Partial Public Class TArticulo
    Inherits TManagerTable


#Region " Metodos Implementados "

    ''' <summary>
    ''' Returns True only when the query opens and returns at least one row. It returns False in
    ''' three cases: no match, a failed Open, or an exception. The no-match case is the only one
    ''' that sets _Eof to True. On a failed Open, _Eof keeps whatever value it had before.
    ''' </summary>
    Public Function ListKey_CP() As Boolean
        Try
            ' The query uses the transaction's connection, so it reads through the same connection
            ' as the rest of the work done on _Transaccion.
            Dim q As New TQuery(_Transaccion.Conexion)
            With q
                ' Each Selected call adds one column, qualified with the table alias, to the
                ' select list. The order here is the column order of q.Data, which Record_Load
                ' later reads. A new column in TRegArticulo is only loaded if it is also added to
                ' this list.
                .Selected(New TField(TRegArticulo.__ALIAS_TABLA, TRegArticulo.__EMPRESA))


                .Selected(New TField(TRegArticulo.__ALIAS_TABLA, TRegArticulo.__ARTICULO))
                
                ' The classification columns (house, category and the four subcategory levels) are
                ' requested together, right after the key columns.
                .Selected(New TField(TRegArticulo.__ALIAS_TABLA, TRegArticulo.__Casa))
                .Selected(New TField(TRegArticulo.__ALIAS_TABLA, TRegArticulo.__CATEGORIA))
                .Selected(New TField(TRegArticulo.__ALIAS_TABLA, TRegArticulo.__SubCategoria))
                .Selected(New TField(TRegArticulo.__ALIAS_TABLA, TRegArticulo.__SubCategoria2))
                .Selected(New TField(TRegArticulo.__ALIAS_TABLA, TRegArticulo.__SubCategoria3))
                .Selected(New TField(TRegArticulo.__ALIAS_TABLA, TRegArticulo.__SubCategoria4))
                .Selected(New TField(TRegArticulo.__ALIAS_TABLA, TRegArticulo.__DEPACHO))

                .Selected(New TField(TRegArticulo.__ALIAS_TABLA, TRegArticulo.__MARCA))
                .Selected(New TField(TRegArticulo.__ALIAS_TABLA, TRegArticulo.__NAUCA))
                .Selected(New TField(TRegArticulo.__ALIAS_TABLA, TRegArticulo.__UNIDAD))
                .Selected(New TField(TRegArticulo.__ALIAS_TABLA, TRegArticulo.__TIPO))

                .Selected(New TField(TRegArticulo.__ALIAS_TABLA, TRegArticulo.__Name))
                .Selected(New TField(TRegArticulo.__ALIAS_TABLA, TRegArticulo.__Nombre_Corto))
                .Selected(New TField(TRegArticulo.__ALIAS_TABLA, TRegArticulo.__CodigoPrincipal))
                .Selected(New TField(TRegArticulo.__ALIAS_TABLA, TRegArticulo.__Codigo_Conjunto))
                .Selected(New TField(TRegArticulo.__ALIAS_TABLA, TRegArticulo.__CodigoInterno))
                .Selected(New TField(TRegArticulo.__ALIAS_TABLA, TRegArticulo.__CODIGO_PADRE))
                .Selected(New TField(TRegArticulo.__ALIAS_TABLA, TRegArticulo.__Cod_Hijo))
                .Selected(New TField(TRegArticulo.__ALIAS_TABLA, TRegArticulo.__Custom1))
                .Selected(New TField(TRegArticulo.__ALIAS_TABLA, TRegArticulo.__Custom2))
                .Selected(New TField(TRegArticulo.__ALIAS_TABLA, TRegArticulo.__Custom3))
                .Selected(New TField(TRegArticulo.__ALIAS_TABLA, TRegArticulo.__Custom4))
                .Selected(New TField(TRegArticulo.__ALIAS_TABLA, TRegArticulo.__Custom5))
                .Selected(New TField(TRegArticulo.__ALIAS_TABLA, TRegArticulo.__FacUnit))
                .Selected(New TField(TRegArticulo.__ALIAS_TABLA, TRegArticulo.__Observacion))
                .Selected(New TField(TRegArticulo.__ALIAS_TABLA, TRegArticulo.__Puntaje))
                .Selected(New TField(TRegArticulo.__ALIAS_TABLA, TRegArticulo.__ABC_Man))
                .Selected(New TField(TRegArticulo.__ALIAS_TABLA, TRegArticulo.__ABC_Auto))
                .Selected(New TField(TRegArticulo.__ALIAS_TABLA, TRegArticulo.__Rot_Dias))
                .Selected(New TField(TRegArticulo.__ALIAS_TABLA, TRegArticulo.__Rot_Max))
                .Selected(New TField(TRegArticulo.__ALIAS_TABLA, TRegArticulo.__Rot_Min))

                ' The cost, the six margins and the six prices are selected as parallel groups.
                ' Margin n and price n therefore sit at matching offsets within their groups.
                .Selected(New TField(TRegArticulo.__ALIAS_TABLA, TRegArticulo.__Costo))
                .Selected(New TField(TRegArticulo.__ALIAS_TABLA, TRegArticulo.__Margen1))
                .Selected(New TField(TRegArticulo.__ALIAS_TABLA, TRegArticulo.__Margen2))
                .Selected(New TField(TRegArticulo.__ALIAS_TABLA, TRegArticulo.__Margen3))
                .Selected(New TField(TRegArticulo.__ALIAS_TABLA, TRegArticulo.__Margen4))
                .Selected(New TField(TRegArticulo.__ALIAS_TABLA, TRegArticulo.__Margen5))
                .Selected(New TField(TRegArticulo.__ALIAS_TABLA, TRegArticulo.__Margen6))
                .Selected(New TField(TRegArticulo.__ALIAS_TABLA, TRegArticulo.__Precio1))
                .Selected(New TField(TRegArticulo.__ALIAS_TABLA, TRegArticulo.__Precio2))
                .Selected(New TField(TRegArticulo.__ALIAS_TABLA, TRegArticulo.__Precio3))
                .Selected(New TField(TRegArticulo.__ALIAS_TABLA, TRegArticulo.__Precio4))
                .Selected(New TField(TRegArticulo.__ALIAS_TABLA, TRegArticulo.__Precio5))
                .Selected(New TField(TRegArticulo.__ALIAS_TABLA, TRegArticulo.__Precio6))
                .Selected(New TField(TRegArticulo.__ALIAS_TABLA, TRegArticulo.__Cliente_Frecuente))
                .Selected(New TField(TRegArticulo.__ALIAS_TABLA, TRegArticulo.__Compuesto))
                .Selected(New TField(TRegArticulo.__ALIAS_TABLA, TRegArticulo.__Precio_Compuesto))
                .Selected(New TField(TRegArticulo.__ALIAS_TABLA, TRegArticulo.__Activo))
                .Selected(New TField(TRegArticulo.__ALIAS_TABLA, TRegArticulo.__Permiso))
                .Selected(New TField(TRegArticulo.__ALIAS_TABLA, TRegArticulo.__Precio_Etiqueta))
                .Selected(New TField(TRegArticulo.__ALIAS_TABLA, TRegArticulo.__SolPeso))
                .Selected(New TField(TRegArticulo.__ALIAS_TABLA, TRegArticulo.__PreVenta))
                .Selected(New TField(TRegArticulo.__ALIAS_TABLA, TRegArticulo.__PreFij))
                .Selected(New TField(TRegArticulo.__ALIAS_TABLA, TRegArticulo.__UltNombre))
                .Selected(New TField(TRegArticulo.__ALIAS_TABLA, TRegArticulo.__FechaIniVigencia))
                .Selected(New TField(TRegArticulo.__ALIAS_TABLA, TRegArticulo.__FechaFinVigencia))
                .Selected(New TField(TRegArticulo.__ALIAS_TABLA, TRegArticulo.__Datos_Garantia))
                .Selected(New TField(TRegArticulo.__ALIAS_TABLA, TRegArticulo.__Tiempo_Garantia))
                .Selected(New TField(TRegArticulo.__ALIAS_TABLA, TRegArticulo.__Costo_Ultimo))
                .Selected(New TField(TRegArticulo.__ALIAS_TABLA, TRegArticulo.__Fecha_Ult))
                .Selected(New TField(TRegArticulo.__ALIAS_TABLA, TRegArticulo.__Sugerencia))
                .Selected(New TField(TRegArticulo.__ALIAS_TABLA, TRegArticulo.__Cant_Min_Pedir))
                .Selected(New TField(TRegArticulo.__ALIAS_TABLA, TRegArticulo.__Costo_Actual_Dolar))
                .Selected(New TField(TRegArticulo.__ALIAS_TABLA, TRegArticulo.__Costo_Ultimo_Dolar))
                .Selected(New TField(TRegArticulo.__ALIAS_TABLA, TRegArticulo.__Tipo_Cambio))
                .Selected(New TField(TRegArticulo.__ALIAS_TABLA, TRegArticulo.__Porc_Precio_Sugerido))
                .Selected(New TField(TRegArticulo.__ALIAS_TABLA, TRegArticulo.__Factor_Unidades))

                ' Tiempo_Garantia is listed here and again earlier, after Datos_Garantia. Both
                ' calls build identical TField objects.
                .Selected(New TField(TRegArticulo.__ALIAS_TABLA, TRegArticulo.__Guardar_Serie))
                .Selected(New TField(TRegArticulo.__ALIAS_TABLA, TRegArticulo.__Tiempo_Garantia))

                .Selected(New TField(TRegArticulo.__ALIAS_TABLA, TRegArticulo.__Unidad_Id_Longitud))
                .Selected(New TField(TRegArticulo.__ALIAS_TABLA, TRegArticulo.__Articulo_Largo_Producto))
                .Selected(New TField(TRegArticulo.__ALIAS_TABLA, TRegArticulo.__Articulo_Ancho_Producto))
                .Selected(New TField(TRegArticulo.__ALIAS_TABLA, TRegArticulo.__Articulo_Alto_Producto))
                .Selected(New TField(TRegArticulo.__ALIAS_TABLA, TRegArticulo.__Articulo_Largo_Empaque))
                .Selected(New TField(TRegArticulo.__ALIAS_TABLA, TRegArticulo.__Articulo_Ancho_Empaque))
                .Selected(New TField(TRegArticulo.__ALIAS_TABLA, TRegArticulo.__Articulo_Alto_Empaque))
                .Selected(New TField(TRegArticulo.__ALIAS_TABLA, TRegArticulo.__Articulo_Cubicaje_Empaque))
                .Selected(New TField(TRegArticulo.__ALIAS_TABLA, TRegArticulo.__Articulo_Cubicaje_Producto))
                .Selected(New TField(TRegArticulo.__ALIAS_TABLA, TRegArticulo.__Unidad_Id_Volumen))
                .Selected(New TField(TRegArticulo.__ALIAS_TABLA, TRegArticulo.__Articulo_Peso_Empaque))
                .Selected(New TField(TRegArticulo.__ALIAS_TABLA, TRegArticulo.__Unidad_Id_Peso))
                .Selected(New TField(TRegArticulo.__ALIAS_TABLA, TRegArticulo.__Articulo_Temperatura_Minima))
                .Selected(New TField(TRegArticulo.__ALIAS_TABLA, TRegArticulo.__Articulo_Temperatura_Maxima))
                .Selected(New TField(TRegArticulo.__ALIAS_TABLA, TRegArticulo.__Unidad_Id_Temperatura))
                .Selected(New TField(TRegArticulo.__ALIAS_TABLA, TRegArticulo.__Articulo_Estiba_Maximo))
                .Selected(New TField(TRegArticulo.__ALIAS_TABLA, TRegArticulo.__Articulo_Ultimo_Calculo_Poliza))
                .Selected(New TField(TRegArticulo.__ALIAS_TABLA, TRegArticulo.__Articulo_Modelo))
                .Selected(New TField(TRegArticulo.__ALIAS_TABLA, TRegArticulo.__Articulo_Corporativo))

                .Selected(New TField(TRegArticulo.__ALIAS_TABLA, TRegArticulo.__Articulo_Decimales))

                .Selected(New TField(TRegArticulo.__ALIAS_TABLA, TRegArticulo.__Articulo_Proveedor_Precio_Manual))
                .Selected(New TField(TRegArticulo.__ALIAS_TABLA, TRegArticulo.__Grupo_Esp_Id))
                .Selected(New TField(TRegArticulo.__ALIAS_TABLA, TRegArticulo.__Articulo_Hijo_Hereda_Precio))
                .Selected(New TField(TRegArticulo.__ALIAS_TABLA, TRegArticulo.__Articulo_Express))
                .Selected(New TField(TRegArticulo.__ALIAS_TABLA, TRegArticulo.__Articulo_Devuelve_Proveedor))
                .Selected(New TField(TRegArticulo.__ALIAS_TABLA, TRegArticulo.__Articulo_Limite_Desc))
                .Selected(New TField(TRegArticulo.__ALIAS_TABLA, TRegArticulo.__Articulo_Costo_Neto))
                .Selected(New TField(TRegArticulo.__ALIAS_TABLA, TRegArticulo.__Articulo_Costo_Bruto))
                .Selected(New TField(TRegArticulo.__ALIAS_TABLA, TRegArticulo.__Precio_Maximo))
                .Selected(New TField(TRegArticulo.__ALIAS_TABLA, TRegArticulo.__Precio_Maximo_Publico))


                .Selected(New TField(TRegArticulo.__ALIAS_TABLA, TRegArticulo.__ARTICULOACTIVOVenta))
                .Selected(New TField(TRegArticulo.__ALIAS_TABLA, TRegArticulo.__TipoDefault))
                .Selected(New TField(TRegArticulo.__ALIAS_TABLA, TRegArticulo.__CONSECUTIVO))
                .Selected(New TField(TRegArticulo.__ALIAS_TABLA, TRegArticulo.__SolicitaObservacion))
                .Selected(New TField(TRegArticulo.__ALIAS_TABLA, TRegArticulo.__GrupoObservacion))

                .Selected(New TField(TRegArticulo.__ALIAS_TABLA, TRegArticulo.__ArticuloServicioExterno))
                .Selected(New TField(TRegArticulo.__ALIAS_TABLA, TRegArticulo.__ArticuloProduccionPostVenta))
                .Selected(New TField(TRegArticulo.__ALIAS_TABLA, TRegArticulo.__ArticuloVentaEcommerce))
                .Selected(New TField(TRegArticulo.__ALIAS_TABLA, TRegArticulo.__ArticuloNombreEcommerce))
                .Selected(New TField(TRegArticulo.__ALIAS_TABLA, TRegArticulo.__CategoriaEcommerceId))
                .Selected(New TField(TRegArticulo.__ALIAS_TABLA, TRegArticulo.__ArticuloVariable))
                .Selected(New TField(TRegArticulo.__ALIAS_TABLA, TRegArticulo.__ArticuloVisibilidad))

                .Selected(New TField(TRegArticulo.__ALIAS_TABLA, TRegArticulo.__ArticuloDescripcionCompleta))
                .Selected(New TField(TRegArticulo.__ALIAS_TABLA, TRegArticulo.__ArticuloVariableConjunto))
                .Selected(New TField(TRegArticulo.__ALIAS_TABLA, TRegArticulo.__ArticuloNuevoEco))
                .Selected(New TField(TRegArticulo.__ALIAS_TABLA, TRegArticulo.__ArticuloNuevoEcoFecIn))
                .Selected(New TField(TRegArticulo.__ALIAS_TABLA, TRegArticulo.__ArticuloNuevoEcoFecFin))

                .Selected(New TField(TRegArticulo.__ALIAS_TABLA, TRegArticulo.__ArticuloTopVentasMostrar))
                .Selected(New TField(TRegArticulo.__ALIAS_TABLA, TRegArticulo.__ArticuloFundacion))
                .Selected(New TField(TRegArticulo.__ALIAS_TABLA, TRegArticulo.__ArticuloMaximoExcesoCEDI))
                ' This column is named by a literal string instead of a TRegArticulo constant.
                ' Renaming a constant in TRegArticulo will not update this reference, so it must
                ' be kept in step with the table by hand.
                .Selected(New TField(TRegArticulo.__ALIAS_TABLA, "Articulo_Aplica_Regalia"))
                ' The table is added with its alias so the alias on every selected field and
                ' filter resolves to it. The meaning of the True flag is defined by TFrom.
                .From(New TFrom(TRegArticulo.__TABLE, TRegArticulo.__ALIAS_TABLA, True))
                ' Every row is restricted to the company in _Cols.Emp_Id, so matches from other
                ' companies are excluded.
                .Where(New TField(TRegArticulo.__ALIAS_TABLA, TRegArticulo.__EMPRESA), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))

                ' Both filters below depend on this line, and it runs before they are added. It
                ' overwrites _Cols.Articulo_Id in place, so the caller's key is already replaced
                ' even if the query later fails. On a failed Open or an exception, _Cols still
                ' holds the replaced key. The no-rows branch calls _Cols.Initialize, which resets
                ' it.
                _Cols.Articulo_Id = Determina_Equivalente(_Cols.Emp_Id, _Cols.Articulo_Id)

                ' First alternative: the article code equals the resolved key exactly.
                .WhereOR(New TField(TRegArticulo.__ALIAS_TABLA, TRegArticulo.__ARTICULO), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))
                ' Second alternative: the name column is compared with the same resolved key using
                ' the Parecido operator, with the key wrapped in TConjunto. The result can
                ' therefore include articles whose code differs from the key.
                .WhereOR(New TField(TRegArticulo.__ALIAS_TABLA, TRegArticulo.__Name), OperadoresFiltros.Parecido, New TConjunto(_Cols.Articulo_Id))


            End With
            ' Open runs the built query. A False result means the query failed, and q.MSG_Error
            ' then carries the reason.
            If q.Open() Then
                ' RowCount separates "ran but found nothing" from "found at least one row". These
                ' two outcomes leave the object in different states.
                If q.RowCount > 0 Then
                    _Eof = False
                    ' Clear runs before the new table is added, so whatever Clear resets is done
                    ' before q.Data joins _Data.
                    Me.Clear()
                    ' The query's result table goes into _Data, and Record_Load then reads its
                    ' rows.
                    _Data.Tables.Add(q.Data)
                    ' Record_Load must come after the table is added. Run earlier, it would see
                    ' the data as it stood before this query.
                    Me.Record_Load()
                    Return True
                Else
                    ' _Eof is set to True only here, so callers can use it to tell "no match"
                    ' apart from the other False results.
                    _Eof = True
                    _MsgError = ""
                    ' Initialize resets the columns, which also discards the key replaced above.
                    ' After a miss, _Cols holds neither the caller's key nor the resolved one.
                    _Cols.Initialize()
                    Return False
                End If
            Else
                ' The failure is logged with the query's own error text and this method's name as
                ' the source. _MsgError is left as it was in this branch.
                Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, q.MSG_Error, "ListKey_CP")
                Return False
            End If
        Catch ex As Exception
            ' The exception is logged with its message and source, which differs from the
            ' Open-failure branch where the method name is the source.
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            ' Only the exception path copies the message into _MsgError. The no-rows path clears
            ' _MsgError, and the failed-Open path leaves it untouched.
            _MsgError = ex.Message
            Return False
        End Try
    End Function

#End Region

End Class

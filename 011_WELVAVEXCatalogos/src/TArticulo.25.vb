' Copies the article values held in _Cols onto the row whose Articulo_Id equals _Cols.Codigo_Hijo,
' for the same Emp_Id, in both the Articulo and Articulo_Info tables. Two TUpdate statements are
' built on the connection of the current _Transaccion. The first sets the wide set of catalog,
' pricing, dimension, e-commerce and flag columns. The second sets a smaller set of descriptive,
' dimension and flag columns. They run in a fixed order, Articulo first, and the second runs only
' if the first reports success; the outcome is a Boolean, with the reason for any failure left in
' _MsgError.
Imports WELVAVEX.AccesoDatos
Imports System.Exception
Partial Public Class TArticulo
    Inherits WELVAVEX.AccesoTablas.TManagerTable
#Region "MenudeoAlterno"
    ''' <summary>
    ''' Returns True when there is no child code or when both updates succeed, and False otherwise.
    ''' No success path assigns _MsgError, so callers should read it only after a False result.
    ''' </summary>
    Private Function ModificarArticuloMenudeo() As Boolean

        Dim sSql As TUpdate
        Dim sSqlInfo As TUpdate
        Dim cms As TMonedaCambio


        Try
            ' An empty child code means there is no linked row to keep in step, so the method
            ' reports success without building or running any statement. Going on would only
            ' produce updates filtered on an empty Articulo_Id.
            If _Cols.Codigo_Hijo = "" Then
                Return True
            End If




            cms = New TMonedaCambio(Me._Transaccion.Conexion)



            ' Main statement for the Articulo table. Each SetValue below adds one column
            ' assignment, and each column name must match the table exactly because it is given as
            ' a literal string.
            sSql = New TUpdate(Me._Transaccion.Conexion)
            sSql.Table = "Articulo"


            ' Classification keys are copied exactly as they stand in _Cols, so the child row ends
            ' up with the same Casa_Id, Categoria_Id, SubCategoria_Id, Depto_Id, Marca_Id and
            ' Unidad_Id as the source values.
            sSql.SetValue("Casa_Id", New TValue(_Cols.Casa_Id))
            sSql.SetValue("Categoria_Id", New TValue(_Cols.Categoria_Id))
            sSql.SetValue("SubCategoria_Id", New TValue(_Cols.SubCategoria_Id))
            sSql.SetValue("Depto_Id", New TValue(_Cols.Depto_Id))
            sSql.SetValue("Marca_Id", New TValue(_Cols.Marca_Id))
            sSql.SetValue("Nauca_Id", New TValue(_Cols.Nauca_Id))
            sSql.SetValue("Unidad_Id", New TValue(_Cols.Unidad_Id))
            sSql.SetValue("Tipo_Articulo_Id", New TValue(_Cols.TipoArticulo_Id))
            sSql.SetValue("Articulo_Nombre", New TValue(_Cols.Nombre))
            sSql.SetValue("Articulo_Nombre_Corto", New TValue(_Cols.Nombre_Corto))
            sSql.SetValue("Articulo_Codigo_Conjunto", New TValue(_Cols.Codigo_Conjunto))
            sSql.SetValue("Articulo_Codigo_Interno", New TValue(_Cols.Codigo_Interno))
            sSql.SetValue("Articulo_Codigo_Padre", New TValue(_Cols.Codigo_Padre))
            ' The child code is written into Articulo_Codigo_Hijo and is also the value the WHERE
            ' clause matches against Articulo_Id below, so the updated row stores its own id in
            ' this column.
            sSql.SetValue("Articulo_Codigo_Hijo", New TValue(_Cols.Codigo_Hijo))
            sSql.SetValue("Articulo_Custom1", New TValue(_Cols.Custom1))
            sSql.SetValue("Articulo_Custom2", New TValue(_Cols.Custom2))
            sSql.SetValue("Articulo_Custom3", New TValue(_Cols.Custom3))
            sSql.SetValue("Articulo_Custom4", New TValue(_Cols.Custom4))
            sSql.SetValue("Articulo_Custom5", New TValue(_Cols.Custom5))
            sSql.SetValue("Articulo_Factor_Unitario", New TValue(_Cols.Factor_Unitario))
            sSql.SetValue("Articulo_Observacion", New TValue(_Cols.Observacion))
            sSql.SetValue("Articulo_Puntaje", New TValue(_Cols.Puntaje))
            sSql.SetValue("Articulo_ABC", New TValue(_Cols.ABC))
            sSql.SetValue("Articulo_ABC_Auto", New TValue(_Cols.ABC_Auto))
            sSql.SetValue("Articulo_Rotacion_Dias", New TValue(_Cols.Rotacion_Dias))
            sSql.SetValue("Articulo_Rotacion_Maximo", New TValue(_Cols.Rotacion_Maximo))
            sSql.SetValue("Articulo_Rotacion_Minimo", New TValue(_Cols.Rotacion_Minimo))
            ' The current cost and the six margins that follow are copied unchanged through
            ' TValue, unlike the prices further down.
            sSql.SetValue("Articulo_Costo_Actual", New TValue(_Cols.Costo_Actual))

            sSql.SetValue("Articulo_Margen1", New TValue(_Cols.Margen1))
            sSql.SetValue("Articulo_Margen2", New TValue(_Cols.Margen2))
            sSql.SetValue("Articulo_Margen3", New TValue(_Cols.Margen3))
            sSql.SetValue("Articulo_Margen4", New TValue(_Cols.Margen4))
            sSql.SetValue("Articulo_Margen5", New TValue(_Cols.Margen5))
            sSql.SetValue("Articulo_Margen6", New TValue(_Cols.Margen6))

            ' The six prices are the only values here wrapped in TFactorMenudeo instead of TValue.
            ' Each is paired with _Cols.Factor_Unitario, the same value written to
            ' Articulo_Factor_Unitario above, so the factor that goes with the prices and the
            ' factor stored on the row always come from one source.
            sSql.SetValue("Articulo_Precio1", New TFactorMenudeo(_Cols.Precio1, _Cols.Factor_Unitario))
            sSql.SetValue("Articulo_Precio2", New TFactorMenudeo(_Cols.Precio2, _Cols.Factor_Unitario))
            sSql.SetValue("Articulo_Precio3", New TFactorMenudeo(_Cols.Precio3, _Cols.Factor_Unitario))
            sSql.SetValue("Articulo_Precio4", New TFactorMenudeo(_Cols.Precio4, _Cols.Factor_Unitario))
            sSql.SetValue("Articulo_Precio5", New TFactorMenudeo(_Cols.Precio5, _Cols.Factor_Unitario))
            sSql.SetValue("Articulo_Precio6", New TFactorMenudeo(_Cols.Precio6, _Cols.Factor_Unitario))

            sSql.SetValue("Articulo_Cliente_Frecuente", New TValue(_Cols.Cliente_Frecuente))
            sSql.SetValue("Articulo_Compuesto", New TValue(_Cols.Compuesto))
            sSql.SetValue("Articulo_Precio_Compuesto", New TValue(_Cols.Precio_Compuesto))
            sSql.SetValue("Articulo_Activo", New TValue(_Cols.Activo))
            sSql.SetValue("Articulo_Permiso", New TValue(_Cols.Permiso))
            sSql.SetValue("Articulo_Precio_Etiqueta", New TValue(_Cols.Precio_Etiqueta))
            sSql.SetValue("Articulo_Solicita_Peso", New TValue(_Cols.Solicita_Peso))

            sSql.SetValue("Articulo_Precio_Fijo", New TValue(_Cols.Precio_Fijo))
            ' Here the update date comes from _Cols, whereas the Articulo_Info statement below
            ' stamps the current time, so the two tables can end up holding different update dates
            ' for the same article.
            sSql.SetValue("Articulo_Fec_Actualizacion", New TValue(_Cols.Fec_Actualizacion))
            sSql.SetValue("Articulo_Vigencia_Inicio", New TValue(_Cols.Vigencia_Inicio))
            sSql.SetValue("Articulo_Vigencia_Fin", New TValue(_Cols.Vigencia_Fin))
            sSql.SetValue("Articulo_Datos_Garantia", New TValue(_Cols.Datos_Garantia))
            sSql.SetValue("Articulo_Tiempo_Garantia", New TValue(_Cols.Tiempo_Garantia))

            sSql.SetValue("Articulo_Ultimo_costo", New TValue(_Cols.Ultimo_costo))
            sSql.SetValue("Articulo_Fecha_Act_UC", New TValue(_Cols.Fecha_Act_UC))
            sSql.SetValue("Articulo_Cantidad_Minima", New TValue(_Cols.Cantidad_Minima))
            sSql.SetValue("Articulo_Porc_Precio_Sugerido", New TValue(_Cols.Porc_Precio_Sugerido_Cliente))
            ' Factor_Unidades is stored as a plain value and plays no part in the price
            ' assignments, which use only Factor_Unitario.
            sSql.SetValue("Articulo_Factor_Unidades", New TValue(_Cols.Factor_Unidades))
            sSql.SetValue("Articulo_Guardar_Serie", New TValue(_Cols.Guardar_Serie))

            'Dimensiones del articulo
            sSql.SetValue("Unidad_Id_Longitud", New TValue(_Cols.Unidad_Id_Longitud))
            sSql.SetValue("Articulo_Largo_Producto", New TValue(_Cols.Largo_Producto))
            sSql.SetValue("Articulo_Ancho_Producto", New TValue(_Cols.Ancho_Producto))
            sSql.SetValue("Articulo_Alto_Producto", New TValue(_Cols.Alto_Producto))

            sSql.SetValue("Articulo_Largo_Empaque", New TValue(_Cols.Largo_Empaque))
            sSql.SetValue("Articulo_Ancho_Empaque", New TValue(_Cols.Ancho_Empaque))
            sSql.SetValue("Articulo_Alto_Empaque", New TValue(_Cols.Alto_Empaque))
            sSql.SetValue("Articulo_Cubicaje_Empaque", New TValue(_Cols.Cubicaje_Empaque))

            sSql.SetValue("Articulo_Cubicaje_Producto", New TValue(_Cols.Cubicaje_Producto))
            sSql.SetValue("Unidad_Id_Volumen", New TValue(_Cols.Unidad_Id_Volumen))

            'Peso del articulo
            sSql.SetValue("Articulo_Peso_Empaque", New TValue(_Cols.Peso_Empaque))
            sSql.SetValue("Unidad_Id_Peso", New TValue(_Cols.Unidad_Id_Peso))

            'Temperaturas para los lotes
            sSql.SetValue("Articulo_Temperatura_Minima", New TValue(_Cols.Temperatura_Minima))
            sSql.SetValue("Articulo_Temperatura_Maxima", New TValue(_Cols.Temperatura_Maxima))
            sSql.SetValue("Unidad_Id_Temperatura", New TValue(_Cols.Unidad_Id_Temperatura))

            sSql.SetValue("Articulo_Estiba_Maximo", New TValue(_Cols.Estiba_Maximo))
            sSql.SetValue("Articulo_Modelo", New TValue(_Cols.Modelo))
            sSql.SetValue("Articulo_Corporativo", New TValue(_Cols.Corporativo))
            sSql.SetValue("Articulo_Decimales", New TValue(_Cols.Decimales))

            sSql.SetValue("Articulo_Proveedor_Precio_Manual", New TValue(_Cols.Proveedor_Precio_Manual))
            sSql.SetValue("Articulo_Hijo_Hereda_Precio", New TValue(_Cols.Hijo_Hereda_Precio))
            sSql.SetValue("Articulo_Limite_Desc", New TValue(_Cols.LimiteDesc))
            sSql.SetValue("Articulo_Activo_Venta", New TValue(_Cols.Activo_Venta))
            sSql.SetValue("Unidad_Tipo_Default", New TValue(_Cols.Unidad_Tipo_Default))
            sSql.SetValue("Articulo_Visibilidad", New TValue(_Cols.Visibilidad))
            sSql.SetValue("Articulo_Venta_Bajo_Costo", New TValue(_Cols.Venta_Bajo_Costo))

            sSql.SetValue("Grupo_Esp_Id", New TValue(_Cols.GrupoEspId))
            sSql.SetValue("Articulo_Express", New TValue(_Cols.Express))
            sSql.SetValue("Articulo_DevuelveProveedor", New TValue(_Cols.DevuelveProveedor))
            sSql.SetValue("Articulo_Sugerencia", New TValue(_Cols.Sugerencia))

            sSql.SetValue("Articulo_Solicita_Observacion", New TValue(_Cols.Solicita_Observacion))
            sSql.SetValue("GrupoObs_Id", New TValue(_Cols.GrupoObs_Id))

            sSql.SetValue("Articulo_Produccion_Post_Venta ", New TValue(_Cols.Ajuste_Produccion_Post_Venta))

            sSql.SetValue("Articulo_Venta_Ecommerce ", New TValue(_Cols.Venta_Ecommerce))

            sSql.SetValue("Articulo_Nombre_Ecommerce", New TValue(_Cols.Nombre_Ecommerce))
            sSql.SetValue("CategoriaEcommerce_Id", New TValue(_Cols.CategoriaEcommerce_Id))

            ' Unlike Precio1 to Precio6, the maximum prices are passed through TValue and are not
            ' paired with the unit factor.
            sSql.SetValue("Articulo_Precio_Maximo", New TValue(_Cols.Precio_Maximo))

            sSql.SetValue("Articulo_Precio_Maximo_Publico", New TValue(_Cols.Precio_Maximo_Publico))


            sSql.SetValue("Articulo_Visibilidad", New TValue(_Cols.Visibilidad))

            sSql.SetValue("Articulo_Descripcion_Completa", New TValue(_Cols.Descripcion_Completa_Ecommerce))

            sSql.SetValue("Articulo_Nuevo_Eco", New TValue(_Cols.Articulo_Nuevo_Eco))
            sSql.SetValue("Articulo_Nuevo_Eco_FecInicial", New TValue(_Cols.Articulo_Nuevo_Eco_FecInicial))
            sSql.SetValue("Articulo_Nuevo_Eco_FecFinal", New TValue(_Cols.Articulo_Nuevo_Eco_FecFinal))
            sSql.SetValue("Articulo_TopVentas_Mostrar", New TValue(_Cols.Articulo_TopVentas_Mostrar))


            ' The Emp_Id condition limits the update to the company in _Cols. The Articulo_Id
            ' condition uses the child code rather than any id of the source article, and that is
            ' what points this update at the linked row.
            sSql.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            sSql.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Codigo_Hijo))

            ' Second statement, for Articulo_Info, on the same connection. It repeats a subset of
            ' the Articulo columns but sets no prices, margins, costs or e-commerce fields, so
            ' those are updated only in Articulo.
            sSqlInfo = New TUpdate(Me._Transaccion.Conexion)
            sSqlInfo.Table = "Articulo_Info"


            sSqlInfo.SetValue("Casa_Id", New TValue(_Cols.Casa_Id))
            sSqlInfo.SetValue("Categoria_Id", New TValue(_Cols.Categoria_Id))
            sSqlInfo.SetValue("SubCategoria_Id", New TValue(_Cols.SubCategoria_Id))
            sSqlInfo.SetValue("Depto_Id", New TValue(_Cols.Depto_Id))
            sSqlInfo.SetValue("Marca_Id", New TValue(_Cols.Marca_Id))
            sSqlInfo.SetValue("Nauca_Id", New TValue(_Cols.Nauca_Id))
            sSqlInfo.SetValue("Unidad_Id", New TValue(_Cols.Unidad_Id))
            sSqlInfo.SetValue("Tipo_Articulo_id", New TValue(_Cols.TipoArticulo_Id))
            sSqlInfo.SetValue("Articulo_Nombre", New TValue(_Cols.Nombre))
            sSqlInfo.SetValue("Articulo_Nombre_Corto", New TValue(_Cols.Nombre_Corto))
            sSqlInfo.SetValue("Articulo_Codigo_Conjunto", New TValue(_Cols.Codigo_Conjunto))
            sSqlInfo.SetValue("Articulo_Codigo_Interno", New TValue(_Cols.Codigo_Interno))
            sSqlInfo.SetValue("Articulo_Codigo_Padre", New TValue(_Cols.Codigo_Padre))
            sSqlInfo.SetValue("Articulo_Codigo_Hijo", New TValue(_Cols.Codigo_Hijo))
            sSqlInfo.SetValue("Articulo_Custom1", New TValue(_Cols.Custom1))
            sSqlInfo.SetValue("Articulo_Custom2", New TValue(_Cols.Custom2))
            sSqlInfo.SetValue("Articulo_Custom3", New TValue(_Cols.Custom3))
            sSqlInfo.SetValue("Articulo_Custom4", New TValue(_Cols.Custom4))
            sSqlInfo.SetValue("Articulo_Custom5", New TValue(_Cols.Custom5))
            sSqlInfo.SetValue("Articulo_Compuesto", New TValue(_Cols.Compuesto))
            sSqlInfo.SetValue("Articulo_Activo", New TValue(_Cols.Activo))
            ' Uses the system clock at the moment the statement is built, not
            ' _Cols.Fec_Actualizacion, so every successful run refreshes this date even when no
            ' other value has changed.
            sSqlInfo.SetValue("Articulo_Fec_Actualizacion", New TValue(Now))


            'Dimensiones del articulo
            sSqlInfo.SetValue("Unidad_Id_Longitud", New TValue(_Cols.Unidad_Id_Longitud))
            sSqlInfo.SetValue("Articulo_Largo_Producto", New TValue(_Cols.Largo_Producto))
            sSqlInfo.SetValue("Articulo_Ancho_Producto", New TValue(_Cols.Ancho_Producto))
            sSqlInfo.SetValue("Articulo_Alto_Producto", New TValue(_Cols.Alto_Producto))

            sSqlInfo.SetValue("Articulo_Largo_Empaque", New TValue(_Cols.Largo_Empaque))
            sSqlInfo.SetValue("Articulo_Ancho_Empaque", New TValue(_Cols.Ancho_Empaque))
            sSqlInfo.SetValue("Articulo_Alto_Empaque", New TValue(_Cols.Alto_Empaque))
            sSqlInfo.SetValue("Articulo_Cubicaje_Empaque", New TValue(_Cols.Cubicaje_Empaque))

            sSqlInfo.SetValue("Articulo_Cubicaje_Producto", New TValue(_Cols.Cubicaje_Producto))
            sSqlInfo.SetValue("Unidad_Id_Volumen", New TValue(_Cols.Unidad_Id_Volumen))

            'Peso del articulo
            sSqlInfo.SetValue("Articulo_Peso_Empaque", New TValue(_Cols.Peso_Empaque))
            sSqlInfo.SetValue("Unidad_Id_Peso", New TValue(_Cols.Unidad_Id_Peso))

            'Temperaturas para los lotes
            sSqlInfo.SetValue("Articulo_Temperatura_Minima", New TValue(_Cols.Temperatura_Minima))
            sSqlInfo.SetValue("Articulo_Temperatura_Maxima", New TValue(_Cols.Temperatura_Maxima))
            sSqlInfo.SetValue("Unidad_Id_Temperatura", New TValue(_Cols.Unidad_Id_Temperatura))

            sSqlInfo.SetValue("Articulo_Estiba_Maximo", New TValue(_Cols.Estiba_Maximo))
            sSqlInfo.SetValue("Articulo_Modelo", New TValue(_Cols.Modelo))
            sSqlInfo.SetValue("Articulo_Corporativo", New TValue(_Cols.Corporativo))
            sSqlInfo.SetValue("Articulo_Decimales", New TValue(_Cols.Decimales))

            sSqlInfo.SetValue("Articulo_Proveedor_Precio_Manual", New TValue(_Cols.Proveedor_Precio_Manual))
            sSqlInfo.SetValue("Articulo_Hijo_Hereda_Precio", New TValue(_Cols.Hijo_Hereda_Precio))
            sSqlInfo.SetValue("Articulo_Limite_Desc", New TValue(_Cols.LimiteDesc))
            sSqlInfo.SetValue("Articulo_Activo_Venta", New TValue(_Cols.Activo_Venta))
            sSqlInfo.SetValue("Unidad_Tipo_Default", New TValue(_Cols.Unidad_Tipo_Default))

            ' Same two filters as the Articulo statement, so both updates target the same company
            ' and the same child id.
            sSqlInfo.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            sSqlInfo.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Codigo_Hijo))

            ' Articulo is written first. If that fails, the Articulo_Info statement is never
            ' executed and the error text of the first statement is what gets reported.
            If sSql.Execute() Then
                ' If this second update fails, the Articulo update has already run. This method
                ' does not undo it, so keeping the two tables consistent depends on how the caller
                ' finishes _Transaccion.
                If sSqlInfo.Execute() Then
                    Return True
                Else
                    ' The error text is taken from whichever statement failed. The Boolean result
                    ' alone does not say which table was involved; only the message can.
                    _MsgError = sSqlInfo.MSG_Error
                    Return False
                End If
            Else
                _MsgError = sSql.MSG_Error
                Return False
            End If

        Catch oEx As System.Exception
            ' Any exception thrown while building or executing either statement becomes a False
            ' result carrying its message, and the exception goes no further. Callers therefore
            ' handle it through the same Boolean and _MsgError pair as a failure reported by
            ' Execute.
            _MsgError = oEx.Message
            Return False
        End Try

    End Function
#End Region

End Class

' Saves an edited product with two UPDATE statements, both built on the connection of the current
' transaction. ModificarArticulo reads every value from the shared _Cols record. It fills one
' TUpdate for the Articulo table and a second for Articulo_Info, and filters both by Emp_Id and
' Articulo_Id. The Articulo update runs first, and the Articulo_Info update runs only after it
' reports success. The caller gets a Boolean back, with any failure text left in the shared
' _MsgError field, so _Transaccion and _Cols must both be set before the call.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Partial Public Class TArticulo
    Inherits TManagerTable

    ''' <summary>
    ''' Writes the edited product held in _Cols to two tables: first the main Articulo row, then its
    ''' Articulo_Info summary row. Returns True only when both updates succeed. On False, _MsgError
    ''' holds the reason.
    ''' </summary>
    Private Function ModificarArticulo() As Boolean
        ' The Try starts before _Transaccion.Conexion is read, so a missing transaction ends in
        ' the Catch below with a False return instead of an exception reaching the caller.
        Try
            ' Both updates use the connection of _Transaccion. Committing or rolling back is left
            ' to the code that owns that transaction.
            Dim Modi As New WELVAVEX.AccesoDatos.TUpdate(_Transaccion.Conexion)
            Dim MonedaCambio As New TMonedaCambio(_Transaccion.Conexion)

            ' Modi is only configured inside this block. The update itself is sent later by
            ' Modi.Execute, after Modi2 has been configured as well.
            With Modi
                .Table = "Articulo"
                ' Each SetValue names a column and wraps the matching _Cols member in a TValue.
                ' Column names and member names do not always match, so check both sides when
                ' adding or renaming a field.
                .SetValue("Casa_Id", New TValue(_Cols.Casa_Id))
                .SetValue("Categoria_Id", New TValue(_Cols.Categoria_Id))
                .SetValue("SubCategoria_Id", New TValue(_Cols.SubCategoria_Id))
                .SetValue("SubCategoria2_Id", New TValue(_Cols.SubCategoria2_Id))
                .SetValue("SubCategoria3_Id", New TValue(_Cols.SubCategoria3_Id))
                .SetValue("SubCategoria4_Id", New TValue(_Cols.SubCategoria4_Id))
                .SetValue("Depto_Id", New TValue(_Cols.Depto_Id))
                .SetValue("Marca_Id", New TValue(_Cols.Marca_Id))
                .SetValue("Nauca_Id", New TValue(_Cols.Nauca_Id))
                .SetValue("Unidad_Id", New TValue(_Cols.Unidad_Id))
                ' Here the member TipoArticulo_Id feeds the column Tipo_Articulo_Id, one of
                ' several places where the two spellings differ.
                .SetValue("Tipo_Articulo_Id", New TValue(_Cols.TipoArticulo_Id))
                .SetValue("Articulo_Nombre", New TValue(_Cols.Nombre))
                .SetValue("Articulo_Nombre_Corto", New TValue(_Cols.Nombre_Corto))
                .SetValue("Articulo_Codigo_Conjunto", New TValue(_Cols.Codigo_Conjunto))
                .SetValue("Articulo_Codigo_Interno", New TValue(_Cols.Codigo_Interno))
                .SetValue("Articulo_Codigo_Padre", New TValue(_Cols.Codigo_Padre))
                .SetValue("Articulo_Codigo_Hijo", New TValue(_Cols.Codigo_Hijo))
                .SetValue("Articulo_Custom1", New TValue(_Cols.Custom1))
                .SetValue("Articulo_Custom2", New TValue(_Cols.Custom2))
                .SetValue("Articulo_Custom3", New TValue(_Cols.Custom3))
                .SetValue("Articulo_Custom4", New TValue(_Cols.Custom4))
                .SetValue("Articulo_Custom5", New TValue(_Cols.Custom5))
                .SetValue("Articulo_Factor_Unitario", New TValue(_Cols.Factor_Unitario))
                .SetValue("Articulo_Observacion", New TValue(_Cols.Observacion))
                .SetValue("Articulo_Puntaje", New TValue(_Cols.Puntaje))
                .SetValue("Articulo_ABC", New TValue(_Cols.ABC))
                .SetValue("Articulo_ABC_Auto", New TValue(_Cols.ABC_Auto))
                .SetValue("Articulo_Rotacion_Dias", New TValue(_Cols.Rotacion_Dias))
                .SetValue("Articulo_Rotacion_Maximo", New TValue(_Cols.Rotacion_Maximo))
                .SetValue("Articulo_Rotacion_Minimo", New TValue(_Cols.Rotacion_Minimo))
                ' Cost, margins and prices are copied as they are in _Cols, and none is computed
                ' from another here. If Margen1 changes, the caller has to set the matching
                ' Precio1 itself for the stored row to stay consistent.
                .SetValue("Articulo_Costo_Actual", New TValue(_Cols.Costo_Actual))
                .SetValue("Articulo_Margen1", New TValue(_Cols.Margen1))
                .SetValue("Articulo_Margen2", New TValue(_Cols.Margen2))
                .SetValue("Articulo_Margen3", New TValue(_Cols.Margen3))
                .SetValue("Articulo_Margen4", New TValue(_Cols.Margen4))
                .SetValue("Articulo_Margen5", New TValue(_Cols.Margen5))
                .SetValue("Articulo_Margen6", New TValue(_Cols.Margen6))
                ' The six prices line up with the six margins above by number, but each is written
                ' independently of its margin.
                .SetValue("Articulo_Precio1", New TValue(_Cols.Precio1))
                .SetValue("Articulo_Precio2", New TValue(_Cols.Precio2))
                .SetValue("Articulo_Precio3", New TValue(_Cols.Precio3))
                .SetValue("Articulo_Precio4", New TValue(_Cols.Precio4))
                .SetValue("Articulo_Precio5", New TValue(_Cols.Precio5))
                .SetValue("Articulo_Precio6", New TValue(_Cols.Precio6))
                .SetValue("Articulo_Cliente_Frecuente", New TValue(_Cols.Cliente_Frecuente))
                .SetValue("Articulo_Compuesto", New TValue(_Cols.Compuesto))
                .SetValue("Articulo_Precio_Compuesto", New TValue(_Cols.Precio_Compuesto))
                .SetValue("Articulo_Activo", New TValue(_Cols.Activo))
                .SetValue("Articulo_Permiso", New TValue(_Cols.Permiso))
                .SetValue("Articulo_Precio_Etiqueta", New TValue(_Cols.Precio_Etiqueta))
                .SetValue("Articulo_Solicita_Peso", New TValue(_Cols.Solicita_Peso))
                .SetValue("Articulo_Venta_Bajo_Costo", New TValue(_Cols.Venta_Bajo_Costo))
                .SetValue("Articulo_Precio_Fijo", New TValue(_Cols.Precio_Fijo))
                ' The update time comes from the clock, not from _Cols, so every save stamps the
                ' current local time.
                .SetValue("Articulo_Fec_Actualizacion", New TValue(Now))
                ' The start and end of the validity range are stored exactly as given; this method
                ' does not compare them or check their order.
                .SetValue("Articulo_Vigencia_Inicio", New TValue(_Cols.Vigencia_Inicio))
                .SetValue("Articulo_Vigencia_Fin", New TValue(_Cols.Vigencia_Fin))
                .SetValue("Articulo_Datos_Garantia", New TValue(_Cols.Datos_Garantia))
                .SetValue("Articulo_Tiempo_Garantia", New TValue(_Cols.Tiempo_Garantia))
                ' Ultimo_costo and Fecha_Act_UC come from _Cols, so unlike
                ' Articulo_Fec_Actualizacion this date is whatever the caller supplied, not the
                ' moment of the save.
                .SetValue("Articulo_Ultimo_costo", New TValue(_Cols.Ultimo_costo))
                .SetValue("Articulo_Fecha_Act_UC", New TValue(_Cols.Fecha_Act_UC))
                .SetValue("Articulo_Cantidad_Minima", New TValue(_Cols.Cantidad_Minima))
                ' The member Porc_Precio_Sugerido_Cliente is written to the shorter column name
                ' Articulo_Porc_Precio_Sugerido.
                .SetValue("Articulo_Porc_Precio_Sugerido", New TValue(_Cols.Porc_Precio_Sugerido_Cliente))
                .SetValue("Articulo_Factor_Unidades", New TValue(_Cols.Factor_Unidades))
                .SetValue("Articulo_Guardar_Serie", New TValue(_Cols.Guardar_Serie))
                .SetValue("Unidad_Id_Longitud", New TValue(_Cols.Unidad_Id_Longitud))
                .SetValue("Articulo_Largo_Producto", New TValue(_Cols.Largo_Producto))
                .SetValue("Articulo_Ancho_Producto", New TValue(_Cols.Ancho_Producto))
                .SetValue("Articulo_Alto_Producto", New TValue(_Cols.Alto_Producto))
                .SetValue("Articulo_Largo_Empaque", New TValue(_Cols.Largo_Empaque))
                .SetValue("Articulo_Ancho_Empaque", New TValue(_Cols.Ancho_Empaque))
                .SetValue("Articulo_Alto_Empaque", New TValue(_Cols.Alto_Empaque))
                ' Cubicaje values are taken from _Cols and are not derived from the length, width
                ' and height set just above. A caller that edits dimensions must also supply
                ' matching cubicaje, for example a 2 by 3 by 4 box does not become 24 here unless
                ' _Cols already holds 24.
                .SetValue("Articulo_Cubicaje_Empaque", New TValue(_Cols.Cubicaje_Empaque))
                .SetValue("Articulo_Cubicaje_Producto", New TValue(_Cols.Cubicaje_Producto))
                .SetValue("Unidad_Id_Volumen", New TValue(_Cols.Unidad_Id_Volumen))
                .SetValue("Articulo_Peso_Empaque", New TValue(_Cols.Peso_Empaque))
                .SetValue("Unidad_Id_Peso", New TValue(_Cols.Unidad_Id_Peso))
                .SetValue("Articulo_Temperatura_Minima", New TValue(_Cols.Temperatura_Minima))
                .SetValue("Articulo_Temperatura_Maxima", New TValue(_Cols.Temperatura_Maxima))
                .SetValue("Unidad_Id_Temperatura", New TValue(_Cols.Unidad_Id_Temperatura))
                .SetValue("Articulo_Estiba_Maximo", New TValue(_Cols.Estiba_Maximo))
                .SetValue("Articulo_Modelo", New TValue(_Cols.Modelo))
                .SetValue("Articulo_Corporativo", New TValue(_Cols.Corporativo))
                .SetValue("Articulo_Decimales", New TValue(_Cols.Decimales))
                .SetValue("Articulo_Proveedor_Precio_Manual", New TValue(_Cols.Proveedor_Precio_Manual))
                ' GrupoEspId is written to Grupo_Esp_Id. LimiteDesc and
                ' Ajuste_Produccion_Post_Venta below are other members whose names differ from
                ' their columns.
                .SetValue("Grupo_Esp_Id", New TValue(_Cols.GrupoEspId))
                .SetValue("Articulo_Hijo_Hereda_Precio", New TValue(_Cols.Hijo_Hereda_Precio))
                .SetValue("Articulo_Express", New TValue(_Cols.Express))
                .SetValue("Articulo_DevuelveProveedor", New TValue(_Cols.DevuelveProveedor))
                .SetValue("Articulo_Limite_Desc", New TValue(_Cols.LimiteDesc))
                .SetValue("Articulo_Activo_Venta", New TValue(_Cols.Activo_Venta))
                .SetValue("Unidad_Tipo_Default", New TValue(_Cols.Unidad_Tipo_Default))
                .SetValue("Articulo_Sugerencia", New TValue(_Cols.Sugerencia))
                .SetValue("Articulo_Solicita_Observacion", New TValue(_Cols.Solicita_Observacion))
                .SetValue("GrupoObs_Id", New TValue(_Cols.GrupoObs_Id))
                .SetValue("Articulo_Produccion_Post_Venta ", New TValue(_Cols.Ajuste_Produccion_Post_Venta))

                .SetValue("Articulo_Venta_Ecommerce ", New TValue(_Cols.Venta_Ecommerce))
                ' Nombre_Ecommerce, CategoriaEcommerce_Id, both maximum prices and the Nuevo_Eco
                ' date range are written only to Articulo. Code that needs them has to read that
                ' table, not the summary.
                .SetValue("Articulo_Nombre_Ecommerce", New TValue(_Cols.Nombre_Ecommerce))
                .SetValue("CategoriaEcommerce_Id", New TValue(_Cols.CategoriaEcommerce_Id))
                .SetValue("Articulo_Precio_Maximo", New TValue(_Cols.Precio_Maximo))
                .SetValue("Articulo_Precio_Maximo_Publico", New TValue(_Cols.Precio_Maximo_Publico))
                .SetValue("Articulo_Visibilidad", New TValue(_Cols.Visibilidad))
                .SetValue("Articulo_Descripcion_Completa", New TValue(_Cols.Descripcion_Completa_Ecommerce))
                .SetValue("Articulo_Nuevo_Eco", New TValue(_Cols.Articulo_Nuevo_Eco))
                ' The Nuevo_Eco start and end dates are stored as given, with no check that the
                ' start comes before the end.
                .SetValue("Articulo_Nuevo_Eco_FecInicial", New TValue(_Cols.Articulo_Nuevo_Eco_FecInicial))
                .SetValue("Articulo_Nuevo_Eco_FecFinal", New TValue(_Cols.Articulo_Nuevo_Eco_FecFinal))
                .SetValue("Articulo_TopVentas_Mostrar", New TValue(_Cols.Articulo_TopVentas_Mostrar))
                .SetValue("Articulo_Fundacion", New TValue(_Cols.Fundacion))
                .SetValue("Articulo_Servicio_Externo", New TValue(_Cols.Servicio_Externo))
                .SetValue("Articulo_MaximoExcesoCEDI", New TValue(_Cols.MaximoExcesoCEDI))
                ' Articulo columns that are not set in this block are not named in the update, so
                ' they keep their stored values.
                .SetValue("Articulo_Aplica_Regalia", New TValue(_Cols.Aplica_Regalia))

                ' The company and article ids together pick the row. Without the Emp_Id filter,
                ' the update would reach every row with this Articulo_Id, whatever its company.
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))
            End With

            ' The summary row carries only part of the main record. Prices, margins, rotation and
            ' most online-store fields are left out. A field that must appear in both tables has
            ' to be set in both blocks.
            Dim Modi2 As New WELVAVEX.AccesoDatos.TUpdate(_Transaccion.Conexion)

            ' Modi2 is a separate statement object on the same connection. Building it does not
            ' depend on Modi having run, but it is executed only after Modi succeeds.
            With Modi2
                .Table = "Articulo_Info"
                ' Shared columns get the same _Cols values as in the main block. After both
                ' updates succeed, the two rows therefore agree on those fields, apart from the
                ' update time.
                .SetValue("Casa_Id", New TValue(_Cols.Casa_Id))
                .SetValue("Categoria_Id", New TValue(_Cols.Categoria_Id))
                .SetValue("SubCategoria_Id", New TValue(_Cols.SubCategoria_Id))
                .SetValue("SubCategoria2_Id", New TValue(_Cols.SubCategoria2_Id))
                .SetValue("SubCategoria3_Id", New TValue(_Cols.SubCategoria3_Id))
                .SetValue("SubCategoria4_Id", New TValue(_Cols.SubCategoria4_Id))
                .SetValue("Depto_Id", New TValue(_Cols.Depto_Id))
                .SetValue("Marca_Id", New TValue(_Cols.Marca_Id))
                .SetValue("Nauca_Id", New TValue(_Cols.Nauca_Id))
                .SetValue("Unidad_Id", New TValue(_Cols.Unidad_Id))
                .SetValue("Tipo_Articulo_id", New TValue(_Cols.TipoArticulo_Id))
                .SetValue("Articulo_Nombre", New TValue(_Cols.Nombre))
                .SetValue("Articulo_Nombre_Corto", New TValue(_Cols.Nombre_Corto))
                .SetValue("Articulo_Codigo_Conjunto", New TValue(_Cols.Codigo_Conjunto))
                .SetValue("Articulo_Codigo_Interno", New TValue(_Cols.Codigo_Interno))
                .SetValue("Articulo_Codigo_Padre", New TValue(_Cols.Codigo_Padre))
                .SetValue("Articulo_Codigo_Hijo", New TValue(_Cols.Codigo_Hijo))
                .SetValue("Articulo_Custom1", New TValue(_Cols.Custom1))
                .SetValue("Articulo_Custom2", New TValue(_Cols.Custom2))
                .SetValue("Articulo_Custom3", New TValue(_Cols.Custom3))
                .SetValue("Articulo_Custom4", New TValue(_Cols.Custom4))
                .SetValue("Articulo_Custom5", New TValue(_Cols.Custom5))
                ' Compuesto is copied but Precio_Compuesto is not, so the summary records whether
                ' a product is composite without recording its composite price.
                .SetValue("Articulo_Compuesto", New TValue(_Cols.Compuesto))
                .SetValue("Articulo_Activo", New TValue(_Cols.Activo))
                ' Now is read again here, so this stamp can be slightly later than the one written
                ' to Articulo.
                .SetValue("Articulo_Fec_Actualizacion", New TValue(Now))
                ' The measurement, packaging, temperature and unit columns from here down mirror
                ' the main block one for one. A change to one list usually needs the same change
                ' in the other.
                .SetValue("Unidad_Id_Longitud", New TValue(_Cols.Unidad_Id_Longitud))
                .SetValue("Articulo_Largo_Producto", New TValue(_Cols.Largo_Producto))
                .SetValue("Articulo_Ancho_Producto", New TValue(_Cols.Ancho_Producto))
                .SetValue("Articulo_Alto_Producto", New TValue(_Cols.Alto_Producto))
                .SetValue("Articulo_Largo_Empaque", New TValue(_Cols.Largo_Empaque))
                .SetValue("Articulo_Ancho_Empaque", New TValue(_Cols.Ancho_Empaque))
                .SetValue("Articulo_Alto_Empaque", New TValue(_Cols.Alto_Empaque))
                .SetValue("Articulo_Cubicaje_Empaque", New TValue(_Cols.Cubicaje_Empaque))
                .SetValue("Articulo_Cubicaje_Producto", New TValue(_Cols.Cubicaje_Producto))
                .SetValue("Unidad_Id_Volumen", New TValue(_Cols.Unidad_Id_Volumen))
                .SetValue("Articulo_Peso_Empaque", New TValue(_Cols.Peso_Empaque))
                .SetValue("Unidad_Id_Peso", New TValue(_Cols.Unidad_Id_Peso))
                .SetValue("Articulo_Temperatura_Minima", New TValue(_Cols.Temperatura_Minima))
                .SetValue("Articulo_Temperatura_Maxima", New TValue(_Cols.Temperatura_Maxima))
                .SetValue("Unidad_Id_Temperatura", New TValue(_Cols.Unidad_Id_Temperatura))
                .SetValue("Articulo_Estiba_Maximo", New TValue(_Cols.Estiba_Maximo))
                .SetValue("Articulo_Modelo", New TValue(_Cols.Modelo))
                .SetValue("Articulo_Corporativo", New TValue(_Cols.Corporativo))
                .SetValue("Articulo_Decimales", New TValue(_Cols.Decimales))
                .SetValue("Articulo_Proveedor_Precio_Manual", New TValue(_Cols.Proveedor_Precio_Manual))
                .SetValue("Grupo_Esp_Id", New TValue(_Cols.GrupoEspId))
                .SetValue("Articulo_Hijo_Hereda_Precio", New TValue(_Cols.Hijo_Hereda_Precio))
                .SetValue("Articulo_Express", New TValue(_Cols.Express))
                .SetValue("Articulo_DevuelveProveedor", New TValue(_Cols.DevuelveProveedor))
                .SetValue("Articulo_Limite_Desc", New TValue(_Cols.LimiteDesc))
                .SetValue("Articulo_Activo_Venta", New TValue(_Cols.Activo_Venta))
                .SetValue("Unidad_Tipo_Default", New TValue(_Cols.Unidad_Tipo_Default))
                .SetValue("Articulo_Produccion_Post_Venta ", New TValue(_Cols.Ajuste_Produccion_Post_Venta))

                ' Visibilidad, Descripcion_Completa and Servicio_Externo are the only online-store
                ' fields kept in the summary.
                .SetValue("Articulo_Visibilidad", New TValue(_Cols.Visibilidad))
                .SetValue("Articulo_Descripcion_Completa", New TValue(_Cols.Descripcion_Completa_Ecommerce))
                .SetValue("Articulo_Servicio_Externo", New TValue(_Cols.Servicio_Externo))

                ' Uses the same row filter as the main update, so both statements address the same
                ' company and article.
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))
            End With

            ' The main record is written first. If it fails, the summary update never runs, so the
            ' summary is not changed when the main row was not.
            If Modi.Execute Then

                ' If this fails, the Articulo update above has already run. This method does not
                ' undo it, and the two tables can disagree unless the owning transaction is rolled
                ' back.
                If Modi2.Execute Then
                    ' _MsgError is not cleared on success, so it can still hold text from an
                    ' earlier failed call. Callers should test the return value, not the message.
                    Return True
                Else
                    ' Keeps the message from the statement that failed, so the caller can tell
                    ' which table rejected the change.
                    _MsgError = Modi2.MSG_Error
                    Return False
                End If
            Else
                ' When the main update fails, Modi2 has been built but is never executed, and the
                ' error text comes from Modi.
                _MsgError = Modi.MSG_Error
                ' Each failure branch copies the message of exactly one statement, so _MsgError
                ' never mixes errors from both tables.
                Return False
            End If
        Catch ex As Exception
            ' Any exception ends in False with its message kept. This includes one raised while
            ' building the statements, for example when _Cols is Nothing. Nothing is rethrown.
            _MsgError = ex.Message
            ' A False from this path does not tell whether either update ran. An exception thrown
            ' inside Modi2.Execute comes after Articulo has already been changed, which is only
            ' undone if the owning transaction is rolled back.
            Return False
        End Try
    End Function

End Class

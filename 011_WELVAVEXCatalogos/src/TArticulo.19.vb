' Creates a new article by writing the values held in _Cols into two tables, Articulo and
' Articulo_Info, on the connection of the class's current transaction. It first loads the
' company's parameter record to get the local and dollar currency ids. It then derives the
' exchange rate and the dollar costs and stores them back into _Cols, so the main insert picks
' them up. Both insert builders are filled first and executed together at the end; failure text
' from either one, or from any exception, is placed in _MsgError and the method returns False.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports Welvavex.Parametros

Partial Public Class TArticulo
    Inherits TManagerTable

#Region "Metodos Privados"

    ''' <summary>
    ''' Returns True only when both the Articulo and the Articulo_Info inserts report success.
    ''' Otherwise it returns False and leaves the reason in _MsgError for the caller to read.
    ''' </summary>
    Private Function Insertar_Articulo() As Boolean

        ' The whole body sits inside one Try, so an exception from parameter loading, currency
        ' conversion or either builder becomes a False result with its message, and does not reach
        ' the caller.
        Try

            'Si hay Parametros seleccionados los cargo 
            Dim EmpresaPar As TRegParamEmpresa = Nothing
            ' The parameter loader runs on the transaction's connection. Par.Param is taken only
            ' when Load reports success, and the currency lookups below read Moneda_Local and
            ' Moneda_Dolar from that record.
            Dim Par As New TParametrosEmpresa(_Transaccion.Conexion)
            If Par.Load(_Cols.Emp_Id) Then EmpresaPar = Par.Param


            ' The builder and the currency helper are both bound to _Transaccion.Conexion, so the
            ' rate lookups and the inserts all go through the same connection as the rest of the
            ' transaction.
            Dim Insert As New TInsert(_Transaccion.Conexion)
            Dim MonedaCambio As New TMonedaCambio(_Transaccion.Conexion)

            ' The rate for the company's dollar currency is taken at the current time. It must be
            ' set before the Into calls below, because Articulo_Tipo_Cambio reads
            ' _Cols.Tipo_Cambio.
            _Cols.Tipo_Cambio = MonedaCambio.Devuelve_Diferencial(_Cols.Emp_Id, Now, EmpresaPar.Moneda_Dolar)

            ' Converts the current cost from the local currency to the dollar currency for this
            ' company at the current time. The result is kept in _Cols so that
            ' Articulo_Costo_Actual_Dolar can write it.
            _Cols.Costo_Actual_Dolar = MonedaCambio.Aplica_Cambio(_Cols.Emp_Id, EmpresaPar.Moneda_Local, EmpresaPar.Moneda_Dolar, Now, _Cols.Costo_Actual)
            ' Does the same conversion for the last cost. It uses its own call to Now, separate
            ' from the one on the line above.
            _Cols.Ultimo_Costo_Dolar = MonedaCambio.Aplica_Cambio(_Cols.Emp_Id, EmpresaPar.Moneda_Local, EmpresaPar.Moneda_Dolar, Now, _Cols.Ultimo_costo)

            ' Nothing is sent to the database inside this block. Each Into only adds a column name
            ' and TValue pair to the builder until Execute runs further down, so the pairs can be
            ' added in any order.
            With Insert
                .Table = "Articulo"

                .Into("Emp_Id", New TValue(_Cols.Emp_Id))
                .Into("Articulo_Id", New WELVAVEX.AccesoDatos.TValue(_Cols.Articulo_Id))
                .Into("Casa_Id", New TValue(_Cols.Casa_Id))
                .Into("Categoria_Id", New TValue(_Cols.Categoria_Id))
                .Into("SubCategoria_Id", New TValue(_Cols.SubCategoria_Id))
                .Into("SubCategoria2_Id", New TValue(_Cols.SubCategoria2_Id))
                .Into("SubCategoria3_Id", New TValue(_Cols.SubCategoria3_Id))
                .Into("SubCategoria4_Id", New TValue(_Cols.SubCategoria4_Id))
                .Into("Depto_Id", New TValue(_Cols.Depto_Id))
                .Into("Marca_Id", New TValue(_Cols.Marca_Id))
                .Into("Nauca_Id", New TValue(_Cols.Nauca_Id))
                .Into("Unidad_Id", New TValue(_Cols.Unidad_Id))
                .Into("Tipo_Articulo_Id", New TValue(_Cols.TipoArticulo_Id))
                .Into("Articulo_Nombre", New TValue(_Cols.Nombre))
                .Into("Articulo_Nombre_Corto", New TValue(_Cols.Nombre_Corto))
                ' The principal code column is filled from Articulo_Id, not from a separate code
                ' field, so when the row is created the principal code equals the article key.
                ' Articulo_Info gets the same value.
                .Into("Articulo_Codigo_Principal", New TValue(_Cols.Articulo_Id))
                .Into("Articulo_Codigo_Conjunto", New TValue(_Cols.Codigo_Conjunto))
                .Into("Articulo_Codigo_Interno", New TValue(_Cols.Codigo_Interno))
                .Into("Articulo_Codigo_Padre", New TValue(_Cols.Codigo_Padre))
                .Into("Articulo_Codigo_Hijo", New TValue(_Cols.Codigo_Hijo))
                .Into("Articulo_Custom1", New TValue(_Cols.Custom1))
                .Into("Articulo_Custom2", New TValue(_Cols.Custom2))
                .Into("Articulo_Custom3", New TValue(_Cols.Custom3))
                .Into("Articulo_Custom4", New TValue(_Cols.Custom4))
                .Into("Articulo_Custom5", New TValue(_Cols.Custom5))
                .Into("Articulo_Factor_Unitario", New TValue(_Cols.Factor_Unitario))
                .Into("Articulo_Observacion", New TValue(_Cols.Observacion))
                .Into("Articulo_Puntaje", New TValue(_Cols.Puntaje))
                .Into("Articulo_ABC", New TValue(_Cols.ABC))
                .Into("Articulo_ABC_Auto", New TValue(_Cols.ABC_Auto))
                .Into("Articulo_Rotacion_Dias", New TValue(_Cols.Rotacion_Dias))
                .Into("Articulo_Rotacion_Maximo", New TValue(_Cols.Rotacion_Maximo))
                .Into("Articulo_Rotacion_Minimo", New TValue(_Cols.Rotacion_Minimo))
                .Into("Articulo_Costo_Actual", New TValue(_Cols.Costo_Actual))
                .Into("Articulo_Margen1", New TValue(_Cols.Margen1))
                .Into("Articulo_Margen2", New TValue(_Cols.Margen2))
                .Into("Articulo_Margen3", New TValue(_Cols.Margen3))
                .Into("Articulo_Margen4", New TValue(_Cols.Margen4))
                .Into("Articulo_Margen5", New TValue(_Cols.Margen5))
                .Into("Articulo_Margen6", New TValue(_Cols.Margen6))
                .Into("Articulo_Precio1", New TValue(_Cols.Precio1))
                .Into("Articulo_Precio2", New TValue(_Cols.Precio2))
                .Into("Articulo_Precio3", New TValue(_Cols.Precio3))
                .Into("Articulo_Precio4", New TValue(_Cols.Precio4))
                .Into("Articulo_Precio5", New TValue(_Cols.Precio5))
                .Into("Articulo_Precio6", New TValue(_Cols.Precio6))
                .Into("Articulo_Cliente_Frecuente", New TValue(_Cols.Cliente_Frecuente))
                .Into("Articulo_Compuesto", New TValue(_Cols.Compuesto))
                .Into("Articulo_Precio_Compuesto", New TValue(_Cols.Precio_Compuesto))
                .Into("Articulo_Activo", New TValue(_Cols.Activo))
                .Into("Articulo_Permiso", New TValue(_Cols.Permiso))
                .Into("Articulo_Precio_Etiqueta", New TValue(_Cols.Precio_Etiqueta))
                .Into("Articulo_Solicita_Peso", New TValue(_Cols.Solicita_Peso))
                .Into("Articulo_Venta_Bajo_Costo", New TValue(_Cols.Venta_Bajo_Costo))
                .Into("Articulo_Precio_Fijo", New TValue(_Cols.Precio_Fijo))
                ' Now is read again here, apart from the reads used for the exchange-rate lookups
                ' and the one in Articulo_Info. The two tables' update stamps can therefore differ
                ' by the time that passes between these calls.
                .Into("Articulo_Fec_Actualizacion", New TValue(Now))
                .Into("Articulo_Vigencia_Inicio", New TValue(_Cols.Vigencia_Inicio))
                .Into("Articulo_Vigencia_Fin", New TValue(_Cols.Vigencia_Fin))
                .Into("Articulo_Datos_Garantia", New TValue(_Cols.Datos_Garantia))
                .Into("Articulo_Tiempo_Garantia", New TValue(_Cols.Tiempo_Garantia))
                .Into("Articulo_Ultimo_costo", New TValue(_Cols.Ultimo_costo))
                .Into("Articulo_Fecha_Act_UC", New TValue(_Cols.Fecha_Act_UC))
                .Into("Articulo_Sugerencia", New TValue(_Cols.Sugerencia))
                .Into("Articulo_Cantidad_Minima", New TValue(_Cols.Cantidad_Minima))
                ' These three values are the ones computed at the top of the method. Only Articulo
                ' stores them; Articulo_Info has no cost or exchange columns.
                .Into("Articulo_Costo_Actual_Dolar", New TValue(_Cols.Costo_Actual_Dolar))
                .Into("Articulo_Ultimo_Costo_Dolar", New TValue(_Cols.Ultimo_Costo_Dolar))
                .Into("Articulo_Tipo_Cambio", New TValue(_Cols.Tipo_Cambio))
                ' The column name and the _Cols property name differ here. A search by column name
                ' will not find Porc_Precio_Sugerido_Cliente.
                .Into("Articulo_Porc_Precio_Sugerido", New TValue(_Cols.Porc_Precio_Sugerido_Cliente))
                .Into("Articulo_Factor_Unidades", New TValue(_Cols.Factor_Unidades))
                .Into("Articulo_Guardar_Serie", New TValue(_Cols.Guardar_Serie))
                .Into("Unidad_Id_Longitud", New TValue(_Cols.Unidad_Id_Longitud))
                .Into("Articulo_Largo_Producto", New TValue(_Cols.Largo_Producto))
                .Into("Articulo_Ancho_Producto", New TValue(_Cols.Ancho_Producto))
                .Into("Articulo_Alto_Producto", New TValue(_Cols.Alto_Producto))
                .Into("Articulo_Largo_Empaque", New TValue(_Cols.Largo_Empaque))
                .Into("Articulo_Ancho_Empaque", New TValue(_Cols.Ancho_Empaque))
                .Into("Articulo_Alto_Empaque", New TValue(_Cols.Alto_Empaque))
                .Into("Articulo_Cubicaje_Empaque", New TValue(_Cols.Cubicaje_Empaque))
                .Into("Articulo_Cubicaje_Producto", New TValue(_Cols.Cubicaje_Producto))
                .Into("Unidad_Id_Volumen", New TValue(_Cols.Unidad_Id_Volumen))
                .Into("Articulo_Peso_Empaque", New TValue(_Cols.Peso_Empaque))
                .Into("Unidad_Id_Peso", New TValue(_Cols.Unidad_Id_Peso))
                .Into("Articulo_Temperatura_Minima", New TValue(_Cols.Temperatura_Minima))
                .Into("Articulo_Temperatura_Maxima", New TValue(_Cols.Temperatura_Maxima))
                .Into("Unidad_Id_Temperatura", New TValue(_Cols.Unidad_Id_Temperatura))
                .Into("Articulo_Estiba_Maximo", New TValue(_Cols.Estiba_Maximo))
                .Into("Articulo_Modelo", New TValue(_Cols.Modelo))
                .Into("Articulo_Corporativo", New TValue(_Cols.Corporativo))
                .Into("Articulo_Decimales", New TValue(_Cols.Decimales))
                .Into("Articulo_Proveedor_Precio_Manual", New TValue(_Cols.Proveedor_Precio_Manual))
                .Into("Grupo_Esp_Id", New TValue(_Cols.GrupoEspId))
                .Into("Articulo_Hijo_Hereda_Precio", New TValue(_Cols.Hijo_Hereda_Precio))
                .Into("Articulo_Express", New TValue(_Cols.Express))
                .Into("Articulo_DevuelveProveedor", New TValue(_Cols.DevuelveProveedor))
                .Into("Articulo_Limite_Desc", New TValue(_Cols.LimiteDesc))
                .Into("Articulo_Activo_Venta", New TValue(_Cols.Activo_Venta))
                .Into("Unidad_Tipo_Default", New TValue(_Cols.Unidad_Tipo_Default))
                .Into("Articulo_Solicita_Observacion", New TValue(_Cols.Solicita_Observacion))
                .Into("GrupoObs_Id", New TValue(_Cols.GrupoObs_Id))
                .Into("Articulo_Servicio_Externo", New TValue(_Cols.Servicio_Externo))
                ' This column is fed from Ajuste_Produccion_Post_Venta, so the property and column
                ' names do not match. The same mapping is used for Articulo_Info.
                .Into("Articulo_Produccion_Post_Venta ", New TValue(_Cols.Ajuste_Produccion_Post_Venta))
                .Into("Articulo_Venta_Ecommerce ", New TValue(_Cols.Venta_Ecommerce))
                .Into("Articulo_Nombre_Ecommerce", New TValue(_Cols.Nombre_Ecommerce))
                .Into("CategoriaEcommerce_Id", New TValue(_Cols.CategoriaEcommerce_Id))
                .Into("Articulo_Precio_Maximo", New TValue(_Cols.Precio_Maximo))
                .Into("Articulo_Precio_Maximo_Publico", New TValue(_Cols.Precio_Maximo_Publico))
                .Into("Articulo_Visibilidad", New TValue(_Cols.Visibilidad))
                ' The full description column takes the e-commerce description property.
                ' Articulo_Info receives the same value.
                .Into("Articulo_Descripcion_Completa", New TValue(_Cols.Descripcion_Completa_Ecommerce))
                .Into("Articulo_Nuevo_Eco", New TValue(_Cols.Articulo_Nuevo_Eco))
                .Into("Articulo_Nuevo_Eco_FecInicial", New TValue(_Cols.Articulo_Nuevo_Eco_FecInicial))
                .Into("Articulo_Nuevo_Eco_FecFinal", New TValue(_Cols.Articulo_Nuevo_Eco_FecFinal))
                .Into("Articulo_TopVentas_Mostrar", New TValue(_Cols.Articulo_TopVentas_Mostrar))
                .Into("Articulo_Fundacion", New TValue(_Cols.Fundacion))
                .Into("Articulo_MaximoExcesoCEDI", New TValue(_Cols.MaximoExcesoCEDI))
                .Into("Articulo_Aplica_Regalia", New TValue(_Cols.Aplica_Regalia))

            End With

            ' The second builder targets Articulo_Info with the same key, Emp_Id plus Articulo_Id.
            ' It carries only part of the fields: classification, codes, custom fields,
            ' dimensions, units and several flags. It has no prices, margins, costs, exchange data
            ' or e-commerce names, so a new field has to be added to each table on its own.
            Dim Insert_Info As New TInsert(_Transaccion.Conexion)
            With Insert_Info
                .Table = "Articulo_Info"

                .Into("Emp_Id", New TValue(_Cols.Emp_Id))
                .Into("Articulo_Id", New WELVAVEX.AccesoDatos.TValue(_Cols.Articulo_Id))
                .Into("Casa_Id", New TValue(_Cols.Casa_Id))
                .Into("Categoria_Id", New TValue(_Cols.Categoria_Id))
                .Into("SubCategoria_Id", New TValue(_Cols.SubCategoria_Id))
                .Into("SubCategoria2_Id", New TValue(_Cols.SubCategoria2_Id))
                .Into("SubCategoria3_Id", New TValue(_Cols.SubCategoria3_Id))
                .Into("SubCategoria4_Id", New TValue(_Cols.SubCategoria4_Id))
                .Into("Depto_Id", New TValue(_Cols.Depto_Id))
                .Into("Marca_Id", New TValue(_Cols.Marca_Id))
                .Into("Nauca_Id", New TValue(_Cols.Nauca_Id))
                .Into("Unidad_Id", New TValue(_Cols.Unidad_Id))
                .Into("Tipo_Articulo_id", New TValue(_Cols.TipoArticulo_Id))
                .Into("Articulo_Nombre", New TValue(_Cols.Nombre))
                .Into("Articulo_Nombre_Corto", New TValue(_Cols.Nombre_Corto))
                .Into("Articulo_Codigo_Principal", New TValue(_Cols.Articulo_Id))
                .Into("Articulo_Codigo_Conjunto", New TValue(_Cols.Codigo_Conjunto))
                .Into("Articulo_Codigo_Interno", New TValue(_Cols.Codigo_Interno))
                .Into("Articulo_Codigo_Padre", New TValue(_Cols.Codigo_Padre))
                .Into("Articulo_Codigo_Hijo", New TValue(_Cols.Codigo_Hijo))
                .Into("Articulo_Compuesto", New TValue(_Cols.Compuesto))
                .Into("Articulo_Custom1", New TValue(_Cols.Custom1))
                .Into("Articulo_Custom2", New TValue(_Cols.Custom2))
                .Into("Articulo_Custom3", New TValue(_Cols.Custom3))
                .Into("Articulo_Custom4", New TValue(_Cols.Custom4))
                .Into("Articulo_Custom5", New TValue(_Cols.Custom5))
                .Into("Articulo_Activo", New TValue(_Cols.Activo))
                ' This is another separate Now read for the update stamp of the info row.
                .Into("Articulo_Fec_Actualizacion", New TValue(Now))
                .Into("Unidad_Id_Longitud", New TValue(_Cols.Unidad_Id_Longitud))
                .Into("Articulo_Largo_Producto", New TValue(_Cols.Largo_Producto))
                .Into("Articulo_Ancho_Producto", New TValue(_Cols.Ancho_Producto))
                .Into("Articulo_Alto_Producto", New TValue(_Cols.Alto_Producto))
                .Into("Articulo_Largo_Empaque", New TValue(_Cols.Largo_Empaque))
                .Into("Articulo_Ancho_Empaque", New TValue(_Cols.Ancho_Empaque))
                .Into("Articulo_Alto_Empaque", New TValue(_Cols.Alto_Empaque))
                .Into("Articulo_Cubicaje_Empaque", New TValue(_Cols.Cubicaje_Empaque))
                .Into("Articulo_Cubicaje_Producto", New TValue(_Cols.Cubicaje_Producto))
                .Into("Unidad_Id_Volumen", New TValue(_Cols.Unidad_Id_Volumen))
                .Into("Articulo_Peso_Empaque", New TValue(_Cols.Peso_Empaque))
                .Into("Unidad_Id_Peso", New TValue(_Cols.Unidad_Id_Peso))
                .Into("Articulo_Temperatura_Minima", New TValue(_Cols.Temperatura_Minima))
                .Into("Articulo_Temperatura_Maxima", New TValue(_Cols.Temperatura_Maxima))
                .Into("Unidad_Id_Temperatura", New TValue(_Cols.Unidad_Id_Temperatura))
                .Into("Articulo_Estiba_Maximo", New TValue(_Cols.Estiba_Maximo))
                .Into("Articulo_Modelo", New TValue(_Cols.Modelo))
                .Into("Articulo_Corporativo", New TValue(_Cols.Corporativo))
                .Into("Articulo_Decimales", New TValue(_Cols.Decimales))
                .Into("Articulo_Proveedor_Precio_Manual", New TValue(_Cols.Proveedor_Precio_Manual))
                .Into("Grupo_Esp_Id", New TValue(_Cols.GrupoEspId))
                .Into("Articulo_Solicita_Peso", New TValue(_Cols.Solicita_Peso))
                .Into("Articulo_Venta_Bajo_Costo", New TValue(_Cols.Venta_Bajo_Costo))
                .Into("Articulo_Hijo_Hereda_Precio", New TValue(_Cols.Hijo_Hereda_Precio))
                .Into("Articulo_Express", New TValue(_Cols.Express))
                .Into("Articulo_DevuelveProveedor", New TValue(_Cols.DevuelveProveedor))
                .Into("Articulo_Limite_Desc", New TValue(_Cols.LimiteDesc))
                .Into("Articulo_Activo_Venta", New TValue(_Cols.Activo_Venta))
                .Into("Unidad_Tipo_Default", New TValue(_Cols.Unidad_Tipo_Default))

                .Into("Articulo_Servicio_Externo", New TValue(_Cols.Servicio_Externo))
                .Into("Articulo_Produccion_Post_Venta ", New TValue(_Cols.Ajuste_Produccion_Post_Venta))
                .Into("Articulo_Visibilidad", New TValue(_Cols.Visibilidad))
                .Into("Articulo_Descripcion_Completa", New TValue(_Cols.Descripcion_Completa_Ecommerce))

            End With

            ' VB's And evaluates both operands from left to right. Articulo is therefore inserted
            ' first, and Articulo_Info.Execute still runs even when the first insert returned
            ' False. For example, if Insert fails and Insert_Info succeeds, the Articulo_Info
            ' insert has still run, the result is False, and the message below is built.
            If Insert.Execute And Insert_Info.Execute Then
                Return True
            Else
                ' The two builders' messages are joined with no separator, so whichever insert
                ' failed has its text reported in _MsgError.
                _MsgError = Insert.MSG_Error & Insert_Info.MSG_Error
                Return False
            End If

        Catch ex As Exception
            ' Only the exception's message text is kept; the exception itself is not rethrown, so
            ' the caller sees just False and this text.
            _MsgError = ex.Message
            Return False
        End Try

    End Function

#End Region

End Class

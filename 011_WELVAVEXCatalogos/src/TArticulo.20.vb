' Creates a new article variation inside the caller's open transaction. It derives a fresh article
' code from an existing one and writes the variation to three tables. The single method first
' reads company parameters for the local and dollar currencies. It stores the exchange
' differential and the dollar costs back into _Cols, then picks a consecutive number and a numeric
' suffix. It loops until ExisteCodigoArticulo reports the eight-character code as unused. The
' incoming _Cols.Articulo_Id is kept as the set code and _Cols is then overwritten with the new
' code. Rows go to Articulo, Articulo_Info and Articulo_Equivalente over _Transaccion.Conexion,
' and the result is True only when all three Execute calls return True.
Option Strict Off
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports Welvavex.Parametros


Partial Public Class TArticulo
    Inherits TManagerTable

#Region "Properties"

#End Region

#Region "Insert"

    ''' <summary>
    ''' Returns True when all three inserts report success. On a failed insert or any thrown
    ''' exception it returns False and leaves the reason in _MsgError. Before the call, _Cols must
    ''' hold the parent article's Emp_Id and Articulo_Id plus every column value to copy. The method
    ''' changes _Cols even when it fails: Tipo_Cambio, both dollar costs, Consecutivo and
    ''' Articulo_Id may already be overwritten.
    ''' </summary>
    Private Function Insertar_Articulo_Variacion() As Boolean
        Try
            ' ParamEmp stays Nothing when Param.Load returns False. The currency lookups below
            ' then read members of Nothing, and the resulting exception reaches the Catch, which
            ' returns False with that exception's message.
            Dim ParamEmp As TRegParamEmpresa = Nothing
            Dim Param As New TParametrosEmpresa(_Transaccion.Conexion)

            If Param.Load(_Cols.Emp_Id) Then
                ParamEmp = Param.Param
            End If

            Dim oCusTArticulo_M As New TInsert(_Transaccion.Conexion)
            Dim oCusTArticulo_S As TInsert

            'definiendo el tipo de cambio
            Dim oManagerCambio As New TMonedaCambio(_Transaccion.Conexion)
            ' Now is read separately in each of these three calls, so the rate date and the two
            ' conversion dates come from the clock independently. The results are written into
            ' _Cols so the Articulo column list below stores them.
            _Cols.Tipo_Cambio = oManagerCambio.Devuelve_Diferencial(_Cols.Emp_Id, Now, ParamEmp.Moneda_Dolar)

            ' Both costs are converted with the same currency pair, Moneda_Local and then
            ' Moneda_Dolar from ParamEmp, and the results fill Articulo_Costo_Actual_Dolar and
            ' Articulo_Ultimo_Costo_Dolar. Neither value is written to Articulo_Info.
            _Cols.Costo_Actual_Dolar = oManagerCambio.Aplica_Cambio(_Cols.Emp_Id, ParamEmp.Moneda_Local, ParamEmp.Moneda_Dolar, Now, _Cols.Costo_Actual)
            _Cols.Ultimo_Costo_Dolar = oManagerCambio.Aplica_Cambio(_Cols.Emp_Id, ParamEmp.Moneda_Local, ParamEmp.Moneda_Dolar, Now, _Cols.Ultimo_costo)

            'Obteniendo el consecutivo ************************************************
            Dim vc As Long
            ' The lookup uses the parent code still held in _Cols.Articulo_Id, before the loop
            ' replaces it. vc becomes the starting suffix, the returned value plus one: a returned
            ' 2 gives a first candidate suffix of 3.
            vc = ContadorHijos_Sig(_Cols.Emp_Id, _Cols.Articulo_Id)
            vc += 1

            Dim Fin As Boolean = False

            ' bar keeps the parent code before the loop overwrites _Cols.Articulo_Id. It is stored
            ' as Articulo_Variable_Conjunto in both Articulo and Articulo_Info, so the new row
            ' points back to the code it was derived from.
            Dim bar As String = _Cols.Articulo_Id

            ' Only when the starting suffix is 1 does the company-wide ContadorVariaciones_Sig
            ' supply the consecutive, converted with CLng. Any other starting suffix takes the
            ' consecutive from GetConsecutivoVariable_Id instead.
            If vc = 1 Then 'La primer variable
                _Cols.Consecutivo = CLng(ContadorVariaciones_Sig(_Cols.Emp_Id))
            Else 'La segunda en adelante
                _Cols.Consecutivo = GetConsecutivoVariable_Id()
            End If

            ' Inside the loop only the suffix changes and Consecutivo stays fixed, so collisions
            ' are resolved by trying the next suffix. The loop has no upper bound and ends only
            ' when ExisteCodigoArticulo returns False for the current candidate.
            While Not Fin
                Dim CodVer As String
                ' Padding with eight zeros and then keeping the right eight characters fixes the
                ' code length. For example, Consecutivo 125 with vc 1 builds 00000000125-1, which
                ' becomes 000125-1.
                CodVer = ("00000000" + _Cols.Consecutivo.ToString() + "-" + vc.ToString())
                ' Only the last eight characters survive. Once digits, dash and suffix together
                ' exceed eight, the leftmost digits are dropped: Consecutivo 1234567 with vc 1
                ' yields 234567-1.
                _Cols.Articulo_Id = Strings.Right(CodVer, 8)
                If Not ExisteCodigoArticulo(Col.Emp_Id, _Cols.Articulo_Id) Then
                    Fin = True
                Else
                    ' A taken code moves to the next suffix. If 000125-1 already exists, the next
                    ' pass tries 000125-2 with the same consecutive.
                    vc = vc + 1
                End If
            End While

            ' This builds the main catalog row. Articulo_Id and Articulo_Codigo_Principal both
            ' receive the newly generated code, while Codigo_Padre, Codigo_Hijo and the other code
            ' columns are copied unchanged from _Cols.
            oCusTArticulo_M.Table = "Articulo"
            oCusTArticulo_M.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            oCusTArticulo_M.Into("Articulo_Id", New TValue(_Cols.Articulo_Id))
            oCusTArticulo_M.Into("Casa_Id", New TValue(_Cols.Casa_Id))
            oCusTArticulo_M.Into("Categoria_Id", New TValue(_Cols.Categoria_Id))
            oCusTArticulo_M.Into("SubCategoria_Id", New TValue(_Cols.SubCategoria_Id))
            oCusTArticulo_M.Into("Depto_Id", New TValue(_Cols.Depto_Id))
            oCusTArticulo_M.Into("Marca_Id", New TValue(_Cols.Marca_Id))
            oCusTArticulo_M.Into("Nauca_Id", New TValue(_Cols.Nauca_Id))
            oCusTArticulo_M.Into("Unidad_Id", New TValue(_Cols.Unidad_Id))
            oCusTArticulo_M.Into("Tipo_Articulo_Id", New TValue(_Cols.TipoArticulo_Id))
            oCusTArticulo_M.Into("Articulo_Nombre", New TValue(_Cols.Nombre))
            oCusTArticulo_M.Into("Articulo_Nombre_Corto", New TValue(_Cols.Nombre_Corto))
            oCusTArticulo_M.Into("Articulo_Codigo_Principal", New TValue(_Cols.Articulo_Id))
            oCusTArticulo_M.Into("Articulo_Codigo_Conjunto", New TValue(_Cols.Codigo_Conjunto))
            oCusTArticulo_M.Into("Articulo_Codigo_Interno", New TValue(_Cols.Codigo_Interno))
            oCusTArticulo_M.Into("Articulo_Codigo_Padre", New TValue(_Cols.Codigo_Padre))
            oCusTArticulo_M.Into("Articulo_Codigo_Hijo", New TValue(_Cols.Codigo_Hijo))
            oCusTArticulo_M.Into("Articulo_Custom1", New TValue(_Cols.Custom1))
            oCusTArticulo_M.Into("Articulo_Custom2", New TValue(_Cols.Custom2))
            oCusTArticulo_M.Into("Articulo_Custom3", New TValue(_Cols.Custom3))
            oCusTArticulo_M.Into("Articulo_Custom4", New TValue(_Cols.Custom4))
            oCusTArticulo_M.Into("Articulo_Custom5", New TValue(_Cols.Custom5))
            oCusTArticulo_M.Into("Articulo_Factor_Unitario", New TValue(_Cols.Factor_Unitario))
            oCusTArticulo_M.Into("Articulo_Observacion", New TValue(_Cols.Observacion))
            oCusTArticulo_M.Into("Articulo_Puntaje", New TValue(_Cols.Puntaje))
            oCusTArticulo_M.Into("Articulo_ABC", New TValue(_Cols.ABC))
            oCusTArticulo_M.Into("Articulo_ABC_Auto", New TValue(_Cols.ABC_Auto))
            oCusTArticulo_M.Into("Articulo_Rotacion_Dias", New TValue(_Cols.Rotacion_Dias))
            oCusTArticulo_M.Into("Articulo_Rotacion_Maximo", New TValue(_Cols.Rotacion_Maximo))
            oCusTArticulo_M.Into("Articulo_Rotacion_Minimo", New TValue(_Cols.Rotacion_Minimo))
            oCusTArticulo_M.Into("Articulo_Costo_Actual", New TValue(_Cols.Costo_Actual))
            oCusTArticulo_M.Into("Articulo_Margen1", New TValue(_Cols.Margen1))
            oCusTArticulo_M.Into("Articulo_Margen2", New TValue(_Cols.Margen2))
            oCusTArticulo_M.Into("Articulo_Margen3", New TValue(_Cols.Margen3))
            oCusTArticulo_M.Into("Articulo_Margen4", New TValue(_Cols.Margen4))
            oCusTArticulo_M.Into("Articulo_Margen5", New TValue(_Cols.Margen5))
            oCusTArticulo_M.Into("Articulo_Margen6", New TValue(_Cols.Margen6))
            oCusTArticulo_M.Into("Articulo_Precio1", New TValue(_Cols.Precio1))
            oCusTArticulo_M.Into("Articulo_Precio2", New TValue(_Cols.Precio2))
            oCusTArticulo_M.Into("Articulo_Precio3", New TValue(_Cols.Precio3))
            oCusTArticulo_M.Into("Articulo_Precio4", New TValue(_Cols.Precio4))
            oCusTArticulo_M.Into("Articulo_Precio5", New TValue(_Cols.Precio5))
            oCusTArticulo_M.Into("Articulo_Precio6", New TValue(_Cols.Precio6))
            oCusTArticulo_M.Into("Articulo_Cliente_Frecuente", New TValue(_Cols.Cliente_Frecuente))
            oCusTArticulo_M.Into("Articulo_Compuesto", New TValue(_Cols.Compuesto))
            oCusTArticulo_M.Into("Articulo_Precio_Compuesto", New TValue(_Cols.Precio_Compuesto))
            oCusTArticulo_M.Into("Articulo_Activo", New TValue(_Cols.Activo))
            oCusTArticulo_M.Into("Articulo_Permiso", New TValue(_Cols.Permiso))
            oCusTArticulo_M.Into("Articulo_Precio_Etiqueta", New TValue(_Cols.Precio_Etiqueta))
            oCusTArticulo_M.Into("Articulo_Solicita_Peso", New TValue(_Cols.Solicita_Peso))
            oCusTArticulo_M.Into("Articulo_Venta_Bajo_Costo", New TValue(_Cols.Venta_Bajo_Costo))
            oCusTArticulo_M.Into("Articulo_Precio_Fijo", New TValue(_Cols.Precio_Fijo))
            ' Date.Now is read again for each of the three tables, so the
            ' Articulo_Fec_Actualizacion values written by one call can differ slightly from one
            ' another.
            oCusTArticulo_M.Into("Articulo_Fec_Actualizacion", New TValue(Date.Now))
            oCusTArticulo_M.Into("Articulo_Vigencia_Inicio", New TValue(_Cols.Vigencia_Inicio))
            oCusTArticulo_M.Into("Articulo_Vigencia_Fin", New TValue(_Cols.Vigencia_Fin))
            oCusTArticulo_M.Into("Articulo_Datos_Garantia", New TValue(_Cols.Datos_Garantia))
            oCusTArticulo_M.Into("Articulo_Tiempo_Garantia", New TValue(_Cols.Tiempo_Garantia))
            oCusTArticulo_M.Into("Articulo_Ultimo_costo", New TValue(_Cols.Ultimo_costo))
            oCusTArticulo_M.Into("Articulo_Fecha_Act_UC", New TValue(_Cols.Fecha_Act_UC))
            oCusTArticulo_M.Into("Articulo_Sugerencia", New TValue(_Cols.Sugerencia))


            oCusTArticulo_M.Into("Articulo_Cantidad_Minima", New TValue(_Cols.Cantidad_Minima))

            ' These are the dollar figures and the differential computed at the start of the
            ' method, not values supplied by the caller.
            oCusTArticulo_M.Into("Articulo_Costo_Actual_Dolar", New TValue(_Cols.Costo_Actual_Dolar))
            oCusTArticulo_M.Into("Articulo_Ultimo_Costo_Dolar", New TValue(_Cols.Ultimo_Costo_Dolar))
            oCusTArticulo_M.Into("Articulo_Tipo_Cambio", New TValue(_Cols.Tipo_Cambio))
            oCusTArticulo_M.Into("Articulo_Porc_Precio_Sugerido", New TValue(_Cols.Porc_Precio_Sugerido_Cliente))

            oCusTArticulo_M.Into("Articulo_Factor_Unidades", New TValue(_Cols.Factor_Unidades))

            oCusTArticulo_M.Into("Articulo_Guardar_Serie", New TValue(_Cols.Guardar_Serie))
            oCusTArticulo_M.Into("Unidad_Id_Longitud", New TValue(_Cols.Unidad_Id_Longitud))
            oCusTArticulo_M.Into("Articulo_Largo_Producto", New TValue(_Cols.Largo_Producto))
            oCusTArticulo_M.Into("Articulo_Ancho_Producto", New TValue(_Cols.Ancho_Producto))
            oCusTArticulo_M.Into("Articulo_Alto_Producto", New TValue(_Cols.Alto_Producto))
            oCusTArticulo_M.Into("Articulo_Largo_Empaque", New TValue(_Cols.Largo_Empaque))
            oCusTArticulo_M.Into("Articulo_Ancho_Empaque", New TValue(_Cols.Ancho_Empaque))
            oCusTArticulo_M.Into("Articulo_Alto_Empaque", New TValue(_Cols.Alto_Empaque))
            oCusTArticulo_M.Into("Articulo_Cubicaje_Empaque", New TValue(_Cols.Cubicaje_Empaque))
            oCusTArticulo_M.Into("Articulo_Cubicaje_Producto", New TValue(_Cols.Cubicaje_Producto))
            oCusTArticulo_M.Into("Unidad_Id_Volumen", New TValue(_Cols.Unidad_Id_Volumen))
            oCusTArticulo_M.Into("Articulo_Peso_Empaque", New TValue(_Cols.Peso_Empaque))
            oCusTArticulo_M.Into("Unidad_Id_Peso", New TValue(_Cols.Unidad_Id_Peso))
            oCusTArticulo_M.Into("Articulo_Temperatura_Minima", New TValue(_Cols.Temperatura_Minima))
            oCusTArticulo_M.Into("Articulo_Temperatura_Maxima", New TValue(_Cols.Temperatura_Maxima))
            oCusTArticulo_M.Into("Unidad_Id_Temperatura", New TValue(_Cols.Unidad_Id_Temperatura))
            oCusTArticulo_M.Into("Articulo_Estiba_Maximo", New TValue(_Cols.Estiba_Maximo))
            oCusTArticulo_M.Into("Articulo_Modelo", New TValue(_Cols.Modelo))
            oCusTArticulo_M.Into("Articulo_Corporativo", New TValue(_Cols.Corporativo))
            oCusTArticulo_M.Into("Articulo_Decimales", New TValue(_Cols.Decimales))
            oCusTArticulo_M.Into("Articulo_Proveedor_Precio_Manual", New TValue(_Cols.Proveedor_Precio_Manual))
            oCusTArticulo_M.Into("Grupo_Esp_Id", New TValue(_Cols.GrupoEspId))
            oCusTArticulo_M.Into("Articulo_Hijo_Hereda_Precio", New TValue(_Cols.Hijo_Hereda_Precio))
            oCusTArticulo_M.Into("Articulo_Express", New TValue(_Cols.Express))
            oCusTArticulo_M.Into("Articulo_DevuelveProveedor", New TValue(_Cols.DevuelveProveedor))
            oCusTArticulo_M.Into("Articulo_Limite_Desc", New TValue(_Cols.LimiteDesc))
            oCusTArticulo_M.Into("Articulo_Activo_Venta", New TValue(_Cols.Activo_Venta))
            oCusTArticulo_M.Into("Unidad_Tipo_Default", New TValue(_Cols.Unidad_Tipo_Default))
            oCusTArticulo_M.Into("Articulo_Solicita_Observacion", New TValue(_Cols.Solicita_Observacion))
            oCusTArticulo_M.Into("GrupoObs_Id", New TValue(_Cols.GrupoObs_Id))
            oCusTArticulo_M.Into("Articulo_Servicio_Externo", New TValue(_Cols.Servicio_Externo))
            oCusTArticulo_M.Into("Articulo_Produccion_Post_Venta ", New TValue(_Cols.Ajuste_Produccion_Post_Venta))
            oCusTArticulo_M.Into("Articulo_Venta_Ecommerce ", New TValue(_Cols.Venta_Ecommerce))
            oCusTArticulo_M.Into("Articulo_Nombre_Ecommerce", New TValue(_Cols.Nombre_Ecommerce))
            oCusTArticulo_M.Into("CategoriaEcommerce_Id", New TValue(_Cols.CategoriaEcommerce_Id))
            oCusTArticulo_M.Into("Articulo_Precio_Maximo", New TValue(_Cols.Precio_Maximo))
            oCusTArticulo_M.Into("Articulo_Precio_Maximo_Publico", New TValue(_Cols.Precio_Maximo_Publico))
            oCusTArticulo_M.Into("Articulo_Variable", New TValue(_Cols.Variable))
            oCusTArticulo_M.Into("Articulo_Visibilidad", New TValue(_Cols.Visibilidad))
            oCusTArticulo_M.Into("Articulo_Descripcion_Completa", New TValue(_Cols.Descripcion_Completa_Ecommerce))


            ' The consecutive is stored as text through ToString, and bar ties the row to the
            ' parent code. Articulo_Info receives the same two values, so both tables agree on the
            ' variation's set and number.
            oCusTArticulo_M.Into("Articulo_Variable_Consecutivo", New TValue(_Cols.Consecutivo.ToString()))
            oCusTArticulo_M.Into("Articulo_Variable_Conjunto", New TValue(bar))

            oCusTArticulo_M.Into("Articulo_Fundacion", New TValue(_Cols.Fundacion))

            'Para la tabla Info
            oCusTArticulo_S = New TInsert(_Transaccion.Conexion)
            ' Articulo_Info gets a subset of the main columns, with no prices, margins, rotation,
            ' cost or exchange fields. It is keyed by the same Emp_Id and new Articulo_Id, so it
            ' must be built after the code loop has settled the final Articulo_Id.
            oCusTArticulo_S.Table = "Articulo_Info"
            oCusTArticulo_S.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            oCusTArticulo_S.Into("Articulo_Id", New TValue(_Cols.Articulo_Id))
            oCusTArticulo_S.Into("Casa_Id", New TValue(_Cols.Casa_Id))
            oCusTArticulo_S.Into("Categoria_Id", New TValue(_Cols.Categoria_Id))
            oCusTArticulo_S.Into("SubCategoria_Id", New TValue(_Cols.SubCategoria_Id))
            oCusTArticulo_S.Into("Depto_Id", New TValue(_Cols.Depto_Id))
            oCusTArticulo_S.Into("Marca_Id", New TValue(_Cols.Marca_Id))
            oCusTArticulo_S.Into("Nauca_Id", New TValue(_Cols.Nauca_Id))
            oCusTArticulo_S.Into("Unidad_Id", New TValue(_Cols.Unidad_Id))
            oCusTArticulo_S.Into("Tipo_Articulo_id", New TValue(_Cols.TipoArticulo_Id))
            oCusTArticulo_S.Into("Articulo_Nombre", New TValue(_Cols.Nombre))
            oCusTArticulo_S.Into("Articulo_Nombre_Corto", New TValue(_Cols.Nombre_Corto))
            oCusTArticulo_S.Into("Articulo_Codigo_Principal", New TValue(_Cols.Articulo_Id))
            oCusTArticulo_S.Into("Articulo_Codigo_Conjunto", New TValue(_Cols.Codigo_Conjunto))
            oCusTArticulo_S.Into("Articulo_Codigo_Interno", New TValue(_Cols.Codigo_Interno))
            oCusTArticulo_S.Into("Articulo_Codigo_Padre", New TValue(_Cols.Codigo_Padre))
            oCusTArticulo_S.Into("Articulo_Codigo_Hijo", New TValue(_Cols.Codigo_Hijo))
            oCusTArticulo_S.Into("Articulo_Compuesto", New TValue(_Cols.Compuesto))
            oCusTArticulo_S.Into("Articulo_Custom1", New TValue(_Cols.Custom1))
            oCusTArticulo_S.Into("Articulo_Custom2", New TValue(_Cols.Custom2))
            oCusTArticulo_S.Into("Articulo_Custom3", New TValue(_Cols.Custom3))
            oCusTArticulo_S.Into("Articulo_Custom4", New TValue(_Cols.Custom4))
            oCusTArticulo_S.Into("Articulo_Custom5", New TValue(_Cols.Custom5))
            oCusTArticulo_S.Into("Articulo_Activo", New TValue(_Cols.Activo))
            oCusTArticulo_S.Into("Articulo_Fec_Actualizacion", New TValue(Date.Now))
            oCusTArticulo_S.Into("Unidad_Id_Longitud", New TValue(_Cols.Unidad_Id_Longitud))
            oCusTArticulo_S.Into("Articulo_Largo_Producto", New TValue(_Cols.Largo_Producto))
            oCusTArticulo_S.Into("Articulo_Ancho_Producto", New TValue(_Cols.Ancho_Producto))
            oCusTArticulo_S.Into("Articulo_Alto_Producto", New TValue(_Cols.Alto_Producto))
            oCusTArticulo_S.Into("Articulo_Largo_Empaque", New TValue(_Cols.Largo_Empaque))
            oCusTArticulo_S.Into("Articulo_Ancho_Empaque", New TValue(_Cols.Ancho_Empaque))
            oCusTArticulo_S.Into("Articulo_Alto_Empaque", New TValue(_Cols.Alto_Empaque))
            oCusTArticulo_S.Into("Articulo_Cubicaje_Empaque", New TValue(_Cols.Cubicaje_Empaque))
            oCusTArticulo_S.Into("Articulo_Cubicaje_Producto", New TValue(_Cols.Cubicaje_Producto))
            oCusTArticulo_S.Into("Unidad_Id_Volumen", New TValue(_Cols.Unidad_Id_Volumen))
            oCusTArticulo_S.Into("Articulo_Peso_Empaque", New TValue(_Cols.Peso_Empaque))
            oCusTArticulo_S.Into("Unidad_Id_Peso", New TValue(_Cols.Unidad_Id_Peso))
            oCusTArticulo_S.Into("Articulo_Temperatura_Minima", New TValue(_Cols.Temperatura_Minima))
            oCusTArticulo_S.Into("Articulo_Temperatura_Maxima", New TValue(_Cols.Temperatura_Maxima))
            oCusTArticulo_S.Into("Unidad_Id_Temperatura", New TValue(_Cols.Unidad_Id_Temperatura))
            oCusTArticulo_S.Into("Articulo_Estiba_Maximo", New TValue(_Cols.Estiba_Maximo))
            oCusTArticulo_S.Into("Articulo_Modelo", New TValue(_Cols.Modelo))
            oCusTArticulo_S.Into("Articulo_Corporativo", New TValue(_Cols.Corporativo))
            oCusTArticulo_S.Into("Articulo_Decimales", New TValue(_Cols.Decimales))
            oCusTArticulo_S.Into("Articulo_Proveedor_Precio_Manual", New TValue(_Cols.Proveedor_Precio_Manual))
            oCusTArticulo_S.Into("Grupo_Esp_Id", New TValue(_Cols.GrupoEspId))
            oCusTArticulo_S.Into("Articulo_Solicita_Peso", New TValue(_Cols.Solicita_Peso))
            oCusTArticulo_S.Into("Articulo_Venta_Bajo_Costo", New TValue(_Cols.Venta_Bajo_Costo))
            oCusTArticulo_S.Into("Articulo_Hijo_Hereda_Precio", New TValue(_Cols.Hijo_Hereda_Precio))
            oCusTArticulo_S.Into("Articulo_Express", New TValue(_Cols.Express))
            oCusTArticulo_S.Into("Articulo_DevuelveProveedor", New TValue(_Cols.DevuelveProveedor))
            oCusTArticulo_S.Into("Articulo_Limite_Desc", New TValue(_Cols.LimiteDesc))
            oCusTArticulo_S.Into("Articulo_Activo_Venta", New TValue(_Cols.Activo_Venta))
            oCusTArticulo_S.Into("Unidad_Tipo_Default", New TValue(_Cols.Unidad_Tipo_Default))
            oCusTArticulo_S.Into("Articulo_Servicio_Externo", New TValue(_Cols.Servicio_Externo))
            oCusTArticulo_S.Into("Articulo_Produccion_Post_Venta ", New TValue(_Cols.Ajuste_Produccion_Post_Venta))
            oCusTArticulo_S.Into("Articulo_Variable", New TValue(_Cols.Variable))
            oCusTArticulo_S.Into("Articulo_Visibilidad", New TValue(_Cols.Visibilidad))
            oCusTArticulo_S.Into("Articulo_Descripcion_Completa", New TValue(_Cols.Descripcion_Completa_Ecommerce))
            oCusTArticulo_S.Into("Articulo_Variable_Consecutivo", New TValue(_Cols.Consecutivo.ToString()))
            oCusTArticulo_S.Into("Articulo_Variable_Conjunto", New TValue(bar))


            Dim oCusTArticulo_Ep As New TInsert(_Transaccion.Conexion)
            ' Every successful call also writes one Articulo_Equivalente row under the new code.
            ' That row has Equivalente_Id set to an empty string and Equivalente_Principal set to
            ' 0.
            oCusTArticulo_Ep.Table = "Articulo_Equivalente"
            oCusTArticulo_Ep.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            oCusTArticulo_Ep.Into("Articulo_Id", New TValue(_Cols.Articulo_Id))
            oCusTArticulo_Ep.Into("Equivalente_Id", New TValue(""))
            oCusTArticulo_Ep.Into("Equivalente_Principal", New TValue(0))
            oCusTArticulo_Ep.Into("Articulo_Fec_Actualizacion", New TValue(Date.Now))

            ' VB's And does not short-circuit, so all three Execute calls run left to right even
            ' if an earlier one fails. A failed Articulo insert does not stop the Info and
            ' Equivalente attempts. This method does not undo partial writes; whether they persist
            ' depends on the surrounding transaction.
            If oCusTArticulo_M.Execute And oCusTArticulo_S.Execute And oCusTArticulo_Ep.Execute Then
                Return True
            Else
                ' The three MSG_Error texts are joined in insert order with no separator,
                ' whichever insert failed.
                _MsgError = oCusTArticulo_M.MSG_Error + oCusTArticulo_S.MSG_Error + oCusTArticulo_Ep.MSG_Error
                Return False
            End If

        Catch ex As Exception
            ' Any exception ends the method here with only the exception's message; there is no
            ' reference to the failing step. That includes a missing ParamEmp, an exchange lookup
            ' or a failure in a counter or existence check. _Cols keeps whatever values had
            ' already been assigned.
            _MsgError = ex.Message
            Return False
        End Try
    End Function

#End Region

End Class

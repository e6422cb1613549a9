' Copies one article record from a loaded DataSet into the strongly named column properties held
' in `_Cols`, as part of the partial class `TArticulo` built on `TManagerTable`. `Record_Load`
' resets `_Cols`, then reads the first row of the first table in `_Data` and assigns each database
' column to its matching property. Many columns get a fallback value when they hold `DBNull` (an
' empty string, 0 or True), while the rest are copied exactly as stored. The shared state is
' `_Data`, which must already hold the row, and `_Cols`, which this method overwrites.
Imports WELVAVEX.AccesoDatos.Constantes
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports System.Data.SqlClient

Partial Public Class TArticulo
	Inherits WELVAVEX.AccesoTablas.TManagerTable


#Region "Variables  , constructores y destructores"

              
	''' <summary>
	''' Overrides the base class hook to fill `_Cols` from `_Data.Tables(0).Rows(0)`. Only that
	''' single row is read; any further rows in the table are ignored. If the table has no rows,
	''' `Rows(0)` throws `IndexOutOfRangeException` before any property is set, though `_Cols` has
	''' already been reset by then.
	''' </summary>
	Protected Overrides Sub Record_Load()
                   ' Initialize runs before any column is copied. Any property this method does
                   ' not assign afterwards is left as Initialize leaves it.
                   _Cols.Initialize()
                   ' The With block binds every `.Item` below to row 0, so each column is looked
                   ' up by name. A renamed or missing column makes `.Item` throw
                   ' `ArgumentException` at that point, leaving the earlier properties filled and
                   ' the later ones untouched.
                   With _Data.Tables(0).Rows(0)
                       
                           ' These key columns are copied without a null check, so whatever the
                           ' row holds, including a `DBNull`, is passed straight to the property.
                           _Cols.Emp_Id = .Item("Emp_Id")
                           _Cols.Articulo_Id = .Item("Articulo_Id")
                           _Cols.Casa_Id = .Item("Casa_Id")
                           _Cols.Categoria_Id = .Item("Categoria_Id")
                           _Cols.SubCategoria_Id = .Item("SubCategoria_Id")
                           _Cols.SubCategoria2_Id = .Item("SubCategoria2_Id")
                           _Cols.SubCategoria3_Id = .Item("SubCategoria3_Id")
                           _Cols.SubCategoria4_Id = .Item("SubCategoria4_Id")
                           _Cols.Depto_Id = .Item("Depto_Id")
                           _Cols.Marca_Id = .Item("Marca_Id")
                           _Cols.Nauca_Id = .Item("Nauca_Id")
                           _Cols.Unidad_Id = .Item("Unidad_Id")
                           ' The property and column names differ here: `TipoArticulo_Id` reads
                           ' `Tipo_Articulo_Id`. Keep both in sync if either side is renamed.
                           _Cols.TipoArticulo_Id = .Item("Tipo_Articulo_Id") 
                           ' IIf is an ordinary function, so both of its branches are evaluated
                           ' and `.Item` is read twice for each guarded column. Its Object result
                           ' is converted implicitly to the property's type. For example, a
                           ' `DBNull` `Articulo_Nombre` yields "", while "Tornillo" is copied
                           ' unchanged.
                           _Cols.Nombre = IIf(Not IsDBNull(.Item("Articulo_Nombre")), .Item("Articulo_Nombre"), "")
                           _Cols.Nombre_Corto = IIf(Not IsDBNull(.Item("Articulo_Nombre_Corto")), .Item("Articulo_Nombre_Corto"), "")
                           _Cols.Codigo_Principal = IIf(Not IsDBNull(.Item("Articulo_Codigo_Principal")), .Item("Articulo_Codigo_Principal"), "")
                           _Cols.Codigo_Conjunto = IIf(Not IsDBNull(.Item("Articulo_Codigo_Conjunto")), .Item("Articulo_Codigo_Conjunto"), "")
                           _Cols.Codigo_Interno = IIf(Not IsDBNull(.Item("Articulo_Codigo_Interno")), .Item("Articulo_Codigo_Interno"), "")
                           _Cols.Codigo_Padre = IIf(Not IsDBNull(.Item("Articulo_Codigo_Padre")), .Item("Articulo_Codigo_Padre"), "")
                           _Cols.Codigo_Hijo = IIf(Not IsDBNull(.Item("Articulo_Codigo_Hijo")), .Item("Articulo_Codigo_Hijo"), "")
                           _Cols.Custom1 = IIf(Not IsDBNull(.Item("Articulo_Custom1")), .Item("Articulo_Custom1"), "")
                           _Cols.Custom2 = IIf(Not IsDBNull(.Item("Articulo_Custom2")), .Item("Articulo_Custom2"), "")
                           _Cols.Custom3 = IIf(Not IsDBNull(.Item("Articulo_Custom3")), .Item("Articulo_Custom3"), "")
                           _Cols.Custom4 = IIf(Not IsDBNull(.Item("Articulo_Custom4")), .Item("Articulo_Custom4"), "")
                           _Cols.Custom5 = IIf(Not IsDBNull(.Item("Articulo_Custom5")), .Item("Articulo_Custom5"), "")
                           ' From here through `Articulo_Sugerencia`, every guarded column falls
                           ' back to "" when null, even where the name suggests a number, flag or
                           ' date. The conversion from "" is therefore left to each property's
                           ' declared type.
                           _Cols.Factor_Unitario = IIf(Not IsDBNull(.Item("Articulo_Factor_Unitario")), .Item("Articulo_Factor_Unitario"), "")
                           _Cols.Observacion = IIf(Not IsDBNull(.Item("Articulo_Observacion")), .Item("Articulo_Observacion"), "")
                           _Cols.Puntaje = IIf(Not IsDBNull(.Item("Articulo_Puntaje")), .Item("Articulo_Puntaje"), "")
                           _Cols.ABC = IIf(Not IsDBNull(.Item("Articulo_ABC")), .Item("Articulo_ABC"), "")
                           _Cols.ABC_Auto = IIf(Not IsDBNull(.Item("Articulo_ABC_Auto")), .Item("Articulo_ABC_Auto"), "")
                           _Cols.Rotacion_Dias = IIf(Not IsDBNull(.Item("Articulo_Rotacion_Dias")), .Item("Articulo_Rotacion_Dias"), "")
                           _Cols.Rotacion_Maximo = IIf(Not IsDBNull(.Item("Articulo_Rotacion_Maximo")), .Item("Articulo_Rotacion_Maximo"), "")
                           _Cols.Rotacion_Minimo = IIf(Not IsDBNull(.Item("Articulo_Rotacion_Minimo")), .Item("Articulo_Rotacion_Minimo"), "")
                           ' Cost, margin and price columns use the same "" fallback, so a null
                           ' `Articulo_Costo_Actual` hands "" to `Costo_Actual` rather than 0.
                           _Cols.Costo_Actual = IIf(Not IsDBNull(.Item("Articulo_Costo_Actual")), .Item("Articulo_Costo_Actual"), "")
                           _Cols.Margen1 = IIf(Not IsDBNull(.Item("Articulo_Margen1")), .Item("Articulo_Margen1"), "")
                           _Cols.Margen2 = IIf(Not IsDBNull(.Item("Articulo_Margen2")), .Item("Articulo_Margen2"), "")
                           _Cols.Margen3 = IIf(Not IsDBNull(.Item("Articulo_Margen3")), .Item("Articulo_Margen3"), "")
                           _Cols.Margen4 = IIf(Not IsDBNull(.Item("Articulo_Margen4")), .Item("Articulo_Margen4"), "")
                           _Cols.Margen5 = IIf(Not IsDBNull(.Item("Articulo_Margen5")), .Item("Articulo_Margen5"), "")
                           _Cols.Margen6 = IIf(Not IsDBNull(.Item("Articulo_Margen6")), .Item("Articulo_Margen6"), "")
                           _Cols.Precio1 = IIf(Not IsDBNull(.Item("Articulo_Precio1")), .Item("Articulo_Precio1"), "")
                           _Cols.Precio2 = IIf(Not IsDBNull(.Item("Articulo_Precio2")), .Item("Articulo_Precio2"), "")
                           _Cols.Precio3 = IIf(Not IsDBNull(.Item("Articulo_Precio3")), .Item("Articulo_Precio3"), "")
                           _Cols.Precio4 = IIf(Not IsDBNull(.Item("Articulo_Precio4")), .Item("Articulo_Precio4"), "")
                           _Cols.Precio5 = IIf(Not IsDBNull(.Item("Articulo_Precio5")), .Item("Articulo_Precio5"), "")
                           _Cols.Precio6 = IIf(Not IsDBNull(.Item("Articulo_Precio6")), .Item("Articulo_Precio6"), "")
                           _Cols.Cliente_Frecuente = IIf(Not IsDBNull(.Item("Articulo_Cliente_Frecuente")), .Item("Articulo_Cliente_Frecuente"), "")
                           _Cols.Compuesto = IIf(Not IsDBNull(.Item("Articulo_Compuesto")), .Item("Articulo_Compuesto"), "")

                           _Cols.Precio_Compuesto = IIf(Not IsDBNull(.Item("Articulo_Precio_Compuesto")), .Item("Articulo_Precio_Compuesto"), "")
                           _Cols.Activo = IIf(Not IsDBNull(.Item("Articulo_Activo")), .Item("Articulo_Activo"), "")
                           _Cols.Permiso = IIf(Not IsDBNull(.Item("Articulo_Permiso")), .Item("Articulo_Permiso"), "")
                           _Cols.Precio_Etiqueta = IIf(Not IsDBNull(.Item("Articulo_Precio_Etiqueta")), .Item("Articulo_Precio_Etiqueta"), "")
                           _Cols.Solicita_Peso = IIf(Not IsDBNull(.Item("Articulo_Solicita_Peso")), .Item("Articulo_Solicita_Peso"), "")
                           _Cols.Venta_Bajo_Costo = IIf(Not IsDBNull(.Item("Articulo_Venta_Bajo_Costo")), .Item("Articulo_Venta_Bajo_Costo"), "")
                           _Cols.Precio_Fijo = IIf(Not IsDBNull(.Item("Articulo_Precio_Fijo")), .Item("Articulo_Precio_Fijo"), "")
                           ' Date-like columns also receive "" on null, never a default date.
                           _Cols.Fec_Actualizacion = IIf(Not IsDBNull(.Item("Articulo_Fec_Actualizacion")), .Item("Articulo_Fec_Actualizacion"), "")
                           _Cols.Vigencia_Inicio = IIf(Not IsDBNull(.Item("Articulo_Vigencia_Inicio")), .Item("Articulo_Vigencia_Inicio"), "")
                           _Cols.Vigencia_Fin = IIf(Not IsDBNull(.Item("Articulo_Vigencia_Fin")), .Item("Articulo_Vigencia_Fin"), "")
                           _Cols.Datos_Garantia = IIf(Not IsDBNull(.Item("Articulo_Datos_Garantia")), .Item("Articulo_Datos_Garantia"), "")
                           ' Unlike its neighbours, this guarded column falls back to 0. A
                           ' `DBNull` warranty time becomes 0, while a stored 12 stays 12.
                           _Cols.Tiempo_Garantia = IIf(Not IsDBNull(.Item("Articulo_Tiempo_Garantia")), .Item("Articulo_Tiempo_Garantia"), 0)
                           _Cols.Ultimo_costo = IIf(Not IsDBNull(.Item("Articulo_Ultimo_costo")), .Item("Articulo_Ultimo_costo"), "")

                           _Cols.Fecha_Act_UC = IIf(Not IsDBNull(.Item("Articulo_Fecha_Act_UC")), .Item("Articulo_Fecha_Act_UC"), "")
                           _Cols.Sugerencia = IIf(Not IsDBNull(.Item("Articulo_Sugerencia")), .Item("Articulo_Sugerencia"), "")
                           ' These three guarded columns fall back to the number 0 instead of "".
                           ' `Porc_Precio_Sugerido_Cliente` reads the column
                           ' `Articulo_Porc_Precio_Sugerido`, whose name lacks the `_Cliente`
                           ' suffix.
                           _Cols.Cantidad_Minima = IIf(Not IsDBNull(.Item("Articulo_Cantidad_Minima")), .Item("Articulo_Cantidad_Minima"), 0)
                           _Cols.Porc_Precio_Sugerido_Cliente = IIf(Not IsDBNull(.Item("Articulo_Porc_Precio_Sugerido")), .Item("Articulo_Porc_Precio_Sugerido"), 0)
                           _Cols.Factor_Unidades = IIf(Not IsDBNull(.Item("Articulo_Factor_Unidades")), .Item("Articulo_Factor_Unidades"), 0)
                           ' From here on most columns are read without a guard, so they carry no
                           ' default from this method and a `DBNull` reaches the property
                           ' unchanged.
                           _Cols.Guardar_Serie = .Item("Articulo_Guardar_Serie")
                           ' Tiempo_Garantia was already set above with a 0 fallback. This
                           ' later assignment repeats it with the same fallback.
                           _cols.Tiempo_Garantia = IIf(Not IsDBNull(.Item("Articulo_Tiempo_Garantia")), .Item("Articulo_Tiempo_Garantia"), 0)
                           ' The unit identifiers for length, volume, weight and temperature come
                           ' from their own columns. Each sits next to the measurements it
                           ' qualifies: product and package dimensions, cubic volume, package
                           ' weight and minimum and maximum temperature.
                           _Cols.Unidad_Id_Longitud = .Item("Unidad_Id_Longitud")
                           _Cols.Largo_Producto = .Item("Articulo_Largo_Producto")
                           _Cols.Ancho_Producto = .Item("Articulo_Ancho_Producto")
                           _Cols.Alto_Producto = .Item("Articulo_Alto_Producto")
                           _Cols.Largo_Empaque = .Item("Articulo_Largo_Empaque")
                           _Cols.Ancho_Empaque = .Item("Articulo_Ancho_Empaque")
                           _Cols.Alto_Empaque = .Item("Articulo_Alto_Empaque")
                           _Cols.Cubicaje_Empaque = .Item("Articulo_Cubicaje_Empaque")
                           _Cols.Cubicaje_Producto = .Item("Articulo_Cubicaje_Producto")
                           _Cols.Unidad_Id_Volumen = .Item("Unidad_Id_Volumen")
                           _Cols.Peso_Empaque = .Item("Articulo_Peso_Empaque")
                           _Cols.Unidad_Id_Peso = .Item("Unidad_Id_Peso")
                           _Cols.Temperatura_Minima = .Item("Articulo_Temperatura_Minima")
                           _Cols.Temperatura_Maxima = .Item("Articulo_Temperatura_Maxima")
                           _Cols.Unidad_Id_Temperatura = .Item("Unidad_Id_Temperatura")
                           _Cols.Estiba_Maximo = .Item("Articulo_Estiba_Maximo")
                           _Cols.Ultimo_Calculo_Poliza = .Item("Articulo_Ultimo_Calculo_Poliza")
                           _Cols.Modelo = .Item("Articulo_Modelo")
                           _Cols.Corporativo = .Item("Articulo_Corporativo")
                           _Cols.Decimales = .Item("Articulo_Decimales")
                           _Cols.Proveedor_Precio_Manual = .Item("Articulo_Proveedor_Precio_Manual")
                           ' `GrupoEspId` is fed by the column `Grupo_Esp_Id`. The property name
                           ' drops the underscores, so a search by property name will not find the
                           ' column.
                           _Cols.GrupoEspId = .Item("Grupo_Esp_Id")
                           _Cols.Hijo_Hereda_Precio = .Item("Articulo_Hijo_Hereda_Precio")
                           _Cols.Express = .Item("Articulo_Express")
                           _Cols.DevuelveProveedor = .Item("Articulo_DevuelveProveedor")
                           ' Again the names differ: `LimiteDesc` reads `Articulo_Limite_Desc`.
                           _Cols.LimiteDesc = .Item("Articulo_Limite_Desc")
                           _Cols.Costo_Neto = .Item("Articulo_Costo_Neto")
                           _Cols.Costo_Bruto = .Item("Articulo_Costo_Bruto")
                           _Cols.Precio_Maximo = .Item("Articulo_Precio_Maximo")
                           _Cols.Precio_Maximo_Publico = .Item("Articulo_Precio_Maximo_Publico")
                           ' These guarded flags default to True on null, not "" or 0. A `DBNull`
                           ' `Articulo_Activo_Venta` leaves the article active for sale, and the
                           ' same holds for `Unidad_Tipo_Default` below.
                           _Cols.Activo_Venta = IIf(Not IsDBNull(.Item("Articulo_Activo_Venta")), .Item("Articulo_Activo_Venta"), True)
                           _Cols.Unidad_Tipo_Default = IIf(Not IsDBNull(.Item("Unidad_Tipo_Default")), .Item("Unidad_Tipo_Default"), True)
                           _Cols.Consecutivo = .Item("Consecutivo")
                           ' `Solicita_Observacion` also defaults to True when the column is null.
                           _Cols.Solicita_Observacion = IIf(Not IsDBNull(.Item("Articulo_Solicita_Observacion")), .Item("Articulo_Solicita_Observacion"), True)
                           _Cols.GrupoObs_Id = .Item("GrupoObs_Id")

                           _Cols.Servicio_Externo = .Item("Articulo_Servicio_Externo")
                           ' The property `Ajuste_Produccion_Post_Venta` reads
                           ' `Articulo_Produccion_Post_Venta`, which has no "Ajuste" in its column
                           ' name.
                           _Cols.Ajuste_Produccion_Post_Venta = .Item("Articulo_Produccion_Post_Venta")
                           _Cols.Venta_Ecommerce = .Item("Articulo_Venta_Ecommerce")
                           ' The e-commerce name is the only guarded column in this e-commerce
                           ' group, falling back to ""; the category, visibility and variable
                           ' columns around it are copied as stored.
                           _Cols.Nombre_Ecommerce = IIf(Not IsDBNull(.Item("Articulo_Nombre_Ecommerce")), .Item("Articulo_Nombre_Ecommerce"), "")
                           _Cols.CategoriaEcommerce_Id = .Item("CategoriaEcommerce_Id")
                           _Cols.Variable = .Item("Articulo_Variable")
                           _Cols.Visibilidad = .Item("Articulo_Visibilidad")
                           ' `Descripcion_Completa_Ecommerce` reads
                           ' `Articulo_Descripcion_Completa`, without the e-commerce suffix.
                           _Cols.Descripcion_Completa_Ecommerce = .Item("Articulo_Descripcion_Completa")
                           _Cols.Variable_Conjunto = .Item("Articulo_Variable_Conjunto")
                           ' A null `Articulo_Nuevo_Eco` becomes True, while its start and end
                           ' date columns below are copied unguarded.
                           _Cols.Articulo_Nuevo_Eco = IIf(Not IsDBNull(.Item("Articulo_Nuevo_Eco")), .Item("Articulo_Nuevo_Eco"), True)
                           _Cols.Articulo_Nuevo_Eco_FecInicial = .Item("Articulo_Nuevo_Eco_FecInicial")
                           _Cols.Articulo_Nuevo_Eco_FecFinal = .Item("Articulo_Nuevo_Eco_FecFinal")
                           ' `Marca_Id` is read a second time from the same row column as earlier
                           ' in the block. The value is unchanged, and this later assignment is
                           ' the one that stands.
                           _Cols.Marca_Id = .Item("Marca_Id")

                           ' `Articulo_TopVentas_Mostrar` defaults to True on null, like the other
                           ' guarded flags in this part of the block.
                           _Cols.Articulo_TopVentas_Mostrar = IIf(Not IsDBNull(.Item("Articulo_TopVentas_Mostrar")), .Item("Articulo_TopVentas_Mostrar"), True)
                           _Cols.Fundacion = .Item("Articulo_Fundacion")
                           _Cols.MaximoExcesoCEDI = .Item("Articulo_MaximoExcesoCEDI")
                           ' This is the last assignment. Any column added to the table needs its
                           ' own line in this block, or its property keeps whatever Initialize
                           ' left.
                           _Cols.Aplica_Regalia = .Item("Articulo_Aplica_Regalia") 
                   End With
	End Sub


#End Region

End Class

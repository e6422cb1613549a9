' Copies one already-fetched article row into the _Cols record and replaces null columns with
' defaults. This is part of TArticulo, which inherits TManagerTable. Record_Load_Orden_Local reads
' only from _Data and writes only to _Cols, so _Data must be filled before it is called. It runs
' no query and writes nothing back. The override of GetNext_Identity replaces the inherited way of
' choosing an identity with a fixed value.
Imports System.Data.SqlClient
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Seguridad
Imports WELVAVEX.BITACORASQL

Partial Public Class TArticulo
    Inherits TManagerTable

    ''' <summary>
    ''' Every value is looked up by column name, so a query that renames or drops a column makes
    ''' DataRow.Item throw ArgumentException part-way through. The fields assigned before that point
    ''' are already set, and the rest keep their Initialize values.
    ''' </summary>
    Public Sub Record_Load_Orden_Local()

        ' Initialize runs before the copy, so any field not assigned below keeps the value
        ' Initialize gives it and nothing is left from a previous load.
        _Cols.Initialize()
        ' Only the first row of the first table is read. _Data must already hold at least one
        ' table with at least one row, or this indexing throws. Any extra rows are ignored.
        With _Data.Tables(0).Rows(0)
            ' The nine key columns are copied as stored, with no DBNull check. A null key is
            ' therefore not replaced by a default the way the text columns below are.
            _Cols.Emp_Id = .Item("Emp_Id")
            _Cols.Articulo_Id = .Item("Articulo_Id")
            _Cols.Casa_Id = .Item("Casa_Id")
            _Cols.Categoria_Id = .Item("Categoria_Id")
            _Cols.SubCategoria_Id = .Item("SubCategoria_Id")
            _Cols.Depto_Id = .Item("Depto_Id")
            _Cols.Marca_Id = .Item("Marca_Id")
            _Cols.Nauca_Id = .Item("Nauca_Id")
            _Cols.Unidad_Id = .Item("Unidad_Id")
            ' A null text column becomes an empty string. IIf evaluates both branches, so .Item is
            ' read even when the column is null; only the chosen branch is assigned.
            _Cols.Nombre = IIf(Not IsDBNull(.Item("Articulo_Nombre")), .Item("Articulo_Nombre"), "")
            ' Each column falls back on its own. For example, if Articulo_Nombre is "Tornillo" and
            ' Articulo_Nombre_Corto is null, Nombre gets "Tornillo" and Nombre_Corto gets "".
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
            ' Columns whose names suggest numbers, such as factors, costs, margins and prices, get
            ' the same empty-string fallback as plain text. They do not get the 0 used for the
            ' three columns further down.
            _Cols.Factor_Unitario = IIf(Not IsDBNull(.Item("Articulo_Factor_Unitario")), .Item("Articulo_Factor_Unitario"), "")
            _Cols.Observacion = IIf(Not IsDBNull(.Item("Articulo_Observacion")), .Item("Articulo_Observacion"), "")
            _Cols.Puntaje = IIf(Not IsDBNull(.Item("Articulo_Puntaje")), .Item("Articulo_Puntaje"), "")
            _Cols.ABC = IIf(Not IsDBNull(.Item("Articulo_ABC")), .Item("Articulo_ABC"), "")
            _Cols.ABC_Auto = IIf(Not IsDBNull(.Item("Articulo_ABC_Auto")), .Item("Articulo_ABC_Auto"), "")
            _Cols.Rotacion_Dias = IIf(Not IsDBNull(.Item("Articulo_Rotacion_Dias")), .Item("Articulo_Rotacion_Dias"), "")
            _Cols.Rotacion_Maximo = IIf(Not IsDBNull(.Item("Articulo_Rotacion_Maximo")), .Item("Articulo_Rotacion_Maximo"), "")
            _Cols.Rotacion_Minimo = IIf(Not IsDBNull(.Item("Articulo_Rotacion_Minimo")), .Item("Articulo_Rotacion_Minimo"), "")
            _Cols.Costo_Actual = IIf(Not IsDBNull(.Item("Articulo_Costo_Actual")), .Item("Articulo_Costo_Actual"), "")
            ' The six margin columns and the six price columns below are read one by one. A null
            ' in any one of them leaves only that field as "" and does not affect the others.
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
            _Cols.Precio_Fijo = IIf(Not IsDBNull(.Item("Articulo_Precio_Fijo")), .Item("Articulo_Precio_Fijo"), "")
            ' The date-like columns also fall back to "". Code reading these fields after a load
            ' may see an empty string where a date would otherwise be.
            _Cols.Fec_Actualizacion = IIf(Not IsDBNull(.Item("Articulo_Fec_Actualizacion")), .Item("Articulo_Fec_Actualizacion"), "")
            _Cols.Vigencia_Inicio = IIf(Not IsDBNull(.Item("Articulo_Vigencia_Inicio")), .Item("Articulo_Vigencia_Inicio"), "")
            _Cols.Vigencia_Fin = IIf(Not IsDBNull(.Item("Articulo_Vigencia_Fin")), .Item("Articulo_Vigencia_Fin"), "")
            _Cols.Datos_Garantia = IIf(Not IsDBNull(.Item("Articulo_Datos_Garantia")), .Item("Articulo_Datos_Garantia"), "")
            ' This first assignment of Tiempo_Garantia takes the raw value or 0. It is overwritten
            ' later in this method by an Integer conversion of the same column, so only the later
            ' value survives.
            _Cols.Tiempo_Garantia = IIf(Not IsDBNull(.Item("Articulo_Tiempo_Garantia")), .Item("Articulo_Tiempo_Garantia"), 0)
            _Cols.Ultimo_costo = IIf(Not IsDBNull(.Item("Articulo_Ultimo_costo")), .Item("Articulo_Ultimo_costo"), "")
            _Cols.Fecha_Act_UC = IIf(Not IsDBNull(.Item("Articulo_Fecha_Act_UC")), .Item("Articulo_Fecha_Act_UC"), "")
            _Cols.Sugerencia = IIf(Not IsDBNull(.Item("Articulo_Sugerencia")), .Item("Articulo_Sugerencia"), "")
            ' These three numeric columns fall back to 0 on null rather than an empty string.
            _Cols.Cantidad_Minima = IIf(Not IsDBNull(.Item("Articulo_Cantidad_Minima")), .Item("Articulo_Cantidad_Minima"), 0)
            ' The column name and the field name differ here: Articulo_Porc_Precio_Sugerido fills
            ' Porc_Precio_Sugerido_Cliente. Renaming either one means changing only its own side
            ' of this line.
            _Cols.Porc_Precio_Sugerido_Cliente = IIf(Not IsDBNull(.Item("Articulo_Porc_Precio_Sugerido")), .Item("Articulo_Porc_Precio_Sugerido"), 0)
            _Cols.Factor_Unidades = IIf(Not IsDBNull(.Item("Articulo_Factor_Unidades")), .Item("Articulo_Factor_Unidades"), 0)
            ' From here on, most columns are converted directly with CType and have no DBNull
            ' check. The query must return non-null values for them, or the conversion throws
            ' InvalidCastException.
            _Cols.Guardar_Serie = CType(.Item("Articulo_Guardar_Serie"), Boolean)
            ' Tiempo_Garantia is assigned a second time here, with the same 0 fallback on null.
            _Cols.Tiempo_Garantia = CType(IIf(Not IsDBNull(.Item("Articulo_Tiempo_Garantia")), .Item("Articulo_Tiempo_Garantia"), 0), Integer)
            ' The four Unidad_Id_* columns for length, volume, weight and temperature carry no
            ' Articulo_ prefix. The query must expose them under exactly these names.
            _Cols.Unidad_Id_Longitud = CType(.Item("Unidad_Id_Longitud"), Integer)
            ' CType from Object converts any numeric value the column returns. For example, a
            ' stored Decimal 12.5 becomes the Double 12.5, while DBNull still throws.
            _Cols.Largo_Producto = CType(.Item("Articulo_Largo_Producto"), Double)
            _Cols.Ancho_Producto = CType(.Item("Articulo_Ancho_Producto"), Double)
            _Cols.Alto_Producto = CType(.Item("Articulo_Alto_Producto"), Double)
            _Cols.Largo_Empaque = CType(.Item("Articulo_Largo_Empaque"), Double)
            _Cols.Ancho_Empaque = CType(.Item("Articulo_Ancho_Empaque"), Double)
            _Cols.Alto_Empaque = CType(.Item("Articulo_Alto_Empaque"), Double)
            ' Both cubic values are taken as stored. They are not recalculated from the length,
            ' width and height read just above, so they can disagree with those dimensions if the
            ' data does.
            _Cols.Cubicaje_Empaque = CType(.Item("Articulo_Cubicaje_Empaque"), Double)
            _Cols.Cubicaje_Producto = CType(.Item("Articulo_Cubicaje_Producto"), Double)
            _Cols.Unidad_Id_Volumen = CType(.Item("Unidad_Id_Volumen"), Integer)
            _Cols.Peso_Empaque = CType(.Item("Articulo_Peso_Empaque"), Double)
            _Cols.Unidad_Id_Peso = CType(.Item("Unidad_Id_Peso"), Integer)
            _Cols.Temperatura_Minima = CType(.Item("Articulo_Temperatura_Minima"), Double)
            _Cols.Temperatura_Maxima = CType(.Item("Articulo_Temperatura_Maxima"), Double)
            _Cols.Unidad_Id_Temperatura = CType(.Item("Unidad_Id_Temperatura"), Integer)
            ' Estiba_Maximo is converted to Integer. A stored fractional value is rounded by the
            ' conversion rather than rejected, and one outside the Integer range throws
            ' OverflowException.
            _Cols.Estiba_Maximo = CType(.Item("Articulo_Estiba_Maximo"), Integer)
            ' These two string columns are converted without a null check, unlike the text fields
            ' above that default to an empty string.
            _Cols.Ultimo_Calculo_Poliza = CType(.Item("Articulo_Ultimo_Calculo_Poliza"), String)
            _Cols.Modelo = CType(.Item("Articulo_Modelo"), String)
            _Cols.Corporativo = CType(.Item("Articulo_Corporativo"), Boolean)
            _Cols.Decimales = CType(.Item("Articulo_Decimales"), Boolean)
            ' The four AxPA fields do not follow their column names. AxPA_Imp_Espe comes from
            ' AxPA_Impuesto_Especifico, AxPA_Monto_Est from AxPA_Monto_Estiba, and
            ' AxPA_Monto_Bonificacion from AxPA_Bonificacion_Monto. Keep these pairs together when
            ' editing.
            _Cols.AxPA_Imp_Espe = CType(.Item("AxPA_Impuesto_Especifico"), Double)
            _Cols.AxPA_Monto_Est = CType(.Item("AxPA_Monto_Estiba"), Double)
            _Cols.AxPA_Costo = CType(.Item("AxPA_Costo"), Double)
            _Cols.AxPA_Monto_Bonificacion = CType(.Item("AxPA_Bonificacion_Monto"), Double)
            _Cols.Hijo_Hereda_Precio = CType(.Item("Articulo_Hijo_Hereda_Precio"), Boolean)
            ' Among the direct Boolean conversions in this block, Activo_Venta is the only one
            ' with a null fallback. A null becomes False and a true bit becomes True, while a null
            ' in any other Boolean column here throws.
            _Cols.Activo_Venta = CType(IIf(Not IsDBNull(.Item("Articulo_Activo_Venta")), .Item("Articulo_Activo_Venta"), False), Boolean)
            ' This is the last field copied. Once the With block ends, _Cols reflects the whole
            ' first row, and _Data is left unchanged for any later reload.
            _Cols.Servicio_Externo = CType(.Item("Articulo_Servicio_Externo"), Boolean)
        End With
    End Sub

    ''' <summary>
    ''' Every new record gets the same identity of 1, whatever records already exist.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        ' Nothing is queried or counted, so repeated calls return 1 every time. Two records
        ' created one after another therefore receive the same identity unless some other step
        ' changes it.
        Return 1
    End Function
End Class

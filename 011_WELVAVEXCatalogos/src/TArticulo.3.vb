' Loads one article row by its key into the table manager's state. ListKey builds a select over
' the Articulo table with alias "A" and limits it to the company and article held in _Cols. It
' runs the query on the transaction's connection and, when a row is found, hands the result table
' to _Data and then to Record_Load. Callers read the outcome from three places together: the
' Boolean return, the _Eof flag, and _MsgError or a saved message. Before the query runs, the
' article id in _Cols is replaced by the result of Determina_Equivalente, so Emp_Id and
' Articulo_Id must both be set first.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.Seguridad.Biz
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.CuentasXCobrar

Partial Public Class TArticulo
    Inherits TManagerTable

#Region "Metodos Generados"
    ''' <summary>
    ''' Returns True only when the query opens and yields at least one row. It returns False when no
    ''' row matches, when the query fails to open, or when any exception occurs; _Eof and the
    ''' message fields tell these three cases apart.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            ' The query runs on the connection of the current _Transaccion.
            Dim _Select As New TQuery(_Transaccion.Conexion)
            ' Columns are requested one by one from alias "A", and the table loaded into _Data
            ' holds exactly these columns, so a column left out here is missing from the loaded
            ' record.
            _Select.Selected(New TField("A", "Emp_Id"))
            _Select.Selected(New TField("A", "Articulo_Id"))
            _Select.Selected(New TField("A", "Casa_Id"))
            _Select.Selected(New TField("A", "Categoria_Id"))
            _Select.Selected(New TField("A", "SubCategoria_Id"))
            _Select.Selected(New TField("A", "SubCategoria2_Id"))
            _Select.Selected(New TField("A", "SubCategoria3_Id"))
            _Select.Selected(New TField("A", "SubCategoria4_Id"))
            _Select.Selected(New TField("A", "Depto_Id"))
            _Select.Selected(New TField("A", "Marca_Id"))
            _Select.Selected(New TField("A", "Nauca_Id"))
            _Select.Selected(New TField("A", "Unidad_Id"))
            _Select.Selected(New TField("A", "Tipo_Articulo_id"))
            _Select.Selected(New TField("A", "Articulo_Nombre"))
            _Select.Selected(New TField("A", "Articulo_Nombre_Corto"))
            _Select.Selected(New TField("A", "Articulo_Codigo_Principal"))
            _Select.Selected(New TField("A", "Articulo_Codigo_Conjunto"))
            _Select.Selected(New TField("A", "Articulo_Codigo_Interno"))
            _Select.Selected(New TField("A", "Articulo_Codigo_Padre"))
            _Select.Selected(New TField("A", "Articulo_Codigo_Hijo"))
            _Select.Selected(New TField("A", "Articulo_Custom1"))
            _Select.Selected(New TField("A", "Articulo_Custom2"))
            _Select.Selected(New TField("A", "Articulo_Custom3"))
            _Select.Selected(New TField("A", "Articulo_Custom4"))
            _Select.Selected(New TField("A", "Articulo_Custom5"))
            _Select.Selected(New TField("A", "Articulo_Factor_Unitario"))
            _Select.Selected(New TField("A", "Articulo_Observacion"))
            _Select.Selected(New TField("A", "Articulo_Puntaje"))
            _Select.Selected(New TField("A", "Articulo_ABC"))
            _Select.Selected(New TField("A", "Articulo_ABC_Auto"))
            _Select.Selected(New TField("A", "Articulo_Rotacion_Dias"))
            _Select.Selected(New TField("A", "Articulo_Rotacion_Maximo"))
            _Select.Selected(New TField("A", "Articulo_Rotacion_Minimo"))
            _Select.Selected(New TField("A", "Articulo_Costo_Actual"))
            _Select.Selected(New TField("A", "Articulo_Margen1"))
            _Select.Selected(New TField("A", "Articulo_Margen2"))
            _Select.Selected(New TField("A", "Articulo_Margen3"))
            _Select.Selected(New TField("A", "Articulo_Margen4"))
            _Select.Selected(New TField("A", "Articulo_Margen5"))
            _Select.Selected(New TField("A", "Articulo_Margen6"))
            _Select.Selected(New TField("A", "Articulo_Precio1"))
            _Select.Selected(New TField("A", "Articulo_Precio2"))
            _Select.Selected(New TField("A", "Articulo_Precio3"))
            _Select.Selected(New TField("A", "Articulo_Precio4"))
            _Select.Selected(New TField("A", "Articulo_Precio5"))
            _Select.Selected(New TField("A", "Articulo_Precio6"))
            _Select.Selected(New TField("A", "Articulo_Cliente_Frecuente"))
            _Select.Selected(New TField("A", "Articulo_Compuesto"))
            _Select.Selected(New TField("A", "Articulo_Precio_Compuesto"))
            _Select.Selected(New TField("A", "Articulo_Activo"))
            _Select.Selected(New TField("A", "Articulo_Permiso"))
            _Select.Selected(New TField("A", "Articulo_Precio_Etiqueta"))
            _Select.Selected(New TField("A", "Articulo_Solicita_Peso"))
            _Select.Selected(New TField("A", "Articulo_Venta_Bajo_Costo"))
            _Select.Selected(New TField("A", "Articulo_Precio_Fijo"))
            _Select.Selected(New TField("A", "Articulo_Fec_Actualizacion"))
            _Select.Selected(New TField("A", "Articulo_Vigencia_Inicio"))
            _Select.Selected(New TField("A", "Articulo_Vigencia_Fin"))
            _Select.Selected(New TField("A", "Articulo_Datos_Garantia"))
            _Select.Selected(New TField("A", "Articulo_Tiempo_Garantia"))
            _Select.Selected(New TField("A", "Articulo_Ultimo_costo"))
            _Select.Selected(New TField("A", "Articulo_Fecha_Act_UC"))
            _Select.Selected(New TField("A", "Articulo_Sugerencia"))
            _Select.Selected(New TField("A", "Articulo_Cantidad_Minima"))
            _Select.Selected(New TField("A", "Articulo_Costo_Actual_Dolar"))
            _Select.Selected(New TField("A", "Articulo_Ultimo_Costo_Dolar"))
            _Select.Selected(New TField("A", "Articulo_Tipo_Cambio"))
            _Select.Selected(New TField("A", "Articulo_Porc_Precio_Sugerido"))
            _Select.Selected(New TField("A", "Articulo_Factor_Unidades"))
            _Select.Selected(New TField("A", "Articulo_Guardar_Serie"))
            _Select.Selected(New TField("A", "Articulo_Tiempo_Garantia"))
            _Select.Selected(New TField("A", "Unidad_Id_Longitud"))
            _Select.Selected(New TField("A", "Articulo_Largo_Producto"))
            _Select.Selected(New TField("A", "Articulo_Ancho_Producto"))
            _Select.Selected(New TField("A", "Articulo_Alto_Producto"))
            _Select.Selected(New TField("A", "Articulo_Largo_Empaque"))
            _Select.Selected(New TField("A", "Articulo_Ancho_Empaque"))
            _Select.Selected(New TField("A", "Articulo_Alto_Empaque"))
            _Select.Selected(New TField("A", "Articulo_Cubicaje_Empaque"))
            _Select.Selected(New TField("A", "Articulo_Cubicaje_Producto"))
            _Select.Selected(New TField("A", "Unidad_id_Volumen"))
            _Select.Selected(New TField("A", "Articulo_Peso_Empaque"))
            _Select.Selected(New TField("A", "Unidad_id_Peso"))
            _Select.Selected(New TField("A", "Articulo_Temperatura_Minima"))
            _Select.Selected(New TField("A", "Articulo_Temperatura_Maxima"))
            _Select.Selected(New TField("A", "Unidad_id_Temperatura"))
            _Select.Selected(New TField("A", "Articulo_Estiba_Maximo"))
            _Select.Selected(New TField("A", "Articulo_Ultimo_Calculo_Poliza"))
            _Select.Selected(New TField("A", "Articulo_Modelo"))
            _Select.Selected(New TField("A", "Articulo_Corporativo"))
            _Select.Selected(New TField("A", "Articulo_Decimales"))
            _Select.Selected(New TField("A", "Articulo_Proveedor_Precio_Manual"))
            _Select.Selected(New TField("A", "Grupo_Esp_ID"))
            _Select.Selected(New TField("A", "Articulo_Hijo_Hereda_Precio"))
            _Select.Selected(New TField("A", "Articulo_Express"))
            _Select.Selected(New TField("A", "Articulo_DevuelveProveedor"))
            _Select.Selected(New TField("A", "Articulo_Limite_Desc"))
            _Select.Selected(New TField("A", "Articulo_Costo_Neto"))
            _Select.Selected(New TField("A", "Articulo_Costo_Bruto"))
            _Select.Selected(New TField("A", "Articulo_Precio_Maximo"))
            _Select.Selected(New TField("A", "Articulo_Precio_Maximo_Publico"))
            _Select.Selected(New TField("A", "Articulo_Activo_Venta"))
            _Select.Selected(New TField("A", "Unidad_Tipo_Default"))
            _Select.Selected(New TField("A", "Consecutivo"))
            _Select.Selected(New TField("A", "Articulo_Solicita_Observacion"))
            _Select.Selected(New TField("A", "GrupoObs_Id"))
            _Select.Selected(New TField("A", "Articulo_Servicio_Externo"))
            _Select.Selected(New TField("A", "Articulo_Produccion_Post_Venta"))
            _Select.Selected(New TField("A", "Articulo_Venta_Ecommerce"))
            _Select.Selected(New TField("A", "Articulo_Nombre_Ecommerce"))
            _Select.Selected(New TField("A", "CategoriaEcommerce_Id"))
            _Select.Selected(New TField("A", "Articulo_Variable"))
            _Select.Selected(New TField("A", "Articulo_Visibilidad"))
            _Select.Selected(New TField("A", "Articulo_Descripcion_Completa"))
            _Select.Selected(New TField("A", "Articulo_Variable_Conjunto"))
            _Select.Selected(New TField("A", "Articulo_Nuevo_Eco"))
            _Select.Selected(New TField("A", "Articulo_Nuevo_Eco_FecInicial"))
            _Select.Selected(New TField("A", "Articulo_Nuevo_Eco_FecFinal"))
            _Select.Selected(New TField("A", "Articulo_TopVentas_Mostrar"))
            _Select.Selected(New TField("A", "Articulo_Fundacion"))
            _Select.Selected(New TField("A", "Articulo_MaximoExcesoCEDI"))
            _Select.Selected(New TField("A", "Articulo_Aplica_Regalia"))

            ' The from clause declares the alias "A" that every selected field and both filters
            ' refer to.
            _Select.From(New TFrom("Articulo", "A", True))

            ' First filter: the company id currently held in _Cols.
            _Select.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))

            ' The key in _Cols is overwritten with the value Determina_Equivalente returns before
            ' the filter is built. The row looked up, and the id left in _Cols afterward, are that
            ' returned value, not the one the caller set. The overwrite stays even when no row is
            ' found or the query fails.
            _Cols.Articulo_Id = Determina_Equivalente(_Cols.Emp_Id, _Cols.Articulo_Id)
            _Select.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))
            ' Open reports whether the query ran; False here means a query or database error,
            ' which is handled apart from an empty result.
            If _Select.Open Then
                ' Any positive count counts as found; the code does not check that exactly one row
                ' came back.
                If _Select.RowCount > 0 Then
                    ' _Eof is set to False before loading, marking the manager as positioned on a
                    ' record.
                    _Eof = False

                    ' Clear runs before the new table is added, and Record_Load runs only after
                    ' the add, so this order must be kept when the method is changed.
                    Clear()

                    ' The query's whole result table is added to the manager's data set.
                    _Data.Tables.Add(_Select.Data)

                    Record_Load()

                    ' True reaches the caller only after Record_Load finishes without throwing; an
                    ' exception there falls to the Catch and yields False.
                    Return True
                Else
                    ' A miss leaves _Eof True and _MsgError empty. For example, RowCount 0 returns
                    ' False with no error text, which separates it from the two failure paths, and
                    ' _Cols.Initialize is called before returning.
                    _Eof = True
                    _MsgError = ""
                    _Cols.Initialize()
                    Return False
                End If
            Else
                ' On a failed open, the query's own error text is saved through Save_Msg under the
                ' name "ListKey"; this path changes neither _Eof nor _MsgError.
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, _Select.MSG_Error, "ListKey")
                Return False
            End If

        Catch ex As Exception
            ' Exceptions from building, running or loading the query are saved with the
            ' exception's source and also copied into _MsgError. Unlike on the failed-open path, a
            ' caller can read this error text directly from _MsgError.
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

#End Region

End Class

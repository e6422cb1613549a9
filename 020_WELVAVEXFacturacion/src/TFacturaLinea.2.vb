' Supplies the lookups an invoice line needs, all run on the connection of the current
' transaction. Determina_Impuestos_Articulo returns the sales taxes of an article at a branch,
' dropping taxes the client or its client type is exempt from. Consulta_Precios and
' Consulta_Detalle_PrecioXArticulo check the article and copy its description, costs, six prices,
' unit symbol and tax table into _Cols. ListScaneoNombre and the promotion query load their rows
' into _Data and use _Eof to mark an empty result. Each method reports problems through _MsgError
' or Metodos.Save_Msg.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.Catalogos

Partial Public Class TFacturaLinea
    Inherits TManagerTable

#Region "Consultas"
    ''' <summary>
    ''' Returns a DataTable named "Impuestos" in every case: the query result when it has rows,
    ''' otherwise the empty three-column table built below. Callers can read Rows.Count without
    ''' checking for Nothing.
    ''' </summary>
    Public Function Determina_Impuestos_Articulo(pEmp_id As Integer, pSuc_id As Integer, pArt_id As String, pCliente_id As Integer) As DataTable
        Dim Query As New TQuery(_Transaccion.Conexion)
        Dim Query_V_Exento As New TExists(_Transaccion.Conexion)
        Dim Query_F_Exento As New TExists(_Transaccion.Conexion)
        ' Cliente_Reg stays Nothing when the client key is not found, and the client-type
        ' exemption below then reads Cliente.Col directly.
        Dim Cliente_Reg As TRegCliente = Nothing
        Dim Cliente As New TCliente(_Transaccion.Conexion)
        Cliente.Col.Emp_Id = pEmp_id
        Cliente.Col.Cliente_Id = pCliente_id
        If Cliente.ListKey Then
            Cliente_Reg = Cliente.Col
        End If

        'Estructura de la tabla {DataTable}
        Dim Tabla As New DataTable("Impuestos")
        ' This fallback schema is returned when the query fails or finds nothing. The query result
        ' names the percentage column Impuesto_Monto instead (see the alias below).
        Tabla.Columns.Add("Impuesto_Id")
        Tabla.Columns.Add("Impuesto_Porcentaje")
        Tabla.Columns.Add("Articulo_Id")

        ' Both existence subqueries are flagged NotExits before being attached, so a tax row is
        ' kept only when no matching exemption row exists.
        Query_V_Exento.NotExits = True
        Query_F_Exento.NotExits = True

        Query.Selected(New TField("A", "Impuesto_Id"))
        ' The branch percentage is selected under the alias Impuesto_Monto.
        Query.Selected(New TField("B", "Impuesto_Porcentaje", "Impuesto_Monto"))
        Query.Selected(New TField("A", "Articulo_id"))
        ' Impuesto_Articulo (A) lists the taxes assigned to the article, and Impuesto_Sucursal (B)
        ' gives their percentage at the branch.
        Query.From(New TFrom("Impuesto_Articulo", "A", True))
        Query.From(New TFrom("Impuesto_Sucursal", "B", True))
        Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_id))
        ' Rows with tax id 0 are excluded.
        Query.Where(New TField("A", "Impuesto_Id"), OperadoresFiltros.Diferente, New TValue(0))

        Query.Where(New TField("A", "Articulo_id"), OperadoresFiltros.Igual, New TValue(pArt_id))
        ' B is joined to A on company and tax id and limited to the requested branch, so a tax
        ' with no row for this branch produces no result.
        Query.Where(New TField("B", "Emp_id"), OperadoresFiltros.Igual, New TField("A", "Emp_id"))
        Query.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pSuc_id))
        Query.Where(New TField("B", "Impuesto_id"), OperadoresFiltros.Igual, New TField("A", "Impuesto_id"))

        ' Only taxes marked as applying to sales are kept.
        Query.Where(New TField("B", "Impuesto_Aplica_Venta"), OperadoresFiltros.Igual, New TValue(1))

        ' Client exemption: the subquery is correlated to the outer row through B's company and
        ' tax id and filtered by the client id passed in.
        Query_V_Exento.From(New TFrom("Impuesto_Exento_Cliente", "E", True))
        Query_V_Exento.Where(New TField("E", "Emp_id"), OperadoresFiltros.Igual, New TField("B", "Emp_id"))
        Query_V_Exento.Where(New TField("E", "Impuesto_id"), OperadoresFiltros.Igual, New TField("B", "Impuesto_id"))
        Query_V_Exento.Where(New TField("E", "Cliente_id"), OperadoresFiltros.Igual, New TValue(pCliente_id))

        ' Client-type exemption: correlated the same way and filtered by the client's Tipo_Id.
        Query_F_Exento.From(New TFrom("Impuesto_Exento_Tipo_Cliente", "F", True))
        Query_F_Exento.Where(New TField("F", "Emp_id"), OperadoresFiltros.Igual, New TField("B", "Emp_id"))
        Query_F_Exento.Where(New TField("F", "Impuesto_id"), OperadoresFiltros.Igual, New TField("B", "Impuesto_id"))
        ' When the lookup succeeded, Cliente_Reg is Cliente.Col, so both branches read the same
        ' object. The Else uses whatever Cliente.Col holds after a failed ListKey.
        If Not IsNothing(Cliente_Reg) Then
            Query_F_Exento.Where(New TField("F", "Tipo_id"), OperadoresFiltros.Igual, New TValue(Cliente_Reg.Tipo_Id))
        Else
            Query_F_Exento.Where(New TField("F", "Tipo_id"), OperadoresFiltros.Igual, New TValue(Cliente.Col.Tipo_Id))
        End If

        Query.AndExits(Query_V_Exento)
        Query.AndExits(Query_F_Exento)

        If Query.Open Then
            If Query.RowCount > 0 Then
                ' The result table is renamed so it matches the fallback table's name.
                Query.Data.TableName = "Impuestos"
                Return Query.Data
            Else
                Return Tabla
            End If
        Else
            Return Tabla
        End If
    End Function

    ''' <summary>
    ''' Returns True after filling _Cols from the article, its branch price record and its tax
    ''' table. On a business failure it returns False with a Spanish message in _MsgError.
    ''' </summary>
    Public Function Consulta_Precios(pEmp_id As Integer, pSuc_id As Integer, pBod_id As Integer, ByVal pArt_id As String, ByVal pCliente_id As Integer) As Boolean
        Try
            Dim Articulo As New TArticulo(_Transaccion.Conexion)
            Dim Precio As New TArticuloXSucursal(_Transaccion.Conexion)
            Dim Cliente As New TCliente(_Transaccion.Conexion)

            With Articulo
                .Col.Emp_Id = pEmp_id
                .Col.Articulo_Id = pArt_id
                ' The article is looked up with ListKey_CP. If it is not found, the method stops
                ' before anything in _Cols is changed.
                If Not .ListKey_CP Then
                    _MsgError = "El Artículo no Existe"
                    Return False
                End If
            End With

            'Datos del Codigo de Articulo para la Descripcion
            With Precio
                .Col.Emp_Id = pEmp_id
                .Col.Suc_Id = pSuc_id
                ' The id taken from the loaded article record is used, not pArt_id.
                .Col.Articulo_Id = Articulo.Col.Articulo_Id
                If Not .ListKey Then
                    _MsgError = "El Artículo no está en la sucursal de facturación"
                    Return False
                End If
            End With

            ' A record that exists at the branch but is not active for sale is rejected here.
            If Not Precio.Col.Activo_Venta Then
                _MsgError = "El artículo no está activo para la venta."
                Return False
            End If

            Cliente.Col.Emp_Id = pEmp_id
            Cliente.Col.Cliente_Id = pCliente_id

            ' The result of the client lookup is ignored, and Cliente.Col is passed to the tax
            ' step whether or not the client was found.
            Cliente.ListKey()

            With Me._Cols
                .Art_id = Articulo.Col.Articulo_Id
                .Nombre = Articulo.Col.Nombre
                .NombreCorto = Articulo.Col.Nombre_Corto
                .Observacion = Articulo.Col.Observacion

                .ParticipaEnClienteFrecuente = Articulo.Col.Cliente_Frecuente
                .PermisoDeVenta = Articulo.Col.Permiso
                .Sugerencias = Articulo.Col.Sugerencia
                ' Costo_Promedio and Costo are both filled from Costo_Actual.
                .Costo_Promedio = Precio.Col.Costo_Actual
                .Costo_Promedio_Dolar = Precio.Col.Costo_Actual_Dolar
                .Costo = Precio.Col.Costo_Actual
                ' Price levels 1 to 6 map to Precio indexes 0 to 5, so Precio1 goes to Precio(0).
                .Precio(0) = Precio.Col.Precio1
                .Precio(1) = Precio.Col.Precio2
                .Precio(2) = Precio.Col.Precio3
                .Precio(3) = Precio.Col.Precio4
                .Precio(4) = Precio.Col.Precio5
                .Precio(5) = Precio.Col.Precio6

                .Art_id_Conjunto = Articulo.Col.Codigo_Conjunto

                Dim _Unidad As New TUnidad(_Transaccion.Conexion)
                _Unidad.Col.Emp_Id = Articulo.Col.Emp_Id
                _Unidad.Col.Unidad_Id = Articulo.Col.Unidad_Id
                ' If the unit is not found, Unidad_Simbolo keeps its previous value.
                If _Unidad.ListKey Then
                    .Unidad_Simbolo = _Unidad.Col.Simbolo
                End If

                ' The tax table is appended to Datos. Impuestos is set to 1 only when the first
                ' table in Datos has rows, and is otherwise left as it was.
                .Datos.Tables.Add(Determina_Impuestos(pEmp_id, pSuc_id, Articulo.Col.Articulo_Id, Cliente.Col))
                If .Datos.Tables.Item(0).Rows.Count > 0 Then
                    .Impuestos = 1
                End If
            End With
            Return True
        Catch ex As Exception
            ' Exceptions are logged and turned into False, and _MsgError is not set on this path.
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Works like Consulta_Precios, with two differences: the branch record is loaded through
    ''' Consulta_Detalle_PrecioXArticulo(pArt_id) and no Activo_Venta check is made. It also copies
    ''' the article's brand, department and type.
    ''' </summary>
    Public Function Consulta_Detalle_PrecioXArticulo(pEmp_id As Integer, pSuc_id As Integer, pBod_id As Integer, ByVal pArt_id As String, ByVal pCliente_id As Integer) As Boolean
        Try
            Dim _Articulo As New TArticulo(_Transaccion.Conexion)
            Dim _Precio As New TArticuloXSucursal(_Transaccion.Conexion)
            Dim _Cliente As New TCliente(_Transaccion.Conexion)

            With _Articulo
                .Col.Emp_Id = pEmp_id
                .Col.Articulo_Id = pArt_id
                If Not .ListKey_CP Then
                    _MsgError = "El Artículo no Existe"
                    Return False
                End If
            End With

            'Datos del Codigo de Articulo para la Descripcion
            With _Precio
                .Col.Emp_Id = pEmp_id
                .Col.Suc_Id = pSuc_id
                .Col.Articulo_Id = _Articulo.Col.Articulo_Id
                ' A False result here is reported as the article not being at the billing branch.
                If Not .Consulta_Detalle_PrecioXArticulo(pArt_id) Then
                    _MsgError = "El Artículo no está en la Sucursal de Facturación"
                    Return False
                End If
            End With

            _Cliente.Col.Emp_Id = pEmp_id
            _Cliente.Col.Cliente_Id = pCliente_id

            ' As in Consulta_Precios, a missing client does not stop the method.
            _Cliente.ListKey()

            With Me._Cols
                .Art_id = _Articulo.Col.Articulo_Id
                .Nombre = _Articulo.Col.Nombre
                .NombreCorto = _Articulo.Col.Nombre_Corto
                .Observacion = _Articulo.Col.Observacion

                .ParticipaEnClienteFrecuente = _Articulo.Col.Cliente_Frecuente
                .PermisoDeVenta = _Articulo.Col.Permiso
                .Sugerencias = _Articulo.Col.Sugerencia
                .Costo_Promedio = _Precio.Col.Costo_Actual
                .Costo_Promedio_Dolar = _Precio.Col.Costo_Actual_Dolar
                .Costo = _Precio.Col.Costo_Actual
                .Precio(0) = _Precio.Col.Precio1
                .Precio(1) = _Precio.Col.Precio2
                .Precio(2) = _Precio.Col.Precio3
                .Precio(3) = _Precio.Col.Precio4
                .Precio(4) = _Precio.Col.Precio5
                .Precio(5) = _Precio.Col.Precio6

                .Art_id_Conjunto = _Articulo.Col.Codigo_Conjunto

                '===== SE AGREGA GRUPO DE VARIABLES DE CATALOGO DE ARTICULO
                .Marca_Articulo = _Precio.Col.Marca_Articulo
                .Departamento_Articulo = _Precio.Col.Departamento_Articulo
                .Tipo_Articulo = _Precio.Col.Tipo_Articulo

                Dim _Unidad As New TUnidad(_Transaccion.Conexion)
                _Unidad.Col.Emp_Id = _Articulo.Col.Emp_Id
                _Unidad.Col.Unidad_Id = _Articulo.Col.Unidad_Id
                If _Unidad.ListKey Then
                    .Unidad_Simbolo = _Unidad.Col.Simbolo
                End If


                ' The first table in Datos decides the Impuestos flag, in the same way as in
                ' Consulta_Precios.
                .Datos.Tables.Add(Determina_Impuestos(pEmp_id, pSuc_id, _Articulo.Col.Articulo_Id, _Cliente.Col))
                If .Datos.Tables.Item(0).Rows.Count > 0 Then
                    .Impuestos = 1
                End If
            End With
            Return True
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Searches articles by name at one branch and warehouse. Matches replace the contents of _Data
    ''' and are loaded through Record_Load. Nothing is returned when there are no matches and also
    ''' when the query fails, so callers check _Eof to tell the two apart.
    ''' </summary>
    Public Function ListScaneoNombre(pEmp_id As Integer, pSuc_id As Integer, pBod_id As Integer, pArt_Nombre As String) As DataSet
        Try
            'Consultar La Tabla
            Dim Query As New TQuery(_Transaccion.Conexion)
            Query.Selected(New TField("A", "Articulo_Id", "ID"))
            Query.Selected(New TField("A", "Articulo_Nombre", "Nombre"))
            Query.Selected(New TField("A", "Articulo_Decimales", "Decimales"))
            Query.Selected(New TField("AxS", "AxS_Precio1", "Precio"))
            Query.Selected(New TField("AxS", "AxS_Porc_Impuesto", "Impuesto"))

            ' Articulo_Info holds the name and decimals, Articulo_X_Bodega the warehouse activity,
            ' and Articulo_X_Sucursal the first price and tax percentage.
            Query.From(New TFrom("Articulo_Info", "A", True))
            Query.From(New TFrom("Articulo_X_Bodega", "AXB", True))
            Query.From(New TFrom("Articulo_X_Sucursal", "AXS", True))


            ' The three tables are joined on company and article, and the branch and warehouse
            ' rows also on branch.
            Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("AXB", "Emp_ID"))
            Query.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("AXB", "Articulo_Id"))

            Query.Where(New TField("A", "Emp_ID"), OperadoresFiltros.Igual, New TField("AXS", "Emp_ID"))
            Query.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("AXS", "Articulo_Id"))
            Query.Where(New TField("AxS", "Emp_ID"), OperadoresFiltros.Igual, New TField("AxB", "Emp_ID"))
            Query.Where(New TField("AxS", "Suc_ID"), OperadoresFiltros.Igual, New TField("AxB", "Suc_ID"))
            Query.Where(New TField("AxS", "Articulo_ID"), OperadoresFiltros.Igual, New TField("AxB", "Articulo_ID"))
            ' Only articles active in the warehouse are listed.
            Query.Where(New TField("AxB", "AxB_Activo"), OperadoresFiltros.Igual, New TValue(True))

            Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_id))
            Query.Where(New TField("AxS", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pSuc_id))
            Query.Where(New TField("AxB", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(pBod_id))
            ' The name is matched with the Parecido operator against a TConjunto built from
            ' pArt_Nombre, not by equality.
            Query.Where(New TField("A", "Articulo_Nombre"), OperadoresFiltros.Parecido, New TConjunto(pArt_Nombre))

            Query.OrdenBy("A", "Articulo_Nombre", TipoOrden.Ascendente)
            If Query.Open Then
                If Query.RowCount > 0 Then
                    _Eof = False
                    ' Clear() runs before the new table is added, so _Data holds only this result
                    ' when Record_Load reads it.
                    Clear()
                    _Data.Tables.Add(Query.Data)
                    Record_Load()
                    Return _Data
                Else
                    ' An empty search sets _Eof and resets _Cols, so data from an earlier search
                    ' cannot be read as the current record.
                    _Eof = True
                    _MsgError = ""
                    _Cols.Initialize()
                    Return Nothing
                End If
            Else
                ' When Open fails, the query's own error is logged and _Eof and _Data are left
                ' unchanged.
                Metodos.Save_Msg(Me, Query.MSG_Error, "ListScaneoNombre")
                Return Nothing
            End If
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    'Lista las promociones vigentes asignadas por el patrocinador o jefe de ventas. Muestra patrocinadores que tendrán derecho a promociones y cumplan requisitos.
    Public Function PrefacProforma_Lista_Articulo_Promocion_Patrocinador(pEmp_id As Integer, pSuc_id As Integer, pUsuario_id As Integer, pCliente_id As Integer) As DataSet
        Try
            'Consultar La Tabla

            Dim Query As New TQuery(_Transaccion.Conexion)
            Query.Selected(New TField("P", "Promocion_Id"))
            Query.Selected(New TField("P", "Promocion_Nombre"))
            Query.Selected(New TField("P", "Promocion_Cantidad_Cupones"))
            Query.Selected(New TField("P", "Promocion_Min_Monto_Compra"))
            Query.Selected(New TField("P", "Promocion_Min_Patrocinadores"))
            Query.Selected(New TField("P", "Promocion_Limite_Cupones"))
            Query.Selected(New TField("P", "Promocion_Faltante_Patrocinadores"))
            ' The hour and weekday columns are returned as they are and are not filtered here.
            Query.Selected(New TField("P", "Promocion_Hora_Inicio"))
            Query.Selected(New TField("P", "Promocion_Hora_Final"))
            Query.Selected(New TField("P", "Promocion_Dia1"))
            Query.Selected(New TField("P", "Promocion_Dia2"))
            Query.Selected(New TField("P", "Promocion_Dia3"))
            Query.Selected(New TField("P", "Promocion_Dia4"))
            Query.Selected(New TField("P", "Promocion_Dia5"))
            Query.Selected(New TField("P", "Promocion_Dia6"))
            Query.Selected(New TField("P", "Promocion_Dia7"))
            Query.Selected(New TField("A", "Articulo_Id"))

            Query.From(New TFrom("Promocion_Patrocinador_Articulo", "A", True))
            Query.From(New TFrom("Pv_Prefactura_Web", "B", True))
            Query.From(New TFrom("Promocion_Patrocinador", "P", True))
            Query.From(New TFrom("Promocion_Patrocinador_Sucursal", "S", True))

            ' The start date is compared with the full current time, while the end date is
            ' compared with Rutinas.GetDate(Now()).
            Query.Where(New TField("P", "Promocion_Fecha_Inicio"), OperadoresFiltros.MenorOIgual, New TValue(Now()))
            Query.Where(New TField("P", "Promocion_Fecha_Final"), OperadoresFiltros.MayorOIgual, New TValue(Rutinas.GetDate(Now())))

            ' A promotion (P) must be enabled for the prefactura's branch (S) and assigned to the
            ' prefactura's article (A and B).
            Query.Where(New TField("S", "Emp_Id"), OperadoresFiltros.Igual, New TField("P", "Emp_Id"))
            Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            Query.Where(New TField("S", "Suc_Id"), OperadoresFiltros.Igual, New TField("B", "Suc_Id"))
            Query.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("B", "Articulo_Id"))
            Query.Where(New TField("S", "Promocion_Id"), OperadoresFiltros.Igual, New TField("P", "Promocion_Id"))
            Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("P", "Emp_Id"))
            Query.Where(New TField("A", "Promocion_Id"), OperadoresFiltros.Igual, New TField("P", "Promocion_Id"))


            'Parametros
            Query.Where(New TField("P", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_id))
            Query.Where(New TField("S", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pSuc_id))
            ' Only prefactura rows belonging to this user and this client are considered, so one
            ' promotion can appear once for each matching article.
            Query.Where(New TField("B", "Usuario_Id"), OperadoresFiltros.Igual, New TValue(pUsuario_id))
            Query.Where(New TField("B", "Cliente_Id"), OperadoresFiltros.Igual, New TValue(pCliente_id))
            If Query.Open Then
                If Query.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    _Data.Tables.Add(Query.Data)
                    Record_Load()
                    Return _Data
                Else
                    ' With no rows, _Eof is set, _MsgError is cleared and _Cols is reset before
                    ' Nothing is returned.
                    _Eof = True
                    _MsgError = ""
                    _Cols.Initialize()
                    Return Nothing
                End If
            Else
                ' On failure, the query error is logged under this method's name and Nothing is
                ' returned.
                Metodos.Save_Msg(Me, Query.MSG_Error, "PrefacProforma_Lista_Articulo_Promocion_Patrocinador")
                Return Nothing
            End If
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

#End Region

End Class

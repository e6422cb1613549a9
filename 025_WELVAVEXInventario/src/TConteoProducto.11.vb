' Builds a physical inventory count for one warehouse and reads article relationships for the
' count class. Toma_Fisica_Ejecuta assembles a filtered query of articles in the company, branch
' and warehouse. It then inserts one INV_Conteo_Detalle row per result into the count whose header
' id is already in _Cols. Inicializar_Existencia_Inicio later refreshes those detail rows'
' starting stock and cost from the warehouse and branch tables. All three methods run on the
' connection of the shared _Transaccion, report problems through _MsgError and return a success
' flag.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Catalogos
Imports WELVAVEX.Seguridad
Imports WELVAVEX.MENSAJES

Partial Public Class TConteoProducto
    Inherits TManagerTable
#Region "Toma Fisica"
    ''' <summary>
    ''' Returns False with _MsgError set when the query fails or matches nothing. It throws when the
    ''' insert fails, so the caller's transaction sees the error. The same query object is opened
    ''' once to count rows and then reused as the insert's source, so the inserted rows come from a
    ''' second evaluation. pEstadoArticulo "0" applies no active-state filter, "1" keeps AxB_Activo
    ''' = "1", and "2" keeps AxB_Activo = "0".
    ''' </summary>
    Public Function Toma_Fisica_Ejecuta(pEmp_id As Integer, pSuc_Id As Integer, pBod_id As Integer, pProv_id As Integer,
                                        pCategoria_id As Integer, pSubcategoria_id As Integer, pCasa_id As Integer, pArticulo_id As String,
                                        pExistencia_desde As Long, pExistencia_hasta As Long, pUbicaciones As String, pValida_Existencia As Boolean,
                                        Optional ByVal pEstadoArticulo As String = "0") As Boolean
        ''Necesito los articulos que ingresaran para generar la toma fisica
        Dim sql_Query As TQuery

        ' Only articles registered in the requested branch survive this inner join to
        ' Articulo_x_Sucursal.
        Dim TJoin_Existe_Sucursal As New TJoin(TTipoJoin.Inner, "Articulo_x_Sucursal", "B", True)
        TJoin_Existe_Sucursal.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
        TJoin_Existe_Sucursal.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pSuc_Id))
        TJoin_Existe_Sucursal.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))

        ' Chains from the branch join to the article's row in the requested warehouse, which
        ' supplies the stock and location columns used later.
        Dim TJoin_Articulos_En_Bodega As New TJoin(TTipoJoin.Inner, "Articulo_X_Bodega", "AB", True)
        With TJoin_Articulos_En_Bodega
            .Where(New TField("AB", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            .Where(New TField("AB", "Suc_Id"), OperadoresFiltros.Igual, New TField("B", "Suc_Id"))
            .Where(New TField("AB", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(pBod_id))
            .Where(New TField("AB", "Articulo_Id"), OperadoresFiltros.Igual, New TField("B", "Articulo_Id"))
            ' "2" is remapped before filtering because "0" already means no filter. For example,
            ' "2" becomes a filter of AxB_Activo = "0".
            If pEstadoArticulo <> "0" Then
                If pEstadoArticulo = "2" Then
                    pEstadoArticulo = "0"
                End If
                .Where(New TField("AB", "AxB_Activo"), OperadoresFiltros.Igual, New TValue(pEstadoArticulo))
            End If


        End With

        sql_Query = New TQuery(_Transaccion.Conexion)

        sql_Query.Clear()

        sql_Query.Selected(New TField("AB", "Articulo_id", "Art"))
        sql_Query.Selected(New TField("AB", "AxB_Existencia", "Existencia"))
        ' Articulo_Info is the base table, and everything else is attached to it through joins or
        ' WHERE equalities.
        sql_Query.From(New TFrom("Articulo_Info", "A", True))
        sql_Query.From(TJoin_Existe_Sucursal)
        sql_Query.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(pEmp_id))
        ' Articles flagged as external services are excluded from the count.
        sql_Query.Where(New TField("A", "Articulo_Servicio_Externo"), OperadoresFiltros.Igual, New TValue(0))

        If pArticulo_id <> "" Then
            sql_Query.Where(New TField("A", "Articulo_id"), OperadoresFiltros.Igual, New TValue(pArticulo_id))
        End If
        ' Subcategory and casa filters are only nested under a positive category here. A positive
        ' casa is also added on its own just below for the no-category case.
        If pCategoria_id > 0 Then
            sql_Query.Where(New TField("A", "Categoria_Id"), OperadoresFiltros.Igual, New TValue(pCategoria_id))
            If pSubcategoria_id > 0 Then
                sql_Query.Where(New TField("A", "Subcategoria_Id"), OperadoresFiltros.Igual, New TValue(pSubcategoria_id))
            End If
            If pCategoria_id > 0 Then
                sql_Query.Where(New TField("A", "Categoria_Id"), OperadoresFiltros.Igual, New TValue(pCategoria_id))
                If pSubcategoria_id > 0 Then
                    sql_Query.Where(New TField("A", "Subcategoria_Id"), OperadoresFiltros.Igual, New TValue(pSubcategoria_id))
                End If
            End If
            If pCasa_id > 0 Then
                sql_Query.Where(New TField("A", "Casa_Id"), OperadoresFiltros.Igual, New TValue(pCasa_id))
            End If

        End If
        If pCasa_id > 0 Then
            sql_Query.Where(New TField("A", "Casa_Id"), OperadoresFiltros.Igual, New TValue(pCasa_id))
        End If
        sql_Query.From(TJoin_Articulos_En_Bodega)
        ' Either branch pins AB to the requested company, since A is already filtered to pEmp_id.
        ' The column comparison is used when a category or casa filter is present.
        If pCategoria_id > 0 Or pCasa_id > 0 Then
            sql_Query.Where(New TField("AB", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_id"))
        Else
            sql_Query.Where(New TField("AB", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_id))
        End If
        sql_Query.Where(New TField("AB", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pSuc_Id))
        sql_Query.Where(New TField("AB", "Bodega_id"), OperadoresFiltros.Igual, New TValue(pBod_id))
        ' With no category, casa or article filter, AB stays linked to A only through the joins
        ' and the equalities added further down.
        If pCategoria_id > 0 Or pCasa_id > 0 Then
            sql_Query.Where(New TField("AB", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_id"))
        ElseIf pArticulo_id <> "" Then
            sql_Query.Where(New TField("AB", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(pArticulo_id))
        End If

        ' Skipped when empty or when the single triple is all -1, meaning every location.
        If pUbicaciones <> "" And pUbicaciones <> "-1,-1,-1" Then

            Dim ubicacion_A1 As Integer = 0
            Dim ubicacion_A2 As Integer = 0
            Dim ubicacion_A3 As Integer = 0

            Dim ubicacion_A1Where As TWhere = Nothing
            Dim ubicacion_A2Where As TWhere = Nothing
            Dim ubicacion_A3Where As TWhere = Nothing
            Dim Entro As Boolean = True

            ' Expects "a1,a2,a3|a1,a2,a3…" with integers, where -1 leaves that level unfiltered.
            ' An element with fewer than three parts makes GetValue throw.
            Dim arrayUbicaciones() As String = pUbicaciones.Split("|")

            For Each pstrUbicacion As String In arrayUbicaciones

                ubicacion_A1 = pstrUbicacion.Split(",").GetValue(0)
                ubicacion_A2 = pstrUbicacion.Split(",").GetValue(1)
                ubicacion_A3 = pstrUbicacion.Split(",").GetValue(2)

                ' Example: "3,-1,7" yields conditions on A1 = 3 and A3 = 7 only.
                If ubicacion_A1 <> -1 Then
                    ubicacion_A1Where = New TWhere(New TField("AB", "AxB_Posicion_A1_id"), OperadoresFiltros.Igual, New TValue(ubicacion_A1))
                Else
                    ubicacion_A1Where = Nothing
                End If

                If ubicacion_A2 <> -1 Then
                    ubicacion_A2Where = New TWhere(New TField("AB", "AxB_Posicion_A2_id"), OperadoresFiltros.Igual, New TValue(ubicacion_A2))
                Else
                    ubicacion_A2Where = Nothing
                End If

                If ubicacion_A3 <> -1 Then
                    ubicacion_A3Where = New TWhere(New TField("AB", "AxB_Posicion_A3_id"), OperadoresFiltros.Igual, New TValue(ubicacion_A3))
                Else
                    ubicacion_A3Where = Nothing
                End If


                ' The first non-null condition goes first, and later slots may be Nothing. Entro
                ' is True only for the first triple's call.
                If Not IsNothing(ubicacion_A1Where) Then
                    sql_Query.WhereOR(False, Entro, ubicacion_A1Where, ubicacion_A2Where, ubicacion_A3Where)

                ElseIf Not IsNothing(ubicacion_A2Where) Then
                    sql_Query.WhereOR(False, Entro, ubicacion_A2Where, ubicacion_A3Where, Nothing)
                Else
                    sql_Query.WhereOR(False, Entro, ubicacion_A3Where, Nothing, Nothing)
                End If

                Entro = False

            Next
        End If

        ' Inclusive range. For example, desde 1 and hasta 10 keeps stock values 1 through 10.
        If pValida_Existencia Then
            sql_Query.Where(New TField("AB", "AxB_Existencia"), OperadoresFiltros.MayorOIgual, New TValue(pExistencia_desde))
            sql_Query.Where(New TField("AB", "AxB_Existencia"), OperadoresFiltros.MenorOIgual, New TValue(pExistencia_hasta))
        End If

        ' The provider table is added as a plain FROM, so only articles linked to pProv_id remain.
        If pProv_id > 0 Then
            sql_Query.From(New TFrom("Articulo_X_Proveedor", "AP", True))
            sql_Query.Where(New TField("AP", "Emp_Id"), OperadoresFiltros.Igual, New TField("AB", "Emp_Id"))
            sql_Query.Where(New TField("AP", "Prov_Id"), OperadoresFiltros.Igual, New TValue(pProv_id))
            sql_Query.Where(New TField("AP", "Articulo_Id"), OperadoresFiltros.Igual, New TField("AB", "Articulo_Id"))
        End If

        ' Supplies the branch's current cost, carried into the insert as Costo.
        sql_Query.Selected(New TField("AXS", "AXS_Costo_Actual", "Costo"))
        sql_Query.From(New TFrom("Articulo_X_Sucursal", "AXS", True))

        sql_Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("AB", "Emp_Id"))
        sql_Query.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("AB", "Articulo_Id"))
        sql_Query.Where(New TField("AXS", "Emp_Id"), OperadoresFiltros.Igual, New TField("AB", "Emp_Id"))
        sql_Query.Where(New TField("AXS", "Suc_Id"), OperadoresFiltros.Igual, New TField("AB", "Suc_Id"))
        sql_Query.Where(New TField("AXS", "Articulo_Id"), OperadoresFiltros.Igual, New TField("AB", "Articulo_Id"))


        ' These three conditions are passed as one group through WhereOR: active for sale in the
        ' branch, active in the warehouse, or stock above zero.
        Dim twhere1 As New TWhere(New TField("B", "AxS_Activo_Venta"), OperadoresFiltros.Igual, New TValue(True))
        Dim twhere2 As New TWhere(New TField("AB", "AxB_Activo"), OperadoresFiltros.Igual, New TValue(True))
        Dim twhere3 As New TWhere(New TField("AB", "AxB_Existencia"), OperadoresFiltros.Mayor, New TValue(0))
        sql_Query.WhereOR(True, twhere1, twhere2, twhere3)

        If Not sql_Query.Open Then
            _MsgError = sql_Query.MSG_Error
            Return False
        Else
            ' An empty result is reported as a failure so no empty count is created.
            If sql_Query.RowCount = 0 Then
                _MsgError = "No hay artículos para los parámetros seleccionados"
                Return False
            End If
        End If

        ' These detail values are constants shared by every inserted row. Article, starting stock
        ' and cost come per row from the subquery.
        _ColsDetalle.Emp_id = pEmp_id
        _ColsDetalle.Suc_id = pSuc_Id
        _ColsDetalle.Bodega_id = pBod_id
        _ColsDetalle.Tipo = 0
        ' Requires the count header to already hold its Conteo_id.
        _ColsDetalle.Conteo_id = _Cols.Conteo_id
        _ColsDetalle.Existencia_Conteo = 0
        _ColsDetalle.Existencia_Final = 0
        ' New lines start in state "GU", which Inicializar_Existencia_Inicio later selects on.
        _ColsDetalle.Estado = "GU"
        _ColsDetalle.Mov_id = 0

        Dim tInsert As New TInsert(_Transaccion.Conexion)
        tInsert.Table = "INV_Conteo_Detalle"

        With _ColsDetalle
            tInsert.Into("Emp_id", New TValue(.Emp_id))
            tInsert.Into("Suc_id", New TValue(.Suc_id))
            tInsert.Into("Bodega_id", New TValue(.Bodega_id))
            tInsert.Into("Conteo_Tipo", New TValue(.Tipo))
            tInsert.Into("Conteo_id", New TValue(.Conteo_id))
            tInsert.Into("Articulo_id", New TField("TMP", "Art"))
            tInsert.Into("Detalle_Existencia_Inicio", New TField("TMP", "Existencia"))
            tInsert.Into("Detalle_Existencia_Conteo", New TValue(.Existencia_Conteo))
            tInsert.Into("Detalle_Existencia_Final", New TValue(.Existencia_Final))
            tInsert.Into("Detalle_Costo_Actual", New TField("TMP", "Costo"))
            tInsert.Into("Detalle_Estado", New TValue(.Estado))
            tInsert.Into("Mov_id", New TValue(.Mov_id))
            ' Inserts directly from the query as subquery TMP, whose aliases Art, Existencia and
            ' Costo match the selected fields.
            tInsert.From(New TFrom(sql_Query, "TMP"))
            If Not tInsert.Execute Then
                Throw New Exception(tInsert.MSG_Error)
            End If

        End With

        Return True
    End Function

    ''' <summary>
    ''' Affects only this count's detail lines still in "GU". Having zero matching rows is treated
    ''' as a failure with its own message. Errors are logged through Save_Msg and copied to
    ''' _MsgError, and exceptions are caught rather than rethrown.
    ''' </summary>
    Public Function Inicializar_Existencia_Inicio() As Boolean
        Try
            Dim _sql_update As New TUpdate(_Transaccion.Conexion)
            _sql_update.Table = "INV_Conteo_Detalle"
            ' Overwrites the starting stock with AxB_Existencia_Firme. The insert in
            ' Toma_Fisica_Ejecuta had used AxB_Existencia.
            _sql_update.SetValue("Detalle_Existencia_Inicio", New TField("A", "AxB_Existencia_Firme"))
            ' The cost is refreshed from the branch row at the same time, so both values reflect
            ' the moment of this call.
            _sql_update.SetValue("Detalle_Costo_Actual", New TField("S", "AxS_Costo_Actual"))
            _sql_update.From(New TFrom("INV_Conteo_Detalle", "C", True))
            _sql_update.From(New TFrom("Articulo_X_Bodega", "A", True))
            _sql_update.From(New TFrom("Articulo_X_Sucursal", "S", True))
            _sql_update.Where(New TField("C", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            _sql_update.Where(New TField("C", "Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
            _sql_update.Where(New TField("C", "Bodega_id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_id))
            _sql_update.Where(New TField("C", "Conteo_Tipo"), OperadoresFiltros.Igual, New TValue(_Cols.Tipo))
            _sql_update.Where(New TField("C", "Conteo_id"), OperadoresFiltros.Igual, New TValue(_Cols.Conteo_id))
            _sql_update.Where(New TField("C", "Detalle_Estado"), OperadoresFiltros.Igual, New TValue("GU"))
            ' C, A and S are joined only through these equalities on company, branch, warehouse
            ' and article.
            _sql_update.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TField("C", "Emp_id"))
            _sql_update.Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TField("C", "Suc_id"))
            _sql_update.Where(New TField("A", "Bodega_id"), OperadoresFiltros.Igual, New TField("C", "Bodega_id"))
            _sql_update.Where(New TField("A", "Articulo_id"), OperadoresFiltros.Igual, New TField("C", "Articulo_id"))
            _sql_update.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TField("S", "Emp_id"))
            _sql_update.Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TField("S", "Suc_id"))
            _sql_update.Where(New TField("A", "Articulo_id"), OperadoresFiltros.Igual, New TField("S", "Articulo_id"))


            If Not _sql_update.Execute Then
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, _sql_update.MSG_Error, "Imprimir_Conteo")
                _MsgError = _sql_update.MSG_Error
                Return False
            Else
                If _sql_update.RowAfected > 0 Then
                    Return True
                Else
                    _MsgError = "No se pudo inicializar la existencia inicial."
                    Return False
                End If
            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Resolves the article through Determina_Equivalente and then reads that article's
    ''' Articulo_Codigo_Hijo. The value comes back in _MsgError rather than as the return value. On
    ''' success _MsgError holds the code, or "" when no row matches. On failure it holds an
    ''' "ERROR:"-prefixed or exception message.
    ''' </summary>
    Public Function Verifica_Articulo_Hijo(pEmp_Id As Integer, pArticulo_Id As String) As Boolean
        Dim sql_Select As TQuery
        Dim padre As String
        Try
            padre = Determina_Equivalente(pEmp_Id, pArticulo_Id)
            sql_Select = New TQuery(_Transaccion.Conexion)
            sql_Select.Selected(New TField("Articulo_Codigo_Hijo"))
            sql_Select.From(New TFrom("Articulo_Info", True))
            sql_Select.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
            sql_Select.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(padre))
            If Not sql_Select.Open Then
                _MsgError = "ERROR:" & sql_Select.MSG_Error
                Return False
            Else
                ' Only the first row is read, because the filter is on company and article id.
                If sql_Select.RowCount > 0 Then
                    _MsgError = sql_Select.Data.Rows(0).Item("Articulo_Codigo_Hijo")
                Else
                    _MsgError = ""
                End If
            End If

            ' True means the lookup ran, not that a child code was found. Callers must inspect
            ' _MsgError.
            Return True

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

End Class

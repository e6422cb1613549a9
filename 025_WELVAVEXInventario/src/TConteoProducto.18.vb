' Reads and maintains the data of an inventory count for a `TManagerTable` subclass.
' `ScaneaArticulosWeb` and `Lista_Articulos_Busqueda_Toma_Fisica_Web` build `TQuery` objects that
' join `INV_Conteo_Detalle` to `Articulo_Info`. They filter by the key values held in `_Cols` and,
' on success, replace `_Data` with the result and reset `_Cols`. The caller must therefore set
' those keys before each call. `Record_Load` and `Record_Load_Detalle` copy the first row of the
' first table into `_Cols` or `_ColsDetalle`. `GetNext_Identity` numbers new counts, and the
' delete helpers remove a count by its five key fields. Failures are reported through `_MsgError`,
' and usually through `Save_Msg`.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.Parametros
Imports WELVAVEX.Seguridad

Partial Public Class TConteoProducto
    Inherits TManagerTable
#Region " PROPIEDADES "

#End Region

#Region " METODOS "
    ''' <summary>
    ''' Returns the lines of one count with article name, decimals, lot and expiry flags, warehouse
    ''' positions and main image. `_Cols` must hold `Emp_id`, `Suc_id`, `Conteo_id` and `Tipo`, and
    ''' optionally `Bodega_id`. After success, table 0 holds these lines and table 1, when present,
    ''' holds the lot data.
    ''' </summary>
    Public Function ScaneaArticulosWeb() As Boolean
        Try
            Dim Query As TQuery
            ' A left join keeps articles that have no image. Only image rows with
            ' `Imagen_Principal` = 1 are joined, so an article with two such rows would come back
            ' twice.
            Dim JoinImagenes As New TJoin(TTipoJoin.Left, "Articulo_Imagenes", "I", True)
            JoinImagenes.Where(New TField("I", "Emp_Id"), OperadoresFiltros.IGUAL, New TField("A", "Emp_Id"))
            JoinImagenes.Where(New TField("I", "Articulo_Id"), OperadoresFiltros.IGUAL, New TField("A", "Articulo_id"))
            JoinImagenes.Where(New TField("I", "Imagen_Principal"), OperadoresFiltros.IGUAL, New TValue(1))

            ' A left join to the warehouse position record, matched on company, branch, warehouse
            ' and article, so lines without positions are still returned.
            Dim JoinPosicion As New TJoin(TTipoJoin.Left, "Articulo_x_Bodega", "E", True)
            JoinPosicion.Where(New TField("E", "Emp_Id"), OperadoresFiltros.IGUAL, New TField("A", "Emp_Id"))
            JoinPosicion.Where(New TField("E", "Suc_Id"), OperadoresFiltros.IGUAL, New TField("A", "Suc_id"))
            JoinPosicion.Where(New TField("E", "Bodega_Id"), OperadoresFiltros.IGUAL, New TField("A", "Bodega_id"))
            JoinPosicion.Where(New TField("E", "Articulo_Id"), OperadoresFiltros.IGUAL, New TField("A", "Articulo_Id"))

            Query = New TQuery(_Transaccion.Conexion())
            Query.Selected(New TField("A", "Emp_id"))
            Query.Selected(New TField("A", "Suc_id"))
            Query.Selected(New TField("A", "Bodega_id"))
            Query.Selected(New TField("A", "Articulo_id"))
            Query.Selected(New TField("B", "Articulo_Nombre"))
            Query.Selected(New TField("A", "Detalle_Existencia_Conteo"))
            Query.Selected(New TField("B", "Articulo_Decimales"))
            ' `TIsNull` turns a missing position or image from the left joins into an empty
            ' string, so readers of these columns get text rather than `DBNull`.
            Query.Selected(New TIsNull(New TField("E", "AxB_Posicion_A1", "PosicionA1"), New TValue(""), "PosicionA1"))
            Query.Selected(New TIsNull(New TField("E", "AxB_Posicion_A2", "PosicionA2"), New TValue(""), "PosicionA2"))
            Query.Selected(New TIsNull(New TField("E", "AxB_Posicion_A3", "PosicionA3"), New TValue(""), "PosicionA3"))
            Query.Selected(New TIsNull(New TField("I", "Imagen_Path", "Imagen_Url"), New TValue(""), "Imagen_Url"))
            Query.Selected(New TField("B", "Articulo_Aplica_Lote"))
            Query.Selected(New TField("B", "Articulo_Vence"))
            Query.Selected(New TField("B", "Articulo_Dias_Vence"))
            Query.Selected(New TField("A", "Detalle_Estado"))

            Query.From(New TFrom("INV_Conteo_Detalle", "A", True))
            Query.From(JoinImagenes)
            Query.From(JoinPosicion)
            Query.From(New TFrom("Articulo_Info", "B", True))

            ' These equalities act as an inner join with `Articulo_Info`, so a count line whose
            ' article has no info row is left out.
            Query.Where(New TField("A", "Emp_id"), OperadoresFiltros.IGUAL, New TField("B", "Emp_id"))
            Query.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.IGUAL, New TField("B", "Articulo_Id"))

            Query.Where(New TField("A", "Emp_id"), OperadoresFiltros.IGUAL, New TValue(_Cols.Emp_id))
            Query.Where(New TField("A", "Suc_id"), OperadoresFiltros.IGUAL, New TValue(_Cols.Suc_id))
            Query.Where(New TField("A", "Conteo_id"), OperadoresFiltros.IGUAL, New TValue(_Cols.Conteo_id))
            Query.Where(New TField("A", "Conteo_Tipo"), OperadoresFiltros.IGUAL, New TValue(_Cols.Tipo))

            ' A `Bodega_id` of 0 means no warehouse filter, and lines from every warehouse of the
            ' count are returned.
            If _Cols.Bodega_id <> 0 Then
                Query.Where(New TField("A", "Bodega_id"), OperadoresFiltros.IGUAL, New TValue(_Cols.Bodega_id))
            End If

            ' Lines whose `Detalle_Estado` is "BO" are excluded from the scan.
            Query.Where(New TField("A", "Detalle_Estado"), OperadoresFiltros.DIFERENTE, New TValue("BO"))

            ' `Clear` runs only after a successful `Open`, so a failed query leaves the previous
            ' `_Data` in place.
            If Query.Open Then
                _Eof = False
                Me.Clear()
                Me._Data.Tables.Add(Query.Data)

                Dim TData As DataTable

                ' Called before `_Cols.Initialize`, so the key values set by the caller are still
                ' in `_Cols` at this point; a `Nothing` result just means no second table.
                TData = Consultar_Conteo_Detalle_Lote()

                If Not IsNothing(TData) Then
                    Me._Data.Tables.Add(TData)
                End If

                _MsgError = ""
                ' Resets the keys used as filters; a later query needs them set again.
                _Cols.Initialize()
                Return True
            Else
                WELVAVEX.MENSAJES.Save_Msg(Me, Query.MSG_Error, "ScaneaArticulosWeb")
                _MsgError = Query.MSG_Error
                Return False
            End If
        Catch ex As Exception
            ' Exceptions are logged with `ex.Source` as the location and turned into a `False`
            ' result.
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Maps a code through `Articulo_Equivalente` for the company: if a row has `Equivalente_Id`
    ''' "X" and `Articulo_Id` "Y", passing "X" returns "Y". With no row, or when the query fails,
    ''' the input is returned unchanged. Exceptions are not caught here.
    ''' </summary>
    Protected Function Obtener_Equivalente(ByVal articulo As String, ByVal empresa As Integer) As String
        Dim Query As New TQuery(_Transaccion.Conexion)

        Query.Selected(New TField("A", "Articulo_Id"))

        Query.From(New TFrom("Articulo_Equivalente", "A", True))
        Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.IGUAL, New TValue(empresa))
        Query.Where(New TField("A", "Equivalente_Id"), OperadoresFiltros.IGUAL, New TValue(articulo))

        If Query.Open Then
            If Query.Data.Rows.Count > 0 Then
                Return Query.Data.Rows(0).Item("Articulo_Id")
            Else
                Return articulo
            End If
        Else
            WELVAVEX.MENSAJES.Save_Msg(Me, Query.MSG_Error, "ScaneaArticuloWeb")
            _MsgError = Query.MSG_Error
            Return articulo
        End If
    End Function

    ''' <summary>
    ''' Searches articles belonging to the count selected by `_Cols`, returning id and name ordered
    ''' by name; on success `_Data` is replaced and `_Cols` reset, as in `ScaneaArticulosWeb`.
    ''' </summary>
    Public Function Lista_Articulos_Busqueda_Toma_Fisica_Web(ByVal pFiltro As String) As Boolean
        Try
            Dim Query As TQuery

            Query = New TQuery(_Transaccion.Conexion())

            Query.Selected(New TField("A", "Articulo_id"))
            Query.Selected(New TField("B", "Articulo_Nombre"))

            Query.From(New TFrom("INV_Conteo_Detalle", "A", True))
            Query.From(New TFrom("Articulo_Info", "B", True))

            Query.Where(New TField("A", "Emp_id"), OperadoresFiltros.IGUAL, New TField("B", "Emp_id"))
            Query.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.IGUAL, New TField("B", "Articulo_Id"))

            Query.Where(New TField("A", "Emp_id"), OperadoresFiltros.IGUAL, New TValue(_Cols.Emp_id))
            Query.Where(New TField("A", "Suc_id"), OperadoresFiltros.IGUAL, New TValue(_Cols.Suc_id))
            Query.Where(New TField("A", "Conteo_id"), OperadoresFiltros.IGUAL, New TValue(_Cols.Conteo_id))
            Query.Where(New TField("A", "Conteo_Tipo"), OperadoresFiltros.IGUAL, New TValue(_Cols.Tipo))

            ' The same `TConjunto` built from `pFiltro` is tested against both the name and the id
            ' through `WhereOR`, so an article can match on either one.
            Query.WhereOR(New TField("B", "Articulo_Nombre"), OperadoresFiltros.En, New TConjunto(pFiltro))
            Query.WhereOR(New TField("B", "Articulo_Id"), OperadoresFiltros.En, New TConjunto(pFiltro))

            Query.OrdenBy("B", "Articulo_Nombre", TipoOrden.Ascendente)

            If Query.Open Then
                _Eof = False
                Me.Clear()
                Me._Data.Tables.Add(Query.Data)

                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                WELVAVEX.MENSAJES.Save_Msg(Me, Query.MSG_Error, "Lista_Articulos_Busqueda_Toma_Fisica_Web")
                _MsgError = Query.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Fills `_Cols` from the first row of table 0, which must exist and carry the count header
    ''' columns; an empty table makes `Rows(0)` throw.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        Dim Dr As DataRow

        _Cols.Initialize()

        Dr = _Data.Tables(0).Rows(0)

        _Cols.Emp_id = Dr.Item("Emp_id")
        _Cols.Suc_id = Dr.Item("Suc_id")
        _Cols.Bodega_id = Dr.Item("Bodega_id")
        _Cols.Tipo = Dr.Item("Conteo_Tipo")
        _Cols.Conteo_id = Dr.Item("Conteo_id")

        _Cols.Fecha_Inicio = Dr.Item("Conteo_Fecha_Inicio")
        _Cols.Fecha = Dr.Item("Conteo_Fecha")
        _Cols.Estado = Dr.Item("Conteo_Estado")

        _Cols.Fecha_Aplica = Dr.Item("Conteo_Fecha_Aplica")
        _Cols.Usuario_Aplica = Dr.Item("Conteo_Usuario_Aplica")
        _Cols.Mov_Id_Entrada = Dr.Item("Mov_Id_Entrada")
        _Cols.Mov_Id_Salida = Dr.Item("Mov_Id_Salida")

        _Cols.Tipo_TF = Dr.Item("Conteo_Tipo_TF")

        Dr = Nothing
    End Sub

    ''' <summary>
    ''' The next `Conteo_id` is MAX + 1 within company, branch, warehouse and type: a highest id of
    ''' 7 gives 8, and no rows gives a NULL MAX and therefore 1. Ids are only unique within that
    ''' scope, and a failed query throws instead of returning a number.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim Query As New TQuery(_Transaccion.Conexion)

        Query.Selected(New TMax(New TField("A", "Conteo_id"), "Maximo"))
        Query.From(New TFrom("Inv_Conteo_Encabezado", "A", True))
        Query.Where(New TField("A", "Emp_id"), OperadoresFiltros.IGUAL, New TValue(_Cols.Emp_id))
        Query.Where(New TField("A", "Suc_id"), OperadoresFiltros.IGUAL, New TValue(_Cols.Suc_id))
        Query.Where(New TField("A", "Bodega_id"), OperadoresFiltros.IGUAL, New TValue(_Cols.Bodega_id))
        Query.Where(New TField("A", "Conteo_Tipo"), OperadoresFiltros.IGUAL, New TValue(_Cols.Tipo))


        If Query.Open Then
            If IsDBNull(Query.Data.Rows(0).Item("Maximo")) Then
                Return 1
            Else
                Return Query.Data.Rows(0).Item("Maximo") + 1
            End If
        Else
            ' A failed query raises an error instead of returning an id.
            _MsgError = Query.MSG_Error
            Throw New Exception(Query.MSG_Error)
        End If
    End Function

    ''' <summary>
    ''' Deletes the header row that matches all five key fields in `_Cols`, returning `True` on
    ''' success and recording the error otherwise.
    ''' </summary>
    Private Function Eliminar_Encabezado() As Boolean
        Try
            Dim Query As TDelete

            Query = New TDelete(_Transaccion.Conexion())
            Query.Table = "INV_Conteo_Encabezado"

            Query.Where(New TField("Emp_id"), OperadoresFiltros.IGUAL, New TValue(_Cols.Emp_id))
            Query.Where(New TField("Suc_id"), OperadoresFiltros.IGUAL, New TValue(_Cols.Suc_id))
            Query.Where(New TField("Bodega_id"), OperadoresFiltros.IGUAL, New TValue(_Cols.Bodega_id))
            Query.Where(New TField("Conteo_Tipo"), OperadoresFiltros.IGUAL, New TValue(_Cols.Tipo))
            Query.Where(New TField("Conteo_id"), OperadoresFiltros.IGUAL, New TValue(_Cols.Conteo_id))

            If Query.Execute Then
                Return True
            Else
                WELVAVEX.MENSAJES.Save_Msg(Me, Query.MSG_Error, "Eliminar_Encabezado")
                _MsgError = Query.MSG_Error
                Return False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            WELVAVEX.MENSAJES.Save_Msg(Me, ex.Message, "Eliminar_Encabezado")
        End Try
    End Function

    ''' <summary>
    ''' Deletes every detail line of the count with the same five-key filter as the header delete,
    ''' so both helpers must see the same `_Cols` values to remove one whole count.
    ''' </summary>
    Private Function Eliminar_Detalle() As Boolean
        Try
            Dim Query As TDelete

            Query = New TDelete(_Transaccion.Conexion())
            Query.Table = "INV_Conteo_Detalle"

            Query.Where(New TField("Emp_id"), OperadoresFiltros.IGUAL, New TValue(_Cols.Emp_id))
            Query.Where(New TField("Suc_id"), OperadoresFiltros.IGUAL, New TValue(_Cols.Suc_id))
            Query.Where(New TField("Bodega_id"), OperadoresFiltros.IGUAL, New TValue(_Cols.Bodega_id))
            Query.Where(New TField("Conteo_Tipo"), OperadoresFiltros.IGUAL, New TValue(_Cols.Tipo))
            Query.Where(New TField("Conteo_id"), OperadoresFiltros.IGUAL, New TValue(_Cols.Conteo_id))

            If Query.Execute Then
                Return True
            Else
                WELVAVEX.MENSAJES.Save_Msg(Me, Query.MSG_Error, "Eliminar_Detalle")
                _MsgError = Query.MSG_Error
                Return False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            WELVAVEX.MENSAJES.Save_Msg(Me, ex.Message, "Eliminar_Detalle")
        End Try
    End Function

    ''' <summary>
    ''' Writes totals into the given header row: the sum of `Detalle_Subtotal` goes to both
    ''' `Mov_Subtotal` and `Mov_Total`, and the sum of unit price × quantity goes to
    ''' `Mov_Precio_Total`. For lines (subtotal 10, price 2, qty 3) and (subtotal 5, price 4, qty
    ''' 1), this gives 15, 15 and 10. An empty table gives zeros.
    ''' </summary>
    Private Sub Calcular_Totales_Ajuste(ByRef pDrEncabezado As DataRow, ByVal pDtDetalle As DataTable)
        Dim Subtotal As Double = 0
        Dim Precio_Total As Double = 0

        For Each Dr As DataRow In pDtDetalle.Rows
            Subtotal += Dr.Item("Detalle_Subtotal")
            Precio_Total += (Dr.Item("Detalle_Precio_Unitario") * Dr.Item("Detalle_Cantidad"))
        Next

        pDrEncabezado.Item("Mov_Subtotal") = Subtotal
        pDrEncabezado.Item("Mov_Total") = Subtotal
        pDrEncabezado.Item("Mov_Precio_Total") = Precio_Total
    End Sub

    ''' <summary>
    ''' Performs the same equivalence lookup as `Obtener_Equivalente`, but tests `RowCount`, catches
    ''' exceptions and never throws; every failure path returns `pArt_id` and sets `_MsgError`.
    ''' </summary>
    Private Function Determina_Equivalente(ByVal pEmp_id As Integer, ByVal pArt_id As String) As String
        Try
            Dim Query As New TQuery(_Transaccion.Conexion)

            Query.Selected(New TField("A", "Articulo_Id"))
            Query.From(New TFrom("Articulo_Equivalente", "A", True))

            Query.Where(New TField("Emp_Id"), OperadoresFiltros.IGUAL, New TValue(pEmp_id))
            Query.Where(New TField("A", "Equivalente_Id"), OperadoresFiltros.IGUAL, New TValue(pArt_id))

            If Query.Open Then
                If Query.RowCount > 0 Then
                    Return Query.Data.Rows(0).Item("Articulo_Id")
                Else
                    Return pArt_id
                End If
            Else
                Me._MsgError = Query.MSG_Error
                Return pArt_id
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return pArt_id
        End Try
    End Function

    ''' <summary>
    ''' Fills `_ColsDetalle` from the first row of table 0. That row must contain the detail columns
    ''' read below, including `Detalle_Existencia_Inicio`, `Detalle_Existencia_Final` and `Mov_id`.
    ''' </summary>
    Protected Sub Record_Load_Detalle()
        Dim Dr As DataRow

        _ColsDetalle.Initialize()

        Dr = _Data.Tables(0).Rows(0)

        _ColsDetalle.Emp_id = Dr.Item("Emp_id")
        _ColsDetalle.Suc_id = Dr.Item("Suc_id")
        _ColsDetalle.Bodega_id = Dr.Item("Bodega_id")
        _ColsDetalle.Conteo_id = Dr.Item("Conteo_id")

        _ColsDetalle.Articulo_id = Dr.Item("Articulo_id")
        _ColsDetalle.Articulo_Nombre = Dr.Item("Articulo_Nombre")
        _ColsDetalle.Articulo_Aplica_Lote = Dr.Item("Articulo_Aplica_Lote")

        _ColsDetalle.Existencia_Inicio = Dr.Item("Detalle_Existencia_Inicio")
        _ColsDetalle.Existencia_Conteo = Dr.Item("Detalle_Existencia_Conteo")
        _ColsDetalle.Existencia_Final = Dr.Item("Detalle_Existencia_Final")

        _ColsDetalle.Estado = Dr.Item("Detalle_Estado")
        _ColsDetalle.Mov_id = Dr.Item("Mov_id")

        _ColsDetalle.Articulo_Decimales = Dr.Item("Articulo_Decimales")
        Dr = Nothing
    End Sub
#End Region
End Class

' Reads and rates e-commerce sales. It builds SQL through the TQuery, TJoin and TUpdate builders
' over the Eco_Venta_Encabezado header and its detail, image, payment, card-type and per-branch
' article tables, then copies the result rows into TRegEcoOrden or rating records. Most methods
' take their company, branch, partner, sale and article keys from the shared _Cols record, so a
' caller fills Col before calling them; Lista and Consultar_Orden_Recompra take their keys as
' arguments instead. Most queries return Nothing both when no row matches and when an exception is
' caught, the latter after storing the message in _MsgError. Clasificar_Articulo_Orden is the one
' method that writes, updating a detail line and the branch's running rating totals inside one
' transaction.
Imports System.Text
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.Catalogos
Imports WELVAVEX.AccesoTablas
Imports System.Security.Cryptography

Public Class TEcoOrden
    Inherits TManagerTable

    ''' <summary>
    ''' Key record read by the parameterless query and rating methods; setting Col replaces the
    ''' whole record, so every key must be filled on the new instance.
    ''' </summary>
    Private _Cols As New TRegEcoOrden

#Region "Encriptar y DesEncriptar"
    ''' <summary>
    ''' Base64 text that DesencriptarPL decodes on each call into the TripleDES key; it must decode
    ''' to a length TripleDES accepts (16 or 24 bytes), or assigning the key throws.
    ''' </summary>
    Private Const Hash As String = "BASE64_TRIPLE_DES_KEY_PLACEHOLDER"
#End Region


    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub
    Public Property Col As TRegEcoOrden
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegEcoOrden)
            _Cols = value
        End Set
    End Property

    ''' <summary>
    ''' Insert, Modify, Remove and ListKey report success without issuing any statement; orders are
    ''' read and rated only through the named methods further down.
    ''' </summary>
    Public Overrides Function Insert() As Boolean

        Return True

    End Function
    Public Overrides Function Modify() As Boolean
        Return True
    End Function
    Public Overrides Function Remove() As Boolean
        Return True
    End Function
    Public Overrides Function ListKey() As Boolean
        Return True
    End Function
    ''' <summary>
    ''' Param is not used; the method returns True without querying.
    ''' </summary>
    Public Overrides Function List(Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
        Try

            Return True
        Catch ex As Exception

            Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds the lines of one sale for one partner as a two-level query: the inner query joins
    ''' header, detail, images, payments and card type and numbers rows per article, the outer query
    ''' keeps row number 1, and each surviving row becomes one TRegEcoOrden carrying both header and
    ''' line data.
    ''' </summary>
    Public Function Lista(ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pVenta_Id As Long, ByVal pSocio_Id As Long) As List(Of TRegEcoOrden)
        Try

            ' Left join on Venta_Id, so one header row turns into one row per detail line.
            Dim JTmp1 As New TJoin(TTipoJoin.Left, "Eco_Venta_Detalle", "B", True)
            JTmp1.Where(New TField("A", "Venta_Id"), OperadoresFiltros.Igual, New TField("B", "Venta_Id"))

            ' Images join by article only, so an article with three images yields three rows at
            ' this point; the row_number filter collapses them later.
            Dim JTmp2 As New TJoin(TTipoJoin.Left, "Eco_Articulo_Imagenes", "C", True)
            JTmp2.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("C", "Articulo_Id"))

            ' Payments join by sale, so two payment rows would again double every line.
            Dim JTmp4 As New TJoin(TTipoJoin.Left, "Eco_Venta_Pago", "D", True)
            JTmp4.Where(New TField("A", "Venta_id"), OperadoresFiltros.Igual, New TField("D", "Venta_id"))

            ' Card type hangs off the payment alias D, so it is NULL whenever the sale has no
            ' payment row.
            Dim JTmp5 As New TJoin(TTipoJoin.Left, "Eco_Tipo_Tarjeta", "E", True)
            JTmp5.Where(New TField("D", "Tipo_Id"), OperadoresFiltros.Igual, New TField("E", "Tipo_Id"))

            Dim SelEstados As New TQuery(_Transaccion.Conexion)

            Dim Lst As New List(Of TRegEcoOrden)
            SelEstados.Selected(New TField("A", "Venta_Estado"))
            SelEstados.Selected(New TField("A", "Venta_Fecha"))
            SelEstados.Selected(New TField("A", "Ubicacion_Id"))
            SelEstados.Selected(New TField("A", "Ubicacion_Nombre"))
            SelEstados.Selected(New TField("A", "Ubicacion_Compania"))
            SelEstados.Selected(New TField("A", "Ubicacion_Localidad"))
            SelEstados.Selected(New TField("A", "Ubicacion_Num_Localidad"))
            SelEstados.Selected(New TField("A", "Nivel1_Id"))
            SelEstados.Selected(New TField("A", "Nivel2_Id"))
            SelEstados.Selected(New TField("A", "Nivel3_Id"))
            SelEstados.Selected(New TField("A", "Nivel4_Id"))
            SelEstados.Selected(New TField("A", "Ubicacion_Barrio"))
            SelEstados.Selected(New TField("A", "Ubicacion_Lado"))
            SelEstados.Selected(New TField("A", "Ubicacion_Senas"))
            SelEstados.Selected(New TField("A", "Ubicacion_Observaciones"))
            SelEstados.Selected(New TField("A", "Ubicacion_Codigo_Postal"))
            SelEstados.Selected(New TField("B", "Articulo_Id"))
            SelEstados.Selected(New TField("B", "Articulo_Nombre"))
            SelEstados.Selected(New TField("B", "Venta_Precio"))
            SelEstados.Selected(New TField("B", "Venta_Cantidad"))
            SelEstados.Selected(New TField("B", "Venta_Cantidad_Despacho"))
            SelEstados.Selected(New TField("C", "Imagen_Path"))
            SelEstados.Selected(New TField("D", "Pago_Referencia2"))
            SelEstados.Selected(New TField("D", "Pago_Hash"))
            SelEstados.Selected(New TField("D", "Pago_Monto"))
            SelEstados.Selected(New TField("D", "Forma_Pago_Id"))
            SelEstados.Selected(New TField("A", "Venta_Gasto_Monto"))
            ' The field text smuggles a second select expression: row_number numbers the rows of
            ' each Articulo_Id and names the column id for the outer filter. Ordering by the
            ' partition key itself leaves the choice of which duplicate gets number 1 up to the
            ' database.
            SelEstados.Selected(New TField("E", "Tipo_Nombre, row_number() over (partition by  B.Articulo_Id order by  B.Articulo_Id ) id  "))
            ' Joins are added after the header and in this order because JTmp5's condition refers
            ' to alias D, which JTmp4 must have introduced first.
            SelEstados.From(New TFrom("Eco_Venta_Encabezado", "A", True))
            SelEstados.From(JTmp1)
            SelEstados.From(JTmp4)
            SelEstados.From(JTmp2)
            SelEstados.From(JTmp5)
            ' Header rows are restricted to the given Emp_Id, Suc_Id, Venta_Id and Socio_Id, so a
            ' sale id belonging to another partner yields no rows.
            SelEstados.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
            SelEstados.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pSuc_Id))
            SelEstados.Where(New TField("A", "Venta_Id"), OperadoresFiltros.Igual, New TValue(pVenta_Id))
            SelEstados.Where(New TField("A", "Socio_Id"), OperadoresFiltros.Igual, New TValue(pSocio_Id))

            ' Outer query over the inner result: for example, article 10 with two images gives
            ' inner rows numbered 1 and 2, and only the row with id = 1 is returned.
            Dim SelTmp As New TQuery(_Transaccion.Conexion)
            With SelTmp
                .Selected(New TField("tmp", "Venta_Estado"))
                .Selected(New TField("tmp", "Venta_Fecha"))
                .Selected(New TField("tmp", "Ubicacion_Id"))
                .Selected(New TField("tmp", "Ubicacion_Nombre"))
                .Selected(New TField("tmp", "Ubicacion_Compania"))
                .Selected(New TField("tmp", "Ubicacion_Localidad"))
                .Selected(New TField("tmp", "Ubicacion_Num_Localidad"))
                .Selected(New TField("tmp", "Nivel1_Id"))
                .Selected(New TField("tmp", "Nivel2_Id"))
                .Selected(New TField("tmp", "Nivel3_Id"))
                .Selected(New TField("tmp", "Nivel4_Id"))
                .Selected(New TField("tmp", "Ubicacion_Barrio"))
                .Selected(New TField("tmp", "Ubicacion_Lado"))
                .Selected(New TField("tmp", "Ubicacion_Senas"))
                .Selected(New TField("tmp", "Ubicacion_Observaciones"))
                .Selected(New TField("tmp", "Ubicacion_Codigo_Postal"))
                .Selected(New TField("tmp", "Articulo_Id"))
                .Selected(New TField("tmp", "Articulo_Nombre"))
                .Selected(New TField("tmp", "Venta_Precio"))
                .Selected(New TField("tmp", "Venta_Cantidad"))
                .Selected(New TField("tmp", "Venta_Cantidad_Despacho"))
                .Selected(New TField("tmp", "Imagen_Path"))
                .Selected(New TField("tmp", "Pago_Referencia2"))
                .Selected(New TField("tmp", "Pago_Hash"))
                .Selected(New TField("tmp", "Pago_Monto"))
                .Selected(New TField("tmp", "Forma_Pago_Id"))
                .Selected(New TField("tmp", "Venta_Gasto_Monto"))
                .Selected(New TField("tmp", "Tipo_Nombre"))
                .From(New TFrom(SelEstados, "tmp"))
                .Where(New TField("id"), OperadoresFiltros.Igual, New TValue(1))
            End With

            ' A failed Open and an empty result both end in Nothing rather than an empty list, so
            ' callers must test for Nothing.
            If SelTmp.Open Then
                If (SelTmp.RowCount > 0) Then
                    For Each _Dot As DataRow In SelTmp.Data.Rows
                        Dim regEcoOrden As New TRegEcoOrden

                        regEcoOrden.Estado = _Dot("Venta_Estado")
                        regEcoOrden.FechaCreacion = _Dot("Venta_Fecha")
                        regEcoOrden.Ubicacion_Id = _Dot("Ubicacion_Id")
                        ' Ubicacion_Id and Ubicacion_Direccion_Id are both filled from the same
                        ' column.
                        regEcoOrden.Ubicacion_Direccion_Id = _Dot("Ubicacion_Id")
                        regEcoOrden.Ubicacion_Nombre = _Dot("Ubicacion_Nombre")
                        regEcoOrden.Ubicacion_Compania = _Dot("Ubicacion_Compania")
                        regEcoOrden.Ubicacion_Localidad = _Dot("Ubicacion_Localidad")
                        regEcoOrden.Ubicacion_Num_Localidad = _Dot("Ubicacion_Num_Localidad")
                        regEcoOrden.Nivel1_Id = _Dot("Nivel1_Id")
                        regEcoOrden.Nivel2_Id = _Dot("Nivel2_Id")
                        regEcoOrden.Nivel3_Id = _Dot("Nivel3_Id")
                        regEcoOrden.Nivel4_Id = _Dot("Nivel4_Id")
                        regEcoOrden.Ubicacion_Barrio = _Dot("Ubicacion_Barrio")
                        regEcoOrden.Ubicacion_Lado = _Dot("Ubicacion_Lado")
                        regEcoOrden.Ubicacion_Senas = _Dot("Ubicacion_Senas")
                        regEcoOrden.Ubicacion_Observaciones = _Dot("Ubicacion_Observaciones")
                        regEcoOrden.Ubicacion_Codigo_Postal = _Dot("Ubicacion_Codigo_Postal")
                        regEcoOrden.Articulo_Id = _Dot("Articulo_Id")
                        regEcoOrden.Articulo_Nombre = _Dot("Articulo_Nombre")
                        regEcoOrden.Precio = _Dot("Venta_Precio")
                        regEcoOrden.Cantidad = _Dot("Venta_Cantidad")
                        regEcoOrden.Cantidad_Despacho = _Dot("Venta_Cantidad_Despacho")
                        ' These columns come from left-joined tables and can be NULL; they default
                        ' to Nothing, 0, 0 and String.Empty respectively.
                        regEcoOrden.Articulo_Imagen = IIf(IsDBNull(_Dot("Imagen_Path")) = True, Nothing, _Dot("Imagen_Path"))
                        regEcoOrden.GastoEnvio = _Dot("Venta_Gasto_Monto")
                        regEcoOrden.Total = IIf(IsDBNull(_Dot("Pago_Monto")) = True, 0, _Dot("Pago_Monto"))
                        regEcoOrden.Forma_Pago_Id = IIf(IsDBNull(_Dot("Forma_Pago_Id")) = True, 0, _Dot("Forma_Pago_Id"))
                        regEcoOrden.TipoTarjeta = If(IsDBNull(_Dot("Tipo_Nombre")) = True, String.Empty, _Dot("Tipo_Nombre"))
                        ' Pago_Hash is passed as the decryption IV for that row's reference, and
                        ' only the last four characters are kept, e.g. decrypted text "ABCD1234"
                        ' becomes "1234". The step is skipped when the reference is NULL.
                        If Not IsDBNull(_Dot("Pago_Referencia2")) Then regEcoOrden.NumeroTarjeta = Strings.Right(DesencriptarPL(_Dot("Pago_Referencia2"), _Dot("Pago_Hash")), 4)

                        Lst.Add(regEcoOrden)
                    Next

                Else
                    Lst = Nothing
                End If
            Else
                Lst = Nothing
            End If
            Return Lst

        Catch ex As Exception

            ' Any exception, including a decryption failure on a single row, discards the whole
            ' list: the message goes to Save_Msg and _MsgError, and Nothing is returned.
            Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Lists every sale header of the partner in _Cols (Emp_Id, Suc_Id, Socio_Id) with its payment
    ''' amount, then replaces each stored status code with display text through
    ''' Actualizar_Estados_Orden.
    ''' </summary>
    Public Function Consultar_Ordenes_Historicas_Socio() As List(Of TRegEcoOrden)
        Try

            Dim Lst As New List(Of TRegEcoOrden)

            ' Left join, so a sale with no payment is still listed, and a sale with two payment
            ' rows appears twice.
            Dim JOrdenPago As New TJoin(TTipoJoin.Left, "Eco_Venta_Pago", "B", True)
            JOrdenPago.Where(New TField("A", "Venta_Id"), OperadoresFiltros.Igual, New TField("B", "Venta_Id"))


            Dim SelOrden As New TQuery(_Transaccion.Conexion)
            SelOrden.Selected(New TField("A", "Venta_Id"))
            SelOrden.Selected(New TField("A", "Venta_Fecha"))
            SelOrden.Selected(New TField("A", "Venta_Estado"))
            SelOrden.Selected(New TField("A", "Ubicacion_Nombre"))
            SelOrden.Selected(New TField("A", "Orden_Id"))
            SelOrden.Selected(New TField("B", "Pago_Monto"))
            SelOrden.From(New TFrom("Eco_Venta_Encabezado", "A", True))
            SelOrden.From(JOrdenPago)
            SelOrden.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            SelOrden.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            SelOrden.Where(New TField("A", "Socio_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Socio_Id))

            If SelOrden.Open Then
                If SelOrden.RowCount > 0 Then
                    For Each _Dot As DataRow In SelOrden.Data.Rows
                        Dim regOrden As New TRegEcoOrden

                        regOrden.Venta_Id = _Dot("Venta_Id")
                        regOrden.FechaCreacion = _Dot("Venta_Fecha")
                        regOrden.Estado = _Dot("Venta_Estado")
                        regOrden.Ubicacion_Nombre = _Dot("Ubicacion_Nombre")
                        ' Orden_Id goes into Id, which Actualizar_Estados_Orden inserts after the
                        ' "#" in the status text.
                        regOrden.Id = _Dot("Orden_Id")
                        ' Precio carries the payment amount here, not an item price.
                        regOrden.Precio = _Dot("Pago_Monto")

                        Lst.Add(regOrden)
                    Next
                    ' The records are changed in place; the same list comes back with Estado
                    ' holding text instead of codes.
                    Lst = Actualizar_Estados_Orden(Lst)
                Else
                    ' No matching sales gives Nothing, the same result as a failed Open or an
                    ' exception.
                    Return Nothing
                End If

            Else
                Return Nothing
            End If

            Return Lst

        Catch ex As Exception

            Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Stores a rating on the detail line identified by _Cols.Venta_Id and _Cols.Articulo_Id, then
    ''' adjusts the branch-level totals for that article. For a first rating (pEsNuevo True) the
    ''' count rises by 1 and the sum by pPuntuacion. For a re-rating only the sum changes, by
    ''' pDiferenciaPuntuacuion, which the caller must compute as new minus old score.
    ''' </summary>
    Public Function Clasificar_Articulo_Orden(ByVal pPuntuacion As Integer, _
                                              ByVal pComentario As String, _
                                              ByVal pEsNuevo As Boolean, _
                                              ByVal pDiferenciaPuntuacuion As Integer) As Boolean
        ' The transaction starts before the Try so that the RollBack in the Catch covers both
        ' updates.
        _Transaccion.BeginTransaction()
        Try

            Dim UpdDetalle As New TUpdate(_Transaccion.Conexion)
            With UpdDetalle
                .Table = "Eco_Venta_Detalle"
                .SetValue("Calificacion_Puntuacion", New TValue(pPuntuacion))
                .SetValue("Calificacion_Comentario", New TValue(pComentario))
                ' GETDATE() is passed as a field, not a value, so the date comes from the database
                ' server's clock.
                .SetValue("Calificacion_Fecha", New TField("GETDATE()"))
                .Where(New TField("Venta_id"), OperadoresFiltros.Igual, New TValue(_Cols.Venta_Id))
                .Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))
                If Not .Execute Then
                    ' A failed Execute is turned into an exception, so control goes to the
                    ' rollback instead of continuing to the totals update.
                    Throw New Exception(UpdDetalle.MSG_Error)
                End If
            End With

            Dim UpdEmpSuc As New TUpdate(_Transaccion.Conexion)

            With UpdEmpSuc
                .Table = "Eco_Articulo_x_Sucursal"

                ' Example: a first rating of 4 on totals (sum 10, count 3) gives (14, 4); changing
                ' an old 3 to 5 passes a difference of 2, giving (16, 4) with the count unchanged.
                If pEsNuevo = True Then
                    .SetValue("AXS_Calificacion_Cantidad", New TField("AXS_Calificacion_Cantidad + " & 1))
                    .SetValue("AXS_Calificacion_Puntuacion", New TField("AXS_Calificacion_Puntuacion + " & pPuntuacion))
                Else
                    .SetValue("AXS_Calificacion_Puntuacion", New TField("AXS_Calificacion_Puntuacion + " & pDiferenciaPuntuacuion))
                End If

                ' Col returns _Cols, so this filter uses the same record as the other two.
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Col.Emp_Id))
                .Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                .Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))
                If Not .Execute Then
                    Throw New Exception(UpdEmpSuc.MSG_Error)
                End If
            End With

            ' Commit is reached only after both Execute calls succeed, keeping the line rating and
            ' the branch totals in step.
            _Transaccion.Commit()
            Return True

        Catch ex As Exception

            Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            ' Rolling back here also undoes the detail update when the totals update fails.
            _Transaccion.RollBack()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads the stored score and comment of the sale line given by _Cols.Venta_Id and
    ''' _Cols.Articulo_Id. It returns a filled record when a row exists, a fresh empty record when
    ''' none does, and Nothing only after an exception, so callers can tell "not rated" from
    ''' "failed".
    ''' </summary>
    Public Function Consultar_Puntuacion_Articulo_Orden() As TRegEcoCalificacionArticuloOrden
        Try
            Dim QCalificacion As New TQuery(_Transaccion.Conexion)
            QCalificacion.Selected(New TField("Calificacion_Puntuacion"))
            QCalificacion.Selected(New TField("Calificacion_Comentario"))
            QCalificacion.From(New TFrom("Eco_Venta_Detalle", True))
            QCalificacion.Where(New TField("Venta_id"), OperadoresFiltros.Igual, New TValue(_Cols.Venta_Id))
            QCalificacion.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))
            If QCalificacion.Open Then
                If QCalificacion.RowCount > 0 Then

                    Dim _Tmp As New TRegEcoCalificacionArticuloOrden

                    _Tmp.Articulo = _Cols.Articulo_Id
                    _Tmp.Orden = _Cols.Venta_Id
                    ' Only the first row is read; if the sale held the same article on several
                    ' lines, the others are ignored.
                    _Tmp.Puntuacion = QCalificacion.Data.Rows(0).Item("Calificacion_Puntuacion")
                    _Tmp.Comentario = QCalificacion.Data.Rows(0).Item("Calificacion_Comentario")

                    Return _Tmp
                End If
            End If
            Return New TRegEcoCalificacionArticuloOrden

        Catch ex As Exception

            Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the rounded average score and the rating count of one article in one branch, as a
    ''' two-item list: index 0 is the average, index 1 is the count. It returns Nothing when the
    ''' article has no branch row or the query fails.
    ''' </summary>
    Public Function Consultar_Promedio_Calificacion_Articulo() As List(Of Integer)
        Try

            Dim QEmpSuc As New TQuery(_Transaccion.Conexion)
            ' Sum over count, rounded to whole points. Example: sum 14 and count 3 give 4.667,
            ' rounded to 5. A count of 0 divides by 1 instead, so no division by zero occurs and
            ' the raw sum is returned.
            QEmpSuc.Selected(New TField("ROUND(convert(decimal(18,3), A.AXS_Calificacion_Puntuacion) / case when A.AXS_Calificacion_Cantidad = 0 then 1 else A.AXS_Calificacion_Cantidad end, 0) Total"))
            QEmpSuc.Selected(New TField("A", "AXS_Calificacion_Cantidad"))
            QEmpSuc.From(New TFrom("Eco_Articulo_x_Sucursal", "A", True))
            QEmpSuc.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            QEmpSuc.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            QEmpSuc.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))
            If QEmpSuc.Open Then
                If QEmpSuc.RowCount > 0 Then

                    Dim Lst As New List(Of Integer)

                    ' Insertion order defines the meaning of the indexes, so callers depend on the
                    ' average coming first.
                    Lst.Add(QEmpSuc.Data.Rows(0).Item("Total"))
                    Lst.Add(QEmpSuc.Data.Rows(0).Item("AXS_Calificacion_Cantidad"))
                    Return Lst
                Else
                    Return Nothing
                End If
            Else
                Return Nothing
            End If

        Catch ex As Exception

            Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same average and count as the single-article query, but for every article of the _Cols
    ''' branch, with one TRegEcoArticulo per article.
    ''' </summary>
    Public Function Consultar_Promedio_Calificaciones_Articulos() As List(Of TRegEcoArticulo)
        Try

            Dim QEmpSuc As New TQuery(_Transaccion.Conexion)
            QEmpSuc.Selected(New TField("ROUND(convert(decimal(18,3), A.AXS_Calificacion_Puntuacion) / case when A.AXS_Calificacion_Cantidad = 0 then 1 else A.AXS_Calificacion_Cantidad end, 0) Total"))
            QEmpSuc.Selected(New TField("A", "AXS_Calificacion_Cantidad"))
            QEmpSuc.Selected(New TField("A", "Articulo_Id"))
            QEmpSuc.From(New TFrom("Eco_Articulo_x_Sucursal", "A", True))
            QEmpSuc.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            QEmpSuc.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))

            If QEmpSuc.Open Then
                If QEmpSuc.RowCount > 0 Then

                    Dim Lst As New List(Of TRegEcoArticulo)

                    ' Rows are read late-bound through Cast(Of Object); Calificacion receives the
                    ' rating count and Puntuacion the rounded average.
                    Lst = (From A In QEmpSuc.Data.Rows.Cast(Of Object)() Select New TRegEcoArticulo With {.Articulo_Id = A("Articulo_Id"), .Calificacion = A("AXS_Calificacion_Cantidad"), .Puntuacion = A("Total")}).ToList

                    Return Lst
                Else
                    Return Nothing
                End If
            Else
                Return Nothing
            End If

        Catch ex As Exception

            Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Rebuilds a past sale as a basket for buying again: one record per article with quantity,
    ''' current branch price, active flag, one image, the delivery location and the pickup branch.
    ''' Only the sale id filters the header.
    ''' </summary>
    Public Function Consultar_Orden_Recompra(ByVal pVenta_Id As Long) As List(Of TRegEcoOrden)
        Try

            Dim Lst As New List(Of TRegEcoOrden)

            Dim JDetalle As New TJoin(TTipoJoin.Left, "Eco_Venta_Detalle", "B", True)
            JDetalle.Where(New TField("A", "Venta_Id"), OperadoresFiltros.Igual, New TField("B", "Venta_Id"))

            Dim JImagenes As New TJoin(TTipoJoin.Left, "Eco_Articulo_Imagenes", "C", True)
            JImagenes.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("C", "Articulo_Id"))

            ' The branch row is matched on the sale's own company and branch plus the line's
            ' article, so price and active flag are current values for that branch.
            Dim JEmpSuc As New TJoin(TTipoJoin.Left, "Eco_Articulo_x_Sucursal", "D", True)
            With JEmpSuc
                .Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
                .Where(New TField("D", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
                .Where(New TField("D", "Articulo_Id"), OperadoresFiltros.Igual, New TField("B", "Articulo_Id"))
            End With

            Dim SelTmp As New TQuery(_Transaccion.Conexion)
            With SelTmp
                .Selected(New TField("B", "Articulo_Id"))
                .Selected(New TField("B", "Articulo_Nombre"))
                ' Rows are numbered per article ordered by Imagen_Principal descending, so the
                ' outer filter keeps the image whose Imagen_Principal sorts highest.
                .Selected(New TField("C", "Imagen_Path, row_number() over (partition by B.Articulo_Id order by C.Imagen_Principal desc) id"))
                .Selected(New TField("B", "Venta_Cantidad"))
                .Selected(New TField("D", "AxS_Precio1"))
                .Selected(New TField("D", "AxS_Activo_Venta"))
                .Selected(New TField("A", "Ubicacion_Id"))
                .Selected(New TField("A", "Suc_Id_PUP"))
                .From(New TFrom("Eco_Venta_Encabezado", "A", True))
                .From(JDetalle)
                .From(JImagenes)
                .From(JEmpSuc)
                .Where(New TField("A", "Venta_id"), OperadoresFiltros.Igual, New TValue(pVenta_Id))
            End With

            Dim SelFinal As New TQuery(_Transaccion.Conexion)
            With SelFinal
                .Selected(New TField("tmp", "Articulo_Id"))
                .Selected(New TField("tmp", "Articulo_Nombre"))
                .Selected(New TField("tmp", "Imagen_Path"))
                .Selected(New TField("tmp", "Venta_Cantidad"))
                .Selected(New TField("tmp", "AxS_Precio1"))
                .Selected(New TField("tmp", "AxS_Activo_Venta"))
                .Selected(New TField("tmp", "Ubicacion_Id"))
                .Selected(New TField("tmp", "Suc_Id_PUP"))
                .From(New TFrom(SelTmp, "tmp"))
                .Where(New TField("id"), OperadoresFiltros.Igual, New TValue(1))
            End With

            ' AndAlso reads RowCount only after Open has succeeded; an empty result or a failed
            ' Open both yield Nothing.
            If SelFinal.Open AndAlso SelFinal.RowCount > 0 Then

                For Each _Dot As DataRow In SelFinal.Data.Rows
                    Dim regEcoOrden As New TRegEcoOrden

                    regEcoOrden.Articulo_Id = _Dot("Articulo_Id")
                    regEcoOrden.Articulo_Nombre = _Dot("Articulo_Nombre")
                    regEcoOrden.Articulo_Imagen = IIf(IsDBNull(_Dot("Imagen_Path")) = True, Nothing, _Dot("Imagen_Path"))
                    regEcoOrden.Articulo_Activo = _Dot("AxS_Activo_Venta")
                    regEcoOrden.Cantidad = _Dot("Venta_Cantidad")
                    ' Precio is the current AxS_Precio1 from the branch table, not the price
                    ' recorded on the original sale line.
                    regEcoOrden.Precio = _Dot("AxS_Precio1")
                    regEcoOrden.Ubicacion_Id = _Dot("Ubicacion_Id")
                    ' Suc_Id takes the header's Suc_Id_PUP column, not the sale's Suc_Id.
                    regEcoOrden.Suc_Id = _Dot("Suc_Id_PUP")

                    Lst.Add(regEcoOrden)
                Next

            Else
                Lst = Nothing
            End If

            Return Lst

        Catch ex As Exception

            Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Resets _Cols and reads the first row of the first loaded table; an empty table makes Rows(0)
    ''' throw.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()

        Dim regVenta As DataRow = _Data.Tables(0).Rows(0)

    End Sub

    ''' <summary>
    ''' Returns -1 instead of computing a next identity value.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Return -1
    End Function


#Region "desencriptador de tarjeta de credito"
    ''' <summary>
    ''' Decodes Input from Base64 and decrypts it with TripleDES, using the key decoded from Hash
    ''' and the ASCII bytes of pLlave1 as IV, then reads the plaintext as UTF-8. Exceptions are not
    ''' caught here, so they reach the caller's Catch.
    ''' </summary>
    Public Function DesencriptarPL(ByVal Input As String, ByVal pLlave1 As String) As String
        Dim keyArray As Byte()

        ' The TripleDES block size is 8 bytes, so pLlave1 must be exactly 8 ASCII characters, or
        ' assigning the IV throws a CryptographicException.
        Dim Key1 As Byte() = Encoding.ASCII.GetBytes(pLlave1)

        keyArray = System.Convert.FromBase64String(Hash)
        Dim Buffer As Byte() = System.Convert.FromBase64String(Input)
        Dim tdes As TripleDESCryptoServiceProvider
        tdes = New TripleDESCryptoServiceProvider
        tdes.Key = keyArray
        tdes.IV = Key1
        ' The provider's default CBC mode and PKCS7 padding apply; a wrong key or IV usually fails
        ' the padding check and throws.
        Return System.Text.Encoding.UTF8.GetString( _
                tdes.CreateDecryptor().TransformFinalBlock(Buffer, 0, _
                Buffer.Length))
    End Function
#End Region

    ''' <summary>
    ''' Loads the company parameters for _Cols.Emp_Id once, then replaces each record's status code
    ''' with display text. GU, BO and unknown codes get fixed wording, while the other codes take
    ''' their company-configured text, with each "#" replaced by "#" plus the order Id.
    ''' </summary>
    Private Function Actualizar_Estados_Orden(ByVal pLst As List(Of TRegEcoOrden)) As List(Of TRegEcoOrden)
        Dim ParamEmp As New TEcoParametroEmpresa(_Transaccion.Conexion)
        ParamEmp.Load(_Cols.Emp_Id)

        For Each _Dot As TRegEcoOrden In pLst
            ' Any code not listed here, including a NULL-derived empty one, becomes "En proceso .
            ' . . ".
            Select Case _Dot.Estado
                Case "GU"  'guardada
                    _Dot.Estado = "Almacenada"

                Case "OR"  'orden creada
                    ' Example: Orden_Creada "Orden # creada" with Id 57 becomes "Orden #57
                    ' creada"; text without "#" is used unchanged. Replace affects every "#", not
                    ' just the first.
                    Dim tmp As Integer = getIndexOf(ParamEmp.Param.Orden_Creada, "#")
                    _Dot.Estado = IIf(tmp > -1, ParamEmp.Param.Orden_Creada.Replace("#", "#" & _Dot.Id.ToString), ParamEmp.Param.Orden_Creada)

                Case "TE"
                    Dim tmp As Integer = getIndexOf(ParamEmp.Param.Entregada, "#")
                    _Dot.Estado = IIf(tmp > -1, ParamEmp.Param.Entregada.Replace("#", "#" & _Dot.Id.ToString), ParamEmp.Param.Entregada)

                Case "DE"
                    Dim tmp As Integer = getIndexOf(ParamEmp.Param.Picking_List, "#")
                    _Dot.Estado = IIf(tmp > -1, ParamEmp.Param.Picking_List.Replace("#", "#" & _Dot.Id.ToString), ParamEmp.Param.Picking_List)

                Case "RU"  'En ruta
                    Dim tmp As Integer = getIndexOf(ParamEmp.Param.En_Ruta, "#")
                    _Dot.Estado = IIf(tmp > -1, ParamEmp.Param.En_Ruta.Replace("#", "#" & _Dot.Id.ToString), ParamEmp.Param.En_Ruta)

                Case "FA"  'facturada
                    Dim tmp As Integer = getIndexOf(ParamEmp.Param.Facturada, "#")
                    _Dot.Estado = IIf(tmp > -1, ParamEmp.Param.Facturada.Replace("#", "#" & _Dot.Id.ToString), ParamEmp.Param.Facturada)

                Case "BO"
                    _Dot.Estado = "Rechazada"

                Case Else
                    _Dot.Estado = "En proceso . . . "
            End Select
        Next
        Return pLst
    End Function

    ''' <summary>
    ''' Returns the position of the first match or -1 when absent; a Nothing pString throws
    ''' NullReferenceException, which ends in the Catch of Consultar_Ordenes_Historicas_Socio.
    ''' </summary>
    Private Function getIndexOf(ByVal pString As String, ByVal pFind As String) As Integer
        Return pString.IndexOf(pFind)
    End Function

End Class

' Manages sponsor coupon promotions in Promocion_Patrocinador_Cupon and works out which coupons a
' sale earns. Insert, Modify, Remove and ListKey move one record between the table and the shared
' _Cols register, and ListKey passes the fetched row through _Data into Record_Load.
' Obtener_Cupones_Promocion_Patrocinador takes the promotions valid now for a company and branch,
' filters them by commercial brand, client type and wallet card, then prices each through
' Obtener_Cupones_x_Monto, Obtener_Cupones_x_Patrocinadores or both, according to its coupon
' policy. Obtener_Datos_Cupon looks up an issued coupon number with its redeemable articles, price
' and tax, and leaves those rows in _Data. Apart from GetNext_Identity, which raises query errors,
' the query methods catch failures, log them through Save_Msg and return False or Nothing; most
' also copy the message into _MsgError.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES
Imports System.Text.RegularExpressions

Public Class TPromocionPatrocinadorCupon
    Inherits TManagerTable

    ''' <summary>
    ''' Current record shared by all CRUD methods. Insert, Modify and Remove read their values from
    ''' it, while ListKey fills it through Record_Load and Insert writes the new id back into it.
    ''' </summary>
    Private _Cols As TRegPromocionPatrocinadorCupon

    ''' <summary>
    ''' Hands the connection to the base manager and starts with an empty register, so Col can be
    ''' filled before the first Insert or Modify.
    ''' </summary>
    Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
        _Cols = New TRegPromocionPatrocinadorCupon()
    End Sub

    ''' <summary>
    ''' Exposes the register itself rather than a copy, so callers set fields on it before Insert or
    ''' Modify and read fields from it after ListKey. Assigning a new object replaces what every
    ''' later call uses.
    ''' </summary>
    Public Property Col() As TRegPromocionPatrocinadorCupon
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegPromocionPatrocinadorCupon)
            _Cols = value
        End Set
    End Property

    ''' <summary>
    ''' Adds a row built from every _Cols value and then stores the id the database generated in
    ''' _Cols.Promocion_Id. Returns True only when the insert and the id read both succeed.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            ' Builds the statement on the transaction's connection, the same connection the
            ' @@IDENTITY read below uses.
            Dim Insertar As New TInsert(_Transaccion.Conexion())

            Insertar.Table = "Promocion_Patrocinador_Cupon"
            ' Promocion_Patrocinador_Cupon_Id is not among the inserted columns, so the row's id
            ' is generated by the database and only becomes known through the read after Execute.
            Insertar.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            Insertar.Into("Promocion_Nombre", New TValue(_Cols.Nombre))
            Insertar.Into("Promocion_Monto_Cupon", New TValue(_Cols.Monto_Cupon))
            Insertar.Into("Promocion_Monto_Genera_Cupon", New TValue(_Cols.Monto_Genera_Cupon))
            Insertar.Into("Promocion_Politica_Cupon", New TValue(_Cols.Politica_Cupon))
            Insertar.Into("Promocion_Fecha_Inicio", New TValue(_Cols.Fecha_Inicio))
            Insertar.Into("Promocion_Fecha_Final", New TValue(_Cols.Fecha_Final))
            Insertar.Into("Promocion_Hora_Inicio", New TValue(_Cols.Hora_Inicio))
            Insertar.Into("Promocion_Hora_Final", New TValue(_Cols.Hora_Final))
            Insertar.Into("Promocion_Fecha_Limite", New TValue(_Cols.Fecha_Limite_Uso))
            Insertar.Into("Promocion_Dia1", New TValue(_Cols.Dia1))
            Insertar.Into("Promocion_Dia2", New TValue(_Cols.Dia2))
            Insertar.Into("Promocion_Dia3", New TValue(_Cols.Dia3))
            Insertar.Into("Promocion_Dia4", New TValue(_Cols.Dia4))
            Insertar.Into("Promocion_Dia5", New TValue(_Cols.Dia5))
            Insertar.Into("Promocion_Dia6", New TValue(_Cols.Dia6))
            Insertar.Into("Promocion_Dia7", New TValue(_Cols.Dia7))
            Insertar.Into("Promocion_Aplica_Venta_Monedero", New TValue(_Cols.Aplica_Venta_Monedero))
            Insertar.Into("Promocion_Aplica_Tipo_Cliente", New TValue(_Cols.Aplica_Tipo_Cliente))
            Insertar.Into("Promocion_Aplica_Marca_Comercial", New TValue(_Cols.Aplica_Marca_Comercial))
            Insertar.Into("Promocion_Acumula_Monedero_Redimir_Cupon", New TValue(_Cols.Acumula_Monedero_Redimir_Cupon))
            Insertar.Into("Promocion_Monedero_Multiplica_Cupon", New TValue(_Cols.Monedero_Multiplica_Cupon))
            Insertar.Into("Promocion_Factor_Multiplicador_Monedero", New TValue(_Cols.Factor_Multiplica_Monedero))
            Insertar.Into("Promocion_Activa", New TValue(_Cols.Activa))
            ' The update stamp comes from the application machine's clock (Now), not from the
            ' database server.
            Insertar.Into("Promocion_Fec_Actualizacion", New TValue(Now))

            If Insertar.Execute Then
                ' @@IDENTITY gives the last identity value this connection generated. It must
                ' run after Execute, on the same connection.
                Dim selectCmd As New TQuery(_Transaccion.Conexion()) 'Toma el ID 
                selectCmd.Selected(New TField("@@IDENTITY"))
                ' If this read fails, Insert returns False.
                If selectCmd.Open Then
                    ' Writing the id back lets Modify or Remove on this same instance target the
                    ' row just created. CInt turns the numeric @@IDENTITY value into the Integer
                    ' id.
                    _Cols.Promocion_Id = CInt(selectCmd.Data.Rows(0)(0))
                Else
                    ' Raising here sends the query's message to the catch block, which logs it and
                    ' makes Insert return False, even though the row itself is already inserted.
                    Throw New Exception(selectCmd.MSG_Error)
                End If

                Return True
            Else
                ' A failed insert takes the same route as any other error: the message is logged
                ' under "Insert" and copied into _MsgError.
                Throw New Exception(Insertar.MSG_Error)
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Insert")
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Overwrites every editable column of the row whose id is in _Cols.Promocion_Id. Emp_Id is
    ''' neither changed nor used as a filter, so the company of an existing row stays as it is.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim Update As New TUpdate(_Transaccion.Conexion())

            Update.Table = "Promocion_Patrocinador_Cupon"
            Update.SetValue("Promocion_Nombre", New TValue(_Cols.Nombre))
            Update.SetValue("Promocion_Monto_Cupon", New TValue(_Cols.Monto_Cupon))
            Update.SetValue("Promocion_Monto_Genera_Cupon", New TValue(_Cols.Monto_Genera_Cupon))
            Update.SetValue("Promocion_Politica_Cupon", New TValue(_Cols.Politica_Cupon))
            Update.SetValue("Promocion_Fecha_Inicio", New TValue(_Cols.Fecha_Inicio))
            Update.SetValue("Promocion_Fecha_Final", New TValue(_Cols.Fecha_Final))
            Update.SetValue("Promocion_Hora_Inicio", New TValue(_Cols.Hora_Inicio))
            Update.SetValue("Promocion_Hora_Final", New TValue(_Cols.Hora_Final))
            Update.SetValue("Promocion_Fecha_Limite", New TValue(_Cols.Fecha_Limite_Uso))
            Update.SetValue("Promocion_Dia1", New TValue(_Cols.Dia1))
            Update.SetValue("Promocion_Dia2", New TValue(_Cols.Dia2))
            Update.SetValue("Promocion_Dia3", New TValue(_Cols.Dia3))
            Update.SetValue("Promocion_Dia4", New TValue(_Cols.Dia4))
            Update.SetValue("Promocion_Dia5", New TValue(_Cols.Dia5))
            Update.SetValue("Promocion_Dia6", New TValue(_Cols.Dia6))
            Update.SetValue("Promocion_Dia7", New TValue(_Cols.Dia7))
            Update.SetValue("Promocion_Aplica_Venta_Monedero", New TValue(_Cols.Aplica_Venta_Monedero))
            Update.SetValue("Promocion_Aplica_Tipo_Cliente", New TValue(_Cols.Aplica_Tipo_Cliente))
            Update.SetValue("Promocion_Aplica_Marca_Comercial", New TValue(_Cols.Aplica_Marca_Comercial))
            Update.SetValue("Promocion_Acumula_Monedero_Redimir_Cupon", New TValue(_Cols.Acumula_Monedero_Redimir_Cupon))
            Update.SetValue("Promocion_Monedero_Multiplica_Cupon", New TValue(_Cols.Monedero_Multiplica_Cupon))
            Update.SetValue("Promocion_Factor_Multiplicador_Monedero", New TValue(_Cols.Factor_Multiplica_Monedero))
            Update.SetValue("Promocion_Activa", New TValue(_Cols.Activa))
            ' Each successful Modify refreshes the stamp with the application clock, the same way
            ' Insert does.
            Update.SetValue("Promocion_Fec_Actualizacion", New TValue(Now))
            ' The WHERE clause uses only the id. If _Cols.Promocion_Id matches no row, Execute can
            ' still succeed, and Modify then returns True.
            Update.Where(New TField("Promocion_Patrocinador_Cupon_Id"), OperadoresFiltros.igual, New TValue(_Cols.Promocion_Id))

            If Not Update.Execute Then
                Throw New Exception(Update.MSG_Error)
            End If

            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Modify")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes the row that matches both the company and the id in _Cols. Failures from Execute are
    ''' logged directly, while thrown exceptions are logged with their Source as the tag.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim Borrar As New TDelete(_Transaccion.Conexion())

            Borrar.Table = "Promocion_Patrocinador_Cupon"
            ' The company and id conditions are both added to the same DELETE, so a row of the
            ' same id under another Emp_Id is not touched.
            Borrar.Where(New TField("Emp_Id"), OperadoresFiltros.igual, New TValue(_Cols.Emp_Id))
            Borrar.Where(New TField("Promocion_Patrocinador_Cupon_Id"), OperadoresFiltros.igual, New TValue(_Cols.Promocion_Id))

            If Borrar.Execute Then
                Return True
            Else
                ' A False result from Execute does not raise, so this branch logs and sets
                ' _MsgError itself before returning False.
                Save_Msg(Me, Borrar.MSG_Error, "Remove")
                _MsgError = Borrar.MSG_Error
                Return False
            End If

        Catch ex As Exception
            ' Exceptions are tagged with ex.Source instead of the method name, so the log entry
            ' shows where the exception came from.
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Loads one promotion by _Cols.Promocion_Id into _Data and then into _Cols. When no row is
    ''' found it returns False, sets _Eof and resets the register.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim Query As New TQuery(_Transaccion.Conexion())

            Query.Selected(New TField("A", "Promocion_Patrocinador_Cupon_Id"))
            Query.Selected(New TField("A", "Emp_Id"))
            Query.Selected(New TField("A", "Promocion_Nombre"))
            Query.Selected(New TField("A", "Promocion_Monto_Cupon"))
            Query.Selected(New TField("A", "Promocion_Monto_Genera_Cupon"))
            Query.Selected(New TField("A", "Promocion_Politica_Cupon"))
            Query.Selected(New TField("A", "Promocion_Fecha_Inicio"))
            Query.Selected(New TField("A", "Promocion_Fecha_Final"))
            Query.Selected(New TField("A", "Promocion_Hora_Inicio"))
            Query.Selected(New TField("A", "Promocion_Hora_Final"))
            Query.Selected(New TField("A", "Promocion_Fecha_Limite"))
            Query.Selected(New TField("A", "Promocion_Dia1"))
            Query.Selected(New TField("A", "Promocion_Dia2"))
            Query.Selected(New TField("A", "Promocion_Dia3"))
            Query.Selected(New TField("A", "Promocion_Dia4"))
            Query.Selected(New TField("A", "Promocion_Dia5"))
            Query.Selected(New TField("A", "Promocion_Dia6"))
            Query.Selected(New TField("A", "Promocion_Dia7"))
            Query.Selected(New TField("A", "Promocion_Aplica_Venta_Monedero"))
            Query.Selected(New TField("A", "Promocion_Aplica_Tipo_Cliente"))
            Query.Selected(New TField("A", "Promocion_Aplica_Marca_Comercial"))
            Query.Selected(New TField("A", "Promocion_Acumula_Monedero_Redimir_Cupon"))
            Query.Selected(New TField("A", "Promocion_Monedero_Multiplica_Cupon"))
            Query.Selected(New TField("A", "Promocion_Factor_Multiplicador_Monedero"))
            Query.Selected(New TField("A", "Promocion_Activa"))
            Query.From(New TFrom("Promocion_Patrocinador_Cupon", "A", True))
            ' Only the id filters the read, and Emp_Id is not used here, unlike in Remove and
            ' Lista.
            Query.Where(New TField("Promocion_Patrocinador_Cupon_Id"), OperadoresFiltros.igual, New TValue(_Cols.Promocion_Id))

            If Query.Open Then

                ' The order matters: Clear empties _Data before the new table is added, because
                ' Record_Load reads Tables(0). Without the Clear an older table could stay first.
                If Query.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    _Data.Tables.Add(Query.Data)
                    Record_Load()
                    Return True
                Else
                    ' "No rows" is reported as False with a message but is not logged. This lets
                    ' callers tell it apart from a query failure through _Eof.
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If

            Else
                Save_Msg(Me, Query.MSG_Error, "ListKey")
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
    ''' Returns True without reading anything, so _Data and _Cols keep whatever they held before.
    ''' Filtered listing goes through Lista instead.
    ''' </summary>
    Public Overrides Function List(ByVal pParam As ParamFilter) As Boolean
        Try
            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "List")
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Returns a light list of one company's promotions, with only id, name, start and end date
    ''' filled, ordered by name. Returns an empty list when nothing matches and Nothing when the
    ''' query fails.
    ''' </summary>
    Public Function Lista(ByVal Param As ParamFilter) As List(Of TRegPromocionPatrocinadorCupon)

        Try
            Dim Query As New TQuery(_Transaccion.Conexion)
            Dim ListaRegistros As New List(Of TRegPromocionPatrocinadorCupon)

            Query.Selected(New TField("A", "Promocion_Patrocinador_Cupon_Id", "Id"))
            Query.Selected(New TField("A", "Promocion_Nombre", "Nombre"))
            Query.Selected(New TField("A", "Promocion_Fecha_Inicio", "Inicia"))
            Query.Selected(New TField("A", "Promocion_Fecha_Final", "Finaliza"))
            Query.From(New TFrom("Promocion_Patrocinador_Cupon", "A", True))
            ' The company filter is always applied. The name or id filter below is added on top of
            ' it, and any other TipoFiltro value lists every promotion of the company.
            Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.igual, New TValue(Param.Empresa))

            If Param.TipoFiltro = TParam.Nombre Then
                ' Name searches use the query layer's Parecido operator with a TConjunto value,
                ' whereas id searches compare for equality.
                Query.Where(New TField("A", "Promocion_Nombre"), OperadoresFiltros.Parecido, New TConjunto(Param.Nombre))

            ElseIf Param.TipoFiltro = TParam.Id Then
                Query.Where(New TField("A", "Promocion_Patrocinador_Cupon_Id"), OperadoresFiltros.igual, New TValue(Param.Id))

            End If


            Query.OrdenBy(New TField("A", "Promocion_Nombre"), TipoOrden.Ascendente)

            If Query.Open Then

                ' The lambda reads the column aliases set in Selected ("Id", "Nombre", "Inicia",
                ' "Finaliza"), so renaming an alias above requires the same change here.
                ListaRegistros = Query.Data.Rows.Cast(Of Object)().Select(Function(A) _
                           New TRegPromocionPatrocinadorCupon _
                                    With {
                                        .Promocion_Id = A("Id"),
                                        .Nombre = A("Nombre"),
                                        .Fecha_Inicio = A("Inicia"),
                                        .Fecha_Final = A("Finaliza")
                                         }).ToList()


            Else
                ' The thrown message is caught below, so the caller gets Nothing instead of the
                ' empty list that a successful query with no rows returns.
                Throw New Exception(Query.MSG_Error)

            End If

            Return ListaRegistros
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Lists the coupons a sale earns. Promotions valid now for the company and branch are checked
    ''' one by one against brand, client type and wallet conditions, and each one that passes is
    ''' priced by its Politica_Cupon. The result holds zero, one or two TRegCuponesxPromocion
    ''' entries per promotion; it is empty when no promotion applies and Nothing when an exception
    ''' escapes.
    ''' </summary>
    Public Function Obtener_Cupones_Promocion_Patrocinador(ByVal pParam As ParamFilter) As List(Of TRegCuponesxPromocion)
        ' The list is created before the Try. If the lookup of active promotions returns Nothing
        ' or an empty list, the empty list is returned rather than Nothing.
        Dim ClsCuponesxPromocion As New List(Of TRegCuponesxPromocion)

        Try
            Dim ClsListadoPromocionesPatrocinador As New List(Of TRegPromocionPatrocinadorCupon)
            ClsListadoPromocionesPatrocinador = Lista_Promociones_Activas(pParam)

            If Not IsNothing(ClsListadoPromocionesPatrocinador) Then

                If ClsListadoPromocionesPatrocinador.Count > 0 Then

                    Dim ClsPromocionPatrocinador As New TRegPromocionPatrocinadorCupon
                    ' One flag carries the outcome of all condition checks for the current
                    ' promotion. Each check can only turn it False, and it is set back to True at
                    ' the end of every pass.
                    Dim ClsCondicionesSuperadas As Boolean = True

                    For Each ClsPromocionPatrocinador In ClsListadoPromocionesPatrocinador

                        ' Brand rules are checked only when the sale says it uses commercial
                        ' brands. Otherwise a promotion flagged Aplica_Marca_Comercial passes this
                        ' stage without any brand lookup.
                        If pParam.Utiliza_Marcas_Comerciales Then
                            If ClsPromocionPatrocinador.Aplica_Marca_Comercial Then
                                Dim ClsListadoMarcasComerciales As List(Of TRegPromocionPatrocinadorCuponMarcaComercial)
                                ClsListadoMarcasComerciales = Lista_Marca_Comercial_x_Promocion(ClsPromocionPatrocinador.Promocion_Id)

                                If Not IsNothing(ClsListadoMarcasComerciales) Then

                                    ' A promotion that requires brands but has none configured
                                    ' rejects every sale, and a failed lookup (Nothing) also
                                    ' rejects it.
                                    If ClsListadoMarcasComerciales.Count = 0 Then
                                        ClsCondicionesSuperadas = False
                                    Else
                                        ' The sale's pParam.Marca must equal one of the
                                        ' promotion's configured brands. For example, with brands
                                        ' 3 and 7 configured, Marca 7 passes and Marca 5 fails.
                                        Dim ClsMarcaComercial = (From A In ClsListadoMarcasComerciales Where A.Marca_Comercial = pParam.Marca Select A).FirstOrDefault()

                                        If IsNothing(ClsMarcaComercial) Then
                                            ClsCondicionesSuperadas = False
                                        End If
                                    End If
                                Else
                                    ClsCondicionesSuperadas = False
                                End If
                            End If
                        End If

                        If ClsCondicionesSuperadas Then
                            ' The client type check works like the brand check, except that it
                            ' does not depend on any flag on pParam: an empty list, a failed
                            ' lookup or a client type not in the list all reject the promotion.
                            If ClsPromocionPatrocinador.Aplica_Tipo_Cliente Then
                                Dim ClsListadoTiposClientes As List(Of TRegPromocionPatrocinadorCuponTipoCliente)
                                ClsListadoTiposClientes = Lista_Tipo_Cliente_x_Promocion(ClsPromocionPatrocinador.Promocion_Id)

                                If Not IsNothing(ClsListadoTiposClientes) Then

                                    If ClsListadoTiposClientes.Count = 0 Then
                                        ClsCondicionesSuperadas = False
                                    Else
                                        Dim ClsTipoCliente = (From A In ClsListadoTiposClientes Where A.Tipo_Cliente = pParam.TipoCliente Select A).FirstOrDefault()

                                        If IsNothing(ClsTipoCliente) Then
                                            ClsCondicionesSuperadas = False
                                        End If
                                    End If
                                Else
                                    ClsCondicionesSuperadas = False
                                End If
                            End If

                            If ClsCondicionesSuperadas Then

                                ' Wallet promotions need a wallet card on the sale. A null or
                                ' empty MonederoTarj_Id rejects the promotion, while any non-empty
                                ' value passes.
                                If ClsPromocionPatrocinador.Aplica_Venta_Monedero Then
                                    If String.IsNullOrEmpty(pParam.MonederoTarj_Id) Then
                                        ClsCondicionesSuperadas = False
                                    End If
                                End If

                                If ClsCondicionesSuperadas Then

                                    ' Politica_Cupon values other than 1 to 4 match no Case, so
                                    ' such a promotion adds nothing even after passing every
                                    ' condition.
                                    Select Case ClsPromocionPatrocinador.Politica_Cupon
                                        Case 1 'Según monto de lo consumido en la factura
                                            Dim ClsCuponPorMonto As New TRegCuponesxPromocion
                                            ' The record is added only when
                                            ' Obtener_Cupones_x_Monto returns True, which means
                                            ' the invoice reached the threshold and the record was
                                            ' filled.
                                            If Obtener_Cupones_x_Monto(ClsCuponPorMonto, ClsPromocionPatrocinador, pParam.Monto_Factura) Then
                                                ClsCuponesxPromocion.Add(ClsCuponPorMonto)
                                            End If
                                        Case 2 'Según cupones asignados a patrocinadores
                                            Dim ClsCuponPorPatrocinador As New TRegCuponesxPromocion
                                            If Obtener_Cupones_x_Patrocinadores(ClsCuponPorPatrocinador, ClsPromocionPatrocinador, pParam.Articulos) Then
                                                ClsCuponesxPromocion.Add(ClsCuponPorPatrocinador)
                                            End If
                                        Case 3 'Es excluyente
                                            Dim ClsCuponXMonto As New TRegCuponesxPromocion
                                            Dim ClsCuponXPatrocinadores As New TRegCuponesxPromocion

                                            ' Policy 3 is all or nothing. Both calculations must
                                            ' succeed before either record is added, so an invoice
                                            ' above the threshold with no sponsored articles adds
                                            ' nothing for this promotion.
                                            If Obtener_Cupones_x_Monto(ClsCuponXMonto, ClsPromocionPatrocinador, pParam.Monto_Factura) Then
                                                If Obtener_Cupones_x_Patrocinadores(ClsCuponXPatrocinadores, ClsPromocionPatrocinador, pParam.Articulos) Then
                                                    ClsCuponesxPromocion.Add(ClsCuponXMonto)
                                                    ClsCuponesxPromocion.Add(ClsCuponXPatrocinadores)
                                                End If
                                            End If

                                        Case 4 'No es excluyente
                                            Dim ClsCuponXMonto As New TRegCuponesxPromocion
                                            Dim ClsCuponXPatrocinadores As New TRegCuponesxPromocion

                                            ' Policy 4 evaluates the two calculations
                                            ' independently, so a sale can receive the amount
                                            ' coupon, the sponsor coupon, both, or neither.
                                            If Obtener_Cupones_x_Monto(ClsCuponXMonto, ClsPromocionPatrocinador, pParam.Monto_Factura) Then
                                                ClsCuponesxPromocion.Add(ClsCuponXMonto)
                                            End If

                                            If Obtener_Cupones_x_Patrocinadores(ClsCuponXPatrocinadores, ClsPromocionPatrocinador, pParam.Articulos) Then
                                                ClsCuponesxPromocion.Add(ClsCuponXPatrocinadores)
                                            End If

                                    End Select


                                End If


                            End If
                        End If

                        ' Without this reset, a rejection in one pass would carry over and reject
                        ' every later promotion in the list.
                        ClsCondicionesSuperadas = True

                    Next
                End If


            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Obtener_Cupones_Promocion_Patrocinador")
            _MsgError = ex.Message
            ' Any exception discards the partial list, so callers never get the coupons computed
            ' before the failure.
            ClsCuponesxPromocion = Nothing
        End Try

        Return ClsCuponesxPromocion
    End Function

    ''' <summary>
    ''' Returns the id and image path of each promotion that passes the same validity, weekday,
    ''' active and branch filters as Lista_Promociones_Activas. Only promotions that have a format
    ''' row are included.
    ''' </summary>
    Public Function Lista_Promociones_Activas_con_Imagen(ByVal pParam As ParamFilter) As List(Of TRegImagenxPromocion)

        Dim ClsImagenesxPromocion As New List(Of TRegImagenxPromocion)

        Try
            ' Inner join with the branch table: a promotion with no branch assignment never
            ' appears, and the filter on Suc_Id below keeps only the requested branch.
            Dim ClsJoinPromocionxSucursal = New TJoin(TTipoJoin.Inner, "Promocion_Patrocinador_Cupon_Sucursal", "PPCS")
            ClsJoinPromocionxSucursal.Where(New TField("PPC", "Promocion_Patrocinador_Cupon_Id"), OperadoresFiltros.igual, New TField("PPCS", "Promocion_Patrocinador_Cupon_Id"))

            ' Inner join with the format table, so a promotion without a format row is left out,
            ' and one with several format rows yields several entries.
            Dim ClsJoinImagenxPromocion = New TJoin(TTipoJoin.Inner, "Promocion_Patrocinador_Cupon_Formato", "PPCF")
            ClsJoinImagenxPromocion.Where(New TField("PPC", "Promocion_Patrocinador_Cupon_Id"), OperadoresFiltros.igual, New TField("PPCF", "Promocion_Patrocinador_Cupon_Id"))

            Dim ClsPromociones As New TQuery(_Transaccion.Conexion)
            ClsPromociones.Selected(New TField("PPC", "Promocion_Patrocinador_Cupon_Id"))
            ClsPromociones.Selected(New TField("PPCF", "Cupon_Imagen_Path"))

            ClsPromociones.From(New TFrom("Promocion_Patrocinador_Cupon", "PPC", True))
            ClsPromociones.From(ClsJoinPromocionxSucursal)
            ClsPromociones.From(ClsJoinImagenxPromocion)

            ClsPromociones.Where(New TField("PPC", "Emp_Id"), OperadoresFiltros.igual, New TValue(pParam.Empresa))
            ' Style 120 cut to Varchar(10) gives the server's current date as yyyy-mm-dd. The
            ' promotion is kept when today's date lies within its start and final dates, both ends
            ' included.
            ClsPromociones.Where(New TField("PPC", "Promocion_Fecha_Inicio"), OperadoresFiltros.MenorOIgual, New TField("", "Convert(Varchar(10), GetDate(), 120)"))
            ClsPromociones.Where(New TField("PPC", "Promocion_Fecha_Final"), OperadoresFiltros.MayorOIgual, New TField("", "Convert(Varchar(10), GetDate(), 120)"))
            ' Style 108 gives the server time as hh:mi:ss, and both bounds are inclusive, so
            ' 14:30:00 passes a 09:00:00 to 18:00:00 window. Because both bounds apply on the same
            ' day, a window whose start is later than its end, such as 22:00:00 to 02:00:00,
            ' matches no time.
            ClsPromociones.Where(New TField("PPC", "Promocion_Hora_Inicio"), OperadoresFiltros.MenorOIgual, New TField("", "Convert(Varchar(10), GetDate(), 108)"))
            ClsPromociones.Where(New TField("PPC", "Promocion_Hora_Final"), OperadoresFiltros.MayorOIgual, New TField("", "Convert(Varchar(10), GetDate(), 108)"))

            ' The weekday comes from the application clock, Monday mapping to Dia1 through Sunday
            ' to Dia7. Every DayOfWeek value has a Case, so exactly one day filter is always
            ' added.
            Select Case Now.DayOfWeek
                Case DayOfWeek.Monday
                    ClsPromociones.Where(New TField("PPC", "Promocion_Dia1"), OperadoresFiltros.igual, New TValue(1))
                Case DayOfWeek.Tuesday
                    ClsPromociones.Where(New TField("PPC", "Promocion_Dia2"), OperadoresFiltros.igual, New TValue(1))
                Case DayOfWeek.Wednesday
                    ClsPromociones.Where(New TField("PPC", "Promocion_Dia3"), OperadoresFiltros.igual, New TValue(1))
                Case DayOfWeek.Thursday
                    ClsPromociones.Where(New TField("PPC", "Promocion_Dia4"), OperadoresFiltros.igual, New TValue(1))
                Case DayOfWeek.Friday
                    ClsPromociones.Where(New TField("PPC", "Promocion_Dia5"), OperadoresFiltros.igual, New TValue(1))
                Case DayOfWeek.Saturday
                    ClsPromociones.Where(New TField("PPC", "Promocion_Dia6"), OperadoresFiltros.igual, New TValue(1))
                Case DayOfWeek.Sunday
                    ClsPromociones.Where(New TField("PPC", "Promocion_Dia7"), OperadoresFiltros.igual, New TValue(1))
            End Select

            ClsPromociones.Where(New TField("PPC", "Promocion_Activa"), OperadoresFiltros.igual, New TValue(1))
            ClsPromociones.Where(New TField("PPCS", "Suc_Id"), OperadoresFiltros.igual, New TValue(pParam.Sucursal))

            ClsPromociones.OrdenBy(New TField("PPC", "Promocion_Nombre"), TipoOrden.Ascendente)

            If ClsPromociones.Open Then

                ' Each result row maps to one record, and the id and path are read without DBNull
                ' checks.
                ClsImagenesxPromocion = ClsPromociones.Data.Rows.Cast(Of Object)().Select(Function(D) _
                                                      New TRegImagenxPromocion _
                                                        With {
                                                               .Promocion_Id = D("Promocion_Patrocinador_Cupon_Id"),
                                                               .Cupon_Imagen_Path = D("Cupon_Imagen_Path")
                                                             }).ToList()
            Else
                Throw New Exception(ClsPromociones.MSG_Error)
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Lista_Promociones_Activas_con_Imagen")
            _MsgError = ex.Message
            ClsImagenesxPromocion = Nothing
        End Try

        Return ClsImagenesxPromocion

    End Function

    ''' <summary>
    ''' Loads the data of an issued coupon number into _Data. There is one row per redeemable
    ''' article, carrying the article's price from the column named by pPrecio, its total sale tax
    ''' unless the client is exempt, and the promotion's brand ids. Returns False when nothing is
    ''' found or on any error.
    ''' </summary>
    Public Function Obtener_Datos_Cupon(ByVal pCupon As String, ByVal pPrecio As String, ByVal pCliente_Id As Integer, ByVal pTipoCliente_Id As Integer) As Boolean

        Try
            ' pPrecio is used as a raw column name in both SELECT and GROUP BY, so only
            ' identifier-shaped names such as Precio_1 are accepted. A name containing spaces,
            ' dots or brackets raises at this point.
            If pPrecio Is Nothing OrElse Not Regex.IsMatch(pPrecio, "^[A-Za-z_][A-Za-z0-9_]*$") Then
                Throw New Exception("Obtener_Datos_Cupon: columna de precio no válida")
            End If

            ' The promotion id is the part before the first '-' with its leading zeros removed;
            ' for example "00012-A" gives "00012", then "12", then 12. A null number, a first part
            ' of only zeros (which leaves an empty string) or a non-numeric first part makes CInt
            ' or Split raise, and the method returns False.
            Dim PromocionId = CInt(pCupon.Split(CChar("-")).GetValue(0).ToString().TrimStart("0"c))

            ' Every join hangs off FDPPC, the invoice coupon row, which ties the coupon number to
            ' its promotion, company and branch.
            Dim ClsJoinFacturaDetallexPromocionPatrocinador = New TJoin(TTipoJoin.Inner, "Promocion_Patrocinador_Cupon", "PPC")
            ClsJoinFacturaDetallexPromocionPatrocinador.Where(New TField("FDPPC", "Promocion_Patrocinador_Cupon_Id"), OperadoresFiltros.igual, New TField("PPC", "Promocion_Patrocinador_Cupon_Id"))

            Dim ClsJoinPromocionxSucursal = New TJoin(TTipoJoin.Inner, "Promocion_Patrocinador_Cupon_Sucursal", "PPCS")
            ClsJoinPromocionxSucursal.Where(New TField("FDPPC", "Promocion_Patrocinador_Cupon_Id"), OperadoresFiltros.igual, New TField("PPCS", "Promocion_Patrocinador_Cupon_Id"))
            ' The coupon's promotion must still be assigned to the branch where it was issued, or
            ' no row comes back.
            ClsJoinPromocionxSucursal.Where(New TField("FDPPC", "Suc_Id"), OperadoresFiltros.igual, New TField("PPCS", "Suc_Id"))

            Dim ClsJoinPromocionxArticulo = New TJoin(TTipoJoin.Inner, "Promocion_Patrocinador_Cupon_Articulo_Canje", "PPCAC")
            ClsJoinPromocionxArticulo.Where(New TField("FDPPC", "Promocion_Patrocinador_Cupon_Id"), OperadoresFiltros.igual, New TField("PPCAC", "Promocion_Patrocinador_Cupon_Id"))

            ' Redeemable articles are joined to the article master by company and id, and then to
            ' the article's data in the coupon's branch, where the price column lives.
            Dim ClsJoinArticulos = New TJoin(TTipoJoin.Inner, "Articulo", "A")
            ClsJoinArticulos.Where(New TField("FDPPC", "Emp_Id"), OperadoresFiltros.igual, New TField("A", "Emp_Id"))
            ClsJoinArticulos.Where(New TField("PPCAC", "Articulo_Id"), OperadoresFiltros.igual, New TField("A", "Articulo_Id"))

            Dim ClsJoinArticulosxSucursal = New TJoin(TTipoJoin.Inner, "Articulo_x_Sucursal", "AxS")
            ClsJoinArticulosxSucursal.Where(New TField("A", "Emp_Id"), OperadoresFiltros.igual, New TField("AxS", "Emp_Id"))
            ClsJoinArticulosxSucursal.Where(New TField("FDPPC", "Suc_Id"), OperadoresFiltros.igual, New TField("AxS", "Suc_Id"))
            ClsJoinArticulosxSucursal.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.igual, New TField("AxS", "Articulo_Id"))

            ' The tax joins are LEFT joins, so an article with no tax configuration still returns
            ' a row, and its tax then sums to 0 through IsNull.
            Dim ClsJoinImpuestosxArticulo = New TJoin(TTipoJoin.Left, "Impuesto_Articulo", "IA")
            ClsJoinImpuestosxArticulo.Where(New TField("AxS", "Emp_Id"), OperadoresFiltros.igual, New TField("IA", "Emp_Id"))
            ClsJoinImpuestosxArticulo.Where(New TField("AxS", "Articulo_Id"), OperadoresFiltros.igual, New TField("IA", "Articulo_Id"))

            Dim ClsJoinImpuestosxSucursal = New TJoin(TTipoJoin.Left, "Impuesto_Sucursal", "ISU")
            ClsJoinImpuestosxSucursal.Where(New TField("IA", "Emp_Id"), OperadoresFiltros.igual, New TField("ISU", "Emp_Id"))
            ClsJoinImpuestosxSucursal.Where(New TField("IA", "Impuesto_Id"), OperadoresFiltros.igual, New TField("ISU", "Impuesto_Id"))
            ClsJoinImpuestosxSucursal.Where(New TField("FDPPC", "Suc_Id"), OperadoresFiltros.igual, New TField("ISU", "Suc_Id"))
            ' Only branch taxes with Impuesto_Aplica_Venta = 1 are joined, so other taxes never
            ' count toward the summed percentage.
            ClsJoinImpuestosxSucursal.Where(New TField("ISU", "Impuesto_Aplica_Venta"), OperadoresFiltros.igual, New TValue(1))

            ' The two exemption joins find whether the given client, or the client's type, is
            ' exempt from each branch tax. Their Impuesto_ID values drive the Case in the Impuesto
            ' column.
            Dim ClsJoinImpuestosxClienteExento = New TJoin(TTipoJoin.Left, "Impuesto_Exento_Cliente", "IEC")
            ClsJoinImpuestosxClienteExento.Where(New TField("ISU", "Emp_Id"), OperadoresFiltros.igual, New TField("IEC", "Emp_Id"))
            ClsJoinImpuestosxClienteExento.Where(New TField("IEC", "Cliente_ID"), OperadoresFiltros.igual, New TValue(pCliente_Id))
            ClsJoinImpuestosxClienteExento.Where(New TField("ISU", "Impuesto_Id"), OperadoresFiltros.igual, New TField("IEC", "Impuesto_Id"))

            Dim ClsJoinImpuestosxTipoClienteExento = New TJoin(TTipoJoin.Left, "Impuesto_Exento_Tipo_Cliente", "IETC")
            ClsJoinImpuestosxTipoClienteExento.Where(New TField("ISU", "Emp_Id"), OperadoresFiltros.igual, New TField("IETC", "Emp_Id"))
            ClsJoinImpuestosxTipoClienteExento.Where(New TField("IETC", "Tipo_ID"), OperadoresFiltros.igual, New TValue(pTipoCliente_Id))
            ClsJoinImpuestosxTipoClienteExento.Where(New TField("ISU", "Impuesto_Id"), OperadoresFiltros.igual, New TField("IETC", "Impuesto_Id"))

            Dim ClsPromociones As New TQuery(_Transaccion.Conexion)
            ClsPromociones.Selected(New TField("PPC", "Promocion_Patrocinador_Cupon_Id", "Promocion_Id"))
            ClsPromociones.Selected(New TField("PPC", "Promocion_Fecha_Limite", "Fecha_Limite_Uso"))
            ClsPromociones.Selected(New TField("PPC", "Promocion_Acumula_Monedero_Redimir_Cupon", "Acumula_Monedero_Redimir_Cupon"))
            ClsPromociones.Selected(New TField("PPC", "Promocion_Aplica_Marca_Comercial", "Aplica_Marca_Comercial"))
            ClsPromociones.Selected(New TField("A", "Articulo_Codigo_Principal", "Articulo"))
            ClsPromociones.Selected(New TField("A", "Articulo_Nombre", "Nombre"))
            ClsPromociones.Selected(New TField("PPCAC", "Monto_Maximo_Cupones", "Monto_Maximo"))
            ClsPromociones.Selected(New TField("FDPPC", "Promocion_Patrocinador_Cupon_Numero", "Numero"))
            ClsPromociones.Selected(New TField("FDPPC", "Promocion_Patrocinador_Cupon_Estado", "Estado"))
            ClsPromociones.Selected(New TField("FDPPC", "Promocion_Patrocinador_Cupon_Monto", "Monto_Cupon"))
            ' The price is selected under the fixed alias "Precio", so callers read the same
            ' column whatever price list pPrecio names.
            ClsPromociones.Selected(New TField("AxS", pPrecio, "Precio"))
            ' When neither exemption row exists, the tax is the sum of the joined branch tax
            ' percentages, for example 16 + 3 = 19; otherwise it is 0. Because IEC and IETC
            ' Impuesto_ID are part of the GROUP BY, the exempt and non-exempt combinations form
            ' separate groups.
            ClsPromociones.Selected(New TField("", "Case When IsNull(IEC.Impuesto_ID, 0) = 0 And IsNull(IETC.Impuesto_ID, 0) = 0 Then Sum(IsNull(ISU.Impuesto_Porcentaje, 0)) Else 0 End", "Impuesto"))
            ' The subquery concatenates the promotion's brand ids through FOR XML PATH. Stuff
            ' removes the leading ", " of each piece, so brands 3 and 7 give "3,7,", and no brands
            ' give an empty string.
            ClsPromociones.Selected(New TField("", "IsNull((Select Stuff(', ' + Cast(Marca_Comercial_Id As Varchar) + ',', 1, 2, '') From dbo.Promocion_Patrocinador_Cupon_Marca_Comercial Where Promocion_Patrocinador_Cupon_Id = " & PromocionId & " For XML PATH ('')), '')", "Marca_Comercial"))

            ClsPromociones.From(New TFrom("Factura_Detalle_Promocion_Patrocinador_Cupon", "FDPPC", True))
            ClsPromociones.From(ClsJoinFacturaDetallexPromocionPatrocinador)
            ClsPromociones.From(ClsJoinPromocionxSucursal)
            ClsPromociones.From(ClsJoinPromocionxArticulo)
            ClsPromociones.From(ClsJoinArticulos)
            ClsPromociones.From(ClsJoinArticulosxSucursal)
            ClsPromociones.From(ClsJoinImpuestosxArticulo)
            ClsPromociones.From(ClsJoinImpuestosxSucursal)
            ClsPromociones.From(ClsJoinImpuestosxClienteExento)
            ClsPromociones.From(ClsJoinImpuestosxTipoClienteExento)

            ' The only caller-supplied filter is the full coupon number; the promotion id parsed
            ' above feeds only the brand subquery.
            ClsPromociones.Where(New TField("FDPPC", "Promocion_Patrocinador_Cupon_Numero"), OperadoresFiltros.igual, New TValue(pCupon))
            ' Every non-aggregated selected column must be grouped because of the Sum in the
            ' Impuesto column. A column added to Selected needs a matching GroupBy here, or the
            ' query fails.
            ClsPromociones.GroupBy("PPC", "Promocion_Patrocinador_Cupon_Id")
            ClsPromociones.GroupBy("PPC", "Promocion_Fecha_Limite")
            ClsPromociones.GroupBy("PPC", "Promocion_Acumula_Monedero_Redimir_Cupon")
            ClsPromociones.GroupBy("PPC", "Promocion_Aplica_Marca_Comercial")
            ClsPromociones.GroupBy("A", "Articulo_Codigo_Principal")
            ClsPromociones.GroupBy("A", "Articulo_Nombre")
            ClsPromociones.GroupBy("PPCAC", "Monto_Maximo_Cupones")
            ClsPromociones.GroupBy("FDPPC", "Promocion_Patrocinador_Cupon_Numero")
            ClsPromociones.GroupBy("FDPPC", "Promocion_Patrocinador_Cupon_Estado")
            ClsPromociones.GroupBy("FDPPC", "Promocion_Patrocinador_Cupon_Monto")
            ClsPromociones.GroupBy("AxS", pPrecio)
            ClsPromociones.GroupBy("IEC", "Impuesto_ID")
            ClsPromociones.GroupBy("IETC", "Impuesto_ID")

            If ClsPromociones.Open Then

                ' The rows stay in _Data, and Record_Load is not called, because these columns do
                ' not match the ones Record_Load reads. Callers read the coupon data from _Data.
                If ClsPromociones.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    _Data.Tables.Add(ClsPromociones.Data)
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If

            Else
                Throw New Exception("Obtener_Datos_Cupon: " & ClsPromociones.MSG_Error)
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Copies the first row of _Data's first table into _Cols. Text and time fields fall back to an
    ''' empty string and numeric or flag fields to 0 when NULL.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()

        ' Only row 0 is read, so callers must make sure _Data holds at least one row, as ListKey
        ' does by checking RowCount before calling.
        Dim row As DataRow = _Data.Tables(0).Rows(0)

        ' The company and id are read without a DBNull check, unlike the columns below, so a NULL
        ' in either would fail the assignment.
        _Cols.Emp_Id = row("Emp_Id")
        _Cols.Promocion_Id = row("Promocion_Patrocinador_Cupon_Id")
        ' IIf evaluates both branches, which is harmless here because the row access on each side
        ' succeeds whether or not the value is NULL.
        _Cols.Nombre = IIf(Not IsDBNull(row("Promocion_Nombre")), row("Promocion_Nombre"), "")
        _Cols.Monto_Cupon = IIf(Not IsDBNull(row("Promocion_Monto_Cupon")), row("Promocion_Monto_Cupon"), 0)
        _Cols.Monto_Genera_Cupon = IIf(Not IsDBNull(row("Promocion_Monto_Genera_Cupon")), row("Promocion_Monto_Genera_Cupon"), 0)
        _Cols.Politica_Cupon = IIf(Not IsDBNull(row("Promocion_Politica_Cupon")), row("Promocion_Politica_Cupon"), 0)
        _Cols.Fecha_Inicio = IIf(Not IsDBNull(row("Promocion_Fecha_Inicio")), row("Promocion_Fecha_Inicio"), "")
        _Cols.Fecha_Final = IIf(Not IsDBNull(row("Promocion_Fecha_Final")), row("Promocion_Fecha_Final"), "")
        _Cols.Hora_Inicio = IIf(Not IsDBNull(row("Promocion_Hora_Inicio")), row("Promocion_Hora_Inicio"), "")
        _Cols.Hora_Final = IIf(Not IsDBNull(row("Promocion_Hora_Final")), row("Promocion_Hora_Final"), "")
        _Cols.Fecha_Limite_Uso = IIf(Not IsDBNull(row("Promocion_Fecha_Limite")), row("Promocion_Fecha_Limite"), "")
        _Cols.Dia1 = IIf(Not IsDBNull(row("Promocion_Dia1")), row("Promocion_Dia1"), 0)
        _Cols.Dia2 = IIf(Not IsDBNull(row("Promocion_Dia2")), row("Promocion_Dia2"), 0)
        _Cols.Dia3 = IIf(Not IsDBNull(row("Promocion_Dia3")), row("Promocion_Dia3"), 0)
        _Cols.Dia4 = IIf(Not IsDBNull(row("Promocion_Dia4")), row("Promocion_Dia4"), 0)
        _Cols.Dia5 = IIf(Not IsDBNull(row("Promocion_Dia5")), row("Promocion_Dia5"), 0)
        _Cols.Dia6 = IIf(Not IsDBNull(row("Promocion_Dia6")), row("Promocion_Dia6"), 0)
        _Cols.Dia7 = IIf(Not IsDBNull(row("Promocion_Dia7")), row("Promocion_Dia7"), 0)
        _Cols.Aplica_Venta_Monedero = IIf(Not IsDBNull(row("Promocion_Aplica_Venta_Monedero")), row("Promocion_Aplica_Venta_Monedero"), 0)
        _Cols.Aplica_Tipo_Cliente = IIf(Not IsDBNull(row("Promocion_Aplica_Tipo_Cliente")), row("Promocion_Aplica_Tipo_Cliente"), 0)
        _Cols.Aplica_Marca_Comercial = IIf(Not IsDBNull(row("Promocion_Aplica_Marca_Comercial")), row("Promocion_Aplica_Marca_Comercial"), 0)
        _Cols.Acumula_Monedero_Redimir_Cupon = IIf(Not IsDBNull(row("Promocion_Acumula_Monedero_Redimir_Cupon")), row("Promocion_Acumula_Monedero_Redimir_Cupon"), 0)
        _Cols.Monedero_Multiplica_Cupon = IIf(Not IsDBNull(row("Promocion_Monedero_Multiplica_Cupon")), row("Promocion_Monedero_Multiplica_Cupon"), 0)
        _Cols.Factor_Multiplica_Monedero = IIf(Not IsDBNull(row("Promocion_Factor_Multiplicador_Monedero")), row("Promocion_Factor_Multiplicador_Monedero"), 0)
        _Cols.Activa = IIf(Not IsDBNull(row("Promocion_Activa")), row("Promocion_Activa"), 0)

    End Sub

    ''' <summary>
    ''' Returns the company's highest id plus one, for example a maximum of 7 gives 8. It returns 1
    ''' when the company has no rows; a failed query raises its error.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim Query As New TQuery(_Transaccion.Conexion())

        Query.Selected(New TMax(New TField("A", "Promocion_Patrocinador_Cupon_Id"), "Maximo"))
        Query.From(New TFrom("Promocion_Patrocinador_Cupon", "A", True))
        Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.igual, New TValue(_Cols.Emp_Id))

        If Query.Open Then
            ' MAX over no rows returns a single row holding NULL, which is why row 0 can be read
            ' here without checking RowCount.
            If IsDBNull(Query.Data.Rows(0)("Maximo")) Then
                Return 1
            Else
                Return Query.Data.Rows(0)("Maximo") + 1
            End If
        Else
            Throw New Exception(Query.MSG_Error)
        End If
    End Function

    ''' <summary>
    ''' Returns the promotions of the company and branch that pass the same date, time, weekday and
    ''' active filters used for the image list. The result carries the pricing and condition fields
    ''' Obtener_Cupones_Promocion_Patrocinador needs. An empty list means nothing is valid now, and
    ''' Nothing means the query failed.
    ''' </summary>
    Private Function Lista_Promociones_Activas(ByVal pParam As ParamFilter) As List(Of TRegPromocionPatrocinadorCupon)
        'Lista las promociones activas sin tomar en cuenta las condiciones definidas de la promocion, solo toma en cuenta la vigencia, dias activos y horario.

        Dim ClsListadoPromocionesPatrocinadores As New List(Of TRegPromocionPatrocinadorCupon)

        Try

            ' The branch join plus the Suc_Id filter keep a promotion only when it is assigned to
            ' pParam.Sucursal.
            Dim ClsJoinPromocionxSucursal = New TJoin(TTipoJoin.Inner, "Promocion_Patrocinador_Cupon_Sucursal", "PPCS")
            ClsJoinPromocionxSucursal.Where(New TField("PPC", "Promocion_Patrocinador_Cupon_Id"), OperadoresFiltros.igual, New TField("PPCS", "Promocion_Patrocinador_Cupon_Id"))

            Dim ClsPromociones As New TQuery(_Transaccion.Conexion)
            ClsPromociones.Selected(New TField("PPC", "Promocion_Patrocinador_Cupon_Id"))
            ClsPromociones.Selected(New TField("PPC", "Promocion_Nombre"))
            ClsPromociones.Selected(New TField("PPC", "Promocion_Monto_Cupon"))
            ClsPromociones.Selected(New TField("PPC", "Promocion_Monto_Genera_Cupon"))
            ClsPromociones.Selected(New TField("PPC", "Promocion_Politica_Cupon"))
            ClsPromociones.Selected(New TField("PPC", "Promocion_Fecha_Limite"))
            ClsPromociones.Selected(New TField("PPC", "Promocion_Aplica_Venta_Monedero"))
            ClsPromociones.Selected(New TField("PPC", "Promocion_Aplica_Tipo_Cliente"))
            ClsPromociones.Selected(New TField("PPC", "Promocion_Aplica_Marca_Comercial"))
            ClsPromociones.Selected(New TField("PPC", "Promocion_Acumula_Monedero_Redimir_Cupon"))
            ClsPromociones.Selected(New TField("PPC", "Promocion_Monedero_Multiplica_Cupon"))
            ClsPromociones.Selected(New TField("PPC", "Promocion_Factor_Multiplicador_Monedero"))

            ClsPromociones.From(New TFrom("Promocion_Patrocinador_Cupon", "PPC", True))
            ClsPromociones.From(ClsJoinPromocionxSucursal)

            ClsPromociones.Where(New TField("PPC", "Emp_Id"), OperadoresFiltros.igual, New TValue(pParam.Empresa))
            ' Dates and times are compared against the database server's clock, while the weekday
            ' below uses the application's clock.
            ClsPromociones.Where(New TField("PPC", "Promocion_Fecha_Inicio"), OperadoresFiltros.MenorOIgual, New TField("", "Convert(Varchar(10), GetDate(), 120)"))
            ClsPromociones.Where(New TField("PPC", "Promocion_Fecha_Final"), OperadoresFiltros.MayorOIgual, New TField("", "Convert(Varchar(10), GetDate(), 120)"))
            ClsPromociones.Where(New TField("PPC", "Promocion_Hora_Inicio"), OperadoresFiltros.MenorOIgual, New TField("", "Convert(Varchar(10), GetDate(), 108)"))
            ClsPromociones.Where(New TField("PPC", "Promocion_Hora_Final"), OperadoresFiltros.MayorOIgual, New TField("", "Convert(Varchar(10), GetDate(), 108)"))

            ' The weekday mapping must match Lista_Promociones_Activas_con_Imagen (Monday to Dia1
            ' through Sunday to Dia7), so both lists agree on which promotions run today.
            Select Case Now.DayOfWeek
                Case DayOfWeek.Monday
                    ClsPromociones.Where(New TField("PPC", "Promocion_Dia1"), OperadoresFiltros.igual, New TValue(1))
                Case DayOfWeek.Tuesday
                    ClsPromociones.Where(New TField("PPC", "Promocion_Dia2"), OperadoresFiltros.igual, New TValue(1))
                Case DayOfWeek.Wednesday
                    ClsPromociones.Where(New TField("PPC", "Promocion_Dia3"), OperadoresFiltros.igual, New TValue(1))
                Case DayOfWeek.Thursday
                    ClsPromociones.Where(New TField("PPC", "Promocion_Dia4"), OperadoresFiltros.igual, New TValue(1))
                Case DayOfWeek.Friday
                    ClsPromociones.Where(New TField("PPC", "Promocion_Dia5"), OperadoresFiltros.igual, New TValue(1))
                Case DayOfWeek.Saturday
                    ClsPromociones.Where(New TField("PPC", "Promocion_Dia6"), OperadoresFiltros.igual, New TValue(1))
                Case DayOfWeek.Sunday
                    ClsPromociones.Where(New TField("PPC", "Promocion_Dia7"), OperadoresFiltros.igual, New TValue(1))
            End Select

            ClsPromociones.Where(New TField("PPC", "Promocion_Activa"), OperadoresFiltros.igual, New TValue(1))
            ClsPromociones.Where(New TField("PPCS", "Suc_Id"), OperadoresFiltros.igual, New TValue(pParam.Sucursal))

            ClsPromociones.OrdenBy(New TField("PPC", "Promocion_Nombre"), TipoOrden.Ascendente)

            If ClsPromociones.Open Then

                ' Start and final dates and hours are not copied into the records, and none of the
                ' values are checked for DBNull, so a NULL in any mapped column makes the
                ' conversion raise and the method returns Nothing.
                ClsListadoPromocionesPatrocinadores = ClsPromociones.Data.Rows.Cast(Of Object)().Select(Function(D) _
                                                      New TRegPromocionPatrocinadorCupon _
                                                        With {
                                                               .Promocion_Id = D("Promocion_Patrocinador_Cupon_Id"),
                                                               .Nombre = D("Promocion_Nombre"),
                                                               .Monto_Cupon = D("Promocion_Monto_Cupon"),
                                                               .Monto_Genera_Cupon = D("Promocion_Monto_Genera_Cupon"),
                                                               .Politica_Cupon = D("Promocion_Politica_Cupon"),
                                                               .Fecha_Limite_Uso = D("Promocion_Fecha_Limite"),
                                                               .Aplica_Venta_Monedero = D("Promocion_Aplica_Venta_Monedero"),
                                                               .Aplica_Tipo_Cliente = D("Promocion_Aplica_Tipo_Cliente"),
                                                               .Aplica_Marca_Comercial = D("Promocion_Aplica_Marca_Comercial"),
                                                               .Acumula_Monedero_Redimir_Cupon = D("Promocion_Acumula_Monedero_Redimir_Cupon"),
                                                               .Monedero_Multiplica_Cupon = D("Promocion_Monedero_Multiplica_Cupon"),
                                                               .Factor_Multiplica_Monedero = D("Promocion_Factor_Multiplicador_Monedero")
                                                                      }).ToList()
            Else
                Throw New Exception(ClsPromociones.MSG_Error)
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Lista_Promociones_Activas")
            _MsgError = ex.Message
            ClsListadoPromocionesPatrocinadores = Nothing
        End Try

        Return ClsListadoPromocionesPatrocinadores

    End Function

    ''' <summary>
    ''' Returns the client type ids configured for one promotion, sorted ascending. The caller
    ''' treats Nothing (a failed query) and an empty list the same way: the promotion is rejected.
    ''' </summary>
    Private Function Lista_Tipo_Cliente_x_Promocion(ByVal pPromocion_Patrocinador_Cupon_Id As Integer) As List(Of TRegPromocionPatrocinadorCuponTipoCliente)
        Dim ClsListadoTiposClientes As New List(Of TRegPromocionPatrocinadorCuponTipoCliente)
        Try

            Dim ClsTiposClientes As New TQuery(_Transaccion.Conexion)
            ClsTiposClientes.Selected(New TField("PPCTC", "Promocion_Patrocinador_Cupon_Id", "Promocion_Id"))
            ClsTiposClientes.Selected(New TField("PPCTC", "Tipo_Cliente_Id"))
            ClsTiposClientes.From(New TFrom("Promocion_Patrocinador_Cupon_Tipo_Cliente", "PPCTC", True))
            ClsTiposClientes.Where(New TField("PPCTC", "Promocion_Patrocinador_Cupon_Id"), OperadoresFiltros.igual, New TValue(pPromocion_Patrocinador_Cupon_Id))
            ClsTiposClientes.OrdenBy(New TField("PPCTC", "Tipo_Cliente_Id"), TipoOrden.Ascendente)

            If ClsTiposClientes.Open Then
                ClsListadoTiposClientes = ClsTiposClientes.Data.Rows.Cast(Of Object)().Select(Function(D) _
                                                      New TRegPromocionPatrocinadorCuponTipoCliente _
                                                        With {
                                                               .Promocion_Id = D("Promocion_Id"),
                                                               .Tipo_Cliente = D("Tipo_Cliente_Id")
                                                             }).ToList()
            Else
                Throw New Exception(ClsTiposClientes.MSG_Error)
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Lista_Tipo_Cliente_x_Promocion")
            _MsgError = ex.Message
            ClsListadoTiposClientes = Nothing
        End Try

        Return ClsListadoTiposClientes
    End Function

    ''' <summary>
    ''' Returns the brand ids configured for one promotion, sorted ascending. The caller matches
    ''' pParam.Marca against Marca_Comercial.
    ''' </summary>
    Private Function Lista_Marca_Comercial_x_Promocion(ByVal pPromocion_Patrocinador_Cupon_Id As Integer) As List(Of TRegPromocionPatrocinadorCuponMarcaComercial)
        Dim ClsListadoMarcasComerciales As New List(Of TRegPromocionPatrocinadorCuponMarcaComercial)
        Try

            Dim ClsMarcasComerciales As New TQuery(_Transaccion.Conexion)
            ClsMarcasComerciales.Selected(New TField("PPCMC", "Promocion_Patrocinador_Cupon_Id", "Promocion_Id"))
            ClsMarcasComerciales.Selected(New TField("PPCMC", "Marca_Comercial_Id"))
            ClsMarcasComerciales.From(New TFrom("Promocion_Patrocinador_Cupon_Marca_Comercial", "PPCMC", True))
            ClsMarcasComerciales.Where(New TField("PPCMC", "Promocion_Patrocinador_Cupon_Id"), OperadoresFiltros.igual, New TValue(pPromocion_Patrocinador_Cupon_Id))
            ClsMarcasComerciales.OrdenBy(New TField("PPCMC", "Marca_Comercial_Id"), TipoOrden.Ascendente)

            If ClsMarcasComerciales.Open Then
                ClsListadoMarcasComerciales = ClsMarcasComerciales.Data.Rows.Cast(Of Object)().Select(Function(D) _
                                                      New TRegPromocionPatrocinadorCuponMarcaComercial _
                                                        With {
                                                               .Promocion_Id = D("Promocion_Id"),
                                                               .Marca_Comercial = D("Marca_Comercial_Id")
                                                             }).ToList()
            Else
                Throw New Exception(ClsMarcasComerciales.MSG_Error)
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Lista_Marca_Comercial_x_Promocion")
            _MsgError = ex.Message
            ClsListadoMarcasComerciales = Nothing
        End Try

        Return ClsListadoMarcasComerciales
    End Function

    ''' <summary>
    ''' Returns the sponsored articles of a promotion with their multipliers.
    ''' Obtener_Cupones_x_Patrocinadores uses them to price a sale's articles.
    ''' </summary>
    Private Function Lista_Articulos_Patrocinadores_x_Promocion(ByVal pPromocion_Patrocinador_Cupon_Id As Integer) As List(Of TRegPromocionPatrocinadorCuponArticulo)
        Dim ClsListadoArticulos As New List(Of TRegPromocionPatrocinadorCuponArticulo)
        Try

            Dim ClsArticulos As New TQuery(_Transaccion.Conexion)
            ClsArticulos.Selected(New TField("PPCA", "Promocion_Patrocinador_Cupon_Id", "Promocion_Id"))
            ClsArticulos.Selected(New TField("PPCA", "Articulo_Id"))
            ClsArticulos.Selected(New TField("PPCA", "Factor_Multiplicador"))
            ClsArticulos.From(New TFrom("Promocion_Patrocinador_Cupon_Articulo", "PPCA", True))
            ClsArticulos.Where(New TField("PPCA", "Promocion_Patrocinador_Cupon_Id"), OperadoresFiltros.igual, New TValue(pPromocion_Patrocinador_Cupon_Id))
            ClsArticulos.OrdenBy(New TField("PPCA", "Articulo_Id"), TipoOrden.Ascendente)

            If ClsArticulos.Open Then
                ClsListadoArticulos = ClsArticulos.Data.Rows.Cast(Of Object)().Select(Function(D) _
                                                      New TRegPromocionPatrocinadorCuponArticulo _
                                                        With {
                                                               .Promocion_Id = D("Promocion_Id"),
                                                               .Articulo_Id = D("Articulo_Id"),
                                                               .Factor_Multiplicador = D("Factor_Multiplicador")
                                                             }).ToList()
            Else
                Throw New Exception(ClsArticulos.MSG_Error)
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Lista_Articulos_Patrocinadores_x_Promocion")
            _MsgError = ex.Message
            ClsListadoArticulos = Nothing
        End Try

        Return ClsListadoArticulos
    End Function

    ''' <summary>
    ''' Returns the print format of a promotion, taking only the first row when there are several.
    ''' The result is Nothing both when no format exists and when the query fails; only _MsgError
    ''' tells the two cases apart.
    ''' </summary>
    Private Function Lista_Formato_Cupon_x_Promocion(ByVal pPromocion_Patrocinador_Cupon_Id As Integer) As TRegPromocionPatrocinadorCuponFormato
        Dim ClsFormato As New TRegPromocionPatrocinadorCuponFormato
        Try
            Dim ClsFormatos As New TQuery(_Transaccion.Conexion)
            ClsFormatos.Selected(New TField("PPCF", "Promocion_Patrocinador_Cupon_Id", "Promocion_Id"))
            ClsFormatos.Selected(New TField("PPCF", "Cupon_Encabezado"))
            ClsFormatos.Selected(New TField("PPCF", "Cupon_Seccion1"))
            ClsFormatos.Selected(New TField("PPCF", "Cupon_Seccion2"))
            ClsFormatos.Selected(New TField("PPCF", "Cupon_PiePagina"))
            ClsFormatos.Selected(New TField("PPCF", "Cupon_Imagen_Path"))
            ClsFormatos.From(New TFrom("Promocion_Patrocinador_Cupon_Formato", "PPCF", True))
            ClsFormatos.Where(New TField("PPCF", "Promocion_Patrocinador_Cupon_Id"), OperadoresFiltros.igual, New TValue(pPromocion_Patrocinador_Cupon_Id))

            If ClsFormatos.Open Then
                ClsFormato = ClsFormatos.Data.Rows.Cast(Of Object)().Select(Function(D) _
                                                      New TRegPromocionPatrocinadorCuponFormato _
                                                        With {
                                                               .Promocion_Id = D("Promocion_Id"),
                                                               .Cupon_Encabezado = D("Cupon_Encabezado"),
                                                               .Cupon_Seccion1 = D("Cupon_Seccion1"),
                                                               .Cupon_Seccion2 = D("Cupon_Seccion2"),
                                                               .Cupon_PiePagina = D("Cupon_PiePagina"),
                                                               .Cupon_Imagen_Path = D("Cupon_Imagen_Path")
                                                             }).FirstOrDefault()
            Else
                Throw New Exception(ClsFormatos.MSG_Error)
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Lista_Formato_Cupon_x_Promocion")
            _MsgError = ex.Message
            ClsFormato = Nothing
        End Try

        Return ClsFormato
    End Function

    ''' <summary>
    ''' Fills the caller's record with a coupon worth one Monto_Cupon for each whole
    ''' Monto_Genera_Cupon in the invoice. It returns False, leaving the record untouched, when the
    ''' invoice is below the threshold.
    ''' </summary>
    Private Function Obtener_Cupones_x_Monto(ByRef pClsCuponesxPromocion As TRegCuponesxPromocion, ByVal pClsPromocionPatrocinadorCupon As TRegPromocionPatrocinadorCupon, ByVal pMontoFactura As Double) As Boolean
        Try

            Dim ClsMontoCupon As Double = 0.0#

            ' The threshold check comes before the division, so an invoice of 99 against a
            ' threshold of 100 earns nothing.
            If pMontoFactura < pClsPromocionPatrocinadorCupon.Monto_Genera_Cupon Then
                Return False
            End If

            ' Only whole multiples count: an invoice of 250 with a threshold of 100 and a coupon
            ' of 10 gives Floor(2.5) = 2, so 2 * 10 = 20.
            ClsMontoCupon = Math.Floor((pMontoFactura / pClsPromocionPatrocinadorCupon.Monto_Genera_Cupon)) * pClsPromocionPatrocinadorCupon.Monto_Cupon

            ' With the wallet multiplier on, the amount is scaled by the factor, so 20 with a
            ' factor of 3 becomes 60.
            If pClsPromocionPatrocinadorCupon.Monedero_Multiplica_Cupon Then
                ClsMontoCupon = ClsMontoCupon * pClsPromocionPatrocinadorCupon.Factor_Multiplica_Monedero
            End If

            ' The record is passed ByRef, but only its fields are set. The caller adds the same
            ' object it created to the result list.
            With pClsCuponesxPromocion
                .Promocion_Id = pClsPromocionPatrocinadorCupon.Promocion_Id
                .Promocion_Tipo = pClsPromocionPatrocinadorCupon.Politica_Cupon
                .Monto_Cupon = ClsMontoCupon
            End With

            Return True
        Catch ex As Exception
            ' Errors here are logged but _MsgError is not set, and the caller simply treats the
            ' False as "no coupon".
            Save_Msg(Me, ex.Message, "Obtiene_Cupones_x_Monto")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Fills the caller's record with the coupon value earned by the sponsored articles in the
    ''' comma-separated pArticulos. Each listed article adds its factor times Monto_Cupon, and the
    ''' total can then be scaled by the wallet factor. Returns False when the promotion has no
    ''' sponsored articles or none of the sale's articles match.
    ''' </summary>
    Private Function Obtener_Cupones_x_Patrocinadores(ByRef pClsCuponesxPromocion As TRegCuponesxPromocion, ByVal pClsPromocionPatrocinadorCupon As TRegPromocionPatrocinadorCupon, ByVal pArticulos As String) As Boolean
        Try

            ' If the lookup fails it returns Nothing, and the Count below then raises, which the
            ' catch turns into False.
            Dim ClsCuponesLista As List(Of TRegPromocionPatrocinadorCuponArticulo) = Lista_Articulos_Patrocinadores_x_Promocion(pClsPromocionPatrocinadorCupon.Promocion_Id)

            If ClsCuponesLista.Count = 0 Then
                Return False
            End If

            ' A null pArticulos makes Split raise, and the method returns False. Tokens are not
            ' trimmed, so each comma-separated piece is compared exactly as given.
            Dim ClsArticulos As String() = pArticulos.Split(","c)
            Dim ClsArticulo As String = String.Empty
            Dim ClsPosicion As Double = 0.0#
            Dim ClsContador As Integer = 0
            Dim ClsCupon As TRegPromocionPatrocinadorCuponArticulo

            For Each ClsArticulo In ClsArticulos
                ' Only the first configured entry for an article id is used, even if the promotion
                ' lists that article more than once.
                ClsCupon = (From A In ClsCuponesLista Where A.Articulo_Id = ClsArticulo Select A).FirstOrDefault()
                If Not IsNothing(ClsCupon) Then
                    ' Repeated ids in the sale count each time. For "5,9,5", with article 5 at
                    ' factor 2 and Monto_Cupon 10, the sum is 20 + 20 = 40 with a count of 2, and
                    ' article 9, which is not sponsored, adds nothing.
                    ClsPosicion += ClsCupon.Factor_Multiplicador * pClsPromocionPatrocinadorCupon.Monto_Cupon
                    ClsContador += 1
                End If
            Next

            ' The counter, not the sum, decides whether a coupon exists, so matched articles whose
            ' factor is 0 still produce a record with an amount of 0.
            If ClsContador = 0 Then
                Return False
            End If

            ' The wallet factor applies to the whole sum, so 40 with a factor of 1.5 becomes 60,
            ' the same scaling Obtener_Cupones_x_Monto uses.
            If pClsPromocionPatrocinadorCupon.Monedero_Multiplica_Cupon Then
                ClsPosicion = ClsPosicion * pClsPromocionPatrocinadorCupon.Factor_Multiplica_Monedero
            End If

            With pClsCuponesxPromocion
                .Promocion_Id = pClsPromocionPatrocinadorCupon.Promocion_Id
                .Promocion_Tipo = pClsPromocionPatrocinadorCupon.Politica_Cupon
                .Monto_Cupon = ClsPosicion
            End With
            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Obtener_Cupones_x_Patrocinadores")
            Return False
        End Try
    End Function


End Class

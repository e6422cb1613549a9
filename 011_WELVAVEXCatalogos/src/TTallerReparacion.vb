' Keeps repair orders of a workshop in the Taller_Reparacion table and lets callers create,
' update, delete, load and list them. The Col record is the state every method shares: callers set
' its Emp_Id, Taller_Id and Reparacion_Id before a keyed call, and the write methods read their
' values from it. Insert writes the header, its defects and its comments inside one transaction,
' while the smaller update methods each change a few columns on the current connection. ListKey
' fills Col through Record_Load, which also pulls comments, defects and log events. The list
' methods put a grid table into the inherited _Data dataset, and Filtrar_Articulos_Taller uses
' ArtTaller as its search criteria.
Imports WELVAVEX.AccesoTablas, WELVAVEX.AccesoDatos, WELVAVEX.Seguridad, WELVAVEX.Torverix
Imports WELVAVEX.CuentasXCobrar, WELVAVEX.Schema, WELVAVEX.MENSAJES
Imports WELVAVEX.AccesoDatos.OperadoresFiltros

''' <summary>
''' Table manager for repair orders. It relies on the _Transaccion, _Data, _Eof and _MsgError
''' members of its TManagerTable base, and it reports each failure by returning False, storing the
''' text in _MsgError and, in most methods, logging it through Save_Msg.
''' </summary>
Public Class TTallerReparacion
    Inherits WELVAVEX.AccesoTablas.TManagerTable
    ''' <summary>
    ''' The current repair record. Record_Load fills it, the write methods take their column values
    ''' and their three-part key from it, and the list methods reset it with Initialize.
    ''' </summary>
    Dim _Cols As New WELVAVEX.AccesoTablas.TRegTallerReparacion
    ''' <summary>
    ''' Search criteria for Filtrar_Articulos_Taller and the target that Llenar_Datos_Articulo
    ''' copies a result row into; empty strings, zero ids and the 1/1/1900 date mean "no filter" in
    ''' that query.
    ''' </summary>
    Dim _ArtTaller As New WELVAVEX.AccesoTablas.TRegTallerArticulo
    ''' <summary>
    ''' The setter replaces the whole record object, so the next Insert, Modify or ListKey works on
    ''' the caller's instance and not on the one created with the class.
    ''' </summary>
    Public Property Col() As WELVAVEX.AccesoTablas.TRegTallerReparacion
        Get
            Return _Cols
        End Get
        Set(ByVal value As WELVAVEX.AccesoTablas.TRegTallerReparacion)
            _Cols = value
        End Set
    End Property
    ''' <summary>
    ''' As with Col, assigning here swaps the object that Filtrar_Articulos_Taller reads its filters
    ''' from.
    ''' </summary>
    Public Property ArtTaller() As WELVAVEX.AccesoTablas.TRegTallerArticulo
        Get
            Return _ArtTaller
        End Get
        Set(ByVal value As WELVAVEX.AccesoTablas.TRegTallerArticulo)
            _ArtTaller = value
        End Set
    End Property

    ''' <summary>
    ''' The connection goes to the base class; every query below runs on _Transaccion.Conexion, so
    ''' all the methods share one connection and any transaction open on it.
    ''' </summary>
    Public Sub New(ByVal pConexion As WELVAVEX.AccesoDatos.Acceso_Generico)
        MyBase.New(pConexion)
    End Sub
#Region "Metodos"
    ''' <summary>
    ''' Creates a repair as one unit: header row, then defects, then comments, then commit. Any step
    ''' that fails is turned into an exception, so the single Catch logs it, stores the message and
    ''' rolls back, and nothing from this call stays in the database.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            _Transaccion.BeginTransaction()

            ' The new id is read inside the open transaction and written back into _Cols, so the
            ' caller can see it after a successful Insert. After a rollback _Cols still holds the
            ' computed number.
            _Cols.Reparacion_Id = GetNext_Identity()

            With New WELVAVEX.AccesoDatos.TInsert(_Transaccion.Conexion)
                .Table = "Taller_Reparacion"
                .Into("Emp_Id", New TValue(_Cols.Emp_Id))
                .Into("Taller_Id", New TValue(_Cols.Taller_Id))
                .Into("Suc_Id", New TValue(_Cols.Suc_Id))
                .Into("Reparacion_Id", New TValue(_Cols.Reparacion_Id))
                .Into("Cliente_Id", New TValue(_Cols.Cliente_Id))
                .Into("Cliente_Nombre", New TValue(_Cols.Cliente_Nombre))
                .Into("Usuario_Id", New TValue(_Cols.Usuario_Id))
                .Into("Tecnico_Id", New TValue(_Cols.Tecnico_Id))
                .Into("Articulo_Id", New TValue(_Cols.Articulo_Id))
                .Into("Articulo_Nombre", New TValue(_Cols.Articulo_Nombre))
                .Into("Articulo_Serie", New TValue(_Cols.Serie))
                .Into("Articulo_Modelo", New TValue(_Cols.Modelo))
                .Into("Articulo_Garantia", New TValue(_Cols.Garantia))
                .Into("Articulo_Vendido", New TValue(_Cols.Vendido))
                .Into("Articulo_Catalogo", New TValue(_Cols.En_Catalogo))
                .Into("Articulo_Fecha_Venta", New TValue(_Cols.Fecha_Venta))
                ' The update stamp comes from the application machine's clock (Now) and not from
                ' the database server.
                .Into("Reparacion_Fec_Actualizacion", New TValue(Now))
                ' The warranty end date is only sent when Garantia is True; otherwise the column
                ' gets whatever the table supplies for an omitted value.
                If _Cols.Garantia Then
                    .Into("Articulo_Fecha_FinGarantia", New TValue(_Cols.Fecha_FinGarantia))
                End If
                .Into("Reparacion_Estado", New TValue(_Cols.Estado))
                .Into("Reparacion_Fecha", New TValue(_Cols.Fecha))
                ' Execute reports failure through its return value, so the failure is rethrown to
                ' reach the rollback in the Catch.
                If Not .Execute Then Throw New Exception(.MSG_Error)
            End With

            ' Runs after the header so the defect rows share its already-assigned Reparacion_Id. A
            ' Nothing Desperfectos dataset counts as success.
            If Not Insertar_Desperfectos() Then
                Throw New Exception(_MsgError)
            End If

            ' Insertar_Comentarios first calls Quitar_Comentarios_Reparacion for this key and then
            ' inserts every row of _Cols.Comentarios. Its own failures set _MsgError, which is
            ' rethrown here.
            If Not Insertar_Comentarios() Then
                Throw New Exception(_MsgError)
            End If

            ' Commit is reached only after the header, all defect rows and all comment rows have
            ' been written.
            _Transaccion.Commit()

            Return True
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Insert")
            _MsgError = ex.Message
            ' RollBack also runs when BeginTransaction or GetNext_Identity is what failed.
            _Transaccion.RollBack()
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Updates only Usuario_Id, Reparacion_Estado and the update stamp of the row matching the
    ''' three key fields, then rewrites the comments. It uses the same transaction and rollback
    ''' pattern as Insert. Other columns of _Cols are ignored.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            _Transaccion.BeginTransaction()
            With New WELVAVEX.AccesoDatos.TUpdate(_Transaccion.Conexion)
                .Table = "Taller_Reparacion"
                .SetValue("Usuario_Id", New TValue(_Cols.Usuario_Id))
                .SetValue("Reparacion_Estado", New TValue(_Cols.Estado))
                .SetValue("Reparacion_Fec_Actualizacion", New TValue(Now))
                .Where(New TField("Emp_Id"), , New TValue(_Cols.Emp_Id))
                .Where(New TField("Taller_Id"), , New TValue(_Cols.Taller_Id))
                .Where(New TField("Reparacion_Id"), , New TValue(_Cols.Reparacion_Id))
                If Not .Execute Then Throw New Exception(.MSG_Error)
            End With

            ' Called unconditionally, unlike in Actualizar_Estado. With Comentarios set to Nothing
            ' the call still runs Quitar_Comentarios_Reparacion and then inserts nothing.
            If Not Insertar_Comentarios() Then
                Throw New Exception(_MsgError)
            End If

            _Transaccion.Commit()
            Return True
        Catch ex As Exception
            ' The log tag here is "Update", not the method name.
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Update")
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Deletes the Taller_Reparacion rows that match Emp_Id, Taller_Id and Reparacion_Id from
    ''' _Cols. No transaction is begun here, so the delete runs in whatever state the shared
    ''' connection is in.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            With New WELVAVEX.AccesoDatos.TDelete(_Transaccion.Conexion)
                .Table = "Taller_Reparacion"
                .Where(New TField("Emp_Id"), , New TValue(_Cols.Emp_Id))
                .Where(New TField("Taller_Id"), , New TValue(_Cols.Taller_Id))
                .Where(New TField("Reparacion_Id"), , New TValue(_Cols.Reparacion_Id))
                If .Execute Then
                    Return True
                Else
                    WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, .MSG_Error, "Remove")
                    _MsgError = .MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Remove")
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Loads one repair by its three-part key. It reads every column Record_Load expects, then
    ''' copies them into _Cols together with comments, defects and log events. Suc_Id is selected
    ''' but is not part of the filter.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            With New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "Taller_Id"))
                .Selected(New TField("A", "Reparacion_Id"))
                .Selected(New TField("A", "Cliente_Id"))
                .Selected(New TField("A", "Cliente_Nombre"))
                .Selected(New TField("A", "Usuario_Id"))
                .Selected(New TField("A", "Tecnico_Id"))
                .Selected(New TField("A", "Articulo_Id"))
                .Selected(New TField("A", "Articulo_Nombre"))
                .Selected(New TField("A", "Articulo_Serie"))
                .Selected(New TField("A", "Articulo_Modelo"))
                .Selected(New TField("A", "Articulo_Garantia"))
                .Selected(New TField("A", "Articulo_Vendido"))
                .Selected(New TField("A", "Articulo_Catalogo"))
                .Selected(New TField("A", "Articulo_Fecha_Venta"))
                .Selected(New TField("A", "Articulo_Fecha_FinGarantia"))
                .Selected(New TField("A", "Reparacion_Estado"))
                .Selected(New TField("A", "Reparacion_Fecha"))
                .Selected(New TField("A", "Reparacion_Fecha_Aplicado"))
                .Selected(New TField("A", "Reparacion_Fecha_Inicio"))
                .Selected(New TField("A", "Reparacion_Fecha_Reparado"))
                .Selected(New TField("A", "Reparacion_Fecha_Contacto"))
                .Selected(New TField("A", "Reparacion_Fecha_Despacho"))
                .Selected(New TField("A", "Reparacion_Fecha_Entrega"))
                .Selected(New TField("A", "Reparacion_Costo"))
                .Selected(New TField("A", "Reparacion_Subtotal_Exento"))
                .Selected(New TField("A", "Reparacion_Subtotal_Gravado"))
                .Selected(New TField("A", "Reparacion_Descuento"))
                .Selected(New TField("A", "Reparacion_Impuesto"))
                .Selected(New TField("A", "Reparacion_Servicio"))
                .Selected(New TField("A", "Reparacion_Total"))
                .Selected(New TField("A", "Reparacion_Posicion_X"))
                .Selected(New TField("A", "Reparacion_Posicion_Y"))
                .Selected(New TField("A", "Reparacion_Posicion_Z"))
                .Selected(New TField("A", "Suc_Id"))
                .Selected(New TField("A", "Caja_Id"))
                .Selected(New TField("A", "Factura_Id"))
                .Selected(New TField("A", "Reparacion_Repuesto_Aplicado"))
                .From(New TFrom("Taller_Reparacion", "A", True))
                .Where(New TField("A", "Emp_Id"), , New TValue(_Cols.Emp_Id))
                .Where(New TField("A", "Taller_Id"), , New TValue(_Cols.Taller_Id))
                .Where(New TField("A", "Reparacion_Id"), , New TValue(_Cols.Reparacion_Id))
                If .Open Then
                    ' Clear runs before Tables.Add so the new table is index 0, which is the table
                    ' Record_Load reads. If Record_Load throws on a cast, the Catch returns False,
                    ' but _Data already holds the row and _Eof is already False.
                    If .RowCount > 0 Then
                        _Eof = False
                        Clear()
                        _Data.Tables.Add(.Data)
                        Record_Load()
                        Return True
                    Else
                        ' On no match the record is reset with Initialize, so the key fields the
                        ' caller set are gone and must be set again before a retry.
                        _Eof = True
                        _MsgError = "No hay datos"
                        _Cols.Initialize()
                        Return False
                    End If
                Else
                    WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, .MSG_Error, "ListKey")
                    _MsgError = .MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "ListKey")
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Builds the main grid: id, client, article, a readable state and the date as dd/MM/yyyy text.
    ''' It filters by company, workshop, optional state, date range and one optional text or id
    ''' filter. It returns True even when there are no rows; _Eof tells the caller whether the list
    ''' is empty.
    ''' </summary>
    Public Overrides Function List(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
        Try
            With New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
                ' The CASE turns the numeric Reparacion_Estado into a label. Values 2 to 8 have
                ' their own text, and anything else, including 1, falls to the default "Producto
                ' por Reparar". For example, state 5 shows as "Revisado, No tiene Reparación".
                Dim TCase = New TCase(New TField("A", "Reparacion_Estado"), New TValue("Producto por Reparar"), "Estado")

                TCase.AddWhen(New TValue(2), New TValue("Pendiente de Repuestos"))
                TCase.AddWhen(New TValue(3), New TValue("Repuestos Asignados"))
                TCase.AddWhen(New TValue(4), New TValue("Revisado y Reparado"))
                TCase.AddWhen(New TValue(5), New TValue("Revisado, No tiene Reparación"))
                TCase.AddWhen(New TValue(6), New TValue("Cliente Notificado"))
                TCase.AddWhen(New TValue(7), New TValue("Entregado"))
                TCase.AddWhen(New TValue(8), New TValue("No Entregado, En Custodia"))

                .Selected(New TField("A", "Reparacion_Id", "Id"))
                .Selected(New TField("A", "Cliente_Nombre", "Cliente"))
                .Selected(New TField("A", "Articulo_Nombre", "Artículo"))
                .Selected(TCase)
                .Selected(New TDateTOString(New TField("A", "Reparacion_Fecha"), FormatoFechas.ddMMYYYY, "Fecha"))

                .From(New TFrom("Taller_Reparacion", " A", True))
                .Where(New TField("A", "Emp_Id"), , New TValue(Param.Empresa))
                .Where(New TField("A", "Taller_Id"), , New TValue(Param.Taller))
                ' An Estado of 0 means all states; any other value must match exactly.
                If CInt(Param.Estado) <> 0 Then
                    .Where(New TField("A", "Reparacion_Estado"), , New TValue(CInt(Param.Estado)))
                End If
                ' Both bounds compare the date formatted as year-month-day text, so
                ' Param.FechaDesde and FechaHasta must be in that same eight-digit order for the
                ' text comparison to follow date order.
                .Where(New TDateTOString(New TField("A", "Reparacion_Fecha"), FormatoFechas.YYYYMMdd), MayorOIgual, New TValue(Param.FechaDesde))
                .Where(New TDateTOString(New TField("A", "Reparacion_Fecha"), FormatoFechas.YYYYMMdd), MenorOIgual, New TValue(Param.FechaHasta))

                ' Exactly one extra filter is added, based on TipoFiltro. Any other TipoFiltro
                ' value adds none, so only the company, workshop, state and date filters apply.
                Select Case Param.TipoFiltro
                    Case WELVAVEX.AccesoTablas.TParam.NumericValue
                        .Where(New TField("A", "Reparacion_Id"), , New TValue(Param.Id))
                    Case WELVAVEX.AccesoTablas.TParam.TextSecuence
                        ' Text filters use the Parecido operator on a TConjunto built from the
                        ' typed text rather than plain equality.
                        .Where(New TField("A", "Cliente_Nombre"), Parecido, New TConjunto(Param.Nombre))
                    Case WELVAVEX.AccesoTablas.TParam.TextSecuenceNomArticulo
                        .Where(New TField("A", "Articulo_Nombre"), Parecido, New TConjunto(Param.Articulo))
                End Select

                ' _Cols is reset because _Data now holds a list and not the single record that
                ' Record_Load would describe.
                If .Open Then
                    _Eof = .RowCount <= 0
                    Clear()
                    _Data.Tables.Add(.Data)
                    _MsgError = ""
                    _Cols.Initialize()
                    Return True
                Else
                    WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, .MSG_Error, "List")
                    _MsgError = .MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "List")
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Finds sold units of an article that could enter the workshop. It runs two queries with
    ''' identical column lists over two parallel sets of tables, the Ticket_* tables and the
    ''' Factura_* tables, and combines them with a UNION into _Data. The filters come from
    ''' ArtTaller. The result is not copied into ArtTaller here.
    ''' </summary>
    Public Function Filtrar_Articulos_Taller() As Boolean
        Try
            Dim QUnion As New WELVAVEX.AccesoDatos.TUnion(_Transaccion.Conexion)
            Dim QVentas As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
            Dim QNotasCreditoVenta As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)

            ' The warranty expiry is computed in SQL as Detalle_Fecha plus
            ' Articulo_Tiempo_Garantia days. For example, a unit whose article has 30 gets
            ' Fecha_Vence_Garantia 30 days after its detail date. The same object is selected by
            ' both queries.
            Dim DateAdd As New TDateADD(New TField("B", "Detalle_Fecha"), New TField("A", "Articulo_Tiempo_Garantia"), PartOfDate.DD, "Fecha_Vence_Garantia")

            With QVentas
                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("B", "Suc_Id"))
                .Selected(New TField("C", "Suc_Nombre"))
                .Selected(New TField("A", "Casa_Id"))
                .Selected(New TField("A", "Marca_Id"))
                .Selected(New TField("A", "Articulo_Id"))
                .Selected(New TField("A", "Articulo_Nombre"))
                .Selected(New TField("B", "Detalle_Serie"))
                .Selected(New TField("A", "Articulo_Modelo"))
                .Selected(New TField("B", "Detalle_Fecha"))
                .Selected(New TField("A", "Articulo_Datos_Garantia"))
                .Selected(DateAdd)
                .Selected(New TField("B", "Factura_Id"))
                .Selected(New TField("D", "Detalle_Cantidad"))
                .Selected(New TField("D", "Detalle_Precio_Unitario"))
                .Selected(New TField("E", "Cliente_Id"))
                .Selected(New TField("E", "Factura_Cliente"))

                ' The five tables are joined only through the equality conditions added with Where
                ' below (B to A on company and article, C, D and E to B), so a missing condition
                ' would produce a cross product.
                .From(New TFrom("Articulo", "A", True))
                .From(New TFrom("Ticket_Detalle_Serie", "B", True))
                .From(New TFrom("Sucursal", "C", True))
                .From(New TFrom("Ticket_Detalle", "D", True))
                .From(New TFrom("Ticket_Encabezado", "E", True))

                .Where(New TField("A", "Emp_Id"), , New TValue(ArtTaller.Emp_Id))
                ' Each optional filter is added only when its criterion is set: a non-empty
                ' string, or a Factura_Id other than 0. With all of them empty, the only filter
                ' left is the company.
                If ArtTaller.Articulo_Id <> "" Then
                    .Where(New TField("A", "Articulo_Id"), , New TValue(ArtTaller.Articulo_Id))
                End If
                If ArtTaller.Modelo <> "" Then
                    .Where(New TField("A", "Articulo_Modelo"), , New TValue(ArtTaller.Modelo))
                End If
                If ArtTaller.Nombre <> "" Then
                    .Where(New TField("A", "Articulo_Nombre"), Parecido, New TConjunto(ArtTaller.Nombre))
                End If

                .Where(New TField("B", "Emp_Id"), , New TField("A", "Emp_Id"))
                .Where(New TField("B", "Articulo_Id"), , New TField("A", "Articulo_Id"))
                If ArtTaller.Serie <> "" Then
                    .Where(New TField("B", "Detalle_Serie"), , New TValue(ArtTaller.Serie))
                End If
                If ArtTaller.Factura_Id <> 0 Then
                    .Where(New TField("B", "Factura_Id"), , New TValue(ArtTaller.Factura_Id))
                End If

                ' The date range is used only when Fecha_Venta_Del differs from the 1/1/1900
                ' sentinel, and then Fecha_Venta_Al is always used as the upper bound. Both bounds
                ' compare Factura_Fecha converted to text through TConvertToString.
                If ArtTaller.Fecha_Venta_Del <> #1/1/1900# Then
                    .Where(New TConvertToString(New TField("B", "Factura_Fecha")), MayorOIgual, New TValue(ArtTaller.Fecha_Venta_Del))
                    .Where(New TConvertToString(New TField("B", "Factura_Fecha")), MenorOIgual, New TValue(ArtTaller.Fecha_Venta_Al))
                End If

                .Where(New TField("C", "Emp_Id"), , New TField("B", "Emp_Id"))
                .Where(New TField("C", "Suc_Id"), , New TField("B", "Suc_Id"))

                .Where(New TField("D", "Emp_Id"), , New TField("B", "Emp_Id"))
                .Where(New TField("D", "Suc_Id"), , New TField("B", "Suc_Id"))
                .Where(New TField("D", "Caja_Id"), , New TField("B", "Caja_Id"))
                .Where(New TField("D", "Factura_Id"), , New TField("B", "Factura_Id"))

                .Where(New TField("E", "Emp_Id"), , New TField("B", "Emp_Id"))
                .Where(New TField("E", "Suc_Id"), , New TField("B", "Suc_Id"))
                .Where(New TField("E", "Caja_Id"), , New TField("B", "Caja_Id"))
                .Where(New TField("E", "Factura_Id"), , New TField("B", "Factura_Id"))

            End With

            ' The selected columns must stay in the same order and count as in QVentas, because
            ' the UNION lines up columns by position.
            With QNotasCreditoVenta
                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("B", "Suc_Id"))
                .Selected(New TField("C", "Suc_Nombre"))
                .Selected(New TField("A", "Casa_Id"))
                .Selected(New TField("A", "Marca_Id"))
                .Selected(New TField("A", "Articulo_Id"))
                .Selected(New TField("A", "Articulo_Nombre"))
                .Selected(New TField("B", "Detalle_Serie"))
                .Selected(New TField("A", "Articulo_Modelo"))
                .Selected(New TField("B", "Detalle_Fecha"))
                .Selected(New TField("A", "Articulo_Datos_Garantia"))
                .Selected(DateAdd)
                .Selected(New TField("B", "Factura_Id"))
                .Selected(New TField("D", "Detalle_Cantidad"))
                .Selected(New TField("D", "Detalle_Precio_Unitario"))
                .Selected(New TField("E", "Cliente_Id"))
                .Selected(New TField("E", "Factura_Cliente"))

                .From(New TFrom("Articulo", "A", True))
                .From(New TFrom("Factura_Detalle_Serie", "B", True))
                .From(New TFrom("Sucursal", "C", True))
                .From(New TFrom("Factura_Detalle", "D", True))
                .From(New TFrom("Factura_Encabezado", "E", True))

                .Where(New TField("A", "Emp_Id"), , New TValue(ArtTaller.Emp_Id))
                If ArtTaller.Articulo_Id <> "" Then
                    .Where(New TField("A", "Articulo_Id"), , New TValue(ArtTaller.Articulo_Id))
                End If
                If ArtTaller.Modelo <> "" Then
                    .Where(New TField("A", "Articulo_Modelo"), , New TValue(ArtTaller.Modelo))
                End If
                If ArtTaller.Nombre <> "" Then
                    .Where(New TField("A", "Articulo_Nombre"), Parecido, New TConjunto(ArtTaller.Nombre))
                End If

                .Where(New TField("B", "Emp_Id"), , New TField("A", "Emp_Id"))
                .Where(New TField("B", "Articulo_Id"), , New TField("A", "Articulo_Id"))
                If ArtTaller.Serie <> "" Then
                    .Where(New TField("B", "Detalle_Serie"), , New TValue(ArtTaller.Serie))
                End If
                If ArtTaller.Factura_Id <> 0 Then
                    .Where(New TField("B", "Factura_Id"), , New TValue(ArtTaller.Factura_Id))
                End If

                If ArtTaller.Fecha_Venta_Del <> #1/1/1900# Then
                    .Where(New TConvertToString(New TField("B", "Factura_Fecha")), MayorOIgual, New TValue(ArtTaller.Fecha_Venta_Del))
                    .Where(New TConvertToString(New TField("B", "Factura_Fecha")), MenorOIgual, New TValue(ArtTaller.Fecha_Venta_Al))
                End If

                .Where(New TField("C", "Emp_Id"), , New TField("B", "Emp_Id"))
                .Where(New TField("C", "Suc_Id"), , New TField("B", "Suc_Id"))

                .Where(New TField("D", "Emp_Id"), , New TField("B", "Emp_Id"))
                .Where(New TField("D", "Suc_Id"), , New TField("B", "Suc_Id"))
                .Where(New TField("D", "Caja_Id"), , New TField("B", "Caja_Id"))
                .Where(New TField("D", "Factura_Id"), , New TField("B", "Factura_Id"))

                .Where(New TField("E", "Emp_Id"), , New TField("B", "Emp_Id"))
                .Where(New TField("E", "Suc_Id"), , New TField("B", "Suc_Id"))
                .Where(New TField("E", "Caja_Id"), , New TField("B", "Caja_Id"))
                .Where(New TField("E", "Factura_Id"), , New TField("B", "Factura_Id"))
            End With

            ' The UNION of the two queries is what gets opened; neither query is run on its own.
            With QUnion
                .AddSql(QVentas)
                .AddSql(QNotasCreditoVenta)
                If .Open Then
                    ' On rows the table is stored but neither _Cols nor ArtTaller is filled. On no
                    ' rows it is _Cols, not ArtTaller, that gets Initialize.
                    If .RowCount > 0 Then
                        _Eof = False
                        Clear()
                        _Data.Tables.Add(.Data)
                        Return True
                    Else
                        _Eof = True
                        _MsgError = "No hay datos"
                        _Cols.Initialize()
                        Return False
                    End If
                Else
                    ' Both failure paths here record their message under the tag "Insert".
                    WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, .MSG_Error, "Insert")
                    _MsgError = .MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Insert")
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Adds one log entry to Taller_Reparacion_Bitacora for the current repair, with the user's
    ''' name and a fixed event text picked by pOperacion. Any exception is swallowed and gives
    ''' False, without setting _MsgError or logging.
    ''' </summary>
    Public Function Insertar_Bitacora(pOperacion As String) As Boolean
        Try
            Dim TUsuario As New WELVAVEX.Seguridad.TSegUsuario(_Transaccion.Conexion)

            TUsuario.Col.Usuario_Id = _Cols.Usuario_Id
            ' The ListKey result is not checked. When the user is not found, the entry still gets
            ' whatever Usuario_Id and Nombre TSegUsuario leaves in its Col.
            TUsuario.ListKey()

            Dim TBitacora As New WELVAVEX.Catalogos.TTallerReparacionBitacora(_Transaccion.Conexion)

            With TBitacora.Col
                .Emp_Id = _Cols.Emp_Id
                .Taller_Id = _Cols.Taller_Id
                .Reparacion_Id = _Cols.Reparacion_Id
                ' Bitacora_Id is passed as 0; the value finally stored is decided by
                ' TTallerReparacionBitacora.Insert.
                .Bitacora_Id = 0
                .Usuario_Id = TUsuario.Col.Usuario_Id
                .Usuario_Nombre = TUsuario.Col.Nombre
                .Fecha = Now
            End With

            ' The match is exact and case-sensitive. For example, "asignartecnico" with Tecnico_Id
            ' 7 gives "Se le asigna el técnico 7.". An unknown operation leaves Evento at whatever
            ' the Col already held, and the entry is still inserted.
            Select Case pOperacion
                Case "insertar" : TBitacora.Col.Evento = "Se recibe el artículo."
                Case "asignartecnico" : TBitacora.Col.Evento = "Se le asigna el técnico " & _Cols.Tecnico_Id & "."
                Case "cambiaestado" : TBitacora.Col.Evento = "Cambia estado."
                Case "cambiaposicion" : TBitacora.Col.Evento = "Cambia posición en bodega."
                Case "repuestos" : TBitacora.Col.Evento = "Se asocian repuestos."
                Case "aplicarrepuestos" : TBitacora.Col.Evento = "Se aplica lista de repuestos."
                Case "desaplicarrepuestos" : TBitacora.Col.Evento = "Se desaplica lista de repuestos."
            End Select

            Return TBitacora.Insert
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Writes Tecnico_Id, Reparacion_Estado and the update stamp for the current key. It begins no
    ''' transaction and writes no log entry; Insertar_Bitacora_Asignar_Tecnico and Insertar_Bitacora
    ''' are separate calls for the caller to make.
    ''' </summary>
    Public Function Asignar_Tecnico() As Boolean
        Try
            With New WELVAVEX.AccesoDatos.TUpdate(_Transaccion.Conexion)
                .Table = "Taller_Reparacion"
                .SetValue("Tecnico_Id", New TValue(_Cols.Tecnico_Id))
                .SetValue("Reparacion_Estado", New TValue(_Cols.Estado))
                .SetValue("Reparacion_Fec_Actualizacion", New TValue(Now))
                .Where(New TField("Emp_Id"), , New TValue(_Cols.Emp_Id))
                .Where(New TField("Taller_Id"), , New TValue(_Cols.Taller_Id))
                .Where(New TField("Reparacion_Id"), , New TValue(_Cols.Reparacion_Id))
                If Not .Execute Then Throw New Exception(.MSG_Error)
            End With

            Return True
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Asignar_Tecnico")
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Records one technician assignment row for the current repair with the technician from _Cols
    ''' and the current time. Asignacion_Id is passed as 0 for TTallerAsignacionTecnicoBitacora to
    ''' handle. Exceptions give False with no message.
    ''' </summary>
    Public Function Insertar_Bitacora_Asignar_Tecnico() As Boolean
        Try
            Dim TBitacora As New WELVAVEX.Catalogos.TTallerAsignacionTecnicoBitacora(_Transaccion.Conexion)

            With TBitacora.Col
                .Emp_Id = _Cols.Emp_Id
                .Taller_Id = _Cols.Taller_Id
                .Reparacion_Id = _Cols.Reparacion_Id
                .Tecnico_Id = _Cols.Tecnico_Id
                .Asignacion_Id = 0
                .Fecha = Now
            End With

            Return TBitacora.Insert
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Updates the state and update stamp for the current key. The comments are rewritten only when
    ''' _Cols.Comentarios is not Nothing, so a caller that only changes state can leave the existing
    ''' comments untouched. Failures are logged under the tag "Asignar_Tecnico".
    ''' </summary>
    Public Function Actualizar_Estado() As Boolean
        Try
            With New WELVAVEX.AccesoDatos.TUpdate(_Transaccion.Conexion)
                .Table = "Taller_Reparacion"
                .SetValue("Reparacion_Estado", New TValue(_Cols.Estado))
                .SetValue("Reparacion_Fec_Actualizacion", New TValue(Now))
                .Where(New TField("Emp_Id"), , New TValue(_Cols.Emp_Id))
                .Where(New TField("Taller_Id"), , New TValue(_Cols.Taller_Id))
                .Where(New TField("Reparacion_Id"), , New TValue(_Cols.Reparacion_Id))
                If Not .Execute Then Throw New Exception(.MSG_Error)

                ' This runs after the UPDATE has executed and outside any transaction begun here,
                ' so a comment failure returns False while the state change stays written unless
                ' the caller rolls it back.
                If Not IsNothing(_Cols.Comentarios) Then
                    If Not Insertar_Comentarios() Then Throw New Exception(_MsgError)
                End If

            End With

            Return True
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Asignar_Tecnico")
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Stores the X, Y and Z storage position of the item and refreshes the update stamp. No other
    ''' column changes.
    ''' </summary>
    Public Function Actualizar_Posiciones_Bodega() As Boolean
        Try
            With New WELVAVEX.AccesoDatos.TUpdate(_Transaccion.Conexion)
                .Table = "Taller_Reparacion"
                .SetValue("Reparacion_Posicion_X", New TValue(_Cols.Posicion_X))
                .SetValue("Reparacion_Posicion_Y", New TValue(_Cols.Posicion_Y))
                .SetValue("Reparacion_Posicion_Z", New TValue(_Cols.Posicion_Z))
                .SetValue("Reparacion_Fec_Actualizacion", New TValue(Now))
                .Where(New TField("Emp_Id"), , New TValue(_Cols.Emp_Id))
                .Where(New TField("Taller_Id"), , New TValue(_Cols.Taller_Id))
                .Where(New TField("Reparacion_Id"), , New TValue(_Cols.Reparacion_Id))
                If Not .Execute Then Throw New Exception(.MSG_Error)
            End With

            Return True
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Actualizar_Posiciones_Bodega")
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Technician work list: it shows only repairs of one technician in one exact state. Unlike
    ''' List, an Estado of 0 is matched literally here and does not mean all states.
    ''' </summary>
    Public Function Lista_x_Tecnico(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
        Try
            With New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
                ' The warranty column becomes an image file name for the grid: 1 gives "tick.png",
                ' and any other value gives "spacer.gif".
                Dim TCase = New TCase(New TField("A", "Articulo_Garantia"), New TValue("spacer.gif"), "Garantía")
                TCase.AddWhen(New TValue(1), New TValue("tick.png"))
                .Selected(New TField("A", "Reparacion_Id", "Id"))
                .Selected(New TDateTOString(New TField("A", "Reparacion_Fecha"), FormatoFechas.ddMMYYYY, "Fecha"))
                .Selected(New TField("A", "Cliente_Nombre", "Cliente"))
                .Selected(New TField("A", "Articulo_Nombre", "Artículo"))
                .Selected(TCase)
                .From(New TFrom("Taller_Reparacion", " A", True))
                .Where(New TField("A", "Emp_Id"), , New TValue(Param.Empresa))
                .Where(New TField("A", "Taller_Id"), , New TValue(Param.Taller))
                .Where(New TField("A", "Tecnico_Id"), , New TValue(Param.Tecnico))
                .Where(New TField("A", "Reparacion_Estado"), , New TValue(CInt(Param.Estado)))
                ' TipoElemento 1 keeps only warranty repairs and 2 only non-warranty ones; any
                ' other value keeps both.
                If Param.TipoElemento = 1 Then
                    .Where(New TField("A", "Articulo_Garantia"), , New TValue(True))
                ElseIf Param.TipoElemento = 2 Then
                    .Where(New TField("A", "Articulo_Garantia"), , New TValue(False))
                End If
                .Where(New TDateTOString(New TField("A", "Reparacion_Fecha"), FormatoFechas.YYYYMMdd), MayorOIgual, New TValue(Param.FechaDesde))
                .Where(New TDateTOString(New TField("A", "Reparacion_Fecha"), FormatoFechas.YYYYMMdd), MenorOIgual, New TValue(Param.FechaHasta))
                ' Client and article name filters are optional and are skipped when empty.
                If Param.Nombre <> "" Then
                    .Where(New TField("A", "Cliente_Nombre"), Parecido, New TConjunto(Param.Nombre))
                End If
                If Param.Articulo <> "" Then
                    .Where(New TField("A", "Articulo_Nombre"), Parecido, New TConjunto(Param.Articulo))
                End If
                If .Open Then
                    _Eof = .RowCount <= 0
                    Clear()
                    _Data.Tables.Add(.Data)
                    _MsgError = ""
                    _Cols.Initialize()
                    Return True
                Else
                    WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, .MSG_Error, "List")
                    _MsgError = .MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "List")
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Builds a multi-table dataset for pre-invoicing: "Encabezado" with the repair row, then
    ''' "Repuestos" with applied parts and "Cliente" with the linked client. Suc_Id is part of the
    ''' filter here, unlike in ListKey. _Cols is not refreshed from the row.
    ''' </summary>
    Public Function Cargar_Reparacion_Para_Prefactura() As Boolean
        Try
            With New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
                .Selected(New TField("A", "Reparacion_Id"))
                .Selected(New TField("A", "Cliente_Id"))
                .Selected(New TField("A", "Cliente_Nombre"))
                .Selected(New TField("A", "Articulo_Id"))
                .Selected(New TField("A", "Articulo_Nombre"))
                .Selected(New TField("A", "Articulo_Serie"))
                .Selected(New TField("A", "Articulo_Modelo"))
                .Selected(New TField("A", "Reparacion_Estado"))
                .From(New TFrom("Taller_Reparacion", "A", True))
                .Where(New TField("A", "Emp_Id"), , New TValue(_Cols.Emp_Id))
                .Where(New TField("A", "Suc_Id"), , New TValue(_Cols.Suc_Id))
                .Where(New TField("A", "Taller_Id"), , New TValue(_Cols.Taller_Id))
                .Where(New TField("A", "Reparacion_Id"), , New TValue(_Cols.Reparacion_Id))
                If .Open Then
                    If .RowCount > 0 Then
                        _Eof = False
                        Clear()
                        .Data.TableName = "Encabezado"
                        _Data.Tables.Add(.Data)
                        ' The parts query filters on Emp_Id, Suc_Id and Reparacion_Id from _Cols,
                        ' not on Taller_Id.
                        Dim dtRepuestos As DataTable = Lista_Repuestos_Aplicados()
                        ' "Repuestos" and "Cliente" are added only when their lookup returns a
                        ' table, so consumers must check that each table exists before using it.
                        If Not IsNothing(dtRepuestos) Then
                            dtRepuestos.TableName = "Repuestos"
                            _Data.Tables.Add(dtRepuestos)
                        End If
                        ' CInt on the stored Cliente_Id raises an exception for DBNull or for
                        ' values beyond the Integer range; the Catch turns that into False after
                        ' "Encabezado" was already added.
                        Dim dtCliente As DataTable = Consulta_Cliente_LDCOM(CInt(_Data.Tables("Encabezado").Rows(0)("Cliente_Id")))
                        If Not IsNothing(dtCliente) Then
                            dtCliente.TableName = "Cliente"
                            _Data.Tables.Add(dtCliente)
                        End If
                        Return True
                    Else
                        _Eof = True
                        _MsgError = "No hay datos"
                        _Cols.Initialize()
                        Return False
                    End If
                Else
                    WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, .MSG_Error, "Cargar_Reparacion_Para_Prefactura")
                    _MsgError = .MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Cargar_Reparacion_Para_Prefactura")
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Lists repairs that can still be invoiced: not under warranty and with Prefactura_Id 0,
    ''' within the date range and optional name, article and id filters.
    ''' </summary>
    Public Function Lista_Facturar(ByVal pParam As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
        Try
            With New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
                .Selected(New TField("A", "Reparacion_Id"))
                .Selected(New TField("A", "Cliente_Nombre"))
                .Selected(New TField("A", "Articulo_Nombre"))
                .Selected(New TField("A", "Articulo_Serie"))
                .Selected(New TField("A", "Articulo_Modelo"))
                .Selected(New TField("A", "Reparacion_Fecha"))
                .From(New TFrom("Taller_Reparacion", "A", True))

                .Where(New TField("A", "Emp_Id"), , New TValue(pParam.Empresa))
                .Where(New TField("A", "Taller_Id"), , New TValue(pParam.Taller))
                .Where(New TField("A", "Articulo_Garantia"), , New TValue(False))
                .Where(New TField("A", "Prefactura_Id"), , New TValue(0))

                ' Dates are compared as AAAAMMDD text, as in List, so FechaHasta includes the whole
                ' day.
                .Where(New TDateTOString(New TField("A", "Reparacion_Fecha"), FormatoFechas.YYYYMMdd), MayorOIgual, New TValue(pParam.FechaDesde))
                .Where(New TDateTOString(New TField("A", "Reparacion_Fecha"), FormatoFechas.YYYYMMdd), MenorOIgual, New TValue(pParam.FechaHasta))
                If pParam.Nombre <> "" Then
                    .Where(New TField("A", "Cliente_Nombre"), Parecido, New TConjunto(pParam.Nombre))
                End If
                If pParam.Articulo <> "" Then
                    .Where(New TField("A", "Articulo_Nombre"), Parecido, New TConjunto(pParam.Articulo))
                End If
                ' An Id of 0 means any repair.
                If pParam.Id <> 0 Then
                    .Where(New TField("A", "Reparacion_Id"), , New TValue(pParam.Id))
                End If


                ' TipoElemento 1 matches the given state exactly; any other value keeps states
                ' strictly above it. For example, Estado 3 with TipoElemento 2 lists states 4 and
                ' higher.
                If pParam.TipoElemento = 1 Then
                    .Where(New TField("A", "Reparacion_Estado"), , New TValue(CInt(pParam.Estado)))
                Else
                    .Where(New TField("A", "Reparacion_Estado"), Mayor, New TValue(CInt(pParam.Estado)))
                End If

                If .Open Then
                    _Eof = .RowCount <= 0
                    Clear()
                    _Data.Tables.Add(.Data)
                    _MsgError = ""
                    _Cols.Initialize()
                    Return True
                Else
                    WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, .MSG_Error, "Lista_Facturar")
                    _MsgError = .MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Lista_Facturar")
            _MsgError = ex.Message
            Return False
        End Try
    End Function
#End Region
#Region "FuncionesInternas"
    ''' <summary>
    ''' Copies row 0 of table 0 into _Cols and casts each column to its field type. A DBNull in any
    ''' of these columns makes the cast throw, which reaches the caller's Catch. The three lookups
    ''' at the end run only after the key fields are set, because each of them filters on
    ''' _Cols.Emp_Id, Taller_Id and Reparacion_Id.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id = CInt(.Item("Emp_Id"))
            _Cols.Taller_Id = CInt(.Item("Taller_Id"))
            _Cols.Reparacion_Id = CLng(.Item("Reparacion_Id"))
            _Cols.Cliente_Id = CLng(.Item("Cliente_Id"))
            _Cols.Cliente_Nombre = CStr(.Item("Cliente_Nombre"))
            _Cols.Usuario_Id = CInt(.Item("Usuario_Id"))
            _Cols.Tecnico_Id = CInt(.Item("Tecnico_Id"))
            _Cols.Articulo_Id = CStr(.Item("Articulo_Id"))
            _Cols.Articulo_Nombre = CStr(.Item("Articulo_Nombre"))
            _Cols.Serie = CStr(.Item("Articulo_Serie"))
            _Cols.Modelo = CStr(.Item("Articulo_Modelo"))
            _Cols.Garantia = CBool(.Item("Articulo_Garantia"))
            _Cols.Vendido = CBool(.Item("Articulo_Vendido"))
            _Cols.En_Catalogo = CBool(.Item("Articulo_Catalogo"))
            _Cols.Fecha_Venta = CDate(.Item("Articulo_Fecha_Venta"))
            _Cols.Fecha_FinGarantia = CDate(.Item("Articulo_Fecha_FinGarantia"))
            _Cols.Estado = CInt(.Item("Reparacion_Estado"))
            _Cols.Fecha = CDate(.Item("Reparacion_Fecha"))
            _Cols.Fecha_Aplicado = CDate(.Item("Reparacion_Fecha_Aplicado"))
            _Cols.Fecha_Inicio = CDate(.Item("Reparacion_Fecha_Inicio"))
            _Cols.Fecha_Reparado = CDate(.Item("Reparacion_Fecha_Reparado"))
            _Cols.Fecha_Contacto = CDate(.Item("Reparacion_Fecha_Contacto"))
            _Cols.Fecha_Despacho = CDate(.Item("Reparacion_Fecha_Despacho"))
            _Cols.Fecha_Entrega = CDate(.Item("Reparacion_Fecha_Entrega"))
            _Cols.Costo = CDbl(.Item("Reparacion_Costo"))
            _Cols.Subtotal_Exento = CDbl(.Item("Reparacion_Subtotal_Exento"))
            _Cols.Subtotal_Gravado = CDbl(.Item("Reparacion_Subtotal_Gravado"))
            _Cols.Descuento = CDbl(.Item("Reparacion_Descuento"))
            _Cols.Impuesto = CDbl(.Item("Reparacion_Impuesto"))
            _Cols.Servicio = CDbl(.Item("Reparacion_Servicio"))
            _Cols.Total = CDbl(.Item("Reparacion_Total"))
            _Cols.Suc_Id = CInt(.Item("Suc_Id"))
            _Cols.Caja_Id = CInt(.Item("Caja_Id"))
            _Cols.Factura_Id = CLng(.Item("Factura_Id"))
            _Cols.Posicion_X = CInt(.Item("Reparacion_Posicion_X"))
            _Cols.Posicion_Y = CInt(.Item("Reparacion_Posicion_Y"))
            _Cols.Posicion_Z = CInt(.Item("Reparacion_Posicion_Z"))
            _Cols.Repuestos_Aplicados = CBool(.Item("Reparacion_Repuesto_Aplicado"))
            ' Each of these can return Nothing when its query fails, so consumers of Comentarios,
            ' Desperfectos and Bitacora must allow for a missing dataset.
            _Cols.Comentarios = Consultar_Comentarios()
            _Cols.Desperfectos = Consultar_Desperfectos()
            _Cols.Bitacora = Consultar_Eventos_Bitacora()
        End With
    End Sub
    ''' <summary>
    ''' Next id is the current maximum Reparacion_Id for this Emp_Id and Taller_Id plus one, so
    ''' numbering restarts per workshop. Example: if the highest stored id is 41 the new one is 42.
    ''' With no rows MAX returns DBNull and the result is 1; if the query fails its error is raised.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        ' The query runs on _Transaccion's connection, so when Insert calls it, the MAX is read
        ' inside the transaction Insert has just begun.
        With New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
            .Selected(New TMax(New TField("A", "Reparacion_Id"), "Maximo"))
            .From(New TFrom("Taller_Reparacion", "A", True))
            .Where(New TField("A", "Emp_Id"), , New TValue(_Cols.Emp_Id))
            .Where(New TField("A", "Taller_Id"), , New TValue(_Cols.Taller_Id))
            If .Open Then
                If IsDBNull(.Data.Rows(0).Item("Maximo")) Then Return 1
                Return .Data.Rows(0).Item("Maximo") + 1
            Else
                Throw New Exception(.MSG_Error)
            End If
        End With
    End Function
    ''' <summary>
    ''' Copies the first row of _Data table 0 into ArtTaller. The column names match those selected
    ''' by Filtrar_Articulos_Taller, so that call must have filled _Data with at least one row
    ''' first.
    ''' </summary>
    Protected Sub Llenar_Datos_Articulo()
        _ArtTaller.Initialize()
        With _Data.Tables(0).Rows(0)
            ArtTaller.Emp_Id = CInt(.Item("Emp_Id"))
            ArtTaller.Suc_Id = CInt(.Item("Suc_Id"))
            ArtTaller.Suc_Nombre = CStr(.Item("Suc_Nombre"))
            ArtTaller.Casa_Id = CInt(.Item("Casa_Id"))
            ArtTaller.Marca_Id = CInt(.Item("Marca_Id"))
            ArtTaller.Articulo_Id = CStr(.Item("Articulo_Id"))
            ArtTaller.Nombre = CStr(.Item("Articulo_Nombre"))
            ArtTaller.Serie = CStr(.Item("Detalle_Serie"))
            ArtTaller.Modelo = CStr(.Item("Articulo_Modelo"))
            ' The sale detail date is stored in Fecha_Venta_Del, the field that is also the start
            ' of the sale-date filter.
            ArtTaller.Fecha_Venta_Del = CDate(.Item("Detalle_Fecha"))
            ArtTaller.Tiene_Garantia = CBool(.Item("Articulo_Datos_Garantia"))
            ArtTaller.Cliente_Id = CInt(.Item("Cliente_Id"))
            ArtTaller.Fecha_Vence_Garantia = CDate(.Item("Fecha_Vence_Garantia"))
            ArtTaller.Factura_Id = CInt(.Item("Factura_Id"))
            ArtTaller.Cantidad = CInt(.Item("Detalle_Cantidad"))
            ArtTaller.Precio = CDbl(.Item("Detalle_Precio_Unitario"))
        End With
    End Sub
    ''' <summary>
    ''' Inserts one defect-link row per row of _Cols.Desperfectos table 0. The row must have
    ''' Categoria, Subcategoria, Marca and Desperfecto columns. A single
    ''' TTallerDesperfectosXReparacion is reused: the key is set once and the four ids are
    ''' overwritten per row. The loop stops at the first failing row. Nothing, or a table with no
    ''' rows, returns True. There is no Try here, so exceptions reach the Catch of Insert.
    ''' </summary>
    Private Function Insertar_Desperfectos() As Boolean
        With New TTallerDesperfectosXReparacion(_Transaccion.Conexion)
            .Col.Emp_Id = _Cols.Emp_Id
            .Col.Taller_Id = _Cols.Taller_Id
            .Col.Reparacion_Id = _Cols.Reparacion_Id
            If Not IsNothing(_Cols.Desperfectos) Then
                ' The dataset that Record_Load builds through Consultar_Desperfectos has only a
                ' Desperfecto name column, so it does not have the columns read here.
                For Each Row As DataRow In _Cols.Desperfectos.Tables(0).Rows
                    .Col.Categoria_Id = CInt(Row.Item("Categoria"))
                    .Col.Subcategoria_Id = CInt(Row.Item("Subcategoria"))
                    .Col.Marca_Id = CInt(Row.Item("Marca"))
                    .Col.Desperfecto_Id = CInt(Row.Item("Desperfecto"))
                    If Not .Insert Then
                        _MsgError = .MSG_Error
                        Return False
                    End If
                Next
                Return True
            Else
                Return True
            End If
        End With
    End Function
    ''' <summary>
    ''' Replaces the repair's comments: Quitar_Comentarios_Reparacion runs first for the key, then
    ''' every row of _Cols.Comentarios is inserted again. The rows use the column names that
    ''' Consultar_Comentarios produces, so a loaded set can be edited and written back. There is no
    ''' Try here, so exceptions reach the calling method.
    ''' </summary>
    Private Function Insertar_Comentarios() As Boolean

        Dim TComentarios As New WELVAVEX.Catalogos.TTallerComentario(_Transaccion.Conexion)
        With TComentarios
            .Col.Emp_Id = _Cols.Emp_Id
            .Col.Taller_Id = _Cols.Taller_Id
            .Col.Reparacion_Id = _Cols.Reparacion_Id
            If .Quitar_Comentarios_Reparacion() Then
                If Not IsNothing(_Cols.Comentarios) Then
                    For Each Row As DataRow In _Cols.Comentarios.Tables(0).Rows
                        ' The key is set again on every pass before Insert.
                        .Col.Emp_Id = _Cols.Emp_Id
                        .Col.Taller_Id = _Cols.Taller_Id
                        .Col.Reparacion_Id = _Cols.Reparacion_Id
                        .Col.Comentario_Id = 0
                        .Col.Suc_Id = _Cols.Suc_Id
                        .Col.Usuario_Id = _Cols.Usuario_Id
                        .Col.Tecnico_Id = CInt(Row.Item("Tecnico_Id"))
                        ' Every rewritten comment gets the repair's current Estado and Usuario_Id,
                        ' not the values it had when first written; date, technician and text come
                        ' from the row.
                        .Col.Estado = _Cols.Estado
                        .Col.Fecha = CDate(Row.Item("Fecha"))
                        .Col.Descripcion = CStr(Row.Item("Descripción"))
                        ' This reverses the image mapping of Consultar_Comentarios:
                        ' "priority_low.gif" becomes 0 and "priority_high.gif" becomes 2. Any
                        ' other text, including "spacer.gif", becomes 1. For example, a row shown
                        ' with the high icon is stored with Importancia 2.
                        Select Case Row.Item("Importancia").ToString
                            Case "priority_low.gif" : .Col.Importancia = 0
                            Case "priority_high.gif" : .Col.Importancia = 2
                            Case Else : .Col.Importancia = 1
                        End Select
                        If Not .Insert Then
                            _MsgError = .MSG_Error
                            Return False
                        End If
                    Next
                    Return True
                Else
                    Return True
                End If
            Else
                ' The removal step failed, so no comment is inserted and the caller gets False
                ' with that message.
                _MsgError = .MSG_Error
                Return False
            End If
        End With
    End Function
    ''' <summary>
    ''' Loads the repair's comments for display, with importance shown as an icon name (0 is the low
    ''' icon, 2 the high icon, anything else "spacer.gif") and the technician's name. The
    ''' Taller_Tecnico join is done through Where equalities, so comments whose technician has no
    ''' matching row in that table are left out. Failure returns Nothing without a message.
    ''' </summary>
    Private Function Consultar_Comentarios() As DataSet
        Try
            Dim TCase = New TCase(New TField("A", "Comentario_Importancia"), New TValue("spacer.gif"), "Importancia")
            TCase.AddWhen(New TValue(0), New TValue("priority_low.gif"))
            TCase.AddWhen(New TValue(2), New TValue("priority_high.gif"))
            With New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
                .Selected(TCase)
                .Selected(New TField("A", "Comentario_Id", "Id"))
                .Selected(New TField("A", "Comentario_Fecha", "Fecha"))
                .Selected(New TField("A", "Tecnico_Id"))
                .Selected(New TField("B", "Tecnico_Nombre", "Técnico"))
                .Selected(New TField("A", "Comentario_Descripcion", "Descripción"))
                .From(New TFrom("Taller_Comentario", "A", True))
                .From(New TFrom("Taller_Tecnico", "B", True))
                .Where(New TField("A", "Emp_Id"), , New TValue(_Cols.Emp_Id))
                .Where(New TField("A", "Taller_Id"), , New TValue(_Cols.Taller_Id))
                .Where(New TField("A", "Reparacion_Id"), , New TValue(_Cols.Reparacion_Id))
                .Where(New TField("B", "Emp_Id"), , New TField("A", "Emp_Id"))
                .Where(New TField("B", "Taller_Id"), , New TField("A", "Taller_Id"))
                .Where(New TField("B", "Tecnico_Id"), , New TField("A", "Tecnico_Id"))
                If .Open Then
                    Dim DataSet As New DataSet
                    DataSet.Tables.Add(.Data)
                    Return DataSet
                Else
                    Return Nothing
                End If
            End With
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns only the defect names for the repair, found by matching all five identifying columns
    ''' against Taller_Desperfecto. Failure returns Nothing.
    ''' </summary>
    Private Function Consultar_Desperfectos() As DataSet
        Try
            With New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
                .Selected(New TField("B", "Desperfecto_Nombre", "Desperfecto"))
                .From(New TFrom("Taller_Desperfecto_x_Reparacion", "A", True))
                .From(New TFrom("Taller_Desperfecto", "B", True))
                .Where(New TField("A", "Emp_Id"), , New TValue(_Cols.Emp_Id))
                .Where(New TField("A", "Taller_Id"), , New TValue(_Cols.Taller_Id))
                .Where(New TField("A", "Reparacion_Id"), , New TValue(_Cols.Reparacion_Id))
                .Where(New TField("B", "Emp_Id"), , New TField("A", "Emp_Id"))
                .Where(New TField("B", "Categoria_Id"), , New TField("A", "Categoria_Id"))
                .Where(New TField("B", "Subcategoria_Id"), , New TField("A", "Subcategoria_Id"))
                .Where(New TField("B", "Marca_Id"), , New TField("A", "Marca_Id"))
                .Where(New TField("B", "Desperfecto_Id"), , New TField("A", "Desperfecto_Id"))
                If .Open Then
                    Dim dtTmp As New DataSet
                    dtTmp.Tables.Add(.Data)
                    Return dtTmp
                Else
                    Return Nothing
                End If
            End With
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns the log events split into year, month and day, sorted by those three parts. Events
    ''' on the same day have no defined order among themselves. A failed Open returns Nothing
    ''' silently; an exception is also logged and stored in _MsgError.
    ''' </summary>
    Private Function Consultar_Eventos_Bitacora() As DataSet
        Try
            With New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
                .Selected(New TDatePart(New TField("Bitacora_Fecha"), PartOfDate.YYYY, "Ano"))
                .Selected(New TDatePart(New TField("Bitacora_Fecha"), PartOfDate.MM, "Mes"))
                .Selected(New TDatePart(New TField("Bitacora_Fecha"), PartOfDate.DD, "Dia"))
                .Selected(New TField("Bitacora_Evento"))

                .From(New TFrom("Taller_Reparacion_Bitacora", True))

                .Where(New TField("Emp_Id"), , New TValue(_Cols.Emp_Id))
                .Where(New TField("Taller_Id"), , New TValue(_Cols.Taller_Id))
                .Where(New TField("Reparacion_Id"), , New TValue(_Cols.Reparacion_Id))
                .OrdenBy("", "Ano", TipoOrden.Ascendente)
                .OrdenBy("", "Mes", TipoOrden.Ascendente)
                .OrdenBy("", "Dia", TipoOrden.Ascendente)
                If .Open Then
                    Dim dtTmp As New DataSet
                    dtTmp.Tables.Add(.Data)
                    Return dtTmp
                Else
                    Return Nothing
                End If
            End With
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Consultar_Eventos_Bitacora")
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Lists the parts recorded for the repair. Repuesto_Cantidad is renamed Detalle_Cantidad so
    ''' the table has the same quantity column name as the sale-detail rows. A query with no rows
    ''' returns an empty table, not Nothing.
    ''' </summary>
    Private Function Lista_Repuestos_Aplicados() As DataTable
        Try
            With New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
                .Selected(New TField("A", "Articulo_Id"))
                .Selected(New TField("A", "Repuesto_Cantidad", "Detalle_Cantidad"))
                .From(New TFrom("Taller_Reparacion_Repuesto", "A", True))
                .Where(New TField("A", "Emp_Id"), , New TValue(_Cols.Emp_Id))
                .Where(New TField("A", "Suc_Id"), , New TValue(_Cols.Suc_Id))
                .Where(New TField("A", "Reparacion_Id"), , New TValue(_Cols.Reparacion_Id))
                If .Open Then
                    Return .Data
                Else
                    WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, .MSG_Error, "Lista_Repuestos_Aplicados")
                    Return Nothing
                End If
            End With
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Lista_Repuestos_Aplicados")
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Resolves a workshop client in two steps. First Taller_Cliente gives Cliente_Id_LDCOM for the
    ''' company and workshop client id, taking only the first row. Then that id is read from the
    ''' Cliente table with its default seller. A missing mapping, a missing client or a failed
    ''' second query returns Nothing.
    ''' </summary>
    Private Function Consulta_Cliente_LDCOM(ByVal pCliente_Id As Integer) As DataTable
        Try
            Dim QTallerCliente As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
            Dim QCliente As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
            With QTallerCliente
                .Selected(New TField("Cliente_Id_LDCOM"))
                .From(New TFrom("Taller_Cliente", True))
                .Where(New TField("Emp_Id"), , New TValue(_Cols.Emp_Id))
                .Where(New TField("Cliente_Id"), , New TValue(pCliente_Id))
                If .Open Then
                    If .RowCount > 0 Then

                        QCliente.Selected(New TField("Cliente_Id"))
                        QCliente.Selected(New TField("Cliente_Nombre"))
                        QCliente.Selected(New TField("Cliente_Vendedor_Default"))
                        QCliente.From(New TFrom("Cliente", True))
                        QCliente.Where(New TField("Emp_Id"), , New TValue(_Cols.Emp_Id))
                        QCliente.Where(New TField("Cliente_Id"), , New TValue(.Data.Rows(0).Item("Cliente_Id_LDCOM")))
                        If QCliente.Open Then
                            If QCliente.RowCount > 0 Then

                                Return QCliente.Data
                            Else
                                Return Nothing
                            End If
                        Else
                            Return Nothing
                        End If
                    Else
                        Return Nothing
                    End If
                Else
                    WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, .MSG_Error, "Consulta_Cliente_LDCOM")
                    Return Nothing
                End If

            End With
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Consulta_Cliente_LDCOM")
            Return Nothing
        End Try
    End Function


#End Region

End Class

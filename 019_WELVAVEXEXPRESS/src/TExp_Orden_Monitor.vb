' Reads order-monitor data for one company and call center from Exp_Analisis_Tiempos_PAR joined to
' the order and suborder tables. Each method builds nested TQuery objects and opens only the
' outermost one. Obtener_Ordenes returns one record per order group, which is the e-commerce sale
' for e-commerce orders and otherwise the order itself, filtered by state, branch and activation
' day. Obtener_Tiempos_Ordenes returns the elapsed and estimated times per group, and
' Obtener_Sucursales_Monitoreo lists the branches that have rows in a state. All three read only
' analysis rows whose Estatus is 'Totales'; when the open fails or an exception occurs, they log
' the message, store it in _MsgError and return Nothing instead of a list.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES.Metodos

Public Class TExp_Orden_Monitor
    Inherits TManagerTable

    ''' <summary>
    ''' Backing instance for Col, created with the manager so Col returns an object until a caller
    ''' assigns another one.
    ''' </summary>
    Private _Cols As New TRegExp_Orden_Monitor

    ''' <summary>
    ''' The connection goes to TManagerTable; every query below takes its connection from the
    ''' inherited _Transaccion.
    ''' </summary>
    Public Sub New(pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    Public Property Col As TRegExp_Orden_Monitor
        Get
            Return _Cols
        End Get
        Set(value As TRegExp_Orden_Monitor)
            _Cols = value
        End Set
    End Property

    ''' <summary>
    ''' Returns monitor rows ordered by activation date: Nothing on failure, an empty list when
    ''' nothing matches. A pSucursalId of 0 means any branch, and a pEstado other than Totales,
    ''' En_Ruta or Terminadas yields an empty list (see mOpcion).
    ''' </summary>
    Public Function Obtener_Ordenes(pEmpresaId As Integer, pCallCenterId As Integer, pSucursalId As Integer, pEstado As EEstado_Orden, pFechaActiva As Date) As List(Of TRegExp_Orden_Monitor)
        Dim mRegistros As New List(Of TRegExp_Orden_Monitor)
        Try
            ' State codes that count as Totales in the Estado CASE below; they match the Totales
            ' list used by the other two methods.
            Dim mCampos As String = "'O', 'I', 'D', 'M', 'F', 'E'"
            ' CASE on Orden_Ecommerce: 1 groups the order under its Eco_Venta_Id, any other value
            ' under its own Orden_Id, so several orders of one e-commerce sale collapse into one
            ' monitor row. E.g. Orden_Ecommerce 1 with Eco_Venta_Id 500 gives group 500;
            ' Orden_Ecommerce 0 with Orden_Id 77 gives group 77.
            Dim mOrden_Grupo As New TCase(New TField("OE", "Orden_Ecommerce"), New TField("OE", "Orden_Id"), "Orden_Grupo")
            Call mOrden_Grupo.AddWhen(New TValue(1), New TField("OE", "Eco_Venta_Id"))

            ' Same switch for the displayed name: e-commerce orders show Orden_Cliente, all others
            ' show Orden_Ubicacion_Nombre.
            Dim mUbicacioNombre As New TCase(New TField("OE", "Orden_Ecommerce"), New TField("OE", "Orden_Ubicacion_Nombre"), "Cliente_Nombre")
            Call mUbicacioNombre.AddWhen(New TValue(1), New TField("OE", "Orden_Cliente"))

            ' Numeric state code: 1 for the Totales codes, 2 for 'R', 3 for 'T' and 4 otherwise.
            ' These numbers are what mOpcion is compared with, so a row coded 4 never reaches the
            ' result.
            Dim mEstado As New TCase(New TField("", ""), New TValue(4), "Estado")
            Call mEstado.AddWhen(New TField("A", "Estado"), OperadoresFiltros.En, New TConjunto(mCampos), New TValue(1))
            Call mEstado.AddWhen(New TField("A", "Estado"), OperadoresFiltros.Igual, New TValue("R"), New TValue(2))
            Call mEstado.AddWhen(New TField("A", "Estado"), OperadoresFiltros.Igual, New TValue("T"), New TValue(3))

            ' Branch flag: 1 when the suborder's Suc_Id equals pSucursalId or when pSucursalId is
            ' 0, else 0. It is summed up the levels, so a group survives if any of its rows is in
            ' the branch. E.g. suborders at branches 3 and 5 with pSucursalId 5 give Filtrado 1
            ' (kept); with pSucursalId 7 they give 0 (dropped).
            Dim mFiltro As New TCase(New TField("", ""), New TValue(0), "Filtrado")
            Call mFiltro.AddWhen(New TField("SE", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pSucursalId), New TValue(1))
            Call mFiltro.AddWhen(New TValue(pSucursalId), OperadoresFiltros.Igual, New TValue(0), New TValue(1))

            ' Order header of the analysis row, matched on company, call center and order.
            Dim mCampos_OE_Join As New TJoin(TTipoJoin.Inner, "Exp_Orden_Encabezado_Par", "OE", True)
            Call mCampos_OE_Join.Where(New TField("OE", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            Call mCampos_OE_Join.Where(New TField("OE", "CC_Id"), OperadoresFiltros.Igual, New TField("A", "CC_id"))
            Call mCampos_OE_Join.Where(New TField("OE", "Orden_Id"), OperadoresFiltros.Igual, New TField("A", "Orden_Id"))

            ' Suborders are matched on the analysis row's own Suc_Id, so each analysis row pairs
            ' only with the suborder of its own branch.
            Dim mSE_Par As New TJoin(TTipoJoin.Inner, "Exp_Suborden_Encabezado_Par", "SE", True)
            Call mSE_Par.Where(New TField("SE", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            Call mSE_Par.Where(New TField("SE", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
            Call mSE_Par.Where(New TField("SE", "Orden_Id"), OperadoresFiltros.Igual, New TField("A", "Orden_Id"))
            Call mSE_Par.Where(New TField("SE", "CC_ID"), OperadoresFiltros.Igual, New TField("A", "CC_id"))

            ' Suborder details hang off SE. Each detail row repeats the analysis row, and Items
            ' takes Detalle_Pedido per detail row, to be summed at the next level.
            Dim mSD_Par As New TJoin(TTipoJoin.Inner, "Exp_Suborden_Detalle_Par", "SD", True)
            Call mSD_Par.Where(New TField("SD", "Emp_Id"), OperadoresFiltros.Igual, New TField("SE", "Emp_Id"))
            Call mSD_Par.Where(New TField("SD", "Suc_Id"), OperadoresFiltros.Igual, New TField("SE", "Suc_Id"))
            Call mSD_Par.Where(New TField("SD", "Orden_Id"), OperadoresFiltros.Igual, New TField("SE", "Orden_Id"))
            Call mSD_Par.Where(New TField("SD", "CC_Id"), OperadoresFiltros.Igual, New TField("SE", "CC_ID"))

            ' Innermost level: one row per analysis row and suborder detail, carrying the group
            ' key, display fields, state code and branch flag.
            Dim mExp_Analysis_Tiempos As New TQuery(_Transaccion.Conexion)
            Call mExp_Analysis_Tiempos.Selected(mOrden_Grupo)
            Call mExp_Analysis_Tiempos.Selected(New TField("OE", "Orden_Id"))
            Call mExp_Analysis_Tiempos.Selected(New TField("OE", "Orden_Tipo_Entrega"))
            Call mExp_Analysis_Tiempos.Selected(New TField("OE", "Ubicacion_Id"))
            Call mExp_Analysis_Tiempos.Selected(mUbicacioNombre)
            Call mExp_Analysis_Tiempos.Selected(New TField("SD", "Detalle_Pedido", "Items"))
            Call mExp_Analysis_Tiempos.Selected(New TField("OE", "Orden_Total", "Total"))
            Call mExp_Analysis_Tiempos.Selected(New TField("OE", "Orden_Inicio_Registro", "Fecha_Registro"))
            Call mExp_Analysis_Tiempos.Selected(New TField("A", "Ruta", "Fecha_Ruta"))
            Call mExp_Analysis_Tiempos.Selected(New TField("A", "Terminada", "Fecha_Terminada"))
            Call mExp_Analysis_Tiempos.Selected(New TField("OE", "Orden_Num_SubOrdenes"))
            Call mExp_Analysis_Tiempos.Selected(New TField("OE", "Orden_Ecommerce"))
            Call mExp_Analysis_Tiempos.Selected(New TField("OE", "Eco_Venta_Id"))
            Call mExp_Analysis_Tiempos.Selected(New TField("OE", "Orden_Suc_Factura"))
            Call mExp_Analysis_Tiempos.Selected(New TField("OE", "Orden_Fec_Activar", "Fecha_Activar"))
            Call mExp_Analysis_Tiempos.Selected(mEstado)
            Call mExp_Analysis_Tiempos.Selected(mFiltro)

            Call mExp_Analysis_Tiempos.From(New TFrom("Exp_Analisis_Tiempos_PAR", "A", True))
            Call mExp_Analysis_Tiempos.From(mCampos_OE_Join)
            Call mExp_Analysis_Tiempos.From(mSE_Par)
            Call mExp_Analysis_Tiempos.From(mSD_Par)

            Call mExp_Analysis_Tiempos.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmpresaId))
            Call mExp_Analysis_Tiempos.Where(New TField("A", "CC_id"), OperadoresFiltros.Igual, New TValue(pCallCenterId))
            Call mExp_Analysis_Tiempos.Where(New TField("A", "Estatus"), OperadoresFiltros.Igual, New TValue("Totales"))

            ' The upper bound is the last second of pFechaActiva's day, so whatever time of day is
            ' passed in, the whole day is included.
            Call mExp_Analysis_Tiempos.Where(New TField("OE", "Orden_Fec_Activar"), OperadoresFiltros.MenorOIgual, New TValue(New Date(pFechaActiva.Year, pFechaActiva.Month, pFechaActiva.Day, 23, 59, 59)))
            ' The lower bound applies only to a day other than today. For today, orders activated
            ' on earlier days still show; for a past day, only that day shows. E.g. yesterday at
            ' 10:00 gives yesterday 00:00:00 to 23:59:59.
            If pFechaActiva.Date <> Now.Date Then
                Call mExp_Analysis_Tiempos.Where(New TField("OE", "Orden_Fec_Activar"), OperadoresFiltros.MayorOIgual, New TValue(New Date(pFechaActiva.Year, pFechaActiva.Month, pFechaActiva.Day, 0, 0, 0)))
            End If

            ' Second level: one row per order, summing Items and Filtrado over its detail rows.
            ' Every other selected column is also a grouping key, so an order whose analysis rows
            ' differ in, for example, Fecha_Ruta or Estado stays split into several rows here.
            Dim mGrupo As New TQuery(_Transaccion.Conexion)
            Call mGrupo.Selected(New TField("AN", "Orden_Grupo"))
            Call mGrupo.Selected(New TField("AN", "Orden_Id"))
            Call mGrupo.Selected(New TField("AN", "Orden_Tipo_Entrega"))
            Call mGrupo.Selected(New TField("AN", "Ubicacion_Id"))
            Call mGrupo.Selected(New TField("AN", "Cliente_Nombre"))
            Call mGrupo.Selected(New TSum(New TField("AN", "Items"), "Items"))
            Call mGrupo.Selected(New TField("AN", "Total"))
            Call mGrupo.Selected(New TField("AN", "Fecha_Registro"))
            Call mGrupo.Selected(New TField("AN", "Fecha_Activar"))
            Call mGrupo.Selected(New TField("AN", "Fecha_Ruta"))
            Call mGrupo.Selected(New TField("AN", "Fecha_Terminada"))
            Call mGrupo.Selected(New TField("AN", "Orden_Num_SubOrdenes"))
            Call mGrupo.Selected(New TField("AN", "Orden_Ecommerce"))
            Call mGrupo.Selected(New TField("AN", "Eco_Venta_Id"))
            Call mGrupo.Selected(New TField("AN", "Orden_Suc_Factura"))
            Call mGrupo.Selected(New TField("AN", "Estado"))
            Call mGrupo.Selected(New TSum(New TField("AN", "Filtrado"), "Filtrado"))
            ' The innermost query is used as the derived table AN; nothing is executed at this
            ' point.
            Call mGrupo.From(New TFrom(mExp_Analysis_Tiempos, "AN"))
            Call mGrupo.GroupBy("AN", "Orden_Grupo")
            Call mGrupo.GroupBy("AN", "Orden_Id")
            Call mGrupo.GroupBy("AN", "Orden_Tipo_Entrega")
            Call mGrupo.GroupBy("AN", "Ubicacion_Id")
            Call mGrupo.GroupBy("AN", "Cliente_Nombre")
            Call mGrupo.GroupBy("AN", "Total")
            Call mGrupo.GroupBy("AN", "Fecha_Registro")
            Call mGrupo.GroupBy("AN", "Fecha_Activar")
            Call mGrupo.GroupBy("AN", "Fecha_Ruta")
            Call mGrupo.GroupBy("AN", "Fecha_Terminada")
            Call mGrupo.GroupBy("AN", "Orden_Num_SubOrdenes")
            Call mGrupo.GroupBy("AN", "Orden_Ecommerce")
            Call mGrupo.GroupBy("AN", "Eco_Venta_Id")
            Call mGrupo.GroupBy("AN", "Orden_Suc_Factura")
            Call mGrupo.GroupBy("AN", "Estado")

            ' Third level: one row per order group. Items, Total and Filtrado are summed over the
            ' group's rows. Dates take the earliest value, except Fecha_Terminada and
            ' Orden_Num_SubOrdenes, which take the largest.
            Dim mQuery As New TQuery(_Transaccion.Conexion)
            Call mQuery.Selected(New TField("T", "Orden_Grupo"))
            Call mQuery.Selected(New TMin(New TField("T", "Orden_Tipo_Entrega"), "Orden_Tipo_Entrega"))
            Call mQuery.Selected(New TMin(New TField("T", "Ubicacion_Id"), "Ubicacion_Id"))
            Call mQuery.Selected(New TMin(New TField("T", "Cliente_Nombre"), "Cliente_Nombre"))
            Call mQuery.Selected(New TSum(New TField("T", "Items"), "Items"))
            Call mQuery.Selected(New TSum(New TField("T", "Total"), "Total"))
            Call mQuery.Selected(New TMin(New TField("T", "Fecha_Registro"), "Fecha_Registro"))
            Call mQuery.Selected(New TMin(New TField("T", "Fecha_Activar"), "Fecha_Activar"))
            Call mQuery.Selected(New TMin(New TField("T", "Fecha_Ruta"), "Fecha_Ruta"))
            Call mQuery.Selected(New TMax(New TField("T", "Fecha_Terminada"), "Fecha_Terminada"))
            Call mQuery.Selected(New TMax(New TField("T", "Orden_Num_SubOrdenes"), "Orden_Num_SubOrdenes"))
            Call mQuery.Selected(New TField("T", "Orden_Ecommerce"))
            Call mQuery.Selected(New TField("T", "Eco_Venta_Id"))
            ' MIN of Estado makes a group report its least advanced row. Codes 1 and 3 give 1, so
            ' the group is listed under Totales rather than Terminadas until no row is below 3.
            Call mQuery.Selected(New TMin(New TField("T", "Estado"), "Estado"))
            Call mQuery.Selected(New TSum(New TField("T", "Filtrado"), "Filtrado"))

            Call mQuery.From(New TFrom(mGrupo, "T"))
            ' Grouping also on Orden_Ecommerce and Eco_Venta_Id keeps an e-commerce sale id and a
            ' plain order id with the same number in separate rows, since both end up in
            ' Orden_Grupo.
            Call mQuery.GroupBy("T", "Orden_Grupo")
            Call mQuery.GroupBy("T", "Orden_Ecommerce")
            Call mQuery.GroupBy("T", "Eco_Venta_Id")
            Dim mOpcion As Integer
            ' Maps the requested state onto the Estado CASE codes. Else gives -1, which no row
            ' carries, so the result is empty.
            Select Case pEstado
                Case EEstado_Orden.Totales
                    mOpcion = 1
                Case EEstado_Orden.En_Ruta
                    mOpcion = 2
                Case EEstado_Orden.Terminadas
                    mOpcion = 3
                Case Else
                    mOpcion = -1
            End Select

            ' Outermost level: applies the branch and state filters to the grouped values and
            ' sorts by earliest activation. Orden_Suc_Factura is not carried beyond mGrupo.
            Dim mQueryEstado As New TQuery(_Transaccion.Conexion)
            Call mQueryEstado.Selected(New TField("Q", "Orden_Grupo"))
            Call mQueryEstado.Selected(New TField("Q", "Orden_Tipo_Entrega"))
            Call mQueryEstado.Selected(New TField("Q", "Ubicacion_Id"))
            Call mQueryEstado.Selected(New TField("Q", "Cliente_Nombre"))
            Call mQueryEstado.Selected(New TField("Q", "Items"))
            Call mQueryEstado.Selected(New TField("Q", "Total"))
            Call mQueryEstado.Selected(New TField("Q", "Fecha_Registro"))
            Call mQueryEstado.Selected(New TField("Q", "Fecha_Activar"))
            Call mQueryEstado.Selected(New TField("Q", "Fecha_Ruta"))
            Call mQueryEstado.Selected(New TField("Q", "Fecha_Terminada"))
            Call mQueryEstado.Selected(New TField("Q", "Orden_Num_SubOrdenes"))
            Call mQueryEstado.Selected(New TField("Q", "Orden_Ecommerce"))
            Call mQueryEstado.Selected(New TField("Q", "Eco_Venta_Id"))

            Call mQueryEstado.From(New TFrom(mQuery, "Q"))
            ' Filtrado is the sum of the per-row branch flags; non-zero means at least one row of
            ' the group passed the branch test.
            Call mQueryEstado.Where(New TField("Q", "Filtrado"), OperadoresFiltros.Diferente, New TValue(0))
            Call mQueryEstado.Where(New TField("Q", "Estado"), OperadoresFiltros.Igual, New TValue(mOpcion))
            Call mQueryEstado.OrdenBy(New TField("Q", "Fecha_Activar"), TipoOrden.Ascendente)

            ' Only this outermost query is opened; the three inner TQuery objects are used as
            ' nested derived tables within it.
            If mQueryEstado.Open Then
                If mQueryEstado.RowCount > 0 Then
                    For Each mRow As DataRow In mQueryEstado.Data.Rows
                        ' Delivery type "EX" is shown as "Domicilio" and any other code as
                        ' "Tienda". The code is the MIN over the group, so a mixed group shows its
                        ' lowest code.
                        Call mRegistros.Add(New TRegExp_Orden_Monitor With {
                            .Cliente_Nombre = mRow("Cliente_Nombre"),
                            .Eco_Venta_Id = mRow("Eco_Venta_Id"),
                            .Fecha_Activar = mRow("Fecha_Activar"),
                            .Fecha_Registro = mRow("Fecha_Registro"),
                            .Fecha_Ruta = mRow("Fecha_Ruta"),
                            .Fecha_Terminada = mRow("Fecha_Terminada"),
                            .Items = mRow("Items"),
                            .Orden_Ecommerce = mRow("Orden_Ecommerce"),
                            .Orden_Grupo = mRow("Orden_Grupo"),
                            .Orden_Num_SubOrdenes = mRow("Orden_Num_SubOrdenes"),
                            .Orden_Tipo_Entrega = If(mRow("Orden_Tipo_Entrega") = "EX", "Domicilio", "Tienda"),
                            .Total = mRow("Total"),
                            .Ubicacion_Id = mRow("Ubicacion_Id")
                        })
                    Next
                End If
            Else
                ' Nothing, rather than an empty list, marks a failed open so callers can tell
                ' failure from no rows. The message also goes to Save_Msg and _MsgError.
                mRegistros = Nothing
                Call Save_Msg(Me, mQueryEstado.MSG_Error, "Obtener_Ordenes")
                _MsgError = mQueryEstado.MSG_Error
            End If

        Catch ex As Exception
            ' Any exception, whether while building the query or while converting a row value,
            ' ends the same way: Nothing plus the logged message.
            mRegistros = Nothing
            Call Save_Msg(Me, ex.Message, "Obtener_Ordenes")
            _MsgError = ex.Message
        End Try

        Return mRegistros
    End Function

    ''' <summary>
    ''' Returns, per order group, the largest Duro, Estimado and Estimado_Cambio as TimeSpans for
    ''' the states in pEstado, optionally limited to one branch. Unlike Obtener_Ordenes, this method
    ''' applies no activation-date filter.
    ''' </summary>
    Public Function Obtener_Tiempos_Ordenes(pEmpresaId As Integer, pCallCenterId As Integer, pSucursalId As Integer, pEstado As EEstado_Orden) As List(Of TRegExp_Orden_Monitor)
        Dim mRegistros As New List(Of TRegExp_Orden_Monitor)
        Try
            ' Same state lists as the Estado CASE in Obtener_Ordenes, used here directly in an IN
            ' filter on A.Estado.
            Dim mCampos_Estado As String = String.Empty
            Select Case pEstado
                Case EEstado_Orden.Totales
                    mCampos_Estado = "'O', 'I', 'D', 'M', 'F', 'E'"
                Case EEstado_Orden.En_Ruta
                    mCampos_Estado = "'R'"
                Case EEstado_Orden.Terminadas
                    mCampos_Estado = "'T'"
            End Select
            Dim mOrden_Grupo As New TCase(New TField("OE", "Orden_Ecommerce"), New TField("OE", "Orden_Id"), "Orden_Grupo")
            Call mOrden_Grupo.AddWhen(New TValue(1), New TField("OE", "Eco_Venta_Id"))

            Dim mCampos_OE_Join As New TJoin(TTipoJoin.Inner, "Exp_Orden_Encabezado_Par", "OE", True)
            Call mCampos_OE_Join.Where(New TField("OE", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            Call mCampos_OE_Join.Where(New TField("OE", "CC_Id"), OperadoresFiltros.Igual, New TField("A", "CC_id"))
            Call mCampos_OE_Join.Where(New TField("OE", "Orden_Id"), OperadoresFiltros.Igual, New TField("A", "Orden_Id"))

            ' Here SE joins the order header instead of the analysis row and ignores Suc_Id, so an
            ' order is paired with each of its suborders in any branch. The optional branch filter
            ' can therefore match an order through any suborder. Duplicate rows from this pairing
            ' do not change the result, because the next level takes MAX.
            Dim mCampos_SE_Join As New TJoin(TTipoJoin.Inner, "Exp_Suborden_Encabezado_Par", "SE", True)
            Call mCampos_SE_Join.Where(New TField("SE", "Emp_Id"), OperadoresFiltros.Igual, New TField("OE", "Emp_Id"))
            Call mCampos_SE_Join.Where(New TField("SE", "Orden_Id"), OperadoresFiltros.Igual, New TField("OE", "Orden_Id"))
            Call mCampos_SE_Join.Where(New TField("SE", "CC_ID"), OperadoresFiltros.Igual, New TField("OE", "CC_Id"))

            Dim mRegExpTiempos As New TQuery(_Transaccion.Conexion)
            Call mRegExpTiempos.Selected(New TField("A", "Duro"))
            Call mRegExpTiempos.Selected(New TField("A", "Estimado"))
            Call mRegExpTiempos.Selected(New TField("A", "Estimado_Cambio"))
            Call mRegExpTiempos.Selected(New TField("OE", "Eco_Venta_Id"))
            Call mRegExpTiempos.Selected(mOrden_Grupo)

            Call mRegExpTiempos.From(New TFrom("Exp_Analisis_Tiempos_PAR", "A", True))
            Call mRegExpTiempos.From(mCampos_OE_Join)
            Call mRegExpTiempos.From(mCampos_SE_Join)

            Call mRegExpTiempos.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmpresaId))
            Call mRegExpTiempos.Where(New TField("A", "CC_id"), OperadoresFiltros.Igual, New TValue(pCallCenterId))
            Call mRegExpTiempos.Where(New TField("A", "Estatus"), OperadoresFiltros.Igual, New TValue("Totales"))
            Call mRegExpTiempos.Where(New TField("A", "Estado"), OperadoresFiltros.En, New TConjunto(mCampos_Estado))

            ' A pSucursalId of 0 or less skips the branch filter and covers every branch.
            If pSucursalId > 0 Then Call mRegExpTiempos.Where(New TField("SE", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pSucursalId))

            ' One row per order group and sale id; MAX picks the longest time among the group's
            ' analysis rows.
            Dim mRegTiempos As New TQuery(_Transaccion.Conexion)
            Call mRegTiempos.Selected(New TMax(New TField("AT", "Duro"), "Duro"))
            Call mRegTiempos.Selected(New TMax(New TField("AT", "Estimado"), "Estimado"))
            Call mRegTiempos.Selected(New TMax(New TField("AT", "Estimado_Cambio"), "Estimado_Cambio"))
            Call mRegTiempos.Selected(New TField("AT", "Orden_Grupo"))
            Call mRegTiempos.Selected(New TField("AT", "Eco_Venta_Id"))

            Call mRegTiempos.From(New TFrom(mRegExpTiempos, "AT"))
            Call mRegTiempos.GroupBy("AT", "Orden_Grupo")
            Call mRegTiempos.GroupBy("AT", "Eco_Venta_Id")

            If mRegTiempos.Open Then
                If mRegTiempos.RowCount > 0 Then
                    ' Times are stored as datetimes counted from 1900-01-01, so subtracting this
                    ' base gives the duration. E.g. Duro 1900-01-01 01:15:30 gives 4530 seconds, a
                    ' TimeSpan of 01:15:30; a value on 1900-01-02 adds a full day.
                    Dim mFecha As Date = New Date(1900, 1, 1)
                    For Each mRow As DataRow In mRegTiempos.Data.Rows
                        Call mRegistros.Add(New TRegExp_Orden_Monitor With {
                            .Orden_Grupo = mRow("Orden_Grupo"),
                            .Tiempo_Actual = TimeSpan.FromSeconds((CDate(mRow("Duro")) - mFecha).TotalSeconds),
                            .Tiempo_Estimado = TimeSpan.FromSeconds((CDate(mRow("Estimado")) - mFecha).TotalSeconds),
                            .Tiempo_Medio = TimeSpan.FromSeconds((CDate(mRow("Estimado_Cambio")) - mFecha).TotalSeconds),
                            .Eco_Venta_Id = mRow("Eco_Venta_Id")
                        })
                    Next
                End If
            Else
                ' Same failure contract as Obtener_Ordenes: the message is kept in _MsgError,
                ' logged, and the result is Nothing.
                _MsgError = mRegTiempos.MSG_Error
                Call Save_Msg(Me, mRegTiempos.MSG_Error, "Obtener_Tiempos_Ordenes")
                mRegistros = Nothing
            End If

        Catch ex As Exception
            ' Exceptions follow the same path, so a caller checks for Nothing and then reads the
            ' error message.
            _MsgError = ex.Message
            Call Save_Msg(Me, ex.Message, "Obtener_Tiempos_Ordenes")
            mRegistros = Nothing
        End Try

        Return mRegistros
    End Function

    ''' <summary>
    ''' Returns (Suc_Id, Suc_Nombre) pairs for the branches with analysis rows in the requested
    ''' states, sorted by branch name. On failure it returns Nothing, as the other methods do.
    ''' </summary>
    Public Function Obtener_Sucursales_Monitoreo(pEmpresaId As Integer, pCallCenterId As Integer, pEstado As EEstado_Orden) As List(Of KeyValuePair(Of Integer, String))
        Dim mListResult As New List(Of KeyValuePair(Of Integer, String))
        Try
            Dim mCampos_Estado As String = String.Empty
            Select Case pEstado
                Case EEstado_Orden.Totales
                    mCampos_Estado = "'O', 'I', 'D', 'M', 'F', 'E'"
                Case EEstado_Orden.En_Ruta
                    mCampos_Estado = "'R'"
                Case EEstado_Orden.Terminadas
                    mCampos_Estado = "'T'"
            End Select

            Dim mCampos_OE_Join As New TJoin(TTipoJoin.Inner, "Exp_Orden_Encabezado_Par", "OE", True)
            Call mCampos_OE_Join.Where(New TField("OE", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            Call mCampos_OE_Join.Where(New TField("OE", "CC_Id"), OperadoresFiltros.Igual, New TField("A", "CC_id"))
            Call mCampos_OE_Join.Where(New TField("OE", "Orden_Id"), OperadoresFiltros.Igual, New TField("A", "Orden_Id"))

            ' Suborders are matched on the analysis row's branch, as in Obtener_Ordenes, so a
            ' branch is listed only if an analysis row itself belongs to it.
            Dim mCampos_SE_Join As New TJoin(TTipoJoin.Inner, "Exp_Suborden_Encabezado_Par", "SE", True)
            Call mCampos_SE_Join.Where(New TField("SE", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            Call mCampos_SE_Join.Where(New TField("SE", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
            Call mCampos_SE_Join.Where(New TField("SE", "Orden_Id"), OperadoresFiltros.Igual, New TField("A", "Orden_Id"))
            Call mCampos_SE_Join.Where(New TField("SE", "CC_ID"), OperadoresFiltros.Igual, New TField("A", "CC_id"))

            ' Branch name comes from Sucursal, matched by company and branch id.
            Dim mCampos_SU_Join As New TJoin(TTipoJoin.Inner, "Sucursal", "SU", True)
            Call mCampos_SU_Join.Where(New TField("SU", "Emp_Id"), OperadoresFiltros.Igual, New TField("SE", "Emp_Id"))
            Call mCampos_SU_Join.Where(New TField("SU", "Suc_Id"), OperadoresFiltros.Igual, New TField("SE", "Suc_Id"))

            Dim mRegistros As New TQuery(_Transaccion.Conexion)
            ' DISTINCT collapses the many analysis rows of a branch into a single Suc_Id and name
            ' pair.
            mRegistros.Distinct = True
            Call mRegistros.Selected(New TField("SE", "Suc_Id"))
            Call mRegistros.Selected(New TField("SU", "Suc_Nombre"))

            Call mRegistros.From(New TFrom("Exp_Analisis_Tiempos_PAR", "A", True))
            Call mRegistros.From(mCampos_OE_Join)
            Call mRegistros.From(mCampos_SE_Join)
            Call mRegistros.From(mCampos_SU_Join)

            Call mRegistros.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmpresaId))
            Call mRegistros.Where(New TField("A", "CC_id"), OperadoresFiltros.Igual, New TValue(pCallCenterId))
            Call mRegistros.Where(New TField("A", "Estatus"), OperadoresFiltros.Igual, New TValue("Totales"))
            Call mRegistros.Where(New TField("A", "Estado"), OperadoresFiltros.En, New TConjunto(mCampos_Estado))
            Call mRegistros.OrdenBy("SU", "Suc_Nombre", TipoOrden.Ascendente)

            If mRegistros.Open Then
                If mRegistros.RowCount > 0 Then
                    For Each mRow As DataRow In mRegistros.Data.Rows
                        ' Key is Suc_Id and value is Suc_Nombre, kept in the query's name order.
                        Call mListResult.Add(New KeyValuePair(Of Integer, String)(mRow("Suc_Id"), mRow("Suc_Nombre")))
                    Next
                End If
            Else
                ' On a failed open the message is stored and logged, and Nothing is returned
                ' instead of the list.
                _MsgError = mRegistros.MSG_Error
                Call Save_Msg(Me, mRegistros.MSG_Error, "Obtener_Sucursales_Monitoreo")
                mListResult = Nothing
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Call Save_Msg(Me, ex.Message, "Obtener_Sucursales_Monitoreo")
            mListResult = Nothing
        End Try
        Return mListResult
    End Function

End Class

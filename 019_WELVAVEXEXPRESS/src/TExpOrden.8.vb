' Builds stock-transfer movements for call-center order lines whose stock branch differs from
' their billing branch, and stores order backup queue records. Retorna_Lista_Movimientos first
' reads the call center's parameters and name. It then gets an empty two-table DataSet from
' Crear_Estructura_Tablas_Movimientos and groups the order lines by source branch. For each group
' it adds one Encabezado row and one Detalle row per line, adding rows only to the returned
' DataSet. TExp_Cola_Respaldo_Orden inserts one Exp_Cola_Respaldo_Orden row from its Col record
' and loads the first row of its loaded data back into Col.
Imports System.Data.SqlClient
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.BITACORASQL
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.Comunicacion
Imports WELVAVEX.Catalogos
Imports WELVAVEX.Inventario

Partial Public Class TExpOrden
    Inherits TManagerTable

    ''' <summary>
    ''' pDetallePedido must hold the columns Suc_id, Suc_Factura, Articulo_Id and Cantidad, and
    ''' pNumeroOrdenes maps a billing branch to its order number. For example, lines with Suc_id 2
    ''' and Suc_Factura 5 give one movement from branch 2 to branch 5, tagged with the order number
    ''' stored under key 5.
    ''' </summary>
    Private Function Retorna_Lista_Movimientos(
                                              pEmpresa_Id As Integer,
                                              pCallCenter_Id As Integer,
                                              pDetallePedido As DataTable,
                                              pNumeroOrdenes As Dictionary(Of Integer, Integer)) As DataSet
        Try
            Dim rowEncabezado As DataRow
            Dim rowDetalle As DataRow
            Dim List As DataSet

            Dim Entrega As TAXBXS
            Dim Parametros As Welvavex.Parametros.TParametrosSucursal

            ' Despite its name, this holds the order number looked up in pNumeroOrdenes, and it
            ' stays 0 when the billing branch has no entry.
            Dim Suc_Id_Movimiento As Integer = 0

            Dim Bodega_Inventario_Load As Integer = 0
            Dim Bodega_Facturacion As Integer = 0

            Dim SubTotalMovimiento As Double = 0
            Dim PrecioTotalMovimiento As Double = 0

            Dim TipoMovimientoSalida As Integer = 0

            Dim TextoComentario As String = ""

            'Para poder generar el movimiento de salida se debe de obtener los parametros siguientes:
            'Parámetro de movimiento interbodega del Call Center.
            'Bodegas de facturación de los parámetros de Sucursal.
            Entrega = New TAXBXS(_Transaccion.Conexion)

            ' ObtieneParametroSucursal reports a found value through MSG_Error, so the bodega
            ' numbers below are parsed from that property.
            Parametros = New Welvavex.Parametros.TParametrosSucursal(_Transaccion.Conexion)

            Dim ParametroCC As New TParametroCallCenter(_Transaccion.Conexion)
            With ParametroCC

                .Col.Emp_id = pEmpresa_Id
                .Col.CC_Id = pCallCenter_Id

                ' ListKey loads the record matching the key set in Col, and False means no record
                ' exists, which stops the whole build.
                If Not .ListKey Then
                    Throw New Exception("No se han definido los parámetros del call center.")
                End If

                ' Every header built below uses this value as its Tipo_Id.
                TipoMovimientoSalida = .Col.Par_Mov_Interbodega

            End With

            Dim InfCallCenter As New TCallCenter(_Transaccion.Conexion)
            With InfCallCenter

                .Col.Emp_id = pEmpresa_Id
                .Col.CC_id = pCallCenter_Id

                If Not .ListKey() Then
                    Throw New Exception("No se ha definido la información del call center.")
                End If

                ' The call center name is kept only to compose each header's Mov_Comentario.
                TextoComentario = .Col.Nombre

            End With

            'Se crea la estructura de movimientos a dataset de salida.
            List = Crear_Estructura_Tablas_Movimientos()

            'Grupo las ventas de articulos seleccionadas por sucursal del call center.
            Dim Lista As Object =
             pDetallePedido.AsEnumerable().
              Where(Function(p) p.Item("Suc_id") <> p.Item("Suc_Factura")).
              GroupBy(Function(p) p.Item("Suc_id"))

            ' Lines with equal Suc_id and Suc_Factura are filtered out, so a pedido billed
            ' entirely at its stock branch yields empty tables. Each group key is a source Suc_id,
            ' and Lista is late-bound because it is declared as Object.
            For Each enc As IGrouping(Of Object, DataRow) In Lista

                ' The totals, order number and both bodegas are reset for each group, so no value
                ' from a previous branch carries over.
                SubTotalMovimiento = 0
                PrecioTotalMovimiento = 0
                Suc_Id_Movimiento = 0
                Bodega_Inventario_Load = 0
                Bodega_Facturacion = 0

                ' The destination branch and order number come only from the group's first row, so
                ' every line of a group is sent to that row's billing branch. If the key is
                ' absent, TryGetValue sets the order number to 0.
                pNumeroOrdenes.TryGetValue(enc(0)("Suc_Factura"), Suc_Id_Movimiento)

                ' This is the source bodega, read from the parameters of the group's own branch.
                If Parametros.ObtieneParametroSucursal(pEmpresa_Id,
                                                       enc.Key,
                                                       "Bodega_Facturacion") Then

                    Bodega_Inventario_Load = CInt(Parametros.MSG_Error)

                End If

                ' A value of 0 covers both a missing parameter and a stored zero, and either one
                ' aborts the build.
                If Bodega_Inventario_Load = 0 Then
                    Throw New Exception("No se ha definido la bodega de facturación")
                End If

                ' This is the destination bodega, read from the parameters of the billing branch
                ' rather than the source branch.
                If Parametros.ObtieneParametroSucursal(pEmpresa_Id,
                                                       enc(0)("Suc_Factura"),
                                                       "Bodega_Facturacion") Then

                    Bodega_Facturacion = CInt(Parametros.MSG_Error)

                End If

                If Bodega_Facturacion = 0 Then
                    Throw New Exception("No se ha definido la bodega destino de facturación")
                End If

                ' Each line of the group becomes one Detalle row priced from the article record in
                ' the source bodega.
                For Each r As DataRow In enc

                    ' All four key fields are reassigned on each pass, so the shared Entrega
                    ' instance loads a fresh record per article.
                    Entrega.Col.Emp_Id = pEmpresa_Id
                    Entrega.Col.Suc_Id = enc.Key
                    Entrega.Col.Bodega_Id = Bodega_Inventario_Load
                    Entrega.Col.Articulo_Id = r.Item("Articulo_Id")

                    ' An article with no record in the source bodega aborts the whole method, so
                    ' no DataSet is returned.
                    If Not Entrega.ListKey Then
                        Throw New Exception("No se ha definido la bodega destino de facturación")
                    End If

                    With Entrega.Col

                        rowDetalle = List.Tables("Detalle").NewRow
                        rowDetalle("Emp_Id") = pEmpresa_Id
                        rowDetalle("Suc_Id") = enc.Key
                        rowDetalle("Bodega_Id") = .Bodega_Id
                        rowDetalle("Mov_Id") = 0
                        rowDetalle("Detalle_Id") = 0
                        rowDetalle("Articulo_Id") = r.Item("Articulo_Id")
                        rowDetalle("Detalle_Fecha") = Now
                        rowDetalle("Detalle_Bulto") = 0
                        rowDetalle("Detalle_Cantidad") = r.Item("Cantidad")
                        rowDetalle("Detalle_Cantidad_Recibida") = 0
                        rowDetalle("Detalle_Cantidad_Consignacion") = 0
                        rowDetalle("Detalle_Cantidad_Firme") = r.Item("Cantidad")
                        rowDetalle("Detalle_Costo_Bruto_Unitario") = .Costo_Actual
                        rowDetalle("Detalle_Costo_Unitario") = .Costo_Actual
                        rowDetalle("Detalle_Precio_Unitario") = .Precio
                        ' The subtotal uses cost, not sale price. For example, Costo_Actual 12.5
                        ' and Cantidad 4 give 50.
                        rowDetalle("Detalle_SubTotal") = .Costo_Actual * r.Item("Cantidad")
                        rowDetalle("Detalle_Costo_Unitario_Ant") = .Costo_Actual
                        rowDetalle("Detalle_Costo_Bruto_Anterior") = 0.0
                        rowDetalle("Detalle_Estado") = "GU"

                        ' Both accumulators add cost times quantity, so they always end equal.
                        ' Lines of 50 and 30 give 80 for each, and .Precio never enters the
                        ' totals.
                        SubTotalMovimiento += rowDetalle("Detalle_SubTotal")
                        PrecioTotalMovimiento += (.Costo_Actual * r.Item("Cantidad"))

                        List.Tables("Detalle").Rows.Add(rowDetalle)

                    End With

                Next

                ' One header is added per group after its details. Mov_Id is 0 in both tables, so
                ' a header matches its details only through Emp_Id, Suc_Id and Bodega_Id.
                rowEncabezado = List.Tables("Encabezado").NewRow()
                rowEncabezado("Emp_Id") = pEmpresa_Id
                rowEncabezado("Suc_Id") = enc.Key
                rowEncabezado("Bodega_Id") = Bodega_Inventario_Load
                rowEncabezado("Mov_Id") = 0
                rowEncabezado("Tipo_Id") = TipoMovimientoSalida
                rowEncabezado("Usuario_Id") = 3
                rowEncabezado("Suc_Destino") = enc(0)("Suc_Factura")
                rowEncabezado("Bodega_Destino") = Bodega_Facturacion
                rowEncabezado("Mov_Tipo_Ajuste") = 3
                rowEncabezado("Mov_Fecha") = Now
                ' Each status date column gets the same fixed date rather than being left null.
                rowEncabezado("Mov_Fecha_Aplicado") = CDate("1900-01-01")
                rowEncabezado("Mov_Fecha_Anulado") = CDate("1900-01-01")
                rowEncabezado("Mov_Fecha_Despachado") = CDate("1900-01-01")
                rowEncabezado("Mov_Fecha_Impreso") = CDate("1900-01-01")
                rowEncabezado("Mov_Fecha_Ingreso") = CDate("1900-01-01")
                rowEncabezado("Mov_Fecha_Recibido") = CDate("1900-01-01")
                rowEncabezado("Mov_Subtotal") = SubTotalMovimiento
                rowEncabezado("Mov_Total") = SubTotalMovimiento
                rowEncabezado("Mov_Precio_Total") = PrecioTotalMovimiento
                ' For call center 7 named Norte and order 120, this gives "Traslado generado desde
                ' Call Center: 7-Norte, según orden: 120.".
                rowEncabezado("Mov_Comentario") = "Traslado generado desde Call Center: " &
                                                  pCallCenter_Id.ToString() & "-" &
                                                  TextoComentario & ", según orden: " &
                                                  Suc_Id_Movimiento.ToString() & "."
                rowEncabezado("Mov_Estado") = "GU"
                rowEncabezado("Mov_Utilizado") = False
                rowEncabezado("Mov_Interbodega") = False
                rowEncabezado("Mov_Aplicar_Consignacion") = False
                rowEncabezado("Mov_Usuario_Aplica") = 0
                rowEncabezado("Mov_Usuario_Anula") = 0
                rowEncabezado("Mov_Usuario_Recibe") = 0
                ' This is the same number used in the comment above, and it is 0 when
                ' pNumeroOrdenes had no entry for the billing branch.
                rowEncabezado("Orden_Id") = Suc_Id_Movimiento

                List.Tables("Encabezado").Rows.Add(rowEncabezado)

            Next

            ' The DataSet always holds both tables, even when no line needed a transfer.
            Return List

        Catch ex As Exception
            ' Every failure, including the missing-parameter exceptions above, reaches the caller,
            ' which then receives no partially filled DataSet.
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Builds the empty schema that Retorna_Lista_Movimientos fills. Every column name written
    ''' there must exist here, because assigning to an unknown column name raises an error.
    ''' </summary>
    Private Function Crear_Estructura_Tablas_Movimientos() As DataSet

        Dim Lista As New DataSet
        Dim dtEncabezado As New DataTable("Encabezado")
        Dim dtDetalle As New DataTable("Detalle")

        dtEncabezado.Columns.Add(New DataColumn("Emp_Id", Type.GetType("System.Int32")))
        dtEncabezado.Columns.Add(New DataColumn("Suc_Id", Type.GetType("System.Int32")))
        dtEncabezado.Columns.Add(New DataColumn("Bodega_Id", Type.GetType("System.Int32")))
        dtEncabezado.Columns.Add(New DataColumn("Mov_Id", Type.GetType("System.Int32")))
        dtEncabezado.Columns.Add(New DataColumn("Tipo_Id", Type.GetType("System.Int32")))
        dtEncabezado.Columns.Add(New DataColumn("Usuario_Id", Type.GetType("System.Int32")))
        dtEncabezado.Columns.Add(New DataColumn("Suc_Destino", Type.GetType("System.Int32")))
        dtEncabezado.Columns.Add(New DataColumn("Bodega_Destino", Type.GetType("System.Int32")))
        dtEncabezado.Columns.Add(New DataColumn("Mov_Tipo_Ajuste", Type.GetType("System.Int32")))
        dtEncabezado.Columns.Add(New DataColumn("Mov_Fecha", Type.GetType("System.DateTime")))
        dtEncabezado.Columns.Add(New DataColumn("Mov_Fecha_Aplicado", Type.GetType("System.DateTime")))
        dtEncabezado.Columns.Add(New DataColumn("Mov_Fecha_Anulado", Type.GetType("System.DateTime")))
        dtEncabezado.Columns.Add(New DataColumn("Mov_Fecha_Despachado", Type.GetType("System.DateTime")))
        dtEncabezado.Columns.Add(New DataColumn("Mov_Fecha_Impreso", Type.GetType("System.DateTime")))
        dtEncabezado.Columns.Add(New DataColumn("Mov_Fecha_Ingreso", Type.GetType("System.DateTime")))
        dtEncabezado.Columns.Add(New DataColumn("Mov_Fecha_Recibido", Type.GetType("System.DateTime")))
        dtEncabezado.Columns.Add(New DataColumn("Mov_Subtotal", Type.GetType("System.Double")))
        dtEncabezado.Columns.Add(New DataColumn("Mov_Total", Type.GetType("System.Double")))
        dtEncabezado.Columns.Add(New DataColumn("Mov_Precio_Total", Type.GetType("System.Double")))
        dtEncabezado.Columns.Add(New DataColumn("Mov_Comentario", Type.GetType("System.String")))
        dtEncabezado.Columns.Add(New DataColumn("Mov_Estado", Type.GetType("System.String")))
        dtEncabezado.Columns.Add(New DataColumn("Mov_Utilizado", Type.GetType("System.Boolean")))
        dtEncabezado.Columns.Add(New DataColumn("Mov_Interbodega", Type.GetType("System.Boolean")))
        dtEncabezado.Columns.Add(New DataColumn("Mov_Aplicar_Consignacion", Type.GetType("System.Boolean")))
        dtEncabezado.Columns.Add(New DataColumn("Mov_Usuario_Aplica", Type.GetType("System.Int32")))
        dtEncabezado.Columns.Add(New DataColumn("Mov_Usuario_Anula", Type.GetType("System.Int32")))
        dtEncabezado.Columns.Add(New DataColumn("Mov_Usuario_Recibe", Type.GetType("System.Int32")))
        dtEncabezado.Columns.Add(New DataColumn("Orden_Id", Type.GetType("System.Int32")))

        dtDetalle.Columns.Add(New DataColumn("Emp_Id", Type.GetType("System.Int32")))
        dtDetalle.Columns.Add(New DataColumn("Suc_Id", Type.GetType("System.Int32")))
        dtDetalle.Columns.Add(New DataColumn("Bodega_Id", Type.GetType("System.Int32")))
        dtDetalle.Columns.Add(New DataColumn("Mov_Id", Type.GetType("System.Int32")))
        dtDetalle.Columns.Add(New DataColumn("Detalle_Id", Type.GetType("System.Int32")))
        ' Articulo_Id is typed as String here, so the order line's value is converted to text when
        ' it is stored.
        dtDetalle.Columns.Add(New DataColumn("Articulo_Id", Type.GetType("System.String")))
        dtDetalle.Columns.Add(New DataColumn("Detalle_Fecha", Type.GetType("System.DateTime")))
        dtDetalle.Columns.Add(New DataColumn("Detalle_Bulto", Type.GetType("System.Double")))
        dtDetalle.Columns.Add(New DataColumn("Detalle_Cantidad", Type.GetType("System.Double")))
        dtDetalle.Columns.Add(New DataColumn("Detalle_Cantidad_Consignacion", Type.GetType("System.Double")))
        dtDetalle.Columns.Add(New DataColumn("Detalle_Cantidad_Firme", Type.GetType("System.Double")))
        dtDetalle.Columns.Add(New DataColumn("Detalle_Costo_Bruto_Unitario", Type.GetType("System.Double")))
        dtDetalle.Columns.Add(New DataColumn("Detalle_Costo_Unitario", Type.GetType("System.Double")))
        dtDetalle.Columns.Add(New DataColumn("Detalle_Precio_Unitario", Type.GetType("System.Double")))
        dtDetalle.Columns.Add(New DataColumn("Detalle_SubTotal", Type.GetType("System.Double")))
        dtDetalle.Columns.Add(New DataColumn("Detalle_Costo_Unitario_Ant", Type.GetType("System.Double")))
        dtDetalle.Columns.Add(New DataColumn("Detalle_Costo_Bruto_Anterior", Type.GetType("System.Double")))
        dtDetalle.Columns.Add(New DataColumn("Detalle_Estado", Type.GetType("System.String")))
        ' Columns are addressed by name everywhere, so adding this one last does not affect the
        ' assignments made earlier.
        dtDetalle.Columns.Add(New DataColumn("Detalle_Cantidad_Recibida", Type.GetType("System.Double")))

        ' The names Encabezado and Detalle are the keys the builder uses to reach these tables.
        Lista.Tables.Add(dtEncabezado)
        Lista.Tables.Add(dtDetalle)

        Return Lista

    End Function

End Class


''' <summary>
''' Table manager for Exp_Cola_Respaldo_Orden, which holds the current record in Col and is wired to
''' a connection through the base class.
''' </summary>
Public Class TExp_Cola_Respaldo_Orden
    Inherits TManagerTable

    Private _Cols As TRegExp_Cola_Respaldo_Orden

    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
        _Cols = New TRegExp_Cola_Respaldo_Orden
    End Sub

    Public Property Col() As TRegExp_Cola_Respaldo_Orden
        Get
            Return _Cols
        End Get
        Set(ByVal Value As TRegExp_Cola_Respaldo_Orden)
            _Cols = Value
        End Set
    End Property

    ''' <summary>
    ''' Writes the four key values from Col together with an inclusion date produced by TGetDate,
    ''' and Cola_Id is not written here. On failure it records the message through Save_Msg and in
    ''' _MsgError, then returns False instead of throwing.
    ''' </summary>
    Public Overrides Function Insert() As Boolean

        Try

            Dim TableXinsert As New TInsert(_Transaccion.Conexion)
            With TableXinsert

                .Table = "Exp_Cola_Respaldo_Orden"
                .Into("Emp_Id", New TValue(_Cols.Emp_Id))
                .Into("CC_Id", New TValue(_Cols.CC_Id))
                .Into("Orden_Id", New TValue(_Cols.Orden_Id))
                .Into("Usuario_Id", New TValue(_Cols.Usuario_Id))
                .Into("Cola_Fec_Inclusion", New TGetDate)

                If .Execute() Then
                    Return True
                Else
                    ' The failure reported by TInsert is kept in two places so that callers can
                    ' read it from this instance as well.
                    WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, .MSG_Error, "Insert")
                    _MsgError = .MSG_Error
                    Return False
                End If

            End With

        Catch ex As Exception
            ' Exceptions raised while building or running the insert are turned into the same
            ' False result as a failed execution.
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Insert")
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Copies the first row of the first loaded table into Col, so at least one row must be loaded
    ''' or Rows(0) fails. Each column is copied only if the query returned it, otherwise the field
    ''' gets 0 or the fixed date "1900/01/01".
    ''' </summary>
    Protected Overrides Sub Record_Load()

        Dim Row As DataRow

        _Cols.Initialize()
        Row = _Data.Tables(0).Rows(0)

        _Cols.Id = If(_Data.Tables(0).Columns.Contains("Cola_Id"), Row("Cola_Id"), 0)
        _Cols.Emp_Id = If(_Data.Tables(0).Columns.Contains("Emp_Id"), Row("Emp_Id"), 0)
        _Cols.CC_Id = If(_Data.Tables(0).Columns.Contains("CC_Id"), Row("CC_Id"), 0)
        _Cols.Orden_Id = If(_Data.Tables(0).Columns.Contains("Orden_Id"), Row("Orden_Id"), 0)
        _Cols.Usuario_Id = If(_Data.Tables(0).Columns.Contains("Usuario_Id"), Row("Usuario_Id"), 0)
        ' The fallback is a string, and it is converted to the property's type when assigned.
        _Cols.Fec_Inclusion = If(_Data.Tables(0).Columns.Contains("Cola_Fec_Inclusion"), Row("Cola_Fec_Inclusion"), "1900/01/01")

        Row = Nothing

    End Sub

End Class

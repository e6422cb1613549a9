' Reads inventory movement headers from Mov_Inventario_Encabezado into this table manager,
' building each select or join with TQuery over the connection held by _Transaccion. Each method
' takes its filter values from _Cols or its parameters, and on rows found it calls Clear() before
' adding result tables to _Data, so each successful load replaces the previous one. Outcomes are
' reported through the Boolean return together with _Eof and _MsgError: an empty result sets _Eof
' to True, while open failures and exceptions are passed to Save_Msg. List and ListKeyRecepcion
' also add detail tables, while the order lookup and the dashboard only load header or summed
' rows.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES
Imports System.Math
Imports WELVAVEX.Comunicacion
Imports WELVAVEX.Contantes
Partial Public Class TMovimiento
    Inherits TManagerTable



#Region "Metodos Generador"


#Region "Metodos Generador"
#End Region
    ''' <summary>
    ''' Loads one movement by its full key (Emp_Id, Suc_Id, Bodega_Id, Mov_Id), all taken from
    ''' _Cols, so the caller must set those four values first; the Param argument plays no part in
    ''' the filter.
    ''' </summary>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try
            Dim vQry As New TQuery(_Transaccion.Conexion)

            vQry.Selected(New TField("A", "Emp_Id"))
            vQry.Selected(New TField("A", "Suc_Id"))
            vQry.Selected(New TField("A", "Bodega_Id"))
            vQry.Selected(New TField("A", "Mov_Id"))
            vQry.Selected(New TField("A", "Tipo_Id"))
            vQry.Selected(New TField("A", "Usuario_Id"))
            vQry.Selected(New TField("A", "Suc_Destino"))
            vQry.Selected(New TField("A", "Bodega_Destino"))
            vQry.Selected(New TField("A", "Mov_Tipo_Ajuste"))
            vQry.Selected(New TField("A", "Mov_Fecha"))
            vQry.Selected(New TField("A", "Mov_Fecha_Aplicado"))
            vQry.Selected(New TField("A", "Mov_Fecha_Anulado"))
            vQry.Selected(New TField("A", "Mov_Fecha_Despachado"))
            vQry.Selected(New TField("A", "Mov_Fecha_Impreso"))
            vQry.Selected(New TField("A", "Mov_Fecha_Ingreso"))
            vQry.Selected(New TField("A", "Mov_Fecha_Recibido"))
            vQry.Selected(New TField("A", "Mov_Subtotal"))
            vQry.Selected(New TField("A", "Mov_Total"))
            vQry.Selected(New TField("A", "Mov_Precio_Total"))
            vQry.Selected(New TField("A", "Mov_Comentario"))
            vQry.Selected(New TField("A", "Mov_Estado"))
            vQry.Selected(New TField("A", "Mov_Utilizado"))
            vQry.Selected(New TField("A", "Mov_Interbodega"))
            vQry.Selected(New TField("A", "Mov_Aplicar_Consignacion"))
            vQry.Selected(New TField("A", "Mov_Usuario_Aplica"))
            vQry.Selected(New TField("A", "Mov_Usuario_Anula"))
            vQry.Selected(New TField("A", "Mov_Usuario_Recibe"))
            vQry.Selected(New TField("A", "Orden_Id"))
            vQry.Selected(New TField("A", "Mov_Estado_Interfaz"))
            vQry.From(New TFrom("Mov_Inventario_Encabezado", "A", True))

            ' Each Where call adds one more equality condition, so a row must match all four key
            ' values to be returned.
            vQry.Where(New TField("Emp_Id"), OperadoresFiltros.Igual,
                  New TValue(_Cols.Emp_Id))
            vQry.Where(New TField("Suc_Id"), OperadoresFiltros.Igual,
                  New TValue(_Cols.Suc_Id))
            vQry.Where(New TField("Bodega_Id"), OperadoresFiltros.Igual,
                  New TValue(_Cols.Bodega_Id))
            vQry.Where(New TField("Mov_Id"), OperadoresFiltros.Igual,
                  New TValue(_Cols.Mov_Id))
            ' Open returning False means the query itself failed, which is kept separate from a
            ' query that ran but found nothing.
            If vQry.Open() Then
                If vQry.RowCount > 0 Then
                    Me._Eof = False
                    ' Clear() runs before any table is added, so tables from an earlier load do
                    ' not stay in _Data next to the new ones.
                    Clear()
                    _Data.Tables.Add(vQry.Data)
                    ' The header table goes in first and the detail table from ListarDetalle
                    ' second, and Record_Load runs only after both are in _Data.
                    _Data.Tables.Add(ListarDetalle())
                    Record_Load()

                    Return True
                Else
                    ' When no movement matches, _Eof becomes True, _MsgError is emptied and _Cols
                    ' is reset by Initialize, so the key the caller set does not survive a miss.
                    Me._Eof = True
                    Me._MsgError = ""
                    Me._Cols.Initialize()
                    Return False
                End If
            Else
                ' On this path _MsgError is not set, so the query error text only reaches
                ' Save_Msg.
                Save_Msg(Me, vQry.MSG_Error, "List")

                Return False
            End If
        Catch ex As Exception
            ' An exception is logged with ex.Source as its location and its message is also kept
            ' in _MsgError for the caller.
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Finds every movement header linked to one order through its suborders: order header A, then
    ''' suborder header B on Emp_Id, CC_ID and Orden_Id, then movement header C. Both joins are
    ''' inner, so a suborder with no matching movement adds no row.
    ''' </summary>
    Public Function Lista_Movimiento_Orden_SubOrden(ByVal pEmpresa As Integer, ByVal pCallCenter As Integer, ByVal pOrden_Id As Long) As Boolean
        Dim vResultado As Boolean = True
        Try
            'Join del encabezado de SubOrden
            Dim vjoinEncabezadoSubOrden As New TJoin(TTipoJoin.Inner, "Exp_Suborden_Encabezado_Par", "B", True)
            ' The suborder join repeats the order's company, call center and order number, tying
            ' each suborder to exactly the order selected by the filters further down.
            vjoinEncabezadoSubOrden.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            vjoinEncabezadoSubOrden.Where(New TField("A", "CC_ID"), OperadoresFiltros.Igual, New TField("B", "CC_ID"))
            vjoinEncabezadoSubOrden.Where(New TField("A", "Orden_Id"), OperadoresFiltros.Igual, New TField("B", "Orden_Id"))
            'Join de Movimiento de Inventario
            Dim vJoinMov = New TJoin(TTipoJoin.Inner, "Mov_Inventario_Encabezado", "C", True)
            vJoinMov.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            vJoinMov.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("C", "Suc_Id"))
            ' The movement is found through the suborder's own Suborden_Mov_Bodega and
            ' Suborden_Mov_Id columns instead of through Orden_Id on the movement header.
            vJoinMov.Where(New TField("B", "Suborden_Mov_Bodega"), OperadoresFiltros.Igual, New TField("C", "Bodega_Id"))
            vJoinMov.Where(New TField("B", "Suborden_Mov_Id"), OperadoresFiltros.Igual, New TField("C", "Mov_Id"))

            Dim vQry As New TQuery(_Transaccion.Conexion)

            ' vQry_Mov_Encabezado is a second name for the same TQuery object, so the From and
            ' Where calls made through it and the Selected calls made through vQry all build one
            ' query.
            Dim vQry_Mov_Encabezado As TQuery = vQry
            vQry.Selected(New TField("C", "Emp_Id"))
            vQry.Selected(New TField("C", "Suc_Id"))
            vQry.Selected(New TField("C", "Bodega_Id"))
            vQry.Selected(New TField("C", "Mov_Id"))
            vQry.Selected(New TField("C", "Tipo_Id"))
            vQry.Selected(New TField("C", "Usuario_Id"))
            vQry.Selected(New TField("C", "Suc_Destino"))
            vQry.Selected(New TField("C", "Bodega_Destino"))
            vQry.Selected(New TField("C", "Mov_Tipo_Ajuste"))
            vQry.Selected(New TField("C", "Mov_Fecha"))
            vQry.Selected(New TField("C", "Mov_Fecha_Aplicado"))
            vQry.Selected(New TField("C", "Mov_Fecha_Anulado"))
            vQry.Selected(New TField("C", "Mov_Fecha_Despachado"))
            vQry.Selected(New TField("C", "Mov_Fecha_Impreso"))
            vQry.Selected(New TField("C", "Mov_Fecha_Ingreso"))
            vQry.Selected(New TField("C", "Mov_Fecha_Recibido"))
            vQry.Selected(New TField("C", "Mov_Subtotal"))
            vQry.Selected(New TField("C", "Mov_Total"))
            vQry.Selected(New TField("C", "Mov_Precio_Total"))
            vQry.Selected(New TField("C", "Mov_Comentario"))
            vQry.Selected(New TField("C", "Mov_Estado"))
            vQry.Selected(New TField("C", "Mov_Utilizado"))
            vQry.Selected(New TField("C", "Mov_Interbodega"))
            vQry.Selected(New TField("C", "Mov_Aplicar_Consignacion"))
            vQry.Selected(New TField("C", "Mov_Usuario_Aplica"))
            vQry.Selected(New TField("C", "Mov_Usuario_Anula"))
            vQry.Selected(New TField("C", "Mov_Usuario_Recibe"))
            vQry.Selected(New TField("C", "Orden_Id"))
            vQry.Selected(New TField("C", "Mov_Estado_Interfaz"))
            ' The order header table is the starting table, and the two joins are added after it
            ' in the order of their dependency: A to B, then B to C.
            vQry_Mov_Encabezado.From(New TFrom("Exp_Orden_Encabezado_Par", "A", True))
            vQry_Mov_Encabezado.From(vjoinEncabezadoSubOrden)
            vQry_Mov_Encabezado.From(vJoinMov)

            ' All three filters apply to the order header A, not to the movement, so the movements
            ' returned are limited only through the joins.
            vQry_Mov_Encabezado.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual,
                  New TValue(pEmpresa))
            vQry_Mov_Encabezado.Where(New TField("A", "CC_ID"), OperadoresFiltros.Igual,
                  New TValue(pCallCenter))
            vQry_Mov_Encabezado.Where(New TField("A", "Orden_ID"), OperadoresFiltros.Igual,
                  New TValue(pOrden_Id))

            ' The result may hold several movements, one per linked suborder, so it is loaded with
            ' Record_Load_List and no detail tables are fetched.
            If vQry.Open() Then
                If vQry.RowCount > 0 Then
                    Clear()
                    _Data.Tables.Add(vQry.Data)
                    Record_Load_List()

                    vResultado = True
                    _Eof = False
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    vResultado = False
                End If
            Else
                Save_Msg(Me, vQry.MSG_Error, "Verificar_Movimiento_Aplicado")
                _MsgError = vQry.MSG_Error
                vResultado = False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Verificar_Movimiento_Aplicado")
            _MsgError = ex.Message
            vResultado = False
        End Try
        Return vResultado
    End Function
    ''' <summary>
    ''' Looks up a movement from the receiving side: _Cols.Suc_Id and _Cols.Bodega_Id stand for the
    ''' destination, while the parameters give the origin branch and warehouse under which the
    ''' movement is stored.
    ''' </summary>
    Public Function ListKeyRecepcion(ByVal pSuc_Origen As Integer, ByVal pBodega_Origen As Integer) As Boolean
        Try
            Dim vQry As New TQuery(_Transaccion.Conexion)

            vQry.Selected(New TField("A", "Emp_Id"))
            vQry.Selected(New TField("A", "Suc_Id"))
            vQry.Selected(New TField("A", "Bodega_Id"))
            vQry.Selected(New TField("A", "Mov_Id"))
            vQry.Selected(New TField("A", "Tipo_Id"))
            vQry.Selected(New TField("A", "Usuario_Id"))
            vQry.Selected(New TField("A", "Suc_Destino"))
            vQry.Selected(New TField("A", "Bodega_Destino"))
            vQry.Selected(New TField("A", "Mov_Tipo_Ajuste"))
            vQry.Selected(New TField("A", "Mov_Fecha"))
            vQry.Selected(New TField("A", "Mov_Fecha_Aplicado"))
            vQry.Selected(New TField("A", "Mov_Fecha_Anulado"))
            vQry.Selected(New TField("A", "Mov_Fecha_Despachado"))
            vQry.Selected(New TField("A", "Mov_Fecha_Impreso"))
            vQry.Selected(New TField("A", "Mov_Fecha_Ingreso"))
            vQry.Selected(New TField("A", "Mov_Fecha_Recibido"))
            vQry.Selected(New TField("A", "Mov_Subtotal"))
            vQry.Selected(New TField("A", "Mov_Total"))
            vQry.Selected(New TField("A", "Mov_Precio_Total"))
            vQry.Selected(New TField("A", "Mov_Comentario"))
            vQry.Selected(New TField("A", "Mov_Estado"))
            vQry.Selected(New TField("A", "Mov_Utilizado"))
            vQry.Selected(New TField("A", "Mov_Interbodega"))
            vQry.Selected(New TField("A", "Mov_Aplicar_Consignacion"))
            vQry.Selected(New TField("A", "Mov_Usuario_Aplica"))
            vQry.Selected(New TField("A", "Mov_Usuario_Anula"))
            vQry.Selected(New TField("A", "Mov_Usuario_Recibe"))
            vQry.From(New TFrom("Mov_Inventario_Encabezado", "A", True))

            ' Company and movement number come from _Cols, but the stored Suc_Id and Bodega_Id
            ' must equal the origin parameters, and Suc_Destino and Bodega_Destino must equal the
            ' receiver held in _Cols.
            vQry.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            vQry.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(pSuc_Origen))
            vQry.Where(New TField("Bodega_Id"), OperadoresFiltros.Igual, New TValue(pBodega_Origen))
            vQry.Where(New TField("Suc_Destino"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            vQry.Where(New TField("Bodega_Destino"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))
            vQry.Where(New TField("Mov_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Mov_Id))


            If vQry.Open() Then
                If vQry.RowCount > 0 Then
                    Me._Eof = False
                    Clear()
                    ' DataTable.Copy gives a table that belongs to no DataSet, so it can be
                    ' renamed "Encabezado" and added to _Data without changing vQry.Data.
                    Dim tb As System.Data.DataTable = vQry.Data.Copy
                    tb.TableName = "Encabezado"
                    _Data.Tables.Add(tb)
                    ' After a match _Cols switches from the receiving key to the movement's own
                    ' key; for example, a receiver 3/5 with origin 1/2 leaves _Cols.Suc_Id = 1 and
                    ' _Cols.Bodega_Id = 2. The detail loads below run after this switch.
                    _Cols.Suc_Id = CType(tb.Rows(0)("Suc_Id"), Integer)
                    _Cols.Bodega_Id = CType(tb.Rows(0)("Bodega_Id"), Integer)

                    ' The result holds three tables: the header named "Encabezado", the detail
                    ' lines and the lot details. Record_Load is not called on this path.
                    _Data.Tables.Add(ListarDetalle())
                    _Data.Tables.Add(ListarDetalleLotes())
                    Return True
                Else
                    ' On a miss, Initialize clears _Cols, which also removes the receiving branch
                    ' and warehouse the caller set.
                    Me._Eof = True
                    Me._MsgError = ""
                    Me._Cols.Initialize()
                    Return False
                End If
            Else
                Save_Msg(Me, vQry.MSG_Error, "ListKeyRecepcion")

                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Builds a dashboard list of movements for one company and branch across all its warehouses,
    ''' limited to one adjustment type (_Cols.Tipo_Ajuste) and one state (_Cols.Estado), with each
    ''' warehouse's name and a summed detail quantity.
    ''' </summary>
    Public Function ListaDashboardInvWeb() As Boolean
        Try
            ' The detail join is inner, so a movement with no detail lines does not show up on the
            ' dashboard.
            Dim vjoinDetalle As New TJoin(TTipoJoin.Inner, "Mov_Inventario_Detalle", "C", True)
            Dim vjoinBodega As New TJoin(TTipoJoin.Inner, "Bodega", "B", True)
            vjoinDetalle.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual,
                               New TField("A", "Emp_Id"))
            vjoinDetalle.Where(New TField("C", "Suc_Id"), OperadoresFiltros.Igual,
                               New TField("A", "Suc_Id"))
            vjoinDetalle.Where(New TField("C", "Bodega_Id"), OperadoresFiltros.Igual,
                               New TField("A", "Bodega_Id"))
            vjoinDetalle.Where(New TField("C", "Mov_Id"), OperadoresFiltros.Igual,
                               New TField("A", "Mov_Id"))
            vjoinBodega.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual,
                              New TField("A", "Emp_Id"))
            vjoinBodega.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual,
                              New TField("A", "Suc_Id"))
            vjoinBodega.Where(New TField("B", "Bodega_Id"), OperadoresFiltros.Igual,
                              New TField("A", "Bodega_Id"))
            Dim vQry As New TQuery(_Transaccion.Conexion)
            vQry.Selected(New TField("A", "Bodega_Id"))
            vQry.Selected(New TField("B", "Bodega_Nombre"))
            vQry.Selected(New TField("A", "Mov_Id"))
            vQry.Selected(New TField("A", "Tipo_Id"))
            vQry.Selected(New TField("A", "Mov_Tipo_Ajuste"))
            vQry.Selected(New TField("A", "Mov_Fecha"))
            vQry.Selected(New TField("A", "Mov_Total"))
            vQry.Selected(New TField("A", "Mov_Estado"))
            ' Detalle_Cantidad is added up over the joined detail rows and returned under the same
            ' column name as the source field.
            vQry.Selected(New TSum(New TField("C", "Detalle_Cantidad"), "Detalle_Cantidad"))

            vQry.From(New TFrom("Mov_Inventario_Encabezado", "A", True))
            vQry.From(vjoinDetalle)
            vQry.From(vjoinBodega)
            vQry.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual,
                      New TValue(_Cols.Emp_Id))
            vQry.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual,
                      New TValue(_Cols.Suc_Id))
            vQry.Where(New TField("A", "Mov_Tipo_Ajuste"), OperadoresFiltros.Igual,
                      New TValue(_Cols.Tipo_Ajuste))
            vQry.Where(New TField("A", "Mov_Estado"), OperadoresFiltros.Igual,
                      New TValue(_Cols.Estado))
            ' Sorting by Mov_Id in descending order puts the highest movement numbers first.
            vQry.OrdenBy("A", "Mov_Id", TipoOrden.Descendente)

            If vQry.Open() Then
                If vQry.RowCount > 0 Then
                    Me._Eof = False
                    Clear()
                    ' Only the raw result table is stored; no record is loaded into _Cols and no
                    ' detail tables are added.
                    _Data.Tables.Add(vQry.Data)
                    Return True
                Else
                    Me._Eof = True
                    Me._MsgError = ""
                    Me._Cols.Initialize()
                    Return False
                End If
            Else
                Save_Msg(Me, vQry.MSG_Error, "ListaDashboardInvWeb")

                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try

    End Function
#End Region
End Class

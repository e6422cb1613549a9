' Defines part of TMovimiento, a TManagerTable subclass that handles inventory movements. It
' builds empty header, detail and negative-stock DataTables and turns the rows of the first table
' in _Data into records. It also runs lookups for lot stock, movement lots, boleta lot history,
' availability and adjustment state. All lookups use _Transaccion.Conexion and share the inherited
' _Data, _Cols, _Eof and _MsgError fields. Errors never reach the caller: each one is logged
' through Save_Msg and reported as a False or Nothing result.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Partial Public Class TMovimiento
    Inherits TManagerTable
#Region "-- Variables de Datos --"

#End Region

#Region "-- Manejo de Estructura de Datos --"
    ''' <summary>
    ''' Walks every row of the first table in _Data, maps each row through Record_Col and appends
    ''' the record to _ColsList; nothing is cleared here, so calling it twice on the same data adds
    ''' each row twice.
    ''' </summary>
    Private Sub Record_Load_List()
        ' _Data must already hold at least one table, because Tables(0) throws when the DataSet is
        ' empty; an empty first table just leaves _ColsList unchanged.
        For Each v As DataRow In Me._Data.Tables(0).Rows
            Dim newVer As New TRegMovimiento()

            ' The record Record_Col returns for this row is what goes into the list.
            newVer = Record_Col(v)
            Me._ColsList.Add(newVer)
        Next
    End Sub
    ''' <summary>
    ''' Replaces _Encabezado, _Detalle and _dtExistenciasNegativas with new, empty tables; any rows
    ''' those fields held before are dropped along with the old instances.
    ''' </summary>
    Private Sub GenereEstructura()
        'Encabezado de la tabla
        Me._Encabezado = New Data.DataTable("Encabezado")
        ' Emp_Id, Suc_Id, Bodega_Id and Mov_Id open all three tables, so one company, branch,
        ' warehouse and movement-number tuple links a detail or negative-stock row to its header.
        Me._Encabezado.Columns.Add(New Data.DataColumn("Emp_Id", System.Type.GetType("System.Int32")))
        Me._Encabezado.Columns.Add(New Data.DataColumn("Suc_Id", System.Type.GetType("System.Int32")))
        Me._Encabezado.Columns.Add(New Data.DataColumn("Bodega_Id", System.Type.GetType("System.Int32")))
        Me._Encabezado.Columns.Add(New Data.DataColumn("Mov_Id", System.Type.GetType("System.Int32")))
        Me._Encabezado.Columns.Add(New Data.DataColumn("Tipo_Id", System.Type.GetType("System.Int32")))
        Me._Encabezado.Columns.Add(New Data.DataColumn("Usuario_Id", System.Type.GetType("System.Int32")))
        Me._Encabezado.Columns.Add(New Data.DataColumn("Suc_Destino", System.Type.GetType("System.Int32")))
        Me._Encabezado.Columns.Add(New Data.DataColumn("Bodega_Destino", System.Type.GetType("System.Int32")))
        Me._Encabezado.Columns.Add(New Data.DataColumn("Mov_Tipo_Ajuste", System.Type.GetType("System.Int32")))
        ' Seven DateTime columns follow; DataColumns allow DBNull by default, so a date that has
        ' not been set can stay null.
        Me._Encabezado.Columns.Add(New Data.DataColumn("Mov_Fecha", System.Type.GetType("System.DateTime")))
        Me._Encabezado.Columns.Add(New Data.DataColumn("Mov_Fecha_Aplicado", System.Type.GetType("System.DateTime")))
        Me._Encabezado.Columns.Add(New Data.DataColumn("Mov_Fecha_Anulado", System.Type.GetType("System.DateTime")))
        Me._Encabezado.Columns.Add(New Data.DataColumn("Mov_Fecha_Despachado", System.Type.GetType("System.DateTime")))
        Me._Encabezado.Columns.Add(New Data.DataColumn("Mov_Fecha_Impreso", System.Type.GetType("System.DateTime")))
        Me._Encabezado.Columns.Add(New Data.DataColumn("Mov_Fecha_Ingreso", System.Type.GetType("System.DateTime")))
        Me._Encabezado.Columns.Add(New Data.DataColumn("Mov_Fecha_Recibido", System.Type.GetType("System.DateTime")))
        Me._Encabezado.Columns.Add(New Data.DataColumn("Mov_Subtotal", System.Type.GetType("System.Double")))
        Me._Encabezado.Columns.Add(New Data.DataColumn("Mov_Total", System.Type.GetType("System.Double")))
        Me._Encabezado.Columns.Add(New Data.DataColumn("Mov_Precio_Total", System.Type.GetType("System.Double")))
        Me._Encabezado.Columns.Add(New Data.DataColumn("Mov_Comentario", System.Type.GetType("System.String")))
        Me._Encabezado.Columns.Add(New Data.DataColumn("Mov_Estado", System.Type.GetType("System.String")))
        Me._Encabezado.Columns.Add(New Data.DataColumn("Mov_Utilizado", System.Type.GetType("System.Boolean")))
        Me._Encabezado.Columns.Add(New Data.DataColumn("Mov_Interbodega", System.Type.GetType("System.Boolean")))
        Me._Encabezado.Columns.Add(New Data.DataColumn("Mov_Aplicar_Consignacion", System.Type.GetType("System.Boolean")))
        ' These user columns are Int32 like Usuario_Id, unlike the String key used for articles.
        Me._Encabezado.Columns.Add(New Data.DataColumn("Mov_Usuario_Aplica", System.Type.GetType("System.Int32")))
        Me._Encabezado.Columns.Add(New Data.DataColumn("Mov_Usuario_Anula", System.Type.GetType("System.Int32")))
        Me._Encabezado.Columns.Add(New Data.DataColumn("Mov_Usuario_Recibe", System.Type.GetType("System.Int32")))
        ' Mov_Origen is the last header column; code that reads the table by column position
        ' depends on this order.
        Me._Encabezado.Columns.Add(New Data.DataColumn("Mov_Origen", System.Type.GetType("System.String")))

        'Detalle de la tabla
        Me._Detalle = New Data.DataTable("Detalle")
        ' The detail repeats the four header keys and adds Detalle_Id, so a line is identified by
        ' five values.
        Me._Detalle.Columns.Add(New Data.DataColumn("Emp_Id", System.Type.GetType("System.Int32")))
        Me._Detalle.Columns.Add(New Data.DataColumn("Suc_Id", System.Type.GetType("System.Int32")))
        Me._Detalle.Columns.Add(New Data.DataColumn("Bodega_Id", System.Type.GetType("System.Int32")))
        Me._Detalle.Columns.Add(New Data.DataColumn("Mov_Id", System.Type.GetType("System.Int32")))
        Me._Detalle.Columns.Add(New Data.DataColumn("Detalle_Id", System.Type.GetType("System.Int32")))
        ' Articulo_Id is a String here and in the negative-stock table, while every other key is
        ' Int32.
        Me._Detalle.Columns.Add(New Data.DataColumn("Articulo_Id", System.Type.GetType("System.String")))
        Me._Detalle.Columns.Add(New Data.DataColumn("Articulo_Nombre", System.Type.GetType("System.String")))
        Me._Detalle.Columns.Add(New Data.DataColumn("Detalle_Fecha", System.Type.GetType("System.DateTime")))
        Me._Detalle.Columns.Add(New Data.DataColumn("Detalle_Bulto", System.Type.GetType("System.Double")))
        Me._Detalle.Columns.Add(New Data.DataColumn("Detalle_Cantidad", System.Type.GetType("System.Double")))
        Me._Detalle.Columns.Add(New Data.DataColumn("Detalle_Cantidad_Rec", System.Type.GetType("System.Double")))
        Me._Detalle.Columns.Add(New Data.DataColumn("Detalle_Cantidad_Consignacion", System.Type.GetType("System.Double")))
        Me._Detalle.Columns.Add(New Data.DataColumn("Detalle_Cantidad_Firme", System.Type.GetType("System.Double")))
        Me._Detalle.Columns.Add(New Data.DataColumn("Detalle_Costo_Bruto_Unitario", System.Type.GetType("System.Double")))
        Me._Detalle.Columns.Add(New Data.DataColumn("Detalle_Costo_Unitario", System.Type.GetType("System.Double")))
        Me._Detalle.Columns.Add(New Data.DataColumn("Detalle_Precio_Unitario", System.Type.GetType("System.Double")))
        Me._Detalle.Columns.Add(New Data.DataColumn("Detalle_SubTotal", System.Type.GetType("System.Double")))
        Me._Detalle.Columns.Add(New Data.DataColumn("Detalle_Costo_Unitario_Ant", System.Type.GetType("System.Double")))
        Me._Detalle.Columns.Add(New Data.DataColumn("Detalle_Costo_Bruto_Anterior", System.Type.GetType("System.Double")))
        Me._Detalle.Columns.Add(New Data.DataColumn("Detalle_Estado", System.Type.GetType("System.String")))

        ' Holds one row per article, with its current stock and the adjustment quantity; it has no
        ' Detalle_Id, so it cannot point back to a specific detail line.
        Me._dtExistenciasNegativas = New Data.DataTable("ExistenciasNegativas")
        With Me._dtExistenciasNegativas
            .Columns.Add(New Data.DataColumn("Emp_Id", System.Type.GetType("System.Int32")))
            .Columns.Add(New Data.DataColumn("Suc_Id", System.Type.GetType("System.Int32")))
            .Columns.Add(New Data.DataColumn("Bodega_Id", System.Type.GetType("System.Int32")))
            .Columns.Add(New Data.DataColumn("Mov_Id", System.Type.GetType("System.Int32")))

            .Columns.Add(New Data.DataColumn("Articulo_Id", System.Type.GetType("System.String")))
            .Columns.Add(New Data.DataColumn("Articulo_Nombre", System.Type.GetType("System.String")))
            .Columns.Add(New Data.DataColumn("Existencia_Actual", System.Type.GetType("System.Double")))
            .Columns.Add(New Data.DataColumn("Cantidad_Ajuste", System.Type.GetType("System.Double")))
        End With
    End Sub
#End Region

#Region "Operaciones de Datos"
    ''' <summary>
    ''' Runs the INV_Movimiento_Verificar_Disp procedure for one movement. True only means the
    ''' procedure ran; the availability result is the table it returns, which is stored in _Data as
    ''' Articulos.
    ''' </summary>
    Public Function VerificarDisponible(ByVal pParam As ParamFilter) As Boolean
        VerificarDisponible = False
        Try
            Dim mSql As New TStoreProcedure(_Transaccion.Conexion)
            mSql.ResultData = True
            mSql.SpName = "INV_Movimiento_Verificar_Disp"

            ' Parameters are added in the order company, branch, warehouse, id, and that order
            ' must match what the procedure expects.
            mSql.Param(New TValue(pParam.Empresa), TTipoParamSP.Input)
            mSql.Param(New TValue(pParam.Sucursal), TTipoParamSP.Input)
            mSql.Param(New TValue(pParam.Bodega), TTipoParamSP.Input)
            mSql.Param(New TValue(pParam.Id), TTipoParamSP.Input)
            ' On failure the error is logged under the label VerificarDisponible and copied to
            ' _MsgError; Clear is not reached, so _Data keeps its earlier tables.
            If Not mSql.Execute Then
                Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, mSql.MSG_Error, "VerificarDisponible")
                Me._MsgError = mSql.MSG_Error
                Return False
            Else
                Clear()
                ' Naming the table Articulos lets callers find it by name in _Data.
                mSql.Data.TableName = "Articulos"
                _Data.Tables.Add(mSql.Data)
                Return True
            End If
        Catch ex As Exception
            ' Any exception is logged with its source, stored in _MsgError and returned as False.
            Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

#End Region
    ''' <summary>
    ''' Returns each lot number and its stock for one article in one company, branch and warehouse,
    ''' read from Articulo_x_Bodega_x_Lote. The result goes back to the caller as a table named
    ''' Detalle and is not added to _Data.
    ''' </summary>
    Public Function detalleExistenciasLotes(ByVal pEmp_Id As Integer, ByVal pArticulo_Id As String,
                                       ByVal pSucursal_Id As Integer, ByVal pBodega_Id As Integer) As DataTable
        Try
            Dim mSql As New TQuery(_Transaccion.Conexion)
            mSql.Selected(New TField("A", "Lote_Numero"))
            mSql.Selected(New TField("A", "AxL_Existencia"))

            mSql.From(New TFrom("Articulo_x_Bodega_x_Lote", "A", True))
            mSql.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pSucursal_Id))
            mSql.Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(pBodega_Id))
            mSql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
            mSql.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(pArticulo_Id))

            ' There are three outcomes: rows give the table with _Eof False; no rows give Nothing
            ' with _Eof True and _MsgError "No hay detalle"; a failed Open gives Nothing and only
            ' writes a log entry.
            If mSql.Open Then
                If mSql.RowCount > 0 Then
                    _Eof = False
                    mSql.Data.TableName = "Detalle"
                    Return mSql.Data
                Else
                    _Eof = True
                    _MsgError = "No hay detalle"
                    ' On an empty result, _Cols is reset with Initialize, so whatever record the
                    ' class held before is lost even though the method only reads lots.
                    _Cols.Initialize()
                    Return Nothing
                End If
            Else
                ' The log entry uses the label ListarDetalle; _MsgError and _Eof are not changed
                ' on this path.
                Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, mSql.MSG_Error, "ListarDetalle")
                Return Nothing
            End If
        Catch ex As Exception
            Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Same contract as detalleExistenciasLotes, but it reads lot quantity and update date from
    ''' Mov_Inventario_Detalle_Lote for one movement, so five key values are needed.
    ''' </summary>
    Public Function detalleMovimientosLotes(ByVal pEmp_Id As Integer, ByVal pArticulo_Id As String,
                                       ByVal pSucursal_Id As Integer, ByVal pBodega_Id As Integer, ByVal pMov_Id As Integer) As DataTable
        Try
            Dim mSql As New TQuery(_Transaccion.Conexion)
            mSql.Selected(New TField("A", "Lote_Numero"))
            mSql.Selected(New TField("A", "Lote_Cantidad"))
            mSql.Selected(New TField("A", "Fecha_Actualizacion"))

            mSql.From(New TFrom("Mov_Inventario_Detalle_Lote", "A", True))
            mSql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
            mSql.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pSucursal_Id))
            mSql.Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(pBodega_Id))
            mSql.Where(New TField("A", "Mov_Id"), OperadoresFiltros.Igual, New TValue(pMov_Id))
            ' With the article in the filter, an article that appears under several lots in the
            ' same movement gives one row per lot.
            mSql.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(pArticulo_Id))

            If mSql.Open Then
                If mSql.RowCount > 0 Then
                    _Eof = False
                    mSql.Data.TableName = "Detalle"
                    Return mSql.Data
                Else
                    _Eof = True
                    _MsgError = "No hay detalle"
                    _Cols.Initialize()
                    Return Nothing
                End If
            Else
                Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, mSql.MSG_Error, "ListarDetalle")
                Return Nothing
            End If
        Catch ex As Exception
            Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Same contract again, this time reading lot quantities from Boleta_Local_Detalle_Lote_Hist
    ''' for one boleta instead of one movement.
    ''' </summary>
    Public Function detalleComprasLotes(ByVal pEmp_Id As Integer, ByVal pArticulo_Id As String,
                                       ByVal pSucursal_Id As Integer, ByVal pBodega_Id As Integer, ByVal pBoleta_Id As Integer) As DataTable
        Try
            Dim mSql As New TQuery(_Transaccion.Conexion)
            mSql.Selected(New TField("A", "Lote_Numero"))
            mSql.Selected(New TField("A", "Lote_Cantidad"))
            mSql.Selected(New TField("A", "Fecha_Actualizacion"))

            mSql.From(New TFrom("Boleta_Local_Detalle_Lote_Hist", "A", True))
            mSql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
            mSql.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pSucursal_Id))
            mSql.Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(pBodega_Id))
            ' The boleta number fills the slot that Mov_Id takes in the movement lookup.
            mSql.Where(New TField("A", "boleta_Id"), OperadoresFiltros.Igual, New TValue(pBoleta_Id))
            mSql.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(pArticulo_Id))

            If mSql.Open Then
                If mSql.RowCount > 0 Then
                    _Eof = False
                    mSql.Data.TableName = "Detalle"
                    Return mSql.Data
                Else
                    ' Nothing with _Eof True means there are no lot rows; Nothing with _Eof
                    ' unchanged means the query failed.
                    _Eof = True
                    _MsgError = "No hay detalle"
                    _Cols.Initialize()
                    Return Nothing
                End If
            Else
                Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, mSql.MSG_Error, "ListarDetalle")
                Return Nothing
            End If
        Catch ex As Exception
            Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads Mov_Estado for the movement whose keys are already in _Cols. The caller must set
    ''' Emp_Id, Suc_Id, Bodega_Id and Mov_Id before calling.
    ''' </summary>
    Public Function ConsultarEstadoAjuste() As Boolean
        Try
            Dim mSql As New TQuery(_Transaccion.Conexion)
            mSql.Selected(New TField("A", "Mov_Estado"))

            mSql.From(New TFrom("Mov_Inventario_Encabezado", "A", True))
            mSql.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_Id))
            mSql.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Suc_Id))
            mSql.Where(New TField("Bodega_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Bodega_Id))
            mSql.Where(New TField("Mov_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Mov_Id))
            ' On a match, _Data ends up holding an Encabezado table with only the Mov_Estado
            ' column, not the full header layout built in GenereEstructura.
            If mSql.Open Then
                If mSql.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    ' Copy gives _Data its own table, separate from the query object's result.
                    Dim dt As DataTable = mSql.Data.Copy
                    dt.TableName = "Encabezado"
                    _Data.Tables.Add(dt)
                    Return True
                Else
                    ' No match returns False with an empty _MsgError. Because _Cols is
                    ' reinitialized here, the keys have to be set again before retrying.
                    _Eof = True
                    _MsgError = ""
                    _Cols.Initialize()
                    Return False
                End If
            Else
                ' A failed Open also returns False, so only _Eof tells it apart from a miss: it is
                ' True after a miss and unchanged after a failure.
                Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, mSql.MSG_Error, "ConsultaEstadoAjuste")
                Return False
            End If
        Catch ex As Exception
            ' Exceptions are logged, stored in _MsgError and turned into False, the same as in the
            ' other lookups.
            Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

End Class

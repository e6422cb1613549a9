' Keeps the spare-part lines of one workshop repair in Taller_Reparacion_Repuesto, keyed by
' company, workshop, repair and a per-repair sequence number, and applies or reverses them through
' stored procedures. Insert rebuilds the repair's pending lines from the first table of the shared
' dataset, which List fills with the columns Repuesto, Cantidad and Estado that Insert reads back.
' Aplicar runs Insert and then the applying procedure, while Desaplicar only calls the reversing
' one. ListKey loads a single line into the Col record through Record_Load. All work goes through
' the inherited _Transaccion connection, and failures are logged with Save_Msg and copied to
' _MsgError, returning False or 0 instead of throwing; GetNext_Identity is the one method that
' throws.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES

Public Class TTallerRepuesto
    Inherits WELVAVEX.AccesoTablas.TManagerTable

    ''' <summary>
    ''' Holds both the key and header values that every query and command filters or writes with,
    ''' and the line loaded by ListKey; callers fill it through Col before calling the data methods.
    ''' </summary>
    Private _Cols As New TRegTallerRepuesto
    Public Sub New(ByVal pConexion As WELVAVEX.AccesoDatos.Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    ''' <summary>
    ''' Returns the live record rather than a copy, so setting fields on Col changes what the next
    ''' Insert, Remove, Modify or procedure call uses.
    ''' </summary>
    Public Property Col() As TRegTallerRepuesto
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegTallerRepuesto)
            _Cols = value
        End Set
    End Property

    ''' <summary>
    ''' Works as a replace, not an append: Remove first deletes every pending (PE) line of the
    ''' repair, then each dataset row not marked Aplicado is written again as a new PE line, so a
    ''' dataset holding all pending rows ends with exactly those rows stored.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            ' If the delete fails, nothing is inserted and the error from Remove is already in
            ' _MsgError.
            If Me.Remove() Then
                Dim ox As New WELVAVEX.AccesoDatos.TInsert(_Transaccion.Conexion)
                ' The header fields (branch, warehouse, user, technician) come from _Cols and are
                ' the same for every inserted line; only article and quantity come from each row.
                For Each Fila As DataRow In _Data.Tables(0).Rows
                    ' Convert.ToString turns a DBNull Estado into an empty string, so rows without
                    ' a state are treated as pending and inserted; rows labelled Aplicado in any
                    ' letter case are skipped because their stored lines were never deleted.
                    If Not String.Equals(Convert.ToString(Fila("Estado")), "Aplicado", StringComparison.OrdinalIgnoreCase) Then
                        ox.Table = "Taller_Reparacion_Repuesto"
                        ox.Into("Emp_Id", New TValue(_Cols.Emp_Id))
                        ox.Into("Taller_Id", New TValue(_Cols.Taller_Id))
                        ox.Into("Reparacion_Id", New TValue(_Cols.Reparacion_Id))
                        ox.Into("Repuesto_Id", New TValue(GetNext_Identity))
                        ox.Into("Suc_Id", New TValue(_Cols.Suc_Id))
                        ox.Into("Bodega_Id", New TValue(_Cols.Bodega_Id))
                        ox.Into("Usuario_Id", New TValue(_Cols.Usuario_Id))
                        ox.Into("Tecnico_Id", New TValue(_Cols.Tecnico_Id))
                        ox.Into("Articulo_Id", New TValue(Fila("Repuesto")))
                        ox.Into("Repuesto_Fecha", New TValue(Now))
                        ox.Into("Repuesto_Cantidad", New TValue(Fila("Cantidad")))
                        ox.Into("Repuesto_Estado", New TValue("PE"))
                        ox.Into("Repuesto_Fec_Actualizacion", New TValue(Now))
                        If ox.Execute() Then
                            ' Clearing after a successful execute empties the column list so the
                            ' next row's Into calls start fresh on the same command object.
                            ox.Clear()
                        Else
                            ' Stops at the first failing row; rows already inserted in this call
                            ' are not removed here.
                            Save_Msg(Me, ox.MSG_Error, "Insert")
                            _MsgError = ox.MSG_Error
                            Return False
                        End If
                    End If
                Next
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Insert")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Updates one line chosen by its full four-part key, overwriting branch, warehouse, user,
    ''' technician, article and quantity; state, creation date and the cost and price columns are
    ''' left as stored.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim ox As New WELVAVEX.AccesoDatos.TUpdate(_Transaccion.Conexion)
            ox.Table = "Taller_Reparacion_Repuesto"
            ox.SetValue("Suc_Id", New TValue(_Cols.Suc_Id))
            ox.SetValue("Bodega_Id", New TValue(_Cols.Bodega_Id))
            ox.SetValue("Usuario_Id", New TValue(_Cols.Usuario_Id))
            ox.SetValue("Tecnico_Id", New TValue(_Cols.Tecnico_Id))
            ox.SetValue("Articulo_Id", New TValue(_Cols.Articulo_Id))
            ox.SetValue("Repuesto_Cantidad", New TValue(_Cols.Cantidad))
            ox.SetValue("Repuesto_Fec_Actualizacion", New TValue(Now))

            ox.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            ox.Where(New TField("Taller_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Taller_Id))
            ox.Where(New TField("Reparacion_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Reparacion_Id))
            ox.Where(New TField("Repuesto_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Repuesto_Id))

            If ox.Execute() Then
                Return True
            Else
                Save_Msg(Me, ox.MSG_Error, "Update")
                _MsgError = ox.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Update")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes only lines still in state PE for the repair held in _Cols, so applied lines (AP)
    ''' survive; Insert depends on this to keep applied lines and their numbers.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            Dim ox As New WELVAVEX.AccesoDatos.TDelete(_Transaccion.Conexion)
            ox.Table = "Taller_Reparacion_Repuesto"

            ox.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            ox.Where(New TField("Taller_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Taller_Id))
            ox.Where(New TField("Reparacion_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Reparacion_Id))
            ox.Where(New TField("Repuesto_Estado"), OperadoresFiltros.Igual, New TValue("PE"))

            If ox.Execute() Then
                Return True
            Else
                Save_Msg(Me, ox.MSG_Error, "Remove")
                _MsgError = ox.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Remove")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Looks up a single line by the full key in _Cols and, when found, replaces the dataset with
    ''' the result and copies its first row into _Cols.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim ox As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
            ox.Selected(New TField("A", "Emp_Id"))
            ox.Selected(New TField("A", "Taller_Id"))
            ox.Selected(New TField("A", "Reparacion_Id"))
            ox.Selected(New TField("A", "Repuesto_Id"))
            ox.Selected(New TField("A", "Suc_Id"))
            ox.Selected(New TField("A", "Bodega_Id"))
            ox.Selected(New TField("A", "Usuario_Id"))
            ox.Selected(New TField("A", "Tecnico_Id"))
            ox.Selected(New TField("A", "Articulo_Id"))
            ox.Selected(New TField("A", "Repuesto_Fecha"))
            ox.Selected(New TField("A", "Repuesto_Fecha_Aplicado"))
            ox.Selected(New TField("A", "Repuesto_Cantidad"))
            ox.Selected(New TField("A", "Repuesto_Costo"))
            ox.Selected(New TField("A", "Repuesto_Descuento"))
            ox.Selected(New TField("A", "Repuesto_Impuesto"))
            ox.Selected(New TField("A", "Repuesto_Servicio"))
            ox.Selected(New TField("A", "Repuesto_Precio"))
            ox.Selected(New TField("A", "Caja_Id"))
            ox.Selected(New TField("A", "Factura_Id"))
            ox.Selected(New TField("A", "Mov_Id"))
            ox.Selected(New TField("A", "Repuesto_Estado"))
            ox.From(New TFrom("Taller_Reparacion_Repuesto", "A", True))

            ox.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            ox.Where(New TField("A", "Taller_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Taller_Id))
            ox.Where(New TField("A", "Reparacion_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Reparacion_Id))
            ox.Where(New TField("A", "Repuesto_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Repuesto_Id))

            If ox.Open Then
                ' An empty result is reported as False with _Eof set and the record reset, so a
                ' caller can tell not found from a failed query only by the message text.
                If ox.RowCount > 0 Then
                    _Eof = False
                    Me.Clear()
                    _Data.Tables.Add(ox.Data)
                    Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Save_Msg(Me, ox.MSG_Error, "ListKey")
                _MsgError = ox.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "ListKey")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Lists the lines of the repair named by Param.Empresa, Param.Taller and Param.Id, with the
    ''' article name and a readable state, in the column layout Insert later reads.
    ''' </summary>
    Public Overrides Function List(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
        Try
            Dim ox As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
            ' The CASE yields APLICADO when Repuesto_Estado is AP and PENDIENTE for any other
            ' value, including PE.
            Dim xcase As New WELVAVEX.AccesoDatos.TCase(New TField("A", "Repuesto_Estado"), New TValue("PENDIENTE"), "Estado")
            xcase.AddWhen(New TValue("AP"), New TValue("APLICADO"))

            ox.Selected(New TField("A", "Repuesto_Id", "Id"))
            ox.Selected(New TField("A", "Articulo_Id", "Repuesto"))
            ox.Selected(New TField("B", "Articulo_Nombre", "Nombre"))
            ox.Selected(New TField("A", "Repuesto_Cantidad", "Cantidad"))
            ox.Selected(xcase)
            ox.From(New TFrom("Taller_Reparacion_Repuesto", "A", True))
            ox.From(New TFrom("Articulo", "B", True))

            ox.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            ox.Where(New TField("A", "Taller_Id"), OperadoresFiltros.Igual, New TValue(Param.Taller))
            ox.Where(New TField("A", "Reparacion_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))


            ' These two conditions join the line to its article within the same company; a line
            ' whose article has no matching Articulo row does not appear in the list.
            ox.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            ox.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))

            If ox.Open Then
                ' An empty list still returns True; only _Eof tells the caller there were no rows.
                ' The record is reset because the dataset no longer holds a single keyed line.
                _Eof = (ox.RowCount <= 0)
                Me.Clear()
                _Data.Tables.Add(ox.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, ox.MSG_Error, "List")
                _MsgError = ox.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "List")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the available stock of the article in _Cols for its branch and warehouse, computed
    ''' as existence minus committed; for example 10 on hand with 3 committed gives 7, and the
    ''' result is negative when more is committed than held.
    ''' </summary>
    Public Function Verificar_Existencia() As Integer
        Try
            Dim xExp As New TExpOperation(New TField("AxB_Existencia"), WELVAVEX.AccesoDatos.OperacionExp.Resta, New TField("AxB_Comprometido"), "Existencia")
            Dim ox As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
            ox.Selected(xExp)
            ox.From(New TFrom("Articulo_x_Bodega", True))

            ox.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            ox.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            ox.Where(New TField("Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))
            ox.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))

            If ox.Open Then
                If ox.RowCount > 0 Then
                    ' The query's value is converted to Integer on return, so any fractional part
                    ' of the stock is rounded.
                    Return ox.Data.Rows(0)("Existencia")
                Else
                    ' Missing stock row, a failed query and an exception all return 0, so callers
                    ' see them the same as no available stock.
                    Return 0
                End If
            Else
                Return 0
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Verificar_Existencia")
            _MsgError = ex.Message
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' The pending lines are written first so the procedure finds them when it applies the repair;
    ''' if Insert fails the procedure is not called.
    ''' </summary>
    Public Function Aplicar(pEsGarantia As Boolean) As Boolean
        Try
            If Insert() Then
                Return Aplicar_Repuestos(pEsGarantia)
            Else
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Aplicar")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Unlike Aplicar it writes nothing first and acts only on the keys and user already in _Cols.
    ''' </summary>
    Public Function Desaplicar(pEsGarantia As Boolean) As Boolean
        Try
            Return Desaplicar_Repuestos(pEsGarantia)
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Desaplicar")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Needs at least one row in the first table; ListKey calls it only after checking the row
    ''' count. Column names lose their Repuesto_ prefix when copied to the record.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id = .Item("Emp_Id")
            _Cols.Taller_Id = .Item("Taller_Id")
            _Cols.Reparacion_Id = .Item("Reparacion_Id")
            _Cols.Repuesto_Id = .Item("Repuesto_Id")
            _Cols.Suc_Id = .Item("Suc_Id")
            _Cols.Bodega_Id = .Item("Bodega_Id")
            _Cols.Usuario_Id = .Item("Usuario_Id")
            _Cols.Tecnico_Id = .Item("Tecnico_Id")
            _Cols.Articulo_Id = .Item("Articulo_Id")
            _Cols.Fecha = .Item("Repuesto_Fecha")
            _Cols.Fecha_Aplicado = .Item("Repuesto_Fecha_Aplicado")
            _Cols.Cantidad = .Item("Repuesto_Cantidad")
            _Cols.Costo = .Item("Repuesto_Costo")
            _Cols.Descuento = .Item("Repuesto_Descuento")
            _Cols.Impuesto = .Item("Repuesto_Impuesto")
            _Cols.Servicio = .Item("Repuesto_Servicio")
            _Cols.Precio = .Item("Repuesto_Precio")
            _Cols.Caja_Id = .Item("Caja_Id")
            _Cols.Factura_Id = .Item("Factura_Id")
            _Cols.Mov_Id = .Item("Mov_Id")
            _Cols.Estado = .Item("Repuesto_Estado")
        End With
    End Sub

    ''' <summary>
    ''' Next number is the highest Repuesto_Id within the company, workshop and repair plus one, or
    ''' 1 when the repair has no lines yet; for example a maximum of 4 gives 5.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim ox As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
        ox.Selected(New TMax(New TField("A", "Repuesto_Id"), "Maximo"))
        ox.From(New TFrom("Taller_Reparacion_Repuesto", "A", True))
        ox.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
        ox.Where(New TField("A", "Taller_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Taller_Id))
        ox.Where(New TField("A", "Reparacion_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Reparacion_Id))

        If ox.Open Then
            If IsDBNull(ox.Data.Rows(0)("Maximo")) Then
                Return 1
            Else
                Return ox.Data.Rows(0)("Maximo") + 1
            End If
        Else
            ' Throws instead of returning a flag, so callers must be inside a Try; Insert's
            ' handler turns this into False.
            Throw New Exception(ox.MSG_Error)
        End If
    End Function

    ''' <summary>
    ''' Runs TYS_Aplicar_Repuestos for the repair in _Cols with the warranty flag and user; the five
    ''' inputs are added in this order, which must stay in step with the procedure's parameter list.
    ''' </summary>
    Private Function Aplicar_Repuestos(pEsGarantia As Boolean) As Boolean
        Dim ox As Boolean = False
        Try
            Dim osp As New TStoreProcedure(_Transaccion.Conexion)
            ' No result set is read back; success is judged only by Execute.
            osp.ResultData = False
            osp.SpName = "TYS_Aplicar_Repuestos"
            osp.Param(New TValue(_Cols.Emp_Id), TTipoParamSP.Input)
            osp.Param(New TValue(_Cols.Taller_Id), TTipoParamSP.Input)
            osp.Param(New TValue(_Cols.Reparacion_Id), TTipoParamSP.Input)
            osp.Param(New TValue(pEsGarantia), TTipoParamSP.Input)
            osp.Param(New TValue(_Cols.Usuario_Id), TTipoParamSP.Input)
            If osp.Execute Then
                ox = True
            Else
                Save_Msg(Me, osp.MSG_Error, "Aplicar_Repuestos")
                _MsgError = osp.MSG_Error
                ox = False
            End If
        Catch ex As Exception
            ' Logs under the exception's source rather than the method name used by the other
            ' handlers.
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            ox = False
        End Try
        Return ox
    End Function

    ''' <summary>
    ''' Mirrors Aplicar_Repuestos with the same five inputs in the same order, calling
    ''' TYS_Desaplicar_Repuestos instead.
    ''' </summary>
    Private Function Desaplicar_Repuestos(pEsGarantia As Boolean) As Boolean
        Dim ox As Boolean = False
        Try
            Dim osp As New TStoreProcedure(_Transaccion.Conexion)
            osp.ResultData = False
            osp.SpName = "TYS_Desaplicar_Repuestos"
            osp.Param(New TValue(_Cols.Emp_Id), TTipoParamSP.Input)
            osp.Param(New TValue(_Cols.Taller_Id), TTipoParamSP.Input)
            osp.Param(New TValue(_Cols.Reparacion_Id), TTipoParamSP.Input)
            osp.Param(New TValue(pEsGarantia), TTipoParamSP.Input)
            osp.Param(New TValue(_Cols.Usuario_Id), TTipoParamSP.Input)
            If osp.Execute Then
                ox = True
            Else
                Save_Msg(Me, osp.MSG_Error, "Desaplicar_Repuestos")
                _MsgError = osp.MSG_Error
                ox = False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            ox = False
        End Try
        Return ox
    End Function
End Class

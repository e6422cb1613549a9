' Reads exterior boleta headers, and the calculo header linked to one, through the TQuery and
' TUnion builders on the connection of the shared _Transaccion. Verificar_Estado_Calculo checks
' the linked calculo header and only reports a result. Lista_x_Estado and Listar_Todos_Estados
' load headers in a date range into _Data, reading the history table, the live table or both.
' BuscarEnHistorico loads one history header and then fills its detail and lot tables. Every query
' failure passes the builder's error to Save_Msg and _MsgError, so all inputs must be placed in
' _Cols before a routine is called.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES
Partial Public Class TBoletaExterior

    Inherits TManagerTable
#Region "Metodos Privados"

    ''' <summary>
    ''' Returns True only when a calculo header matching _Cols Emp_Id, Suc_Id and Calculo_Id exists
    ''' and its Calculo_Estado is not "RE". Every False path sets _MsgError, so the caller can show
    ''' the reason. It leaves _Data and _Eof untouched.
    ''' </summary>
    Private Function Verificar_Estado_Calculo() As Boolean
        Dim _Sql As New TQuery(_Transaccion.Conexion)

        _Sql.Selected(New TField("Calculo_Estado"))
        _Sql.From(New TFrom("Calculo_Encabezado", True))
        _Sql.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
        _Sql.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
        _Sql.Where(New TField("Calculo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Calculo_Id))

        If _Sql.Open Then
            ' Only the first returned row is examined. A missing header is a failure here, not an
            ' empty result.
            If _Sql.RowCount > 0 Then
                If _Sql.Data.Rows(0)("Calculo_Estado") = "RE" Then
                    _MsgError = "El cálculo asociado a la entrada ya fue recibido."
                    Return False
                Else
                    Return True
                End If
            Else
                _MsgError = "El cálculo no existe."
                Return False
            End If
        Else
            ' A query that fails to open is logged under this method's name. The builder's message
            ' is then copied to _MsgError for the caller.
            Save_Msg(Me, _Sql.MSG_Error, "Verificar_Estado_Calculo")
            _MsgError = _Sql.MSG_Error
            Return False
        End If
    End Function

    ''' <summary>
    ''' Lists headers in state _Cols.Estado whose Boleta_Fecha falls within the two dates, with the
    ''' bodega name attached. Boleta_Id and Boleta_Fecha come back aliased as Id and Fecha.
    ''' </summary>
    Private Function Lista_x_Estado(ByVal pFecha_Inicial As Date,
                                    ByVal pFecha_Final As Date) As Boolean
        Try
            Dim _Sql As New TQuery(_Transaccion.Conexion)

            _Sql.Selected(New TField("A", "Emp_Id"))
            _Sql.Selected(New TField("A", "Suc_Id"))
            _Sql.Selected(New TField("A", "Bodega_Id"))
            _Sql.Selected(New TField("B", "Bodega_Nombre"))
            _Sql.Selected(New TField("A", "Boleta_Id", "Id"))
            _Sql.Selected(New TField("A", "Calculo_Id"))
            _Sql.Selected(New TField("A", "Usuario_Id"))
            _Sql.Selected(New TField("A", "Boleta_Fecha", "Fecha"))
            _Sql.Selected(New TField("A", "Boleta_Subtotal"))
            _Sql.Selected(New TField("A", "Boleta_Descuento"))
            _Sql.Selected(New TField("A", "Boleta_Impuesto"))
            _Sql.Selected(New TField("A", "Boleta_Total"))
            _Sql.Selected(New TField("A", "Boleta_Estado"))
            _Sql.Selected(New TField("A", "Boleta_Fecha_Aplica"))
            _Sql.Selected(New TField("A", "Boleta_Usuario_Aplica"))
            _Sql.Selected(New TField("A", "Boleta_Fecha_Anula"))
            _Sql.Selected(New TField("A", "Boleta_Usuario_Anula"))
            _Sql.Selected(New TField("A", "Boleta_Subtotal_Dolar"))
            ' States "AP" and "AN" are read from the _Hist table, and any other value, including
            ' an empty one, reads the live table. So one call never mixes rows from both tables.
            If _Cols.Estado = "AP" Or _Cols.Estado = "AN" Then
                _Sql.From(New TFrom("Boleta_Exterior_Encabezado_Hist", "A", True))
            Else
                _Sql.From(New TFrom("Boleta_Exterior_Encabezado", "A", True))
            End If
            ' Bodega is joined through the three key equalities in the filters below. A header
            ' with no matching bodega row is therefore left out of the list.
            _Sql.From(New TFrom("Bodega", "B", True))
            _Sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            _Sql.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            _Sql.Where(New TField("A", "Boleta_Estado"), OperadoresFiltros.Igual, New TValue(_Cols.Estado))
            ' Both bounds are inclusive. If the dates carry a time part, a header stamped later in
            ' the day than pFecha_Final falls outside the range.
            _Sql.Where(New TField("A", "Boleta_Fecha"), OperadoresFiltros.MayorOIgual, New TValue(pFecha_Inicial))
            _Sql.Where(New TField("A", "Boleta_Fecha"), OperadoresFiltros.MenorOIgual, New TValue(pFecha_Final))
            _Sql.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            _Sql.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
            _Sql.Where(New TField("B", "Bodega_Id"), OperadoresFiltros.Igual, New TField("A", "Bodega_Id"))

            If _Sql.Open Then
                ' An empty result still returns True. Callers tell "nothing found" from failure by
                ' reading _Eof.
                _Eof = _Sql.RowCount <= 0
                ' Clear runs before the new table is added, so it cannot discard the fresh result.
                Me.Clear()
                _Data.Tables.Add(_Sql.Data)
                _MsgError = ""
                ' _Cols is initialized only after a successful load. Filter values set before the
                ' call should not be relied on once it returns True.
                _Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, _Sql.MSG_Error, "Lista_x_Estado")
                _MsgError = _Sql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            ' Exceptions raised while building or opening the query are logged with ex.Source
            ' rather than the method name.
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Uses the same columns, joins and date range as Lista_x_Estado but drops the state filter. It
    ''' combines history and live headers into one table through a TUnion.
    ''' </summary>
    Private Function Listar_Todos_Estados(ByVal pFecha_Inicial As Date,
                                          ByVal pFecha_Final As Date) As Boolean
        Try
            Dim _Union As New TUnion(_Transaccion.Conexion)
            ' Both queries select the same columns in the same order so that the union lines up. A
            ' column added to one must be added to the other at the same position.
            Dim _SqlHist As New TQuery(_Transaccion.Conexion)
            Dim _Sql As New TQuery(_Transaccion.Conexion)
            _SqlHist.Selected(New TField("A", "Emp_Id"))
            _SqlHist.Selected(New TField("A", "Suc_Id"))
            _SqlHist.Selected(New TField("A", "Bodega_Id"))
            _SqlHist.Selected(New TField("B", "Bodega_Nombre"))
            _SqlHist.Selected(New TField("A", "Boleta_Id", "Id"))
            _SqlHist.Selected(New TField("A", "Calculo_Id"))
            _SqlHist.Selected(New TField("A", "Usuario_Id"))
            _SqlHist.Selected(New TField("A", "Boleta_Fecha", "Fecha"))
            _SqlHist.Selected(New TField("A", "Boleta_Subtotal"))
            _SqlHist.Selected(New TField("A", "Boleta_Descuento"))
            _SqlHist.Selected(New TField("A", "Boleta_Impuesto"))
            _SqlHist.Selected(New TField("A", "Boleta_Total"))
            _SqlHist.Selected(New TField("A", "Boleta_Estado"))
            _SqlHist.Selected(New TField("A", "Boleta_Fecha_Aplica"))
            _SqlHist.Selected(New TField("A", "Boleta_Usuario_Aplica"))
            _SqlHist.Selected(New TField("A", "Boleta_Fecha_Anula"))
            _SqlHist.Selected(New TField("A", "Boleta_Usuario_Anula"))
            _SqlHist.Selected(New TField("A", "Boleta_Subtotal_Dolar"))
            _SqlHist.From(New TFrom("Boleta_Exterior_Encabezado_Hist", "A", True))
            _SqlHist.From(New TFrom("Bodega", "B", True))
            _SqlHist.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            _SqlHist.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            _SqlHist.Where(New TField("A", "Boleta_Fecha"), OperadoresFiltros.MayorOIgual, New TValue(pFecha_Inicial))
            _SqlHist.Where(New TField("A", "Boleta_Fecha"), OperadoresFiltros.MenorOIgual, New TValue(pFecha_Final))
            _SqlHist.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            _SqlHist.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
            _SqlHist.Where(New TField("B", "Bodega_Id"), OperadoresFiltros.Igual, New TField("A", "Bodega_Id"))


            _Sql.Selected(New TField("A", "Emp_Id"))
            _Sql.Selected(New TField("A", "Suc_Id"))
            _Sql.Selected(New TField("A", "Bodega_Id"))
            _Sql.Selected(New TField("B", "Bodega_Nombre"))
            _Sql.Selected(New TField("A", "Boleta_Id", "Id"))
            _Sql.Selected(New TField("A", "Calculo_Id"))
            _Sql.Selected(New TField("A", "Usuario_Id"))
            _Sql.Selected(New TField("A", "Boleta_Fecha", "Fecha"))
            _Sql.Selected(New TField("A", "Boleta_Subtotal"))
            _Sql.Selected(New TField("A", "Boleta_Descuento"))
            _Sql.Selected(New TField("A", "Boleta_Impuesto"))
            _Sql.Selected(New TField("A", "Boleta_Total"))
            _Sql.Selected(New TField("A", "Boleta_Estado"))
            _Sql.Selected(New TField("A", "Boleta_Fecha_Aplica"))
            _Sql.Selected(New TField("A", "Boleta_Usuario_Aplica"))
            _Sql.Selected(New TField("A", "Boleta_Fecha_Anula"))
            _Sql.Selected(New TField("A", "Boleta_Usuario_Anula"))
            _Sql.Selected(New TField("A", "Boleta_Subtotal_Dolar"))
            _Sql.From(New TFrom("Boleta_Exterior_Encabezado", "A", True))
            _Sql.From(New TFrom("Bodega", "B", True))
            _Sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            _Sql.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            _Sql.Where(New TField("A", "Boleta_Fecha"), OperadoresFiltros.MayorOIgual, New TValue(pFecha_Inicial))
            _Sql.Where(New TField("A", "Boleta_Fecha"), OperadoresFiltros.MenorOIgual, New TValue(pFecha_Final))
            _Sql.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            _Sql.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
            _Sql.Where(New TField("B", "Bodega_Id"), OperadoresFiltros.Igual, New TField("A", "Bodega_Id"))

            ' The history query is added before the live one. Both are fully built before being
            ' handed to the union.
            _Union.AddSql(_SqlHist)
            _Union.AddSql(_Sql)

            If _Union.Open Then
                ' As in Lista_x_Estado, zero rows gives True with _Eof set. _Cols is initialized
                ' only when the union opens.
                _Eof = _Union.RowCount <= 0
                Me.Clear()
                _Data.Tables.Add(_Union.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, _Union.MSG_Error, "Listar_Todos_Estados")
                _MsgError = _Union.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Loads a single history header identified by Emp_Id, Suc_Id, Bodega_Id and Boleta_Id from
    ''' _Cols, with the creation date of its calculo. It has no Try block, so exceptions reach the
    ''' caller.
    ''' </summary>
    Private Function BuscarEnHistorico() As Boolean
        Dim _Sql As New TQuery(_Transaccion.Conexion)


        _Sql.Selected(New TField("A", "Emp_Id"))
        _Sql.Selected(New TField("A", "Suc_Id"))
        _Sql.Selected(New TField("A", "Bodega_Id"))
        _Sql.Selected(New TField("A", "Boleta_Id"))
        _Sql.Selected(New TField("A", "Calculo_Id"))
        _Sql.Selected(New TField("B", "Calculo_Fecha_Crea"))
        _Sql.Selected(New TField("A", "Usuario_Id"))
        ' These select the constant 0 under the names Prov_Id, Prov_Nombre and Orden_Consignacion.
        ' Every returned row carries those three columns with value 0.
        _Sql.Selected(New TField("0 Prov_Id"))
        _Sql.Selected(New TField("0 Prov_Nombre"))
        _Sql.Selected(New TField("0 Orden_Consignacion"))
        _Sql.Selected(New TField("A", "Boleta_Fecha"))
        _Sql.Selected(New TField("A", "Boleta_Subtotal"))
        _Sql.Selected(New TField("A", "Boleta_Descuento"))
        _Sql.Selected(New TField("A", "Boleta_Impuesto"))
        _Sql.Selected(New TField("A", "Boleta_Total"))
        _Sql.Selected(New TField("A", "Boleta_Estado"))
        _Sql.Selected(New TField("A", "Boleta_Fecha_Aplica"))
        _Sql.Selected(New TField("A", "Boleta_Usuario_Aplica"))
        _Sql.Selected(New TField("A", "Boleta_Fecha_Anula"))
        _Sql.Selected(New TField("A", "Boleta_Usuario_Anula"))
        _Sql.Selected(New TField("A", "Boleta_Subtotal_Dolar"))
        _Sql.From(New TFrom("Boleta_Exterior_Encabezado_Hist", "A", True))
        ' Calculo_Encabezado is joined through the equalities below. A history header whose
        ' calculo row is absent is not found and reads as _Eof.
        _Sql.From(New TFrom("Calculo_Encabezado", "B", True))
        _Sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
        _Sql.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
        _Sql.Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))
        _Sql.Where(New TField("A", "Boleta_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Boleta_Id))

        _Sql.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
        _Sql.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
        _Sql.Where(New TField("B", "Calculo_Id"), OperadoresFiltros.Igual, New TField("A", "Calculo_Id"))

        If _Sql.Open Then
            ' When no row matches, it still returns True, with _Eof set to True and _Data
            ' cleared, so callers read _Eof as "not found" here.
            If _Sql.RowCount > 0 Then
                _Eof = False
                Me.Clear()
                ' The header table is given the name "Encabezado" before it joins _Data.
                _Sql.Data.TableName = "Encabezado"
                _Data.Tables.Add(_Sql.Data)
                ' The detail and lot tables are filled only after the header table is in _Data,
                ' each called with True. Unlike the list routines, success here leaves _MsgError
                ' and _Cols as they were.
                Me.LlenarDetalleBoletaExt(True)
                Me.LlenarDetalleBoletaLotesExt(True)
            Else
                _Eof = True
                Me.Clear()
            End If
            Return True
        Else
            ' A failed open is logged under this method's name and returns False. _Eof and _Data
            ' keep whatever the previous call left.
            Save_Msg(Me, _Sql.MSG_Error, "BuscarEnHistorico")
            _MsgError = _Sql.MSG_Error
            Return False
        End If
    End Function

#End Region


End Class

' Reads and writes the records for closing a cash register, using the identifying values in _Cols
' and the connection held by _Transaccion. Each function returns a Boolean and does not throw: on
' failure it leaves a message in _MsgError, and some also log it through Save_Msg. The header, the
' per-article detail and the bitacora row are each written by separate inserts keyed by company,
' branch, register and closing ids. Determina_Articulos loads _Cols.Articulos from the database,
' and InsertDetalle and Actualizar_Detalle walk that DataSet row by row. The remaining functions
' move the register's operation counter forward, run the closing stored procedure, or check
' whether bitacora or faltante rows already exist.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Parametros
Imports WELVAVEX.Catalogos
Imports WELVAVEX.Seguridad

Partial Public Class TOperacionCaja
    Inherits TManagerTable

    'Varaibles Globales


#Region "Seccion de Insert"

    '----------------------------------------------------------------------
    'Procedimiento Para Insertar el Encabezado del Cierre de Caja
    '-------------------------------------------------------------------------------------------------
    '-------------------------------------------------------------------------------------------------

    Private Function InsertEncabezado() As Boolean
        ' Failures in this function put "Encabezado " at the start of _MsgError so a caller can
        ' tell which step failed.
        Try
            ' The builder is bound to the transaction's connection, so this insert runs on the
            ' same connection as the other steps in this class.
            Dim _Insert As New TInsert(Me._Transaccion.Conexion)

            _Insert.Table = "Caja_Cierre"
            _Insert.Into("Emp_id", New TValue(_Cols.Emp_id))
            _Insert.Into("Suc_id", New TValue(_Cols.Suc_id))
            _Insert.Into("Caja_id", New TValue(_Cols.Caja_id))
            _Insert.Into("Cierre_id", New TValue(_Cols.Cierre_id))
            _Insert.Into("Usuario_id", New TValue(_Cols.Usuario_id))
            _Insert.Into("Operacion_id", New TValue(_Cols.Operacion_id))
            ' The table's column names carry a Cierre_ prefix that the _Cols properties do not, so
            ' each mapping is written out by hand.
            _Insert.Into("Cierre_Fecha_Apertura", New TValue(_Cols.Fecha_Apertura))
            _Insert.Into("Cierre_Fecha_Cierre", New TValue(_Cols.Fecha_Cierre))
            _Insert.Into("Cierre_Estado", New TValue(_Cols.Estado))
            _Insert.Into("Cierre_Monto_Apertura_Efect", New TValue(_Cols.Monto_Apertura_Efect))
            _Insert.Into("Cierre_Monto_Apertura_Art", New TValue(_Cols.Monto_Apertura_Art))
            _Insert.Into("Cierre_Retiro_Monto_Apertura", New TValue(_Cols.Cierre_Retiro_Monto_Apertura))

            If _Insert.Execute Then
                Return True
            Else
                ' The builder's error text is followed directly by the generated SQL, with no
                ' separator between them.
                _MsgError = "Encabezado " & _Insert.MSG_Error & _Insert.SQL
                Return False
            End If

        Catch ex As Exception
            _MsgError = "Encabezado " & ex.Message
            Return False
        End Try
    End Function

    '-------------------------------------------------------------------------------------------------
    'Procedimiento para insertart el detalle del cierre de caja(articulos)
    '-------------------------------------------------------------------------------------------------

    Private Function InsertDetalle() As Boolean
        Try

            ' A single builder is reused for every row, so Clear at the start of each pass is
            ' needed to stop the previous row's columns from piling up.
            Dim _Insert As New TInsert(Me._Transaccion.Conexion)
            Dim Registro As DataRow

            ' Only the first table of _Cols.Articulos is read. If Articulos is Nothing or holds no
            ' table, the exception is caught and reported as "Detalle ...". An empty table inserts
            ' nothing and returns True.
            For Each Registro In _Cols.Articulos.Tables(0).Rows

                _Insert.Clear()

                _Insert.Table = "Caja_Cierre_Articulos"
                _Insert.Into("Emp_id", New TValue(_Cols.Emp_id))
                _Insert.Into("Suc_id", New TValue(_Cols.Suc_id))
                _Insert.Into("Caja_id", New TValue(_Cols.Caja_id))
                _Insert.Into("Cierre_id", New TValue(_Cols.Cierre_id))
                ' Each source row must have Art_id, Cantidad, Precio and Cantidad_Cierre columns.
                ' Precio is stored in Precio_Venta.
                _Insert.Into("Articulo_id", New TValue(Registro("Art_id")))
                _Insert.Into("Cantidad", New TValue(Registro("Cantidad")))
                _Insert.Into("Precio_Venta", New TValue(Registro("Precio")))
                _Insert.Into("Cantidad_Cierre", New TValue(Registro("Cantidad_Cierre")))

                ' The loop stops at the first row that fails. Rows already inserted are not
                ' removed here.
                If Not _Insert.Execute Then
                    _MsgError = "Detalle " & _Insert.MSG_Error & " " & _Insert.SQL
                    Return False
                End If

            Next

            Return True

        Catch ex As Exception
            _MsgError = "Detalle " & ex.Message
            Return False
        End Try
    End Function

    '-------------------------------------------------------------------------------------------------
    'Procedimiento para Traer un listado de los items para un determinado Cierre
    '-------------------------------------------------------------------------------------------------

    Private Function Determina_Articulos() As Boolean
        Try
            ' Articulo_Info (A) and Caja_Cierre_Articulos (C) are joined through the Where
            ' conditions below, not through a join clause.
            Dim _Art As New TQuery(Me._Transaccion.Conexion)

            _Art.Selected(New TField("A", "Articulo_id"))
            _Art.Selected(New TField("A", "Articulo_Nombre"))
            _Art.Selected(New TField("A", "Articulo_Codigo_Principal"))
            _Art.Selected(New TField("C", "Cantidad"))
            _Art.Selected(New TField("C", "Precio_Venta"))
            _Art.Selected(New TField("C", "Cantidad_Cierre"))

            _Art.From(New TFrom("Articulo_Info", "A", True))
            _Art.From(New TFrom("Caja_Cierre_Articulos", "C", True))

            ' Only A's company is tied to a literal value. C's company is then matched to A's, so
            ' both sides are limited to the same company.
            _Art.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            _Art.Where(New TField("C", "Emp_id"), OperadoresFiltros.Igual, New TField("A", "Emp_id"))
            _Art.Where(New TField("C", "Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
            _Art.Where(New TField("C", "Caja_id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_id))
            _Art.Where(New TField("C", "Cierre_id"), OperadoresFiltros.Igual, New TValue(_Cols.Cierre_id))
            _Art.Where(New TField("C", "Articulo_id"), OperadoresFiltros.Igual, New TField("A", "Articulo_id"))

            ' On success, _Cols.Articulos is replaced by a new DataSet that holds only this
            ' result, and any rows loaded earlier are dropped. The result columns are Articulo_id,
            ' Cantidad, Precio_Venta and Cantidad_Cierre, which are the names Actualizar_Detalle
            ' reads.
            If _Art.Open Then
                _Cols.Articulos = New DataSet
                _Cols.Articulos.Tables.Add(_Art.Data)
                Return True
            Else
                ' The error is logged under the fixed label "Determinar_Articulos" and also stored
                ' in _MsgError.
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, _Art.MSG_Error, "Determinar_Articulos")
                _MsgError = _Art.MSG_Error
                Return False
            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    '------------------------------------------------------------------------------------------
    ' Funcion para actualizar la operacion de la Caja
    '------------------------------------------------------------------------------------------

    Private Function ActualizarCajaoperacion() As Boolean
        Try
            Dim _Update As New TUpdate(Me._Transaccion.Conexion)

            _Update.Table = "Caja"
            ' The CASE expression only moves Caja_Operacion forward. For example, with Cierre_id
            ' 15 and a stored value of 12 it becomes 15, while a stored 20 stays 20. Cierre_id is
            ' written into the expression text as a literal instead of being passed as a value.
            _Update.SetValue("Caja_Operacion", New TField("", "Case when " & _Cols.Cierre_id.ToString() & " > Caja_Operacion then " & _Cols.Cierre_id.ToString() & " Else Caja_Operacion End"))
            ' The update time comes from the local machine's clock.
            _Update.SetValue("Caja_Fec_Actualizacion", New TValue(Now))

            ' Only the register row matching company, branch and register id is changed.
            _Update.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            _Update.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
            _Update.Where(New TField("Caja_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_id))

            If _Update.Execute Then
                Return True
            Else
                ' Errors are logged under the label "Modify".
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, _Update.MSG_Error, "Modify")
                _MsgError = _Update.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    '----------------------------------------------------------------------
    'Procedimiento Actualizar el Detalle
    '-------------------------------------------------------------------------------------------------

    Private Function Actualizar_Detalle() As Boolean
        Try
            Dim _Update As New TUpdate(Me._Transaccion.Conexion)
            Dim Registro As DataRow

            ' When Articulos is Nothing, no rows are touched and the function still returns True.
            If Not IsNothing(_Cols.Articulos) Then
                For Each Registro In _Cols.Articulos.Tables(0).Rows
                    _Update.Clear()

                    _Update.Table = "Caja_Cierre_Articulos"
                    ' Only Cantidad_Cierre changes. Quantity and price stay as they were. The
                    ' lookup "Cantidad_cierre" still finds Cantidad_Cierre because DataRow column
                    ' lookup ignores case unless the table is set to be case-sensitive.
                    _Update.SetValue("Cantidad_Cierre", New TValue(Registro("Cantidad_cierre")))
                    _Update.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
                    _Update.Where(New TField("Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
                    _Update.Where(New TField("Caja_id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_id))
                    _Update.Where(New TField("Cierre_id"), OperadoresFiltros.Igual, New TValue(_Cols.Cierre_id))
                    _Update.Where(New TField("Articulo_id"), OperadoresFiltros.Igual, New TValue(Registro("Articulo_id")))

                    ' The loop stops at the first failing update, and the message is stored
                    ' without a step prefix.
                    If Not _Update.Execute Then
                        _MsgError = _Update.MSG_Error
                        Return False
                    End If
                Next
            End If

            Return True

        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    '-------------------------------------------------------------------------------------------------
    'Procedimiento para cerrar cada uno de los puntos de venta
    '-------------------------------------------------------------------------------------------------

    Private Function CerrarCaja(ByVal pFecha_Cierre As Date) As Boolean
        Try

            ' Despite the variable name, this runs the PV_Cerrar_Caja stored procedure rather than
            ' a delete.
            Dim _Delete As New TStoreProcedure(Me._Transaccion.Conexion)

            _Delete.SpName = "PV_Cerrar_Caja"
            ' Parameters are added without names in this order: company, branch, register,
            ' operation, closing, deposit, date. Any change must keep that sequence.
            _Delete.Param(New TValue(_Cols.Emp_id), TTipoParamSP.Input)
            _Delete.Param(New TValue(_Cols.Suc_id), TTipoParamSP.Input)
            _Delete.Param(New TValue(_Cols.Caja_id), TTipoParamSP.Input)
            _Delete.Param(New TValue(_Cols.Operacion_id), TTipoParamSP.Input)
            _Delete.Param(New TValue(_Cols.Cierre_id), TTipoParamSP.Input)
            _Delete.Param(New TValue(_Cols.Deposito), TTipoParamSP.Input)
            ' The closing date is taken from the argument, not from _Cols.Fecha_Cierre.
            _Delete.Param(New TValue(pFecha_Cierre), TTipoParamSP.Input)

            If Not _Delete.Execute Then
                _MsgError = _Delete.MSG_Error
                Return False
            End If

            Return True

        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes one bitacora row for this closing, keyed by company, branch, register and closing,
    ''' plus the operation id, and stamped with the current local time.
    ''' </summary>
    Public Function InsertCaja_Cierre_Bitacora() As Boolean
        Try
            Dim _Insert As New TInsert(Me._Transaccion.Conexion)

            _Insert.Table = "Caja_Cierre_Bitacora"
            _Insert.Into("Emp_id", New TValue(_Cols.Emp_id))
            _Insert.Into("Suc_id", New TValue(_Cols.Suc_id))
            _Insert.Into("Caja_id", New TValue(_Cols.Caja_id))
            _Insert.Into("Cierre_id", New TValue(_Cols.Cierre_id))
            _Insert.Into("Operacion_id", New TValue(_Cols.Operacion_id))
            _Insert.Into("Cierre_Bitacora_Fecha", New TValue(Now))

            If _Insert.Execute Then
                Return True
            Else
                _MsgError = "Caja_Cierre_Bitacora " & _Insert.MSG_Error & _Insert.SQL
                Return False
            End If

        Catch ex As Exception
            _MsgError = "Caja_Cierre_Bitacora " & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Matches on company, branch, register and closing but not on operation. It returns False both
    ''' when no row exists and when the query fails, so a caller must check _MsgError to tell the
    ''' two apart.
    ''' </summary>
    Public Function ExistsCaja_Cierre_Bitacora() As Boolean
        Try
            Dim _Table As New TQuery(Me._Transaccion.Conexion)

            _Table.Selected(New TField("A", "Emp_id"))
            _Table.From(New TFrom("Caja_Cierre_Bitacora", "A", True))

            _Table.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            _Table.Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
            _Table.Where(New TField("A", "Caja_id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_id))
            _Table.Where(New TField("A", "Cierre_id"), OperadoresFiltros.Igual, New TValue(_Cols.Cierre_id))

            If _Table.Open Then
                ' Any matching row counts, so duplicates still give True.
                Return _Table.RowCount > 0
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, _Table.MSG_Error, "ExistsCaja_Cierre_Bitacora")
                _MsgError = _Table.MSG_Error
                Return False
            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Unlike the bitacora check, this one also filters on Operacion_id. A query failure returns
    ''' False just like "not found".
    ''' </summary>
    Public Function Existe_Caja_Cierre_Faltante() As Boolean
        Try
            Dim _Table As New TQuery(Me._Transaccion.Conexion)

            _Table.Selected(New TField("A", "Emp_id"))
            _Table.From(New TFrom("Caja_Cierre_Faltante", "A", True))

            _Table.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_id))
            _Table.Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_id))
            _Table.Where(New TField("A", "Caja_id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_id))
            _Table.Where(New TField("A", "Operacion_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Operacion_id))
            _Table.Where(New TField("A", "Cierre_id"), OperadoresFiltros.Igual, New TValue(_Cols.Cierre_id))

            If _Table.Open Then
                ' True as soon as at least one faltante row matches the full key.
                Return _Table.RowCount > 0
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, _Table.MSG_Error, "Existe_Caja_Cierre_Faltante")
                _MsgError = _Table.MSG_Error
                Return False
            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
#End Region



End Class

' Saves edits to a local order and loads a stored order into `_Cols`. `Modificar_Encabezado` reads
' the header row and copies its keys into `_Cols`. It then loads company parameters and an
' exchange rate through `Cargar_Moneda` and updates `Orden_Local_Encabezado`. Taxes, discounts and
' detail lines are each rewritten by deleting all rows for the order's keys and then calling the
' matching insert method. Every statement runs on `_Transaccion.Conexion`. Failures are logged
' through `MENSAJES`, kept in `_MsgError` and reported as False.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.Catalogos
Imports WELVAVEX.CuentasXCobrar
Imports WELVAVEX.MENSAJES
Imports Welvavex.Parametros

Partial Public Class TOrdenLocal
    Inherits WELVAVEX.AccesoTablas.TManagerTable

#Region "Definiciones"

#End Region

#Region "Procedimientos Privados"

#Region "Encabezado"

    ''' <summary>
    ''' Works on the first row of the "Encabezado" table only. The `Borrar_*` methods below filter
    ''' on the same `_Cols` keys set here, so these must hold the edited order before any of them
    ''' runs.
    ''' </summary>
    Private Function Modificar_Encabezado() As Boolean
        Try
            Dim Dr As DataRow = _Data.Tables("Encabezado").Rows(0)

            ' The keys are copied before `Cargar_Moneda` because it reads `_Cols.Emp_Id` to load
            ' the company parameters.
            _Cols.Emp_Id = CInt(Dr("Emp_Id"))
            _Cols.Suc_Id = CInt(Dr("Suc_Id"))
            _Cols.Bodega_Id = CInt(Dr("Bodega_Id"))
            _Cols.Orden_Id = CLng(Dr("Orden_Id"))
            ' `Usuario_Aplica` goes into `_Cols` here but is not part of the update below.
            _Cols.Usuario_Aplica = CLng(Dr("Orden_Usuario_Aplica"))

            Cargar_Moneda()

            Dim UReg As New TUpdate(_Transaccion.Conexion)
            UReg.Table = "Orden_Local_Encabezado"
            UReg.SetValue("Bodega_Id", New TValue(Dr("Bodega_Id")))
            UReg.SetValue("Orden_Descuento_Global", New TValue(Dr("Orden_Descuento_Global")))
            UReg.SetValue("Orden_Observacion", New TValue(Dr("Orden_Observacion")))
            UReg.SetValue("Orden_Costo_Bruto", New TValue(Dr("Orden_Costo_Bruto")))
            UReg.SetValue("Orden_Descuento", New TValue(Dr("Orden_Descuento")))
            UReg.SetValue("Orden_Impuesto", New TValue(Dr("Orden_Impuesto")))
            UReg.SetValue("Orden_Gasto", New TValue(Dr("Orden_Gasto")))
            UReg.SetValue("Orden_Bonificacion_Monto", New TValue(Dr("Orden_Bonificacion_Monto")))
            UReg.SetValue("Orden_Costo_Neto", New TValue(Dr("Orden_Costo_Neto")))
            ' A row in state "AP" leaves the stored `Orden_Estado` column untouched, so this
            ' update cannot set that state. Any other value, such as "PE", overwrites it.
            If Dr("Orden_Estado") <> "AP" Then
                UReg.SetValue("Orden_Estado", New TValue(Dr("Orden_Estado")))
            End If
            UReg.SetValue("Orden_Consignacion", New TValue(Dr("Orden_Consignacion")))
            UReg.SetValue("Orden_Fecha_Crea", New TValue(Dr("Orden_Fecha_Crea")))
            ' A creating user of zero or less keeps whatever user is already stored.
            If Dr("Orden_Usuario_Crea") > 0 Then
                UReg.SetValue("Orden_Usuario_Crea", New TValue(Dr("Orden_Usuario_Crea")))
            End If
            UReg.SetValue("Orden_Tipo_Transito", New TValue(Dr("Orden_Tipo_Transito")))
            ' The dollar cost is derived from `Orden_Costo_Neto`, converted from the company's
            ' local currency to its dollar currency. This relies on `_ParamEmpresa` and
            ' `_Moneda_Tipo_Cambio` as set by `Cargar_Moneda` just above.
            UReg.SetValue("Orden_Costo_Neto_Dolar", New TValue(_Moneda_Tipo_Cambio.Aplica_Cambio(_Cols.Emp_Id, _ParamEmpresa.Moneda_Local, _ParamEmpresa.Moneda_Dolar, 1, _Moneda_Tipo_Cambio.Col.Monto, CDbl(Dr("Orden_Costo_Neto")))))
            UReg.SetValue("Prov_distribuye", New TValue(Dr("Prov_distribuye")))
            UReg.SetValue("Orden_Fecha_Entrada_Estimada", New TValue(Dr("Orden_Fecha_Entrada_Estimada")))
            UReg.SetValue("Orden_Descuento_Financiero", New TValue(Dr("Orden_Descuento_Financiero")))
            UReg.SetValue("Orden_Dias_Descuento_Financiero", New TValue(Dr("Orden_Dias_Descuento_Financiero")))
            ' `Bodega_Id` is written but not filtered on, so changing the warehouse still matches
            ' the existing header by company, branch and order.
            UReg.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            UReg.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            UReg.Where(New TField("Orden_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Orden_Id))

            ' A failed update is turned into an exception so the catch below logs it under
            ' "Modificar_Encabezado" and returns False.
            If Not UReg.Execute() Then
                Throw New Exception(UReg.MSG_Error)
            End If

            Return True

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Modificar_Encabezado")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

#End Region

#Region "Impuestos"

    ''' <summary>
    ''' Replaces taxes by delete-then-insert. If the delete fails, the insert is skipped and the
    ''' delete's own message stays in `_MsgError`.
    ''' </summary>
    Private Function Modificar_Impuestos() As Boolean
        Try
            If Me.Borrar_Impuestos Then
                Return Me.Insertar_Impuestos
            Else
                Return False
            End If

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes every tax row of the order in one statement, whatever detail line it belongs to.
    ''' </summary>
    Private Function Borrar_Impuestos() As Boolean
        Dim DReg As TDelete
        Try
            DReg = New TDelete(_Transaccion.Conexion)
            DReg.Table = "Orden_Local_Detalle_Imp"
            DReg.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            DReg.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            DReg.Where(New TField("Orden_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Orden_Id))

            If DReg.Execute() Then
                Return True
            Else
                MENSAJES.Metodos.Save_Msg(Me, DReg.MSG_Error, "Borrar_Impuestos")
                _MsgError = DReg.MSG_Error
                Return False
            End If

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

#End Region

#Region "Descuentos"

    ''' <summary>
    ''' Same delete-then-insert pattern as for taxes, applied to the discount rows.
    ''' </summary>
    Private Function Modificar_Descuentos() As Boolean
        Try
            If Me.Borrar_Descuentos Then
                Return Me.Insertar_Descuentos
            Else
                Return False
            End If

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Removes every discount row of the order identified by company, branch and order number.
    ''' </summary>
    Private Function Borrar_Descuentos() As Boolean
        Dim DReg As TDelete
        Try
            DReg = New TDelete(_Transaccion.Conexion)
            DReg.Table = "orden_local_detalle_Desc"
            DReg.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            DReg.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            DReg.Where(New TField("Orden_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Orden_Id))

            If DReg.Execute() Then
                Return True
            Else
                MENSAJES.Metodos.Save_Msg(Me, DReg.MSG_Error, "Borrar_Descuentos")
                _MsgError = DReg.MSG_Error
                Return False
            End If

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

#End Region

#Region "Detalle"

    ''' <summary>
    ''' Rewrites the detail lines. Insertion runs only after a successful delete, so a failure
    ''' leaves the old lines in place within the transaction.
    ''' </summary>
    Private Function Modificar_Detalle() As Boolean
        Try
            If Me.Borrar_Detalle Then
                Return Me.Insertar_Detalle
            Else
                Return False
            End If

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Only the detail table is cleared here; tax and discount rows are removed by their own
    ''' methods.
    ''' </summary>
    Private Function Borrar_Detalle() As Boolean
        Dim DReg As TDelete
        Try
            'Borra el detalle
            DReg = New TDelete(_Transaccion.Conexion)
            DReg.Table = "Orden_Local_Detalle"
            DReg.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            DReg.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            DReg.Where(New TField("Orden_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Orden_Id))

            If DReg.Execute() Then
                Return True
            Else
                MENSAJES.Metodos.Save_Msg(Me, DReg.MSG_Error, "Borrar_Detalle")
                _MsgError = DReg.MSG_Error
                Return False
            End If

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

#End Region

    ''' <summary>
    ''' If `Param.Load` fails, `_ParamEmpresa` keeps whatever value it already had. The later calls
    ''' use its dollar currency without any check.
    ''' </summary>
    Private Function Cargar_Moneda() As Boolean
        Dim Param As New TParametrosEmpresa(_Transaccion.Conexion)

        If Param.Load(_Cols.Emp_Id) Then
            _ParamEmpresa = Param.Param
        End If

        _Moneda_Tipo_Cambio = New TMonedaCambio(_Transaccion.Conexion)
        ' The rate is looked up for the current moment (`Now`), not for the order's creation date.
        _Moneda_Tipo_Cambio.Devuelve_Diferencial(_Cols.Emp_Id, Now, _ParamEmpresa.Moneda_Dolar)
    End Function

    ''' <summary>
    ''' Reads the stored interface state of the order, also matching the warehouse. An empty string
    ''' comes back when the query fails, when no row matches, or when the value is null. A null
    ''' value makes `CStr` throw, and the catch then returns the empty string.
    ''' </summary>
    Private Function ValidaOrden_Estado_Interfaz() As String
        Try
            Dim Q1 As New TQuery(_Transaccion.Conexion)

            Q1.Selected(New TField("A", "Orden_Estado_Interfaz"))
            Q1.From(New TFrom("Orden_Local_Encabezado", "A", True))
            Q1.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Q1.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            Q1.Where(New TField("Orden_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Orden_Id))
            Q1.Where(New TField("Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))

            If Q1.Open Then
                If Q1.RowCount > 0 Then
                    Return CStr(Q1.Data.Rows(0).Item("Orden_Estado_Interfaz"))
                Else
                    Return ""
                End If
            Else
                Return ""
            End If

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return ""
        End Try
    End Function

#End Region

#Region "Procedimientos Heredados"

    ''' <summary>
    ''' Assumes table 0 of `_Data` has at least one row. Each column is converted without a null
    ''' check, so a null in any of them, for example `Orden_Fecha_Anula` on an order never
    ''' cancelled, makes the conversion throw.
    ''' </summary>
    Protected Overrides Sub Record_Load()

        'Inicializando la columnas
        _Cols.Initialize()
        'Cargando las Columnas
        Dim Dr As DataRow
        'Encabezado
        Dr = _Data.Tables(0).Rows(0)


        _Cols.Emp_Id = CInt(Dr("Emp_Id"))
        _Cols.Suc_Id = CInt(Dr("Suc_Id"))
        _Cols.Orden_Id = CLng(Dr("Orden_Id"))
        _Cols.Bodega_Id = CInt(Dr("Bodega_Id"))
        _Cols.Prov_Id = CLng(Dr("Prov_Id"))
        _Cols.Agencia_Id = CInt(Dr("Agencia_Id"))
        _Cols.Descuento_Global = CDbl(Dr("Orden_Descuento_Global"))
        _Cols.Observacion = CStr(Dr("Orden_Observacion"))

        _Cols.Costo_Bruto = CDbl(Dr("Orden_Costo_Bruto"))
        _Cols.Descuento = CDbl(Dr("Orden_Descuento"))
        _Cols.ProntoPago = CDbl(Dr("Orden_ProntoPago"))
        _Cols.Impuesto = CDbl(Dr("Orden_Impuesto"))
        _Cols.Gasto = CDbl(Dr("Orden_Gasto"))
        _Cols.Monto_Bonificacion = CDbl(Dr("Orden_Bonificacion_Monto"))

        _Cols.Costo_Neto = CDbl(Dr("Orden_Costo_Neto"))
        _Cols.Estado = CStr(Dr("Orden_Estado"))
        _Cols.Consignacion = CBool(Dr("Orden_Consignacion"))
        _Cols.Fecha_Crea = CDate(Dr("Orden_Fecha_Crea"))
        _Cols.Usuario_Crea = CLng(Dr("Orden_Usuario_Crea"))

        _Cols.Fecha_Aplica = CDate(Dr("Orden_Fecha_Aplica"))
        _Cols.Usuario_Aplica = CLng(Dr("Orden_Usuario_Aplica"))
        _Cols.Fecha_Anula = CDate(Dr("Orden_Fecha_Anula"))
        _Cols.Usuario_Anula = CLng(Dr("Orden_Usuario_Anula"))
        _Cols.Prov_distribuye = CBool(Dr("Prov_distribuye"))

        _Cols.Fecha_Entrada_Estimada = CDate(Dr("Orden_Fecha_Entrada_Estimada"))
        _Cols.Descuento_Financiero = CDbl(Dr("Orden_Descuento_Financiero"))
        _Cols.Dias_Descuento_Financiero = CShort(Dr("Orden_Dias_Descuento_Financiero"))
        _Cols.Estado_Interfaz = CStr(Dr("Orden_Estado_Interfaz"))

        _Cols.Pedido_Id = CInt(Dr("Pedido_Id"))


        ' An order linked to a request (`Pedido_Id` above zero) is marked as type 1. Otherwise
        ' `Tipo` stays as `Initialize` left it.
        If _Cols.Pedido_Id > 0 Then
            _Cols.Tipo = 1
        End If

        Dr = Nothing
    End Sub

    ''' <summary>
    ''' The next order number is the highest `Orden_Id` for the company and branch plus one. For
    ''' example, a highest value of 41 gives 42. A branch with no orders yields a null maximum and
    ''' starts at 1.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim Q1 As New TQuery(_Transaccion.Conexion)

        Q1.Selected(New TMax(New TField("A", "Orden_Id"), "Maximo"))
        Q1.From(New TFrom("Orden_Local_Encabezado", "A", True))
        Q1.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
        Q1.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))

        If Q1.Open Then
            If IsDBNull(Q1.Data.Rows(0).Item("Maximo")) Then
                Return 1
            Else
                ' The maximum comes back as an untyped item, so the addition is resolved at run
                ' time before the result is converted to `Long`.
                Return Q1.Data.Rows(0).Item("Maximo") + 1
            End If

        Else
            ' A failed query also yields 1 rather than an error.
            Return 1

        End If
    End Function

#End Region

End Class
